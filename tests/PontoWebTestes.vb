Public Class PontoWebTestes

    <Fact>
    Public Sub Operacao25RegistaRelogioNovoEGravaPonto()
        Dim strPasta As String = NovaPasta()
        Dim strBase As String = NovaBaseDados(strPasta,
            "INSERT INTO sisConfiguracaoGeral (Codigo, LerNumerosNaoIdentificados) VALUES (1, 0)",
            "INSERT INTO sisConfiguracaoRelogios (TipoRelogio, Relogio, NumeroSerie) VALUES (3, 7, 'AAA111')",
            "INSERT INTO Pessoal (NumeroEmpregado, Nome) VALUES (5, 'Ana')")
        Dim Servico As Process = Nothing
        Principal.CronosWeb = IniciarServico(strBase, Servico)
        Try
            ChDir(strPasta)
            Principal.DirectoriaAplicacao = strPasta
            Principal.FicheiroTXT = Path.Combine(strPasta, "Registos.txt")
            Principal.IntOperacao = 25

            Principal.RegistoPonto = "1,5,14-12-2026 08:30:00,0,0,0,ZZZ999"
            Principal.Main2({""}, "")
            Principal.RegistoPonto = "1,9,14-12-2026 08:31:00,0,0,0,ZZZ999"
            Principal.Main2({""}, "")

            Assert.Equal({"4|1"}, Consultar(strBase, "SELECT TipoRelogio, Relogio FROM sisConfiguracaoRelogios WHERE NumeroSerie='ZZZ999'"))
            Assert.Equal({"5|2026-12-14 08:30:00|1"}, Consultar(strBase, "SELECT NumeroEmpregado, DataHora, Relogio FROM Ponto"))
            Assert.Equal({"1,5,14-12-2026 08:30:00,0,0, 0, ZZZ999"}, File.ReadAllLines(Principal.FicheiroTXT))
            Assert.StartsWith("1,9,14-12-2026 08:31:00,0,0, 0, ZZZ999, Erro: 2", File.ReadAllText(Path.Combine(strPasta, "Backup.txt")))
        Finally
            Servico.Kill()
        End Try
    End Sub

End Class
