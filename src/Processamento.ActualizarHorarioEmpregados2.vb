' Reassigns employees' work schedules over a date range by matching their actual entry and exit
' punches against the start and end times of candidate schedules. ActualizarHorarioEmpregados2
' loads entry rows from qryPontosEntrada and exit rows from qryPontosSaida, keeping only those
' whose TipoActualizacaoHorario is 2. For each entry whose rounded punch disagrees with the
' scheduled time, it asks HorariosDiaTrabalho for a schedule that fits, first by start time and
' then by end time. Any match is stored with InserirNovoHorarioEmpregado. Exit rows are paired to
' entries by employee and date and reuse the window computed in the entry step. Finally the stored
' schedule and cost centre of the processed days are cleared for every employee flagged for
' processing in range, and any error is logged or shown together with the stage held in Ind.
Imports System.Data.OleDb
Imports WelnoLia.LordaVex.FuncoesWeb
Imports WelnoLia.LordaVex.DAL.OLEDB

Partial Module Processamento
    ''' <summary>
    ''' Returns True only when the whole pass, including the final reset, finishes. It returns False
    ''' on the early exit or on any runtime error. blnRepetir is set to False at the start and no
    ''' later line changes it. Justificacao is passed to every schedule insert, and the value 2
    ''' silences the early-exit message. With lngEmpregadoIni of 0 or less all employees are
    ''' processed. Otherwise the inclusive range lngEmpregadoIni..lngEmpregadoFim applies to both
    ''' punch queries and to the final reset.
    ''' </summary>
    Public Function ActualizarHorarioEmpregados2(ByRef blnRepetir As Boolean, ByVal Justificacao As Byte, ByVal lngEmpregadoIni As Long, ByVal lngEmpregadoFim As Long, ByVal dtDataInicio As Date, ByVal dtDataFim As Date) As Boolean
        Dim lngHorarioNovo As Long
        Dim objListaEmpr As New DataTable, objListaPonto As New DataTable, objListaPontoSaida As New DataTable
        Dim dtHora As Date
        Dim strCriterio As String = ""
        Dim strCriterio2 As String = ""
        Dim V As Integer
        Dim intDiaSemana As Integer
        Dim Ind As Integer
        Dim i As Integer
        Dim Dados As Boolean
        Dim lngHorario As Long
        Dim lngEmprAct As Long
        Dim lngEmpregado As Long
        Dim dtDataPonto As Date
        Dim dtInicialSemArr As Date
        Dim dtFinalSemArr As Date
        Dim dtPontoInicial As Date
        Dim dtPontoInicialSaida As Date
        Dim dtPontoFinal As Date
        Dim dtPonto As Date
        Dim intSemana As Integer
        Dim strSelect As String
        Dim strJoin As String


        ' Any runtime error jumps to TrataErro, which leaves the result False. This includes a
        ' failed CDate on a null row field.
        On Error GoTo TrataErro
        blnRepetir = False
        ActualizarHorarioEmpregados2 = False
        ' Precondition: calling HorariosDiaTrabalho with an empty criterion and base 0 must return
        ' a non-zero value, otherwise the run stops before any query or write. The message ties a
        ' 0 result to schedules that lack an update interval.
        If HorariosDiaTrabalho("", 0) = 0 Then
            If Justificacao <> 2 Then
                If Principal.MsgOk = 0 Then
                    GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " ActualizarHorariosEmpregados() " & "É necessário Indicar nos horários o Intervalo de tempo para actualização de horários.")
                Else
                    MsgBox("É necessário Indicar nos horários o Intervalo de tempo para actualização de horários.")
                End If
            End If
            Exit Function
        End If
        dtHora = Now
        ' Dates are written as yyyy-MM-dd text and both ends are inclusive. The employee clause is
        ' built only when lngEmpregadoIni is above 0, so with 0 the range is ignored entirely.
        strCriterio = "qryPontosEntrada.Data>='" & Format(dtDataInicio, "yyyy-MM-dd") & "' And qryPontosEntrada.Data<='" & Format(dtDataFim, "yyyy-MM-dd") & "'"
        If lngEmpregadoIni > 0 Then
            strCriterio2 = "qryPontosEntrada.NumeroEmpregado>=" & lngEmpregadoIni & " And qryPontosEntrada.NumeroEmpregado<=" & lngEmpregadoFim
        End If

        strSelect = "SELECT DiasProcEmpregado.numeroempregado, DiasProcEmpregado.Inicio AS Data, DateAdd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraInicio) ,DateAdd( ""D"", HorariosPeriodos.DiaInicio, DiasProcEmpregado.Inicio))) AS Hora, 'H' AS Tipo, 1 AS EntSaida, ToleranciaInicio AS Tolerancia, FlexInicio AS Flexibilidade, MinimoHoras, MaximoHoras, HorariosTiposPeriodos.Descanso, HorariosTiposPeriodos.TipoHoras, Horarios.TipoHorario, Horarios.Horario, CodigoExtra, 0 AS Funcao, Horarios.ToleranciaDia, Horarios.HorasSemanais, Horarios.AnularTempDuranteRefeicao, HorariosPeriodos.Oficina AS OficinaHorario, '' AS OficinaEmpregado, HorariosPeriodos.CodigoFalta,Horarios.ToleranciaAnularTempos, Horarios.TipoCompensacao, Pessoal.HoraInicioSubTurno"
        strSelect = strSelect & ", (Select Max(Horarios.IntervaloActualizarHorario) From Horarios Where Horarios.Horario In (Select DiasProcEmpregado.Horario From DiasProcEmpregado Where DiasProcEmpregado.numeroempregado=Pessoal.numeroempregado And DiasProcEmpregado.Inicio>='" & Format(dtDataInicio, "yyyy-MM-dd") & "' And DiasProcEmpregado.Inicio<='" & Format(dtDataFim, "yyyy-MM-dd") & "')) As IntervaloActualizarHorario"
        strSelect = strSelect & ", (Select Max(Horarios.TipoActualizacaoHorario) From Horarios Where Horarios.Horario In (Select DiasProcEmpregado.Horario From DiasProcEmpregado Where DiasProcEmpregado.numeroempregado=Pessoal.numeroempregado And DiasProcEmpregado.Inicio>='" & Format(dtDataInicio, "yyyy-MM-dd") & "' And DiasProcEmpregado.Inicio<='" & Format(dtDataFim, "yyyy-MM-dd") & "')) As TipoActualizacaoHorario"
        strSelect &= " From HorariosPeriodos, HorariosTiposPeriodos, Horarios, Pessoal, DiasProcEmpregado, FixaDiasSemana"
        strSelect &= " WHERE DiasProcEmpregado.numeroempregado = Pessoal.numeroempregado And Horarios.Horario = HorariosPeriodos.Horario and HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia And " _
            & " (DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer,FixaDiasSemana.Vfer) OR HorariosPeriodos.DiadeSemana = 0) and (DiasProcEmpregado.Horario=HorariosPeriodos.Horario or HorariosPeriodos.Horario = 0) and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo"
        strSelect = strSelect & " And DiasProcEmpregado.Inicio>='" & Format(dtDataInicio, "yyyy-MM-dd") & "' And DiasProcEmpregado.Inicio<='" & Format(dtDataFim, "yyyy-MM-dd") & "'"
        If strCriterio2 <> "" Then
            strSelect = strSelect & " And " & strCriterio2.Replace("qryPontosEntrada.", "DiasProcEmpregado.")
        End If
        strJoin = "SELECT qryDadosPonto.NumeroEmpregado, qryPontosEntradaSub.Data, Min(qryPontosEntradaSub.TipoHorario) AS TipoHorario, Min(qryPontosEntradaSub.Horario) AS Horario, qryPontosEntradaSub.Hora AS HorarioEntrada, Min(qryDadosPonto.DataHoraHorario) AS Ponto, Min(qryPontosEntradaSub.IntervaloActualizarHorario) AS IntervaloActualizarHorario, Min(qryPontosEntradaSub.TipoActualizacaoHorario) AS TipoActualizacaoHorario"
        strJoin = strJoin & " FROM qryDadosPonto, (" & strSelect & ") As qryPontosEntradaSub"
        strJoin &= " WHERE(qryDadosPonto.Anulado = 0 And qryDadosPonto.NumeroEmpregado = qryPontosEntradaSub.NumeroEmpregado And qryDadosPonto.Data = qryPontosEntradaSub.Data)"
        strJoin &= " AND Not qryPontosEntradaSub.IntervaloActualizarHorario Is Null AND Not qryDadosPonto.DataHoraHorario Is Null"
        strJoin &= " GROUP BY qryDadosPonto.NumeroEmpregado, qryPontosEntradaSub.Data, qryPontosEntradaSub.Hora"
        ' Only entry rows that have both a scheduled entry and a punch, and whose update type is
        ' 2, are loaded. The employee clause is appended only if strCriterio2 is not empty.
        strSelect = "SELECT qryPontosEntrada.NumeroEmpregado, qryPontosEntrada.Data,"
        strSelect &= " qryPontosEntrada.TipoHorario, qryPontosEntrada.Horario,"
        strSelect &= " qryPontosEntrada.HorarioEntrada, qryPontosEntrada.Ponto As PontoEntrada, qryPontosEntrada.IntervaloActualizarHorario"
        strSelect &= " FROM qryPontosEntrada"
        strSelect &= " WHERE Not qryPontosEntrada.HorarioEntrada Is Null And Not qryPontosEntrada.Ponto Is Null"
        strSelect &= " And qryPontosEntrada.TipoActualizacaoHorario In(2) And " & strCriterio & IIf(strCriterio2 <> "", " And ", "") & strCriterio2
        ' Ind marks the stage reached, and TrataErro writes it after "Linha:". The stages are 1
        ' for the entry read, 3 for the exit read, 2 for the main loop, 5 for the exit rematch, 6
        ' for the employee read and 7 for the reset.
        Ind = 1
        objListaPonto = LigacaoFastOLEDB.FastExecReader(strSelect)
        ' The criteria are rebuilt with the qryPontosSaida prefix because the criterion text is
        ' table-qualified. When lngEmpregadoIni is 0, strCriterio2 keeps its empty value.
        strCriterio = "qryPontosSaida.Data>='" & Format(dtDataInicio, "yyyy-MM-dd") & "' And qryPontosSaida.Data<='" & Format(dtDataFim, "yyyy-MM-dd") & "'"
        If lngEmpregadoIni > 0 Then
            strCriterio2 = "qryPontosSaida.NumeroEmpregado>=" & lngEmpregadoIni & " And qryPontosSaida.NumeroEmpregado<=" & lngEmpregadoFim
        End If
        strSelect = "SELECT qryPontosSaida.NumeroEmpregado, qryPontosSaida.Data, qryPontosSaida.TipoHorario, qryPontosSaida.Horario, qryPontosSaida.HorarioSaida, qryPontosSaida.Ponto As PontoSaida, qryPontosSaida.IntervaloActualizarHorario FROM qryPontosSaida WHERE Not qryPontosSaida.HorarioSaida Is Null And Not qryPontosSaida.Ponto Is Null And qryPontosSaida.TipoActualizacaoHorario In(2) And " & strCriterio & IIf(strCriterio2 <> "", " And ", "") & strCriterio2
        Ind = 3
        objListaPontoSaida = LigacaoFastOLEDB.FastExecReader(strSelect)
        Ind = 2
        lngEmprAct = 0
        If objListaPonto.Rows.Count() > 0 Then dtDataPonto = objListaPonto.Rows(0).Item("Data")
        V = 0
        i = 0
        ' Each entry row V is paired with the first exit row i of the same employee and date.
        ' Exit rows with no entry row for that employee and date are never visited.
        Do While V <= objListaPonto.Rows.Count() - 1
            Dados = False
            lngEmpregado = objListaPonto.Rows(V).Item("NumeroEmpregado")
            dtDataPonto = objListaPonto.Rows(V).Item("Data")
            ' Finds the schedule in force, which is the newest HorarioEmpregado row whose
            ' DataVigor is on or before the day. Appending "" before Val turns a missing row into
            ' 0, and that value is passed as the base schedule to every HorariosDiaTrabalho call
            ' below.
            lngHorario = Val(LigacaoFastOLEDB.FastExecScalar("Select Top 1 HorarioEmpregado.Horario From HorarioEmpregado Where HorarioEmpregado.NumeroEmpregado=" & lngEmpregado & " And HorarioEmpregado.DataVigor<='" & Format(dtDataPonto, "yyyy-MM-dd") & "' Order By HorarioEmpregado.DataVigor Desc") & "")
            lngHorarioNovo = lngHorario
            ' The entry punch is cut to HH:mm and then rounded by Arredonda using the row's
            ' IntervaloActualizarHorario. The date part is dropped, so only hour and minute are
            ' compared below.
            dtPontoInicial = Arredonda(CDate(Format(objListaPonto.Rows(V).Item("PontoEntrada"), "HH:mm")), #1:00:00 AM#, objListaPonto.Rows(V).Item("IntervaloActualizarHorario"))
            ' Builds the search window around the unrounded punch, using SomaHoras with signs -1
            ' and +1 and the same interval. The exit step also reads these two values, even when
            ' the entry test below is false.
            dtInicialSemArr = SomaHoras(CDate(objListaPonto.Rows(V).Item("PontoEntrada")), CDate(objListaPonto.Rows(V).Item("IntervaloActualizarHorario")), -1)
            dtFinalSemArr = SomaHoras(CDate(objListaPonto.Rows(V).Item("PontoEntrada")), CDate(objListaPonto.Rows(V).Item("IntervaloActualizarHorario")), 1)
            ' Rematches when the rounded punch's hour or minute differs from the scheduled entry.
            ' It also rematches when DateDiff counts more than 2 hour boundaries from the
            ' scheduled entry to the punch, e.g. 08:00 and 11:05 gives 3. A punch earlier than the
            ' schedule gives a negative count, so only that last clause ignores early punches.
            If Hour(CDate(objListaPonto.Rows(V).Item("HorarioEntrada"))) <> Hour(dtPontoInicial) Or Minute(CDate(objListaPonto.Rows(V).Item("HorarioEntrada"))) <> Minute(dtPontoInicial) Or DateDiff(DateInterval.Hour, CDate(objListaPonto.Rows(V).Item("HorarioEntrada")), CDate(objListaPonto.Rows(V).Item("PontoEntrada"))) > 2 Then
                dtInicialSemArr = SomaHoras(CDate(objListaPonto.Rows(V).Item("PontoEntrada")), CDate(objListaPonto.Rows(V).Item("IntervaloActualizarHorario")), -1)
                dtFinalSemArr = SomaHoras(CDate(objListaPonto.Rows(V).Item("PontoEntrada")), CDate(objListaPonto.Rows(V).Item("IntervaloActualizarHorario")), 1)
                ' An end that falls before the start is moved forward one hour before the window
                ' is used in the criteria.
                If dtFinalSemArr < dtInicialSemArr Then
                    dtFinalSemArr = DateAdd(DateInterval.Hour, 1, dtFinalSemArr)
                End If
                ' Weekday with vbSunday counts Sunday as 1, so a Monday punch looks up DiaDeSemana
                ' = 2.
                intDiaSemana = Weekday(dtDataPonto, vbSunday)
                ' First attempt: a schedule whose HoraInicio equals the rounded punch exactly,
                ' with the same update interval and the same weekday.
                strCriterio = " Cast(HoraInicio As Time) = '" & Format(dtPontoInicial, "HH:mm") & "'"
                strCriterio = strCriterio & " AND Cast(IntervaloActualizarHorario As Time) = '" & Format(objListaPonto.Rows(V).Item("IntervaloActualizarHorario"), "HH:mm") & "'"
                strCriterio = strCriterio & " AND DiaDeSemana = " & intDiaSemana
                lngHorarioNovo = HorariosDiaTrabalho(strCriterio, lngHorario)
                ' An end hour below the start hour means the window crosses midnight, e.g. 23:10
                ' to 00:10. The range is then written as an OR, since ">= 23:10 AND <= 00:10"
                ' could match nothing.
                If Hour(dtFinalSemArr) < Hour(dtInicialSemArr) And lngHorarioNovo = 0 Then
                    strCriterio = " (Cast(HoraInicio As Time) >= '" & Format(dtInicialSemArr, "HH:mm") & "'"
                    strCriterio = strCriterio & " OR Cast(HoraInicio As Time) <= '" & Format(dtFinalSemArr, "HH:mm") & "')"
                    strCriterio = strCriterio & " AND Cast(IntervaloActualizarHorario As Time) = '" & Format(objListaPonto.Rows(V).Item("IntervaloActualizarHorario"), "HH:mm") & "'"
                    strCriterio = strCriterio & " AND DiaDeSemana = " & intDiaSemana
                    lngHorarioNovo = HorariosDiaTrabalho(strCriterio, lngHorario)
                Else
                    If lngHorarioNovo = 0 Then
                        ' For an ordinary window, HoraInicio must lie within start..end inclusive.
                        ' The match is at minute precision because both bounds are formatted
                        ' HH:mm.
                        strCriterio = " (Cast(HoraInicio As Time) >= '" & Format(dtInicialSemArr, "HH:mm") & "'"
                        strCriterio = strCriterio & " AND Cast(HoraInicio As Time) <= '" & Format(dtFinalSemArr, "HH:mm") & "')"
                        strCriterio = strCriterio & " AND Cast(IntervaloActualizarHorario As Time) = '" & Format(objListaPonto.Rows(V).Item("IntervaloActualizarHorario"), "HH:mm") & "'"
                        strCriterio = strCriterio & " AND DiaDeSemana = " & intDiaSemana
                        lngHorarioNovo = HorariosDiaTrabalho(strCriterio, lngHorario)
                    End If
                End If
                If lngHorarioNovo = 0 And dtArredondarExtrasPara <> #12:00:00 AM# Then
                    strCriterio = " Cast(HoraInicio As Time) = '" & Format(dtPontoInicial, "HH:mm") & "'"
                    strCriterio = strCriterio & " AND Cast(IntervaloActualizarHorario As Time) = '" & Format(objListaPonto.Rows(V).Item("IntervaloActualizarHorario"), "HH:mm") & "'"
                    strCriterio = strCriterio & " AND DiaDeSemana = " & intDiaSemana
                    lngHorarioNovo = HorariosDiaTrabalho(strCriterio, lngHorario)
                End If
                ' If every attempt returns 0, the stored assignment for this day is left as it is.
                If lngHorarioNovo > 0 Then
                    Dados = InserirNovoHorarioEmpregado(objListaPonto.Rows(V).Item("NumeroEmpregado"), dtDataPonto, lngHorarioNovo, False, False, Justificacao, 0, 0, "", 0)
                End If
            End If
            ' The exit step runs only when an exit row exists for the same employee and date.
            i = 0
            ' Linear scan over all exit rows for each entry row, so the work grows with the number
            ' of entries times the number of exits. The loop stops at the first row for this
            ' employee and date.
            Do While i <= objListaPontoSaida.Rows.Count() - 1
                If CLng(objListaPontoSaida.Rows(i).Item("NumeroEmpregado")) = lngEmpregado And CDate(objListaPontoSaida.Rows(i).Item("Data")) = dtDataPonto Then Exit Do
                i = i + 1
            Loop
            If i <= objListaPontoSaida.Rows.Count() - 1 Then
                ' The scheduled exit is compared with the rounded exit punch. The last clause
                ' also compares against lngHorarioNovo, which starts each pass as the schedule in
                ' force and then holds whatever the entry step found.
                dtPontoFinal = CDate(Format(objListaPontoSaida.Rows(i).Item("PontoSaida"), "HH:mm"))
                ' With no update interval the exit punch is compared unrounded, at HH:mm.
                If Not IsDBNull(objListaPontoSaida.Rows(i).Item("IntervaloActualizarHorario")) Then dtPontoFinal = Arredonda(dtPontoFinal, #1:00:00 AM#, objListaPontoSaida.Rows(i).Item("IntervaloActualizarHorario"))
                ' Applies the same hour, minute and more-than-2-hour-boundaries tests as the entry
                ' step, this time between the scheduled exit and the exit punch.
                If Hour(CDate(objListaPontoSaida.Rows(i).Item("HorarioSaida"))) <> Hour(dtPontoFinal) Or Minute(CDate(objListaPontoSaida.Rows(i).Item("HorarioSaida"))) <> Minute(dtPontoFinal) Or DateDiff("h", objListaPontoSaida.Rows(i).Item("HorarioSaida"), objListaPontoSaida.Rows(i).Item("PontoSaida")) > 2 Or objListaPontoSaida.Rows(i).Item("horario") <> lngHorarioNovo Then
                    Ind = 5
                    ' With no interval the exit window collapses to the punch itself, with start
                    ' and end both equal to PontoSaida.
                    dtPontoInicialSaida = objListaPontoSaida.Rows(i).Item("PontoSaida")
                    dtPonto = objListaPontoSaida.Rows(i).Item("PontoSaida")
                    If Not IsDBNull(objListaPontoSaida.Rows(i).Item("IntervaloActualizarHorario")) Then
                        dtPontoInicialSaida = SomaHoras(CDate(objListaPontoSaida.Rows(i).Item("PontoSaida")), CDate(objListaPontoSaida.Rows(i).Item("IntervaloActualizarHorario")), -1)
                        dtPonto = SomaHoras(CDate(objListaPontoSaida.Rows(i).Item("PontoSaida")), CDate(objListaPontoSaida.Rows(i).Item("IntervaloActualizarHorario")), 1)
                    End If
                    ' Moves the end forward one hour if it came out earlier than the start, as the
                    ' entry window does.
                    If dtPonto < dtPontoInicialSaida Then
                        dtPonto = DateAdd(DateInterval.Hour, 1, dtPonto)
                    End If
                    intDiaSemana = Weekday(dtDataPonto, vbSunday)
                    ' The first exit attempt depends only on the entry. HoraInicio must lie in the
                    ' entry window and also equal the rounded entry punch, so the exit punch
                    ' matters only in the later attempts.
                    strCriterio = " (Cast(HoraInicio As Time) >= '" & Format(dtInicialSemArr, "HH:mm") & "' AND Cast(HoraInicio As Time) <= '" & Format(dtFinalSemArr, "HH:mm") & "')"
                    strCriterio = strCriterio & " And Cast(HoraInicio As Time) = '" & Format(dtPontoInicial, "HH:mm") & "' AND Cast(IntervaloActualizarHorario As Time) = '" & Format(objListaPontoSaida.Rows(i).Item("IntervaloActualizarHorario"), "HH:mm") & "'"
                    strCriterio = strCriterio & " AND DiaDeSemana = " & intDiaSemana
                    lngHorarioNovo = HorariosDiaTrabalho(strCriterio, lngHorario)
                    ' An exit window that crosses midnight, e.g. 23:40 to 00:20, is matched on
                    ' HoraFim with an OR and without any condition on the entry.
                    If Hour(dtPonto) < Hour(dtPontoInicialSaida) And lngHorarioNovo = 0 Then
                        strCriterio = " (Cast(HoraFim As Time) >= '" & Format(dtPontoInicialSaida, "HH:mm") & "'"
                        strCriterio = strCriterio & " OR Cast(HoraFim As Time) <= '" & Format(dtPonto, "HH:mm") & "')"
                        strCriterio = strCriterio & " AND Cast(IntervaloActualizarHorario As Time) = '" & Format(objListaPontoSaida.Rows(i).Item("IntervaloActualizarHorario"), "HH:mm") & "'"
                        strCriterio = strCriterio & " AND DiaDeSemana = " & intDiaSemana
                        lngHorarioNovo = HorariosDiaTrabalho(strCriterio, lngHorario)
                    Else
                        If lngHorarioNovo = 0 Then
                            ' Otherwise both ends must fit: HoraInicio in the entry window and
                            ' HoraFim in the exit window.
                            strCriterio = " (Cast(HoraInicio As Time) >= '" & Format(dtInicialSemArr, "HH:mm") & "'"
                            strCriterio = strCriterio & " AND Cast(HoraInicio As Time) <= '" & Format(dtFinalSemArr, "HH:mm") & "') And " & " (Cast(HoraFim As Time) >= '" & Format(dtPontoInicialSaida, "HH:mm") & "'"
                            strCriterio = strCriterio & " AND Cast(HoraFim As Time) <= '" & Format(dtPonto, "HH:mm") & "')"
                            strCriterio = strCriterio & " AND Cast(IntervaloActualizarHorario As Time) = '" & Format(objListaPontoSaida.Rows(i).Item("IntervaloActualizarHorario"), "HH:mm") & "'"
                            strCriterio = strCriterio & " AND DiaDeSemana = " & intDiaSemana
                            lngHorarioNovo = HorariosDiaTrabalho(strCriterio, lngHorario)
                        End If
                    End If
                    ' Last attempt, made only when dtArredondarExtrasPara is not midnight: HoraFim
                    ' must equal the rounded exit punch.
                    If lngHorarioNovo = 0 And dtArredondarExtrasPara <> #12:00:00 AM# Then
                        strCriterio = " Cast(HoraFim As Time) = '" & Format(dtPontoFinal, "HH:mm") & "'"
                        strCriterio = strCriterio & " AND Cast(IntervaloActualizarHorario As Time) = '" & Format(objListaPontoSaida.Rows(i).Item("IntervaloActualizarHorario"), "HH:mm") & "'"
                        strCriterio = strCriterio & " AND DiaDeSemana = " & intDiaSemana
                        lngHorarioNovo = HorariosDiaTrabalho(strCriterio, lngHorario)
                    End If
                    ' Both the entry step and the exit step can call InserirNovoHorarioEmpregado
                    ' for the same employee and day within one pass.
                    If lngHorarioNovo > 0 Then
                        Dados = InserirNovoHorarioEmpregado(objListaPontoSaida.Rows(i).Item("NumeroEmpregado"), dtDataPonto, lngHorarioNovo, False, False, Justificacao, 0, 0, "", 0)
                    End If
                End If
            End If
            ' Each entry row is processed exactly once, whether or not it had a matching exit row.
            V = V + 1
            i = i + 1
        Loop
        objListaPonto.Clear()
        objListaPontoSaida.Clear()
        ' Called once, after every insert of the loop, with 0 and the period start date.
        HorarioEmpregadoEliminarDuplicados(0, dtDataInicio)
        ' Processar<>0 limits the reset to employees flagged for processing, and the same optional
        ' employee range applies.
        strSelect = "Select Pessoal.NumeroEmpregado From Pessoal Where Pessoal.Processar<>0" & IIf(lngEmpregadoIni > 0, " And Pessoal.NumeroEmpregado>=" & lngEmpregadoIni & " And Pessoal.NumeroEmpregado<=" & lngEmpregadoFim, "")
        Ind = 6
        objListaEmpr = LigacaoFastOLEDB.FastExecReader(strSelect)
        Ind = 7
        For intSemana = 0 To objListaEmpr.Rows.Count() - 1
            ' This clears Horario and CentroCusto for every employee with Processar<>0 in
            ' lngEmpregadoIni..lngEmpregadoFim, not only those changed above. Those days are
            ' then recalculated from the schedule assignments.
            LigacaoFastOLEDB.FastExecNonQuery("UPDATE DiasProcEmpregado SET DiasProcEmpregado.Horario = Null, DiasProcEmpregado.CentroCusto = Null Where DiasProcEmpregado.Inicio >= '" & Format(dtDataInicio, "yyyy-MM-dd") & "' And DiasProcEmpregado.Inicio <= '" & Format(dtDataFim, "yyyy-MM-dd") & "'" & " And DiasProcEmpregado.NumeroEmpregado=" & objListaEmpr.Rows(intSemana).Item("NumeroEmpregado"))
        Next
        objListaEmpr.Clear()
        ' Reached only when every query, insert and update has completed without error.
        ActualizarHorarioEmpregados2 = True
        Exit Function
' The result stays False from its first assignment. With Principal.MsgOk = 0 the error text is
' appended, with a timestamp and Ind, to ErrosWS.txt in the application directory. Otherwise only
' Err.Description is shown in a message box.
TrataErro:
        If Principal.MsgOk = 0 Then
            GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & "  " & "ActualizarHorariosEmpregados()" & " " & "Linha:" & Ind & " " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Function
End Module
