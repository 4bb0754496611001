''' <summary>
''' Login form whose load handler only jumps to its exit; its error path shows a message naming
''' CronosWeb only when MsgOk is 2.
''' </summary>
Public Class frmLogin

    Private LogExecucao_Hide As Boolean

    Dim sair As Boolean

    Private Sub frmLogin_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error GoTo TrataErro

        GoTo FuncSair
TrataErro:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (frmlerTxt) CronosWeb: " & CronosWeb & " " & Err.Description, vbCritical, "Erro")
        End If
        Resume Next
FuncSair:
    End Sub

End Class
