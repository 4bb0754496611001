' Reassigns employees' work schedules from their clock punches over a date range. For each
' employee's first valid entry of a day, it compares the entry and the last punch with the start
' and end of the day's schedule. When they fall outside, it looks for another schedule with the
' same update interval and weekday whose times fit. ActualizarHorarioEmpregados3 drives the run,
' HorariosDiaTrabalho searches for a schedule and excludes the current one, and
' InserirNovoHorarioEmpregado writes the dated assignment. Afterwards the days of flagged
' employees lose their schedule and cost centre, and errors go to ErrosWS.txt when MsgOk is 0,
' otherwise to a message box.
Imports WelnoLia.LordaVex.DAL.OLEDB
Imports WelnoLia.LordaVex.FuncoesWeb

Partial Module Processamento


    ''' <summary>
    ''' Returns True only when the whole run finishes; the early exit and the error handler both
    ''' leave False. blnRepetir is only ever set to False here, and a Justificacao of 2 suppresses
    ''' the configuration message.
    ''' </summary>
    Public Function ActualizarHorarioEmpregados3(ByRef blnRepetir As Boolean, ByVal Justificacao As Byte, ByVal lngEmpregadoIni As Long, ByVal lngEmpregadoFim As Long, ByVal dtDataInicio As Date, ByVal dtDataFim As Date) As Boolean

        'Actualiza os Horários do Empregado
        Dim rsEmpregados As New DataTable, rsTemp As New DataTable
        Dim dtIniT As Date
        Dim i As Integer, intDiaSemana As Integer
        Dim TipoActualizacaoHorario As Integer
        Dim dtT1 As Date, CodHorarioActualP1 As Long
        Dim sSql As String
        Dim IntervaloActualizarHorario As Date
        Dim PontoEntradaHora As Date
        Dim SaidaPeriodoEspecial As Date, EntradaPeriodoEspecial As Date
        Dim strCodH As String
        Dim strFiltroDatas As String = "", strFiltroEmpregados As String = ""
        Dim lngEmp As Long, Erro As Integer

        On Error GoTo TrataErro

        blnRepetir = False
        ActualizarHorarioEmpregados3 = False

        ' With an empty filter and no current schedule the search becomes an existence check: 0
        ' means no schedule has a type-1 period with an update interval, so nothing could be
        ' matched.
        If HorariosDiaTrabalho("", 0) = 0 Then
            If Justificacao <> 2 Then
                If MsgOk = 0 Then
                    GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " ActualizarHorariosEmpregados() " & "É necessário Indicar nos horários o Intervalo de tempo para actualização de horários.")
                Else
                    MsgBox("É necessário Indicar nos horários o Intervalo de tempo para actualização de horários.")
                End If
            End If
            Exit Function
        End If

        dtIniT = Now

        ' The employee range is applied only when the start number is above zero, and the end
        ' number is then used as given.
        strFiltroDatas = "PP.Data>='" & Format(dtDataInicio, "yyyy-MM-dd") & "' And PP.Data<='" & Format(dtDataFim, "yyyy-MM-dd") & "'"
        If lngEmpregadoIni > 0 Then
            strFiltroEmpregados = "PP.NumeroEmpregado>=" & lngEmpregadoIni & " And PP.NumeroEmpregado<=" & lngEmpregadoFim
        End If

        sSql = "Select * From ("

        sSql &= "Select PP.NumeroEmpregado, PP.Data, DiasProcEmpregado.Horario"

        sSql &= ", (Select TipoHorario From Horarios Where Horarios.Horario=DiasProcEmpregado.Horario) As TipoHorario"

        sSql &= ", (Select IntervaloActualizarHorario From Horarios Where Horarios.Horario=DiasProcEmpregado.Horario) As IntervaloActualizarHorario"

        sSql &= ", (Select TipoActualizacaoHorario From Horarios Where Horarios.Horario=DiasProcEmpregado.Horario) As TipoActualizacaoHorario"
        ' Top 1 without ordering takes one period row of the schedule; its HoraInicio and HoraFim
        ' become the expected start and end compared with the punches.
        sSql &= ", (Select Top 1 HoraInicio From qryHorariosPeriodos_0 Where qryHorariosPeriodos_0.Horario=DiasProcEmpregado.Horario) As HorarioEntrada"
        sSql &= ", (Select Top 1 HoraFim From qryHorariosPeriodos_0 Where qryHorariosPeriodos_0.Horario=DiasProcEmpregado.Horario) As HorarioSaida"

        sSql &= ", PP.DataHoraHorario As PontoEntrada "
        ' PP itself satisfies this subquery, so PontoSaida is never null and never earlier than
        ' PontoEntrada; with a single punch in the day both are equal.
        sSql &= ", (Select Max(Ponto.DataHoraHorario) From Ponto Where Ponto.NumeroEmpregado=PP.NumeroEmpregado And Ponto.Data=PP.Data "
        sSql &= " And Not Ponto.DataHoraHorario Is Null And Ponto.Anulado = 0) As PontoSaida"
        sSql &= " From Ponto As PP INNER JOIN DiasProcEmpregado ON (PP.Data = DiasProcEmpregado.Inicio) AND (PP.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado) "
        ' OrdemEntradaDia = 1 keeps only the first entry, so each employee and day is evaluated
        ' once.
        sSql &= " Where(PP.NumeroEmpregado >= 1 And PP.OrdemEntradaDia = 1)"
        sSql &= " And Not PP.DataHoraHorario Is Null And PP.Anulado = 0 And Not DiasProcEmpregado.Horario Is Null"

        sSql = sSql & " And " & strFiltroDatas & IIf(strFiltroEmpregados <> "", " And ", "") & strFiltroEmpregados

        ' The order matters: the loop detects a new employee by comparing with the previous row
        ' and carries an assigned schedule forward in date order.
        sSql &= ") As ppp Where TipoActualizacaoHorario Is Not Null Order By NumeroEmpregado, Data"

        ' Erro marks the last stage reached; the handler writes it to the log as the line
        ' indicator.
        Erro = 1

        Dim TipoAux As String
        Dim NewIniciaPeriodoEspecial As Date, NewTerminaPeriodoEspecial As Date
        Dim NewIniciaPeriodoNormal As Date, NewTerminaPeriodoNormal As Date
        Dim CodHorarioConsumido As Long
        Dim NovoEmp As Boolean
        Dim lngCodHorario2 As Long

        rsEmpregados = LigacaoFastOLEDB.FastExecReader(sSql)

        Erro = 2

        lngCodHorario2 = 0

        ' An initial update type is read from the last row, when that row has an interval.
        ' Each row then sets its own type in the loop.
        If rsEmpregados.Rows.Count > 0 Then
            dtT1 = CDate(rsEmpregados.Rows(0).Item("Data"))
            If Not IsDBNull(rsEmpregados.Rows(rsEmpregados.Rows.Count - 1).Item("IntervaloActualizarHorario")) Then
                TipoActualizacaoHorario = rsEmpregados.Rows(rsEmpregados.Rows.Count - 1).Item("TipoActualizacaoHorario")
            End If
        End If
        For i = 0 To rsEmpregados.Rows.Count - 1

            NovoEmp = False

            ' lngEmp starts at 0 and the query keeps only employees numbered 1 or above, so the
            ' first row always resets the carried schedule.
            If CLng(rsEmpregados.Rows(i).Item("NumeroEmpregado")) <> lngEmp Then CodHorarioConsumido = 0
            lngEmp = CLng(rsEmpregados.Rows(i).Item("NumeroEmpregado"))
            dtT1 = CDate(rsEmpregados.Rows(i).Item("Data"))
            ' The outer WHERE guarantees a non-null type, so every row overrides the value read
            ' before the loop.
            TipoActualizacaoHorario = rsEmpregados.Rows(i).Item("TipoActualizacaoHorario")

            ' Weekday with the default first day gives 1 for Sunday through 7 for Saturday; it is
            ' matched against DiaDeSemana in the search filters.
            intDiaSemana = Weekday(dtT1)

            ' Once a schedule has been assigned in this run, it stands as the current schedule for
            ' the same employee's later rows.
            If CodHorarioConsumido = 0 Then
                ' The latest HorarioEmpregado row in force on the day is the current schedule.
                ' With none, the empty text makes Val return 0, and a current schedule of 0
                ' disables the exclusion inside HorariosDiaTrabalho.
                CodHorarioActualP1 = CLng(Val(LigacaoFastOLEDB.FastExecScalar("Select Top 1 HorarioEmpregado.Horario From HorarioEmpregado Where HorarioEmpregado.NumeroEmpregado=" & lngEmp & " And HorarioEmpregado.DataVigor<='" & Format(dtT1, "yyyy-MM-dd") & "' Order By HorarioEmpregado.DataVigor Desc") & ""))
            Else
                CodHorarioActualP1 = CodHorarioConsumido
            End If

            ' When the row has no interval, the previous row's interval is kept (on the first row,
            ' the Date default), and it feeds both the rounding and the windows below.
            If Not IsDBNull(rsEmpregados.Rows(i).Item("IntervaloActualizarHorario")) Then
                IntervaloActualizarHorario = CDate(rsEmpregados.Rows(i).Item("IntervaloActualizarHorario"))
            End If

            ' Formatting to HH:mm and back drops the date, so only the time of day is rounded and
            ' compared with the expected start.
            PontoEntradaHora = Arredonda(CDate(Format(rsEmpregados.Rows(i).Item("PontoEntrada"), "HH:mm")), #1:00:00 AM#, IntervaloActualizarHorario)

            ' After an assignment the expected times come from the newly assigned schedule, since
            ' DiasProcEmpregado still holds the old code; an empty result keeps the previous
            ' values.
            If CodHorarioConsumido > 0 Then


                sSql = "Select Top 1 HoraInicio From qryHorariosPeriodos_0 Where qryHorariosPeriodos_0.Horario=" & CodHorarioConsumido
                TipoAux = LigacaoFastOLEDB.FastExecScalar(sSql) & ""
                If TipoAux <> "" Then SaidaPeriodoEspecial = CDate(TipoAux)

                sSql = "Select Top 1 HoraFim From qryHorariosPeriodos_0 Where qryHorariosPeriodos_0.Horario=" & CodHorarioConsumido
                TipoAux = LigacaoFastOLEDB.FastExecScalar(sSql) & ""
                If TipoAux <> "" Then EntradaPeriodoEspecial = CDate(TipoAux)


            Else

                ' If either time is missing, SaidaPeriodoEspecial and EntradaPeriodoEspecial keep
                ' the previous row's values.
                If Not IsDBNull(rsEmpregados.Rows(i).Item("HorarioEntrada")) And Not IsDBNull(rsEmpregados.Rows(i).Item("HorarioSaida")) Then
                    SaidaPeriodoEspecial = CDate(rsEmpregados.Rows(i).Item("HorarioEntrada"))
                    EntradaPeriodoEspecial = CDate(rsEmpregados.Rows(i).Item("HorarioSaida"))
                End If

            End If

            ' Windows around the entry and the last punch come from SomaHoras with -1 and +1 and
            ' the interval; only their HH:mm parts are used below.
            NewIniciaPeriodoNormal = SomaHoras(CDate(rsEmpregados.Rows(i).Item("PontoEntrada")), IntervaloActualizarHorario, -1)
            NewTerminaPeriodoNormal = SomaHoras(CDate(rsEmpregados.Rows(i).Item("PontoEntrada")), IntervaloActualizarHorario, 1)

            NewIniciaPeriodoEspecial = SomaHoras(CDate(rsEmpregados.Rows(i).Item("PontoSaida")), IntervaloActualizarHorario, -1)
            NewTerminaPeriodoEspecial = SomaHoras(CDate(rsEmpregados.Rows(i).Item("PontoSaida")), IntervaloActualizarHorario, 1)


            'Entrada
            If Hour(SaidaPeriodoEspecial) <> Hour(PontoEntradaHora) Or Minute(SaidaPeriodoEspecial) <> Minute(PontoEntradaHora) Or DateDiff(DateInterval.Hour, CDate(Format(SaidaPeriodoEspecial, "HH:mm")), CDate(Format(rsEmpregados.Rows(i).Item("PontoEntrada"), "HH:mm"))) > 2 Then

                Dim varHorario As String, CodHorarioNew As Long
                CodHorarioNew = 0

                ' Types 0 and 2 check the entry, types 1 and 2 the exit; for type 2 a positive
                ' exit result replaces the entry result.
                If TipoActualizacaoHorario = 0 Or TipoActualizacaoHorario = 2 Then

                    'Actualiza a Entrada se não for um turno especial
                    If Format(SaidaPeriodoEspecial, "HH:mm") > Format(NewIniciaPeriodoNormal, "HH:mm") And Format(SaidaPeriodoEspecial, "HH:mm") < Format(NewTerminaPeriodoNormal, "HH:mm") Then

                    Else

                        ' Reached when the expected start is not strictly inside the entry window;
                        ' HH:mm text sorts in time order because it is zero-padded on a 24-hour
                        ' clock.
                        strCodH = " (Cast(HoraInicio As Time) >= '" & Format(NewIniciaPeriodoNormal, "HH:mm") & "'"
                        ' An end bound that sorts before the start means the window crosses
                        ' midnight and is split: 23:40 to 00:40 becomes HoraInicio from 23:40 to
                        ' 23:59 or from 00:00 to 00:40, with AND binding before OR inside the
                        ' parentheses.
                        If Format(NewTerminaPeriodoNormal, "HH:mm") < Format(NewIniciaPeriodoNormal, "HH:mm") Then
                            strCodH &= " And Cast(HoraInicio As Time) <= '23:59'"
                            strCodH &= " Or Cast(HoraInicio As Time) >= '00:00'"
                            strCodH &= " And Cast(HoraInicio As Time) <= '" & Format(NewTerminaPeriodoNormal, "HH:mm") & "')"
                        Else
                            strCodH &= " And Cast(HoraInicio As Time) <= '" & Format(NewTerminaPeriodoNormal, "HH:mm") & "')"
                        End If
                        ' Candidates must share the current interval and weekday, so a new
                        ' schedule keeps the interval used for rounding.
                        strCodH &= " AND Cast(IntervaloActualizarHorario As Time) = '" & Format(IntervaloActualizarHorario, "HH:mm") & "'"
                        strCodH &= " AND DiaDeSemana = " & intDiaSemana


                        ' Returns 0 when nothing matches or when the current schedule is among the
                        ' matches, so a schedule that already fits is not replaced.
                        CodHorarioNew = HorariosDiaTrabalho(strCodH, CodHorarioActualP1)

                    End If

                End If

                If TipoActualizacaoHorario = 1 Or TipoActualizacaoHorario = 2 Then

                    'Actualiza a Saída se não for um turno especial
                    If Format(EntradaPeriodoEspecial, "HH:mm") > Format(NewIniciaPeriodoEspecial, "HH:mm") And Format(EntradaPeriodoEspecial, "HH:mm") < Format(NewTerminaPeriodoEspecial, "HH:mm") Then

                    Else

                        ' Reached when the expected end is not strictly inside the exit window; a
                        ' candidate must start in the entry window and end in the exit window, and
                        ' neither range is split at midnight here.
                        strCodH = " (Cast(HoraInicio As Time) >= '" & Format(NewIniciaPeriodoNormal, "HH:mm") & "'"
                        strCodH &= " AND Cast(HoraInicio As Time) <= '" & Format(NewTerminaPeriodoNormal, "HH:mm") & "')"

                        strCodH &= " And  (Cast(HoraFim As Time) >= '" & Format(NewIniciaPeriodoEspecial, "HH:mm") & "'"
                        strCodH &= " AND Cast(HoraFim As Time) <= '" & Format(NewTerminaPeriodoEspecial, "HH:mm") & "')"
                        strCodH &= " AND Cast(IntervaloActualizarHorario As Time) = '" & Format(IntervaloActualizarHorario, "HH:mm") & "'"
                        strCodH &= " AND DiaDeSemana = " & intDiaSemana

                        varHorario = HorariosDiaTrabalho(strCodH, CodHorarioActualP1)
                        ' HorariosDiaTrabalho returns an Integer held here as text; only a
                        ' positive code replaces what the entry search found.
                        If CDbl(varHorario) > 0 Then
                            CodHorarioNew = CLng(varHorario)
                        End If


                    End If

                End If


                If CodHorarioNew > 0 Then

                    ' Turno and Alterar are False, so the code goes to the Horario column from
                    ' this day, and the carried code becomes the current schedule for the
                    ' employee's later rows.
                    NovoEmp = InserirNovoHorarioEmpregado(rsEmpregados.Rows(i).Item("NumeroEmpregado"), dtT1, CodHorarioNew, False, False, Justificacao, 0, 0, "", 0)
                    CodHorarioConsumido = CodHorarioNew


                End If

            End If

        Next


        rsEmpregados.Clear()

        HorarioEmpregadoEliminarDuplicados(0, dtDataInicio)

        ' This runs after the assignments because the loop reads DiasProcEmpregado.Horario.
        ' Clearing schedule and cost centre for every employee flagged Processar in the employee
        ' range leaves those days to be reprocessed.
        sSql = "Select Pessoal.NumeroEmpregado From Pessoal Where Pessoal.Processar<>0" & IIf(lngEmpregadoIni > 0, " And Pessoal.NumeroEmpregado>=" & lngEmpregadoIni & " And Pessoal.NumeroEmpregado<=" & lngEmpregadoFim, "")
        Erro = 6

        rsTemp = LigacaoFastOLEDB.FastExecReader(sSql)

        Erro = 7
        For i = 0 To rsTemp.Rows.Count - 1
            ' Each flagged employee gets one UPDATE over the whole date range, whether or not a
            ' schedule was assigned to them.
            LigacaoFastOLEDB.FastExecNonQuery("UPDATE DiasProcEmpregado SET DiasProcEmpregado.Horario = Null, DiasProcEmpregado.CentroCusto = Null Where DiasProcEmpregado.Inicio >= '" & Format(dtDataInicio, "yyyy-MM-dd") & "' And DiasProcEmpregado.Inicio <= '" & Format(dtDataFim, "yyyy-MM-dd") & "'" & " And DiasProcEmpregado.NumeroEmpregado=" & rsTemp.Rows(i).Item("NumeroEmpregado"))
        Next
        rsTemp.Clear()


        ActualizarHorarioEmpregados3 = True

        Exit Function

' Reached on any runtime error; the result stays False and the log names the function with the
' Erro stage.
TrataErro:

        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & "  ActualizarHorariosEmpregados() Linha:" & Erro & " " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

    End Function


    ''' <summary>
    ''' Returns the first matching schedule code in the order the query yields rows, or 0 on no
    ''' match, on error, or when lngHorarioActual is among the matches. The filter text is appended
    ''' as is and must be a valid SQL condition.
    ''' </summary>
    Public Function HorariosDiaTrabalho(ByVal strFiltro As String, ByVal lngHorarioActual As Long) As Integer

        'Efectua pesquisa de um horário que se encaixe nas datas dos periodos e horas de trabalho
        Dim strQuery As String
        Dim rsHorarios As New DataTable

        On Error GoTo TrataErro

        HorariosDiaTrabalho = 0

        strQuery = "SELECT Horarios.Horario, Horarios.TipoHorario, HorariosPeriodos.TipoPeriodo, HorariosPeriodos.DiaDeSemana, HorariosPeriodos.HoraInicio, HorariosPeriodos.HoraFim, IntervaloActualizarHorario"
        strQuery &= " FROM Horarios INNER JOIN HorariosPeriodos ON Horarios.Horario = HorariosPeriodos.Horario"

        'Seleccionar apenas registos com o campo "IntervaloActualizarHorario" preenchido
        strQuery = strQuery & " WHERE HorariosPeriodos.TipoPeriodo = 1" & " And  Not IntervaloActualizarHorario Is Null" & IIf(strFiltro = "", "", " And " & strFiltro)
        Dim limite As Integer

        rsHorarios = LigacaoFastOLEDB.FastExecReader(strQuery)

        limite = 0

        If rsHorarios.Rows.Count > 0 Then
            ' Every row is scanned because a schedule can have several type-1 periods; one row for
            ' the current schedule is enough to return 0.
            HorariosDiaTrabalho = rsHorarios.Rows(0).Item("Horario")
            If lngHorarioActual > 0 Then
                While limite <= rsHorarios.Rows.Count - 1
                    If rsHorarios.Rows(limite).Item("Horario") = lngHorarioActual Then
                        HorariosDiaTrabalho = 0
                    End If
                    limite += 1
                End While
            End If
        End If

        rsHorarios.Clear()

        Exit Function

