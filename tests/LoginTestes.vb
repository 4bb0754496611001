Public Class LoginTestes

    Private Function Preparar(ByRef Servico As Process, ByRef strBase As String) As String
        Dim strPasta As String = NovaPasta()
        strBase = NovaBaseDados(strPasta,
            "INSERT INTO Pessoal (NumeroEmpregado, Nome, IdUtilizador) VALUES (5, 'Ana Silva', 'ana')",
            "INSERT INTO Pessoal (NumeroEmpregado, Nome, IdUtilizador) VALUES (6, 'Rui Costa', 'rui')")
        Principal.CronosWeb = IniciarServico(strBase, Servico) & "/cw"
        Principal.DirectoriaAplicacao = strPasta
        ChDir(strPasta)
        Return strPasta
    End Function

    <Fact>
    Public Sub Operacao21RegistaLoginEAbrePagina()
        Dim Servico As Process = Nothing, strBase As String = ""
        Dim strPasta As String = Preparar(Servico, strBase)
        Try
            Principal.IntOperacao = 21
            Principal.strIdentificador = "ana"
            Principal.strPalavraPasse = "x1"
            Principal.Main2({""}, "")

            Assert.Equal({"5|" & LordaVex.FuncoesWeb.NomeComputador()}, Consultar(strBase, "SELECT NumeroEmpregado, ComputadorOrigem FROM PessoalLogin"))
            Assert.Contains(" Run " & Principal.CronosWeb & "/loginpage.aspx?Identificador=ana;x1&Localizacao=" & LordaVex.FuncoesWeb.NomeComputador(), File.ReadAllText(Path.Combine(strPasta, "WScriptShell.log")))
        Finally
            Servico.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub Operacao54PedeOUtilizadorDoEmpregadoIndicado()
        Dim Servico As Process = Nothing, strBase As String = ""
        Preparar(Servico, strBase)
        Dim Parametros(20) As String
        Parametros(0) = "/NUMEROEMPREGADO=6"
        Principal.lerParametros(Parametros, "", Principal.Operacoes)
        Principal.IntOperacao = 54

        Dim Relogio = FecharJanelasDepois(500)
        Principal.Main2({""}, "")
        Relogio.Stop()

        Servico.Kill()
        Assert.Contains("Utilizador(6) -> rui;Rui Costa;", Servico.StandardOutput.ReadToEnd())
    End Sub

End Class
