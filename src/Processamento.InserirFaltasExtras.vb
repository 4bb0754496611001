' Turns one employee's day of absence, effective and overtime periods into HorasEmpregado records
' by calling InserirHorasEmpregado once per computed amount. Absences are handled first: a full
' day with no punches, or partial absences shaped by the daily minimum, tolerance and nursing
' allowance. Overtime periods follow, trimmed against the scheduled break. Last come the balance
' rows (type 4, from saldos) and the worked-hours row (type 0). Periods arrive as Object arrays
' indexed (row, column); module-level parallel arrays such as intTotaldiaFaltas carry integer
' flags for the same rows, and several indices (indiceFaltas, indiceEfectivo) are shared module
' state.
Imports WelnoLia.Funcoes
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.OLEDB
Imports System.Data.OleDb
Partial Module Processamento

    ''' <summary>
    ''' In the period arrays, columns 1, 2 and 3 hold start, end and duration, and #12:00:00 AM#
    ''' stands for zero or empty throughout. Several loops stop at the first row whose duration is
    ''' zero. The overtime loop runs to indiceExtras. The effective-time loop in the scheduled
    ''' branch runs to the array bound. iiOriginal is set at each stage so that an error logged by
    ''' TrataErro names the stage that failed.
    ''' </summary>
    Sub inserirFaltasExtras(ByVal NumeroEmpregadoActual As Long, ByVal varNumeroEmpregado As Long, ByVal varData As Date, ByVal intTipoHorario As Integer, ByVal lngHorario As Long, ByVal FaltouTodoDia As Boolean, ByVal varMinimoHoras As Date, ByVal totaldiaFaltas As Object, ByVal arrTempoAlmoco As Object, ByVal varArredondarFaltasPara As Date, ByVal varArredondarFaltasDepoisDe As Date, ByVal varLimiteSuperiorTempoFalta As Date, ByVal dtFuncao As Integer, ByVal totaldiaEfectivo As Object, ByVal totaldiaextras As Object, ByVal CodigoExtra As Integer, ByVal varArredondarExtrasPara As Date, ByVal varArredondarExtrasDepoisDe As Date, ByVal varLimiteInferiorTempoExtra As Date, ByVal blnArredondamentoParcial As Boolean, ByVal aTrabalhar As Boolean, ByVal HorasDia As Date, ByVal dtToleranciaDia As Date, ByVal dtToleranciaDiaAmamentacao As Date, ByVal intPeriodoAmamentacao As Integer, ByVal HorasSemanais As Double, ByVal Oficinas As Object, ByVal NumPicagensDia As Integer, ByVal DiaTrabalho As Boolean, ByVal dttempoAlmocodia As Date, ByVal intExtraPeriodoDescanso As Integer, ByVal blnFeriados As Boolean, ByVal lngHorario2 As Long, ByVal lngHorario3 As Long)
        Dim dtTempoAl As Date
        Dim varFimLabora As Date
        Dim varInicLabora As Date
        Dim varFalta As Date
        Dim varInicFalta As Date
        Dim varFimFalta As Date
        Dim strTipoNaoQuebraPrograma As String
        Dim strAspas As String
        Dim dtFaltaDiaSemana As Date
        Dim ret As Integer
        Dim varSaldoExtra As Date
        Dim intExtraFerias As Integer
        Dim intExtraBaixa As Integer
        Dim intTipoJustificada As Integer
        Dim ii As Integer
        Dim iiOriginal As Integer
        Dim varRetornaTotalFaltas As Date
        Dim dtFaltas As Date
        Dim dtToleranciaDiaActual As Date
        Dim varTotalFaltasDia As Date
        Dim dtToleranciaDiaTemp As Date
        Dim dtSaldoDiaSemana As Date
        Dim varMinimoHorasDia As Date
        Dim dtFaltaMinima As Date

        On Error GoTo TrataErro
        ' A non-positive employee number skips every step, so nothing is inserted.
        If varNumeroEmpregado > 0 Then
            ' Chooses the date-literal delimiter used in the SQL update at the end: an apostrophe
            ' when BaseSqlCronos is set, otherwise the # form.
            If BaseSqlCronos <> "" Then
                strAspas = "'"
            Else
                strAspas = "#"
            End If
            ' "0" is the normal mode. Any period flagged 2 in column 8 switches to "2". That
            ' forces a record per absence row, skips the fixed-schedule tolerance block, and makes
            ' the absence loop check the whole scheduled span instead of each period's bounds.
            strTipoNaoQuebraPrograma = "0"
            ' The untouched minimum is kept because varMinimoHoras can be reduced by the nursing
            ' allowance below; the copy later decides whether the balance is replaced by effective
            ' time.
            varMinimoHorasDia = varMinimoHoras
            varRetornaTotalFaltas = #12:00:00 AM#
            ' Full-day absence with no punches at all.
            If FaltouTodoDia = True And NumPicagensDia = 0 Then
                ' Schedule types 3 and up with a positive minimum above the day tolerance record a
                ' single absence equal to the daily minimum.
                If intTipoHorario >= 3 And (varMinimoHoras > #12:00:00 AM# And varMinimoHoras > dtToleranciaDia) Then
                    ' Horário misto
                    iiOriginal = 1
                    ' Start and end both begin at the day's date, giving a record with no time
                    ' span unless temFalta moves the start.
                    varInicFalta = varData
                    varFimFalta = varData
                    varFalta = varMinimoHoras
                    ' The nursing allowance is taken off the minimum with the -1 sign, and
                    ' varMinimoHoras is updated to match.
                    If dtToleranciaDiaAmamentacao <> #12:00:00 AM# Then
                        varFalta = SomaHoras(varFalta, dtToleranciaDiaAmamentacao, -1)
                        varMinimoHoras = varFalta
                    End If

                    ' The record is written only if temFalta finds no existing absence. If the
                    ' start no longer equals varData afterwards, the end is rebuilt as start plus
                    ' duration.
                    If temFalta(varNumeroEmpregado, varInicFalta, varFalta, False, strTipoNaoQuebraPrograma) = False Then
                        If varInicFalta <> varData Then
                            varFimFalta = SomaHoras(varInicFalta, varFalta, 1)
                        End If
                        ' Justification type and column 4 come from row 0 of intTotaldiaFaltas;
                        ' the workshop is read at indiceFaltas, which still holds its module value
                        ' here.
                        InserirHorasEmpregado(varNumeroEmpregado, varData, varInicFalta, varFimFalta, varFalta, 1, 0, intTotaldiaFaltas(0, 10), 1, varArredondarFaltasPara, varArredondarFaltasDepoisDe, varLimiteSuperiorTempoFalta, False, intTotaldiaFaltas(0, 4), Oficinas(indiceFaltas, 0), False, FaltouTodoDia, #12:00:00 AM#, 0, False, strTipoNaoQuebraPrograma, 0, lngHorario)
                    End If
                Else
                    ' Horário continuo
                    iiOriginal = 2
                    ' Continuous schedule: absence rows are summed while the workshop (Oficinas
                    ' column 0) stays the same, and one record is written per run of equal
                    ' workshops.
                    indiceFaltas = 0
                    ' Only row 0's mode flag is checked here; mode 2 makes every row its own
                    ' record.
                    If intTotaldiaFaltas(indiceFaltas, 8) = 2 Then
                        strTipoNaoQuebraPrograma = "2"
                    End If
                    ' Example: rows A 2:00, A 1:00, B 3:00 with no nursing allowance. Row 1 closes
                    ' A with 3:00 using row 1's start and end, then row 2 writes 3:00 for B when
                    ' the next row differs.
                    Do While totaldiaFaltas(indiceFaltas, 3) <> #12:00:00 AM#
                        varRetornaTotalFaltas = SomaHoras(varRetornaTotalFaltas, totaldiaFaltas(indiceFaltas, 3), 1)
                        ' The nursing allowance is taken off once per row added, not once per run.
                        If dtToleranciaDiaAmamentacao <> #12:00:00 AM# Then
                            varRetornaTotalFaltas = SomaHoras(varRetornaTotalFaltas, dtToleranciaDiaAmamentacao, -1)
                        End If
                        ' The index is advanced before the comparison, so the record always uses
                        ' row indiceFaltas - 1 for bounds, workshop and schedule (column 9).
                        indiceFaltas = indiceFaltas + 1
                        If Oficinas(indiceFaltas, 0) <> Oficinas(indiceFaltas - 1, 0) Or strTipoNaoQuebraPrograma = "2" Then
                            InserirHorasEmpregado(varNumeroEmpregado, varData, totaldiaFaltas(indiceFaltas - 1, 1), totaldiaFaltas(indiceFaltas - 1, 2), varRetornaTotalFaltas, 1, 0, intTotaldiaFaltas(0, 10), 1, varArredondarFaltasPara, varArredondarFaltasDepoisDe, varLimiteSuperiorTempoFalta, False, intTotaldiaFaltas(0, 4), Oficinas(indiceFaltas - 1, 0), False, FaltouTodoDia, #12:00:00 AM#, 0, False, strTipoNaoQuebraPrograma, 0, intTotaldiaFaltas(indiceFaltas - 1, 9))
                            ' Each written run is added to the day total, and the running sum
                            ' restarts.
                            varTotalFaltasDia = SomaHoras(varTotalFaltasDia, varRetornaTotalFaltas, 1)
                            varRetornaTotalFaltas = #12:00:00 AM#
                        End If
                    Loop
                    ' A non-zero remainder here means the last run was never written; it is
                    ' treated as a tolerance case.
                    If varRetornaTotalFaltas <> #12:00:00 AM# And indiceFaltas > 0 Then
                        ' caso Tolerancia
                        iiOriginal = 3
                        ' Together these two tests leave the remainder equal to varMinimoHoras;
                        ' for example, with a 8:00 minimum, both 5:30 and 9:00 become 8:00.
                        If varRetornaTotalFaltas < varMinimoHoras Then
                            varRetornaTotalFaltas = varMinimoHoras
                        End If
                        If varRetornaTotalFaltas > varMinimoHoras Then
                            varRetornaTotalFaltas = varMinimoHoras
                        End If
                        ' Coded absences for the day are reduced to HH:mm before they are compared
                        ' with the minimum.
                        varFalta = Format(FaltasCodificadas(varNumeroEmpregado, varData), "HH:mm")
                        ' A minimum up to 8:00 is compared with the coded absences directly; a
                        ' larger minimum is compared against 8:00 instead.
                        If varMinimoHoras <= #8:00:00 AM# Then
                            varRetornaTotalFaltas = DateTimeDif(varFalta, varRetornaTotalFaltas)
                        Else
                            varRetornaTotalFaltas = DateTimeDif(varFalta, #8:00:00 AM#)
                        End If
                        ' A negative result is floored at zero.
                        If varRetornaTotalFaltas < #12:00:00 AM# Then varRetornaTotalFaltas = #12:00:00 AM#
                        ' Needs the module's schedule start, and writes only if TrabalhouEntre
                        ' finds no work between the scheduled start and end.
                        If dtDataHoraInicioHorario <> #12:00:00 AM# Then
                            If dtToleranciaDiaAmamentacao <> #12:00:00 AM# Then
                                varRetornaTotalFaltas = SomaHoras(varRetornaTotalFaltas, dtToleranciaDiaAmamentacao, -1)
                            End If
                            If TrabalhouEntre(varNumeroEmpregado, dtDataHoraInicioHorario, dtDataHoraFimHorario) = False Then
                                InserirHorasEmpregado(varNumeroEmpregado, varData, dtDataHoraInicioHorario, dtDataHoraFimHorario, varRetornaTotalFaltas, 1, 0, intTotaldiaFaltas(0, 10), 1, varArredondarFaltasPara, varArredondarFaltasDepoisDe, varLimiteSuperiorTempoFalta, False, intTotaldiaFaltas(0, 4), Oficinas(indiceFaltas - 1, 0), False, FaltouTodoDia, #12:00:00 AM#, 0, False, strTipoNaoQuebraPrograma, 0, intTotaldiaFaltas(indiceFaltas - 1, 9))
                            End If
                        End If
                    End If
                End If
                ' For the current employee, dtFuncao is derived from row 0 column 4 as a count of
                ' days from the zero date.
                If varNumeroEmpregado = NumeroEmpregadoActual Then
                    dtFuncao = DateDiff(DateInterval.Day, #12:00:00 AM#, totaldiaFaltas(0, 4))
                End If
                ' FIM FALTAS

            Else

                ' Partial-day absences, handled only when a daily minimum exists.
                If varMinimoHoras > #12:00:00 AM# Then
                    ' Caso Tolerancia
                    iiOriginal = 4
                    ' The mode flag is read at the shared indiceFaltas, whatever value it holds on
                    ' entry.
                    If intTotaldiaFaltas(indiceFaltas, 8) = 2 Then
                        strTipoNaoQuebraPrograma = "2"
                    End If
                    If intTipoHorario = 3 Or intTipoHorario = 4 Then
                        ' Types 3 and 4 get their balance from saldos, which also sets ret. The
                        ' code treats ret = -1 as a shortfall to record as absence, and ret = 1 as
                        ' a surplus that may become overtime later.
                        varRetornaTotalFaltas = saldos(varNumeroEmpregado, intTipoHorario, lngHorario, varData, HorasDia, totaldiaEfectivo, False, #12:00:00 AM#, lngHorario2, lngHorario3, ret, dtToleranciaDiaAmamentacao)
                        'em #05.07. Pediram para retirar as tolerancia nas faltas
                        varSaldoExtra = varRetornaTotalFaltas
                        ' For type 3 with a shortfall, each absence row that has a start is taken
                        ' off the balance, leaving only the part not already covered by absence
                        ' periods.
                        If intTipoHorario = 3 And (varRetornaTotalFaltas > #12:00:00 AM# And ret = -1) Then
                            indiceFaltas = 0
                            Do While indiceFaltas < UBound(totaldiaFaltas, 1)
                                If totaldiaFaltas(indiceFaltas, 3) <> #12:00:00 AM# And totaldiaFaltas(indiceFaltas, 1) > #12:00:00 AM# Then
                                    ' Rows flagged in column 5 on a partial day are raised to
                                    ' dtFaltaMinima before they are taken off.
                                    If intTotaldiaFaltas(indiceFaltas, 5) = 1 And FaltouTodoDia = False And totaldiaFaltas(indiceFaltas, 3) < dtFaltaMinima Then
                                        totaldiaFaltas(indiceFaltas, 3) = dtFaltaMinima
                                    End If
                                    varRetornaTotalFaltas = SomaHoras(varRetornaTotalFaltas, totaldiaFaltas(indiceFaltas, 3), -1)
                                End If
                                indiceFaltas = indiceFaltas + 1
                                dtFaltaDiaSemana = FaltasCodificadas(varNumeroEmpregado, varData)
                                If dtFaltaDiaSemana > #12:00:00 AM# Then
                                    If SomaHoras(varRetornaTotalFaltas, dtFaltaDiaSemana, 1) < #12:00:00 AM# And _
                                    varRetornaTotalFaltas > dtToleranciaDia Then
                                        SomaHoras(varRetornaTotalFaltas, dtFaltaDiaSemana, 1)
                                    End If
                                End If
                            Loop
                            ' Coded absences are taken off too, unless they exceed what is left.
                            If FaltasCodificadas(varNumeroEmpregado, varData) > varRetornaTotalFaltas Then
                            Else
                                varRetornaTotalFaltas = SomaHoras(varRetornaTotalFaltas, FaltasCodificadas(varNumeroEmpregado, varData), -1)
                            End If
                        End If
                        ' 06/09/2011
                        If ret = -1 And Format(varRetornaTotalFaltas, "HH:mm") > dtToleranciaDia Then ' os extras negativos nao tem tolerania
                            ' The shortfall is written as one dateless absence for the whole day,
                            ' less any nursing allowance, using row 0's justification and
                            ' workshop.
                            varTotalFaltasDia = varRetornaTotalFaltas
                            If dtToleranciaDiaAmamentacao <> #12:00:00 AM# Then
                                varTotalFaltasDia = SomaHoras(varTotalFaltasDia, dtToleranciaDiaAmamentacao, -1)
                            End If
                            InserirHorasEmpregado(varNumeroEmpregado, varData, varData, varData, varTotalFaltasDia, 1, 0, intTotaldiaFaltas(0, 10), 1, varArredondarFaltasPara, varArredondarFaltasDepoisDe, varLimiteSuperiorTempoFalta, False, 0, Oficinas(0, 0), False, False, #12:00:00 AM#, 0, False, strTipoNaoQuebraPrograma, 0, lngHorario)
                        End If

                    End If
                    ' The absence rows are summed until the first row without a duration or start,
                    ' or the array bound.
                    iiOriginal = 5
                    ii = 0
                    Do While ii < UBound(totaldiaFaltas, 1) And totaldiaFaltas(ii, 3) <> #12:00:00 AM# And totaldiaFaltas(ii, 1) > #12:00:00 AM#
                        varTotalFaltasDia = SomaHoras(varTotalFaltasDia, totaldiaFaltas(ii, 3), 1)
                        ii = ii + 1
                    Loop
                    ' A justified absence on the day becomes only a logged warning, and nothing
                    ' stops.
                    If varData <> #12:00:00 AM# Then
                        '---------------------------------------------------
                        ' por o total de faltas em ausencia programada
                        If totaldiaFaltas(ii, 7) = #12:00:00 AM# Then
                            If temFaltaJustificada(varNumeroEmpregado, varData, varMinimoHoras) = True Then
                                RegistaErro(0, "Trabalho em ausência programada. Verifique ...", "Empregado: " & CStr(varNumeroEmpregado) & " Data: " & CStr(varData))
                            End If
                        End If

                        '---------------------------------------------------
                    End If
                    ' Fixed-schedule tolerance: for types other than 3 and 4, when working or
                    ' absent all day with a minimum, the absence rows are padded so they reach the
                    ' minimum.
                    If intTipoHorario <> 3 And intTipoHorario <> 4 And (aTrabalhar = True Or FaltouTodoDia = True) And varMinimoHoras > #12:00:00 AM# And strTipoNaoQuebraPrograma <> "2" Then ' Tolerancia:
                        iiOriginal = 6
                        ' One punch, or a full-day absence: row 0 is rewritten to span the
                        ' schedule, and row 1's duration is zeroed so the loops below stop after
                        ' it.
                        If NumPicagensDia = 1 Or FaltouTodoDia = True Then
                            If totaldiaFaltas(0, 1) = #12:00:00 AM# Then
                                totaldiaFaltas(0, 1) = dtDataHoraInicioHorario
                            End If
                            totaldiaFaltas(0, 3) = IIf(varTotalFaltasDia > varMinimoHoras, varTotalFaltasDia, varMinimoHoras)
                            totaldiaFaltas(0, 2) = dtDataHoraFimHorario
                            totaldiaFaltas(1, 3) = #12:00:00 AM#
                            varTotalFaltasDia = dtMinimoHorasDia
                            totaldiaFaltas(0, 3) = varTotalFaltasDia
                        Else
                            'em 20%
                            If totaldiaFaltas(indiceFaltas, 2) < dtDataHoraFimHorario Then
                                totaldiaFaltas(indiceFaltas, 3) = SomaHoras(totaldiaFaltas(indiceFaltas, 3), SomaDataHora(dtDataHoraFimHorario, totaldiaFaltas(indiceFaltas, 2), -1), 1)
                                totaldiaFaltas(indiceFaltas, 2) = dtDataHoraFimHorario
                            End If
                            ' Effective periods with a non-zero start hour that start after the
                            ' schedule start or end before the schedule end are added to the
                            ' count.
                            For ii = 0 To indiceEfectivo
                                If Hour(totaldiaEfectivo(ii, 1)) > 0 And (totaldiaEfectivo(ii, 1) > dtDataHoraInicioHorario Or totaldiaEfectivo(ii, 2) < dtDataHoraFimHorario) Then
                                    varRetornaTotalFaltas = SomaHoras(varRetornaTotalFaltas, totaldiaEfectivo(ii, 3), 1)
                                    If intTotaldiaEfectivo(ii, 8) = 2 Then
                                        strTipoNaoQuebraPrograma = "2"
                                    End If
                                End If
                            Next ii
                            ' Effective time, absences and coded absences together give the time
                            ' accounted for.
                            varRetornaTotalFaltas = SomaHoras(SomaHoras(varRetornaTotalFaltas, varTotalFaltasDia, 1), FaltasCodificadas(varNumeroEmpregado, varData), 1)
                            If indiceFaltas > 0 Then
                                ii = indiceFaltas + 1
                            Else
                                ii = 0
                            End If
                            ' A shortfall is added as a new row ending at the scheduled end. For
                            ' example, with a 8:00 minimum, 6:30 accounted for and an 18:00 end,
                            ' the new row runs from 16:30 to 18:00 with 1:30.
                            If varRetornaTotalFaltas > #12:00:00 AM# And varRetornaTotalFaltas < varMinimoHoras Then ' checar neste
                                totaldiaFaltas(ii, 1) = SomaDataHora(dtDataHoraFimHorario, SomaDataHora(varMinimoHoras, varRetornaTotalFaltas, -1), -1)
                                totaldiaFaltas(ii, 2) = dtDataHoraFimHorario
                                totaldiaFaltas(ii, 3) = SomaHoras(varMinimoHoras, varRetornaTotalFaltas, -1)
                                varTotalFaltasDia = SomaHoras(varTotalFaltasDia, totaldiaFaltas(ii, 3), 1)
                            End If
                        End If
                        ' The accumulator is cleared so the overtime sum below starts from zero.
                        varRetornaTotalFaltas = #12:00:00 AM#
                    End If

                    ii = 0
                    If intTotaldiaFaltas(0, 8) = 2 Then
                        strTipoNaoQuebraPrograma = "2"
                    End If
                    ' A working copy of the nursing allowance is used up across the absence rows.
                    dtToleranciaDiaActual = dtToleranciaDiaAmamentacao
                    iiOriginal = 7
                    ' Each absence row is written once, subject to tolerance, the nursing
                    ' allowance and duplicate checks.
                    Do While ii < UBound(totaldiaFaltas, 1) And totaldiaFaltas(ii, 3) <> #12:00:00 AM# And totaldiaFaltas(ii, 1) > #12:00:00 AM#
                        '---------------------------------------------------------------
                        If TimeSerial(Hour(varTotalFaltasDia), Minute(varTotalFaltasDia), 0) > dtToleranciaDia Then '30/09/2009
                            '---------------------------------------------------------------
                            If dtToleranciaDiaActual <> #12:00:00 AM# Then
                                ' With no nursing period set, the allowance is spent in row order.
                                ' For example, with a 1:00 allowance, a 0:40 row is zeroed and
                                ' 0:20 remains; a following 0:50 row drops to 0:30 and the
                                ' allowance reaches zero.
                                If intPeriodoAmamentacao = 0 Then
                                    If totaldiaFaltas(ii, 3) > dtToleranciaDiaActual Then
                                        totaldiaFaltas(ii, 3) = SomaHoras(totaldiaFaltas(ii, 3), dtToleranciaDiaActual, -1)
                                        dtToleranciaDiaActual = #12:00:00 AM#
                                    Else
                                        dtToleranciaDiaActual = SomaHoras(dtToleranciaDiaActual, totaldiaFaltas(ii, 3), -1)
                                        totaldiaFaltas(ii, 3) = #12:00:00 AM#
                                    End If
                                End If
                            End If
                            'em 16/06
                            If intTotaldiaFaltas(ii, 6) = 1 Then 'paga
                                intTipoJustificada = FaltaPausaPaga
                                'em 20/06
                            ElseIf intTotaldiaFaltas(ii, 6) = 2 Then ' nao paga
                                intTipoJustificada = FaltaPausaNaoPaga
                            Else
                                intTipoJustificada = 0
                            End If
                            ' Nothing is written if temFalta already finds this absence, or if
                            ' TemFaltaEntre finds one in the checked span.
                            If temFalta(varNumeroEmpregado, totaldiaFaltas(ii, 1), totaldiaFaltas(ii, 3), True, strTipoNaoQuebraPrograma) = False Then
                                varInicLabora = IIf(strTipoNaoQuebraPrograma = "2", dtDataHoraInicioHorario, totaldiaFaltas(ii, 1))
                                varFimLabora = IIf(strTipoNaoQuebraPrograma = "2", dtDataHoraFimHorario, totaldiaFaltas(ii, 2))
                                If TemFaltaEntre(varNumeroEmpregado, varInicLabora, varFimLabora, totaldiaFaltas(ii, 3)) = False Then
                                    ' Once the nursing allowance is spent, a row whose hours and
                                    ' minutes fit within the remaining tolerance produces no
                                    ' record.
                                    If TimeSerial(Hour(totaldiaFaltas(ii, 3)), Minute(totaldiaFaltas(ii, 3)), 0) <= dtToleranciaDia And dtToleranciaDiaActual = #12:00:00 AM# Then 'Em 14/01
                                        dtToleranciaDiaTemp = #12:00:00 AM#
                                    Else
                                        If FaltouTodoDia = False Then
                                            If dtToleranciaDiaActual = #12:00:00 AM# Then
                                                dtToleranciaDiaTemp = totaldiaFaltas(ii, 3)
                                            Else
                                                dtToleranciaDiaTemp = totaldiaFaltas(ii, 3)
                                            End If
                                        Else
                                            dtToleranciaDiaTemp = totaldiaFaltas(ii, 3)
                                        End If
                                    End If
                                    If dtToleranciaDiaTemp > #12:00:00 AM# Then
                                        InserirHorasEmpregado(varNumeroEmpregado, varData, totaldiaFaltas(ii, 1), totaldiaFaltas(ii, 2), dtToleranciaDiaTemp, 1, 0, intTipoJustificada, 1, varArredondarFaltasPara, varArredondarFaltasDepoisDe, varLimiteSuperiorTempoFalta, False, intTotaldiaFaltas(ii, 4), Oficinas(ii, 0), False, False, #12:00:00 AM#, 0, False, strTipoNaoQuebraPrograma, 0, intTotaldiaFaltas(ii, 9))
                                    End If
                                    ' Each row uses up tolerance, so the tolerance covers the day
                                    ' once. For example, with 0:15 of tolerance, a 0:10 row leaves
                                    ' 0:05, and a next 0:10 row is then written.
                                    dtToleranciaDia = SomaHoras(dtToleranciaDia, totaldiaFaltas(ii, 3), -1)
                                End If
                            End If
                        End If
                        ii = ii + 1
                    Loop
                End If
            End If

            ' Overtime entry and exit times are rounded before any durations are used.
            ArredondaHoraEntradaSaidaDia(totaldiaextras, varArredondarExtrasPara, varArredondarExtrasDepoisDe, blnArredondarEntradaSaidaDia)
            ' dtTempoAl counts how much of the scheduled break the overtime periods have already
            ' used.
            dtTempoAl = dttempoAlmocodia
            ' inserir Extras ********************************************************
            iiOriginal = 8
            ' Overtime: each period with a start and a duration may be trimmed, skipped or
            ' written.
            For ii = 0 To indiceExtras
                If totaldiaextras(ii, 3) > #12:00:00 AM# And totaldiaextras(ii, 1) > #12:00:00 AM# Then
                    If intTotaldiaextras(ii, 8) = 2 Then
                        strTipoNaoQuebraPrograma = "2"
                    End If
                    ' Overtime is added into varRetornaTotalFaltas, which the balance steps below
                    ' reset before they use it.
                    varRetornaTotalFaltas = SomaHoras(varRetornaTotalFaltas, totaldiaextras(ii, 3), 1)
                    ' Overtime is trimmed and written only when the punch count is even; with an
                    ' odd count, no overtime record is made.
                    If (NumPicagensDia Mod 2) = 0 Then
                        If totaldiaextras(ii, 6) <> #12:00:00 AM# And intExtraPeriodoDescanso = 0 Then

                            ' em 29/09/2009
                            ' negativado no verao
                            If SomaHoras(dtTempoAl, totaldiaextras(ii, 3), 1) <= totaldiaextras(ii, 6) Then
                                ' não desconta o almoço agendado
                                dtTempoAl = SomaHoras(dtTempoAl, totaldiaextras(ii, 3), 1)
                            Else
                                If dtTempoAl > #12:00:00 AM# Then
                                    totaldiaextras(ii, 3) = Format(SomaHoras(totaldiaextras(ii, 6), dtTempoAl, -1), "HH:mm")
                                    dtTempoAl = totaldiaextras(ii, 6)
                                End If
                            End If
                        ElseIf totaldiaextras(ii, 6) <> #12:00:00 AM# And intExtraPeriodoDescanso = 1 And dttempoAlmocodia > #12:00:00 AM# Then
                            ' para desconar o almoço normal
                            totaldiaextras(ii, 3) = #12:00:00 AM#
                        End If
                        ' In break mode 2, nothing is written when the period's break equals the
                        ' first lunch entry, the period is at least that long, and the gap from
                        ' its end to the scheduled end is at least the break.
                        If intExtraPeriodoDescanso = 2 And totaldiaextras(ii, 6) <> #12:00:00 AM# And totaldiaextras(ii, 6) = arrTempoAlmoco(0, 8) And totaldiaextras(ii, 3) >= totaldiaextras(ii, 6) And Format(SomaDataHora(dtDataHoraFimHorario, totaldiaextras(ii, 2), -1), "HH:mm") >= totaldiaextras(ii, 6) Then
                        Else
                            ' Periods with no scheduled break always qualify. Otherwise the hours
                            ' and minutes together are compared with varLimiteInferiorTempoExtra.
                            If totaldiaextras(ii, 3) > #12:00:00 AM# And _
                            (Format(totaldiaextras(ii, 6), "HH:mm") = #12:00:00 AM# Or TimeSerial(Hour(totaldiaextras(ii, 3)), Minute(totaldiaextras(ii, 3)), 0) >= TimeSerial(Hour(varLimiteInferiorTempoExtra), Minute(varLimiteInferiorTempoExtra), 0)) Then
                                ' On holidays the record is dated by the period's own start, and
                                ' that start is clamped to no earlier than varData.
                                If blnFeriados = True Then

                                    ' The column 5 limit is passed as the lower bound. Partial
                                    ' rounding applies only when blnArredondamentoParcial is set
                                    ' and the limit is not the one-second value.
                                    InserirHorasEmpregado(varNumeroEmpregado, totaldiaextras(ii, 1), IIf(totaldiaextras(ii, 1) < varData, varData, totaldiaextras(ii, 1)), totaldiaextras(ii, 2), totaldiaextras(ii, 3), intTotaldiaextras(ii, 0), intTotaldiaextras(ii, 4), 0, 1, varArredondarExtrasPara, varArredondarExtrasDepoisDe, totaldiaextras(ii, 5), (blnArredondamentoParcial And totaldiaextras(ii, 5) <> TimeSerial(0, 0, 1)), 0, "", False, False, totaldiaextras(ii, 6), intExtraPeriodoDescanso, blnFeriados, strTipoNaoQuebraPrograma, 0, intTotaldiaextras(ii, 9))
                                Else
                                    InserirHorasEmpregado(varNumeroEmpregado, varData, totaldiaextras(ii, 1), totaldiaextras(ii, 2), totaldiaextras(ii, 3), intTotaldiaextras(ii, 0), intTotaldiaextras(ii, 4), 0, 1, varArredondarExtrasPara, varArredondarExtrasDepoisDe, totaldiaextras(ii, 5), (blnArredondamentoParcial And totaldiaextras(ii, 5) <> TimeSerial(0, 0, 1)), 0, "", False, False, totaldiaextras(ii, 6), intExtraPeriodoDescanso, False, strTipoNaoQuebraPrograma, 0, intTotaldiaextras(ii, 9))
                                End If
                            End If
                        End If
                    End If

                End If
            Next ii
            ' ------------------------------------------------------------------------

            If CodigoExtra > 0 And intTipoHorario >= 3 And DiaTrabalho = True Then
                ' A surplus from saldos becomes an overtime record under CodigoExtra when it
                ' reaches the lower limit and the day was not missed entirely.
                iiOriginal = 9
                If ret = 1 And varSaldoExtra >= varLimiteInferiorTempoExtra And FaltouTodoDia = False Then ' em 25/03/2009
                    InserirHorasEmpregado(varNumeroEmpregado, varData, varData, varData, varSaldoExtra, 2, CodigoExtra, 0, 1, varArredondarExtrasPara, varArredondarExtrasDepoisDe, varLimiteInferiorTempoExtra, blnArredondamentoParcial, 0, "", False, False, #12:00:00 AM#, 0, False, strTipoNaoQuebraPrograma, ret, lngHorario)

                End If
            End If


            ' escaloes runs before the balance is recomputed or written.
            escaloes(varNumeroEmpregado, varData, intTipoHorario, lngHorario, totaldiaEfectivo)
            If lngHorario <> 0 And FaltouTodoDia = False Then
                iiOriginal = 10
                ' A balance is fetched here when none was kept earlier. Types other than 3 and 4
                ' always fetch; type 4 fetches only when it has no minimum. This call also fills
                ' dtSaldoDiaSemana, which is used at the end.
                If varSaldoExtra = #12:00:00 AM# And Not (intTipoHorario = 3 Or intTipoHorario = 4) Then
                    varSaldoExtra = saldos(varNumeroEmpregado, intTipoHorario, lngHorario, varData, HorasDia, totaldiaEfectivo, False, dtSaldoDiaSemana, lngHorario2, lngHorario3, ret, dtToleranciaDiaAmamentacao)
                Else
                    If varSaldoExtra = #12:00:00 AM# And intTipoHorario = 4 And varMinimoHoras = #12:00:00 AM# Then
                        '---
                        varSaldoExtra = saldos(varNumeroEmpregado, intTipoHorario, lngHorario, varData, HorasDia, totaldiaEfectivo, False, dtSaldoDiaSemana, lngHorario2, lngHorario3, ret, dtToleranciaDiaAmamentacao)
                        '---
                    End If
                End If
                ' Every row up to the array bound is visited, and only positive durations are
                ' added; any row flagged 2 switches the mode.
                indiceEfectivo = 0
                varRetornaTotalFaltas = #12:00:00 AM#
                Do While indiceEfectivo <= UBound(totaldiaEfectivo, 1)
                    If totaldiaEfectivo(indiceEfectivo, 3) <> #12:00:00 AM# Then
                        If totaldiaEfectivo(indiceEfectivo, 3) > #12:00:00 AM# Then
                            varRetornaTotalFaltas = SomaHoras(varRetornaTotalFaltas, totaldiaEfectivo(indiceEfectivo, 3), 1)
                        End If
                        If intTotaldiaEfectivo(indiceEfectivo, 8) = 2 Then
                            strTipoNaoQuebraPrograma = "2"
                        End If
                    End If
                    indiceEfectivo = indiceEfectivo + 1
                Loop

                ' With no daily minimum, the balance becomes the effective time worked.
                If varMinimoHorasDia = #12:00:00 AM# And varRetornaTotalFaltas > #12:00:00 AM# Then
                    varSaldoExtra = varRetornaTotalFaltas
                End If
                ' The balance is written as type 4; a ret of 0 is passed as 1.
                InserirHorasEmpregado(varNumeroEmpregado, varData, varData, varData, varSaldoExtra, 4, 0, 0, 0, #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, False, 0, "", False, False, #12:00:00 AM#, 0, False, "0", IIf(ret = 0, 1, ret), lngHorario)
                ' The vacation overtime code comes from configuration row 1. Appending "" turns a
                ' null result into text, so Val gives 0 and nothing is written.
                intExtraFerias = Val(LigacaoFastOLEDB.FastExecScalar("Select sisConfiguracaoGeral.ExtraFerias From sisConfiguracaoGeral Where sisConfiguracaoGeral.Codigo=1") & "")
                If intExtraFerias > 0 Then
                    ' A vacation absence on the day adds a type 2 record under that code.
                    varTotalFaltasDia = FaltaFerias(varNumeroEmpregado, varData)
                    If varTotalFaltasDia > #12:00:00 AM# Then
                        InserirHorasEmpregado(varNumeroEmpregado, varData, varData, varData, varRetornaTotalFaltas, 2, intExtraFerias, 0, 0, #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, False, 0, "", False, False, #12:00:00 AM#, 0, False, "0", 1, lngHorario)

                    End If
                End If
                ' The ExtraBaixa column is read only when TemCampo reports that it exists.
                If Funcoes.TemCampo("sisConfiguracaoGeral", "ExtraBaixa") Then
                    intExtraBaixa = Val(LigacaoFastOLEDB.FastExecScalar("Select sisConfiguracaoGeral.ExtraBaixa From sisConfiguracaoGeral Where sisConfiguracaoGeral.Codigo=1") & "")
                    If intExtraBaixa > 0 Then
                        varTotalFaltasDia = FaltaBaixa(varNumeroEmpregado, varData)
                        If varTotalFaltasDia > #12:00:00 AM# Then
                            InserirHorasEmpregado(varNumeroEmpregado, varData, varData, varData, varRetornaTotalFaltas, 2, intExtraBaixa, 0, 0, #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, False, 0, "", False, False, #12:00:00 AM#, 0, False, "0", 1, lngHorario)
                        End If
                    End If
                End If
            Else
                ' With no schedule on a day that was not missed, effective periods are summed up
                ' to the first zero row and written as the type 4 balance.
                If FaltouTodoDia = False Then
                    iiOriginal = 11
                    indiceEfectivo = 0
                    varRetornaTotalFaltas = #12:00:00 AM#
                    Do While totaldiaEfectivo(indiceEfectivo, 3) <> #12:00:00 AM#
                        If totaldiaEfectivo(indiceEfectivo, 3) > #12:00:00 AM# Then
                            varRetornaTotalFaltas = SomaHoras(varRetornaTotalFaltas, totaldiaEfectivo(indiceEfectivo, 3), 1)
                        End If
                        If intTotaldiaEfectivo(indiceEfectivo, 8) = 2 Then
                            strTipoNaoQuebraPrograma = "2"
                        End If
                        indiceEfectivo = indiceEfectivo + 1
                    Loop
                    If varData <> #12:00:00 AM# Then
                        InserirHorasEmpregado(varNumeroEmpregado, varData, varData, varData, varRetornaTotalFaltas, 4, 0, 0, 0, #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, False, 0, "", False, False, #12:00:00 AM#, 0, False, "0", IIf(ret = 0, 1, ret), lngHorario)
                    End If
                Else
                    If FaltouTodoDia Then
                        ' For a full-day absence, the recorded amount is at least the minimum, and
                        ' time from FaltasServico offsets it.
                        iiOriginal = 12
                        If varMinimoHoras > varTotalFaltasDia Then
                            varTotalFaltasDia = varMinimoHoras
                        End If
                        'Desconta o que foi trabalho no dia ******
                        If varTotalFaltasDia > #12:00:00 AM# Then
                            dtFaltas = FaltasServico(varNumeroEmpregado, varData)
                            ' For example, with 8:00 owed and 3:00 from FaltasServico, the result
                            ' is 5:00 with ret -1. With 9:00 from FaltasServico, it is 1:00 with
                            ' ret 1. An exact match gives zero and leaves ret unchanged.
                            If varTotalFaltasDia >= dtFaltas Then
                                varTotalFaltasDia = SomaHoras(varTotalFaltasDia, dtFaltas, -1)
                                If varTotalFaltasDia > #12:00:00 AM# Then
                                    ret = -1
                                End If
                            Else
                                varTotalFaltasDia = SomaHoras(dtFaltas, varTotalFaltasDia, -1)
                                ret = 1
                            End If

                            ' Any nursing allowance still left from the absence loop is taken off
                            ' before the balance is written.
                            If dtToleranciaDiaActual <> #12:00:00 AM# Then
                                varTotalFaltasDia = SomaHoras(varTotalFaltasDia, dtToleranciaDiaActual, -1)
                            End If
                            InserirHorasEmpregado(varNumeroEmpregado, varData, varData, varData, varTotalFaltasDia, 4, 0, 0, 0, #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, False, 0, "", False, False, #12:00:00 AM#, 0, False, "0", IIf(ret = 0, 1, ret), lngHorario)
                            ' ********************************
                        End If
                    End If

                End If

            End If

            ' Worked time becomes a type 0 record. When blnAnularTemposExtrasSaldo is set and the
            ' weekly balance is known, that balance is written instead.
            If varRetornaTotalFaltas > #12:00:00 AM# And FaltouTodoDia = False Then
                iiOriginal = 13
                If blnAnularTemposExtrasSaldo = True And dtSaldoDiaSemana <> #12:00:00 AM# Then
                    InserirHorasEmpregado(varNumeroEmpregado, varData, varData, varData, dtSaldoDiaSemana, 0, 0, 0, 0, #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, False, 0, "", False, False, #12:00:00 AM#, 0, False, strTipoNaoQuebraPrograma, 0, lngHorario)
                Else
                    InserirHorasEmpregado(varNumeroEmpregado, varData, varData, varData, varRetornaTotalFaltas, 0, 0, 0, 0, #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, False, 0, "", False, False, #12:00:00 AM#, 0, False, strTipoNaoQuebraPrograma, 0, lngHorario)
                    ' Otherwise, with blnAnularTemposExtras set, the type 0 row's HorasNormais is
                    ' overwritten with the weekly balance.
                    If blnAnularTemposExtras = True And dtSaldoDiaSemana <> #12:00:00 AM# Then
                        Dim varInSemSaldo As String
                        varInSemSaldo = Format(dtSaldoDiaSemana, "HH:mm")
                        If BaseSqlCronos <> "" Then
                            ' For the SQL base, the time gets the 1899-12-30 date prefix so it is
                            ' stored as a time on the zero date.
                            varInSemSaldo = "1899-12-30 " & varInSemSaldo
                        End If
                        ' The row is matched by type 0, employee and exact start date, using the
                        ' delimiter chosen at the top.
                        AlteraCampoTabela("HorasEmpregado", "HorasNormais", "'" & varInSemSaldo & "'", "HorasEmpregado.TipoHora = 0 And HorasEmpregado.NumeroEmpregado = " & varNumeroEmpregado & " And HorasEmpregado.DataInicio = " & strAspas & Format(varData, "yyyy-MM-dd HH:mm:ss") & strAspas)
                    End If
                End If
            Else
                If varData <> #12:00:00 AM# Then
                    iiOriginal = 14
                    ' A work day with no recorded time still gets a zero type 0 row.
                    If DiaTrabalho = True Then
                        InserirHorasEmpregado(varNumeroEmpregado, varData, varData, varData, #12:00:00 AM#, 0, 0, 0, 0, #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, False, 0, "", False, False, #12:00:00 AM#, 0, False, strTipoNaoQuebraPrograma, 0, lngHorario)
                    End If
                End If
            End If
        End If
        Exit Sub
TrataErro:
        ' With MsgOk at 0, the error goes to ErrosWS.txt in the application folder, tagged with
        ' the iiOriginal stage; otherwise a message box names the employee.
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " InserirFaltasExtras(" & iiOriginal & ") " & Err.Description)
        Else
            MsgBox("Erro imprevisto no Empregado: " & Str(varNumeroEmpregado) & "  " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If

    End Sub


End Module
