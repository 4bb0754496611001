''' <summary>
''' Importação de ficheiros de ponto (operações 20 e 23): frmLerTxt como Main2 o abre.
''' </summary>
Public Class ImportacaoPontoTestes

    ''' <summary>Lê as opções como lerParametros e abre o formulário por Main2, na pasta de dados.</summary>
    Private Shared Sub Abrir(ByVal strPasta As String, ByVal intOperacao As Integer, ByVal ParamArray Opcoes() As String)
        ' Os campos que outros testes deixam preenchidos voltam ao valor com que Main começa
        Principal.CronosWeb = "" : Principal.BaseAccessCronos = "" : Principal.BaseSqlCronos = "" : Principal.BaseSql = "" : Principal.strServidor = ""
        Principal.FicheiroTXT = "" : Principal.FicheiroImportacao = "" : Principal.DirectoriaArquivo = "" : Principal.FicheiroTXTDestino = ""
        Principal.intIdRelogio = 0 : Principal.dtDataUltimaRecolha = Nothing
        Dim Parametros(20) As String
        Array.Copy(Opcoes, Parametros, Opcoes.Length)
        Principal.lerParametros(Parametros, "", Principal.Operacoes)
        Principal.MsgOk = 0
        Principal.DirectoriaAplicacao = strPasta
        ChDir(strPasta)
        Principal.IntOperacao = intOperacao

        Principal.Main2({""}, "")

        For Each Janela As Windows.Forms.Form In Windows.Forms.Application.OpenForms.OfType(Of frmLerTxt).ToList()
            Janela.Close()
        Next
    End Sub

    <Fact>
    Public Sub FicheirosTxtPorSeparadorEPosicaoParaABaseArquivadosECartaoDesconhecidoEmBackup()
        Dim strPasta As String = NovaPasta()
        Dim strBase As String = NovaBaseDados(strPasta,
            "INSERT INTO Pessoal (NumeroEmpregado, Nome) VALUES (5, 'Ana')",
            "INSERT INTO Pessoal (NumeroEmpregado, Nome) VALUES (7, 'Rui')",
            "INSERT INTO ConversaoNumCartaoNumEmp (NumeroCartaoPonto, NumeroEmpregado) VALUES (1007, 7)")
        File.WriteAllText(Path.Combine(strPasta, "cronos.mdw"), "")
        File.WriteAllLines(Path.Combine(strPasta, "Ponto1.txt"), {"1,5,2026-03-02 08:00", "1,999,2026-03-02 09:00"})
        File.WriteAllLines(Path.Combine(strPasta, "Ponto2.txt"), {"02001007 2026-03-02 17:00"})
        Dim strArquivo As String = Path.Combine(strPasta, "Arquivo")

        Abrir(strPasta, 20, "/BASEACCESSCRONOS=" & strBase, "/FICHEIROTXT=.\Ponto*.txt", "/DIRECTORIAARQUIVO=" & strArquivo,
              "/FICHNUMERORELOGIO=1,2", "/FICHNUMEROEMPREGADO=3,6", "/FICHDATAHORA=10,16")

        Assert.Equal({"5|2026-03-02 08:00:00|1", "7|2026-03-02 17:00:00|2"}, Consultar(strBase, "SELECT NumeroEmpregado, DataHora, Relogio FROM Ponto ORDER BY DataHora"))
        Dim strBackup As String = File.ReadAllText(Path.Combine(strPasta, "Backup.txt"))
        Assert.StartsWith(" 999 ", strBackup)
        Assert.Contains("'Pessoal'", strBackup)
        Assert.Equal({"1,5,2026-03-02 08:00", "1,999,2026-03-02 09:00"}, File.ReadAllLines(Path.Combine(strArquivo, "F260302.Txt")))
        Assert.Equal({"02001007 2026-03-02 17:00"}, File.ReadAllLines(Path.Combine(strArquivo, "F260302A.Txt")))
        Assert.Empty(Directory.GetFiles(strPasta, "Ponto*"))
    End Sub

    <Fact>
    Public Sub FicheiroTxtComOSeparadorIndicado()
        Dim strPasta As String = NovaPasta()
        Dim strBase As String = NovaBaseDados(strPasta, "INSERT INTO Pessoal (NumeroEmpregado, Nome) VALUES (5, 'Ana')")
        File.WriteAllText(Path.Combine(strPasta, "cronos.mdw"), "")
        File.WriteAllLines(Path.Combine(strPasta, "Ponto1.txt"), {"1;5;2026-03-02 08:00"})

        Abrir(strPasta, 20, "/BASEACCESSCRONOS=" & strBase, "/FICHEIROTXT=.\Ponto1.txt", "/FICHSEPARADOR=;")

        Assert.Equal({"5|2026-03-02 08:00:00|1"}, Consultar(strBase, "SELECT NumeroEmpregado, DataHora, Relogio FROM Ponto"))
    End Sub

    <Fact>
    Public Sub OsRegistosDoProgramaNaPastaNaoSaoLidosComoPonto()
        Dim strPasta As String = NovaPasta()
        Dim strBase As String = NovaBaseDados(strPasta, "INSERT INTO Pessoal (NumeroEmpregado, Nome) VALUES (5, 'Ana')")
        File.WriteAllText(Path.Combine(strPasta, "cronos.mdw"), "")
        File.WriteAllLines(Path.Combine(strPasta, "Ponto1.txt"), {"1,5,2026-03-02 08:00"})
        File.WriteAllLines(Path.Combine(strPasta, "ErrosWS.txt"), {"01-03-2026 10:00:00 Erro"})
        File.WriteAllLines(Path.Combine(strPasta, "WelnoLia_Log.txt"), {"01-03-2026 10:00:00 Início"})

        Abrir(strPasta, 20, "/BASEACCESSCRONOS=" & strBase, "/FICHEIROTXT=.\*.txt", "/DIRECTORIAARQUIVO=" & Path.Combine(strPasta, "Arquivo"))

        Assert.Equal({"5|2026-03-02 08:00:00|1"}, Consultar(strBase, "SELECT NumeroEmpregado, DataHora, Relogio FROM Ponto"))
        Assert.Equal("01-03-2026 10:00:00 Erro", File.ReadAllLines(Path.Combine(strPasta, "ErrosWS.txt"))(0))
        Assert.Equal("01-03-2026 10:00:00 Início", File.ReadAllLines(Path.Combine(strPasta, "WelnoLia_Log.txt"))(0))
    End Sub

    <Fact>
    Public Sub FicheiroTxtParaOServicoWebPedeOProcessamentoDosEmpregadosEDiasLidos()
        Dim strPasta As String = NovaPasta()
        Dim strBase As String = NovaBaseDados(strPasta,
            "INSERT INTO sisConfiguracaoGeral (Codigo, Aplicacao, DataUltimaRecolha) VALUES (1, 'Cronos', '2026-03-01')",
            "INSERT INTO Pessoal (NumeroEmpregado, Nome) VALUES (5, 'Ana')")
        File.WriteAllLines(Path.Combine(strPasta, "Ponto1.txt"), {"1,5,2026-03-02 08:00", "1,999,2026-03-03 09:00"})
        Dim Servico As Process = Nothing
        Dim strServico As String = IniciarServico(strBase, Servico) & "/cw"
        Try
            Abrir(strPasta, 20, "/CRONOSWEB=" & strServico, "/FICHEIROTXT=.\Ponto*.txt")
        Finally
            Servico.Kill()
        End Try

        Assert.Equal({"5|2026-03-02 08:00:00|1"}, Consultar(strBase, "SELECT NumeroEmpregado, DataHora, Relogio FROM Ponto"))
        Assert.Contains("1,999,2026-03-03 09:00,,, Erro: 2", File.ReadAllText(Path.Combine(strPasta, "ErrosWS.txt")))
        Assert.Equal({"12|5|999|2026-03-02 00:00:00|2026-03-03 00:00:00"}, Consultar(strBase, "SELECT TipoEvento, EmpregadoIni, EmpregadoFim, DataInicio, DataFim FROM sisEventos"))
    End Sub

    <Fact>
    Public Sub FicheiroCsvParaTabelaDoServicoWebPeloEsquema()
        Dim strPasta As String = NovaPasta()
        Dim strBase As String = NovaBaseDados(strPasta)
        Dim strCsv As String = Path.Combine(strPasta, "Obras.csv")
        File.WriteAllLines(strCsv, {"1;2041;A1;Cais;2026-03-02", "2;2042;B2;Armazem;2026-03-05"})
        Dim Servico As Process = Nothing
        Dim strServico As String = IniciarServico(strBase, Servico) & "/cw"
        Try
            Abrir(strPasta, 23, "/CRONOSWEB=" & strServico, "/FICHEIROIMPORTACAO=" & strCsv,
                  "/FICHTABELA1CAMPOS=Obras|Emissor=1;OrdemTrabalho=2;Oficina=3@Tipo=0;Descricao=4@Tipo=0;DataInicio=5@Tipo=2")
        Finally
            Servico.Kill()
        End Try

        Assert.Equal({"1|2041|A1|Cais|2026-03-02 00:00:00", "2|2042|B2|Armazem|2026-03-05 00:00:00"},
                     Consultar(strBase, "SELECT Emissor, OrdemTrabalho, Oficina, Descricao, DataInicio FROM Obras ORDER BY OrdemTrabalho"))
    End Sub

    <Fact>
    Public Sub TabelaColetaDaBaseSqlParaPontoDaBaseAccessEDoServicoWebDesdeAUltimaRecolha()
        Dim strPasta As String = NovaPasta()
        Dim strBase As String = NovaBaseDados(strPasta,
            "INSERT INTO sisConfiguracaoGeral (Codigo, Aplicacao, DataUltimaRecolha) VALUES (1, 'Cronos', '2026-03-01')",
            "INSERT INTO Pessoal (NumeroEmpregado, Nome) VALUES (5, 'Ana')",
            "INSERT INTO Pessoal (NumeroEmpregado, Nome) VALUES (7, 'Rui')",
            "INSERT INTO ConversaoNumCartaoNumEmp (NumeroCartaoPonto, NumeroEmpregado) VALUES (1007, 7)")
        File.WriteAllText(Path.Combine(strPasta, "cronos.mdw"), "")
        Dim strServidor As String = Path.Combine(strPasta, "Servidor")
        Directory.CreateDirectory(strServidor)
        NovaBaseDados(strServidor,
            "INSERT INTO Coleta VALUES (3, '5', '2026-03-02 08:00:00')",
            "INSERT INTO Coleta VALUES (3, '1007', '2026-03-02 08:05:00')",
            "INSERT INTO Coleta VALUES (4, '5', '2026-03-02 17:10:00')",
            "INSERT INTO Coleta VALUES (3, '5', '2026-02-27 08:00:00')")

        Abrir(strPasta, 20, "/BASEACCESSCRONOS=" & strBase, "/BASESQL=Servidor/Cronos.db", "/SERVIDOR=localhost", "/IDRELOGIO=3")

        Assert.Equal({"5|2026-03-02 08:00:00|3", "7|2026-03-02 08:05:00|3", "5|2026-03-02 17:10:00|4"},
                     Consultar(strBase, "SELECT NumeroEmpregado, DataHora, Relogio FROM Ponto ORDER BY DataHora"))
        Assert.Equal({"2026-03-02 00:00:00"}, Consultar(strBase, "SELECT DataUltimaRecolha FROM sisConfiguracaoGeral"))

        ' Pelo serviço web: cada registo chega uma vez
        Dim strWeb As String = NovaBaseDados(NovaPasta(),
            "INSERT INTO sisConfiguracaoGeral (Codigo, Aplicacao, DataUltimaRecolha) VALUES (1, 'Cronos', '2026-03-01')",
            "INSERT INTO Pessoal (NumeroEmpregado, Nome) VALUES (5, 'Ana'), (7, 'Rui')",
            "INSERT INTO ConversaoNumCartaoNumEmp (NumeroCartaoPonto, NumeroEmpregado) VALUES (1007, 7)")
        Dim Servico As Process = Nothing
        Dim strServico As String = IniciarServico(strWeb, Servico) & "/cw"
        Try
            Abrir(strPasta, 20, "/CRONOSWEB=" & strServico, "/BASESQL=Servidor/Cronos.db", "/SERVIDOR=localhost", "/IDRELOGIO=3")
        Finally
            Servico.Kill()
        End Try

        Assert.Equal({"5|2026-03-02 08:00:00|3", "7|2026-03-02 08:05:00|3", "5|2026-03-02 17:10:00|4"},
                     Consultar(strWeb, "SELECT NumeroEmpregado, DataHora, Relogio FROM Ponto ORDER BY DataHora"))
    End Sub

End Class
