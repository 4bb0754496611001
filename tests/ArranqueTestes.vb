Public Class ArranqueTestes

    <Fact>
    Public Sub ParametrosIniCorreOperacoesPorOrdemEOcultaPalavraPasse()
        Dim strPasta As String = NovaPasta()
        File.WriteAllLines(Path.Combine(strPasta, "Parametros.Ini"), {
            "OPERACAO=50;52 operações a executar",
            "MSGOK=1",
            "DIRECTORIAAPLICACAO=" & strPasta,
            "FICHEIROTXT=",
            "PALAVRAPASSE=segredo"})

        Assert.Equal(0, Executar(strPasta, ""))

        Dim strLog As String = File.ReadAllText(Path.Combine(strPasta, "WelnoLia_Log.txt"))
        Assert.Contains("/OPERACAO=50;52" & vbNewLine, strLog)
        Assert.Contains("/PALAVRAPASSE=*****", strLog)
        Assert.DoesNotContain("segredo", strLog)
        Assert.DoesNotContain("FICHEIROTXT", strLog)
        Assert.Contains("Main(Operacoes=50)", strLog)
        ' A operação 52 marca a execução em WelnoLia.Ini e apaga-o no fim
        Assert.False(File.Exists(Path.Combine(strPasta, "WelnoLia.Ini")))
    End Sub

    <Fact>
    Public Sub ParametrosIniComMaisDeVinteLinhasLeTodas()
        Dim strPasta As String = NovaPasta()
        Dim Linhas As List(Of String) = Enumerable.Range(1, 20).Select(Function(k) "OPCAO" & k & "=1").ToList()
        Linhas.AddRange({"MSGOK=1", "DIRECTORIAAPLICACAO=" & strPasta, "OPERACAO=50"})
        File.WriteAllLines(Path.Combine(strPasta, "Parametros.Ini"), Linhas)

        Assert.Equal(0, Executar(strPasta, ""))

        Assert.Contains("Main(Operacoes=50)", File.ReadAllText(Path.Combine(strPasta, "WelnoLia_Log.txt")))
    End Sub

    <Fact>
    Public Sub LerParametrosPreencheOperacoesEOpcoes()
        Dim Parametros(20) As String
        Parametros(0) = "/OPERACAO=20;24"
        Parametros(1) = "/ip=127.0.0.1;127.0.0.2"
        Parametros(2) = "/NUMRELOGIO=1;2"
        Parametros(3) = "/MSGOK=2"

        Principal.lerParametros(Parametros, "", Principal.Operacoes)

        Assert.Equal("20", Principal.Operacoes(0))
        Assert.Equal("24", Principal.Operacoes(1))
        Assert.Equal("127.0.0.1", Principal.strEndereco)
        Assert.Equal("127.0.0.2", Principal.Relogios(1, 1))
        Assert.Equal("2", Principal.Relogios(1, 0))
        Assert.Equal(2, Principal.MsgOk)
    End Sub

End Class
