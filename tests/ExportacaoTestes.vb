Public Class ExportacaoTestes

    <Fact>
    Public Sub Operacao24ExportaOPeriodoDoInterfacePeloServicoWeb()
        ' O código exporta ontem até às 20:59 e hoje a partir das 21:00
        Dim dtDia As Date = If(Hour(Now) <= 20, Today.AddDays(-1), Today)
        Dim strDia As String = Format(dtDia, "yyyy-MM-dd")
        Dim strPasta As String = NovaPasta()
        Dim strBase As String = NovaBaseDados(strPasta,
            "INSERT INTO Pessoal (NumeroEmpregado, Nome) VALUES (5, 'Ana')",
            "INSERT INTO Pessoal (NumeroEmpregado, Nome) VALUES (7, 'Rui')",
            "INSERT INTO Ponto (NumeroEmpregado, Data, DataHora) VALUES (5, '" & strDia & " 00:00:00', '" & strDia & " 08:30:00')",
            "INSERT INTO Ponto (NumeroEmpregado, Data, DataHora) VALUES (7, '" & strDia & " 00:00:00', '" & strDia & " 09:00:00')",
            "INSERT INTO Ponto (NumeroEmpregado, Data, DataHora) VALUES (5, '2020-01-02 00:00:00', '2020-01-02 08:00:00')",
            "INSERT INTO Exportacao (Interface) VALUES (1001)",
            "INSERT INTO Exportacao (Interface) VALUES (7)",
            "INSERT INTO ExportacaoSeccao (Interface, CodigoSeccao, ComandoSql) VALUES (1001, 2, 'SELECT Ponto.NumeroEmpregado, Ponto.DataHora FROM Ponto, Exportacao WHERE Exportacao.Interface=1001 AND Ponto.Data >= Exportacao.DataInicio AND Ponto.Data <= Exportacao.DataFim ORDER BY Ponto.DataHora;')",
            "INSERT INTO ExportacaoSeccao (Interface, CodigoSeccao, ComandoSql) VALUES (7, 1, 'SELECT * FROM Ponto')")
        Dim Servico As Process = Nothing
        Principal.CronosWeb = IniciarServico(strBase, Servico) & "/cw"
        Try
            ChDir(strPasta)
            Principal.DirectoriaAplicacao = strPasta
            Principal.MsgOk = 0
            Principal.FicheiroExportacao = ""
            Principal.IntOperacao = 24

            Principal.intInterfaceExportacao = 1001
            Principal.Main2({""}, "")
            ' O interface 7 não tem consulta na secção 2: nada é alterado nem escrito
            Principal.intInterfaceExportacao = 7
            Principal.Main2({""}, "")

            Assert.Equal({"5;" & strDia & " 08:30:00", "7;" & strDia & " 09:00:00"}, File.ReadAllLines(Path.Combine(strPasta, "PontoObras.txt")))
            Assert.Equal({"1001|" & strDia & " 00:00:00|" & strDia & " 00:00:00", "7||"}, Consultar(strBase, "SELECT Interface, DataInicio, DataFim FROM Exportacao ORDER BY Interface DESC"))
            Assert.False(File.Exists(Path.Combine(strPasta, "Vencimentos.txt")))
        Finally
            Servico.Kill()
        End Try
    End Sub

End Class
