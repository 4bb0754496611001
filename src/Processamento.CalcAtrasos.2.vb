' Books late arrivals and early departures as absence codes on employee hour rows, following the
' lateness rules returned by strQryAtrasos. CalcAtrasos walks those rules in the order the query
' returns them. For each rule it builds a query of schedule boundaries and clock punches, joins it
' to the employees' TipoHora 1 rows in HorasEmpregado, and decides per row whether the rule
' applies, how much time to charge, and whether to split, code or offset the row against extra
' hours. Every write goes straight to HorasEmpregado, so each rule sees the rows already coded or
' split by the rules before it. ListaNumerosEmpregados checks a comma-separated employee filter
' before it is pasted into SQL.
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.OLEDB

Partial Module Processamento
    ''' <summary>
    ''' The result is set to True before any query runs and nothing sets it to False, so a failed
    ''' pass cannot be detected from the return value. Errors are reported through TrataErro
    ''' instead. lngNumeroEmpregadoIni and lngNumeroEmpregadoFim bound the employees only when no
    ''' event list is used. dtDataInicio fixes the year and month for the annual and monthly totals,
    ''' and dtDataFim closes the compensation windows.
    ''' </summary>
    Public Function CalcAtrasos(ByVal strQryAtrasos As String, ByVal lngNumeroEmpregadoIni As Long, ByVal lngNumeroEmpregadoFim As Long, ByVal dtDataInicio As Date, ByVal dtDataFim As Date, ByVal lngEvento As Long, ByVal strFiltroEmpregados As String, ByVal intExtraPeriodoDescanso As Integer) As Boolean
        'Calcula os Atrasos automaticamente (Independentemente do seu preenchimento parcial ou total).
        Dim CreditoMensalAtingido As Boolean
        Dim bolAtraso As Boolean
        Dim TemAtraso As Boolean
        Dim intTotalEscaloes As Integer
        Dim intIndice As Integer
        Dim dtDataNaoQuebrarHoras As Date
        Dim dtNovaHoraFim As Date
        Dim intCodigoFaltaCompensadaPor As Integer
        Dim dtNovaHoraInicio As Date
        Dim dtHorasFaltas As Date
        Dim dtDataFimEscaloes As Date
        Dim dtCreditoDia As Date
        Dim intCodigoFaltaAtraso As Integer
        Dim intCodigoExtra As Integer
        Dim bolDescanso As Boolean
        Dim intCodigoFaltaCompensada As Integer
        Dim lngNumeroEmpregado As Long
        Dim intFaltaExtra As Integer
        ' Lateness already charged for the current employee and day. It is compared with the
        ' rule's daily credit so that only time beyond the credit is charged.
        Dim dtHorasAtraso As Date
        ' Year-to-date TipoFalta 4 absence time of the current employee. It grows as rows are
        ' charged and is compared with the annual limit held in dtDataFimEscaloes.
        Dim dtHorasAtrasoVerificar As Date
        Dim IntTotFaltas As Integer
        Dim dtAtrasosDiarios As Date
        ' Monthly credit. It is loaded from the employee's schedule only while it still equals
        ' Nothing, and it is replaced by the compensating code's CreditoMensal when a rule names
        ' one, so its value persists across rows, rules and employees.
        Dim dtAtrasosMensal As Date
        Dim dtHoraInicio As Date
        Dim dtHoraFim As Date
        ' Duration written back to HorasEmpregado.Horas: either the uncharged remainder of a split
        ' row, the charged part, or the Tipo 3 rounded value.
        Dim dtHoraFim9 As Date
        Dim strSql2 As String = ""
        Dim strHorasAtraso As String
        ' Data of the previous hour row. dtHorasAtraso is reset when the next row's Data differs
        ' from it.
        Dim dtDataHorasFR As Date
        Dim dtTotHorasExtraParaComp As Date
        Dim rsAtrasos As DataTable = New DataTable, rsFaltas As DataTable = New DataTable, dtHoras As DataTable = New DataTable, dtFaltas As DataTable = New DataTable
        Dim strQryProcessamento As String = ""

        ' Every failure below jumps to TrataErro, including the ArgumentException that
        ' ListaNumerosEmpregados throws for a bad list.
        On Error GoTo TrataErro
        Dim strPlica As String
        ' Date literals are wrapped in single quotes when BaseSqlCronos is set, and in #
        ' otherwise, which is the Jet/Access date literal form. Every date written into the SQL
        ' below uses this delimiter.
        strPlica = IIf(BaseSqlCronos <> "", "'", "#")

        CalcAtrasos = True

        ' Val reads only the leading number, so a list such as "12,7" gives 12 and is normalised,
        ' while "0,5" gives 0 and the employee range is used instead. The test is repeated for
        ' each rule, so both places always pick the same branch.
        If lngEvento <> 0 And Val(strFiltroEmpregados) <> 0 Then
            strFiltroEmpregados = ListaNumerosEmpregados(strFiltroEmpregados)
        End If

        ' Each row is one lateness rule. Its columns Tipo, Periodo, TipoFalta, CodigoFalta,
        ' AposCodigoFalta, CreditoMensal, AtrasoDe, AtrasoAte, CodigoExtra and JustificacaoExtra
        ' drive every decision in the loop.
        rsAtrasos = LigacaoFastOLEDB.FastExecReader(strQryAtrasos) ' Atrasos da Empresa

        intIndice = 0
        ' The hour rows are re-read for every rule rather than once. Updates made while applying
        ' one rule are therefore visible to the next: a row already given a CodigoFalta no longer
        ' matches the CodigoFalta Is Null filters.
        While intIndice < rsAtrasos.Rows.Count

            ' Cleared for every rule, so only TipoFalta 4 rules are held to an annual limit.
            ' Elsewhere a Nothing limit means no limit.
            dtDataFimEscaloes = Nothing
            If rsAtrasos.Rows(intIndice)("TipoFalta") = 4 Then
                ' The midnight fallback #12:00:00 AM# is the same value as Nothing for a VB Date.
                ' A missing limit therefore leaves dtDataFimEscaloes empty, and the next test
                ' skips the conversion.
                dtDataFimEscaloes = LerCampoTabela("FixaTiposFaltas", "LimiteHorasAnual", "TipoFalta=4", #12:00:00 AM#)
                If dtDataFimEscaloes > Nothing Then
                    dtDataFimEscaloes = TimeSerial(dtDataFimEscaloes.Day / 24, 0, 0)
                End If
            End If

            If lngEvento <> 0 And Val(strFiltroEmpregados) <> 0 Then
                ' The union has three parts: schedule period starts (EntSaida 1), schedule period
                ' ends (EntSaida 0), and clock punches (Tipo 'P'). For a punch, EntSaida is the
                ' count of non-cancelled punches of that employee and day at or before it, modulo
                ' 2. Punches at 08:00, 12:00 and 13:00 count 1, 2 and 3, giving 1, 0 and 1 (entry,
                ' exit, entry).
                strQryProcessamento = "SELECT DiasProcEmpregado.numeroempregado, " &
                "DiasProcEmpregado.Inicio AS Data, " &
                "DateAdd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraInicio) ,DateAdd(""D"", HorariosPeriodos.DiaInicio, DiasProcEmpregado.Inicio))) AS Hora, " &
                "'H' AS Tipo, " &
                "1 AS EntSaida, " &
                "ToleranciaInicio AS Tolerancia, " &
                "FlexInicio AS Flexibilidade, " &
                "MinimoHoras, " &
                "MaximoHoras, " &
                "HorariosTiposPeriodos.Descanso, " &
                "HorariosTiposPeriodos.TipoHoras, " &
                "Horarios.TipoHorario, " &
                "Horarios.Horario, " &
                "CodigoExtra, " &
                "0 AS Funcao, " &
                "Horarios.ToleranciaDia, " &
                "Horarios.HorasSemanais, " &
                "Horarios.AnularTempDuranteRefeicao, " &
                "HorariosPeriodos.Oficina AS OficinaHorario, " &
                "'' AS OficinaEmpregado, " &
                "HorariosPeriodos.CodigoFalta," &
                "Horarios.ToleranciaAnularTempos, " &
                "Horarios.TipoCompensacao, " &
                "Pessoal.HoraInicioSubTurno, " &
                "Horarios.IntervaloActualizarHorario, " &
                "Horarios.TipoActualizacaoHorario, " &
                "Horarios.UnidadeTempo, " &
                "DiasProcEmpregado.Horario2, " &
                "DiasProcEmpregado.Horario3, " &
                "Pessoal.Demissao" &
                "    From HorariosPeriodos, HorariosTiposPeriodos, Horarios, Pessoal, DiasProcEmpregado, DiasProcessamento, FixaDiasSemana " &
                " WHERE(DiasProcEmpregado.numeroempregado = Pessoal.numeroempregado And (DiasProcessamento.Dia = DiasProcEmpregado.Inicio)) And Horarios.Horario = HorariosPeriodos.Horario and HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia " &
                " And  (DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer,FixaDiasSemana.Vfer,FixaDiasSemana.Des) OR HorariosPeriodos.DiadeSemana = 0) " &
                " and (HorariosPeriodos.Horario In (DiasProcEmpregado.Horario, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3) or HorariosPeriodos.Horario = 0) and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo " &
                "And DiasProcEmpregado.Inicio In (select dia from diasprocessamento) " &
                " And DiasProcEmpregado.numeroempregado In (" & strFiltroEmpregados & ") " &
                "Union " &
                "SELECT DiasProcEmpregado.NumeroEmpregado, " &
                "DiasProcEmpregado.Inicio AS Data, " &
                "dateadd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraFim),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraFim) ,DATEADD(""D"", HorariosPeriodos.DiaFim, DiasProcEmpregado.Inicio))) AS Hora, " &
                "'H' AS Tipo, " &
                "0 AS EntSaida, " &
                "ToleranciaFim AS Tolerancia, " &
                "FlexFim AS Flexibilidade, " &
                "MinimoHoras, " &
                "MaximoHoras, " &
                "HorariosTiposPeriodos.Descanso, " &
                "HorariosTiposPeriodos.TipoHoras, " &
                "Horarios.TipoHorario, " &
                "Horarios.Horario, " &
                "CodigoExtra, " &
                "0 AS Funcao, " &
                "Horarios.ToleranciaDia, " &
                "Horarios.HorasSemanais, " &
                "Horarios.AnularTempDuranteRefeicao, " &
                "HorariosPeriodos.Oficina AS OficinaHorario, " &
                "'' As OficinaEmpregado, " &
                "HorariosPeriodos.CodigoFalta, " &
                "Horarios.ToleranciaAnularTempos, " &
                "Horarios.TipoCompensacao, " &
                "Null AS HoraInicioSubTurno, " &
                "Horarios.IntervaloActualizarHorario, " &
                "Horarios.TipoActualizacaoHorario, " &
                "Horarios.UnidadeTempo, " &
                "DiasProcEmpregado.Horario2, " &
                "DiasProcEmpregado.Horario3, " &
                "Null As Demissao" &
                "   From HorariosPeriodos, HorariosTiposPeriodos, Horarios, DiasProcEmpregado, DiasProcessamento, FixaDiasSemana" &
                " WHERE (DiasProcessamento.Dia = DiasProcEmpregado.Inicio) And Horarios.Horario = HorariosPeriodos.Horario and HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia" &
                " And  (DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer,FixaDiasSemana.Vfer,FixaDiasSemana.Des) OR HorariosPeriodos.DiadeSemana = 0) " &
                " AND (HorariosPeriodos.Horario In (DiasProcEmpregado.Horario, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3) OR HorariosPeriodos.Horario = 0) and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo " &
                "And DiasProcEmpregado.Inicio In (select dia from diasprocessamento) " &
                " And DiasProcEmpregado.numeroempregado In (" & strFiltroEmpregados & ") " &
                "Union " &
                "SELECT Ponto.NumeroEmpregado, " &
                "Ponto.Data AS Data, " &
                "Ponto.DataHoraHorario AS Hora, " &
                "'P' AS Tipo, " &
                "(Count(p.NumeroEmpregado) % 2) AS EntSaida, " &
                "0 AS tolerancia, " &
                "0 AS Flexibilidade, " &
                "'1899-12-30 12:00:00 AM' AS MinimoHoras, " &
                "'1899-12-30 12:00:00 AM' AS MaximoHoras, " &
                "0 AS Descanso, " &
                "0 AS TipoHoras, " &
                "0 AS TipoHorario, " &
                "0 AS Horario, " &
                "0 AS CodigoExtra, " &
                "Ponto.Funcao, " &
                "0 AS ToleranciaDia, " &
                "0 AS HorasSemanais, " &
                "0 AS AnularTempDuranteRefeicao, " &
                "'' AS OficinaHorario, " &
                "'' As  OficinaEmpregado, " &
                "Null AS CodigoFalta, " &
                " '1899-12-30 12:00:00 AM' As ToleranciaAnularTempos, " &
                "0 AS TipoCompensacao, " &
                "Null AS HoraInicioSubTurno, " &
                "Null AS IntervaloActualizarHorario, " &
                "Null AS TipoActualizacaoHorario, " &
                "Null AS UnidadeTempo, " &
                "Null As Horario2, " &
                "Null As Horario3, " &
                "Null As Demissao" &
                " FROM DiasProcessamento, ponto, ponto AS p" &
                " Where (Ponto.NumeroEmpregado >= 1 And (((DiasProcessamento.Dia) = [Ponto].[Data]) And ((p.DataHoraHorario) <= [Ponto].[DataHoraHorario]) And (([p].[Data]) = [Ponto].[Data]) And (P.Anulado = 0 And (p.NumeroEmpregado) = [Ponto].[NumeroEmpregado])) And Ponto.Anulado = 0) And Ponto.numeroempregado In (" & strFiltroEmpregados & ")" &
                " GROUP BY Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHoraHorario, Ponto.Funcao, ponto.Anulado"

                ' Pairs each TipoHora 1 hour row with the schedule boundaries of the same employee
                ' and Data. Non-rest periods contribute their start, and rest periods (Descanso
                ' -1) their end. Only TipoHoras -1 and 0 are kept. The ordering by employee then
                ' DataInicio is what the per-employee state in the loop below relies on.
                strSql2 = "SELECT HorasEmpregado.NumeroEmpregado, " &
                "qryProcessamentoPonto.Hora AS HorarioEntrada, " &
                "qryProcessamentoPonto.Flexibilidade, " &
                "HorasEmpregado.Data, " &
                "HorasEmpregado.DataInicio, " &
                "HorasEmpregado.DataFim, " &
                "HorasEmpregado.Horas, " &
                "HorasEmpregado.CodigoFalta, " &
                "HorasEmpregado.TipoHora, " &
                "qryProcessamentoPonto.TipoHoras, " &
                "qryProcessamentoPonto.TipoHorario, " &
                "qryProcessamentoPonto.TipoCompensacao, " &
                "qryProcessamentoPonto.Horario " &
                "From HorasEmpregado, (" & strQryProcessamento & ") As qryProcessamentoPonto" &
                " Where HorasEmpregado.NumeroEmpregado In (" & strFiltroEmpregados & ")" &
                " And HorasEmpregado.NumeroEmpregado=qryProcessamentoPonto.NumeroEmpregado" &
                " And HorasEmpregado.Data = qryProcessamentoPonto.Data" &
                " AND qryProcessamentoPonto.Tipo = 'H'" &
                " And ((qryProcessamentoPonto.EntSaida = 1 And Descanso<>-1) Or (qryProcessamentoPonto.EntSaida = 0 And Descanso=-1))" &
                " And HorasEmpregado.TipoHora = 1 And qryProcessamentoPonto.TipoHoras In(-1,0) " &
                "Order By HorasEmpregado.NumeroEmpregado, HorasEmpregado.DataInicio"
            Else
                ' Same three-part union as the list branch, but employees are selected by the
                ' inclusive range lngNumeroEmpregadoIni to lngNumeroEmpregadoFim.
                strQryProcessamento = "SELECT DiasProcEmpregado.numeroempregado, " &
                "DiasProcEmpregado.Inicio AS Data, " &
                "DateAdd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraInicio) ,DateAdd(""D"", HorariosPeriodos.DiaInicio, DiasProcEmpregado.Inicio))) AS Hora, " &
                "'H' AS Tipo, " &
                "1 AS EntSaida, " &
                "ToleranciaInicio AS Tolerancia, " &
                "FlexInicio AS Flexibilidade, " &
                "MinimoHoras, " &
                "MaximoHoras, " &
                "HorariosTiposPeriodos.Descanso, " &
                "HorariosTiposPeriodos.TipoHoras, " &
                "Horarios.TipoHorario, " &
                "Horarios.Horario, " &
                "CodigoExtra, " &
                "0 AS Funcao, " &
                "Horarios.ToleranciaDia, " &
                "Horarios.HorasSemanais, " &
                "Horarios.AnularTempDuranteRefeicao, " &
                "HorariosPeriodos.Oficina AS OficinaHorario, " &
                "'' AS OficinaEmpregado, " &
                "HorariosPeriodos.CodigoFalta," &
                "Horarios.ToleranciaAnularTempos, " &
                "Horarios.TipoCompensacao, " &
                "Pessoal.HoraInicioSubTurno, " &
                "Horarios.IntervaloActualizarHorario, " &
                "Horarios.TipoActualizacaoHorario, " &
                "Horarios.UnidadeTempo, " &
                "DiasProcEmpregado.Horario2, " &
                "DiasProcEmpregado.Horario3, " &
                "Pessoal.Demissao" &
                "    From HorariosPeriodos, HorariosTiposPeriodos, Horarios, Pessoal, DiasProcEmpregado, DiasProcessamento, FixaDiasSemana " &
                " WHERE(DiasProcEmpregado.numeroempregado = Pessoal.numeroempregado And (DiasProcessamento.Dia = DiasProcEmpregado.Inicio)) And Horarios.Horario = HorariosPeriodos.Horario and HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia " &
                " And  (DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer,FixaDiasSemana.Vfer,FixaDiasSemana.Des) OR HorariosPeriodos.DiadeSemana = 0) " &
                " and (HorariosPeriodos.Horario In (DiasProcEmpregado.Horario, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3) or HorariosPeriodos.Horario = 0) and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo " &
                "And DiasProcEmpregado.Inicio In (select dia from diasprocessamento) " &
                " And DiasProcEmpregado.numeroempregado>=" & lngNumeroEmpregadoIni & " And DiasProcEmpregado.numeroempregado<=" & lngNumeroEmpregadoFim &
                " Union " &
                "SELECT DiasProcEmpregado.NumeroEmpregado, " &
                "DiasProcEmpregado.Inicio AS Data, " &
                "dateadd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraFim),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraFim) ,DATEADD(""D"", HorariosPeriodos.DiaFim, DiasProcEmpregado.Inicio))) AS Hora, " &
                "'H' AS Tipo, " &
                "0 AS EntSaida, " &
                "ToleranciaFim AS Tolerancia, " &
                "FlexFim AS Flexibilidade, " &
                "MinimoHoras, " &
                "MaximoHoras, " &
                "HorariosTiposPeriodos.Descanso, " &
                "HorariosTiposPeriodos.TipoHoras, " &
                "Horarios.TipoHorario, " &
                "Horarios.Horario, " &
                "CodigoExtra, " &
                "0 AS Funcao, " &
                "Horarios.ToleranciaDia, " &
                "Horarios.HorasSemanais, " &
                "Horarios.AnularTempDuranteRefeicao, " &
                "HorariosPeriodos.Oficina AS OficinaHorario, " &
                "'' As OficinaEmpregado, " &
                "HorariosPeriodos.CodigoFalta, " &
                "Horarios.ToleranciaAnularTempos, " &
                "Horarios.TipoCompensacao, " &
                "Null AS HoraInicioSubTurno, " &
                "Horarios.IntervaloActualizarHorario, " &
                "Horarios.TipoActualizacaoHorario, " &
                "Horarios.UnidadeTempo, " &
                "DiasProcEmpregado.Horario2, " &
                "DiasProcEmpregado.Horario3, " &
                "Null As Demissao" &
                "   From HorariosPeriodos, HorariosTiposPeriodos, Horarios, DiasProcEmpregado, DiasProcessamento, FixaDiasSemana" &
                " WHERE (DiasProcessamento.Dia = DiasProcEmpregado.Inicio) And Horarios.Horario = HorariosPeriodos.Horario and HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia" &
                " And  (DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer,FixaDiasSemana.Vfer,FixaDiasSemana.Des) OR HorariosPeriodos.DiadeSemana = 0) " &
                " AND (HorariosPeriodos.Horario In (DiasProcEmpregado.Horario, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3) OR HorariosPeriodos.Horario = 0) and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo " &
                "And DiasProcEmpregado.Inicio In (select dia from diasprocessamento) " &
                " And DiasProcEmpregado.numeroempregado>=" & lngNumeroEmpregadoIni & " And DiasProcEmpregado.numeroempregado<=" & lngNumeroEmpregadoFim &
                " Union " &
                "SELECT Ponto.NumeroEmpregado, " &
                "Ponto.Data AS Data, " &
                "Ponto.DataHoraHorario AS Hora, " &
                "'P' AS Tipo, " &
                "(Count(p.NumeroEmpregado) % 2) AS EntSaida, " &
                "0 AS tolerancia, " &
                "0 AS Flexibilidade, " &
                "'1899-12-30 12:00:00 AM' AS MinimoHoras, " &
                "'1899-12-30 12:00:00 AM' AS MaximoHoras, " &
                "0 AS Descanso, " &
                "0 AS TipoHoras, " &
                "0 AS TipoHorario, " &
                "0 AS Horario, " &
                "0 AS CodigoExtra, " &
                "Ponto.Funcao, " &
                "0 AS ToleranciaDia, " &
                "0 AS HorasSemanais, " &
                "0 AS AnularTempDuranteRefeicao, " &
                "'' AS OficinaHorario, " &
                "'' As  OficinaEmpregado, " &
                "Null AS CodigoFalta, " &
                " '1899-12-30 12:00:00 AM' As ToleranciaAnularTempos, " &
                "0 AS TipoCompensacao, " &
                "Null AS HoraInicioSubTurno, " &
                "Null AS IntervaloActualizarHorario, " &
                "Null AS TipoActualizacaoHorario, " &
                "Null AS UnidadeTempo, " &
                "Null As Horario2, " &
                "Null As Horario3, " &
                "Null As Demissao" &
                " FROM DiasProcessamento, ponto, ponto AS p" &
               " Where (Ponto.NumeroEmpregado >= 1 And (((DiasProcessamento.Dia) = [Ponto].[Data]) And ((p.DataHoraHorario) <= [Ponto].[DataHoraHorario]) And (([p].[Data]) = [Ponto].[Data]) And (P.Anulado = 0 And (p.NumeroEmpregado) = [Ponto].[NumeroEmpregado])) And Ponto.Anulado = 0) And Ponto.numeroempregado>=" & lngNumeroEmpregadoIni & " And Ponto.numeroempregado<=" & lngNumeroEmpregadoFim &
                " GROUP BY Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHoraHorario, Ponto.Funcao, ponto.Anulado"

                ' This branch reads qryProcessamentoPonto by name as a database object, and
                ' applies the employee range to HorasEmpregado.
                strSql2 = "SELECT HorasEmpregado.NumeroEmpregado, " &
                "qryProcessamentoPonto.Hora AS HorarioEntrada, " &
                "qryProcessamentoPonto.Flexibilidade, " &
                "HorasEmpregado.Data, " &
                "HorasEmpregado.DataInicio, " &
                "HorasEmpregado.DataFim, " &
                "HorasEmpregado.Horas, " &
                "HorasEmpregado.CodigoFalta, " &
                "HorasEmpregado.TipoHora, " &
                "qryProcessamentoPonto.TipoHoras, " &
                "qryProcessamentoPonto.TipoHorario, " &
                "qryProcessamentoPonto.TipoCompensacao, " &
                "qryProcessamentoPonto.Horario " &
                "From HorasEmpregado, qryProcessamentoPonto" &
                " WHERE HorasEmpregado.NumeroEmpregado >= " & lngNumeroEmpregadoIni & " And HorasEmpregado.NumeroEmpregado <= " & lngNumeroEmpregadoFim & "" &
                " And HorasEmpregado.NumeroEmpregado=qryProcessamentoPonto.NumeroEmpregado" &
                " and HorasEmpregado.Data = qryProcessamentoPonto.Data" &
                " AND qryProcessamentoPonto.Tipo = 'H'" &
                " And ((qryProcessamentoPonto.EntSaida = 1 And Descanso<>-1) Or (qryProcessamentoPonto.EntSaida = 0 And Descanso=-1))" &
                " And HorasEmpregado.TipoHora = 1 And qryProcessamentoPonto.TipoHoras In(-1,0) Order By HorasEmpregado.NumeroEmpregado, HorasEmpregado.DataInicio"

            End If

            ' One row per hour row and matching schedule boundary. An hour row can appear more
            ' than once when several boundaries share its employee and Data; each copy is tested
            ' on its own.
            dtHoras = LigacaoFastOLEDB.FastExecReader(strSql2) 'abre a tabela horasempregado
            ' Zero marks no employee yet, so the first row always loads the per-employee totals.
            lngNumeroEmpregado = 0
            Dim intf As Integer = 0
            While intf < dtHoras.Rows.Count

                ' Runs once per employee because rows arrive sorted by employee. It loads the
                ' compensation type, the year's TipoFalta 4 total and, if still empty, the monthly
                ' credit.
                If lngNumeroEmpregado = 0 Or lngNumeroEmpregado <> dtHoras.Rows(intf)("NumeroEmpregado") Then
                    lngNumeroEmpregado = dtHoras.Rows(intf)("NumeroEmpregado")
                    ' A null TipoCompensacao is treated as 0. A non-zero value later stops
                    ' TipoFalta 4 rules from coding rows and changes which code the compensation
                    ' split uses.
                    intFaltaExtra = IIf(IsDBNull(dtHoras.Rows(intf)("TipoCompensacao")), 0, dtHoras.Rows(intf)("TipoCompensacao"))

                    If BaseSqlCronos <> "" Then
                        ' Sums the absolute minutes of every TipoFalta 4 absence in the year of
                        ' dtDataInicio. Absolute values make negative stored durations count as
                        ' positive time.
                        strSql2 = "SELECT Sum(Case When not HorasEmpregado.Horas Is Null Then abs(DateDiff(minute ,'1899-12-30',HorasEmpregado.Horas)) end) AS TotHorasFalta FROM HorasEmpregado, Faltas WHERE HorasEmpregado.TipoHora=1 And HorasEmpregado.CodigoFalta = Faltas.CodigoFalta And Faltas.TipoFalta=4 And NumeroEmpregado = " & lngNumeroEmpregado & " And Year(HorasEmpregado.DataInicio) = " & Year(dtDataInicio)
                        ' A null sum turns into an empty string and then into 0 minutes, so an
                        ' employee with no such absences starts the year at 00:00.
                        IntTotFaltas = Val(LigacaoFastOLEDB.FastExecScalar(strSql2) & "")
                        ' Minutes become a time on the 1899-12-30 base day; for example, 90
                        ' minutes gives 1899-12-30 01:30.
                        dtHorasAtrasoVerificar = DateAdd(DateInterval.Minute, IntTotFaltas, "1899-12-30")
                    Else
                        ' Without SQL Server the stored Horas values are summed directly as date
                        ' values instead of as minutes.
                        strSql2 = "SELECT Sum(iif(not HorasEmpregado.Horas Is Null ,HorasEmpregado.Horas)) AS TotHorasFalta FROM HorasEmpregado, Faltas WHERE HorasEmpregado.TipoHora=1 And HorasEmpregado.CodigoFalta = Faltas.CodigoFalta And Faltas.TipoFalta=4 And NumeroEmpregado = " & lngNumeroEmpregado & " And Year(HorasEmpregado.DataInicio) = " & Year(dtDataInicio)
                        dtFaltas = LigacaoFastOLEDB.FastExecReader(strSql2)

                        ' An aggregate query without GROUP BY always returns one row, so Rows(0)
                        ' exists even when no absence matched.
                        If Not IsDBNull(dtFaltas.Rows(0)("TotHorasFalta")) Then
                            dtHorasAtrasoVerificar = dtFaltas.Rows(0)("TotHorasFalta")
                        Else
                            dtHorasAtrasoVerificar = Nothing
                        End If
                        dtFaltas.Clear()
                    End If

                    ' Reads CreditoMensal from the schedule in force on the row's Data, that is
                    ' the HorarioEmpregado row with the latest DataVigor not after that day.
                    If dtAtrasosMensal = Nothing Then

                        strHorasAtraso = "SELECT (Select Horarios.CreditoMensal From Horarios Where Horarios.Horario=HorarioEmpregado.Horario) As CreditoMensal" &
                        " From HorarioEmpregado" &
                        " Where HorarioEmpregado.NumeroEmpregado=" & lngNumeroEmpregado &
                        " And HorarioEmpregado.DataVigor=" &
                        "(Select Max(HorarioEmpregado.DataVigor) From HorarioEmpregado " &
                        "Where HorarioEmpregado.NumeroEmpregado=" & lngNumeroEmpregado &
                        " And HorarioEmpregado.DataVigor<='" & Format(dtHoras.Rows(intf)("Data"), "yyyy-MM-dd") & "')"

                        ' Appending "" turns a null or missing scalar into an empty string, which
                        ' leaves dtAtrasosMensal unchanged.
                        strHorasAtraso = LigacaoFastOLEDB.FastExecScalar(strHorasAtraso) & ""
                        If strHorasAtraso <> "" Then
                            dtAtrasosMensal = strHorasAtraso
                        End If

                    End If

                End If

                ' lngNumeroEmpregado already holds this row's employee, so in practice the reset
                ' follows a change of Data from the previous row.
                If lngNumeroEmpregado = 0 Or lngNumeroEmpregado <> dtHoras.Rows(intf)("NumeroEmpregado") Or dtDataHorasFR <> dtHoras.Rows(intf)("Data") Then
                    dtHorasAtraso = Nothing
                End If

                ' These three values are per row. They are reset here so that no decision carries
                ' over from the previous row.
                intCodigoFaltaAtraso = 0
                CreditoMensalAtingido = False
                intCodigoFaltaCompensadaPor = 0
                ' Tipo 2 and 3 rules with AposCodigoFalta are compensated under that other code. A
                ' Tipo 1 rule with a positive monthly credit is compensated under its own
                ' CodigoFalta.
                If (rsAtrasos.Rows(intIndice)("Tipo") = 2 Or rsAtrasos.Rows(intIndice)("Tipo") = 3) And Not IsDBNull(rsAtrasos.Rows(intIndice)("AposCodigoFalta")) Then
                    intCodigoFaltaCompensadaPor = rsAtrasos.Rows(intIndice)("AposCodigoFalta")
                Else
                    If rsAtrasos.Rows(intIndice)("Tipo") = 1 And Not IsDBNull(rsAtrasos.Rows(intIndice)("CreditoMensal")) Then
                        If rsAtrasos.Rows(intIndice)("CreditoMensal") > #12:00:00 AM# Then
                            intCodigoFaltaCompensadaPor = rsAtrasos.Rows(intIndice)("CodigoFalta")
                        End If
                    End If
                End If

                ' Daily credit of the rule's code. The midnight fallback equals Nothing, which
                ' disables the daily-credit cap further down.
                dtCreditoDia = LerCampoTabela("Atrasos", "CreditoDia", "CodigoFalta=" & rsAtrasos.Rows(intIndice)("CodigoFalta"), #12:00:00 AM#)
                ' Needed only when a monthly limit can apply. It totals this month's time already
                ' booked under the compensating code, or under the rule's own code when there is
                ' none.
                If intCodigoFaltaCompensadaPor > 0 Or dtAtrasosMensal > Nothing Then
                    ' Str puts a leading space before positive numbers, for example Str(5) is "
                    ' 5". This is harmless inside the SQL text.
                    strSql2 = "SELECT Sum(Case When not HorasEmpregado.Horas Is Null Then abs(DateDiff(minute ,'1899-12-30',HorasEmpregado.Horas)) end) AS TotHorasFalta " &
                     "FROM HorasEmpregado WHERE CodigoFalta = " & IIf(intCodigoFaltaCompensadaPor > 0, intCodigoFaltaCompensadaPor, rsAtrasos.Rows(intIndice)("CodigoFalta")) & " And NumeroEmpregado = " & Str(dtHoras.Rows(intf)("NumeroEmpregado")) & " And Year(HorasEmpregado.DataInicio) = " & Str(Year(dtDataInicio)) & " And Month(HorasEmpregado.DataInicio) = " & Str(Month(dtDataInicio))

                    dtFaltas = LigacaoFastOLEDB.FastExecReader(strSql2)

                    If Not IsDBNull(dtFaltas.Rows(0)("TotHorasFalta")) Then
                        ' Same minutes-to-time conversion as the annual total; a null sum leaves
                        ' dtHorasFaltas as Nothing.
                        dtHorasFaltas = DateAdd(DateInterval.Minute, dtFaltas.Rows(0)("TotHorasFalta"), "1899-12-30")
                    Else
                        dtHorasFaltas = Nothing
                    End If
                    dtFaltas.Clear()
                    'vai buscar o numhorascompensadas
                    If intCodigoFaltaCompensadaPor > 0 Then
                        ' When a compensating code exists, its own monthly credit replaces the
                        ' schedule's credit for the checks below.
                        dtAtrasosMensal = LerCampoTabela("Atrasos", "CreditoMensal", "CodigoFalta=" & Str(intCodigoFaltaCompensadaPor), #12:00:00 AM#)
                    End If

                End If

                'Calcula a partir de que horas se podem calcular
                If Not IsDBNull(dtHoras.Rows(intf)("HorarioEntrada")) And dtHoras.Rows(intf)("TipoHoras") = 0 Then
                    ' Start of the window in which lateness is measured. It is the schedule entry
                    ' time combined with the flexibility by SomaHoras, and it is set only for
                    ' TipoHoras 0 periods.
                    dtNovaHoraInicio = SomaHoras(dtHoras.Rows(intf)("HorarioEntrada"), dtHoras.Rows(intf)("Flexibilidade"), 1)
                Else
                    dtNovaHoraInicio = Nothing
                End If

                ' Same computation for TipoHoras -1 (rest) periods, giving the time from which an
                ' early return or overrun is measured.
                If Not IsDBNull(dtHoras.Rows(intf)("HorarioEntrada")) And dtHoras.Rows(intf)("TipoHoras") = -1 Then
                    dtNovaHoraFim = SomaHoras(dtHoras.Rows(intf)("HorarioEntrada"), dtHoras.Rows(intf)("Flexibilidade"), 1)
                Else
                    dtNovaHoraFim = Nothing
                End If

                ' The hour row counts as a late arrival only when it starts exactly at the
                ' computed start. Schedules of TipoHorario 4 never qualify.
                TemAtraso = dtHoras.Rows(intf)("DataInicio") = dtNovaHoraInicio And dtHoras.Rows(intf)("TipoHorario") <> 4

                If Not IsDBNull(rsAtrasos.Rows(intIndice)("Tipo")) Then
                    ' A rest-type match starts exactly at the rest boundary. For Tipo 5 rules, any
                    ' row that is not a late arrival also counts. TipoHorario 4 again never
                    ' qualifies.
                    bolDescanso = (dtHoras.Rows(intf)("DataInicio") = dtNovaHoraFim Or (rsAtrasos.Rows(intIndice)("Tipo") = 5 And Not TemAtraso)) And dtHoras.Rows(intf)("TipoHorario") <> 4

                    If Not bolDescanso And rsAtrasos.Rows(intIndice)("Periodo") = 1 Then
                        ' When dtNovaHoraFim is Nothing (a non-rest boundary), any real DataFim is
                        ' later, so for Periodo 1 rules such rows count as well.
                        bolDescanso = dtHoras.Rows(intf)("DataFim") > dtNovaHoraFim
                    End If
                End If

                ' Periodo 0 needs a late arrival and Periodo 1 a rest match. Periodo 2 and 4
                ' accept every row.
                If (rsAtrasos.Rows(intIndice)("Periodo") = 0 And TemAtraso) Or (rsAtrasos.Rows(intIndice)("Periodo") = 1 And bolDescanso) Or _
                   rsAtrasos.Rows(intIndice)("Periodo") = 2 Or rsAtrasos.Rows(intIndice)("Periodo") = 4 Then

                    ' And binds tighter than Or, so Periodo 4 passes regardless of the boundary
                    ' match. Otherwise a boundary must have been computed, and the row must match
                    ' it or the rule must be Tipo 2 or 5.
                    If (dtNovaHoraInicio > Nothing Or dtNovaHoraFim > Nothing) And (TemAtraso Or bolDescanso Or rsAtrasos.Rows(intIndice)("Tipo") = 2 Or rsAtrasos.Rows(intIndice)("Tipo") = 5) Or rsAtrasos.Rows(intIndice)("Periodo") = 4 Then
                        ' The duration checks compare zero-padded "HH:mm" strings, which sort like
                        ' times: "00:09" is below "00:15", so a 9-minute row fails an AtrasoDe of
                        ' 00:15.
                        If (rsAtrasos.Rows(intIndice)("Tipo") = 2 Or rsAtrasos.Rows(intIndice)("Tipo") = 3) And Not IsDBNull(rsAtrasos.Rows(intIndice)("AposCodigoFalta")) Then
                            bolAtraso = Format(dtHoras.Rows(intf)("Horas"), "HH:mm") >= Format(rsAtrasos.Rows(intIndice)("AtrasoDe"), "HH:mm") And Format(dtHoras.Rows(intf)("Horas"), "HH:mm") <= Format(rsAtrasos.Rows(intIndice)("AtrasoAte"), "HH:mm")
                            CreditoMensalAtingido = bolAtraso
                        Else
                            ' Monthly-credit case: the row must fall in the AtrasoDe..AtrasoAte
                            ' band, and the month's booked time plus this row must stay within
                            ' dtAtrasosMensal.
                            If intCodigoFaltaCompensadaPor > 0 And dtAtrasosMensal > Nothing Then
                                bolAtraso = Format(dtHoras.Rows(intf)("Horas"), "HH:mm") >= Format(rsAtrasos.Rows(intIndice)("AtrasoDe"), "HH:mm") And Format(dtHoras.Rows(intf)("Horas"), "HH:mm") <= Format(rsAtrasos.Rows(intIndice)("AtrasoAte"), "HH:mm") And Format(SomaHoras(dtHorasFaltas, dtHoras.Rows(intf)("Horas"), 1), "HH:mm") <= Format(dtAtrasosMensal, "HH:mm")
                                CreditoMensalAtingido = bolAtraso
                            Else
                                ' Tipo 2 without AposCodigoFalta also requires temExtra to return
                                ' True for the employee, start and hours.
                                If rsAtrasos.Rows(intIndice)("Tipo") = 2 Then
                                    bolAtraso = Format(dtHoras.Rows(intf)("Horas"), "HH:mm") >= Format(rsAtrasos.Rows(intIndice)("AtrasoDe"), "HH:mm") And Format(dtHoras.Rows(intf)("Horas"), "HH:mm") <= Format(rsAtrasos.Rows(intIndice)("AtrasoAte"), "HH:mm") And temExtra(dtHoras.Rows(intf)("NumeroEmpregado"), dtHoras.Rows(intf)("DataInicio"), dtHoras.Rows(intf)("Horas"))
                                    CreditoMensalAtingido = bolAtraso
                                Else
                                    ' Like the monthly-credit case, but the monthly total is
                                    ' compared as Date values rather than as HH:mm text.
                                    If dtAtrasosMensal > Nothing And rsAtrasos.Rows(intIndice)("Tipo") = 5 Then
                                        bolAtraso = Format(dtHoras.Rows(intf)("Horas"), "HH:mm") >= Format(rsAtrasos.Rows(intIndice)("AtrasoDe"), "HH:mm") And Format(dtHoras.Rows(intf)("Horas"), "HH:mm") <= Format(rsAtrasos.Rows(intIndice)("AtrasoAte"), "HH:mm") And SomaHoras(dtHorasFaltas, dtHoras.Rows(intf)("Horas"), 1) <= dtAtrasosMensal
                                        CreditoMensalAtingido = bolAtraso
                                    Else
                                        ' Tipo 5 and 6 without a monthly credit only need the
                                        ' band; meeting it also enables compensation.
                                        If rsAtrasos.Rows(intIndice)("Tipo") = 5 Or rsAtrasos.Rows(intIndice)("Tipo") = 6 Then

                                            bolAtraso = Format(dtHoras.Rows(intf)("Horas"), "HH:mm") >= Format(rsAtrasos.Rows(intIndice)("AtrasoDe"), "HH:mm") And Format(dtHoras.Rows(intf)("Horas"), "HH:mm") <= Format(rsAtrasos.Rows(intIndice)("AtrasoAte"), "HH:mm")
                                            CreditoMensalAtingido = Format(dtHoras.Rows(intf)("Horas"), "HH:mm") >= Format(rsAtrasos.Rows(intIndice)("AtrasoDe"), "HH:mm") And Format(dtHoras.Rows(intf)("Horas"), "HH:mm") <= Format(rsAtrasos.Rows(intIndice)("AtrasoAte"), "HH:mm")

                                        Else
                                            ' Tipo 0 checks the band only. CreditoMensalAtingido
                                            ' stays False, so no compensation follows.
                                            If rsAtrasos.Rows(intIndice)("Tipo") = 0 Then
                                                bolAtraso = Format(dtHoras.Rows(intf)("Horas"), "HH:mm") >= Format(rsAtrasos.Rows(intIndice)("AtrasoDe"), "HH:mm") And Format(dtHoras.Rows(intf)("Horas"), "HH:mm") <= Format(rsAtrasos.Rows(intIndice)("AtrasoAte"), "HH:mm")
                                            Else
                                                If rsAtrasos.Rows(intIndice)("Tipo") = 4 Then

                                                End If

                                            End If

                                        End If

                                    End If

                                End If

                            End If

                        End If

                        ' Coding applies to every Tipo except 5 and 6, and only while the year's
                        ' total is below the annual limit or no limit is set.
                        If Not (rsAtrasos.Rows(intIndice)("Tipo") = 5 Or rsAtrasos.Rows(intIndice)("Tipo") = 6) And bolAtraso And (dtHorasAtrasoVerificar < dtDataFimEscaloes Or dtDataFimEscaloes = Nothing) Then

                            ' Re-reads the row to confirm it is still uncoded. An earlier rule, or
                            ' an earlier copy of the same row from the join, may already have
                            ' coded it.
                            strSql2 = "SELECT HorasEmpregado.Horas, HorasEmpregado.CodigoFalta FROM HorasEmpregado " &
                            " WHERE HorasEmpregado.TipoHora = 1 AND HorasEmpregado.CodigoFalta Is Null AND HorasEmpregado.NumeroEmpregado = " & Str(dtHoras.Rows(intf)("NumeroEmpregado")) & " And HorasEmpregado.DataInicio = " & strPlica & Format(dtHoras.Rows(intf)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & strPlica & " ORDER BY HorasEmpregado.DataInicio"
                            rsFaltas = LigacaoFastOLEDB.FastExecReader(strSql2)

                            If rsFaltas.Rows.Count > 0 Then
                                intCodigoFaltaAtraso = rsAtrasos.Rows(intIndice)("CodigoFalta")
                                ' Charged time starts as the row's whole duration, truncated to
                                ' whole minutes by the HH:mm round trip.
                                dtAtrasosDiarios = CDate(Format(dtHoras.Rows(intf)("Horas"), "HH:mm"))

                                If dtDataFimEscaloes <> Nothing Then

                                    ' Remaining annual allowance: the limit less the year's total
                                    ' so far.
                                    dtDataNaoQuebrarHoras = SomaHoras(dtDataFimEscaloes, dtHorasAtrasoVerificar, -1)

                                    ' A row longer than the allowance is charged only up to the
                                    ' allowance, and the rest is split off below.
                                    If dtHoras.Rows(intf)("Horas") > dtDataNaoQuebrarHoras Then ' na saida consideram-se as horas de entrada comecando a fazer a deducao do atraso depois da DataNaoQuebrarHoras.

                                        dtAtrasosDiarios = CDate(Format(dtDataNaoQuebrarHoras, "HH:mm"))

                                    End If

                                End If
                                ' The annual total is advanced by the charged part before the
                                ' daily-credit cap, so the cap does not reduce what counts toward
                                ' the year.
                                dtHorasAtrasoVerificar = SomaHoras(dtHorasAtrasoVerificar, dtAtrasosDiarios, 1)

                                ' With a daily credit, when today's charged lateness plus this row
                                ' goes past the credit, only the excess over the credit is
                                ' charged.
                                If dtCreditoDia <> Nothing Then
                                    If SomaHoras(dtHorasAtraso, dtHoras.Rows(intf)("Horas"), 1) > dtCreditoDia Then
                                        dtAtrasosDiarios = SomaHoras(SomaHoras(dtHorasAtraso, dtHoras.Rows(intf)("Horas"), 1), dtCreditoDia, -1)
                                    End If
                                End If


                                ' When less than the whole row is charged, the uncharged remainder
                                ' is inserted as a new uncoded row. The original row then keeps
                                ' only the charged part.
                                If CDate(Format(dtHoras.Rows(intf)("Horas"), "HH:mm")) > dtAtrasosDiarios Then

                                    dtHoraInicio = SomaHoras(SomaHoras(dtHoras.Rows(intf)("DataInicio"), dtHoras.Rows(intf)("Horas"), 1), dtAtrasosDiarios, -1)
                                    dtHoraFim9 = SomaHoras(dtHoras.Rows(intf)("Horas"), dtAtrasosDiarios, -1)

                                    ' The remainder row gets absence code 0 and TipoHora 1, and
                                    ' keeps the schedule of the original row.
                                    Call InserirHorasEmpregado(dtHoras.Rows(intf)("NumeroEmpregado"), dtHoras.Rows(intf)("Data"), dtHoraInicio, dtHoras.Rows(intf)("DataFim"), dtHoraFim9, 1, 0, 0, -1, Nothing, Nothing, Nothing, False, Nothing, "", Nothing, Nothing, Nothing, 0, Nothing, "0", 1, dtHoras.Rows(intf)("Horario"))


                                End If

                                ' A charged time of 00:00 converts to the same value as Nothing,
                                ' so nothing is coded for this row.
                                If CDate(Format(dtAtrasosDiarios, "HH:mm")) = Nothing Then

                                    strSql2 = "Delete From FROM HorasEmpregado " &
                                    " WHERE HorasEmpregado.TipoHora = 1 AND HorasEmpregado.CodigoFalta Is Null AND HorasEmpregado.NumeroEmpregado = " & Str(dtHoras.Rows(intf)("NumeroEmpregado")) & " And HorasEmpregado.DataInicio = " & strPlica & Format(dtHoras.Rows(intf)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & strPlica
                                    LigacaoFastOLEDB.FastExecNonQuery("")

                                Else
                                    ' A TipoFalta 4 rule leaves the row uncoded when the
                                    ' employee's compensation type is non-zero.
                                    If rsAtrasos.Rows(intIndice)("TipoFalta") = 4 And intFaltaExtra Then
                                    Else


                                        ' Tipo 3 rounds the charged time with Arredonda using
                                        ' AtrasoAte. Other types write the charged time only when
                                        ' it is shorter than the row.
                                        If rsAtrasos.Rows(intIndice)("Tipo") = 3 Then
                                            dtHoraFim9 = Arredonda((CDate(dtAtrasosDiarios)), rsAtrasos.Rows(intIndice)("AtrasoAte"), Nothing)
                                        Else
                                            If CDate(Format(dtHoras.Rows(intf)("Horas"), "HH:mm")) > dtAtrasosDiarios Then
                                                dtHoraFim9 = dtAtrasosDiarios
                                            End If
                                        End If

                                        ' The CodigoFalta Is Null filter makes the update a no-op
                                        ' for rows that another rule coded first. Horas is
                                        ' rewritten only when a shorter duration was computed.
                                        strSql2 = "Update HorasEmpregado Set " & IIf(dtHoraFim9 <> Nothing, " HorasEmpregado.Horas=" & strPlica & Format(dtHoraFim9, "HH:mm") & strPlica & ",", "") & " HorasEmpregado.CodigoFalta=" & intCodigoFaltaAtraso & " WHERE HorasEmpregado.TipoHora = 1 AND HorasEmpregado.CodigoFalta Is Null" & " AND HorasEmpregado.NumeroEmpregado = " & Str(dtHoras.Rows(intf)("NumeroEmpregado")) & " And HorasEmpregado.DataInicio = " & strPlica & Format(dtHoras.Rows(intf)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & strPlica
                                        strSql2 = LigacaoFastOLEDB.FastExecNonQuery(strSql2)

                                        ' Adds what was booked to today's running total, used by
                                        ' the daily-credit cap on the next rows of the same day.
                                        dtHorasAtraso = SomaHoras(dtHorasAtraso, IIf(Not dtHoraFim9 = Nothing, dtHoraFim9, dtHoras.Rows(intf)("Horas")), 1)

                                    End If

                                End If

                            End If

                            rsFaltas.Clear()

                            ' Daily compensation runs only for rows coded by this rule, in
                            ' start-type periods, when the band check succeeded. JustificacaoExtra
                            ' defaults to 2 when null.
                            If CreditoMensalAtingido And intCodigoFaltaAtraso > 0 And dtHoras.Rows(intf)("TipoHoras") = 0 Then
                                intCodigoExtra = IIf(Not IsDBNull(rsAtrasos.Rows(intIndice)("CodigoExtra")), rsAtrasos.Rows(intIndice)("CodigoExtra"), 0)
                                Call CompensacaoDiaria(dtHoras.Rows(intf)("NumeroEmpregado"), dtHoras.Rows(intf)("Horas"), intCodigoFaltaAtraso, dtHoras.Rows(intf)("Data"), IIf(Not IsDBNull(rsAtrasos.Rows(intIndice)("JustificacaoExtra")), rsAtrasos.Rows(intIndice)("JustificacaoExtra"), 2), intCodigoExtra)
                            End If

                        Else
                            ' Tipo 5 and 6 rules without AposCodigoFalta do not go through the
                            ' coding block above. They try to cover the lateness with extra hours
                            ' over a month (5) or a year (6).
                            If (rsAtrasos.Rows(intIndice)("Tipo") = 5 Or rsAtrasos.Rows(intIndice)("Tipo") = 6) And IsDBNull(rsAtrasos.Rows(intIndice)("AposCodigoFalta")) Then
                                intCodigoFaltaAtraso = rsAtrasos.Rows(intIndice)("CodigoFalta")
                                If CreditoMensalAtingido And intCodigoFaltaAtraso > 0 And dtHoras.Rows(intf)("TipoHoras") = 0 Then
                                    intCodigoExtra = IIf(Not IsDBNull(rsAtrasos.Rows(intIndice)("CodigoExtra")), rsAtrasos.Rows(intIndice)("CodigoExtra"), 0)
                                    'codigoextra que inclui as horas atraso
                                    intTotalEscaloes = LerCampoTabela("EspecialidadesEscaloes", "CodigoFaltaCompensada", "Escalao=" & intCodigoExtra, 0)
                                    ' A null code on the row becomes 0, which never equals a
                                    ' positive rule code.
                                    If Not IsDBNull(dtHoras.Rows(intf)("CodigoFalta")) Then
                                        intCodigoFaltaCompensada = dtHoras.Rows(intf)("CodigoFalta")
                                    Else
                                        intCodigoFaltaCompensada = 0
                                    End If

                                    ' Compensation needs an extra-hours code on the rule, and the
                                    ' row must be uncoded or already carry this rule's code.
                                    If (rsAtrasos.Rows(intIndice)("Tipo") = 5 Or rsAtrasos.Rows(intIndice)("Tipo") = 6) And intCodigoExtra > 0 And (IsDBNull(dtHoras.Rows(intf)("CodigoFalta")) Or intCodigoFaltaAtraso = intCodigoFaltaCompensada) Then
                                        ' Tipo 5 takes its window from DataIniFimProcessamento for
                                        ' the row's Data. Tipo 6 runs from 1 January of
                                        ' dtDataInicio's year to dtDataFim.
                                        If rsAtrasos.Rows(intIndice)("Tipo") = 5 Then
                                            Call DataIniFimProcessamento(dtHoras.Rows(intf)("Data"), dtHoraInicio, dtHoraFim, dtDataInicio, dtDataFim)
                                        Else
                                            dtHoraInicio = DateSerial(Year(dtDataInicio), 1, 1)
                                            dtHoraFim = dtDataFim

                                        End If

                                        ' Returns the part of the row's lateness that the extra
                                        ' hours in the window can cover, or Nothing when none can
                                        ' be covered.
                                        dtTotHorasExtraParaComp = CompensacaoMensalAnual(dtHoras.Rows(intf)("NumeroEmpregado"), dtHoras.Rows(intf)("DataInicio"), dtHoras.Rows(intf)("Horas"), intCodigoFaltaAtraso, dtHoraInicio, dtHoraFim, IIf(Not IsDBNull(rsAtrasos.Rows(intIndice)("JustificacaoExtra")), rsAtrasos.Rows(intIndice)("JustificacaoExtra"), 2), intCodigoExtra, True, True, intFaltaExtra)

                                        ' A covered part splits the row: the original keeps the
                                        ' covered duration and ends at DataInicio plus that
                                        ' duration. A new row holds the uncovered rest from that
                                        ' point.
                                        If dtTotHorasExtraParaComp <> Nothing Then
                                            dtAtrasosDiarios = SomaHoras(dtHoras.Rows(intf)("Horas"), dtTotHorasExtraParaComp, -1)
                                            ' The uncovered rest is coded with the rule's code
                                            ' only when the employee has no compensation type and
                                            ' the band check held. Otherwise it is left uncoded.
                                            If intFaltaExtra = 0 And bolAtraso Then
                                                Call InserirHorasEmpregado(dtHoras.Rows(intf)("NumeroEmpregado"), dtHoras.Rows(intf)("Data"), SomaHoras(dtHoras.Rows(intf)("DataInicio"), dtTotHorasExtraParaComp, 1), dtHoras.Rows(intf)("DataFim"), dtAtrasosDiarios, 1, 0, intCodigoFaltaAtraso, -1, Nothing, Nothing, Nothing, False, Nothing, "", Nothing, Nothing, Nothing, 0, Nothing, "0", 1, dtHoras.Rows(intf)("Horario"))
                                            Else

                                                Call InserirHorasEmpregado(dtHoras.Rows(intf)("NumeroEmpregado"), dtHoras.Rows(intf)("Data"), SomaHoras(dtHoras.Rows(intf)("DataInicio"), dtTotHorasExtraParaComp, 1), dtHoras.Rows(intf)("DataFim"), dtAtrasosDiarios, 1, 0, 0, -1, Nothing, Nothing, Nothing, False, Nothing, "", Nothing, Nothing, Nothing, 0, Nothing, "0", 1, dtHoras.Rows(intf)("Horario"))
                                            End If

                                            ' update da hora do final do periodo que equivale ao termino da folga compensatoria  
                                            dtHoraFim = SomaHoras(dtHoras.Rows(intf)("DataInicio"), dtTotHorasExtraParaComp, 1)

                                            ' Cuts the original row so it ends where the covered
                                            ' part ends. This must match the start of the row just
                                            ' inserted.
                                            strSql2 = "Update HorasEmpregado Set DataFim=" & strPlica & Format(dtHoraFim, "yyyy-MM-dd HH:mm") & strPlica & "Where HorasEmpregado.TipoHora = 1 And HorasEmpregado.NumeroEmpregado = " & dtHoras.Rows(intf)("NumeroEmpregado") & " And HorasEmpregado.DataInicio = " & strPlica & Format(dtHoras.Rows(intf)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & strPlica
                                            strSql2 = LigacaoFastOLEDB.FastExecNonQuery(strSql2)

                                            '' update da hora do fim do horario para o fim do periodo do descanso 
                                            strHorasAtraso = Format(dtTotHorasExtraParaComp, "HH:mm")
                                            ' SQL Server needs a full date-time on the 1899-12-30
                                            ' base day, while the other backend takes the bare
                                            ' HH:mm time.
                                            If BaseSqlCronos <> "" Then
                                                strHorasAtraso = "1899-12-30 " & strHorasAtraso
                                            End If


                                            strSql2 = "Update HorasEmpregado Set Horas=" & strPlica & strHorasAtraso & strPlica & "Where HorasEmpregado.TipoHora = 1 And HorasEmpregado.NumeroEmpregado = " & dtHoras.Rows(intf)("NumeroEmpregado") & " And HorasEmpregado.DataInicio = " & strPlica & Format(dtHoras.Rows(intf)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & strPlica
                                            strSql2 = LigacaoFastOLEDB.FastExecNonQuery(strSql2)

                                            ' Records the covered amount against the extra hours.
                                            ' dtDataFim closes the window here because dtHoraFim
                                            ' now holds the split point.
                                            CompensacaoMensalAnual(dtHoras.Rows(intf)("NumeroEmpregado"), dtHoras.Rows(intf)("DataInicio"), dtTotHorasExtraParaComp, intCodigoFaltaAtraso, dtHoraInicio, dtDataFim, IIf(Not IsDBNull(rsAtrasos.Rows(intIndice)("JustificacaoExtra")), rsAtrasos.Rows(intIndice)("JustificacaoExtra"), 2), intCodigoExtra, True, True, intFaltaExtra)
                                        Else
                                            ' With nothing covered, the row is still coded with
                                            ' the rule's code when there is no compensation type
                                            ' and the band check held.
                                            If intFaltaExtra = 0 And bolAtraso Then
                                                '' update a esta hora de inicio por causa de o atraso ter sido ajustado 

                                                strHorasAtraso = "Update HorasEmpregado Set " & IIf(dtHoraFim9 <> Nothing, " HorasEmpregado.Horas=" & strPlica & Format(dtHoraFim9, "HH:mm") & strPlica & ",", "") & " HorasEmpregado.CodigoFalta=" & intCodigoFaltaAtraso & " WHERE HorasEmpregado.TipoHora = 1 AND HorasEmpregado.CodigoFalta Is Null" & " AND HorasEmpregado.NumeroEmpregado = " & Str(dtHoras.Rows(intf)("NumeroEmpregado")) & " And HorasEmpregado.DataInicio = " & strPlica & Format(dtHoras.Rows(intf)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & strPlica
                                                strHorasAtraso = LigacaoFastOLEDB.FastExecNonQuery(strHorasAtraso)
                                                dtHorasAtraso = SomaHoras(dtHorasAtraso, IIf(Not dtHoraFim9 = Nothing, dtHoraFim9, dtHoras.Rows(intf)("Horas")), 1)
                                            End If
                                        End If

                                    Else
                                        ' A row already carrying the code mapped to this
                                        ' extra-hours level in EspecialidadesEscaloes is offset
                                        ' through CompensacaoMensalAnual under that code.
                                        If Not IsDBNull(dtHoras.Rows(intf)("CodigoFalta")) Then
                                            If dtHoras.Rows(intf)("CodigoFalta") = intTotalEscaloes Then
                                                dtTotHorasExtraParaComp = CompensacaoMensalAnual(dtHoras.Rows(intf)("NumeroEmpregado"), dtHoras.Rows(intf)("DataInicio"), dtHoras.Rows(intf)("Horas"), intTotalEscaloes, dtHoraInicio, dtDataFim, IIf(Not IsDBNull(rsAtrasos.Rows(intIndice)("JustificacaoExtra")), rsAtrasos.Rows(intIndice)("JustificacaoExtra"), 2), intCodigoExtra, True, True, intFaltaExtra)
                                            End If

                                        End If

                                    End If

                                End If

                            End If
                        End If
                    End If

                End If

                ' Remembered for the next row, so the daily total is reset only when the day
                ' changes.
                dtDataHorasFR = dtHoras.Rows(intf)("Data")
                intf = intf + 1
            End While

            ' Next rule. The hour rows are rebuilt from the database for it, including the splits
            ' and codes written by this rule.
            intIndice = intIndice + 1

        End While

        Exit Function

TrataErro:
        ' Execution continues with the statement after the failing one, so a duplicate insert or
        ' update skips only that write and the pass goes on.
        If Err.Number = 3022 Or Err.Number = 3146 Then
            'Chave Duplicada
            Resume Next
        End If
        ' With MsgOk 0 the error is appended with a timestamp to ErrosWS.txt in the application
        ' folder. Otherwise it is shown in a message box. Either way, the pass stops here.
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " CalcAtrasos(). " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

        Exit Function

    End Function

    ''' <summary>
    ''' Splits on commas, skips blank entries, and rejects any entry that is not an integer, so only
    ''' digits, signs and commas reach the SQL IN list. For example, " 12, 7,,30" becomes "12,7,30".
    ''' </summary>
    Private Function ListaNumerosEmpregados(ByVal strLista As String) As String
        Dim lstNumeros As New System.Collections.Generic.List(Of String)
        For Each strItem As String In strLista.Split(","c)
            If strItem.Trim() = "" Then Continue For
            Dim lngNumero As Long
            ' The invariant culture and NumberStyles.Integer allow surrounding whitespace and a
            ' leading sign, so "+5" is rewritten as "5". An entry such as "12;7" or "abc" throws.
            If Not Long.TryParse(strItem.Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, lngNumero) Then
                Throw New ArgumentException("Lista de empregados invalida.", "strFiltroEmpregados")
            End If
            lstNumeros.Add(lngNumero.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        ' A list made only of blanks gives an empty string.
        Return String.Join(",", lstNumeros)
    End Function
End Module
