' Stand-in for the Dimep clock SDK (org.cesar.dmplight.watchComm, a device library that is not
' available here). Only the types frmRelogiosDimep declares and the members it calls; they hold
' the values they are given and talk to no device.
Namespace Global.org.cesar.dmplight.watchComm.api

    Public Interface IWatchCommEventVB6
    End Interface

    Public Interface IRelogio
    End Interface

    Public Interface IWatchComm
    End Interface

End Namespace

Namespace Global.org.cesar.dmplight.watchComm.impl

    Public Class TCPComm
        Public Endereco As String
        Public Porta As Integer

        Public Sub CreateTcpComm(ByVal strEndereco As String, ByVal intPorta As Integer)
            Endereco = strEndereco
            Porta = intPorta
        End Sub
    End Class

    Public Class WatchComm
        Public InfoRede(3) As String
        Public Activado As Boolean

        Public Sub SetNetInfo(ByVal strEndereco As String, ByVal strMascara As String, ByVal strGateway As String, ByVal strServidor As String)
            InfoRede = New String() {strEndereco, strMascara, strGateway, strServidor}
        End Sub

        Public Sub InitDevice()
        End Sub

        Public Sub FirstActivation(ByVal strNumero As String, ByVal strSenha As String)
            Activado = True
        End Sub
    End Class

    Public Class Util
    End Class

End Namespace
