' Stand-in for the COM object "wscript.shell" (Windows Script Host), which does not exist here.
' Only Run, the member the program calls: it writes the command or URL to WScriptShell.log in the
' current folder and hands it to the system's default handler (xdg-open under Mono), as Windows
' does with a URL.
<Runtime.InteropServices.ProgId("wscript.shell")>
Public Class WScriptShell

    Public Function Run(ByVal strComando As String, Optional ByVal intJanela As Integer = 1, Optional ByVal blnEsperar As Boolean = False) As Integer
        Dim strResultado As String = "ok"
        Try
            Dim Processo As Process = Process.Start(New ProcessStartInfo(strComando) With {.UseShellExecute = True})
            If blnEsperar AndAlso Processo IsNot Nothing Then Processo.WaitForExit()
        Catch ex As Exception
            strResultado = ex.Message
        End Try
        IO.File.AppendAllText("WScriptShell.log", Now.ToString("yyyy-MM-dd HH:mm:ss") & " Run " & strComando & " (" & strResultado & ")" & vbNewLine)
        Return 0
    End Function

End Class
