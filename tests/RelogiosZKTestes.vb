''' <summary>
''' Relógios ZK: frmRelogiosZK como Main2 o abre, pelo programa arrancado como o README indica.
''' Cada relógio simulado é o ficheiro ZK_&lt;endereço&gt;.txt da pasta (formato em stubs/zkemkeeper.vb).
''' </summary>
Public Class RelogiosZKTestes

    ''' <summary>Pasta com a base Access (Cronos.db e cronos.mdw) e o relógio 127.0.0.1.</summary>
    Private Shared Function Preparar(ByRef strBase As String, ByVal Relogio() As String, ParamArray Instrucoes() As String) As String
        Dim strPasta As String = NovaPasta()
        strBase = NovaBaseDados(strPasta, Instrucoes)
        File.WriteAllText(Path.Combine(strPasta, "cronos.mdw"), "")
        File.WriteAllLines(Path.Combine(strPasta, "ZK_127.0.0.1.txt"), Relogio)
        Return strPasta
    End Function

    Private Shared Function Opcoes(ByVal strPasta As String, ByVal strBase As String) As String
        Return " /BASEACCESSCRONOS=" & strBase & " /MSGOK=0 /MSGLOG=1 /DIRECTORIAAPLICACAO=" & strPasta
    End Function

    ''' <summary>Corre uma operação que fica aberta (14, 15): junta a linha ao registo do relógio a
    ''' cada segundo até strSaida existir, e termina o programa.</summary>
    Private Shared Function ExecutarOnline(ByVal strPasta As String, ByVal strArgumentos As String, ByVal strLinha As String, ByVal strSaida As String) As Boolean
        Dim Info As New ProcessStartInfo("mono", """" & Programa & """ " & strArgumentos)
        Info.WorkingDirectory = strPasta
        Info.UseShellExecute = False
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using Processo As Process = Process.Start(Info)
            Try
                For i As Integer = 1 To 60
                    File.AppendAllText(Path.Combine(strPasta, "ZK_127.0.0.1.txt"), strLinha & vbLf)
                    System.Threading.Thread.Sleep(1000)
                    If File.Exists(strSaida) Then Return True
                Next
                Return False
            Finally
                Processo.Kill()
            End Try
        End Using
    End Function

    <Fact>
    Public Sub RecolhaDeDoisRelogiosGravaPontoEFicheiroApagaORegistoEAssinalaORelogioSemLigacao()
        Dim strBase As String = ""
        Dim strPasta As String = Preparar(strBase, {"DEVICE|SN0001", "LOG|5|1|0|2026-03-02 08:01:10|0", "LOG|7|15|1|2026-03-02 17:30:05|3"},
            "INSERT INTO sisConfiguracaoGeral (Codigo, DataUltimaRecolha, LerNumerosNaoIdentificados) VALUES (1, '2026-01-01', -1)",
            "INSERT INTO sisConfiguracaoRelogios (TipoRelogio, Relogio) VALUES (1, 1)")
        File.WriteAllLines(Path.Combine(strPasta, "ZK_127.0.0.2.txt"), {"DEVICE|SN0002", "LOG|0012|1|0|2026-03-03 09:00:00|4"})
        Dim strSaida As String = Path.Combine(strPasta, "Registos.txt")

        Assert.Equal(0, Executar(strPasta, "/OPERACAO=1 /RELOGIO=ZK_P;ZK_C /IP=127.0.0.1;127.0.0.2;127.0.0.9 /NUMRELOGIO=1;2;3 /IDRELOGIO=1 /APAGAR=1 /FICHEIROTXT=" & strSaida & Opcoes(strPasta, strBase)))

        Assert.Equal({"5|2026-03-02 08:01:00|1|0", "7|2026-03-02 17:30:00|1|1", "12|2026-03-03 09:00:00|2|0"},
                     Consultar(strBase, "SELECT NumeroEmpregado, DataHora, Relogio, Funcao FROM Ponto ORDER BY DataHora"))
        Assert.Equal({"SN0002"}, Consultar(strBase, "SELECT NumeroSerie FROM sisConfiguracaoRelogios"))
        Dim Linhas() As String = File.ReadAllLines(strSaida)
        Assert.Equal(3, Linhas.Length)
        Assert.StartsWith("1,7,", Linhas(1))
        Assert.EndsWith(",1,3, 15", Linhas(1))
        Assert.Equal({"DEVICE|SN0001"}, File.ReadAllLines(Path.Combine(strPasta, "ZK_127.0.0.1.txt")))
        Assert.Equal({"DEVICE|SN0002"}, File.ReadAllLines(Path.Combine(strPasta, "ZK_127.0.0.2.txt")))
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

        Assert.Equal(0, Executar(strPasta, "/OPERACAO=16 /RELOGIO=ZK_C /IP=127.0.0.1 /NUMRELOGIO=1 /FICHEIROTXT=" & strSaida & " /MSGOK=0 /DIRECTORIAAPLICACAO=" & strPasta))

        Assert.Equal({"1,5,Ana,0,True,123456", "1,7,Rui,14,False,777"}, File.ReadAllLines(strSaida))
    End Sub

    <Fact>
    Public Sub UtilizadoresLidosParaABaseComHorariosDeAcessoEEnviadosComCartoes()
        Dim strBase As String = ""
        Dim strPasta As String = Preparar(strBase, {"DEVICE|SN0001"},
            "INSERT INTO Objectos VALUES (1, 40, 'Ana'), (2, 40, 'Rui')",
            "INSERT INTO Pessoal (NumeroEmpregado, Nome, IdObjecto, Processar) VALUES (5, 'Ana Silva', 1, -1), (7, 'Rui Costa', 2, -1)",
            "INSERT INTO ConversaoNumCartaoNumEmp (NumeroCartaoPonto, NumeroEmpregado, CodigoCartao, SenhaRelogio, TipoUtilizador, Activo, GrupoHorarioAcesso, HorariosAcesso) VALUES (105, 5, '123456', '99', 0, -1, 2, '1:2'), (7, 7, NULL, NULL, 14, 0, NULL, NULL)")
        File.WriteAllLines(Path.Combine(strPasta, "ZK_127.0.0.2.txt"), {"DEVICE|SN0002", "USER|9|Eva||0|1||3|2:4"})

        Assert.Equal(0, Executar(strPasta, "/OPERACAO=16 /RELOGIO=ZK /IP=127.0.0.2 /NUMRELOGIO=1" & Opcoes(strPasta, strBase)))
        Assert.Equal({"9|3|2:4"}, Consultar(strBase, "SELECT NumeroEmpregado, GrupoHorarioAcesso, HorariosAcesso FROM ConversaoNumCartaoNumEmp WHERE NumeroEmpregado = 9"))

        Consultar(strBase, "UPDATE Pessoal SET Processar = -1")
        Assert.Equal(0, Executar(strPasta, "/OPERACAO=17 /RELOGIO=ZK /IP=127.0.0.1 /NUMRELOGIO=1" & Opcoes(strPasta, strBase)))

        Assert.Equal({"DEVICE|SN0001", "USER|105|Ana|99|0|1|123456|2|1:2", "USER|7|Rui||14|0||1|", "USER|9|Eva||0|1||3|2:4"}, File.ReadAllLines(Path.Combine(strPasta, "ZK_127.0.0.1.txt")))
    End Sub

    <Fact>
    Public Sub LerUtilizadoresSaltaONumeroNaoNumerico()
        Dim strPasta As String = NovaPasta()
        Dim strSaida As String = Path.Combine(strPasta, "Utilizadores.txt")
        File.WriteAllLines(Path.Combine(strPasta, "ZK_127.0.0.1.txt"), {"USER|A7|Eva||0|1||1|", "USER|5|Ana|1234|0|1|123456|1|"})

        Assert.Equal(0, Executar(strPasta, "/OPERACAO=16 /RELOGIO=ZK_C /IP=127.0.0.1 /NUMRELOGIO=1 /FICHEIROTXT=" & strSaida & " /MSGOK=0 /DIRECTORIAAPLICACAO=" & strPasta))

        Assert.Equal({"1,5,Ana,0,True,123456"}, File.ReadAllLines(strSaida))
    End Sub

    <Fact>
    Public Sub EnviarUtilizadoresSemNomeNemTipoNaoHerdaODoAnterior()
        Dim strBase As String = ""
        Dim strPasta As String = Preparar(strBase, {"DEVICE|SN0001"},
            "INSERT INTO Objectos VALUES (1, 40, 'Ana'), (2, 40, NULL)",
            "INSERT INTO Pessoal (NumeroEmpregado, Nome, IdObjecto, Processar) VALUES (5, 'Ana Silva', 1, -1), (7, 'Rui Costa', 2, -1)",
            "INSERT INTO ConversaoNumCartaoNumEmp (NumeroCartaoPonto, NumeroEmpregado, TipoUtilizador, Activo) VALUES (5, 5, 14, -1), (7, 7, NULL, -1)")

        Assert.Equal(0, Executar(strPasta, "/OPERACAO=17 /RELOGIO=ZK_C /IP=127.0.0.1 /NUMRELOGIO=1" & Opcoes(strPasta, strBase)))

        Assert.Equal({"DEVICE|SN0001", "USER|5|Ana||14|1||1|", "USER|7|||0|1||1|"}, File.ReadAllLines(Path.Combine(strPasta, "ZK_127.0.0.1.txt")))
    End Sub

    <Fact>
    Public Sub EliminarUtilizadoresDoFicheiro()
        Dim strPasta As String = NovaPasta()
        Dim strRelogio As String = Path.Combine(strPasta, "ZK_127.0.0.1.txt")
        File.WriteAllLines(strRelogio, {"USER|5|Ana||0|1||1|", "FP|5|0|1|TPL5", "USER|7|Rui||0|1||1|"})
        File.WriteAllLines(Path.Combine(strPasta, "Apagar.txt"), {"1,5"})

        Assert.Equal(0, Executar(strPasta, "/OPERACAO=18 /RELOGIO=ZK /IP=127.0.0.1 /NUMRELOGIO=1 /FICHEIROTXT=" & Path.Combine(strPasta, "Apagar.txt") & " /MSGOK=0 /DIRECTORIAAPLICACAO=" & strPasta))

        Assert.Equal({"USER|7|Rui||0|1||1|"}, File.ReadAllLines(strRelogio))
    End Sub

    <Fact>
    Public Sub DigitaisLidasParaABaseEnviadasParaOutroRelogioEEliminadas()
        Dim strBase As String = ""
        Dim strPasta As String = Preparar(strBase, {"DEVICE|SN0001|Ver 6.60", "USER|5|Ana||0|1||1|", "USER|7|Rui||0|1||1|", "FP|5|0|1|TPLANA0", "FP|5|1|1|TPLANA1", "FP|7|0|1|TPLRUI0"})
        Dim strNovo As String = Path.Combine(strPasta, "ZK_127.0.0.2.txt")
        File.WriteAllLines(strNovo, {"DEVICE|SN0002|Ver 6.60"})

        Assert.Equal(0, Executar(strPasta, "/OPERACAO=3 /RELOGIO=ZK_C /IP=127.0.0.1 /NUMRELOGIO=1" & Opcoes(strPasta, strBase)))
        Assert.Equal({"5|11|TPLANA0", "5|12|TPLANA1", "7|11|TPLRUI0"}, Consultar(strBase, "SELECT NumeroEmpregado, Contador, Memo FROM ObjectosImagens INNER JOIN Pessoal ON Pessoal.IdObjecto = ObjectosImagens.IdObjecto WHERE TipoImagem = 41 ORDER BY NumeroEmpregado, Contador"))

        Consultar(strBase, "UPDATE Pessoal SET Processar = -1")
        Assert.Equal(0, Executar(strPasta, "/OPERACAO=4 /RELOGIO=ZK_C /IP=127.0.0.2 /NUMRELOGIO=1" & Opcoes(strPasta, strBase)))
        Assert.Equal({"DEVICE|SN0002|Ver 6.60", "USER|5|Ana||0|1||1|", "FP|5|0|1|TPLANA0", "FP|5|1|1|TPLANA1", "USER|7|Rui||0|1||1|", "FP|7|0|1|TPLRUI0"}, File.ReadAllLines(strNovo))

        Assert.Equal(0, Executar(strPasta, "/OPERACAO=5 /RELOGIO=ZK_C /IP=127.0.0.2 /NUMRELOGIO=1" & Opcoes(strPasta, strBase)))
        Assert.Equal({"DEVICE|SN0002|Ver 6.60", "USER|5|Ana||0|1||1|", "USER|7|Rui||0|1||1|"}, File.ReadAllLines(strNovo))
    End Sub

    <Fact>
    Public Sub DigitaisDeRelogioNaoSSRVoltamAoMesmoDedoNoEventoPendente()
        Dim strBase As String = ""
        Dim strPasta As String = Preparar(strBase, {"DEVICE|SN0001", "USER|5|Ana||0|1||1|", "USER|7|Rui||0|1||1|", "FP|5|0|1|TPLANA0", "FP|5|1|1|TPLANA1", "FP|7|0|1|TPLRUI0"},
            "INSERT INTO sisConfiguracaoRelogios (TipoRelogio, Relogio, Versao) VALUES (1, 1, 9)",
            "INSERT INTO sisEventos (Contador, TipoEvento, Status) VALUES (1, 20, 1), (2, 20, NULL)")
        Dim strNovo As String = Path.Combine(strPasta, "ZK_127.0.0.2.txt")
        File.WriteAllLines(strNovo, {"DEVICE|SN0002"})

        Assert.Equal(0, Executar(strPasta, "/OPERACAO=3 /RELOGIO=ZK /IP=127.0.0.1 /NUMRELOGIO=1 /IDRELOGIO=1" & Opcoes(strPasta, strBase)))
        Assert.Equal({"2|5", "2|7"}, Consultar(strBase, "SELECT Evento, NumeroEmpregado FROM sisEventosPessoal ORDER BY Evento, NumeroEmpregado"))
        Assert.Equal({"1|1", "2|1"}, Consultar(strBase, "SELECT Contador, Status FROM sisEventos ORDER BY Contador"))

        Consultar(strBase, "UPDATE Pessoal SET Processar = -1")
        Assert.Equal(0, Executar(strPasta, "/OPERACAO=4 /RELOGIO=ZK /IP=127.0.0.2 /NUMRELOGIO=1 /IDRELOGIO=1" & Opcoes(strPasta, strBase)))
        Assert.Equal({"DEVICE|SN0002", "USER|5|Ana||0|1||1|", "FP|5|0|0|TPLANA0", "FP|5|1|0|TPLANA1", "USER|7|Rui||0|1||1|", "FP|7|0|0|TPLRUI0"}, File.ReadAllLines(strNovo))
    End Sub

    <Fact>
    Public Sub PontoERefeicaoOnlineRegistamCadaMarcacaoDoRelogio()
        Dim strBase As String = ""
        Dim strPasta As String = Preparar(strBase, {},
            "INSERT INTO sisConfiguracaoGeral (Codigo) VALUES (1)",
            "INSERT INTO Pessoal (NumeroEmpregado, Nome, TipoEmpregado) VALUES (5, 'Ana', 1)",
            "INSERT INTO ConversaoNumCartaoNumEmp (NumeroCartaoPonto, NumeroEmpregado) VALUES (5, 5)",
            "INSERT INTO FixaTipoEmpregados VALUES (1, 0, 0, -1, 0, 0, 0)",
            "INSERT INTO Refeicoes VALUES (3, 'Bacalhau', 2)")
        Dim strArgumentos As String = " /RELOGIO=ZK_C /IP=127.0.0.1 /NUMRELOGIO=1 /FICHEIROTXT=" & Path.Combine(strPasta, "Online") & Opcoes(strPasta, strBase)

        Assert.True(ExecutarOnline(strPasta, "/OPERACAO=14" & strArgumentos, "LOG|5|1|0|2026-03-02 08:01:10|0", Path.Combine(strPasta, "Online")))
        Assert.StartsWith("1,5,02-03-2026 08:01:10,0,checkIn,1,0", File.ReadAllLines(Path.Combine(strPasta, "Online"))(0))
        Assert.Equal("5|2026-03-02 08:01:00|1", Consultar(strBase, "SELECT NumeroEmpregado, DataHora, Relogio FROM Ponto")(0))

        File.Delete(Path.Combine(strPasta, "Online"))
        Assert.True(ExecutarOnline(strPasta, "/OPERACAO=15" & strArgumentos, "LOG|5|1|0|2026-03-02 12:31:00|3", Path.Combine(strPasta, "Online")))
        Assert.Equal("5|2|3|1", Consultar(strBase, "SELECT NumeroEmpregado, TipoRefeicao, Refeicao, Relogio FROM RefeicoesUtente")(0))

        ' Com o serviço web e o módulo de obras, o código de trabalho na gama dos cartões de obra vai para PontoObras.
        Consultar(strBase, "UPDATE sisConfiguracaoGeral SET Aplicacao = 'Cronos Obras', NumeroCartaoObrasInicio = 100, NumeroCartaoObrasFim = 199")
        File.Delete(Path.Combine(strPasta, "Online"))
        Dim Servico As Process = Nothing
        Dim strCronosWeb As String = IniciarServico(strBase, Servico)
        Try
            Assert.True(ExecutarOnline(strPasta, "/OPERACAO=14 /IDRELOGIO=1 /CRONOSWEB=" & strCronosWeb & "/cw" & strArgumentos, "LOG|5|1|0|2026-03-03 08:01:10|150", Path.Combine(strPasta, "Online")))
        Finally
            Servico.Kill()
        End Try
        Assert.Equal({"5|150"}, Consultar(strBase, "SELECT NumeroEmpregado, OrdemTrabalho FROM PontoObras"))
    End Sub

    ''' <summary>Uma refeição marcada no relógio para hoje (Data com hora, como os Insert a gravam) fica efectuada ao passar o cartão.</summary>
    <Fact>
    Public Sub RefeicaoOnlineMarcadaParaHojeFicaEfectuada()
        Dim strBase As String = ""
        Dim strPasta As String = Preparar(strBase, {},
            "INSERT INTO sisConfiguracaoGeral (Codigo) VALUES (1)",
            "INSERT INTO Pessoal (NumeroEmpregado, Nome, TipoEmpregado) VALUES (5, 'Ana', 1)",
            "INSERT INTO ConversaoNumCartaoNumEmp (NumeroCartaoPonto, NumeroEmpregado) VALUES (5, 5)",
            "INSERT INTO FixaTipoEmpregados VALUES (1, 0, 0, -1, 0, 0, 0)",
            "INSERT INTO Refeicoes VALUES (3, 'Bacalhau', 2)",
            "INSERT INTO RefeicoesUtente (NumeroEmpregado, Data, DataHora, TipoRefeicao, Refeicao, Relogio, Efectuada) VALUES (5, '" & Format(Today, "yyyy-MM-dd") & " 12:30', '" & Format(Today.AddDays(-1), "yyyy-MM-dd") & " 12:30', 2, 3, 1, 0)")
        Dim strArgumentos As String = " /RELOGIO=ZK_C /IP=127.0.0.1 /NUMRELOGIO=1 /FICHEIROTXT=" & Path.Combine(strPasta, "Online") & Opcoes(strPasta, strBase)

        Assert.True(ExecutarOnline(strPasta, "/OPERACAO=15" & strArgumentos, "LOG|5|1|0|" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "|3", Path.Combine(strPasta, "Online")))
        Assert.Equal({"1"}, Consultar(strBase, "SELECT Efectuada <> 0 FROM RefeicoesUtente WHERE date(Data) = '" & Format(Today, "yyyy-MM-dd") & "'"))
    End Sub

    <Fact>
    Public Sub PontoOnlineComServicoWebInacessivelFicaGravado()
        Dim strBase As String = ""
        Dim strPasta As String = Preparar(strBase, {},
            "INSERT INTO sisConfiguracaoGeral (Codigo) VALUES (1)",
            "INSERT INTO Pessoal (NumeroEmpregado, Nome, TipoEmpregado) VALUES (5, 'Ana', 1)",
            "INSERT INTO ConversaoNumCartaoNumEmp (NumeroCartaoPonto, NumeroEmpregado) VALUES (5, 5)")
        Dim strSaida As String = Path.Combine(strPasta, "Online")

        Assert.True(ExecutarOnline(strPasta, "/OPERACAO=14 /RELOGIO=ZK_C /IP=127.0.0.1 /NUMRELOGIO=1 /CRONOSWEB=http://127.0.0.1:" & PortaLivre() & "/cw /FICHEIROTXT=" & strSaida & Opcoes(strPasta, strBase), "LOG|5|1|0|2026-03-02 08:01:10|0", strSaida))
        Assert.Equal("5|2026-03-02 08:01:00|1", Consultar(strBase, "SELECT NumeroEmpregado, DataHora, Relogio FROM Ponto")(0))
    End Sub

    <Fact>
    Public Sub CopiaDeSegurancaComLinhaSemCamposFicaParaNovoEnvio()
        Dim strPasta As String = NovaPasta()
        Dim strBase As String = NovaBaseDados(strPasta, "INSERT INTO sisConfiguracaoGeral (Codigo, DataUltimaRecolha, LerNumerosNaoIdentificados) VALUES (1, '2026-01-01', 0)", "INSERT INTO Pessoal (NumeroEmpregado, Nome) VALUES (5, 'Ana')")
        File.WriteAllLines(Path.Combine(strPasta, "ZK_127.0.0.1.txt"), {"DEVICE|SN0001"})
        File.WriteAllLines(Path.Combine(strPasta, "Backup.txt"), {"1,5,2026-12-14 08:30:00,0,0, 0, SN0001, Erro", "9 2026-12-14 08:31 Número Cartão deconhecido."})
        Dim Servico As Process = Nothing
        Dim strCronosWeb As String = IniciarServico(strBase, Servico)
        Try
            Assert.Equal(0, Executar(strPasta, "/OPERACAO=1 /RELOGIO=ZK_C /IP=127.0.0.1 /NUMRELOGIO=1 /CRONOSWEB=" & strCronosWeb & " /MSGOK=0 /DIRECTORIAAPLICACAO=" & strPasta))
        Finally
            Servico.Kill()
        End Try

        Assert.Equal({"5|2026-12-14 08:30:00"}, Consultar(strBase, "SELECT NumeroEmpregado, DataHora FROM Ponto"))
        Assert.True(File.Exists(Path.Combine(strPasta, "Backup.txt")))
    End Sub

End Class
