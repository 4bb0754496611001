' Works out how many hours an employee spent on jobs between two clock times, takes away
' interruption and lunch time, and optionally rounds the result. It also fills in job assignments:
' it creates job records from clock punches and stamps jobs onto absence and extra-hour rows.
' CalcHorasObras gets the interruption from CalcPeriodoInterrompido and subtracts it from the span
' between the start and end times. PeriodoInterrompido pairs punches into gaps and weighs each gap
' against a minimum lunch through DescontaAlmocoMinimo. All of these share module-level settings
' such as blnArredondamentoParcialObras, blnArredondarExtrasObras, dtArredondarExtrasPara and
' MsgOk. Every query runs through LigacaoFastOLEDB, and errors go to ErrosWS.txt when MsgOk is
' False, or to a message box otherwise.
Imports System.Data.OleDb
Imports WelnoLia.LordaVex.FuncoesWeb
Imports WelnoLia.LordaVex.DAL.OLEDB
Imports System.math

Partial Module ProcessamentoObras

    '****************************************************************************************
    'Função retorna em CalcHorasObras as horas a preencher quando interioromente ao período de
    'trabalho não existir obra
    '****************************************************************************************
    Public Function CalcHorasObras(ByVal NumeroEmpregado As Object, ByVal DataInicio As Object, ByVal DataFim As Object, ByVal CodigoExtra As Object, ByVal ArredondarExtrasPara As Date, ByVal ArredondarExtrasDepoisDe As Date, _
    ByVal dtDataIniOriginal As Date, ByVal dtDataFimOriginal As Date, ByRef dtNumHoras As Date, ByVal blnArredondarEntradaSaidaDia As Boolean) As Date

        Dim dtHoras, dtHorasSoma As Date
        Dim rsTabelaExtras As New DataTable
        Dim tmpSql, PedidoSQL As String
        Dim dtHoraAcerto As Date

        On Error GoTo TrataErro

        ' A null step code becomes 0, which skips the step lookup below and also turns off the
        ' extras rounding near the end.
        If IsDBNull(CodigoExtra) Then
            CodigoExtra = 0
        End If

        ' When a step code is given and no rounding unit was passed in, the unit and threshold are
        ' read from EspecialidadesEscaloes for that step; only non-null columns overwrite the
        ' parameters.
        If (CodigoExtra > 0) And (ArredondarExtrasPara = #00:00:00#) Then
            tmpSql = "Select EspecialidadesEscaloes.ArredondarPara, EspecialidadesEscaloes.ArredondarDepoisDe From EspecialidadesEscaloes Where Escalao=" & CodigoExtra

            rsTabelaExtras = LigacaoFastOLEDB.FastExecReader(tmpSql)
            If rsTabelaExtras.Rows.Count <> 0 Then
                If Not IsDBNull(rsTabelaExtras.Rows(0).Item("ArredondarPara")) Then
                    ArredondarExtrasPara = rsTabelaExtras.Rows(0).Item("ArredondarPara")
                End If

                If Not IsDBNull(rsTabelaExtras.Rows(0).Item("ArredondarDepoisDe")) Then
                    ArredondarExtrasDepoisDe = rsTabelaExtras.Rows(0).Item("ArredondarDepoisDe")
                End If
            End If
            rsTabelaExtras.Clear()

        End If

        Dim intCodigoExtra As Integer
        Dim lngEmpregado As Long
        Dim dtHoraFinalOriginal, dtHoraFinal As Date

        ' Both times are required; if either is null, the function returns midnight, meaning zero
        ' hours.
        If Not IsDBNull(DataInicio) And Not IsDBNull(DataFim) Then
            lngEmpregado = CLng(NumeroEmpregado)
            dtHoraFinalOriginal = DataInicio
            dtHoraFinal = DataFim

            ' The interruption is computed only when LerHorarioEmpregadoData returns True for this
            ' employee and start time and partial rounding is off; otherwise dtHoraAcerto stays at
            ' 00:00 and nothing is subtracted.
            If LerHorarioEmpregadoData(lngEmpregado, dtHoraFinalOriginal, "ExportarInicioFimDiaPonto", #00:00:00#) Then
                If blnArredondamentoParcialObras = False Then
                    intCodigoExtra = CInt(CodigoExtra)

                    dtHoraAcerto = CalcPeriodoInterrompido(lngEmpregado, dtHoraFinalOriginal, dtHoraFinal, intCodigoExtra)
                End If
            End If

            ' Entry rounding is applied only when the start is the employee's first punch; exit
            ' rounding is applied only when the end equals the last punch that UltimaHoraPonto
            ' returns.
            If blnArredondarEntradaSaidaDia = True Then
                If PrimeiraHoraPonto(lngEmpregado, dtHoraFinalOriginal) Then
                    Call ArredondaHoraEntrada(dtHoraFinalOriginal, #00:00:00#, dtArredondarExtrasPara, dtArredondarExtrasDepoisDe, blnArredondarEntradaSaidaDia, 0)
                End If
                If dtHoraFinal = UltimaHoraPonto(lngEmpregado, dtHoraFinal) Then
                    Call ArredondaHoraSaida(dtHoraFinal, #00:00:00#, dtArredondarExtrasPara, dtArredondarExtrasDepoisDe, blnArredondarEntradaSaidaDia, 0)
                End If
            End If

            ' SomaHoras with -1 gives the difference: (end − start) − interruption. For example,
            ' 08:00 to 17:30 with a 01:00 interruption gives 08:30. Formatting as HH:mm keeps only
            ' the time of day.
            dtHorasSoma = Format(SomaHoras(SomaHoras(dtHoraFinal, dtHoraFinalOriginal, -1), dtHoraAcerto, -1), "HH:mm")
            ' dtNumHoras is filled only when an original end time is given, using the original
            ' unrounded times and the same interruption.
            If dtDataFimOriginal <> #00:00:00# Then
                dtNumHoras = Format(SomaHoras(SomaHoras(dtDataFimOriginal, dtDataIniOriginal, -1), dtHoraAcerto, -1), "HH:mm")
            End If
            ' Rounding needs the extras flag, a module-level unit above zero and a step code. It
            ' is skipped when the minutes already match the unit's minutes. With a 00:30 unit,
            ' 07:30 is returned as it is, while 07:45 goes to Arredonda.
            If blnArredondarExtrasObras And dtArredondarExtrasPara > #00:00:00# And CodigoExtra > 0 Then
                If Minute(dtHorasSoma) <> Minute(dtArredondarExtrasPara) Then
                    CalcHorasObras = Arredonda(dtHorasSoma, dtArredondarExtrasPara, dtArredondarExtrasDepoisDe)
                    Exit Function
                End If
            End If

        Else
            CalcHorasObras = Format(#00:00:00#, "HH:mm")
            Exit Function
        End If

        CalcHorasObras = dtHorasSoma
        Exit Function

' On error the function returns whatever dtHorasSoma holds, which is 00:00 if the failure came
' before the subtraction.
TrataErro:
        If MsgOk = False Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " CalcHorasObras() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        CalcHorasObras = dtHorasSoma
    End Function

    '*****************************************************************************************
    'Função obtém o tempo a abater caso o período de interrupção seja superior a hora de almoço
    '*****************************************************************************************
    Public Function CalcPeriodoInterrompido(ByVal lngNumeroEmpregado As Long, ByVal DataInicio As Date, ByVal DataFim As Date, ByVal intCodigoExtra As Integer) As Date
        Dim dtInicio, dtFim As Date

        On Error GoTo TrataErro

        ' The result starts at zero, so a False from PeriodoInterrompido_Old or an error both
        ' yield no interruption.
        CalcPeriodoInterrompido = #00:00:00#

        ' dtFim and dtInicio are passed in that order; after the call, the interruption is taken
        ' as the SomaHoras difference of dtInicio and dtFim.
        If PeriodoInterrompido_Old(lngNumeroEmpregado, DataInicio, DataFim, dtFim, dtInicio) = True Then
            CalcPeriodoInterrompido = SomaHoras(dtInicio, dtFim, -1)
            Exit Function
        End If

        Exit Function
TrataErro:
        If MsgOk = False Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " CalcPeriodoInterrompido() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

    End Function

    '************************************************************************
    'Indica se o empregado possui períodos de ausências(pausa/interrupção)
    '************************************************************************
    Public Function PeriodoInterrompido(ByVal lngNumeroEmpregado As Long, ByVal dtDataInicio As Date, ByVal dtDataFim As Date, ByVal dtInicio As Date, ByVal dtFim As Date, ByVal dtAusenciaTotal As Date) As Boolean
        Dim rsDados As New DataTable
        Dim TmpSql As String = ""
        ' Each row describes one gap. Column 0 is the start of the work window before the gap, 1
        ' is where the absence starts, 2 is where it ends, and 3 is the next punch. Row 0 is never
        ' read, because the second pass starts at 1, so at most 30 gaps fit before an index error
        ' sends control to the handler.
        Dim dtAcertos(30, 4) As Date
        Dim h, g, intCont As Integer
        Dim lHorarioAutomatico, blnRet As Boolean
        Dim dtHoraAusInicio, dtHoraAusFim, dtHoraAnterior As Date
        Dim i As Integer

        On Error GoTo TrataErro

        blnRet = False
        ' Only non-cancelled punches strictly inside the period are read, ordered by time. The
        ' first punch inside the period is therefore an exit and the next one a return.
        TmpSql = " SELECT Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHoraHorario " & _
                    "FROM Ponto WHERE Ponto.Anulado=0 And Ponto.NumeroEmpregado = " & Str(lngNumeroEmpregado) & " And Ponto.DataHoraHorario > '" & Format(dtDataInicio, "yyyy-MM-dd HH:mm") & "' And Ponto.DataHoraHorario < '" & Format(dtDataFim, "yyyy-MM-dd HH:mm") & "' " & _
                    "ORDER BY Ponto.NumeroEmpregado, Ponto.DataHoraHorario"

        rsDados = LigacaoFastOLEDB.FastExecReader(TmpSql)

        dtHoraAnterior = dtDataInicio
        lHorarioAutomatico = True

        h = 1
        g = 0
        ' With no punches inside the period, the whole span is checked once for a minimum lunch.
        ' If one applies, the function returns True without the gap pass.
        If rsDados.Rows.Count = 0 Then
            If blnDescontarAlmocoMinimoObras Or blnArredondamentoParcialObras = False Then
                If DescontaAlmocoMinimo(lngNumeroEmpregado, dtDataInicio, dtDataFim, lHorarioAutomatico, dtInicio, dtFim, blnDescontarAlmocoMinimoObras) Then
                    dtAusenciaTotal = SomaHoras(dtFim, dtInicio, -1)
                    PeriodoInterrompido = True
                    Exit Function
                End If
            End If
        End If

        For i = 0 To rsDados.Rows.Count() - 1
            ' h counts punches from 1, so an even h is a return punch. The previous punch
            ' (dtHoraAnterior) is the exit, and dtHoraAusInicio is the punch before that, or the
            ' period start.
            If h > 1 And (h Mod 2) = 0 Then
                g += 1

                dtInicio = #00:00:00#
                dtFim = #00:00:00#

                ' The work stretch before the exit is checked first. If a lunch falls in it, that
                ' lunch is recorded as its own gap, and the window start moves past the lunch end.
                If DescontaAlmocoMinimo(lngNumeroEmpregado, dtHoraAusInicio, dtHoraAnterior, lHorarioAutomatico, dtInicio, dtFim, blnDescontarAlmocoMinimoObras) Then
                    dtAcertos(g, 0) = dtHoraAusInicio
                    dtAcertos(g, 1) = dtInicio
                    dtAcertos(g, 2) = dtFim

                    If i + 1 < rsDados.Rows.Count() Then
                        dtAcertos(g, 3) = rsDados.Rows(i + 1).Item("DataHoraHorario")
                    End If

                    g += 1

                    If dtFim > dtHoraAusInicio Then
                        dtHoraAusInicio = dtFim
                    End If
                End If

                ' Example: period from 08:00 with punches at 12:00 and 13:00. At the 13:00 punch,
                ' the row becomes window 08:00, absence 12:00 to 13:00, with no next punch.
                dtAcertos(g, 0) = dtHoraAusInicio
                dtAcertos(g, 1) = dtHoraAnterior
                dtAcertos(g, 2) = rsDados.Rows(i).Item("DataHoraHorario")

                If i + 1 < rsDados.Rows.Count() Then
                    dtAcertos(g, 3) = rsDados.Rows(i + 1).Item("DataHoraHorario")
                End If

                ' When no lunch was found before the exit, the stretch from this return to the
                ' next punch is checked. A lunch found there is added as a further gap that starts
                ' at the return.
                If dtInicio = #00:00:00# Then
                    If DescontaAlmocoMinimo(lngNumeroEmpregado, dtAcertos(g, 2), dtAcertos(g, 3), lHorarioAutomatico, dtInicio, dtFim, blnDescontarAlmocoMinimoObras) Then
                        g += 1

                        dtAcertos(g, 0) = dtAcertos(g - 1, 2)
                        dtAcertos(g, 1) = dtInicio
                        dtAcertos(g, 2) = dtFim

                        If i + 1 < rsDados.Rows.Count() Then
                            dtAcertos(g, 3) = rsDados.Rows(i + 1).Item("DataHoraHorario")
                        End If

                        If dtFim > dtHoraAusInicio Then
                            dtHoraAusInicio = dtFim
                        End If
                    End If
                End If
            End If

            ' Saves the previous punch as the next window start before dtHoraAnterior moves on.
            dtHoraAusInicio = dtHoraAnterior

            ' If a deducted lunch ends after the current punch, the lunch end becomes the
            ' reference time, and the time is flagged as automatic.
            If dtFim > rsDados.Rows(i).Item("DataHoraHorario") Then
                dtHoraAnterior = dtFim
                lHorarioAutomatico = True
            Else
                dtHoraAnterior = rsDados.Rows(i).Item("DataHoraHorario")
                lHorarioAutomatico = False
            End If
            h += 1
        Next i
        rsDados.Clear()

        lHorarioAutomatico = False
        ' For each recorded gap, a lunch found within its window under
        ' blnAnularTempoDuranteRefeicao counts as the larger of the real gap and the lunch. A
        ' 12:00 to 12:30 gap with a one-hour lunch adds 01:00; without a lunch, only the real gap
        ' is added.
        For h = 1 To g
            dtInicio = #00:00:00#
            dtFim = #00:00:00#
            dtHoraAusFim = dtAcertos(h, 2)
            dtHoraAusInicio = dtAcertos(h, 1)

            If DescontaAlmocoMinimo(lngNumeroEmpregado, dtAcertos(h, 0), dtAcertos(h, 3), lHorarioAutomatico, dtInicio, dtFim, blnAnularTempoDuranteRefeicao) Then
                dtAusenciaTotal = SomaHoras(dtAusenciaTotal, IIf(SomaHoras(dtHoraAusFim, dtHoraAusInicio, -1) < SomaHoras(dtFim, dtInicio, -1), SomaHoras(dtFim, dtInicio, -1), SomaHoras(dtHoraAusFim, dtHoraAusInicio, -1)), 1)
            Else
                dtAusenciaTotal = SomaHoras(dtAusenciaTotal, SomaHoras(dtHoraAusFim, dtHoraAusInicio, -1), 1)
            End If
        Next h

        ' True when any absence time was added up.
        PeriodoInterrompido = dtAusenciaTotal > #00:00:00#

        Exit Function

TrataErro:
        If MsgOk = False Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " PeriodoInterrompido() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        ' On error the function returns False.
        PeriodoInterrompido = blnRet
    End Function

    '******************************************************************************************
    'Indica a hora de início da primeira obra após encerramento (Interrupção) no almoço
    '******************************************************************************************
    Public Function InicioObraAposAlmoco(ByVal lngNumeroEmpregado As Long, ByVal IniAlmoco As Date, ByVal FimAlmoco As Date) As Date
        Dim rsObra As New DataTable
        Dim TmpSql As String

        On Error GoTo TrataErro

        ' Returns the earliest job start within the inclusive window, or 00:00 when none exists.
        ' The empty handler also leaves 00:00 on error.
        InicioObraAposAlmoco = #00:00:00#

        TmpSql = " SELECT PontoObras.NumeroEmpregado, PontoObras.DataHoraInicio " & _
                "FROM PontoObras WHERE PontoObras.NumeroEmpregado = " & Str(lngNumeroEmpregado) & " And PontoObras.DataHoraInicio >= '" & Format(IniAlmoco, "yyyy-MM-dd HH:mm:ss") & "' And PontoObras.DataHoraInicio <= '" & Format(FimAlmoco, "yyyy-MM-dd HH:mm:ss") & "' " & _
                "ORDER BY PontoObras.DataHoraInicio"

        rsObra = LigacaoFastOLEDB.FastExecReader(TmpSql)

        If rsObra.Rows.Count <> 0 Then
            InicioObraAposAlmoco = rsObra.Rows(0).Item("DataHoraInicio")
        End If
        rsObra.Clear()

        Exit Function
TrataErro:
    End Function

    Public Function InserirPontoObraRelogio(ByVal lngEmpregadoIni As Long, ByVal lngEmpregadoFim As Long, ByVal dtDataInicio As Date, ByVal dtDataFim As Date) As Boolean
        Dim rsPontoObras As New DataTable
        Dim rsObras As New DataTable
        Dim i As Integer
        Dim blnRet As Boolean
        Dim intEmissor As Integer
        Dim lngNumeroEmpregado, lngOrdemTrabalho As Long
        Dim tmpOficina As String
        Dim PedidoSql, tmpSQL As String

        tmpOficina = ""

        On Error GoTo TrataErro

        ' A zero first employee means all employees with a positive number; otherwise the
        ' inclusive range is used.
        If lngEmpregadoIni <> 0 Then
            tmpSQL = " And Ponto.NumeroEmpregado >= " & lngEmpregadoIni & " And Ponto.NumeroEmpregado <= " & lngEmpregadoFim
        Else
            tmpSQL = " And Ponto.NumeroEmpregado > 0"
        End If


        ' For each employee, day and clock that has punches but no job record that day (left join
        ' with a null job), the earliest punch is taken. A day with several clocks gives several
        ' rows.
        PedidoSql = "SELECT " & _
                "Ponto.NumeroEmpregado, Ponto.Data, min(Ponto.DataHoraHorario) AS DataHoraHorario, Ponto.Relogio, PontoObras.Emissor, PontoObras.OrdemTrabalho, PontoObras.Oficina, PontoObras.Fase " & _
                "FROM Ponto LEFT JOIN PontoObras ON (Ponto.NumeroEmpregado = PontoObras.NumeroEmpregado) AND (Ponto.Data = PontoObras.Data) " & _
                "Where Ponto.Anulado=0 And PontoObras.OrdemTrabalho Is Null And Ponto.Data >= '" & Format(dtDataInicio, "yyyy-MM-dd") & "' And Ponto.Data <= '" & Format(dtDataFim, "yyyy-MM-dd") & "'" & tmpSQL & _
                " GROUP BY Ponto.NumeroEmpregado, Ponto.Data, Ponto.Relogio, PontoObras.Emissor, PontoObras.OrdemTrabalho, PontoObras.Oficina, PontoObras.Fase ORDER BY Ponto.NumeroEmpregado, Ponto.Data;"

        rsPontoObras = LigacaoFastOLEDB.FastExecReader(PedidoSql)

        For i = 0 To rsPontoObras.Rows.Count - 1
            ' The job is looked up only when the employee changes, using that row's date and any
            ' of the employee's punches in the range whose clock matches a job. The first match
            ' then applies to all that employee's remaining rows.
            If lngNumeroEmpregado <> rsPontoObras.Rows(i).Item("NumeroEmpregado") Then
                lngNumeroEmpregado = rsPontoObras.Rows(i).Item("NumeroEmpregado")

                PedidoSql = "SELECT Obras.Emissor, Obras.OrdemTrabalho, Obras.Oficina " & _
                    "FROM Ponto, Obras Where Ponto.Relogio = Obras.IdRelogio And " & _
                    "Ponto.Anulado=0 And " & _
                    "'" & Format(rsPontoObras.Rows(i).Item("data"), "yyyy-MM-dd") & _
                    "' >= Obras.DataInicio And '" & _
                    Format(rsPontoObras.Rows(i).Item("data"), "yyyy-MM-dd") & "' <= Obras.DataFim And Ponto.Data >= '" & Format(dtDataInicio, "yyyy-MM-dd") & "' And Ponto.Data <= '" & Format(dtDataFim, "yyyy-MM-dd") & "' And Ponto.NumeroEmpregado = " & lngNumeroEmpregado

                rsObras = LigacaoFastOLEDB.FastExecReader(PedidoSql)

                If rsObras.Rows.Count <> 0 Then
                    intEmissor = rsObras.Rows(0).Item("Emissor")
                    lngOrdemTrabalho = rsObras.Rows(0).Item("OrdemTrabalho")
                    tmpOficina = rsObras.Rows(0).Item("Oficina")
                Else
                    lngOrdemTrabalho = 0
                End If
                rsObras.Clear()
            End If

            ' A job record is created starting at the day's earliest punch only when a job was
            ' found.
            If lngOrdemTrabalho <> 0 Then
                Call InserirNovoRegistoObra(intEmissor, lngOrdemTrabalho, tmpOficina, 0, lngNumeroEmpregado, rsPontoObras.Rows(i).Item("Data"), rsPontoObras.Rows(i).Item("DataHoraHorario"), #00:00:00#, 0, 0, rsPontoObras.Rows(i).Item("DataHoraHorario"), #00:00:00#)
            End If
            lngNumeroEmpregado = rsPontoObras.Rows(i).Item("NumeroEmpregado")
        Next i

        ' Returns True once all rows are handled; an error returns False through blnRet.
        InserirPontoObraRelogio = True

        Exit Function

TrataErro:
        If MsgOk = False Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " InserirPontoObraRelogio() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        InserirPontoObraRelogio = blnRet
    End Function

    Public Function AlterarObraFaltasExtras(ByVal lngEmpregadoIni As Long, ByVal lngEmpregadoFim As Long, ByVal dtDataInicio As Date, ByVal dtDataFim As Date) As Boolean
        Dim rsFaltaExtra As New DataTable
        Dim rsObras As New DataTable
        Dim i, intEmissor As Integer
        Dim lngNumeroEmpregado, lngOrdemTrabalho As Long
        Dim tmpOficina As String
        Dim PedidoSql, tmpSQL, tmpSQL1 As String

        tmpOficina = ""

        On Error GoTo TrataErro

        AlterarObraFaltasExtras = False

        If lngEmpregadoIni <> 0 Then
            tmpSQL = " And HorasEmpregado.NumeroEmpregado >= " & lngEmpregadoIni & " And HorasEmpregado.NumeroEmpregado <= " & lngEmpregadoFim
        Else
            tmpSQL = " And HorasEmpregado.NumeroEmpregado > 0"
        End If

        ' Reads absence and extra-hour rows of types 1 to 3 in the range, each with any job
        ' recorded for the same employee and day. The right join keeps days that have no job.
        PedidoSql = "SELECT " & _
                    "HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.TipoHora, Min(PontoObras.DataHoraInicio) As DataHoraInicio, PontoObras.Emissor, PontoObras.OrdemTrabalho, PontoObras.Oficina, Min(HorasEmpregado.DataInicio) As DataInicio, Min(HorasEmpregado.OrdemTrabalho) As HorasEmpregado_OrdemTrabalho " & _
                    "FROM PontoObras RIGHT JOIN HorasEmpregado ON (PontoObras.Data = HorasEmpregado.Data) AND (PontoObras.NumeroEmpregado = HorasEmpregado.NumeroEmpregado) " & _
                    "Where HorasEmpregado.TipoHora In(1,2,3) And " & _
                    "HorasEmpregado.Data >= '" & Format(dtDataInicio, "yyyy-MM-dd") & "' And " & _
                    "HorasEmpregado.Data <= '" & Format(dtDataFim, "yyyy-MM-dd") & "'" & tmpSQL & _
                    " Group By HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.TipoHora, PontoObras.Emissor, PontoObras.OrdemTrabalho, PontoObras.Oficina"

        rsFaltaExtra = LigacaoFastOLEDB.FastExecReader(PedidoSql)

        i = 0
        ' Seeding the employee number from the first row makes that employee count as "same" on
        ' the first pass, so the fallback lookup can run for it.
        If rsFaltaExtra.Rows.Count <> 0 Then
            lngNumeroEmpregado = rsFaltaExtra.Rows(i).Item("NumeroEmpregado")
        End If
        Do While i < rsFaltaExtra.Rows.Count()
            ' A job recorded on the same day wins. Otherwise the job carries over within the same
            ' employee, and if none is known yet, the latest job on or before the start date is
            ' used. A new employee whose day has no job gets none.
            If Not IsDBNull(rsFaltaExtra.Rows(i).Item("OrdemTrabalho")) Then
                intEmissor = rsFaltaExtra.Rows(i).Item("Emissor")
                lngOrdemTrabalho = rsFaltaExtra.Rows(i).Item("OrdemTrabalho")
                tmpOficina = rsFaltaExtra.Rows(i).Item("Oficina") & ""
            Else
                If lngNumeroEmpregado <> rsFaltaExtra.Rows(i).Item("NumeroEmpregado") Then
                    lngOrdemTrabalho = 0
                Else
                    If lngOrdemTrabalho = 0 Then
                        rsObras = LigacaoFastOLEDB.FastExecReader("Select Top 1 PontoObras.Emissor, PontoObras.OrdemTrabalho, PontoObras.Oficina From PontoObras Where PontoObras.NumeroEmpregado = " & rsFaltaExtra.Rows(i).Item("NumeroEmpregado") & " And  PontoObras.Data <= '" & Format(dtDataInicio, "yyyy-MM-dd") & "'" & " Order By PontoObras.DataHoraInicio Desc ")
                        If rsObras.Rows.Count <> 0 Then
                            intEmissor = rsObras.Rows(0).Item("Emissor")
                            lngOrdemTrabalho = rsObras.Rows(0).Item("OrdemTrabalho")
                            tmpOficina = rsObras.Rows(0).Item("Oficina")
                        End If
                        rsObras.Clear()
                    End If
                End If
            End If

            ' The update runs only when a job is known and the minimum of the row's job numbers is
            ' null. It sets every type 1 to 3 row of that employee and day, doubling quotes in the
            ' workshop name.
            If lngOrdemTrabalho <> 0 And IsDBNull(rsFaltaExtra.Rows(i).Item("HorasEmpregado_OrdemTrabalho")) Then
                tmpSQL1 = "Update HorasEmpregado Set HorasEmpregado.Emissor=" & intEmissor & ", HorasEmpregado.OrdemTrabalho=" & lngOrdemTrabalho & ", HorasEmpregado.Oficina='" & Replace(tmpOficina, "'", "''") & "'" & " Where HorasEmpregado.TipoHora In(1,2,3)" & " And NumeroEmpregado=" & rsFaltaExtra.Rows(i).Item("NumeroEmpregado") & " And Data='" & Format(rsFaltaExtra.Rows(i).Item("Data"), "yyyy-MM-dd") & "'"

                LigacaoFastOLEDB.FastExecNonQuery(tmpSQL1)
            End If
            lngNumeroEmpregado = rsFaltaExtra.Rows(i).Item("NumeroEmpregado")
            i += 1
        Loop

        rsFaltaExtra.Clear()

        ' FaltasSemObra runs for the same range after the stamping, and only if no error occurred
        ' before it.
        FaltasSemObra(lngEmpregadoIni, lngEmpregadoFim, dtDataInicio, dtDataFim)

        AlterarObraFaltasExtras = True

        Exit Function

' The result was set to False at the start, so an error returns False.
TrataErro:
        If MsgOk = False Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " AlterarObraFaltasExtras() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Function

End Module
