''' <summary>
''' Relógios ZK: frmRelogiosZK como Main2 o abre. Cada relógio simulado é o ficheiro
''' ZK_&lt;endereço&gt;.txt da pasta de dados (formato no cabeçalho de stubs/zkemkeeper.vb).
''' </summary>
Public Class RelogiosZKTestes

    Private Shared Function Opcoes(ByVal strPasta As String) As String
        Return " /MSGOK=0 /MSGLOG=1 /DIRECTORIAAPLICACAO=" & strPasta
    End Function

    ''' <summary>Corre uma operação que fica aberta (14, 15): junta a linha ao registo do relógio
    ''' a cada segundo até blnFeito, e termina o programa.</summary>
    Private Shared Function ExecutarOnline(ByVal strPasta As String, ByVal strArgumentos As String, ByVal strLinha As String, ByVal blnFeito As Func(Of Boolean)) As Boolean
        Dim Info As New ProcessStartInfo("mono", """" & Programa & """ " & strArgumentos)
        Info.WorkingDirectory = strPasta
        Info.UseShellExecute = False
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using Processo As Process = Process.Start(Info)
            Try
                For i As Integer = 1 To 60
                    File.AppendAllText(Path.Combine(strPasta, "ZK_127.0.0.1.txt"), strLinha & vbLf)
                    System.Threading.Thread.Sleep(1000)
                    If blnFeito() Then Return True
                Next
                Return False
            Finally
                Processo.Kill()
            End Try
        End Using
    End Function

    <Fact>
    Public Sub RecolhaDeDoisRelogiosParaFicheiroApagaORegistoEAssinalaORelogioSemLigacao()
        Dim strPasta As String = NovaPasta()
        Dim strSaida As String = Path.Combine(strPasta, "Registos.txt")
        File.WriteAllLines(Path.Combine(strPasta, "ZK_127.0.0.1.txt"), {"LOG|5|1|0|2026-03-02 08:01:10|0", "LOG|7|15|1|2026-03-02 17:30:05|3"})
        File.WriteAllLines(Path.Combine(strPasta, "ZK_127.0.0.2.txt"), {"LOG|0012|1|0|2026-03-03 09:00:00|4"})

        Assert.Equal(0, Executar(strPasta, "/OPERACAO=1 /RELOGIO=ZK_P;ZK_C /IP=127.0.0.1;127.0.0.2;127.0.0.9 /NUMRELOGIO=1;2;3 /APAGAR=1 /FICHEIROTXT=" & strSaida & Opcoes(strPasta)))

        Dim Linhas() As String = File.ReadAllLines(strSaida)
        Assert.Equal(3, Linhas.Length)
        Assert.StartsWith("1,5,", Linhas(0))
        Assert.Contains("08:01:10", Linhas(0))
        Assert.StartsWith("1,7,", Linhas(1))
        Assert.EndsWith(",1,3, 15", Linhas(1))
        Assert.StartsWith("2,12,", Linhas(2))
        Assert.Empty(File.ReadAllLines(Path.Combine(strPasta, "ZK_127.0.0.1.txt")))
        Assert.Empty(File.ReadAllLines(Path.Combine(strPasta, "ZK_127.0.0.2.txt")))
        Dim strLog As String = File.ReadAllText(Path.Combine(strPasta, "LigacaoEquip.Log"))
        Assert.Contains("Recolha de (2) registos do relógio 1, efectuada com sucesso.", strLog)
        Assert.Contains("Recolha de (1) registo do relógio 2, efectuada com sucesso.", strLog)
        Assert.Contains("Erro na ligação ao relógio nº  3", strLog)
    End Sub

    <Fact>
    Public Sub LerUtilizadoresParaFicheiro()
        Dim strPasta As String = NovaPasta()
        Dim strSaida As String = Path.Combine(strPasta, "Utilizadores.txt")
        File.WriteAllLines(Path.Combine(strPasta, "ZK_127.0.0.1.txt"), {"USER|5|Ana|1234|0|1|123456|1|", "USER|7|Rui||14|0|777|2|"})

        Assert.Equal(0, Executar(strPasta, "/OPERACAO=16 /RELOGIO=ZK_C /IP=127.0.0.1 /NUMRELOGIO=1 /FICHEIROTXT=" & strSaida & Opcoes(strPasta)))

        Assert.Equal({"1,5,Ana,0,True,123456", "1,7,Rui,14,False,777"}, File.ReadAllLines(strSaida))
    End Sub

    <Fact>
    Public Sub EliminarUtilizadoresDoFicheiro()
        Dim strPasta As String = NovaPasta()
        Dim strRelogio As String = Path.Combine(strPasta, "ZK_127.0.0.1.txt")
        File.WriteAllLines(strRelogio, {"USER|5|Ana||0|1||1|", "FP|5|0|1|TPL5", "USER|7|Rui||0|1||1|"})
        File.WriteAllLines(Path.Combine(strPasta, "Apagar.txt"), {"1,5"})

        Assert.Equal(0, Executar(strPasta, "/OPERACAO=18 /RELOGIO=ZK /IP=127.0.0.1 /NUMRELOGIO=1 /FICHEIROTXT=" & Path.Combine(strPasta, "Apagar.txt") & Opcoes(strPasta)))

        Assert.Equal({"USER|7|Rui||0|1||1|"}, File.ReadAllLines(strRelogio))
    End Sub

    <Fact>
    Public Sub PontoOnlineRegistaCadaMarcacaoDoRelogio()
        Dim strPasta As String = NovaPasta()
        Dim strSaida As String = Path.Combine(strPasta, "Online.txt")
        File.WriteAllText(Path.Combine(strPasta, "ZK_127.0.0.1.txt"), "")

        Assert.True(ExecutarOnline(strPasta, "/OPERACAO=14 /RELOGIO=ZK_C /IP=127.0.0.1 /NUMRELOGIO=1 /FICHEIROTXT=" & strSaida & Opcoes(strPasta),
                                   "LOG|5|1|0|2026-03-02 08:01:10|0", Function() File.Exists(strSaida)))

        Assert.StartsWith("1,5,02-03-2026 08:01:10,0,checkIn,1,0", File.ReadAllLines(strSaida)(0))
    End Sub

End Class
