' Reassigns employee work schedules from their actual clock punches, over a date range and an
' optional employee-number range. ActualizarHorarioEmpregados reads entry punches and then exit
' punches and rounds each one. Where a punch no longer matches the assigned schedule, it asks
' HorariosDiaTrabalho for a work-period schedule that starts (entry pass) or ends (exit pass) at
' or near the punch, on the same weekday and with the same update interval. Each match is written
' through InserirNovoHorarioEmpregado, which updates or inserts that day's HorarioEmpregado row.
' Afterwards duplicates are removed and each processable employee's per-day schedule and cost
' centre are cleared. All three methods report errors by appending to ErrosWS.txt when
' Principal.MsgOk is 0, or by showing a message box otherwise.
Imports System, System.IO
Imports System.Windows.Forms
Imports System.Data
Imports System.Array
Imports System.Math
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.FuncoesWeb
Imports WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB

Partial Module Processamento

    ''' <summary>
    ''' Returns True only when every step completes. If any step raises, TrataErro logs it and the
    ''' function ends without setting a value, so it returns False. blnRepetir is only ever set to
    ''' False here. An lngEmpregadoIni of zero or less means all employees.
    ''' </summary>
    Public Function ActualizarHorarioEmpregados(ByRef blnRepetir As Boolean, ByVal Justificacao As Byte, ByVal lngEmpregadoIni As Long, ByVal lngEmpregadoFim As Long, ByVal dtDataInicio As Date, ByVal dtDataFim As Date) As Boolean
        Dim dtTabela As New DataTable
        Dim dtDataAct As Date
        Dim dtPontoActualizarAux As Date
        Dim dtHoraFinalJornada As Date
        Dim dtPontoActualizar As Date

        Dim intNumFunc As Long
        Dim strCmd As String

        Dim numHorario As Integer

        Dim lngNumeroEmpregado As Long

        Dim strFiltro As String = ""
        Dim intEmpregadoFiltro As String = ""

        '0	Não Actualizar
        '1	Entrada (ao relógio) se hora de entrada não for entre (IntervaloActualizarHorarioCalendario)
        '2	Saída   (do relógio) se hora de saída não for entre (IntervaloActualizarHorarioCalendario)
        '3   Não arredondar
        On Error GoTo TrataErro

        Dim result As Boolean

        ' With an empty filter HorariosDiaTrabalho returns non-zero if any work period has an
        ' update interval. When none does, a warning is logged or shown, unless Justificacao is 2,
        ' but processing still continues.
        If HorariosDiaTrabalho("") = 0 Then
            If Justificacao <> 2 Then
                If Principal.MsgOk = 0 Then
                    GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " ActualizarHorariosEmpregados() É necessário Indicar nos horários o Intervalo de tempo para actualização de horários.")
                Else
                    MsgBox("É necessário Indicar nos horários o Intervalo de tempo para actualização de horários.")
                End If
            End If
        End If

        strCmd = ""


        dtDataAct = Now
        blnRepetir = False

        Dim intErro As Int32

        ' Dates are embedded as 'yyyy-MM-dd' text, and both ends are inclusive.
        strFiltro = "qryPontosEntrada.Data>='" & Format(dtDataInicio, "yyyy-MM-dd") & "' And qryPontosEntrada.Data<='" & Format(dtDataFim, "yyyy-MM-dd") & "'"

        ' The employee range is added only when a positive start is given. lngEmpregadoFim is used
        ' as given and is never checked against the start.
        If lngEmpregadoIni > 0 Then
            intEmpregadoFiltro = "qryPontosEntrada.NumeroEmpregado>=" & lngEmpregadoIni & " And qryPontosEntrada.NumeroEmpregado<=" & lngEmpregadoFim
        End If

        ' Selects entry punches whose scheduled entry and punch are both present and whose update
        ' type is 0, which marks them as entry-driven. The exit pass below uses type 1.
        strCmd = "SELECT qryPontosEntrada.NumeroEmpregado, qryPontosEntrada.Data, qryPontosEntrada.TipoHorario, qryPontosEntrada.Horario, qryPontosEntrada.HorarioEntrada, qryPontosEntrada.Ponto As PontoEntrada," & _
                 " qryPontosEntrada.IntervaloActualizarHorario" & _
                 " FROM qryPontosEntrada" & _
                 " WHERE Not qryPontosEntrada.HorarioEntrada Is Null And Not qryPontosEntrada.Ponto Is Null And qryPontosEntrada.TipoActualizacaoHorario=0 And " & strFiltro & _
                 IIf(intEmpregadoFiltro <> "", " And ", "") & intEmpregadoFiltro

        ' intErro records how far the method got, so that the error handler's log line shows the
        ' last step reached.
        intErro = 2

        dtTabela = FastExecReader(strCmd)
        intErro = 3
        intNumFunc = 0
        If dtTabela.Rows.Count > 0 Then
            dtDataAct = dtTabela.Rows(0).Item("Data")
        End If
        For I = 0 To dtTabela.Rows.Count - 1

            lngNumeroEmpregado = dtTabela.Rows(I).Item("NumeroEmpregado")

            dtPontoActualizar = dtTabela.Rows(I).Item("PontoEntrada")

            ' A punch at exactly 00:00:59 is moved one hour later before any rounding is applied.
            If Format(dtTabela.Rows(I).Item("PontoEntrada"), "HH:mm:ss") = "00:00:59" Then
                dtPontoActualizar = DateAdd(DateInterval.Hour, 1, dtTabela.Rows(I).Item("PontoEntrada"))
            End If

            'taxas extra
            dtPontoActualizar = Format(dtPontoActualizar, "yyyy-MM-dd") & " " & Format(dtPontoActualizar, "HH:mm")
            ' The seconds-free punch is then combined through SomaHoras, with sign -1, with the
            ' extras rounding that Arredonda produces from the raw punch.
            dtPontoActualizar = SomaHoras(dtPontoActualizar, Processamento.Arredonda(dtTabela.Rows(I).Item("PontoEntrada"), dtArredondarExtrasPara, dtArredondarExtrasDepoisDe) _
                                          , -1)

            ' A row is reconsidered when the scheduled entry and the adjusted punch differ in hour
            ' or minute, or when the raw punch is more than two hour boundaries after the
            ' scheduled entry. For example, a 08:00 schedule with an adjusted 08:00 punch on the
            ' same day is skipped.
            If Hour(dtTabela.Rows(I).Item("HorarioEntrada")) <> Hour(dtPontoActualizar) _
               Or Minute(dtTabela.Rows(I).Item("HorarioEntrada")) <> Minute(dtPontoActualizar) _
               Or DateDiff(DateInterval.Hour, dtTabela.Rows(I).Item("HorarioEntrada"), dtTabela.Rows(I).Item("PontoEntrada")) > 2 _
                Then

                ' Builds a search window around the raw punch, from the punch minus the update
                ' interval to the punch plus the update interval.
                dtPontoActualizarAux = SomaHoras(dtTabela.Rows(I).Item("PontoEntrada"), dtTabela.Rows(I).Item("IntervaloActualizarHorario"), -1)

                dtHoraFinalJornada = SomaHoras(dtTabela.Rows(I).Item("PontoEntrada"), dtTabela.Rows(I).Item("IntervaloActualizarHorario"), +1)

                '26/7
                If dtHoraFinalJornada < dtPontoActualizarAux Then
                    dtHoraFinalJornada = DateAdd(DateInterval.Hour, 1, dtHoraFinalJornada)
                End If

                Dim intdiadesemana As Integer
                ' Weekday uses the default first day, so Sunday is 1. This must match how
                ' DiaDeSemana is stored.
                intdiadesemana = Weekday(dtTabela.Rows(I).Item("Data"))

                ' First looks for a schedule that starts exactly at the adjusted punch minute.
                numHorario = Processamento.HorariosDiaTrabalho(" Cast(HoraInicio As Time) = '" & Format(dtPontoActualizar, "HH:mm") & "' AND Cast(IntervaloActualizarHorario As Time) = '" & Format(dtTabela.Rows(I).Item("IntervaloActualizarHorario"), "HH:mm") & "' AND DiaDeSemana = " & intdiadesemana)

                ' When the end hour is lower than the start hour, the window wraps past midnight,
                ' so the two bounds are joined with OR. For example, with bounds 22:30 and 01:30
                ' this matches starts of 22:30 or later, or of 01:30 or earlier. Otherwise the
                ' bounds are joined with AND as an ordinary range.
                If Hour(dtHoraFinalJornada) < Hour(dtPontoActualizarAux) And numHorario = 0 Then
                    numHorario = Processamento.HorariosDiaTrabalho(" (Cast(HoraInicio As Time) >= '" & Format(dtPontoActualizarAux, "HH:mm") & "' OR Cast(HoraInicio As Time) <= '" & Format(dtHoraFinalJornada, "HH:mm") & "') AND Cast(IntervaloActualizarHorario As Time) = '" & Format(dtTabela.Rows(I).Item("IntervaloActualizarHorario"), "HH:mm") & "' AND DiaDeSemana = " & intdiadesemana)
                Else
                    If numHorario = 0 Then
                        numHorario = Processamento.HorariosDiaTrabalho(" (Cast(HoraInicio As Time) >= '" & Format(dtPontoActualizarAux, "HH:mm") & "' AND Cast(HoraInicio As Time) <= '" & Format(dtHoraFinalJornada, "HH:mm") & "') AND Cast(IntervaloActualizarHorario As Time) = '" & Format(dtTabela.Rows(I).Item("IntervaloActualizarHorario"), "HH:mm") & "' AND DiaDeSemana = " & intdiadesemana)
                    End If
                End If
                'It will try to find regular schedule with ArredondarExtrasPara
                If numHorario = 0 And dtArredondarExtrasPara <> #12:00:00 AM# Then
                    numHorario = Processamento.HorariosDiaTrabalho(" Cast(HoraInicio As Time) = '" & Format(dtPontoActualizar, "HH:mm") & "' AND Cast(IntervaloActualizarHorario As Time) = '" & Format(dtTabela.Rows(I).Item("IntervaloActualizarHorario"), "HH:mm") & "' AND DiaDeSemana = " & intdiadesemana)
                End If

                ' Only a found schedule is written. Turno and Alterar keep their defaults, so
                ' InserirNovoHorarioEmpregado writes the Horario column. Its Boolean result is not
                ' used.
                If numHorario > 0 Then
                    lngNumeroEmpregado = dtTabela.Rows(I).Item("NumeroEmpregado")
                    If InserirNovoHorarioEmpregado(dtTabela.Rows(I).Item("NumeroEmpregado"), dtTabela.Rows(I).Item("Data"), numHorario, , , Justificacao) Then
                    End If
                End If

            End If

        Next

        ' The second pass handles exit punches and uses the end time (HoraFim) where the first
        ' pass used the start time.
        dtTabela.Clear()
        'Ver pontos de saída
        dtDataAct = Now
        blnRepetir = False

        strFiltro = "qryPontosSaida.Data>='" & Format(dtDataInicio, "yyyy-MM-dd") & "' And qryPontosSaida.Data<='" & Format(dtDataFim, "yyyy-MM-dd") & "'"

        If lngEmpregadoIni > 0 Then
            intEmpregadoFiltro = "qryPontosSaida.NumeroEmpregado>=" & lngEmpregadoIni & " And qryPontosSaida.NumeroEmpregado<=" & lngEmpregadoFim
        End If

        strCmd = "SELECT qryPontosSaida.NumeroEmpregado, qryPontosSaida.Data, qryPontosSaida.TipoHorario, qryPontosSaida.Horario, qryPontosSaida.HorarioSaida, qryPontosSaida.Ponto As PontoSaida," & _
                 " qryPontosSaida.IntervaloActualizarHorario" & _
                 " FROM qryPontosSaida" & _
                 " WHERE Not qryPontosSaida.HorarioSaida Is Null And Not qryPontosSaida.Ponto Is Null And qryPontosSaida.TipoActualizacaoHorario=1 And " & strFiltro & _
                 IIf(intEmpregadoFiltro <> "", " And ", "") & intEmpregadoFiltro
        intErro = 4
        dtTabela = FastExecReader(strCmd)
        intErro = 5
        intNumFunc = 0
        For I = 0 To dtTabela.Rows.Count - 1

            lngNumeroEmpregado = dtTabela.Rows(I).Item("NumeroEmpregado")

            dtDataAct = dtTabela.Rows(I).Item("Data")
            ' numHorario starts as the currently assigned schedule and is replaced by the lookups
            ' below.
            numHorario = dtTabela.Rows(I).Item("Horario")


            ' The exit punch is rounded twice: first by the row's update interval, then by the
            ' global extras rounding.
            dtPontoActualizar = Arredonda(dtTabela.Rows(I).Item("PontoSaida"), dtTabela.Rows(I).Item("IntervaloActualizarHorario"), dtTabela.Rows(I).Item("IntervaloActualizarHorario"))

            'taxas extra 
            dtPontoActualizar = Arredonda(dtPontoActualizar, dtArredondarExtrasPara, dtArredondarExtrasDepoisDe)

            If Hour(dtTabela.Rows(I).Item("HorarioSaida")) <> Hour(dtPontoActualizar) _
               Or Minute(dtTabela.Rows(I).Item("HorarioSaida")) <> Minute(dtPontoActualizar) _
               Or DateDiff("H", dtTabela.Rows(I).Item("HorarioSaida"), dtTabela.Rows(I).Item("PontoSaida")) > 2 _
               Or dtTabela.Rows(I).Item("horario") <> numHorario Then
                intErro = 6
                ' When the update interval is null, the window collapses to the punch itself, so
                ' only the exact and zero-width searches can match.
                dtPontoActualizarAux = CDate(dtTabela.Rows(I).Item("PontoSaida"))
                dtHoraFinalJornada = CDate(dtTabela.Rows(I).Item("PontoSaida"))

                If Not IsDBNull(dtTabela.Rows(I).Item("IntervaloActualizarHorario")) Then
                    dtPontoActualizarAux = SomaHoras(dtTabela.Rows(I).Item("PontoSaida"), dtTabela.Rows(I).Item("IntervaloActualizarHorario"), -1)
                    dtHoraFinalJornada = SomaHoras(dtTabela.Rows(I).Item("PontoSaida"), dtTabela.Rows(I).Item("IntervaloActualizarHorario"), +1)
                End If


                If dtHoraFinalJornada < dtPontoActualizarAux Then
                    dtHoraFinalJornada = DateAdd(DateInterval.Hour, 1, dtHoraFinalJornada)

                End If
                Dim intdiadesemana As Integer
                ' Here the weekday comes from the row's Data, which was copied into dtDataAct at
                ' the start of the iteration.
                intdiadesemana = Weekday(dtDataAct)

                numHorario = Processamento.HorariosDiaTrabalho(" Cast(HoraFim As Time) = '" & Format(dtPontoActualizar, "HH:mm") & "' AND Cast(IntervaloActualizarHorario As Time) = '" & Format(dtTabela.Rows(I).Item("IntervaloActualizarHorario"), "HH:mm") & "' AND DiaDeSemana = " & intdiadesemana)

                If Hour(dtHoraFinalJornada) < Hour(dtPontoActualizarAux) And numHorario = 0 Then
                    numHorario = Processamento.HorariosDiaTrabalho(" (Cast(HoraFim As Time) >= '" & Format(dtPontoActualizarAux, "HH:mm") & "' OR Cast(HoraFim As Time) <= '" & Format(dtHoraFinalJornada, "HH:mm") & "') AND Cast(IntervaloActualizarHorario As Time) = '" & Format(dtTabela.Rows(I).Item("IntervaloActualizarHorario"), "HH:mm") & "' AND DiaDeSemana = " & intdiadesemana)
                Else
                    If numHorario = 0 Then
                        numHorario = Processamento.HorariosDiaTrabalho(" (Cast(HoraFim As Time) >= '" & Format(dtPontoActualizarAux, "HH:mm") & "' AND Cast(HoraFim As Time) <= '" & Format(dtHoraFinalJornada, "HH:mm") & "') AND Cast(IntervaloActualizarHorario As Time) = '" & Format(dtTabela.Rows(I).Item("IntervaloActualizarHorario"), "HH:mm") & "' AND DiaDeSemana = " & intdiadesemana)
                    End If
                End If
                'It will try to find regular schedule with ArredondarExtrasPara
                If numHorario = 0 And dtArredondarExtrasPara <> #12:00:00 AM# Then
                    numHorario = Processamento.HorariosDiaTrabalho(" Cast(HoraFim As Time) = '" & Format(dtPontoActualizar, "HH:mm") & "' AND Cast(IntervaloActualizarHorario As Time) = '" & Format(dtTabela.Rows(I).Item("IntervaloActualizarHorario"), "HH:mm") & "' AND DiaDeSemana = " & intdiadesemana)
                End If

                If numHorario > 0 Then
                    intErro = 7
                    lngNumeroEmpregado = dtTabela.Rows(I).Item("NumeroEmpregado")

                    If InserirNovoHorarioEmpregado(dtTabela.Rows(I).Item("NumeroEmpregado"), dtDataAct, numHorario, , , Justificacao) Then
                    End If
                End If

            End If

        Next
        dtTabela.Clear()
        ' Removes duplicate HorarioEmpregado entries once both passes have written their rows.
        HorarioEmpregadoEliminarDuplicados(, dtDataInicio)

        '25/08/2010
        strCmd = "Select Pessoal.NumeroEmpregado From Pessoal Where Pessoal.Processar<>0" & IIf(lngEmpregadoIni > 0, " And Pessoal.NumeroEmpregado>=" & lngEmpregadoIni & " And Pessoal.NumeroEmpregado<=" & lngEmpregadoFim, "")
        intErro = 8
        dtTabela = FastExecReader(strCmd)
        intErro = 9
        For I = 0 To dtTabela.Rows.Count - 1
            ' For each listed employee, blanks the stored Horario and CentroCusto of every
            ' DiasProcEmpregado day whose Inicio falls in the range.
            result = FastExecNonQuery("UPDATE DiasProcEmpregado SET DiasProcEmpregado.Horario = Null, DiasProcEmpregado.CentroCusto = Null Where DiasProcEmpregado.Inicio >= '" & Format(dtDataInicio, "yyyy-MM-dd") & "' And DiasProcEmpregado.Inicio <= '" & Format(dtDataFim, "yyyy-MM-dd") & "'" & " And DiasProcEmpregado.NumeroEmpregado=" & dtTabela.Rows(I).Item("NumeroEmpregado"))
        Next

        dtTabela.Clear()
        Return True

' Reached from any runtime error. The log line includes the last intErro marker.
TrataErro:
        If Principal.MsgOk = 0 Then
            GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & "  ActualizarHorariosEmpregados() Linha:" & intErro & " " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Function


    ''' <summary>
    ''' Returns the Horario of the first row matching the optional extra filter, or 0 when there is
    ''' no match or the query fails. Only work periods (TipoPeriodo = 1) with a non-null update
    ''' interval are considered. The query has no ORDER BY, so with several matches the one returned
    ''' is whichever row the database gives first.
    ''' </summary>
    Public Function HorariosDiaTrabalho(strFiltro As String) As Integer
        Dim dtTabela As New DataTable
        Dim strCmd As String = ""
        On Error GoTo TrataErro
        ' Preset to 0 so that both the no-row path and the error path return 0.
        HorariosDiaTrabalho = 0
        strCmd = "SELECT Horarios.Horario, Horarios.TipoHorario, HorariosPeriodos.TipoPeriodo, HorariosPeriodos.DiaDeSemana, HorariosPeriodos.HoraInicio, HorariosPeriodos.HoraFim, IntervaloActualizarHorario FROM Horarios INNER JOIN HorariosPeriodos ON Horarios.Horario = HorariosPeriodos.Horario WHERE HorariosPeriodos.TipoPeriodo = 1 And  Not IntervaloActualizarHorario Is Null" & IIf(strFiltro = "", "", " And " & strFiltro)
        dtTabela = FastExecReader(strCmd)
        If dtTabela.Rows.Count > 0 Then
            Return dtTabela.Rows(0).Item("Horario")
        End If
        dtTabela.Clear()

        Exit Function
TrataErro:
        If Principal.MsgOk = 0 Then
            GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " HorariosDiaTrabalho() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Function


    ''' <summary>
    ''' Writes the schedule assigned to an employee for one date. If a row already exists for that
    ''' date, it is updated, but only when RegistadoPor is null. If no row exists, a new active row
    ''' is inserted. Returns True unless an error occurs. An existing row with RegistadoPor set is
    ''' left unchanged and still returns True.
    ''' </summary>
    Public Function InserirNovoHorarioEmpregado(ByVal lngNumeroEmpregado As Long, ByVal Data As Date, ByVal codHorario As Integer, Optional ByVal Turno As Boolean = False, Optional ByVal Alterar As Boolean = False, Optional ByVal Justificacao As Byte = Nothing, Optional intEmissor As Integer = Nothing, Optional lngOrdemTrabalho As Long = Nothing, Optional strOficina As String = Nothing, Optional ByVal empSuplente As Long = Nothing) As Boolean

        Dim rsTabela As New DataTable
        Dim flds As String
        Dim valores As String
        Dim strCmd As String
        Dim strCampoHorario As String
        strCampoHorario = ""
        Dim lngRes As Long

        On Error GoTo TrataErr:

        ' Looks up the row by date only, while the UPDATE below matches DataVigor including the
        ' time of Data.
        strCmd = "Select NumeroEmpregado, DataVigor, Horario, Turno, Justificacao, RegistadoPor From HorarioEmpregado" & " Where NumeroEmpregado=" & lngNumeroEmpregado & " And DataVigor='" & Format(Data, "yyyy-MM-dd") & "'"
        rsTabela = FastExecReader(strCmd)
        If rsTabela.Rows.Count > 0 Then
            If IsDBNull(rsTabela.Rows(0).Item("RegistadoPor")) Then
                ' Chooses the column to write. With Turno True, Alterar False and codHorario 5, it
                ' writes Turno=5. With Alterar True it writes Horario=5. With codHorario 0 only
                ' Justificacao is written.
                If Not Alterar And Turno And codHorario <> 0 Then
                    strCampoHorario = "Turno"
                Else
                    If codHorario <> 0 Then
                        strCampoHorario = "Horario"
                    End If
                End If
                strCmd = "Update HorarioEmpregado Set "
                If strCampoHorario <> "" Then
                    strCmd = strCmd & strCampoHorario & "=" & codHorario & ", Justificacao=" & Justificacao
                Else
                    strCmd = strCmd & " Justificacao=" & Justificacao
                End If
                strCmd = strCmd & " Where NumeroEmpregado=" & lngNumeroEmpregado & " And DataVigor='" & Format(Data, "yyyy-MM-dd HH:mm:ss") & "'"
                lngRes = fastExecNonQuery(strCmd)
            End If
        Else
            flds = "NumeroEmpregado, DataVigor"
            valores = lngNumeroEmpregado & ", '" & Format(Data, "yyyy-MM-dd HH:mm") & "'"
            ' Work-order fields are added only when an order number is positive. Quotes in Oficina
            ' are doubled so the text stays one SQL literal.
            If lngOrdemTrabalho > 0 Then
                flds = flds & ", Emissor, OrdemTrabalho, Oficina"
                valores = valores & ", " & intEmissor & ", " & lngOrdemTrabalho & ", '" & Replace(strOficina, "'", "''") & "'"
            End If
            ' The substitute employee column and its value are appended only when empSuplente is
            ' positive, which keeps the column list and the value list aligned.
            If empSuplente > 0 Then
                flds = flds & ", EmpregadoSuplente"
            End If
            If empSuplente > 0 Then
                valores = valores & ", " & empSuplente
            End If
            If Not Alterar And Turno And codHorario <> 0 Then
                strCampoHorario = "Turno"
            Else
                If codHorario <> 0 Then
                    strCampoHorario = "Horario"
                End If
            End If
            If strCampoHorario <> "" Then
                flds = flds & ", " & strCampoHorario
            End If
            If strCampoHorario <> "" Then
                valores = valores & ", " & codHorario
            End If
            ' Justificacao is always written. When it is omitted it defaults to 0.
            flds = flds & ", Justificacao"
            valores = valores & ", " & Justificacao
            flds = flds & ", Activo"
            ' Activo is set to -1, the value of True in Visual Basic.
            valores = valores & ", -1"
            strCmd = "Insert Into HorarioEmpregado(" & flds & ") Values(" & valores & ")"
            lngRes = fastExecNonQuery(strCmd)
        End If

        rsTabela.Clear()
        Return True

' On any error the method logs or shows the message and returns False.
TrataErr:
        If Principal.MsgOk = 0 Then
            GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " InserirNovoHorarioEmpregado() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Return False
    End Function


End Module
