''' <summary>
''' Reprocessamento dos dias (operação 52) e processamento do ponto (operação 30) sobre a base SQLite,
''' pelo caminho SQL Server (/BASESQLCRONOS=Cronos.db /SERVIDOR=localhost).
''' </summary>
Public Class ProcessamentoTestes

    Private Const Zero As String = "'1899-12-30 00:00:00'"

    ' Os campos do módulo como lerParametros os deixa para /BASESQLCRONOS=Cronos.db /SERVIDOR=localhost /MSGOK=0.
    Private Sub Preparar(ByVal strPasta As String, ByVal intOperacao As Integer)
        ChDir(strPasta)
        Principal.DirectoriaAplicacao = strPasta
        Principal.BaseAccessCronos = ""
        Principal.BaseSqlCronos = "Cronos.db"
        Principal.strServidor = "localhost"
        Principal.MsgOk = 0
        Principal.lngEvento = 0
        Principal.strFiltroEntrada = ""
        Principal.IntOperacao = intOperacao
    End Sub

    Private Shared Function Dia(ByVal d As Date, ByVal strHora As String) As String
        Return "'" & Format(d, "yyyy-MM-dd") & " " & strHora & ":00'"
    End Function

    ' Horário 1 nos dias da semana dados: 09:00-13:00 e 14:00-18:00 normais (mínimo do dia 08:00 no
    ' primeiro período), 18:00-22:00 extra do escalão 1 e 22:00-24:00 do escalão 2; um mês aberto de
    ' dtInicio a um mês depois de hoje e os empregados dados com esse horário.
    Private Shared Function Horario(ByVal dtInicio As Date, ByVal Empregados() As Integer, ParamArray Dias() As Date) As List(Of String)
        Dim Linhas As New List(Of String) From {
            "INSERT INTO sisConfiguracaoGeral (Codigo, FronteiraInicioFimDia, ArredondamentoParcialObras, ArredondamentoParcial) VALUES (1, '1899-12-30 05:00:00', 0, 0)",
            "INSERT INTO MesesAberturaFecho (Ano, Mes, DataInicio, DataFim, Situacao) VALUES (" & Year(Today) & ", " & Month(Today) & ", " & Dia(dtInicio, "00:00") & ", " & Dia(Today.AddMonths(1), "00:00") & ", 1)",
            "INSERT INTO Faltas (CodigoFalta, Descricao, TipoFalta) VALUES (11, 'Falta por omissão', 11)",
            "INSERT INTO EspecialidadesEscaloes (Escalao, LimiteInferiorTempoExtra) VALUES (1, " & Zero & "), (2, " & Zero & ")",
            "INSERT INTO Horarios (Horario, Descricao, TipoHorario, HorasSemanais, ToleranciaDia, ToleranciaAnularTempos, AnularTempDuranteRefeicao, TipoCompensacao) VALUES (1, 'Normal', 1, 40, " & Zero & ", " & Zero & ", 0, 0)",
            "INSERT INTO HorariosTiposPeriodos (TipoPeriodo, TipoHoras, Descanso) VALUES (1, 0, 0), (2, 1, 0), (3, 2, 0)"}
        For Each d As Date In Dias
            Dim intDia As Integer = Weekday(d)
            Linhas.Add("INSERT INTO FixaDiasSemana (Dia, Seg, Ter, Qua, Qui, Sex, Sab, Dom) VALUES (" & intDia & String.Concat(Enumerable.Range(2, 7).Select(Function(k) ", " & If(k Mod 7 = intDia Mod 7, intDia.ToString(), "NULL"))) & ")")
            For Each p As String() In {({"1", "09:00", "13:00", "08:00"}), ({"1", "14:00", "18:00", "00:00"}), ({"2", "18:00", "22:00", "00:00"}), ({"3", "22:00", "23:59", "00:00"})}
                Linhas.Add("INSERT INTO HorariosPeriodos (Horario, TipoPeriodo, DiaDeSemana, DiaInicio, HoraInicio, DiaFim, HoraFim, FlexInicio, ToleranciaInicio, FlexFim, ToleranciaFim, MinimoHoras, MaximoHoras) VALUES (1, " & p(0) & ", " & intDia & ", 0, '1899-12-30 " & p(1) & ":00', 0, '1899-12-30 " & p(2) & ":00', " & Zero & ", " & Zero & ", " & Zero & ", " & Zero & ", '1899-12-30 " & p(3) & ":00', " & Zero & ")")
            Next
        Next
        For Each intEmpregado As Integer In Empregados
            Linhas.Add("INSERT INTO Pessoal (NumeroEmpregado, Nome) VALUES (" & intEmpregado & ", 'Empregado " & intEmpregado & "')")
            Linhas.Add("INSERT INTO HorarioEmpregado (NumeroEmpregado, Data, DataVigor, Horario) VALUES (" & intEmpregado & ", '2020-01-01 00:00:00', '2020-01-01 00:00:00', 1)")
        Next
        Return Linhas
    End Function

    Private Shared Function Picagens(ByVal intEmpregado As Integer, ByVal d As Date, ParamArray Horas() As String) As String
        Return "INSERT INTO Ponto (NumeroEmpregado, Data, DataHora, DataHoraHorario, Relogio) VALUES " &
            String.Join(", ", Horas.Select(Function(h) "(" & intEmpregado & ", " & Dia(d, "00:00") & ", " & Dia(d, h) & ", " & Dia(d, h) & ", 1)"))
    End Function

    ' Processa o ponto como Main2 o chama na operação 30 e devolve as horas (sem os saldos, tipo 4).
    Private Function Processar(ByVal strPasta As String, ByVal strBase As String) As List(Of String)
        Preparar(strPasta, 30)
        Assert.True(Processamento.ProcessamentoPonto(False, 0, 0, #12:00:00 AM#, Now, 0, ""))
        Assert.False(File.Exists(Path.Combine(strPasta, "ErrosWS.txt")))
        Assert.Equal({"0"}, Consultar(strBase, "SELECT Count(*) FROM Pessoal WHERE Processar <> 0"))
        Return Consultar(strBase, "SELECT NumeroEmpregado, TipoHora, date(Data), time(DataInicio), time(DataFim), time(Horas), CodigoFalta, CodigoExtra FROM HorasEmpregado WHERE TipoHora <> 4 ORDER BY NumeroEmpregado, Data, TipoHora, DataInicio")
    End Function

    <Fact>
    Public Sub Operacao52PreencheOsDiasDosEmpregadosComHorario()
        Dim strPasta As String = NovaPasta()
        Dim strBase As String = NovaBaseDados(strPasta,
            "INSERT INTO sisConfiguracaoGeral (Codigo, FronteiraInicioFimDia, ProcessamentoVesperaFeriado) VALUES (1, '1899-12-30 05:00:00', 0)",
            "INSERT INTO Pessoal (NumeroEmpregado, Nome, CentroCusto) VALUES (1, 'Ana', 'A'), (2, 'Bruno', NULL), (3, 'Carla sem horário', NULL)",
            "INSERT INTO Horarios (Horario, Descricao, TipoHorario) VALUES (1, 'Semana', 1), (2, 'Sábado', 1)",
            "INSERT INTO HorariosPeriodos (Horario, TipoPeriodo, DiaDeSemana, HoraInicio, HoraFim) VALUES (1, 1, 2, '1899-12-30 09:00:00', '1899-12-30 13:00:00'), (1, 1, 3, '1899-12-30 09:00:00', '1899-12-30 13:00:00'), (2, 1, 7, '1899-12-30 09:00:00', '1899-12-30 13:00:00')",
            "INSERT INTO HorarioEmpregado (NumeroEmpregado, Data, DataVigor, Horario) VALUES (1, '2026-01-01 00:00:00', '2026-01-01 00:00:00', 1), (2, '2026-03-01 00:00:00', '2026-03-01 00:00:00', 1), (2, '2026-03-04 00:00:00', '2026-03-04 00:00:00', 2)",
            "INSERT INTO FeriadosNacionais (Data, ZonaTerritorial, Descricao) VALUES ('2026-03-04 00:00:00', '*', 'Feriado')",
            "INSERT INTO DiasProcessamento (Dia) VALUES ('2026-03-02 00:00:00'), ('2026-03-03 00:00:00'), ('2026-03-04 00:00:00'), ('2026-03-05 00:00:00')")
        Preparar(strPasta, 52)

        Principal.Main2({""}, "")

        ' Segunda 2, terça 3, feriado -1, quinta 5; o horário do dia de trabalho só onde o horário tem
        ' períodos nesse dia; o empregado 3, sem horário, fica sem dias.
        Assert.Equal({
            "1|2026-03-02 00:00:00|2|1|1|1899-12-30 05:00:00|A",
            "1|2026-03-03 00:00:00|3|1|1|1899-12-30 05:00:00|A",
            "1|2026-03-04 00:00:00|-1|1|0|1899-12-30 05:00:00|A",
            "1|2026-03-05 00:00:00|5|1|0|1899-12-30 05:00:00|A",
            "2|2026-03-02 00:00:00|2|1|1|1899-12-30 05:00:00|",
            "2|2026-03-03 00:00:00|3|1|1|1899-12-30 05:00:00|",
            "2|2026-03-04 00:00:00|-1|2|0|1899-12-30 05:00:00|",
            "2|2026-03-05 00:00:00|5|2|0|1899-12-30 05:00:00|"},
            Consultar(strBase, "SELECT NumeroEmpregado, Inicio, DiadeSemana, Horario, HorarioDiaTrabalho, FronteiraInicioFimDia, CentroCusto FROM DiasProcEmpregado ORDER BY NumeroEmpregado, Inicio"))
        Assert.False(File.Exists(Path.Combine(strPasta, "WelnoLia.Ini")))
    End Sub

    <Fact>
    Public Sub Operacao30CalculaHorasNormaisFaltasEExtras()
        Dim d1 As Date = Today.AddDays(-2), d2 As Date = Today.AddDays(-1)
        Dim strPasta As String = NovaPasta()
        Dim Dados As List(Of String) = Horario(d1, {1, 2}, d1, d2)
        Dados.Add(Picagens(1, d1, "09:00", "13:00", "14:00", "18:00"))
        Dados.Add(Picagens(1, d2, "09:00", "13:00", "14:00"))
        Dados.Add(Picagens(2, d1, "09:00", "13:00"))
        Dados.Add(Picagens(2, d2, "09:00", "13:00", "14:00", "20:00"))
        Dim strBase As String = NovaBaseDados(strPasta, Dados.ToArray())

        Dim a As String = Format(d1, "yyyy-MM-dd"), b As String = Format(d2, "yyyy-MM-dd")
        ' Dia completo; com picagens ímpares só conta o par fechado e a tarde fica em falta; manhã só:
        ' falta da tarde com o código por omissão; saída às 20:00: duas horas extra do escalão 1.
        Assert.Equal({
            "1|0|" & a & "|00:00:00|00:00:00|08:00:00||",
            "1|0|" & b & "|00:00:00|00:00:00|04:00:00||",
            "1|1|" & b & "|14:00:00|18:00:00|04:00:00|11|",
            "2|0|" & a & "|00:00:00|00:00:00|04:00:00||",
            "2|1|" & a & "|14:00:00|18:00:00|04:00:00|11|",
            "2|0|" & b & "|00:00:00|00:00:00|10:00:00||",
            "2|2|" & b & "|18:00:00|20:00:00|02:00:00||1"},
            Processar(strPasta, strBase))
    End Sub

    <Fact>
    Public Sub FaltasDentroDaToleranciaNaoContamEAsOutrasSaoArredondadas()
        Dim d As Date = Today.AddDays(-1)
        Dim strPasta As String = NovaPasta()
        Dim Dados As List(Of String) = Horario(d, {1, 2, 3}, d)
        Dados.Add("UPDATE Horarios SET ToleranciaDia = '1899-12-30 00:10:00'")
        Dados.Add("UPDATE sisConfiguracaoGeral SET ArredondarFaltasPara = '1899-12-30 00:15:00', ArredondarFaltasDepoisDe = '1899-12-30 00:05:00'")
        Dados.Add(Picagens(1, d, "09:00", "13:00", "14:00", "17:52"))
        Dados.Add(Picagens(2, d, "09:00", "13:00", "14:00", "17:48"))
        Dados.Add(Picagens(3, d, "09:00", "13:00", "14:00", "17:38"))
        Dim strBase As String = NovaBaseDados(strPasta, Dados.ToArray())

        Dim s As String = Format(d, "yyyy-MM-dd")
        ' 00:08 cabe na tolerância de 00:10; 00:12 passa-a e sobe a 00:15; 00:22 passa de 00:15 mais
        ' de 00:05 e sobe a 00:30.
        Assert.Equal({
            "1|0|" & s & "|00:00:00|00:00:00|07:52:00||",
            "2|0|" & s & "|00:00:00|00:00:00|07:48:00||",
            "2|1|" & s & "|17:48:00|18:00:00|00:15:00|11|",
            "3|0|" & s & "|00:00:00|00:00:00|07:38:00||",
            "3|1|" & s & "|17:38:00|18:00:00|00:30:00|11|"},
            Processar(strPasta, strBase))
    End Sub

    <Fact>
    Public Sub CodigosDeFaltaEDeExtraVemDoHorarioEDosAtrasos()
        Dim d As Date = Today.AddDays(-1)
        Dim strPasta As String = NovaPasta()
        Dim Dados As List(Of String) = Horario(d, {1, 2, 3, 4}, d)
        Dados.Add("UPDATE HorariosPeriodos SET CodigoFalta = 12 WHERE TipoPeriodo = 1")
        Dados.Add("UPDATE Horarios SET AtrasosGrupo = 1")
        Dados.Add("INSERT INTO Faltas (CodigoFalta, Descricao, TipoFalta) VALUES (12, 'Falta ao dia', 1), (13, 'Atraso', 1), (14, 'Saída antecipada', 1), (15, 'Saída com crédito', 1)")
        Dados.Add("INSERT INTO Atrasos (Grupo, CodigoFalta, Activo, Periodo, Tipo, AtrasoDe, AtrasoAte) VALUES (1, 13, -1, 0, 0, " & Zero & ", '1899-12-30 00:30:00'), (1, 14, -1, 3, 0, " & Zero & ", '1899-12-30 00:30:00'), (1, 15, -1, 3, 1, " & Zero & ", '1899-12-30 02:00:00')")
        Dados.Add(Picagens(1, d, "09:00", "13:00", "14:00", "23:00"))
        Dados.Add(Picagens(2, d, "09:20", "13:00", "14:00", "18:00"))
        Dados.Add(Picagens(4, d, "09:00", "12:00", "14:00", "17:45"))
        Dim strBase As String = NovaBaseDados(strPasta, Dados.ToArray())

        Dim s As String = Format(d, "yyyy-MM-dd")
        ' Extras pelo escalão de cada período; o atraso de 20 minutos com o código da regra de atrasos;
        ' o dia inteiro em falta com o código do período do horário; a saída 15 minutos antes do fim do
        ' dia com o código da regra de fim de dia; a regra de tipo 1 sem crédito não dá código à hora em
        ' falta antes do almoço.
        Assert.Equal({
            "1|0|" & s & "|00:00:00|00:00:00|13:00:00||",
            "1|2|" & s & "|18:00:00|22:00:00|04:00:00||1",
            "1|2|" & s & "|22:00:00|23:00:00|01:00:00||2",
            "2|0|" & s & "|00:00:00|00:00:00|07:40:00||",
            "2|1|" & s & "|09:00:00|09:20:00|00:20:00|13|",
            "3|0|" & s & "|00:00:00|00:00:00|00:00:00||",
            "3|1|" & s & "|14:00:00|18:00:00|08:00:00|12|",
            "4|0|" & s & "|00:00:00|00:00:00|06:45:00||",
            "4|1|" & s & "|12:00:00|13:00:00|01:00:00|11|",
            "4|1|" & s & "|17:45:00|18:00:00|00:15:00|14|"},
            Processar(strPasta, strBase))

        ' Escalões do grupo 1 até 01:00, 01:20 e 05:00 de extra: cada extra passa ao escalão seguinte
        ' no limite, também a das 22:00, que começa já depois de 01:20.
        strPasta = NovaPasta()
        Dados = Horario(d, {1}, d)
        Dados.Add("INSERT INTO EspecialidadesEscaloes (Escalao, LimiteInferiorTempoExtra) VALUES (3, " & Zero & ")")
        Dados.Add("UPDATE EspecialidadesEscaloes SET Grupo = 1, NumeroHorasEscalao = CASE Escalao WHEN 1 THEN '1899-12-30 01:00:00' WHEN 2 THEN '1899-12-30 01:20:00' ELSE '1899-12-30 05:00:00' END")
        Dados.Add(Picagens(1, d, "09:00", "13:00", "14:00", "23:40"))
        strBase = NovaBaseDados(strPasta, Dados.ToArray())
        Assert.Equal({
            "1|0|" & s & "|00:00:00|00:00:00|13:40:00||",
            "1|2|" & s & "|18:00:00|19:00:00|01:00:00||1",
            "1|2|" & s & "|19:00:00|19:20:00|00:20:00||2",
            "1|2|" & s & "|19:20:00|22:00:00|02:40:00||3",
            "1|2|" & s & "|22:00:00|23:40:00|01:40:00||3"},
            Processar(strPasta, strBase))

        ' Regra de fim de dia de tipo 1 com crédito mensal de 3 horas: a hora em falta cabe no crédito.
        strPasta = NovaPasta()
        Dados = Horario(d, {5}, d)
        Dados.Add("UPDATE Horarios SET AtrasosGrupo = 1")
        Dados.Add("INSERT INTO Faltas (CodigoFalta, Descricao, TipoFalta) VALUES (15, 'Saída com crédito', 1)")
        Dados.Add("INSERT INTO Atrasos (Grupo, CodigoFalta, Activo, Periodo, Tipo, AtrasoDe, AtrasoAte, CreditoMensal) VALUES (1, 15, -1, 3, 1, " & Zero & ", '1899-12-30 02:00:00', '1899-12-30 03:00:00')")
        Dados.Add(Picagens(5, d, "09:00", "13:00", "14:00", "17:00"))
        strBase = NovaBaseDados(strPasta, Dados.ToArray())
        Assert.Equal({
            "5|0|" & s & "|00:00:00|00:00:00|07:00:00||",
            "5|1|" & s & "|17:00:00|18:00:00|01:00:00|15|"},
            Processar(strPasta, strBase))
    End Sub

    <Fact>
    Public Sub DiasAntesDaAdmissaoNaoTemFaltasEAsExtrasParamNoMaximoDoPeriodo()
        Dim d0 As Date = Today.AddDays(-3), d1 As Date = Today.AddDays(-2), d2 As Date = Today.AddDays(-1)
        Dim strPasta As String = NovaPasta()
        Dim Dados As List(Of String) = Horario(d0, {1, 2}, d0, d1, d2)
        Dados.Add("UPDATE Pessoal SET Admissao = " & Dia(d2, "00:00") & " WHERE NumeroEmpregado = 2")
        Dados.Add("UPDATE HorariosPeriodos SET MaximoHoras = '1899-12-30 01:00:00' WHERE TipoPeriodo = 2")
        Dados.Add(Picagens(1, d0, "09:00", "13:00", "14:00", "18:00"))
        Dados.Add(Picagens(1, d1, "09:00", "13:00", "14:00", "18:00"))
        Dados.Add(Picagens(1, d2, "09:00", "13:00", "14:00", "19:30"))
        Dados.Add(Picagens(2, d2, "09:00", "13:00", "14:00", "18:00"))
        Dim strBase As String = NovaBaseDados(strPasta, Dados.ToArray())

        Dim a As String = Format(d0, "yyyy-MM-dd"), b As String = Format(d1, "yyyy-MM-dd"), c As String = Format(d2, "yyyy-MM-dd")
        ' O empregado 2 só conta desde a admissão; a hora e meia extra fica no máximo de uma hora.
        Assert.Equal({
            "1|0|" & a & "|00:00:00|00:00:00|08:00:00||",
            "1|0|" & b & "|00:00:00|00:00:00|08:00:00||",
            "1|0|" & c & "|00:00:00|00:00:00|09:30:00||",
            "1|2|" & c & "|18:00:00|19:30:00|01:00:00||1",
            "2|0|" & c & "|00:00:00|00:00:00|08:00:00||"},
            Processar(strPasta, strBase))
    End Sub

    <Fact>
    Public Sub ExtrasDosUltimosDiasPassamAoCodigoDeAjudasDeCusto()
        Dim d As Date = Today.AddDays(-1)
        Dim strPasta As String = NovaPasta()
        Dim Dados As List(Of String) = Horario(d, {1}, d)
        Dados.Add("UPDATE EspecialidadesEscaloes SET AjudasCusto = 7, AjudasCustoDias = 3 WHERE Escalao = 1")
        Dados.Add(Picagens(1, d, "09:00", "13:00", "14:00", "20:00"))
        Dim strBase As String = NovaBaseDados(strPasta, Dados.ToArray())

        Dim s As String = Format(d, "yyyy-MM-dd")
        Assert.Equal({
            "1|0|" & s & "|00:00:00|00:00:00|10:00:00||",
            "1|2|" & s & "|18:00:00|20:00:00|02:00:00||7"},
            Processar(strPasta, strBase))
    End Sub

    <Fact>
    Public Sub ObrasJuntaCadaPedacoContinuoAoAnterior()
        Dim d As Date = Today.AddDays(-1)
        Dim strPasta As String = NovaPasta()
        Dim strBase As String = NovaBaseDados(strPasta,
            "INSERT INTO PontoObras (NumeroEmpregado, Data, DataHoraInicio, DataHoraFim, Emissor, OrdemTrabalho, Oficina, Fase, CodigoExtra) VALUES " &
            String.Join(", ", {"06:00", "08:00", "09:00"}.Zip({"07:00", "09:00", "15:00"}, Function(i, f) "(1, " & Dia(d, "00:00") & ", " & Dia(d, i) & ", " & Dia(d, f) & ", 1, 10, 'A', 1, 0)")))
        Preparar(strPasta, 0)

        ProcessamentoObras.JuntarPeriodosContinuos(1, 1, d, d)

        ' Depois da pausa das 07:00 às 08:00 o pedaço das 09:00 junta-se ao das 08:00, não ao primeiro.
        Assert.Equal({"06:00:00|07:00:00", "08:00:00|15:00:00"},
            Consultar(strBase, "SELECT time(DataHoraInicio), time(DataHoraFim) FROM PontoObras ORDER BY DataHoraInicio"))

        ' Empregado 2: a entrada das 05:50 puxa o início do pedaço das 06:00, não o do dia anterior que
        ' acaba às 06:00. Empregado 3: o último pedaço do dia anterior, sem fase, continua na entrada
        ' das 08:00. Empregado 4: o pedaço vazio das 08:00 sai, o de outra obra à mesma hora fica.
        Dim a As Date = d.AddDays(-1)
        For Each strSql As String In {"INSERT INTO Pessoal (NumeroEmpregado, Nome) VALUES (2, 'Empregado 2'), (3, 'Empregado 3')",
            "INSERT INTO Horarios (Horario, ExportarInicioFimDiaPonto) VALUES (1, 1)",
            "INSERT INTO DiasProcEmpregado (NumeroEmpregado, Inicio, Horario) VALUES (2, " & Dia(d, "00:00") & ", 1), (3, " & Dia(d, "00:00") & ", 1)",
            "INSERT INTO PontoObras (NumeroEmpregado, Data, DataHoraInicio, DataHoraFim, Emissor, OrdemTrabalho, Oficina, Fase, CodigoExtra) VALUES " &
                "(2, " & Dia(a, "00:00") & ", " & Dia(a, "22:00") & ", " & Dia(d, "06:00") & ", 1, 30, 'A', 1, 0), (2, " & Dia(d, "00:00") & ", " & Dia(d, "06:00") & ", " & Dia(d, "14:00") & ", 1, 40, 'A', 1, 0), " &
                "(3, " & Dia(a, "00:00") & ", " & Dia(a, "14:00") & ", " & Dia(a, "18:00") & ", 1, 50, 'A', NULL, 0), " &
                "(4, " & Dia(d, "00:00") & ", " & Dia(d, "08:00") & ", " & Dia(d, "08:00") & ", 1, 60, 'A', 1, 0), (4, " & Dia(d, "00:00") & ", " & Dia(d, "08:00") & ", " & Dia(d, "12:00") & ", 1, 70, 'A', 1, 0)",
            Picagens(2, d, "05:50"), Picagens(3, d, "08:00")}
            Consultar(strBase, strSql)
        Next
        Assert.True(ProcessamentoObras.AlterarPontoObra(2, 2, d, d, 1, False, False))
        Assert.True(ProcessamentoObras.InserirPontoObraAnterior(3, 3, a, d, #12:00:00 AM#))
        Dim Pedacos As DataTable = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT * FROM PontoObras WHERE NumeroEmpregado = 4 ORDER BY DataHoraInicio, OrdemTrabalho")
        Assert.False(ProcessamentoObras.Encerrar(Pedacos, 0, 4, Pedacos.Rows(0)("DataHoraInicio")))
        Assert.Equal({"2|30|22:00:00", "2|40|05:50:00", "3|50|14:00:00", "3|50|08:00:00", "4|70|08:00:00"},
            Consultar(strBase, "SELECT NumeroEmpregado, OrdemTrabalho, time(DataHoraInicio) FROM PontoObras WHERE NumeroEmpregado > 1 ORDER BY NumeroEmpregado, DataHoraInicio"))
    End Sub

    <Fact>
    Public Sub ObrasComOFimNumMesFechadoRecuamOFimParaOMesAberto()
        Dim dInicio As Date = DateSerial(Year(Today), Month(Today) - 1, 1), dFim As Date = DateSerial(Year(Today), Month(Today), 2)
        Dim strPasta As String = NovaPasta()
        Dim strBase As String = NovaBaseDados(strPasta,
            "INSERT INTO sisConfiguracaoGeral (Codigo, FronteiraInicioFimDia) VALUES (1, '1899-12-30 05:00:00')",
            "INSERT INTO MesesAberturaFecho (Ano, Mes, DataInicio, DataFim, Situacao) VALUES (" & Year(dInicio) & ", " & Month(dInicio) & ", " & Dia(dInicio, "00:00") & ", " & Dia(DateAdd(DateInterval.Day, -1, DateSerial(Year(Today), Month(Today), 1)), "00:00") & ", 1), " &
            "(" & Year(Today) & ", " & Month(Today) & ", " & Dia(DateSerial(Year(Today), Month(Today), 1), "00:00") & ", " & Dia(DateSerial(Year(Today), Month(Today) + 1, 0), "00:00") & ", 2)",
            "INSERT INTO Pessoal (NumeroEmpregado, Nome) VALUES (1, 'Empregado 1')")
        Preparar(strPasta, 0)

        ProcessamentoObras.ProcessamentoExtrasObras(1, 1, dInicio, dFim, 0, 0, "", "", 0)

        ' O mês da data de fim está fechado: o fim recua ao último dia aberto e nenhum mês novo é aberto.
        Assert.Equal({"2"}, Consultar(strBase, "SELECT Count(*) FROM MesesAberturaFecho"))
    End Sub

    <Fact>
    Public Sub PontosPrevistosDeCadaDiaComTresPeriodos()
        Dim d1 As Date = Today.AddDays(-3), d2 As Date = Today.AddDays(-2)
        Dim strPasta As String = NovaPasta()
        Dim Dados As List(Of String) = Horario(d1, {1}, d1, d2)
        Dados.Add("DELETE FROM HorariosPeriodos")
        Dados.Add("UPDATE Horarios SET InserirPontoPrevisto = 1")
        For Each d As Date In {d1, d2}
            For Each p As String() In {({"01:00", "05:00", "04:00"}), ({"09:00", "13:00", "00:00"}), ({"17:00", "21:00", "00:00"})}
                Dados.Add("INSERT INTO HorariosPeriodos (Horario, TipoPeriodo, DiaDeSemana, DiaInicio, HoraInicio, DiaFim, HoraFim, FlexInicio, ToleranciaInicio, FlexFim, ToleranciaFim, MinimoHoras, MaximoHoras) VALUES (1, 1, " & Weekday(d) & ", 0, '1899-12-30 " & p(0) & ":00', 0, '1899-12-30 " & p(1) & ":00', " & Zero & ", " & Zero & ", " & Zero & ", " & Zero & ", '1899-12-30 " & p(2) & ":00', " & Zero & ")")
            Next
        Next
        Dim strBase As String = NovaBaseDados(strPasta, Dados.ToArray())

        Processar(strPasta, strBase)

        ' Os três períodos de cada dia têm a entrada e a saída previstas, também no segundo dia.
        Assert.Equal({"01:00", "05:00", "09:00", "13:00", "17:00", "21:00"}.SelectMany(Function(h) {Dia(d1, h), Dia(d2, h)}).OrderBy(Function(h) h).Select(Function(h) h.Trim("'"c)),
                     Consultar(strBase, "SELECT DataHora FROM Ponto WHERE Funcao = -2 AND date(Data) = date(DataHora) ORDER BY DataHora"))
    End Sub

End Class
