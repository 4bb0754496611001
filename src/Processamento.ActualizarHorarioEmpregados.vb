' Realigns employees' daily schedules with their actual punches over a date range and an optional
' employee-number range. The first pass takes the earliest punch for each employee, day and
' scheduled start, for schedules whose update type is 0. It rounds that punch by the update
' interval and, when it is off the scheduled start, looks up a schedule starting near it and
' inserts that schedule through InserirNovoHorarioEmpregado. The second pass does the same for
' exit punches from qryPontosSaida against schedule end times, for update type 1. Afterwards
' duplicates are removed and the Horario and CentroCusto of processed employees' days in the range
' are nulled, while the tip counter tracks the current step for the error log.
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.OLEDB


Partial Module Processamento

#Region "Actualizar Horários de Empregados"

    ''' <summary>
    ''' Returns True when every step completes and False when any runtime error sends control to
    ''' TrataErro. A failure stops the run part way, so inserts already made by an earlier pass stay
    ''' in place.
    ''' </summary>
    Public Function ActualizarHorarioEmpregados(ByRef blnRepetir As Boolean, ByVal Justificacao As Byte, ByVal lngEmpregadoIni As Long, _
                                                ByVal lngEmpregadoFim As Long, ByVal dtDataInicio As Date, ByVal dtDataFim As Date) As Boolean

        ' actualiza hor?rios de pessoal ap?s leituras em intervalo de tempo pr?-definido nos hor?rios
        ' Retorna TRUE ou FALSE
        Dim Sql As String
        Dim tip As Integer
        Dim RsPont As New DataTable
        Dim DataAnt As Date
        Dim HorarioEnt As Date
        Dim HorarioSai As Date
        Dim dia As Integer
        Dim DtFiltroEnt As Date
        Dim DtFiltroSai As Date
        Dim teste As Date

        Dim Horario As Integer
        Dim Inseriu As Boolean
        Dim FiltrosPont As String = ""   ' filtro da qryPontos
        Dim FiltrosEmps As String = ""   ' filtro para Empregados
        Dim SqlSubLancados As String
        Dim SqlPrincipal As String

        Dim NumeroEmpregado As Long
        Dim CentroCusto As Long

        ' Any runtime error from here on jumps to TrataErro. The value of tip at that moment is
        ' written to the log, so it shows which query or loop failed.
        On Error GoTo TrataErro

        ' 1?parte da transacção - Insere / Actualiza hor?rios ap?s entradas para o respectivo periodo hor?rio
        ' apenas se n?o existir lan?amento / ajuste manual
        ' Verifica 1? se est? marcada nos hor?rios a op??o de actualizar hor?rio na entrada / sa?da

        If HorariosDiaTrabalho("", 0) = 0 Then
            ' Erro - Tem de ter pelo menos um hor?rio (do tipo NORMAL) marcado com a op??o de actualizar hor?rios 
            If Not Justificacao = gTipoJustificacao.Abono Then
                ' MsgOk = 0 selects file logging to ErrosWS.txt over a message box. The missing
                ' setting is only reported and does not stop the run; for Abono justifications it
                ' is not reported at all.
                If MsgOk = 0 Then
                    FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " " & "ActualizarHorariosEmpregados() É necessário Indicar nos horários o Intervalo de tempo para actualização de horários.")
                Else
                    MsgBox("É necessário Indicar nos horários o Intervalo de tempo para actualização de horários.")
                End If
            End If
        End If

        ''''''''''''''''''''''''''''''''''''''''
        ' 1. Percorre pontos de entrada
        ''''''''''''''''''''''''''''''''''''''''
        teste = Now
        ' The ByRef flag is only ever set to False in this function, here and again before the
        ' exit pass.
        blnRepetir = False

        ' Both ends of the date range are inclusive and are sent as yyyy-MM-dd text literals.
        FiltrosPont = "qryPontosEntrada.Data>='" & Format(dtDataInicio, "yyyy-MM-dd") & "' And qryPontosEntrada.Data<='" & Format(dtDataFim, "yyyy-MM-dd") & "'"
        ' A start number of zero or less means no employee filter, and lngEmpregadoFim is then
        ' ignored.
        If lngEmpregadoIni > 0 Then
            FiltrosEmps = "qryPontosEntrada.NumeroEmpregado>=" & lngEmpregadoIni & " And qryPontosEntrada.NumeroEmpregado<=" & lngEmpregadoFim
        End If

        ' permite actualizar vários períodos
        SqlSubLancados = "SELECT DiasProcEmpregado.numeroempregado, DiasProcEmpregado.Inicio AS Data, DateAdd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraInicio) ,DateAdd( ""D"", HorariosPeriodos.DiaInicio, DiasProcEmpregado.Inicio))) AS Hora, 'H' AS Tipo, 1 AS EntSaida, ToleranciaInicio AS Tolerancia, FlexInicio AS Flexibilidade, MinimoHoras, MaximoHoras, HorariosTiposPeriodos.Descanso, HorariosTiposPeriodos.TipoHoras, Horarios.TipoHorario, Horarios.Horario, CodigoExtra, 0 AS Funcao, Horarios.ToleranciaDia, Horarios.HorasSemanais, Horarios.AnularTempDuranteRefeicao, HorariosPeriodos.Oficina AS OficinaHorario, '' AS OficinaEmpregado, HorariosPeriodos.CodigoFalta,Horarios.ToleranciaAnularTempos, Horarios.TipoCompensacao, Pessoal.HoraInicioSubTurno"
        ' These correlated subqueries take the largest update interval and update type over every
        ' schedule the employee has in the date range. Every row for that employee therefore
        ' carries the same values, whatever schedule a given day uses.
        SqlSubLancados = SqlSubLancados & ", (Select Max(Horarios.IntervaloActualizarHorario) From Horarios Where Horarios.Horario In (Select DiasProcEmpregado.Horario From DiasProcEmpregado Where DiasProcEmpregado.numeroempregado=Pessoal.numeroempregado And DiasProcEmpregado.Inicio>='" & Format(dtDataInicio, "yyyy-MM-dd") & "' And DiasProcEmpregado.Inicio<='" & Format(dtDataFim, "yyyy-MM-dd") & "')) As IntervaloActualizarHorario"
        SqlSubLancados = SqlSubLancados & ", (Select Max(Horarios.TipoActualizacaoHorario) From Horarios Where Horarios.Horario In (Select DiasProcEmpregado.Horario From DiasProcEmpregado Where DiasProcEmpregado.numeroempregado=Pessoal.numeroempregado And DiasProcEmpregado.Inicio>='" & Format(dtDataInicio, "yyyy-MM-dd") & "' And DiasProcEmpregado.Inicio<='" & Format(dtDataFim, "yyyy-MM-dd") & "')) As TipoActualizacaoHorario"
        ' In the select above, Hora is the day's Inicio moved forward by DiaInicio days, then by
        ' the hour and minute of HoraInicio; for example DiaInicio 1 and HoraInicio 06:30 give
        ' 06:30 on the following day.
        SqlSubLancados = SqlSubLancados & " From HorariosPeriodos, HorariosTiposPeriodos, Horarios, Pessoal, DiasProcEmpregado, FixaDiasSemana"
        ' A period applies to a day when its DiaDeSemana maps through FixaDiasSemana to a column
        ' holding the day's DiadeSemana, or when it is 0. Period Horario 0 applies to every
        ' schedule.
        SqlSubLancados = SqlSubLancados & " WHERE DiasProcEmpregado.numeroempregado = Pessoal.numeroempregado And Horarios.Horario = HorariosPeriodos.Horario and HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia And  (DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer,FixaDiasSemana.Vfer) OR HorariosPeriodos.DiadeSemana = 0) and (DiasProcEmpregado.Horario=HorariosPeriodos.Horario or HorariosPeriodos.Horario = 0) and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo"
        SqlSubLancados = SqlSubLancados & " And DiasProcEmpregado.Inicio>='" & Format(dtDataInicio, "yyyy-MM-dd") & "' And DiasProcEmpregado.Inicio<='" & Format(dtDataFim, "yyyy-MM-dd") & "'"
        ' The same range filter is reused by swapping the alias prefix, so the inner day rows are
        ' limited to the same employees.
        If FiltrosEmps <> "" Then SqlSubLancados = SqlSubLancados & " And " & FiltrosEmps.Replace("qryPontosEntrada.", "DiasProcEmpregado.")

        ' Cria novo campo Ponto na sub para só fazer sub querie uma vez
        SqlPrincipal = "SELECT qryDadosPonto.NumeroEmpregado, qryPontosEntradaSub.Data, Min(qryPontosEntradaSub.TipoHorario) AS TipoHorario, Min(qryPontosEntradaSub.Horario) AS Horario, qryPontosEntradaSub.Hora AS HorarioEntrada, Min(qryDadosPonto.DataHoraHorario) AS Ponto, Min(qryPontosEntradaSub.IntervaloActualizarHorario) AS IntervaloActualizarHorario, Min(qryPontosEntradaSub.TipoActualizacaoHorario) AS TipoActualizacaoHorario"
        ' The period subquery is embedded once as a derived table, so its computed columns are
        ' evaluated a single time for the join.
        SqlPrincipal = SqlPrincipal & " FROM qryDadosPonto, (" & SqlSubLancados & ") As qryPontosEntradaSub"
        ' Cancelled punches are excluded, and a punch matches a scheduled period only on the same
        ' employee and the same date.
        SqlPrincipal = SqlPrincipal & " WHERE(qryDadosPonto.Anulado = 0 And qryDadosPonto.NumeroEmpregado = qryPontosEntradaSub.NumeroEmpregado And qryDadosPonto.Data = qryPontosEntradaSub.Data)"
        SqlPrincipal = SqlPrincipal & " AND Not qryPontosEntradaSub.IntervaloActualizarHorario Is Null AND Not qryDadosPonto.DataHoraHorario Is Null"
        ' Grouping by employee, date and scheduled start time makes Min(DataHoraHorario) the
        ' earliest punch for that start. A day with two periods gives two rows.
        SqlPrincipal = SqlPrincipal & " GROUP BY qryDadosPonto.NumeroEmpregado, qryPontosEntradaSub.Data, qryPontosEntradaSub.Hora"

        ' Only update type 0 is handled in this pass; type 1 goes through the exit pass below.
        ' When there is no employee filter, the IIf adds no trailing And.
        Sql = "SELECT qryPontosEntrada.NumeroEmpregado, qryPontosEntrada.Data, qryPontosEntrada.TipoHorario, qryPontosEntrada.Horario, qryPontosEntrada.HorarioEntrada, qryPontosEntrada.Ponto As PontoEntrada, qryPontosEntrada.IntervaloActualizarHorario FROM (" & SqlPrincipal & ") As qryPontosEntrada" & _
                        " WHERE Not qryPontosEntrada.HorarioEntrada Is Null And Not qryPontosEntrada.Ponto Is Null" & _
                        " And qryPontosEntrada.TipoActualizacaoHorario In(0) And " & FiltrosPont & IIf(FiltrosEmps <> "", " And ", "") & FiltrosEmps

        ''''''''''''''''''''''''''''''''''''''''''
        ' Executa Sql Servidor Sql.
        ' a instru??o


        tip = 1
        ' tip 1 before and 2 after the read lets the error log tell a failed query from a failed
        ' loop.
        RsPont = LigacaoFastOLEDB.FastExecReader(Sql)
        tip = 2
        ''''''''''''''''''''''''''''
        ' percorre os pontos de entrada para alterar ou inserir novo hor?rio
        NumeroEmpregado = 0
        If RsPont.Rows.Count > 0 Then
            DataAnt = RsPont.Rows(0).Item("Data")
        End If
        Dim i As Integer = 0
        ' For each row the rounded punch is compared with the scheduled start by hour and minute.
        ' A punch more than two hours after the start also forces a lookup.
        Do While i <= RsPont.Rows.Count - 1
            ' Extrair dados do filtro de tempos
            NumeroEmpregado = RsPont.Rows(i).Item("NumeroEmpregado")

            ' Rounds the entry punch by the schedule's own interval, as the exit pass does.
            HorarioEnt = Arredonda(RsPont.Rows(i).Item("PontoEntrada"), RsPont.Rows(i).Item("IntervaloActualizarHorario"), RsPont.Rows(i).Item("IntervaloActualizarHorario"))
            ' Actualiza hor?rio? Verifica se difere as horas ou minutos deste evento
            '   ou difere mais de 2 horas?
            If Not (Hour(RsPont.Rows(i).Item("HorarioEntrada")) = Hour(HorarioEnt)) Or _
            Not (Minute(RsPont.Rows(i).Item("HorarioEntrada")) = Minute(HorarioEnt)) Or _
            DateDiff(DateInterval.Hour, RsPont.Rows(i).Item("HorarioEntrada"), RsPont.Rows(i).Item("PontoEntrada")) > 2 Then
                ' Verifica se existe um horário associado a esse ponto de entrada
                dtFiltroEnt = FuncoesWeb.SomaHoras(RsPont.Rows(i).Item("PontoEntrada"), RsPont.Rows(i).Item("IntervaloActualizarHorario"), -1)
                ' The search window is the punch shifted back and forward by the schedule's update
                ' interval; for a punch at 07:52 with a 00:15 interval the bounds are 07:37 and
                ' 08:07.
                dtFiltroSai = FuncoesWeb.SomaHoras(RsPont.Rows(i).Item("PontoEntrada"), RsPont.Rows(i).Item("IntervaloActualizarHorario"), 1)
                ' Moving the upper bound on by an hour makes sure it never ends up earlier than
                ' the lower bound.
                If dtFiltroSai < dtFiltroEnt Then dtFiltroSai = DateAdd(DateInterval.Hour, 1, dtFiltroSai) ' hora a seguir
                ' With vbSunday the day number runs from Sunday = 1 to Saturday = 7, and it must
                ' match DiaDeSemana in the schedule table.
                dia = Weekday(RsPont.Rows(i).Item("Data"), vbSunday)

                ' Primeiro vê se existe horário definido
                Horario = HorariosDiaTrabalho(" Cast(HoraInicio As Time) = '" & Format(HorarioEnt, "HH:mm") & _
                "' AND Cast(IntervaloActualizarHorario As Time) = '" & _
                Format(RsPont.Rows(i).Item("IntervaloActualizarHorario"), "HH:mm") & "' AND DiaDeSemana = " & dia, 0)

                ' A window that crosses midnight, such as 23:20 to 00:20, has an end hour (0)
                ' below its start hour (23). It is therefore searched with OR, matching starts at
                ' or after 23:20 or at or before 00:20.
                If Hour(dtFiltroSai) < Hour(dtFiltroEnt) And Horario = 0 Then
                    Horario = HorariosDiaTrabalho(" (Cast(HoraInicio As Time) >= '" & Format(dtFiltroEnt, "HH:mm") & _
                                                  "' OR Cast(HoraInicio As Time) <= '" & Format(dtFiltroSai, "HH:mm") & _
                                                  "') AND Cast(IntervaloActualizarHorario As Time) = '" & _
                                                  Format(RsPont.Rows(i).Item("IntervaloActualizarHorario"), "HH:mm") & _
                                                  "' AND DiaDeSemana = " & dia, 0)
                ElseIf Horario = 0 Then
                    ' A window within one day is searched as a plain range. In both branches the
                    ' interval must equal the one on the punch row, and a result of 0 means no
                    ' schedule matched.
                    Horario = HorariosDiaTrabalho(" (Cast(HoraInicio As Time) >= '" & Format(dtFiltroEnt, "HH:mm") & _
                                                  "' AND Cast(HoraInicio As Time) <= '" & Format(dtFiltroSai, "HH:mm") & _
                                                  "') AND Cast(IntervaloActualizarHorario As Time) = '" & _
                                                  Format(RsPont.Rows(i).Item("IntervaloActualizarHorario"), "HH:mm") & _
                                                  "' AND DiaDeSemana = " & dia, 0)
                End If
                ' não pode arredondar e depois estar fora do intervalo de entrada
                If Horario = 0 And Not dtArredondarExtrasPara = Nothing Then
                    ' When extra-hours rounding is configured and nothing matched, the rounded
                    ' start time is looked up again as an exact match.
                    Horario = HorariosDiaTrabalho(" Cast(HoraInicio As Time) = '" & Format(HorarioEnt, "HH:mm") & _
                                                      "' AND Cast(IntervaloActualizarHorario As Time) = '" & _
                                                      Format(RsPont.Rows(i).Item("IntervaloActualizarHorario"), "HH:mm") & _
                                                      "' AND DiaDeSemana = " & dia, 0)
                End If

                ' A new schedule is inserted only when a lookup found one; otherwise the day keeps
                ' its current schedule.
                If Horario > 0 Then
                    Inseriu = InserirNovoHorarioEmpregado(RsPont.Rows(i).Item("NumeroEmpregado"), RsPont.Rows(i).Item("Data"), _
                                                                    Horario, False, False, Justificacao, 0, 0, "", 0)
                End If
            End If
            i = i + 1
        Loop

        ' The table is emptied before it is replaced by the exit-pass result.
        RsPont.Clear()

        ''''''''''''''''''
        ' Actualiza Ponto de saída
        ''''''''''''''''''
        teste = Now
        blnRepetir = False
        ' The exit pass rebuilds its filters on qryPontosSaida with the same date and employee
        ' rules as the entry pass.
        FiltrosPont = "qryPontosSaida.Data>='" & Format(dtDataInicio, "yyyy-MM-dd") & "' And qryPontosSaida.Data<='" & Format(dtDataFim, "yyyy-MM-dd") & "'"
        If lngEmpregadoIni > 0 Then
            FiltrosEmps = "qryPontosSaida.NumeroEmpregado>=" & lngEmpregadoIni & " And qryPontosSaida.NumeroEmpregado<=" & lngEmpregadoFim
        End If

        ' This pass reads the stored qryPontosSaida directly and handles only update type 1.
        Sql = "SELECT qryPontosSaida.NumeroEmpregado, qryPontosSaida.Data, qryPontosSaida.TipoHorario, qryPontosSaida.Horario, qryPontosSaida.HorarioSaida, qryPontosSaida.Ponto As PontoSaida, qryPontosSaida.IntervaloActualizarHorario FROM qryPontosSaida WHERE Not qryPontosSaida.HorarioSaida Is Null And Not qryPontosSaida.Ponto Is Null And qryPontosSaida.TipoActualizacaoHorario In(1) And " & FiltrosPont & IIf(FiltrosEmps <> "", " And ", "") & FiltrosEmps

        ' tip 3 and 4 mark the exit-pass read, and tip 5 marks the lookup inside its loop.
        tip = 3
        RsPont = LigacaoFastOLEDB.FastExecReader(Sql)
        tip = 4
        ''''''''''''''''''''''''''''
        ' percorre os pontos de saída para alterar ou inserir novo hor?rio
        i = 0
        Do While i <= RsPont.Rows.Count - 1
            ' Extrair dados do filtro de tempos
            NumeroEmpregado = RsPont.Rows(i).Item("NumeroEmpregado")
            ' Here the row's date is kept in DataAnt because it feeds both the weekday and the
            ' insert below.
            DataAnt = RsPont.Rows(i).Item("Data")
            Horario = RsPont.Rows(i).Item("Horario")
            ' The exit punch is rounded twice, first by the schedule interval and then by the
            ' module-wide extra-hours settings. The second rounding can move it past the scheduled
            ' end, which triggers a lookup.
            HorarioSai = Arredonda(RsPont.Rows(i).Item("PontoSaida"), RsPont.Rows(i).Item("IntervaloActualizarHorario"), RsPont.Rows(i).Item("IntervaloActualizarHorario"))
            ' Arredondar extras
            HorarioSai = Arredonda(HorarioSai, dtArredondarExtrasPara, dtArredondarExtrasDepoisDe)

            ' Actualiza hor?rio? Verifica se difere as horas ou minutos deste evento
            '   ou difere mais de 2 horas?
            If (Not (Hour(RsPont.Rows(i).Item("HorarioSaida")) = Hour(HorarioSai)) Or _
            Not (Minute(RsPont.Rows(i).Item("HorarioSaida")) = Minute(HorarioSai)) Or _
            DateDiff("h", RsPont.Rows(i).Item("HorarioSaida"), RsPont.Rows(i).Item("PontoSaida")) > 2) Or (RsPont.Rows(i).Item("horario") <> Horario) Then
                ' Verifica se existe um horário associado a esse ponto de saída
                tip = 5
                ' By default the window collapses to the punch itself, so a null interval still
                ' leaves valid bounds.
                dtFiltroEnt = RsPont.Rows(i).Item("PontoSaida")
                dtFiltroSai = RsPont.Rows(i).Item("PontoSaida")
                ' Only a non-null interval widens the window to the punch plus or minus that
                ' interval.
                If Not IsDBNull(RsPont.Rows(i).Item("IntervaloActualizarHorario")) Then
                    dtFiltroEnt = FuncoesWeb.SomaHoras(RsPont.Rows(i).Item("PontoSaida"), RsPont.Rows(i).Item("IntervaloActualizarHorario"), -1)
                    dtFiltroSai = FuncoesWeb.SomaHoras(RsPont.Rows(i).Item("PontoSaida"), RsPont.Rows(i).Item("IntervaloActualizarHorario"), 1)
                End If
                ' This uses the same upper-bound adjustment as the entry pass.
                If dtFiltroSai < dtFiltroEnt Then dtFiltroSai = DateAdd(DateInterval.Hour, 1, dtFiltroSai) ' hora a seguir
                ' The weekday comes from the day's date, not from the punch, so an exit after
                ' midnight still uses the day on which the schedule began.
                dia = Weekday(DataAnt, vbSunday)
                ' Primeiro vê se existe horário definido
                Horario = HorariosDiaTrabalho(" Cast(HoraFim As Time) = '" & Format(HorarioSai, "HH:mm") & _
                                              "' AND Cast(IntervaloActualizarHorario As Time) = '" & _
                                              Format(RsPont.Rows(i).Item("IntervaloActualizarHorario"), "HH:mm") & _
                                              "' AND DiaDeSemana = " & dia, 0)
                ' Não esquecer de actualizar as datas nas sql's a seguir (dtFiltroSai  /  dtFiltroSai)
                If Hour(dtFiltroSai) < Hour(dtFiltroEnt) And Horario = 0 Then
                    ' An end window that wraps past midnight is matched on HoraFim with OR, as in
                    ' the entry pass.
                    Horario = HorariosDiaTrabalho(" (Cast(HoraFim As Time) >= '" & Format(dtFiltroEnt, "HH:mm") & _
                                                  "' OR Cast(HoraFim As Time) <= '" & Format(dtFiltroSai, "HH:mm") & _
                                                  "') AND Cast(IntervaloActualizarHorario As Time) = '" & _
                                                  Format(RsPont.Rows(i).Item("IntervaloActualizarHorario"), "HH:mm") & _
                                                  "' AND DiaDeSemana = " & dia, 0)
                ElseIf Horario = 0 Then
                    ' An end window within one day is matched on HoraFim as a plain range.
                    Horario = HorariosDiaTrabalho(" (Cast(HoraFim As Time) >= '" & Format(dtFiltroEnt, "HH:mm") & _
                                                  "' AND Cast(HoraFim As Time) <= '" & Format(dtFiltroSai, "HH:mm") & _
                                                  "') AND Cast(IntervaloActualizarHorario As Time) = '" & _
                                                  Format(RsPont.Rows(i).Item("IntervaloActualizarHorario"), "HH:mm") & _
                                                  "' AND DiaDeSemana = " & dia, 0)
                End If
                ' não pode arredondar e depois estar fora do intervalo de saída
                If Horario = 0 And Not dtArredondarExtrasPara = Nothing Then
                    ' When extra-hours rounding is set, this last try looks for a schedule ending
                    ' exactly at the twice-rounded exit time.
                    Horario = HorariosDiaTrabalho(" Cast(HoraFim As Time) = '" & Format(HorarioSai, "HH:mm") & _
                                                      "' AND Cast(IntervaloActualizarHorario As Time) = '" & _
                                                      Format(RsPont.Rows(i).Item("IntervaloActualizarHorario"), "HH:mm") & _
                                                      "' AND DiaDeSemana = " & dia, 0)
                End If

                ' An exit match inserts a schedule for the row's date with the same fixed
                ' arguments as the entry pass.
                If Horario > 0 Then
                    ' Inserir novo hor?rio para o periodo encontrado
                    Inseriu = InserirNovoHorarioEmpregado(RsPont.Rows(i).Item("NumeroEmpregado"), DataAnt, Horario, False, False, Justificacao, 0, 0, "", 0)
                End If
            End If
            i = i + 1
        Loop

        RsPont.Clear()

        ' Duplicate removal runs after both insert passes, so schedules inserted for the same day
        ' by both passes are covered, starting from the first date in the range.
        HorarioEmpregadoEliminarDuplicados(0, dtDataInicio)


        ' Every employee flagged for processing is selected here, within the employee range when
        ' one was passed in.
        Sql = "Select Pessoal.NumeroEmpregado From Pessoal Where Pessoal.Processar<>0" & IIf(lngEmpregadoIni > 0, " And Pessoal.NumeroEmpregado>=" & lngEmpregadoIni & " And Pessoal.NumeroEmpregado<=" & lngEmpregadoFim, "")
        ' tip 6 and 7 mark the read of employees flagged for processing.
        tip = 6

        RsPont = LigacaoFastOLEDB.FastExecReader(Sql)
        tip = 7
        i = 0
        Do While i <= RsPont.Rows.Count - 1

            ' One update is run per flagged employee, clearing Horario and CentroCusto on their
            ' days in the range. It runs after the passes above, which read
            ' DiasProcEmpregado.Horario through their queries before it is nulled.
            LigacaoFastOLEDB.FastExecNonQuery("UPDATE DiasProcEmpregado SET DiasProcEmpregado.Horario = Null, DiasProcEmpregado.CentroCusto = Null Where " & _
            "DiasProcEmpregado.Inicio >= '" & Format(dtDataInicio, "yyyy-MM-dd") & "' And DiasProcEmpregado.Inicio <= '" & Format(dtDataFim, "yyyy-MM-dd") & "'" & _
            " And DiasProcEmpregado.NumeroEmpregado=" & RsPont.Rows(i).Item("NumeroEmpregado"))

            i = i + 1
        Loop

        RsPont.Clear()

        ' The explicit return keeps normal completion from falling through into the error handler.
        Return True

TrataErro:

        ' Errors are logged with the tip step when MsgOk is 0, or shown as a message box
        ' otherwise.
        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & "  ActualizarHorariosEmpregados() Linha:" & tip & " " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        ' The function name is never assigned, so it still holds its default False, which is what
        ' this returns after an error.
        Return ActualizarHorarioEmpregados

    End Function

#End Region

End Module
