' Starts communication with a numbered clock. When MsgOk is 2 it announces the clock number, and
' it returns False whether or not an error occurs.
Partial Public Class frmRelogiosHV
    Private Declare Function GetTickCount Lib "kernel32" () As Long

    Public Const SDK_PLAYMPEG4 = 1
    Public Const SDK_HCNETSDK = 2

    Public Function iniciarComunicacaoRelogioHV(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long) As Boolean

        On Error GoTo TrataErro

        Dim Result As Boolean = False

        If MsgOk = 2 Then MsgBox("Iniciar comunicação com relógio nº " & Num_Relogio)

        Return Result
TrataErro:
        Return Result
    End Function
End Class