TrataErro:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " HorariosDiaTrabalho() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Function


    ''' <summary>
    ''' Writes a schedule assignment in force from dtData and returns True only when the executed
    ''' statement returns a positive count; an existing row with RegistadoPor set stays unchanged
    ''' and gives False.
    ''' </summary>
    Public Function InserirNovoHorarioEmpregado(ByVal lngNumeroEmpregado As Long, ByVal dtData As Date, ByVal codHorario As Integer, ByVal Turno As Boolean, ByVal Alterar As Boolean, ByVal Justificacao As Byte, ByVal intEmissor As Integer, ByVal lngOrdemTrabalho As Long, ByVal strOficina As String, ByVal empSuplente As Long) As Boolean

        Dim rsHorarioEmpregado As New DataTable
        Dim strCampoHorario As String, sSql As String, strCampos As String, StrSqlV As String
        Dim Resp As Long

        On Error GoTo TrataErro

        strCampoHorario = ""
        ' Matching is by exact DataVigor on the day, so one row per employee and effective date is
        ' expected.
        sSql = "Select NumeroEmpregado, DataVigor, Horario, Turno, Justificacao, RegistadoPor From HorarioEmpregado Where NumeroEmpregado=" & lngNumeroEmpregado & " And DataVigor='" & Format(dtData, "yyyy-MM-dd") & "'"
        rsHorarioEmpregado = LigacaoFastOLEDB.FastExecReader(sSql)
        If rsHorarioEmpregado.Rows.Count > 0 Then

            If IsDBNull(rsHorarioEmpregado.Rows(0).Item("RegistadoPor")) Then
                ' The code goes to Turno only when Turno is asked for without Alterar; otherwise a
                ' nonzero code goes to Horario, and a code of 0 updates only Justificacao.
                If Not Alterar And Turno And codHorario <> 0 Then
                    strCampoHorario = "Turno"
                Else
                    If codHorario <> 0 Then
                        strCampoHorario = "Horario"
                    End If
                End If

                StrSqlV = "Update HorarioEmpregado Set "
                If strCampoHorario <> "" Then
                    StrSqlV = StrSqlV & strCampoHorario & "=" & codHorario & ", Justificacao=" & Justificacao
                Else
                    StrSqlV = StrSqlV & " Justificacao=" & Justificacao
                End If
                StrSqlV = StrSqlV & " Where NumeroEmpregado=" & lngNumeroEmpregado & " And DataVigor='" & Format(dtData, "yyyy-MM-dd HH:mm:ss") & "'"

                Resp = LigacaoFastOLEDB.FastExecNonQuery(StrSqlV)
            End If
        Else

            strCampos = "NumeroEmpregado, Data, DataVigor"
            ' Values follow the column list order: number, the date as Data, and the date with
            ' hours and minutes as DataVigor.
            sSql = lngNumeroEmpregado & ", '" & Format(dtData, "yyyy-MM-dd") & "', '" & Format(dtData, "yyyy-MM-dd HH:mm") & "'"
            ' The three work-order columns are added together, only when lngOrdemTrabalho is above
            ' zero; quotes in strOficina are doubled for the SQL literal.
            If lngOrdemTrabalho > 0 Then
                strCampos &= ", Emissor, OrdemTrabalho, Oficina"
                sSql &= ", " & intEmissor & ", " & lngOrdemTrabalho & ", '" & Replace(strOficina, "'", "''") & "'"
            End If
            If empSuplente > 0 Then
                strCampos &= ", EmpregadoSuplente"
            End If
            If empSuplente > 0 Then
                sSql &= ", " & empSuplente
            End If

            ' Same column choice as for updates; with a code of 0 the row is inserted without a
            ' schedule.
            If Not Alterar And Turno And codHorario <> 0 Then
                strCampoHorario = "Turno"
            Else
                If codHorario <> 0 Then
                    strCampoHorario = "Horario"
                End If
            End If

            'Campo e sql relativo ao novo horario
            If strCampoHorario <> "" Then
                strCampos &= ", " & strCampoHorario
            End If
            If strCampoHorario <> "" Then
                sSql &= ", " & codHorario
            End If

            'Campo e sql relativo à justificação
            strCampos &= ", Justificacao"
            sSql &= ", " & Justificacao

            'A linha é registada como activa
            strCampos &= ", Activo"
            sSql &= ", -1"

            StrSqlV = "Insert Into HorarioEmpregado(" & strCampos & ") Values(" & sSql & ")"

            Resp = LigacaoFastOLEDB.FastExecNonQuery(StrSqlV)
        End If

        rsHorarioEmpregado.Clear()

        InserirNovoHorarioEmpregado = Resp > 0

        Exit Function

TrataErro:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " InserirNovoHorarioEmpregado() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Function


End Module
