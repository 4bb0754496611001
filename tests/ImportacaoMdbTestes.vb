Public Class ImportacaoMdbTestes

    <Fact>
    Public Sub Operacao40EnviaOsPontosDoFicheiroMdbDepoisDaUltimaRecolha()
        Dim strPasta As String = NovaPasta()
        Dim strBase As String = NovaBaseDados(strPasta,
            "INSERT INTO sisConfiguracaoGeral (Codigo, DataUltimaRecolha) VALUES (1, '2026-12-10 06:00:00')",
            "INSERT INTO Pessoal (NumeroEmpregado, Nome) VALUES (5, 'Ana')",
            "INSERT INTO Pessoal (NumeroEmpregado, Nome) VALUES (7, 'Rui')")
        ' O ficheiro do relógio: aqui um ficheiro SQLite com a tabela CheckInOut
        Dim strMdb As String = Path.Combine(strPasta, "Anviz.mdb")
        Consultar(strMdb, "CREATE TABLE CheckInOut (UserID INTEGER, CheckTime DATETIME)")
        Consultar(strMdb, "INSERT INTO CheckInOut VALUES (5, '2026-12-10 05:59:00'), (5, '2026-12-14 08:30:42'), (7, '2026-12-14 17:05:00')")
        Dim Servico As Process = Nothing
        Principal.CronosWeb = IniciarServico(strBase, Servico) & "/cw"
        Try
            ChDir(strPasta)
            Principal.DirectoriaAplicacao = strPasta
            Principal.MsgOk = 0
            Principal.strModeloRelogio = ""
            Principal.FicheiroTXT = Path.Combine(strPasta, "Registos.txt")
            Principal.DirectoriaArquivo = Path.Combine(strPasta, "Arquivo")
            Principal.IntOperacao = 40

            Principal.FicheiroMdb = strMdb
            Principal.Main2({""}, "")
            Principal.FicheiroMdb = Path.Combine(strPasta, "NaoExiste.mdb")
            Principal.Main2({""}, "")

            Assert.Equal({"5|2026-12-14 08:30:00|10", "7|2026-12-14 17:05:00|10"}, Consultar(strBase, "SELECT NumeroEmpregado, DataHora, Relogio FROM Ponto ORDER BY DataHora"))
            ' FicheiroTXT vai para o arquivo com o dia do último ponto
            Assert.False(File.Exists(Principal.FicheiroTXT))
            Assert.Equal({"10,5,2026-12-14 08:30,0,0,0", "10,7,2026-12-14 17:05,0,0,0"}, File.ReadAllLines(Path.Combine(strPasta, "Arquivo", "F261214.Txt")))
            Assert.Contains("NaoExiste.mdb", File.ReadAllText(Path.Combine(strPasta, "ErrosWS.txt")))
        Finally
            Principal.DirectoriaArquivo = ""
            Servico.Kill()
        End Try
    End Sub

End Class
