''' <summary>
''' Execução dos eventos da fila sisEventos (frmLogExecucao, operações 32 e 33).
''' </summary>
Public Class EventosTestes

    ''' <summary>
    ''' A operação 33 corre a fila como a 32 e fecha o form na primeira passagem que nada executa.
    ''' </summary>
    <Fact>
    Public Sub Operacao33CorreEventosDaFilaEApagaOs()
        Dim d As Date = Today.AddDays(-1), intDia As Integer = Weekday(Today.AddDays(-1))
        Dim s As String = Format(d, "yyyy-MM-dd"), t As String = s & " 00:00:00", Zero As String = "'1899-12-30 00:00:00'"
        Dim strPasta As String = NovaPasta()
        Dim strBase As String = NovaBaseDados(strPasta,
            "INSERT INTO sisConfiguracaoGeral (Codigo, PeriodicidadeEventos, FronteiraInicioFimDia, ArredondamentoParcialObras, ArredondamentoParcial) VALUES (1, '1899-12-30 00:00:01', '1899-12-30 05:00:00', 0, 0)",
            "INSERT INTO MesesAberturaFecho (Ano, Mes, DataInicio, DataFim, Situacao) VALUES (" & Year(d) & ", " & Month(d) & ", '" & t & "', '" & Format(Today.AddMonths(1), "yyyy-MM-dd 00:00:00") & "', 1)",
            "INSERT INTO Horarios (Horario, Descricao, TipoHorario, HorasSemanais, ToleranciaDia, ToleranciaAnularTempos, AnularTempDuranteRefeicao, TipoCompensacao) VALUES (1, 'Normal', 1, 40, " & Zero & ", " & Zero & ", 0, 0)",
            "INSERT INTO HorariosTiposPeriodos (TipoPeriodo, TipoHoras, Descanso) VALUES (1, 0, 0)",
            "INSERT INTO FixaDiasSemana (Dia, Seg, Ter, Qua, Qui, Sex, Sab, Dom) VALUES (" & intDia & String.Concat(Enumerable.Range(2, 7).Select(Function(k) ", " & If(k Mod 7 = intDia Mod 7, intDia.ToString(), "NULL"))) & ")",
            "INSERT INTO HorariosPeriodos (Horario, TipoPeriodo, DiaDeSemana, DiaInicio, HoraInicio, DiaFim, HoraFim, FlexInicio, ToleranciaInicio, FlexFim, ToleranciaFim, MinimoHoras, MaximoHoras) VALUES " &
                "(1, 1, " & intDia & ", 0, '1899-12-30 09:00:00', 0, '1899-12-30 13:00:00', " & Zero & ", " & Zero & ", " & Zero & ", " & Zero & ", '1899-12-30 08:00:00', " & Zero & "), " &
                "(1, 1, " & intDia & ", 0, '1899-12-30 14:00:00', 0, '1899-12-30 18:00:00', " & Zero & ", " & Zero & ", " & Zero & ", " & Zero & ", " & Zero & ", " & Zero & ")",
            "INSERT INTO Pessoal (NumeroEmpregado, Nome) VALUES (1, 'Ana'), (2, 'Rui')",
            "INSERT INTO HorarioEmpregado (NumeroEmpregado, Data, DataVigor, Horario) VALUES (1, '2020-01-01 00:00:00', '2020-01-01 00:00:00', 1), (2, '2020-01-01 00:00:00', '2020-01-01 00:00:00', 1)",
            "INSERT INTO Ponto (NumeroEmpregado, Data, DataHora, DataHoraHorario, Relogio) VALUES " & String.Join(", ", {"09:00", "13:00", "14:00", "18:00"}.Select(Function(h) "(1, '" & t & "', '" & s & " " & h & ":00', '" & s & " " & h & ":00', 1)")),
            "INSERT INTO FixaTiposEventos (TipoEvento) VALUES (12), (15), (19), (99)",
            "INSERT INTO sisEventos (Contador, TipoEvento, EmpregadoIni, EmpregadoFim, DataInicio, DataFim, Parametros) VALUES " &
                "(1, 12, 1, 1, '" & t & "', '" & t & "', ''), (2, 15, 2, 2, '" & t & "', '" & t & "', ''), (3, 19, 1, 1, '" & t & "', '" & t & "', '/RELATORIO=Mensal'), (4, 99, 1, 1, '" & t & "', '" & t & "', '')")
        ChDir(strPasta)
        Principal.DirectoriaAplicacao = strPasta
        Principal.BaseAccessCronos = ""
        Principal.BaseSqlCronos = "Cronos.db"
        Principal.strServidor = "localhost"
        Principal.MsgOk = 0
        Principal.IntOperacao = 33
        Try
            Principal.Main2({""}, "")

            ' 12 e 15 correm e saem da fila; 19 fica marcada (Status=1) e não volta a correr; 99 não é lida
            Assert.Equal({"3|19|1", "4|99|"}, Consultar(strBase, "SELECT Contador, TipoEvento, Status FROM sisEventos ORDER BY Contador"))
            Assert.Equal({"12|1", "15|1", "19|0", "99|0"}, Consultar(strBase, "SELECT TipoEvento, UltimaExecucao IS NOT NULL FROM FixaTiposEventos ORDER BY TipoEvento"))
            Assert.Equal({"1|0|" & s & "|08:00:00"}, Consultar(strBase, "SELECT NumeroEmpregado, TipoHora, date(Data), time(Horas) FROM HorasEmpregado WHERE TipoHora <> 4"))
            Assert.Equal({"1|" & s & "|1", "2|" & s & "|1"}, Consultar(strBase, "SELECT NumeroEmpregado, date(Inicio), Horario FROM DiasProcEmpregado ORDER BY NumeroEmpregado"))
            ' RunCronosMde chega ao Shell do MSACCESS.EXE, que aqui não existe
            Assert.Contains("MSACCESS.EXE", File.ReadAllText(Path.Combine(strPasta, "ErrosWS.txt")))
            Assert.False(File.Exists(Path.Combine(strPasta, "WelnoLia.Ini")))
        Finally
            Principal.BaseSqlCronos = ""
            Principal.strServidor = ""
        End Try
    End Sub

End Class
