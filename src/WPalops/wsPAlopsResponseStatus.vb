' Declares wsPAlopsResponseStatus, an XML-serializable status reply in XML namespace "Cronos" with
' an eERROR code, a text eStatus and a text eMensagem. Each setter stores its value and then
' raises PropertyChanged with the property's own name.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WPalops
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.42000"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="Cronos")>  _
    Partial Public Class wsPAlopsResponseStatus
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        Private eERRORField As eERROR
        
        ''' <summary>
        ''' eStatus is a String here, so any text in the XML is kept as it is, and it stays Nothing
        ''' when the element is missing.
        ''' </summary>
        Private eStatusField As String
        
        Private eMensagemField As String
        
        Public Property eERROR() As eERROR
            Get
                Return Me.eERRORField
            End Get
            Set
                Me.eERRORField = value
                Me.RaisePropertyChanged("eERROR")
            End Set
        End Property
        
        Public Property eStatus() As String
            Get
                Return Me.eStatusField
            End Get
            Set
                ' Listeners are notified on every assignment, even when the text is unchanged.
                Me.eStatusField = value
                Me.RaisePropertyChanged("eStatus")
            End Set
        End Property
        
        Public Property eMensagem() As String
            Get
                Return Me.eMensagemField
            End Get
            Set
                Me.eMensagemField = value
                Me.RaisePropertyChanged("eMensagem")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' The handler list is copied to a local before the null test, so the test and the call
            ' see the same list.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
End Namespace
