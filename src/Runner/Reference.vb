' Declares the XML-serializable response types of the Runner namespace, all mapped to XML
' namespace "Cronos". Each type carries an eERROR result code, a numeric eStatus and a text
' eMensagem. RunnerJiraBulkResponse also holds an array of RunnerLancamentoFromIssueWorkLogDTO
' items. Every setter stores its value in a backing field and then calls RaisePropertyChanged with
' the property's own name, so INotifyPropertyChanged listeners hear about each assignment.
' XmlSerializer fills these objects through the same public properties, so each element it reads
' passes through a setter.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace Runner
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.42000"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="Cronos")>  _
    Partial Public Class RunnerRegistoResponse
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds the result code. Left unset, it is Sucesso, the member whose value is 0.
        ''' </summary>
        Private eERRORField As eERROR
        
        ''' <summary>
        ''' This is 0 until a value is assigned or read from the XML.
        ''' </summary>
        Private eStatusField As Long
        
        ''' <summary>
        ''' This stays Nothing until assigned, including when the XML has no eMensagem element.
        ''' </summary>
        Private eMensagemField As String
        
        ''' <summary>
        ''' The name given to RaisePropertyChanged matches the property name, and handlers that
        ''' filter on the name rely on it. If the property is renamed, rename the string with it.
        ''' </summary>
        Public Property eERROR() As eERROR
            Get
                Return Me.eERRORField
            End Get
            Set
                Me.eERRORField = value
                ' The event fires on every assignment, even when the new value equals the old one,
                ' because nothing compares the two first.
                Me.RaisePropertyChanged("eERROR")
            End Set
        End Property
        
        Public Property eStatus() As Long
            Get
                Return Me.eStatusField
            End Get
            Set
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
        
        ''' <summary>
        ''' VB keeps the handler list of this event in the hidden field PropertyChangedEvent, which
        ''' RaisePropertyChanged reads.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' The handler list is copied into a local before the null test. A handler removed on
            ' another thread between the test and the call therefore cannot leave a null delegate
            ' to invoke. With no handlers attached, nothing happens.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' Members take implicit values from 0 upward in declaration order: Sucesso is 0,
    ''' ErroPontoManual is 1, and so on up to ErroExcedidoEmissor at 10. XmlSerializer writes and
    ''' reads the members by name, so renaming one changes the XML text, while reordering changes
    ''' only the numbers. IncludeInSchema false keeps this type out of any schema exported from
    ''' these types.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.42000"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="Cronos", IncludeInSchema:=false)>  _
    Public Enum eERROR
        
        ''' <summary>
        ''' Because Sucesso is 0, it is the default of every eERROR field, and a response that never
        ''' sets eERROR reports Sucesso.
        ''' </summary>
        Sucesso
        
        ErroPontoManual
        
        ErroPontoManualComVisoesMultiplas
        
        ErroPontoManualComFeriado
        
        ErroHorarioRecursoExcedido
        
        ''' <summary>
        ''' This member has value 5 and is serialized under exactly this name.
        ''' </summary>
        ErroHorarioRecursoExcedidoPerido
        
        ErroOrdemTrabalhoDesconhecida
        
        ErroExcedidoMultiplosProjetos
        
        ErroImpossivelSaberEmissor
        
        ErroNDecisao
        
        ''' <summary>
        ''' This is the last member, with value 10. A new member appended after it takes 11 and
        ''' leaves the earlier values unchanged.
        ''' </summary>
        ErroExcedidoEmissor
    End Enum
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.42000"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="Cronos")>  _
    Partial Public Class RunnerFixoResponse
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' The fields and their defaults match RunnerRegistoResponse: Sucesso, 0 and Nothing.
        ''' </summary>
        Private eERRORField As eERROR
        
        Private eStatusField As Long
        
        Private eMensagemField As String
        
        Public Property eERROR() As eERROR
            Get
                Return Me.eERRORField
            End Get
            Set
                ' The value is stored before the event fires, so a handler that reads eERROR sees
                ' the new value.
                Me.eERRORField = value
                Me.RaisePropertyChanged("eERROR")
            End Set
        End Property
        
        Public Property eStatus() As Long
            Get
                Return Me.eStatusField
            End Get
            Set
                ' eStatus is a Long, so any whole number in Long range round-trips through the XML
                ' unchanged.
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
            ' The same local-copy pattern as in RunnerRegistoResponse protects this raise from a
            ' handler being removed between the test and the call.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.42000"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="Cronos")>  _
    Partial Public Class RunnerDistribuicaoResponse
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        Private eERRORField As eERROR
        
        ''' <summary>
        ''' eStatus is a Long, so the XML must carry an integer in Long range. Other text makes
        ''' deserialization fail.
        ''' </summary>
        Private eStatusField As Long
        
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
        
        Public Property eStatus() As Long
            Get
                Return Me.eStatusField
            End Get
            Set
                ' Setting eStatus raises PropertyChanged with the name "eStatus", whatever the old
                ' value was.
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
            ' Reading the event field once means the test and the call use the same handler list.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.42000"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="Cronos")>  _
    Partial Public Class RunnerModoConstrucaoResponse
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' This eERROR value is separate from the other responses; each instance holds its own
        ''' code.
        ''' </summary>
        Private eERRORField As eERROR
        
        Private eStatusField As Long
        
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
        
        Public Property eStatus() As Long
            Get
                Return Me.eStatusField
            End Get
            Set
                Me.eStatusField = value
                ' Each change to eStatus notifies listeners once, immediately after the store.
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
            ' With no handler attached, the raise is skipped and the setter only stores the value.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.42000"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="Cronos")>  _
    Partial Public Class RunnerPorProjetoResponse
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        Private eERRORField As eERROR
        
        Private eStatusField As Long
        
        ''' <summary>
        ''' The result code is Sucesso until the XML or a caller sets another member.
        ''' </summary>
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
        
        Public Property eStatus() As Long
            Get
                Return Me.eStatusField
            End Get
            Set
                Me.eStatusField = value
                ' The name string must match the property name exactly, because listeners compare
                ' the two as text.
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
            ' The null test sits on the local copy, not on the event field, so the check and the
            ' invocation see one consistent value.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.42000"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="Cronos")>  _
    Partial Public Class RunnerJiraResponse
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' The shape matches the other responses: the eERROR code, the Long eStatus and the text
        ''' eMensagem.
        ''' </summary>
        Private eERRORField As eERROR
        
        Private eStatusField As Long
        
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
        
        Public Property eStatus() As Long
            Get
                Return Me.eStatusField
            End Get
            Set
                Me.eStatusField = value
                ' The store happens before notification, so listeners never read a stale eStatus.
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
            ' Handlers run on the thread that made the assignment, one after another, before the
            ' setter returns.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.42000"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="Cronos")>  _
    Partial Public Class RunnerLancamentoFromIssueWorkLogDTO
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Each item of RunnerJiraBulkResponse.eLancamentoJira is one of these, so every item
        ''' carries its own eERROR, eStatus and eMensagem, separate from those of the bulk response.
        ''' </summary>
        Private eERRORField As eERROR
        
        Private eStatusField As Long
        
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
        
        Public Property eStatus() As Long
            Get
                Return Me.eStatusField
            End Get
            Set
                Me.eStatusField = value
                Me.RaisePropertyChanged("eStatus")
            End Set
        End Property
        
        ''' <summary>
        ''' The message can differ from item to item in a bulk reply, and it stays Nothing when an
        ''' item's XML has no eMensagem element.
        ''' </summary>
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
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.42000"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="Cronos")>  _
    Partial Public Class RunnerLancamentoFromIssueWorkLogResponse
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' The fields and their defaults match the other responses: Sucesso, 0 and Nothing until
        ''' set.
        ''' </summary>
        Private eERRORField As eERROR
        
        Private eStatusField As Long
        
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
        
        Public Property eStatus() As Long
            Get
                Return Me.eStatusField
            End Get
            Set
                Me.eStatusField = value
                ' Every assignment notifies listeners, including when deserialization sets the
                ' value.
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
            ' The same local-copy pattern applies: the handler list is read once, tested, and then
            ' invoked.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.42000"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="Cronos")>  _
    Partial Public Class RunnerJiraBulkResponse
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        Private eERRORField As eERROR
        
        Private eStatusField As Long
        
        Private eMensagemField As String
        
        ''' <summary>
        ''' This stays Nothing when the XML carries no items. Code that walks the array must test
        ''' for Nothing before reading its Length.
        ''' </summary>
        Private eLancamentoJiraField() As RunnerLancamentoFromIssueWorkLogDTO
        
        Public Property eERROR() As eERROR
            Get
                Return Me.eERRORField
            End Get
            Set
                Me.eERRORField = value
                Me.RaisePropertyChanged("eERROR")
            End Set
        End Property
        
        Public Property eStatus() As Long
            Get
                Return Me.eStatusField
            End Get
            Set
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
        
        ''' <summary>
        ''' The setter stores the array reference itself, so only replacing the whole array raises
        ''' PropertyChanged. Changing an element or an item's own properties does not notify
        ''' listeners of this response; item properties notify their own listeners.
        ''' </summary>
        Public Property eLancamentoJira() As RunnerLancamentoFromIssueWorkLogDTO()
            Get
                Return Me.eLancamentoJiraField
            End Get
            Set
                ' After this store, eLancamentoJira returns the same array object that was
                ' assigned.
                Me.eLancamentoJiraField = value
                Me.RaisePropertyChanged("eLancamentoJira")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Listeners of the bulk response are called with this object as the sender, not with
            ' an item of the array.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
End Namespace
