''' <summary>
''' Ajudas dos testes: pasta de dados temporária e execução do programa como o README indica.
''' </summary>
Public Module Ajuda

    Public ReadOnly Property Programa As String
        Get
            Return GetType(WelnoLia.TcpServerExample).Assembly.Location
        End Get
    End Property

    Public Function NovaPasta() As String
        Dim strPasta As String = Path.Combine(Path.GetTempPath(), "welnolia-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strPasta)
        Return strPasta
    End Function

    ''' <summary>Corre WelnoLia.exe na pasta dada com os argumentos dados e espera pelo fim.</summary>
    Public Function Executar(ByVal strPasta As String, ByVal strArgumentos As String, Optional ByVal intSegundos As Integer = 120) As Integer
        Dim Info As New ProcessStartInfo("mono", """" & Programa & """ " & strArgumentos)
        Info.WorkingDirectory = strPasta
        Info.UseShellExecute = False
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using Processo As Process = Process.Start(Info)
            If Not Processo.WaitForExit(intSegundos * 1000) Then
                Processo.Kill()
                Throw New TimeoutException("WelnoLia " & strArgumentos)
            End If
            Return Processo.ExitCode
        End Using
    End Function

End Module
