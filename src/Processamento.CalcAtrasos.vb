' Assigns absence codes to uncoded absence time in HorasEmpregado, using the rule rows of one
' lateness group, and trims, splits or deletes those records and starts compensation where a rule
' calls for it. CalcAtrasos first gathers the schedules that belong to the group. For each rule
' row returned by strQryAtrasos, it runs a query that pairs every HorasEmpregado absence record
' with the start and end boundaries of that day's schedule periods. It walks those pairs in
' employee and DataInicio order and keeps per-employee totals (yearly abono hours, monthly credit)
' and per-day boundaries and coded time in local variables, so the row order drives the results.
' Each rule's Tipo and Periodo decide whether a record gets a code, is cut to the remaining
' credit, or goes to CompensacaoDiaria or CompensacaoMensalAnual. The function returns True only
' after every rule row has been walked, and False when the group has no schedules or an error
' other than the two ignored numbers reaches the handler.
Imports System.Text.RegularExpressions

Partial Module Processamento

    ''' <summary>
    ''' The rule rows from strQryAtrasos must expose TipoFalta, LimiteOcorrenciasMes, Tipo, Periodo,
    ''' AposCodigoFalta, CreditoMensal, CodigoFalta, AtrasoDe, AtrasoAte, CodigoExtra and
    ''' JustificacaoExtra, because the loop reads all of them. Employees come from
    ''' strFiltroEmpregados when lngEvento is nonzero and the list starts with a nonzero number;
    ''' otherwise the inclusive range lngNumeroEmpregadoIni..lngNumeroEmpregadoFim is used.
    ''' dtDataInicio sets the year and month of the totals, and dtDataFim sets the upper limit for
    ''' compensation.
    ''' </summary>
    Public Function CalcAtrasos(ByVal intAtrasosGrupo As Integer, ByVal strQryAtrasos As String, ByVal lngNumeroEmpregadoIni As Long, _
            ByVal lngNumeroEmpregadoFim As Long, ByVal dtDataInicio As DateTime, ByVal dtDataFim As DateTime, _
            ByVal lngEvento As Long, ByVal strFiltroEmpregados As String, ByVal intExtraPeriodoDescanso As Integer) As Boolean

        ' Holds the group's schedule numbers; it is read only to build strHorarios.
        Dim tbConsulta As New DataTable
        ' One row per pairing of a HorasEmpregado absence record with a schedule boundary of the
        ' same employee and day, reloaded for every rule row.
        Dim tbHorasEmp As New DataTable
        Dim strSql As String = ""
        ' Date literal delimiter for the generated SQL, set once from the database kind and
        ' wrapped around every date value written into a WHERE or SET clause.
        Dim strQuery As String
        ' Rule rows of the group; intCount is their index, and each rule drives one full pass over
        ' tbHorasEmp.
        Dim tbDados As New DataTable
        Dim dtAtrasosReq As New DataTable

        ' True when the absence record begins exactly at the current day's flexible period start
        ' (datHoraInicio) on a schedule whose TipoHorario is not 4.
        Dim bEmparrilhada As Boolean
        ' True when the record lines up with the TipoHoras -1 end boundary, or for Tipo 5 when it
        ' is not bEmparrilhada, again only for TipoHorario other than 4.
        Dim bVerificaAtraso As Boolean
        Dim datLimiteInferior As DateTime
        Dim datLimiteSuperior As DateTime
        ' Yearly abono limit for TipoFalta 4 rules; zero means no yearly limit applies in the
        ' check before coding.
        Dim dtAbonoFaltas As DateTime
        ' Yearly total of TipoFalta 4 absence time for the current employee; set when the employee
        ' changes and increased each time a record is coded, so later records see the reduced
        ' remainder.
        Dim dtHorasFalta As DateTime
        ' Monthly total of absence time with the rule's code, compared against datCreditoEntrada
        ' by the credit-limited checks.
        Dim dtHorasFaltaMes As DateTime
        ' Monthly credit; loaded from the schedule in force only while it is still zero, and
        ' replaced from Atrasos when the rule has a calculated code.
        Dim datCreditoEntrada As DateTime
        Dim datLimiteCalc As DateTime
        Dim datHorasCalc As DateTime
        ' Result of the window test for the current row; the coding step, the compensation split
        ' and the Periodo 5 and 6 steps all read it.
        Dim blnAtraso As Boolean
        ' Employee of the previous tbHorasEmp row; zero forces the first row to be treated as a
        ' new employee.
        Dim lngNumEmpAnt As Long
        Dim strQryHorasEmp As String = ""
        Dim intCodigoFalta As Integer
        ' Capped lateness used for daily compensation; set only by the Tipo 2 branch and reset to
        ' zero at the top of every row.
        Dim datTmpAtraso As DateTime
        Dim intNumOcorrencias As Integer
        Dim intOcorrenciasMes As Integer
        Dim intCount As Integer
        ' TipoCompensacao of the employee's first row, with null read as 0; 1 together with
        ' TipoFalta 4 leaves a matched record untouched.
        Dim intTipoCompensacao As Integer
        ' Daily credit from Atrasos for the group and the rule's code; zero means no daily cap.
        Dim datCreditoDia As DateTime
        ' Set only by the Tipo 2, 3, 5 and 6 branches and the credit-limited branch; it gates the
        ' compensation calls, while blnAtraso gates coding.
        Dim bLancarAtraso As Boolean
        Dim intQuantidadeRegs As Integer
        ' Flexible start of the TipoHoras 0 period for the current day; like the three boundaries
        ' below, it is reset when the employee or Data changes.
        Dim datHoraInicio As DateTime
        Dim datHoraFim As DateTime
        ' Absence time already coded for the current day, added to after each update so that
        ' datCreditoDia caps the day's total and not each record alone.
        Dim datHoraFimAux As DateTime
        ' Flexible end of the TipoHoras 0 period, used by the Periodo 6 range test.
        Dim datHoraFimPeriodo As DateTime
        ' Boundaries of the TipoHoras -1 period: datSaidaAntJust from its end row,
        ' datSaidaAntJustAux from its start row.
        Dim datSaidaAntJust As DateTime
        Dim datSaidaAntJustAux As DateTime
        Dim datHoraTmp As DateTime
        ' Code used to total monthly hours and to look up credit; 0 when the rule has neither
        ' AposCodigoFalta (Tipo 2 or 3) nor a positive CreditoMensal (Tipo 1).
        Dim intCalcCodigoFalta As Integer
        Dim strHorarios As String = ""
        Dim intRegistos As Integer
        ' Data of the previous row, so the day boundaries reset when the day changes within one
        ' employee.
        Dim datDataAnt As DateTime
        Dim intCodigoExtra As Integer
        Dim datCreditoFalta As DateTime
        Dim IntCodigoFaltaCompensada As Integer
        Dim intCodigoFaltaFixa As Integer
        Dim lngRegistosAfectados As Long
        Dim tbHorasFalta As New DataTable
        Dim strSql1 As String
        Dim strTmp As String
        Dim strHorasFim As String
        Dim strQryAtrasosReq As String

        ' Any runtime error from here on jumps to TrataErro, including errors in the middle of the
        ' nested loops after earlier updates have already run.
        On Error GoTo TrataErro

        ' Keeps only digits and commas before the list is pasted into IN clauses; for example "12,
        ' 15;x" becomes "12,15". Appending "" turns Nothing into an empty string.
        strFiltroEmpregados = Regex.Replace(strFiltroEmpregados & "", "[^0-9,]", "")

        ' Schedules with a number of at least 1 that belong to the group; their numbers limit the
        ' period rows in the filtered query.
        strSql1 = "Select Horarios.Horario From Horarios Where Horarios.Horario>=1 And Horarios.AtrasosGrupo=" & intAtrasosGrupo
        tbConsulta = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql1)
        intCount = 0
        ' Builds a comma-separated list for an IN clause, e.g. schedules 3 and 7 give "3, 7"; the
        ' IIf adds the separator only after the first item.
        While intCount < tbConsulta.Rows.Count
            strHorarios = strHorarios & IIf(strHorarios <> "", ", ", "") & tbConsulta.Rows(intCount)("Horario")
            intCount = intCount + 1
        End While
        ' Sets the default result before the early exit, so an empty group returns False without
        ' touching any records.
        CalcAtrasos = False
        If strHorarios = "" Then
            Exit Function
        End If

        ' A non-empty BaseSqlCronos selects SQL Server syntax, with dates in single quotes;
        ' otherwise dates go in # delimiters, as Access SQL expects.
        If BaseSqlCronos <> "" Then
            strQuery = "'"
        Else
            strQuery = "#"
        End If

        ' Each rule row is handled in turn, and its pass re-reads HorasEmpregado, so codes written
        ' by an earlier rule (CodigoFalta no longer null) take those records out of reach of the
        ' later updates.
        tbDados = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strQryAtrasos)
        intCount = 0
        While intCount < tbDados.Rows.Count
            ' The abono limit is reset for every rule and loaded only for TipoFalta 4, so for
            ' other rules the yearly-limit test passes through the zero case.
            dtAbonoFaltas = #00:00:00#
            If tbDados.Rows(intCount)("TipoFalta") = 4 Then
                dtAbonoFaltas = LordaVex.FuncoesWeb.LerCampoTabela("FixaTiposFaltas", "LimiteHorasAnual", "TipoFalta=4", #00:00:00#)
                ' A non-zero limit is rebuilt as a whole-hour time from the Day part of the stored
                ' value divided by 24; a zero value stays zero and means no limit.
                If dtAbonoFaltas > #00:00:00# Then
                    dtAbonoFaltas = TimeSerial(dtAbonoFaltas.Day / 24, 0, 0)
                End If
            End If
            ' A null limit leaves intOcorrenciasMes with the value from an earlier rule row, or 0
            ' if none was set yet, and 0 disables the monthly count limit.
            If Not IsDBNull(tbDados.Rows(intCount)("LimiteOcorrenciasMes")) Then
                intOcorrenciasMes = tbDados.Rows(intCount)("LimiteOcorrenciasMes")
            End If

            ' Val reads only the leading number, so "12,15" gives 12 and selects the filtered
            ' branch; an empty filter gives 0 and falls back to the employee number range.
            If lngEvento <> 0 And Val(strFiltroEmpregados) <> 0 Then
                ' On SQL Server with a Horario1 column (as TemCampo reports), the day's main
                ' schedule comes from Horario1; otherwise the Horario column is used.
                If BaseSqlCronos <> "" And TemCampo("DiasProcEmpregado", "Horario1") Then
                    ' Three-part UNION: the first part gives each period's start as EntSaida 1,
                    ' the second each period's end as EntSaida 0, and the third the clock punches
                    ' as type 'P'. Hora is built as Inicio plus DiaInicio days plus the hour and
                    ' minute of HoraInicio, so DiaInicio 1 with HoraInicio 22:30 gives 22:30 on
                    ' the following day.
                    strSql = "SELECT DiasProcEmpregado.numeroempregado, DiasProcEmpregado.Inicio AS Data"
                    strSql = strSql & " , DateAdd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraInicio) ,DateAdd(""D"", HorariosPeriodos.DiaInicio, DiasProcEmpregado.Inicio))) AS Hora"
                    strSql = strSql & ", 'H' AS Tipo, 1 AS EntSaida, ToleranciaInicio AS Tolerancia, FlexInicio AS Flexibilidade, MinimoHoras, MaximoHoras"
                    strSql = strSql & ", HorariosTiposPeriodos.Descanso, HorariosTiposPeriodos.TipoHoras, Horarios.TipoHorario, Horarios.Horario, CodigoExtra"
                    strSql = strSql & ", 0 AS Funcao, Horarios.ToleranciaDia, Horarios.HorasSemanais, Horarios.AnularTempDuranteRefeicao"
                    strSql = strSql & ", HorariosPeriodos.Oficina AS OficinaHorario, '' AS OficinaEmpregado, HorariosPeriodos.CodigoFalta"
                    strSql = strSql & ", Horarios.ToleranciaAnularTempos, Horarios.TipoCompensacao, Pessoal.HoraInicioSubTurno, Horarios.IntervaloActualizarHorario"
                    strSql = strSql & ", Horarios.TipoActualizacaoHorario, Horarios.UnidadeTempo, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3, Pessoal.Admissao, Pessoal.Demissao   "
                    strSql = strSql & " From HorariosPeriodos, HorariosTiposPeriodos, Horarios, Pessoal, DiasProcEmpregado, DiasProcessamento, FixaDiasSemana "
                    strSql = strSql & " WHERE(DiasProcEmpregado.numeroempregado = Pessoal.numeroempregado And (DiasProcessamento.Dia = DiasProcEmpregado.Inicio))"
                    strSql = strSql & " And Horarios.Horario = HorariosPeriodos.Horario and HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia "
                    strSql = strSql & " And  (DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer,FixaDiasSemana.Vfer,FixaDiasSemana.Des) OR HorariosPeriodos.DiadeSemana = 0) "
                    ' Periods match if they belong to any of the employee's three schedules for
                    ' the day, or are generic (Horario 0); the Horario1 IN list then limits the
                    ' days to schedules of the group.
                    strSql = strSql & " and (HorariosPeriodos.Horario In (DiasProcEmpregado.Horario1, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3) or HorariosPeriodos.Horario = 0) and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo And DiasProcEmpregado.Inicio In (select dia from diasprocessamento) "
                    strSql = strSql & " And DiasProcEmpregado.numeroempregado In (" & strFiltroEmpregados & ") And DiasProcEmpregado.Horario1 In (" & strHorarios & ")"
                    strSql = strSql & " Union"
                    strSql = strSql & " SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio AS Data"
                    ' End boundary: Inicio plus DiaFim days plus the hour and minute of HoraFim,
                    ' so periods that end after midnight fall on the correct day.
                    strSql = strSql & ", dateadd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraFim),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraFim) ,DATEADD(""D"", HorariosPeriodos.DiaFim, DiasProcEmpregado.Inicio))) AS Hora"
                    strSql = strSql & ", 'H' AS Tipo, 0 AS EntSaida, ToleranciaFim AS Tolerancia, FlexFim AS Flexibilidade, MinimoHoras, MaximoHoras"
                    strSql = strSql & ", HorariosTiposPeriodos.Descanso, HorariosTiposPeriodos.TipoHoras, Horarios.TipoHorario, Horarios.Horario, CodigoExtra"
                    strSql = strSql & ", 0 AS Funcao, Horarios.ToleranciaDia, Horarios.HorasSemanais, Horarios.AnularTempDuranteRefeicao"
                    strSql = strSql & ", HorariosPeriodos.Oficina AS OficinaHorario, '' As OficinaEmpregado, HorariosPeriodos.CodigoFalta"
                    strSql = strSql & ", Horarios.ToleranciaAnularTempos, Horarios.TipoCompensacao, Null AS HoraInicioSubTurno, Horarios.IntervaloActualizarHorario"
                    strSql = strSql & ", Horarios.TipoActualizacaoHorario, Horarios.UnidadeTempo, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3, Null As Admissao, Null As Demissao  "
                    strSql = strSql & " From HorariosPeriodos, HorariosTiposPeriodos, Horarios, DiasProcEmpregado, DiasProcessamento, FixaDiasSemana"
                    strSql = strSql & " WHERE (DiasProcessamento.Dia = DiasProcEmpregado.Inicio) And Horarios.Horario = HorariosPeriodos.Horario and HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia And  (DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer,FixaDiasSemana.Vfer,FixaDiasSemana.Des) OR HorariosPeriodos.DiadeSemana = 0) "
                    strSql = strSql & " AND (HorariosPeriodos.Horario In (DiasProcEmpregado.Horario1, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3) OR HorariosPeriodos.Horario = 0) and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo And DiasProcEmpregado.Inicio In (select dia from diasprocessamento) "
                    strSql = strSql & " And DiasProcEmpregado.numeroempregado In (" & strFiltroEmpregados & ") And DiasProcEmpregado.Horario1 In (" & strHorarios & ")"
                    strSql = strSql & " Union"
                    ' The punch part must return the same columns in the same order as the
                    ' schedule parts, which is why it fills placeholders such as a zero time on
                    ' the base date and nulls.
                    strSql = strSql & " SELECT Ponto.NumeroEmpregado, Ponto.Data AS Data, Ponto.DataHoraHorario AS Hora"
                    ' Self-join count: each punch is counted against all non-annulled punches of
                    ' the same employee and day at or before it, so punches at 08:00, 12:00 and
                    ' 13:00 get counts 1, 2 and 3 and EntSaida 1, 0 and 1.
                    strSql = strSql & ", 'P' AS Tipo, (Count(p.NumeroEmpregado) % 2) AS EntSaida, 0 AS tolerancia, 0 AS Flexibilidade, '1899-12-30 12:00:00 AM' AS MinimoHoras, '1899-12-30 12:00:00 AM' AS MaximoHoras"
                    strSql = strSql & ", 0 AS Descanso, 0 AS TipoHoras, 0 AS TipoHorario, 0 AS Horario, 0 AS CodigoExtra"
                    strSql = strSql & ", Ponto.Funcao, 0 AS ToleranciaDia, 0 AS HorasSemanais, 0 AS AnularTempDuranteRefeicao"
                    strSql = strSql & ", '' AS OficinaHorario, '' As  OficinaEmpregado, Null AS CodigoFalta"
                    strSql = strSql & ",  '1899-12-30 12:00:00 AM' As ToleranciaAnularTempos, 0 AS TipoCompensacao, Null AS HoraInicioSubTurno, Null AS IntervaloActualizarHorario"
                    strSql = strSql & ", Null AS TipoActualizacaoHorario, Null AS UnidadeTempo, Null As Horario2, Null As Horario3, Null As Admissao, Null As Demissao"
                    strSql = strSql & " FROM DiasProcessamento, ponto, ponto AS p"
                    strSql = strSql & " Where (Ponto.NumeroEmpregado >= 1 And (((DiasProcessamento.Dia) = [Ponto].[Data]) And ((p.DataHoraHorario) <= [Ponto].[DataHoraHorario]) And (([p].[Data]) = [Ponto].[Data]) And (P.Anulado = 0 And (p.NumeroEmpregado) = [Ponto].[NumeroEmpregado])) And Ponto.Anulado = 0)"
                    strSql = strSql & " And Ponto.numeroempregado In (" & strFiltroEmpregados & ")"
                    strSql = strSql & " GROUP BY Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHoraHorario, Ponto.Funcao, ponto.Anulado"
                Else
                    ' Same three-part query for databases without Horario1, with the schedule read
                    ' from DiasProcEmpregado.Horario.
                    strSql = "SELECT DiasProcEmpregado.numeroempregado, DiasProcEmpregado.Inicio AS Data"
                    strSql = strSql & ", DateAdd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraInicio) ,DateAdd(""D"", HorariosPeriodos.DiaInicio, DiasProcEmpregado.Inicio))) AS Hora"
                    strSql = strSql & ", 'H' AS Tipo, 1 AS EntSaida, ToleranciaInicio AS Tolerancia, FlexInicio AS Flexibilidade, MinimoHoras, MaximoHoras"
                    strSql = strSql & ", HorariosTiposPeriodos.Descanso, HorariosTiposPeriodos.TipoHoras, Horarios.TipoHorario, Horarios.Horario, CodigoExtra"
                    strSql = strSql & ", 0 AS Funcao, Horarios.ToleranciaDia, Horarios.HorasSemanais, Horarios.AnularTempDuranteRefeicao"
                    strSql = strSql & ", HorariosPeriodos.Oficina AS OficinaHorario, '' AS OficinaEmpregado, HorariosPeriodos.CodigoFalta"
                    strSql = strSql & ",Horarios.ToleranciaAnularTempos, Horarios.TipoCompensacao, Pessoal.HoraInicioSubTurno, Horarios.IntervaloActualizarHorario, Horarios.TipoActualizacaoHorario, Horarios.UnidadeTempo, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3, Pessoal.Admissao, Pessoal.Demissao   "
                    strSql = strSql & " From HorariosPeriodos, HorariosTiposPeriodos, Horarios, Pessoal, DiasProcEmpregado, DiasProcessamento, FixaDiasSemana "
                    strSql = strSql & " WHERE(DiasProcEmpregado.numeroempregado = Pessoal.numeroempregado And (DiasProcessamento.Dia = DiasProcEmpregado.Inicio))"
                    strSql = strSql & " And Horarios.Horario = HorariosPeriodos.Horario and HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia "
                    strSql = strSql & " And  (DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer,FixaDiasSemana.Vfer,FixaDiasSemana.Des) OR HorariosPeriodos.DiadeSemana = 0) "
                    strSql = strSql & " and (HorariosPeriodos.Horario In (DiasProcEmpregado.Horario, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3) or HorariosPeriodos.Horario = 0) and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo And DiasProcEmpregado.Inicio In (select dia from diasprocessamento) "
                    strSql = strSql & " And DiasProcEmpregado.numeroempregado In (" & strFiltroEmpregados & ") And DiasProcEmpregado.Horario In (" & strHorarios & ")"
                    strSql = strSql & " Union"
                    strSql = strSql & " SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio AS Data, dateadd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraFim),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraFim) ,DATEADD(""D"", HorariosPeriodos.DiaFim, DiasProcEmpregado.Inicio))) AS Hora, 'H' AS Tipo, 0 AS EntSaida, ToleranciaFim AS Tolerancia, FlexFim AS Flexibilidade, MinimoHoras, MaximoHoras, HorariosTiposPeriodos.Descanso, HorariosTiposPeriodos.TipoHoras, Horarios.TipoHorario, Horarios.Horario, CodigoExtra, 0 AS Funcao, Horarios.ToleranciaDia, Horarios.HorasSemanais, Horarios.AnularTempDuranteRefeicao, HorariosPeriodos.Oficina AS OficinaHorario, '' As OficinaEmpregado, HorariosPeriodos.CodigoFalta, Horarios.ToleranciaAnularTempos, Horarios.TipoCompensacao, Null AS HoraInicioSubTurno, Horarios.IntervaloActualizarHorario, Horarios.TipoActualizacaoHorario, Horarios.UnidadeTempo, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3, Null As Admissao, Null As Demissao  "
                    strSql = strSql & " From HorariosPeriodos, HorariosTiposPeriodos, Horarios, DiasProcEmpregado, DiasProcessamento, FixaDiasSemana"
                    strSql = strSql & " WHERE (DiasProcessamento.Dia = DiasProcEmpregado.Inicio) And Horarios.Horario = HorariosPeriodos.Horario and HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia And  (DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer,FixaDiasSemana.Vfer,FixaDiasSemana.Des) OR HorariosPeriodos.DiadeSemana = 0) "
                    strSql = strSql & " AND (HorariosPeriodos.Horario In (DiasProcEmpregado.Horario, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3) OR HorariosPeriodos.Horario = 0) and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo And DiasProcEmpregado.Inicio In (select dia from diasprocessamento) "
                    strSql = strSql & " And DiasProcEmpregado.numeroempregado In (" & strFiltroEmpregados & ") And DiasProcEmpregado.Horario In (" & strHorarios & ")"
                    strSql = strSql & " Union"
                    strSql = strSql & " SELECT Ponto.NumeroEmpregado, Ponto.Data AS Data, Ponto.DataHoraHorario AS Hora, 'P' AS Tipo, (Count(p.NumeroEmpregado) % 2) AS EntSaida, 0 AS tolerancia, 0 AS Flexibilidade, '1899-12-30 12:00:00 AM' AS MinimoHoras, '1899-12-30 12:00:00 AM' AS MaximoHoras, 0 AS Descanso, 0 AS TipoHoras, 0 AS TipoHorario, 0 AS Horario, 0 AS CodigoExtra, Ponto.Funcao, 0 AS ToleranciaDia, 0 AS HorasSemanais, 0 AS AnularTempDuranteRefeicao, '' AS OficinaHorario, '' As  OficinaEmpregado, Null AS CodigoFalta,  '1899-12-30 12:00:00 AM' As ToleranciaAnularTempos, 0 AS TipoCompensacao, Null AS HoraInicioSubTurno, Null AS IntervaloActualizarHorario, Null AS TipoActualizacaoHorario, Null AS UnidadeTempo, Null As Horario2, Null As Horario3, Null As Admissao, Null As Demissao"
                    strSql = strSql & " FROM DiasProcessamento, ponto, ponto AS p"
                    strSql = strSql & " Where (Ponto.NumeroEmpregado >= 1 And (((DiasProcessamento.Dia) = [Ponto].[Data]) And ((p.DataHoraHorario) <= [Ponto].[DataHoraHorario]) And (([p].[Data]) = [Ponto].[Data]) And (P.Anulado = 0 And (p.NumeroEmpregado) = [Ponto].[NumeroEmpregado])) And Ponto.Anulado = 0)"
                    strSql = strSql & " And Ponto.numeroempregado In (" & strFiltroEmpregados & ")"
                    strSql = strSql & " GROUP BY Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHoraHorario, Ponto.Funcao, ponto.Anulado"
                End If
                ' Pairs each HorasEmpregado record with TipoHora 1 with every 'H' boundary of the
                ' same employee and Data, for period types (TipoHoras) -1 or 0. The flexibility,
                ' schedule type and compensation type come along with each pair. Because there is
                ' no time condition, one absence record appears once per boundary.
                strQryHorasEmp = "SELECT HorasEmpregado.NumeroEmpregado, qryProcessamentoPonto.Hora AS HorarioEntrada,"
                strQryHorasEmp = strQryHorasEmp & " qryProcessamentoPonto.Flexibilidade,"
                strQryHorasEmp = strQryHorasEmp & " HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas,"
                strQryHorasEmp = strQryHorasEmp & " HorasEmpregado.CodigoFalta, HorasEmpregado.TipoHora, qryProcessamentoPonto.TipoHoras, qryProcessamentoPonto.TipoHorario"
                strQryHorasEmp = strQryHorasEmp & ", qryProcessamentoPonto.TipoCompensacao, qryProcessamentoPonto.Horario, qryProcessamentoPonto.EntSaida"
                ' The filtered UNION is embedded as a derived table named qryProcessamentoPonto,
                ' so only the chosen employees' boundaries are built.
                strQryHorasEmp = strQryHorasEmp & " From HorasEmpregado, (" & strSql & ") As qryProcessamentoPonto"
                strQryHorasEmp = strQryHorasEmp & " Where HorasEmpregado.NumeroEmpregado In (" & strFiltroEmpregados & ")"
                strQryHorasEmp = strQryHorasEmp & " And HorasEmpregado.NumeroEmpregado=qryProcessamentoPonto.NumeroEmpregado"
                strQryHorasEmp = strQryHorasEmp & " And HorasEmpregado.Data = qryProcessamentoPonto.Data AND"
                ' In this branch both start and end boundaries pass, whatever Descanso is, because
                ' each side of the OR admits EntSaida 0 and 1.
                strQryHorasEmp = strQryHorasEmp & " qryProcessamentoPonto.Tipo = 'H' And ((qryProcessamentoPonto.EntSaida In(0,1) And Descanso<>-1) Or (qryProcessamentoPonto.EntSaida In(0,1) And Descanso=-1))"
                strQryHorasEmp = strQryHorasEmp & " And HorasEmpregado.TipoHora = 1 And qryProcessamentoPonto.TipoHoras In(-1,0)"
                ' Sorting by employee, then DataInicio, groups the rows so the employee-change and
                ' day-change resets below run once per group.
                strQryHorasEmp = strQryHorasEmp & " Order By HorasEmpregado.NumeroEmpregado, HorasEmpregado.DataInicio"
            Else
                ' Range version of the UNION, bounded by employee number instead of the filter
                ' list and not restricted to the group's schedules.
                strSql = "SELECT DiasProcEmpregado.numeroempregado, DiasProcEmpregado.Inicio AS Data, DateAdd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraInicio) ,DateAdd(""D"", HorariosPeriodos.DiaInicio, DiasProcEmpregado.Inicio))) AS Hora, 'H' AS Tipo, 1 AS EntSaida, ToleranciaInicio AS Tolerancia, FlexInicio AS Flexibilidade, MinimoHoras, MaximoHoras, HorariosTiposPeriodos.Descanso, HorariosTiposPeriodos.TipoHoras, Horarios.TipoHorario, Horarios.Horario, CodigoExtra, 0 AS Funcao, Horarios.ToleranciaDia, Horarios.HorasSemanais, Horarios.AnularTempDuranteRefeicao, HorariosPeriodos.Oficina AS OficinaHorario, '' AS OficinaEmpregado, HorariosPeriodos.CodigoFalta,Horarios.ToleranciaAnularTempos, Horarios.TipoCompensacao, Pessoal.HoraInicioSubTurno, Horarios.IntervaloActualizarHorario, Horarios.TipoActualizacaoHorario, Horarios.UnidadeTempo, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3, Pessoal.Admissao, Pessoal.Demissao   "
                strSql = strSql & " From HorariosPeriodos, HorariosTiposPeriodos, Horarios, Pessoal, DiasProcEmpregado, DiasProcessamento, FixaDiasSemana "
                strSql = strSql & " WHERE(DiasProcEmpregado.numeroempregado = Pessoal.numeroempregado And (DiasProcessamento.Dia = DiasProcEmpregado.Inicio))"
                strSql = strSql & " And Horarios.Horario = HorariosPeriodos.Horario and HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia "
                strSql = strSql & " And  (DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer,FixaDiasSemana.Vfer,FixaDiasSemana.Des) OR HorariosPeriodos.DiadeSemana = 0) "
                strSql = strSql & " and (HorariosPeriodos.Horario In (DiasProcEmpregado.Horario, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3) or HorariosPeriodos.Horario = 0) and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo And DiasProcEmpregado.Inicio In (select dia from diasprocessamento) "
                strSql = strSql & " And DiasProcEmpregado.numeroempregado>=" & lngNumeroEmpregadoIni & " And DiasProcEmpregado.numeroempregado<=" & lngNumeroEmpregadoFim
                strSql = strSql & " Union"
                strSql = strSql & " SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio AS Data, dateadd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraFim),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraFim) ,DATEADD(""D"", HorariosPeriodos.DiaFim, DiasProcEmpregado.Inicio))) AS Hora, 'H' AS Tipo, 0 AS EntSaida, ToleranciaFim AS Tolerancia, FlexFim AS Flexibilidade, MinimoHoras, MaximoHoras, HorariosTiposPeriodos.Descanso, HorariosTiposPeriodos.TipoHoras, Horarios.TipoHorario, Horarios.Horario, CodigoExtra, 0 AS Funcao, Horarios.ToleranciaDia, Horarios.HorasSemanais, Horarios.AnularTempDuranteRefeicao, HorariosPeriodos.Oficina AS OficinaHorario, '' As OficinaEmpregado, HorariosPeriodos.CodigoFalta, Horarios.ToleranciaAnularTempos, Horarios.TipoCompensacao, Null AS HoraInicioSubTurno, Horarios.IntervaloActualizarHorario, Horarios.TipoActualizacaoHorario, Horarios.UnidadeTempo, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3, Null As Admissao, Null As Demissao  "
                strSql = strSql & " From HorariosPeriodos, HorariosTiposPeriodos, Horarios, DiasProcEmpregado, DiasProcessamento, FixaDiasSemana"
                strSql = strSql & " WHERE (DiasProcessamento.Dia = DiasProcEmpregado.Inicio) And Horarios.Horario = HorariosPeriodos.Horario and HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia And  (DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer,FixaDiasSemana.Vfer,FixaDiasSemana.Des) OR HorariosPeriodos.DiadeSemana = 0) "
                strSql = strSql & " AND (HorariosPeriodos.Horario In (DiasProcEmpregado.Horario, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3) OR HorariosPeriodos.Horario = 0) and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo And DiasProcEmpregado.Inicio In (select dia from diasprocessamento) "
                strSql = strSql & " And DiasProcEmpregado.numeroempregado>=" & lngNumeroEmpregadoIni & " And DiasProcEmpregado.numeroempregado<=" & lngNumeroEmpregadoFim
                strSql = strSql & " Union"
                strSql = strSql & " SELECT Ponto.NumeroEmpregado, Ponto.Data AS Data, Ponto.DataHoraHorario AS Hora, 'P' AS Tipo, (Count(p.NumeroEmpregado) % 2) AS EntSaida, 0 AS tolerancia, 0 AS Flexibilidade, '1899-12-30 12:00:00 AM' AS MinimoHoras, '1899-12-30 12:00:00 AM' AS MaximoHoras, 0 AS Descanso, 0 AS TipoHoras, 0 AS TipoHorario, 0 AS Horario, 0 AS CodigoExtra, Ponto.Funcao, 0 AS ToleranciaDia, 0 AS HorasSemanais, 0 AS AnularTempDuranteRefeicao, '' AS OficinaHorario, '' As  OficinaEmpregado, Null AS CodigoFalta,  '1899-12-30 12:00:00 AM' As ToleranciaAnularTempos, 0 AS TipoCompensacao, Null AS HoraInicioSubTurno, Null AS IntervaloActualizarHorario, Null AS TipoActualizacaoHorario, Null AS UnidadeTempo, Null As Horario2, Null As Horario3, Null As Admissao, Null As Demissao"
                strSql = strSql & " FROM DiasProcessamento, ponto, ponto AS p"
                strSql = strSql & " Where (Ponto.NumeroEmpregado >= 1 And (((DiasProcessamento.Dia) = [Ponto].[Data]) And ((p.DataHoraHorario) <= [Ponto].[DataHoraHorario]) And (([p].[Data]) = [Ponto].[Data]) And (P.Anulado = 0 And (p.NumeroEmpregado) = [Ponto].[NumeroEmpregado])) And Ponto.Anulado = 0)"
                strSql = strSql & " And Ponto.numeroempregado>=" & lngNumeroEmpregadoIni & " And Ponto.numeroempregado<=" & lngNumeroEmpregadoFim
                strSql = strSql & " GROUP BY Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHoraHorario, Ponto.Funcao, ponto.Anulado"
                strQryHorasEmp = "SELECT HorasEmpregado.NumeroEmpregado, qryProcessamentoPonto.Hora AS HorarioEntrada,"
                strQryHorasEmp = strQryHorasEmp & " qryProcessamentoPonto.Flexibilidade,"
                strQryHorasEmp = strQryHorasEmp & " HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas,"
                strQryHorasEmp = strQryHorasEmp & " HorasEmpregado.CodigoFalta, HorasEmpregado.TipoHora, qryProcessamentoPonto.TipoHoras, qryProcessamentoPonto.TipoHorario, qryProcessamentoPonto.TipoCompensacao, qryProcessamentoPonto.Horario, qryProcessamentoPonto.EntSaida"
                ' This branch joins against an object named qryProcessamentoPonto in the database
                ' instead of the text built above.
                strQryHorasEmp = strQryHorasEmp & " From HorasEmpregado, qryProcessamentoPonto"
                strQryHorasEmp = strQryHorasEmp & " WHERE HorasEmpregado.NumeroEmpregado >= " & lngNumeroEmpregadoIni & " And"
                strQryHorasEmp = strQryHorasEmp & " HorasEmpregado.NumeroEmpregado <= " & lngNumeroEmpregadoFim & " And"
                strQryHorasEmp = strQryHorasEmp & " HorasEmpregado.NumeroEmpregado=qryProcessamentoPonto.NumeroEmpregado and"
                strQryHorasEmp = strQryHorasEmp & " HorasEmpregado.Data = qryProcessamentoPonto.Data AND"
                ' Here only starts of non-Descanso periods and ends of Descanso -1 periods are
                ' paired with records.
                strQryHorasEmp = strQryHorasEmp & " qryProcessamentoPonto.Tipo = 'H' And ((qryProcessamentoPonto.EntSaida = 1 And Descanso<>-1) Or (qryProcessamentoPonto.EntSaida = 0 And Descanso=-1))"
                strQryHorasEmp = strQryHorasEmp & " And HorasEmpregado.TipoHora = 1 And qryProcessamentoPonto.TipoHoras In(-1,0)"
                strQryHorasEmp = strQryHorasEmp & " Order By HorasEmpregado.NumeroEmpregado, HorasEmpregado.DataInicio"
            End If
            ' Rebuilt for every rule row, so any records inserted, deleted or re-coded by the
            ' previous rule are already reflected.
            tbHorasEmp = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strQryHorasEmp)

            ' Reset per rule so the first row of every pass reloads the employee totals.
            lngNumEmpAnt = 0
            intQuantidadeRegs = 0
            While intQuantidadeRegs < tbHorasEmp.Rows.Count
                ' Per-row reset: an update writes a new Horas only when datHoraFim has been set
                ' for this row.
                datHoraFim = #00:00:00#
                datTmpAtraso = #00:00:00#
                ' Runs on the first row and whenever the employee number changes; it relies on the
                ' sort order so each employee's rows are contiguous.
                If lngNumEmpAnt = 0 Or lngNumEmpAnt <> tbHorasEmp.Rows(intQuantidadeRegs)("NumeroEmpregado") Then
                    lngNumEmpAnt = tbHorasEmp.Rows(intQuantidadeRegs)("NumeroEmpregado")
                    ' The compensation type is taken from the employee's first row and applies to
                    ' all of that employee's rows in this pass.
                    intTipoCompensacao = IIf(IsDBNull(tbHorasEmp.Rows(intQuantidadeRegs)("TipoCompensacao")), 0, tbHorasEmp.Rows(intQuantidadeRegs)("TipoCompensacao"))
                    'utilizado para efectuar somatório de faltas por ano e meses com horas do abono de faltas
                    If BaseSqlCronos <> "" Then
                        ' On SQL Server the yearly TipoFalta 4 total is summed in minutes from the
                        ' base date; abs keeps every value positive. The year is that of
                        ' dtDataInicio, not of the record.
                        strSql = "SELECT Sum(Case When not HorasEmpregado.Horas Is Null Then abs(DateDiff(minute ,'1899-12-30',HorasEmpregado.Horas)) end) AS TotHorasFalta FROM HorasEmpregado, Faltas"
                        strSql = strSql & " WHERE HorasEmpregado.TipoHora=1 And HorasEmpregado.CodigoFalta = Faltas.CodigoFalta And Faltas.TipoFalta=4"
                        strSql = strSql & " And NumeroEmpregado = " & lngNumEmpAnt
                        strSql = strSql & " And Year(HorasEmpregado.DataInicio) = " & Year(dtDataInicio)
                        ' A null sum turns into "" and Val gives 0, so an employee with no such
                        ' absences starts from zero.
                        intRegistos = Val(LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(strSql) & "")
                        ' Turns minutes back into a time on the base date; 90 minutes gives 01:30,
                        ' and totals over 24 hours roll into the following days.
                        dtHorasFalta = DateAdd(DateInterval.Minute, intRegistos, CDate("1899-12-30"))

                    Else
                        ' On Access the date/time values are summed directly. An aggregate always
                        ' returns one row, so Rows(0) exists and only its null value needs
                        ' handling.
                        strSql = "SELECT Sum(iif(not HorasEmpregado.Horas Is Null ,HorasEmpregado.Horas)) AS TotHorasFalta FROM HorasEmpregado, Faltas"
                        strSql = strSql & " WHERE HorasEmpregado.TipoHora=1 And HorasEmpregado.CodigoFalta = Faltas.CodigoFalta And Faltas.TipoFalta=4"
                        strSql = strSql & " And NumeroEmpregado = " & lngNumEmpAnt
                        strSql = strSql & " And Year(HorasEmpregado.DataInicio) = " & Year(dtDataInicio)
                        tbHorasFalta = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)
                        If Not IsDBNull(tbHorasFalta.Rows(0)("TotHorasFalta")) Then
                            dtHorasFalta = CDate(tbHorasFalta.Rows(0)("TotHorasFalta"))
                        Else
                            dtHorasFalta = #00:00:00#
                        End If
                        tbHorasFalta.Clear()
                    End If

                    ' Loaded only while datCreditoEntrada is still zero; once set, the value
                    ' carries over to later employees and rule rows, since it is never reset to
                    ' zero here.
                    If datCreditoEntrada = #00:00:00# Then
                        ' Takes CreditoMensal from the schedule whose DataVigor is the latest one
                        ' on or before the row's Data, i.e. the schedule in force that day.
                        strSql = "SELECT (Select Horarios.CreditoMensal From Horarios Where Horarios.Horario=HorarioEmpregado.Horario) As CreditoMensal"
                        strSql = strSql & " From HorarioEmpregado"
                        strSql = strSql & " Where HorarioEmpregado.NumeroEmpregado=" & lngNumEmpAnt
                        strSql = strSql & " And HorarioEmpregado.DataVigor=(Select Max(HorarioEmpregado.DataVigor) From HorarioEmpregado"
                        strSql = strSql & " Where HorarioEmpregado.NumeroEmpregado=" & lngNumEmpAnt
                        strSql = strSql & " And HorarioEmpregado.DataVigor<='" & Format(tbHorasEmp.Rows(intQuantidadeRegs)("Data"), "yyyy-MM-dd") & "')"
                        ' An empty result (no schedule in force) leaves the credit at zero.
                        strTmp = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(strSql) & ""
                        If strTmp <> "" Then
                            datCreditoEntrada = CDate(strTmp)
                        End If
                    End If
                End If
                ' Runs on a change of employee or Data. The boundaries are gathered row by row
                ' within one day, so they must be cleared before a new day's rows or the previous
                ' day's times would match.
                If lngNumEmpAnt = 0 Or lngNumEmpAnt <> tbHorasEmp.Rows(intQuantidadeRegs)("NumeroEmpregado") Or datDataAnt <> tbHorasEmp.Rows(intQuantidadeRegs)("Data") Then
                    datHoraFimAux = #00:00:00#
                    datHoraInicio = #00:00:00#
                    datSaidaAntJustAux = #00:00:00#
                    datSaidaAntJust = #00:00:00#
                    datHoraFimPeriodo = #00:00:00#
                End If
                ' Per-row defaults; intCodigoFalta stays 0 unless a record is confirmed below, and
                ' 0 blocks the compensation calls.
                intCodigoFalta = 0
                bLancarAtraso = False
                intCalcCodigoFalta = 0
                ' Tipo 2 and 3 rules with AposCodigoFalta total and look up credit under that
                ' code. Tipo 1 rules use their own CodigoFalta only when CreditoMensal is above
                ' zero.
                If (tbDados.Rows(intCount)("Tipo") = 2 Or tbDados.Rows(intCount)("Tipo") = 3) And Not IsDBNull(tbDados.Rows(intCount)("AposCodigoFalta")) Then
                    intCalcCodigoFalta = tbDados.Rows(intCount)("AposCodigoFalta")
                Else
                    If tbDados.Rows(intCount)("Tipo") = 1 And Not IsDBNull(tbDados.Rows(intCount)("CreditoMensal")) Then
                        If tbDados.Rows(intCount)("CreditoMensal") > #00:00:00# Then
                            intCalcCodigoFalta = tbDados.Rows(intCount)("CodigoFalta")
                        End If
                    End If
                End If
                ' Daily credit for this group and code; the zero default means the per-day cap is
                ' skipped.
                datCreditoDia = LordaVex.FuncoesWeb.LerCampoTabela("Atrasos", "CreditoDia", "Grupo=" & intAtrasosGrupo & " And CodigoFalta=" & tbDados.Rows(intCount)("CodigoFalta"), #00:00:00#)
                ' Monthly totals are needed only when a code was chosen or a credit exists,
                ' because only the credit-limited checks read them.
                If (intCalcCodigoFalta > 0 Or datCreditoEntrada > #00:00:00#) Then
                    'calculo do somatório do abono de faltas
                    If BaseSqlCronos <> "" Then
                        strSql = "SELECT Sum(Case When not HorasEmpregado.Horas Is Null Then abs(DateDiff(minute ,'1899-12-30',HorasEmpregado.Horas)) end) AS TotHorasFalta FROM HorasEmpregado"
                        ' Uses the calculated code, or else the rule's own code, and the month of
                        ' dtDataInicio. Str puts a leading space before positive numbers, which
                        ' SQL ignores.
                        strSql = strSql & " WHERE CodigoFalta = " & IIf(intCalcCodigoFalta > 0, intCalcCodigoFalta, tbDados.Rows(intCount)("CodigoFalta"))
                        strSql = strSql & " And NumeroEmpregado = " & Str(tbHorasEmp.Rows(intQuantidadeRegs)("NumeroEmpregado"))
                        strSql = strSql & " And Year(HorasEmpregado.DataInicio) = " & Str(Year(dtDataInicio))
                        strSql = strSql & " And Month(HorasEmpregado.DataInicio) = " & Str(Month(dtDataInicio))
                        tbHorasFalta = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)
                        If Not IsDBNull(tbHorasFalta.Rows(0)("TotHorasFalta")) Then
                            ' The minute sum becomes a time on the base date, so 45 minutes gives
                            ' 00:45.
                            dtHorasFaltaMes = DateAdd(DateInterval.Minute, CDbl(tbHorasFalta.Rows(0)("TotHorasFalta")), CDate("1899-12-30"))
                        Else
                            dtHorasFaltaMes = #00:00:00#
                        End If
                        tbHorasFalta.Clear()
                    End If

                    ' With a calculated code, the credit is re-read from Atrasos for that code,
                    ' defaulting to zero, and replaces the schedule credit loaded for the
                    ' employee.
                    If intCalcCodigoFalta > 0 Then
                        datCreditoEntrada = LordaVex.FuncoesWeb.LerCampoTabela("Atrasos", "Grupo=" & intAtrasosGrupo & " And CreditoMensal", "CodigoFalta=" & Str(intCalcCodigoFalta), CDate("00:00:00"))
                    End If
                End If
                ' Records the boundary of this row: HorarioEntrada is the boundary time, combined
                ' with Flexibilidade through SomaHoras. TipoHoras 0 fills the day's start and end,
                ' and TipoHoras -1 fills the Aux start and the datSaidaAntJust end. Values from
                ' earlier rows of the same day are kept, so later rows see every boundary met so
                ' far.
                If Not IsDBNull(tbHorasEmp.Rows(intQuantidadeRegs)("HorarioEntrada")) Then
                    If tbHorasEmp.Rows(intQuantidadeRegs)("TipoHoras") = 0 Then
                        If tbHorasEmp.Rows(intQuantidadeRegs)("EntSaida") = 1 Then
                            datHoraInicio = LordaVex.FuncoesWeb.SomaHoras(tbHorasEmp.Rows(intQuantidadeRegs)("HorarioEntrada"), tbHorasEmp.Rows(intQuantidadeRegs)("Flexibilidade"), 1)
                        End If
                        If tbHorasEmp.Rows(intQuantidadeRegs)("EntSaida") = 0 Then
                            datHoraFimPeriodo = LordaVex.FuncoesWeb.SomaHoras(tbHorasEmp.Rows(intQuantidadeRegs)("HorarioEntrada"), tbHorasEmp.Rows(intQuantidadeRegs)("Flexibilidade"), 1)
                        End If
                    End If
                    If tbHorasEmp.Rows(intQuantidadeRegs)("TipoHoras") = -1 Then
                        If tbHorasEmp.Rows(intQuantidadeRegs)("EntSaida") = 1 Then
                            datSaidaAntJustAux = LordaVex.FuncoesWeb.SomaHoras(tbHorasEmp.Rows(intQuantidadeRegs)("HorarioEntrada"), tbHorasEmp.Rows(intQuantidadeRegs)("Flexibilidade"), 1)
                        End If
                        If tbHorasEmp.Rows(intQuantidadeRegs)("EntSaida") = 0 Then
                            datSaidaAntJust = LordaVex.FuncoesWeb.SomaHoras(tbHorasEmp.Rows(intQuantidadeRegs)("HorarioEntrada"), tbHorasEmp.Rows(intQuantidadeRegs)("Flexibilidade"), 1)
                        End If
                    End If
                End If
                ' Exact equality: the absence must start precisely at the flexible start, so a
                ' record beginning one minute later does not count as emparrilhada.
                bEmparrilhada = tbHorasEmp.Rows(intQuantidadeRegs)("DataInicio") = datHoraInicio And tbHorasEmp.Rows(intQuantidadeRegs)("TipoHorario") <> 4
                If Not IsDBNull(tbDados.Rows(intCount)("Tipo")) Then
                    ' Tested only when Tipo is not null. A record counts when it starts at the
                    ' TipoHoras -1 end, or, for Tipo 5, when it does not start at the period
                    ' start. Schedules of TipoHorario 4 never qualify.
                    bVerificaAtraso = ((tbHorasEmp.Rows(intQuantidadeRegs)("DataInicio") = datSaidaAntJust Or (tbDados.Rows(intCount)("Tipo") = 5 And bEmparrilhada = False)) And tbHorasEmp.Rows(intQuantidadeRegs)("TipoHorario") <> 4)
                    ' For Periodo 1, a record that ends after the TipoHoras -1 end boundary also
                    ' qualifies.
                    If bVerificaAtraso = False And tbDados.Rows(intCount)("Periodo") = 1 Then
                        bVerificaAtraso = tbHorasEmp.Rows(intQuantidadeRegs)("DataFim") > datSaidaAntJust
                    End If
                End If
                ' Periodo gate: 0 needs bEmparrilhada, 1 needs bVerificaAtraso, and 2 and 4 always
                ' pass; 3, 5 and 6 go only to the later Periodo 5 and 6 steps.
                If (tbDados.Rows(intCount)("Periodo") = 0 And bEmparrilhada = True) Or (tbDados.Rows(intCount)("Periodo") = 1 And bVerificaAtraso = True) Or tbDados.Rows(intCount)("Periodo") = 2 Or tbDados.Rows(intCount)("Periodo") = 4 Then
                    ' In VB And binds tighter than Or, so Periodo 4 passes on its own. Every other
                    ' case needs a known start or TipoHoras -1 end, plus a boundary match or Tipo
                    ' 2 or 5.
                    If (datHoraInicio > #00:00:00# Or datSaidaAntJust > #00:00:00#) And ((bEmparrilhada Or bVerificaAtraso) Or tbDados.Rows(intCount)("Tipo") = 2 Or tbDados.Rows(intCount)("Tipo") = 5) Or tbDados.Rows(intCount)("Periodo") = 4 Then

                        ' Every window test compares "HH:mm" strings. Zero-padded 24-hour text
                        ' sorts like time, so Horas 00:45 with AtrasoDe 00:15 and AtrasoAte 01:00
                        ' passes because "00:15" <= "00:45" <= "01:00". The day part of each value
                        ' is ignored.
                        If (tbDados.Rows(intCount)("Tipo") = 2 Or tbDados.Rows(intCount)("Tipo") = 3) And Not IsDBNull(tbDados.Rows(intCount)("AposCodigoFalta")) Then

                            blnAtraso = Format(tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), "HH:mm") >= Format(tbDados.Rows(intCount)("AtrasoDe"), "HH:mm") And Format(tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), "HH:mm") <= Format(tbDados.Rows(intCount)("AtrasoAte"), "HH:mm")
                            bLancarAtraso = blnAtraso
                        Else
                            ' Credit-limited case: Horas must also fit in what is left of the
                            ' monthly credit. With 01:30 already used, a 00:20 record gives 01:50,
                            ' which passes against a 02:00 credit and fails against 01:45.
                            If intCalcCodigoFalta > 0 And datCreditoEntrada > #00:00:00# Then
                                blnAtraso = Format(tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), "HH:mm") >= Format(tbDados.Rows(intCount)("AtrasoDe"), "HH:mm") And Format(tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), "HH:mm") <= Format(tbDados.Rows(intCount)("AtrasoAte"), "HH:mm") And Format(LordaVex.FuncoesWeb.SomaHoras(dtHorasFaltaMes, tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), 1), "HH:mm") <= Format(datCreditoEntrada, "HH:mm")
                                bLancarAtraso = blnAtraso
                            Else
                                ' Tipo 2 also needs temExtra to agree. When Horas exceeds
                                ' AtrasoAte, the check uses AtrasoAte and datTmpAtraso keeps that
                                ' capped value for CompensacaoDiaria; e.g. Horas 00:40 with
                                ' AtrasoAte 00:30 keeps 00:30.
                                If tbDados.Rows(intCount)("Tipo") = 2 Then
                                    If Format(tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), "HH:mm") > Format(tbDados.Rows(intCount)("AtrasoAte"), "HH:mm") Then
                                        blnAtraso = Format(tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), "HH:mm") >= Format(tbDados.Rows(intCount)("AtrasoDe"), "HH:mm") And temExtra(tbHorasEmp.Rows(intQuantidadeRegs)("NumeroEmpregado"), tbHorasEmp.Rows(intQuantidadeRegs)("DataInicio"), Format(tbDados.Rows(intCount)("AtrasoAte"), "HH:mm"))
                                        datTmpAtraso = Format(tbDados.Rows(intCount)("AtrasoAte"), "HH:mm")
                                    Else
                                        blnAtraso = Format(tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), "HH:mm") >= Format(tbDados.Rows(intCount)("AtrasoDe"), "HH:mm") And Format(tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), "HH:mm") <= Format(tbDados.Rows(intCount)("AtrasoAte"), "HH:mm") And temExtra(tbHorasEmp.Rows(intQuantidadeRegs)("NumeroEmpregado"), tbHorasEmp.Rows(intQuantidadeRegs)("DataInicio"), tbHorasEmp.Rows(intQuantidadeRegs)("Horas"))
                                        datTmpAtraso = tbHorasEmp.Rows(intQuantidadeRegs)("Horas")
                                    End If
                                    bLancarAtraso = blnAtraso
                                Else
                                    ' Tipo 5 with a credit uses the same window, but compares
                                    ' monthly total plus Horas as full date values against the
                                    ' credit rather than as "HH:mm" text.
                                    If datCreditoEntrada > #00:00:00# And tbDados.Rows(intCount)("Tipo") = 5 Then
                                        blnAtraso = Format(tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), "HH:mm") >= Format(tbDados.Rows(intCount)("AtrasoDe"), "HH:mm") And Format(tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), "HH:mm") <= Format(tbDados.Rows(intCount)("AtrasoAte"), "HH:mm") And LordaVex.FuncoesWeb.SomaHoras(dtHorasFaltaMes, tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), 1) <= datCreditoEntrada
                                        bLancarAtraso = blnAtraso
                                    Else
                                        ' Tipo 5 and 6 without credit: the window alone sets both
                                        ' flags, so they can reach the compensation branch below.
                                        If tbDados.Rows(intCount)("Tipo") = 5 Or tbDados.Rows(intCount)("Tipo") = 6 Then
                                            blnAtraso = Format(tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), "HH:mm") >= Format(tbDados.Rows(intCount)("AtrasoDe"), "HH:mm") And Format(tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), "HH:mm") <= Format(tbDados.Rows(intCount)("AtrasoAte"), "HH:mm")
                                            bLancarAtraso = Format(tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), "HH:mm") >= Format(tbDados.Rows(intCount)("AtrasoDe"), "HH:mm") And Format(tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), "HH:mm") <= Format(tbDados.Rows(intCount)("AtrasoAte"), "HH:mm")
                                        Else
                                            ' Tipo 0 sets blnAtraso only; without bLancarAtraso it
                                            ' can be coded but never compensated.
                                            If tbDados.Rows(intCount)("Tipo") = 0 Then
                                                blnAtraso = Format(tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), "HH:mm") >= Format(tbDados.Rows(intCount)("AtrasoDe"), "HH:mm") And Format(tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), "HH:mm") <= Format(tbDados.Rows(intCount)("AtrasoAte"), "HH:mm")
                                            Else
                                                If tbDados.Rows(intCount)("Tipo") = 4 Then
                                                    'nada a fazer
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' Number of this employee's records already carrying the rule's code in
                        ' the month of the record's DataInicio; without rows Val of "" gives 0.
                        strSql = "Select Count(HorasEmpregado.NumeroEmpregado) As NumOcorrencias From HorasEmpregado Where TipoHora=1 And CodigoFalta=" & tbDados.Rows(intCount)("CodigoFalta")
                        strSql = strSql & " And HorasEmpregado.NumeroEmpregado=" & tbHorasEmp.Rows(intQuantidadeRegs)("NumeroEmpregado")
                        strSql = strSql & " And Year(HorasEmpregado.DataInicio)=" & Year(tbHorasEmp.Rows(intQuantidadeRegs)("DataInicio"))
                        strSql = strSql & " And Month(HorasEmpregado.DataInicio)=" & Month(tbHorasEmp.Rows(intQuantidadeRegs)("DataInicio"))
                        strSql = strSql & " Group By HorasEmpregado.NumeroEmpregado"
                        intNumOcorrencias = Val(LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(strSql) & "")
                        ' Coding requires a window match, a Tipo other than 5 or 6, yearly abono
                        ' still below the limit (or no limit), and fewer occurrences than the
                        ' monthly limit (or no limit). With a limit of 3 and 3 coded records, the
                        ' record is skipped.
                        If blnAtraso And (tbDados.Rows(intCount)("Tipo") <> 5 And tbDados.Rows(intCount)("Tipo") <> 6) And (dtHorasFalta < dtAbonoFaltas Or dtAbonoFaltas = #00:00:00#) And (intOcorrenciasMes = 0 Or intNumOcorrencias < intOcorrenciasMes) Then
                            ' Checks that the record still exists and still has no code at this
                            ' exact DataInicio, so a record already coded by an earlier rule or
                            ' row is left alone.
                            strQryAtrasosReq = "SELECT HorasEmpregado.Horas, HorasEmpregado.CodigoFalta"
                            strQryAtrasosReq = strQryAtrasosReq & " FROM HorasEmpregado "
                            strQryAtrasosReq = strQryAtrasosReq & " WHERE HorasEmpregado.TipoHora = 1 AND HorasEmpregado.CodigoFalta Is Null"
                            strQryAtrasosReq = strQryAtrasosReq & " AND HorasEmpregado.NumeroEmpregado = " & Str(tbHorasEmp.Rows(intQuantidadeRegs)("NumeroEmpregado"))
                            strQryAtrasosReq = strQryAtrasosReq & " And HorasEmpregado.DataInicio = " & strQuery & Format(tbHorasEmp.Rows(intQuantidadeRegs)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & strQuery
                            strQryAtrasosReq = strQryAtrasosReq & " ORDER BY HorasEmpregado.DataInicio"
                            dtAtrasosReq = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strQryAtrasosReq)
                            If dtAtrasosReq.Rows.Count > 0 Then
                                intCodigoFalta = tbDados.Rows(intCount)("CodigoFalta")
                                ' Starting amount to code: Horas cut to whole hours and minutes.
                                datHorasCalc = CDate(Format(tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), "HH:mm"))

                                ' When a yearly abono limit exists, the amount is cut to what is
                                ' left of it, so once the limit is fully used the amount becomes
                                ' 00:00.
                                If dtAbonoFaltas <> #00:00:00# Then
                                    datLimiteCalc = LordaVex.FuncoesWeb.SomaHoras(dtAbonoFaltas, dtHorasFalta, -1)
                                    If tbHorasEmp.Rows(intQuantidadeRegs)("Horas") > datLimiteCalc Then
                                        datHorasCalc = CDate(Format(datLimiteCalc, "HH:mm"))
                                    End If
                                End If

                                ' Adds the coded amount to the yearly total at once, so the
                                ' employee's next record in this pass sees the smaller remainder.
                                dtHorasFalta = LordaVex.FuncoesWeb.SomaHoras(dtHorasFalta, datHorasCalc, 1)

                                ' With a daily credit, only the part of the day's total above the
                                ' credit is coded. If 00:40 is already coded, Horas is 00:30 and
                                ' the credit is 01:00, the total 01:10 exceeds it and 00:10 is
                                ' coded.
                                If datCreditoDia <> #00:00:00# Then
                                    If LordaVex.FuncoesWeb.SomaHoras(datHoraFimAux, tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), 1) > datCreditoDia Then
                                        datHorasCalc = LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(datHoraFimAux, tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), 1), datCreditoDia, -1)
                                    End If

                                End If
                                ' When less than the full record is coded, the record is split. A
                                ' new record from datHoraTmp to the original DataFim takes
                                ' datHorasCalc hours, and datHoraFim keeps the rest for the
                                ' original: 00:50 with 00:20 coded becomes 00:30 plus a 00:20
                                ' piece at its end.
                                If CDate(Format(tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), "HH:mm")) > datHorasCalc Then
                                    'Temos que dividir o ponto em falta
                                    datHoraTmp = LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(tbHorasEmp.Rows(intQuantidadeRegs)("DataInicio"), tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), 1), datHorasCalc, -1)

                                    InserirHorasEmpregado(tbHorasEmp.Rows(intQuantidadeRegs)("NumeroEmpregado"), tbHorasEmp.Rows(intQuantidadeRegs)("Data"), datHoraTmp, tbHorasEmp.Rows(intQuantidadeRegs)("DataFim"), datHorasCalc, 1, 0, 0,
                                    -1, #00:00:00#, #00:00:00#, #00:00:00#, False, 0, "", False, False, #00:00:00#, 0, False, "0", 1, tbHorasEmp.Rows(intQuantidadeRegs)("Horario"))

                                    datHoraFim = LordaVex.FuncoesWeb.SomaHoras(tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), datHorasCalc, -1)
                                    datHoraFim = Format(datHoraFim, "HH:mm")
                                End If

                                ' A zero amount, e.g. after the yearly limit is used up, removes
                                ' the uncoded record instead of coding it.
                                If CDate(Format(datHorasCalc, "HH:mm")) = #00:00:00# Then
                                    strSql = "Delete FROM HorasEmpregado "
                                    strSql = strSql & " WHERE HorasEmpregado.TipoHora = 1 AND HorasEmpregado.CodigoFalta Is Null"
                                    strSql = strSql & " AND HorasEmpregado.NumeroEmpregado = " & Str(tbHorasEmp.Rows(intQuantidadeRegs)("NumeroEmpregado"))
                                    strSql = strSql & " And HorasEmpregado.DataInicio = " & strQuery & Format(tbHorasEmp.Rows(intQuantidadeRegs)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & strQuery
                                    lngRegistosAfectados = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strSql)
                                Else
                                    ' TipoFalta 4 rules on employees with TipoCompensacao 1 leave
                                    ' the record uncoded and untrimmed.
                                    If tbDados.Rows(intCount)("TipoFalta") = 4 And intTipoCompensacao = 1 Then
                                        'Do Nothing
                                    Else

                                        ' Tipo 3 rounds the coded amount through Arredonda with
                                        ' AtrasoAte. Other types shorten Horas to the coded amount
                                        ' only when there is no daily credit.
                                        If tbDados.Rows(intCount)("Tipo") = 3 Then
                                            datHoraFim = Arredonda(datHorasCalc, tbDados.Rows(intCount)("AtrasoAte"), #00:00:00#)
                                        Else
                                            If CDate(Format(tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), "HH:mm")) >= datHorasCalc And datCreditoDia = #00:00:00# Then
                                                datHoraFim = datHorasCalc
                                            End If
                                        End If
                                        ' SQL Server receives the time as a full value on the base
                                        ' date, while Access accepts "HH:mm" inside # delimiters.
                                        strHorasFim = Format(datHoraFim, "HH:mm")
                                        If BaseSqlCronos <> "" Then
                                            strHorasFim = "1899-12-30 " & strHorasFim
                                        End If
                                        strSql = "Update HorasEmpregado Set "
                                        ' Horas is rewritten only when a new length was worked
                                        ' out; the code is always set. The CodigoFalta Is Null
                                        ' condition makes the update apply only once.
                                        strSql = strSql & IIf(datHoraFim <> #00:00:00#, " HorasEmpregado.Horas=" & strQuery & strHorasFim & strQuery & ",", "")
                                        strSql = strSql & " HorasEmpregado.CodigoFalta=" & intCodigoFalta
                                        strSql = strSql & " WHERE HorasEmpregado.TipoHora = 1 AND HorasEmpregado.CodigoFalta Is Null"
                                        strSql = strSql & " AND HorasEmpregado.NumeroEmpregado = " & Str(tbHorasEmp.Rows(intQuantidadeRegs)("NumeroEmpregado"))
                                        strSql = strSql & " And HorasEmpregado.DataInicio = " & strQuery & Format(tbHorasEmp.Rows(intQuantidadeRegs)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & strQuery
                                        lngRegistosAfectados = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strSql)

                                        ' Adds the coded length, or the full Horas when unchanged,
                                        ' to the day's running total that the daily credit checks
                                        ' above read.
                                        datHoraFimAux = LordaVex.FuncoesWeb.SomaHoras(datHoraFimAux, IIf(datHoraFim <> #00:00:00#, datHoraFim, tbHorasEmp.Rows(intQuantidadeRegs)("Horas")), 1)
                                    End If
                                End If
                            End If
                            ' Clears the lookup table so the next confirmation starts empty.
                            dtAtrasosReq.Clear()
                            'completa a compensacao de faltas por atrasos
                            If bLancarAtraso And intCodigoFalta > 0 And CInt(tbHorasEmp.Rows(intQuantidadeRegs)("TipoHoras")) = 0 Then

                                'Calcula Extras pq esta a faltar
                                intCodigoExtra = IIf(Not IsDBNull(tbDados.Rows(intCount)("CodigoExtra")), tbDados.Rows(intCount)("CodigoExtra"), 0)
                                If datTmpAtraso <> #00:00:00# Then
                                    CompensacaoDiaria(tbHorasEmp.Rows(intQuantidadeRegs)("NumeroEmpregado"), datTmpAtraso, intCodigoFalta, tbHorasEmp.Rows(intQuantidadeRegs)("Data"), IIf(Not IsDBNull(tbDados.Rows(intCount)("JustificacaoExtra")), tbDados.Rows(intCount)("JustificacaoExtra"), 2), intCodigoExtra)
                                Else
                                    CompensacaoDiaria(tbHorasEmp.Rows(intQuantidadeRegs)("NumeroEmpregado"), tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), intCodigoFalta, tbHorasEmp.Rows(intQuantidadeRegs)("Data"), IIf(Not IsDBNull(tbDados.Rows(intCount)("JustificacaoExtra")), tbDados.Rows(intCount)("JustificacaoExtra"), 2), intCodigoExtra)
                                End If
                            End If
                        Else

                            ' Tipo 5 and 6 rules without AposCodigoFalta never pass the coding
                            ' check above (it excludes them), so they are handled here through
                            ' monthly or yearly compensation.
                            If (tbDados.Rows(intCount)("Tipo") = 5 Or tbDados.Rows(intCount)("Tipo") = 6) And IsDBNull(tbDados.Rows(intCount)("AposCodigoFalta")) Then
                                intCodigoFalta = tbDados.Rows(intCount)("CodigoFalta")
                                If bLancarAtraso And intCodigoFalta > 0 And CInt(tbHorasEmp.Rows(intQuantidadeRegs)("TipoHoras")) = 0 Then

                                    'Calcula Extras pq esta a faltar
                                    intCodigoExtra = IIf(Not IsDBNull(tbDados.Rows(intCount)("CodigoExtra")), tbDados.Rows(intCount)("CodigoExtra"), 0)
                                    ' Code used to recognise records already coded by compensation
                                    ' for this escalao; 0 when none is set.
                                    IntCodigoFaltaCompensada = LordaVex.FuncoesWeb.LerCampoTabela("EspecialidadesEscaloes", "CodigoFaltaCompensada", "Escalao=" & intCodigoExtra, 0)
                                    If Not IsDBNull(tbHorasEmp.Rows(intQuantidadeRegs)("CodigoFalta")) Then
                                        intCodigoFaltaFixa = tbHorasEmp.Rows(intQuantidadeRegs)("CodigoFalta")
                                    Else
                                        intCodigoFaltaFixa = 0
                                    End If
                                    ' Compensation needs a CodigoExtra above zero, and the record
                                    ' must be uncoded or already carry the rule's own code.
                                    If (tbDados.Rows(intCount)("Tipo") = 5 Or tbDados.Rows(intCount)("Tipo") = 6) And intCodigoExtra > 0 And (IsDBNull(tbHorasEmp.Rows(intQuantidadeRegs)("CodigoFalta")) Or intCodigoFalta = intCodigoFaltaFixa) Then
                                        ' Tipo 5 takes its limits from DataIniFimProcessamento for
                                        ' the record's day. Tipo 6 runs from 1 January of
                                        ' dtDataInicio's year to dtDataFim.
                                        If tbDados.Rows(intCount)("Tipo") = 5 Then
                                            DataIniFimProcessamento(tbHorasEmp.Rows(intQuantidadeRegs)("Data"), datLimiteInferior, datLimiteSuperior, dtDataInicio, dtDataFim)
                                        Else
                                            datLimiteInferior = DateSerial(Year(dtDataInicio), 1, 1)
                                            datLimiteSuperior = dtDataFim
                                        End If
                                        ' The returned datCreditoFalta is the covered part. When
                                        ' it is non-zero, the record is split at DataInicio plus
                                        ' that amount, and the rest becomes a new record running
                                        ' to the original DataFim.
                                        datCreditoFalta = CompensacaoMensalAnual(tbHorasEmp.Rows(intQuantidadeRegs)("NumeroEmpregado"), tbHorasEmp.Rows(intQuantidadeRegs)("DataInicio"), tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), intCodigoFalta, datLimiteInferior, datLimiteSuperior, IIf(Not IsDBNull(tbDados.Rows(intCount)("JustificacaoExtra")), tbDados.Rows(intCount)("JustificacaoExtra"), 2), intCodigoExtra,
                                     True, True, intTipoCompensacao)
                                        If datCreditoFalta <> #00:00:00# Then
                                            datHorasCalc = LordaVex.FuncoesWeb.SomaHoras(tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), datCreditoFalta, -1)
                                            ' The remainder gets the rule's code only with
                                            ' TipoCompensacao 0 and a window match; otherwise it
                                            ' is inserted with 0 in that argument.
                                            If intTipoCompensacao = 0 And blnAtraso Then

                                                InserirHorasEmpregado(tbHorasEmp.Rows(intQuantidadeRegs)("NumeroEmpregado"), tbHorasEmp.Rows(intQuantidadeRegs)("Data"), LordaVex.FuncoesWeb.SomaHoras(tbHorasEmp.Rows(intQuantidadeRegs)("DataInicio"), datCreditoFalta, 1), tbHorasEmp.Rows(intQuantidadeRegs)("DataFim"), datHorasCalc, 1, 0, intCodigoFalta,
                                        -1, #00:00:00#, #00:00:00#, #00:00:00#, False, 0, "", False, False, #00:00:00#, 0, False, "0", 1, tbHorasEmp.Rows(intQuantidadeRegs)("Horario"))
                                            Else

                                                InserirHorasEmpregado(tbHorasEmp.Rows(intQuantidadeRegs)("NumeroEmpregado"), tbHorasEmp.Rows(intQuantidadeRegs)("Data"), LordaVex.FuncoesWeb.SomaHoras(tbHorasEmp.Rows(intQuantidadeRegs)("DataInicio"), datCreditoFalta, 1), tbHorasEmp.Rows(intQuantidadeRegs)("DataFim"), datHorasCalc, 1, 0, 0,
                                        -1, #00:00:00#, #00:00:00#, #00:00:00#, False, 0, "", False, False, #00:00:00#, 0, False, "0", 1, tbHorasEmp.Rows(intQuantidadeRegs)("Horario"))
                                            End If
                                            ' Cuts the original record to the covered part by
                                            ' moving its DataFim and then its Horas. These two
                                            ' updates do not require CodigoFalta Is Null, so they
                                            ' also apply to a record that already carries the
                                            ' rule's code.
                                            datLimiteSuperior = LordaVex.FuncoesWeb.SomaHoras(tbHorasEmp.Rows(intQuantidadeRegs)("DataInicio"), datCreditoFalta, 1)
                                            strSql = "Update HorasEmpregado Set DataFim=" & strQuery & Format(datLimiteSuperior, "yyyy-MM-dd HH:mm") & strQuery
                                            strSql = strSql & "Where HorasEmpregado.TipoHora = 1 And HorasEmpregado.NumeroEmpregado = " & tbHorasEmp.Rows(intQuantidadeRegs)("NumeroEmpregado")
                                            strSql = strSql & " And HorasEmpregado.DataInicio = " & strQuery & Format(tbHorasEmp.Rows(intQuantidadeRegs)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & strQuery
                                            lngRegistosAfectados = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strSql)
                                            strTmp = Format(datCreditoFalta, "HH:mm")
                                            If BaseSqlCronos <> "" Then
                                                strTmp = "1899-12-30 " & strTmp
                                            End If
                                            strSql = "Update HorasEmpregado Set Horas=" & strQuery & strTmp & strQuery
                                            strSql = strSql & "Where HorasEmpregado.TipoHora = 1 And HorasEmpregado.NumeroEmpregado = " & tbHorasEmp.Rows(intQuantidadeRegs)("NumeroEmpregado")
                                            strSql = strSql & " And HorasEmpregado.DataInicio = " & strQuery & Format(tbHorasEmp.Rows(intQuantidadeRegs)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & strQuery
                                            lngRegistosAfectados = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strSql)

                                            ' Calls compensation again for just the covered
                                            ' amount, from the same lower limit up to dtDataFim.
                                            CompensacaoMensalAnual(tbHorasEmp.Rows(intQuantidadeRegs)("NumeroEmpregado"), tbHorasEmp.Rows(intQuantidadeRegs)("DataInicio"), datCreditoFalta, intCodigoFalta, datLimiteInferior, dtDataFim, IIf(Not IsDBNull(tbDados.Rows(intCount)("JustificacaoExtra")), tbDados.Rows(intCount)("JustificacaoExtra"), 2), intCodigoExtra,
                                     True, True, intTipoCompensacao)

                                        Else
                                            ' With nothing covered, the whole record is coded when
                                            ' TipoCompensacao is 0 and the window matched, and the
                                            ' day's running total grows by its length.
                                            If intTipoCompensacao = 0 And blnAtraso Then
                                                strSql = "Update HorasEmpregado Set "
                                                strSql = strSql & IIf(datHoraFim <> #00:00:00#, " HorasEmpregado.Horas=" & strQuery & Format(datHoraFim, "HH:mm") & strQuery & ",", "")
                                                strSql = strSql & " HorasEmpregado.CodigoFalta=" & intCodigoFalta
                                                strSql = strSql & " WHERE HorasEmpregado.TipoHora = 1 AND HorasEmpregado.CodigoFalta Is Null"
                                                strSql = strSql & " AND HorasEmpregado.NumeroEmpregado = " & Str(tbHorasEmp.Rows(intQuantidadeRegs)("NumeroEmpregado"))
                                                strSql = strSql & " And HorasEmpregado.DataInicio = " & strQuery & Format(tbHorasEmp.Rows(intQuantidadeRegs)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & strQuery
                                                lngRegistosAfectados = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strSql)
                                                datHoraFimAux = LordaVex.FuncoesWeb.SomaHoras(datHoraFimAux, IIf(datHoraFim <> #00:00:00#, datHoraFim, tbHorasEmp.Rows(intQuantidadeRegs)("Horas")), 1)
                                            End If
                                        End If
                                    Else
                                        ' Records already carrying the compensated code go through
                                        ' CompensacaoMensalAnual once more, under that code.
                                        If Not IsDBNull(tbHorasEmp.Rows(intQuantidadeRegs)("CodigoFalta")) Then
                                            If tbHorasEmp.Rows(intQuantidadeRegs)("CodigoFalta") = IntCodigoFaltaCompensada Then
                                                datCreditoFalta = CompensacaoMensalAnual(tbHorasEmp.Rows(intQuantidadeRegs)("NumeroEmpregado"), tbHorasEmp.Rows(intQuantidadeRegs)("DataInicio"), tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), IntCodigoFaltaCompensada, datLimiteInferior, dtDataFim, IIf(Not IsDBNull(tbDados.Rows(intCount)("JustificacaoExtra")), tbDados.Rows(intCount)("JustificacaoExtra"), 2), intCodigoExtra,
                                     True, True, intTipoCompensacao)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                ' Periodo 5 rules match a record that starts exactly at the period's flexible
                ' start, or before the TipoHoras -1 start, and code it when the window matches.
                ' datHoraFim can carry a trimmed length from the steps above for this row.
                If tbDados.Rows(intCount)("Periodo") = 5 And (tbHorasEmp.Rows(intQuantidadeRegs)("DataInicio") = datHoraInicio Or tbHorasEmp.Rows(intQuantidadeRegs)("DataInicio") < datSaidaAntJustAux) Then

                    intCodigoFalta = tbDados.Rows(intCount)("CodigoFalta")
                    blnAtraso = Format(tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), "HH:mm") >= Format(tbDados.Rows(intCount)("AtrasoDe"), "HH:mm") And Format(tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), "HH:mm") <= Format(tbDados.Rows(intCount)("AtrasoAte"), "HH:mm")
                    If blnAtraso Then
                        strSql = "Update HorasEmpregado Set "
                        strSql = strSql & IIf(datHoraFim <> #00:00:00#, " HorasEmpregado.Horas=" & strQuery & Format(datHoraFim, "HH:mm") & strQuery & ",", "")
                        strSql = strSql & " HorasEmpregado.CodigoFalta=" & intCodigoFalta
                        strSql = strSql & " WHERE HorasEmpregado.TipoHora = 1 AND HorasEmpregado.CodigoFalta Is Null"
                        strSql = strSql & " AND HorasEmpregado.NumeroEmpregado = " & Str(tbHorasEmp.Rows(intQuantidadeRegs)("NumeroEmpregado"))
                        strSql = strSql & " And HorasEmpregado.DataInicio = " & strQuery & Format(tbHorasEmp.Rows(intQuantidadeRegs)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & strQuery
                        lngRegistosAfectados = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strSql)
                    End If
                End If
                ' Periodo 6 rules match a record that starts at the TipoHoras -1 end, or that lies
                ' strictly between the TipoHoras -1 start and the period's flexible end.
                If tbDados.Rows(intCount)("Periodo") = 6 And (tbHorasEmp.Rows(intQuantidadeRegs)("DataInicio") = datSaidaAntJust Or (tbHorasEmp.Rows(intQuantidadeRegs)("DataInicio") < datHoraFimPeriodo And tbHorasEmp.Rows(intQuantidadeRegs)("DataInicio") > datSaidaAntJustAux)) Then

                    intCodigoFalta = tbDados.Rows(intCount)("CodigoFalta")
                    blnAtraso = Format(tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), "HH:mm") >= Format(tbDados.Rows(intCount)("AtrasoDe"), "HH:mm") And Format(tbHorasEmp.Rows(intQuantidadeRegs)("Horas"), "HH:mm") <= Format(tbDados.Rows(intCount)("AtrasoAte"), "HH:mm")
                    If blnAtraso Then
                        strSql = "Update HorasEmpregado Set "
                        strSql = strSql & IIf(datHoraFim <> #00:00:00#, " HorasEmpregado.Horas=" & strQuery & Format(datHoraFim, "HH:mm") & strQuery & ",", "")
                        strSql = strSql & " HorasEmpregado.CodigoFalta=" & intCodigoFalta
                        strSql = strSql & " WHERE HorasEmpregado.TipoHora = 1 AND HorasEmpregado.CodigoFalta Is Null"
                        strSql = strSql & " AND HorasEmpregado.NumeroEmpregado = " & Str(tbHorasEmp.Rows(intQuantidadeRegs)("NumeroEmpregado"))
                        strSql = strSql & " And HorasEmpregado.DataInicio = " & strQuery & Format(tbHorasEmp.Rows(intQuantidadeRegs)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & strQuery
                        lngRegistosAfectados = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strSql)
                    End If
                End If

                ' Stored after the row is processed, so the next row's day-change test compares
                ' against this row.
                datDataAnt = tbHorasEmp.Rows(intQuantidadeRegs)("Data")
                intQuantidadeRegs = intQuantidadeRegs + 1
            End While

            ' Next rule row; the employee state is rebuilt by the reset at the top of its pass.
            intCount = intCount + 1
        End While
        ' Reached only after every rule row has been processed.
        CalcAtrasos = True
        Exit Function
' Errors 3022 and 3146 resume at the statement after the failing one, so the loops go on. Any
' other error is logged or shown, and the function exits with its result still False.
TrataErro:
        If Err.Number = 3022 Or Err.Number = 3146 Then
            Resume Next
        End If
        ' When MsgOk is 0 the message is appended to ErrosWS.txt in the application directory with
        ' the current time; otherwise it is shown in a message box.
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " CalcAtrasos(). " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Exit Function
    End Function

End Module
