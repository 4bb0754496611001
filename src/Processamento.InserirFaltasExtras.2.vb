' Turns one employee-day's absence, extra and effective time slices into time records through
' repeated InserirHorasEmpregado calls. Absences come first: a whole-day absence with no punches
' is handled on its own; otherwise schedule types 3 and 4 take a balance from saldos, other types
' pad up to the minimum hours, and each row is inserted only after the temFalta and TemFaltaEntre
' checks pass. Extras are inserted next, trimmed against a break allowance, and escaloes runs.
' Then come a summary record and a worked-time record, which may rewrite HorasNormais through SQL.
' The method writes into the passed arrays in place and reads and resets shared counters and
' schedule bounds, including indiceFaltas, indiceEfectivo and dtDataHoraInicioHorario.
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.OLEDB

Partial Module Processamento

    '********************************************************************************************************
    Public Sub inserirFaltasExtras(ByVal NumeroEmpregadoActual As Long, ByVal varNumeroEmpregado As Long, ByVal varData As Date,
                      ByVal intTipoHorario As Integer, ByVal lngHorario As Long, ByVal FaltouTodoDia As Boolean,
                      ByVal varMinimoHoras As Date, ByVal totaldiaFaltas As Object, ByVal arrTempoAlmoco As Object,
                      ByVal varArredondarFaltasPara As Date, ByVal varArredondarFaltasDepoisDe As Date, ByVal varLimiteSuperiorTempoFalta As Date,
                      ByVal dtFuncao As Integer, ByVal totaldiaEfectivo As Object, ByVal totaldiaextras As Object,
                      ByVal CodigoExtra As Integer, ByVal varArredondarExtrasPara As Date, ByVal varArredondarExtrasDepoisDe As Date, ByVal varLimiteInferiorTempoExtra As Date, ByVal blnArredondamentoParcial As Boolean,
                      ByVal aTrabalhar As Boolean, ByVal HorasDia As Date, ByVal dtToleranciaDia As Date, ByVal dtToleranciaDiaAmamentacao As Date,
                      ByVal HorasSemanais As Double, ByVal Oficinas As Object, ByVal NumPicagensDia As Integer, ByVal DiaTrabalho As Boolean,
                      ByVal dttempoAlmocodia As Date, ByVal intExtraPeriodoDescanso As Integer, ByVal blnFeriados As Boolean, ByVal lngHorario2 As Long, ByVal lngHorario3 As Long)

        ' Any failing statement jumps to Erro, which logs or shows the error and resumes at the
        ' following statement, so one failed insert or query does not stop the records after it.
        On Error GoTo Erro

        Dim diaFaltasTotal As Date
        Dim dtFimHorario As Date
        Dim dtInicioHorario As Date
        Dim dtTotalHorasFalta As Date
        Dim dtFoint As Date
        Dim dtTotal As Date
        Dim totalFeriasEmpregados As Date
        Dim var_FimDia As Date
        Dim saldo As Date
        Dim arred_Para As Date
        Dim arred_DepoisDe As Date
        Dim dtAlmoco As Date
        Dim intTemp As Integer
        Dim tipoPausa As Integer
        Dim J As Integer
        Dim R As Integer
        Dim levaFerias As Integer
        Dim P As Date
        Dim dtHoraNormais As Date
        Dim hdia As String
        Dim sep As String
        Dim strEstadoFalta As String
        Dim Fval As Date
        Dim dtHorasExtra As Date
        Dim data_Inicio As Date
        Dim data_fim As Date
        Dim dtTemposPeriodo As Date
        Dim SaldoNoveVint As Date
        Dim tempototaldiaextra As Date
        Dim diaEntradatrabalhoNoite As Date
        Dim tempoUmDiaFalta As Date

        ' A zero or negative employee number produces no records at all.
        If varNumeroEmpregado <= 0 Then Exit Sub
        ' sep delimits the date literal in the UPDATE filter near the end: an apostrophe when
        ' BaseSqlCronos is set, otherwise the hash that OLE DB/Access date literals use.
        If BaseSqlCronos <> "" Then sep = "'" Else sep = "#"
        strEstadoFalta = "0"
        ' dtHoraNormais starts at the minimum hours and can grow by padded shortfall rows. Its
        ' HH:mm value gates every per-row absence insert in the partial-day loop.
        dtHoraNormais = varMinimoHoras
        tempototaldiaextra = #12/30/1899#

        ' Whole-day absence with no punches at all. The Else branch covers partial days and days
        ' with punches.
        If FaltouTodoDia = True And NumPicagensDia = 0 Then
            ' Shift-type schedules with a minimum above both zero and the day tolerance get one
            ' absence of exactly varMinimoHoras, unless temFalta already reports one for that
            ' start.
            If intTipoHorario >= 3 And varMinimoHoras > #12:00:00 AM# And varMinimoHoras > dtToleranciaDia Then
                data_Inicio = varData
                data_fim = varData
                If temFalta(varNumeroEmpregado, data_Inicio, varMinimoHoras, False, strEstadoFalta) = False Then
                    ' When data_Inicio differs from varData after the check, the end becomes that
                    ' start plus the minimum hours; otherwise start and end both stay at varData.
                    If data_Inicio <> varData Then data_fim = SomaHoras(data_Inicio, varMinimoHoras, 1)
                    Call InserirHorasEmpregado(varNumeroEmpregado, varData, data_Inicio, data_fim, varMinimoHoras, 1, 0, intTotaldiaFaltas(0, 10), 1,
                        varArredondarFaltasPara, varArredondarFaltasDepoisDe,
                        varLimiteSuperiorTempoFalta, False, intTotaldiaFaltas(0, 4),
                        Oficinas(indiceFaltas, 0), False, FaltouTodoDia, Nothing, 0, False, strEstadoFalta, 0, lngHorario)
                End If
            Else
                ' Walks absence rows until one has no duration. Durations accumulate, with the
                ' breastfeeding tolerance taken off once per row. A record is flushed whenever the
                ' next row's Oficinas code differs or the state is "2".
                indiceFaltas = 0
                ' Column 8 equal to 2 switches strEstadoFalta to "2", which later widens the
                ' absence to the whole schedule and forces a flush on every row.
                If intTotaldiaFaltas(indiceFaltas, 8) = 2 Then strEstadoFalta = "2"
                While totaldiaFaltas(indiceFaltas, 3) <> Nothing
                    dtTotalHorasFalta = SomaHoras(dtTotalHorasFalta, totaldiaFaltas(indiceFaltas, 3), 1)
                    If dtToleranciaDiaAmamentacao <> #12:00:00 AM# Then dtTotalHorasFalta = SomaHoras(dtTotalHorasFalta, dtToleranciaDiaAmamentacao, -1)
                    indiceFaltas = indiceFaltas + 1
                    ' Compares the workshop code of the row just added with the next one. For
                    ' example, rows A, A, B give one record for the two A rows once B is reached.
                    If Oficinas(indiceFaltas, 0) <> Oficinas(indiceFaltas - 1, 0) Or strEstadoFalta = "2" Then
                        Call InserirHorasEmpregado(varNumeroEmpregado, varData, totaldiaFaltas(indiceFaltas - 1, 1), totaldiaFaltas(indiceFaltas - 1, 2), dtTotalHorasFalta, 1, 0, intTotaldiaFaltas(0, 10), 1,
                            varArredondarFaltasPara,
                            varArredondarFaltasDepoisDe,
                            varLimiteSuperiorTempoFalta, False, intTotaldiaFaltas(0, 4),
                            Oficinas(indiceFaltas - 1, 0), False, FaltouTodoDia, Nothing, 0, False, strEstadoFalta, 0, intTotaldiaFaltas(indiceFaltas - 1, 9))
                        ' diaFaltasTotal keeps a running total of what was flushed, and
                        ' dtTotalHorasFalta restarts from zero for the next workshop group.
                        diaFaltasTotal = SomaHoras(diaFaltasTotal, dtTotalHorasFalta, 1)
                        dtTotalHorasFalta = #12:00:00 AM#
                    End If
                End While
                ' Time left over after the loop, meaning the last group was not flushed, is
                ' handled here.
                If dtTotalHorasFalta <> #12:00:00 AM# And indiceFaltas > 0 Then
                    ' These two lines together set any nonzero leftover to exactly varMinimoHoras.
                    ' With an 08:00 minimum, both 05:00 and 09:30 become 08:00. Coded absences for
                    ' the day are then taken off.
                    If dtTotalHorasFalta < varMinimoHoras Then dtTotalHorasFalta = varMinimoHoras
                    If dtTotalHorasFalta > varMinimoHoras Then dtTotalHorasFalta = varMinimoHoras
                    dtTotalHorasFalta = DateTimeDif(FaltasCodificadas(varNumeroEmpregado, varData), dtTotalHorasFalta)

                    ' A negative result after taking off coded absences is clamped to zero.
                    If dtTotalHorasFalta < #12:00:00 AM# Then dtTotalHorasFalta = #12:00:00 AM#
                    If dtDataHoraInicioHorario <> #12:00:00 AM# Then
                        If dtToleranciaDiaAmamentacao <> #12:00:00 AM# Then dtTotalHorasFalta = SomaHoras(dtTotalHorasFalta, dtToleranciaDiaAmamentacao, -1)
                        ' The leftover is recorded over the scheduled span only when
                        ' TrabalhouEntre returns 0 for that span, and only when a schedule start
                        ' is known.
                        If TrabalhouEntre(varNumeroEmpregado, dtDataHoraInicioHorario, dtDataHoraFimHorario) = 0 Then
                            Call InserirHorasEmpregado(varNumeroEmpregado, varData, dtDataHoraInicioHorario, dtDataHoraFimHorario, dtTotalHorasFalta, 1, 0, intTotaldiaFaltas(0, 10), 1,
                                varArredondarFaltasPara,
                                varArredondarFaltasDepoisDe,
                                varLimiteSuperiorTempoFalta, False, intTotaldiaFaltas(0, 4),
                                Oficinas(indiceFaltas - 1, 0), False, FaltouTodoDia, Nothing, 0, False, strEstadoFalta, 0, intTotaldiaFaltas(indiceFaltas - 1, 9))
                        End If
                    End If
                End If
            End If

            If varNumeroEmpregado = NumeroEmpregadoActual Then 'Faltas são qse sempre do mesmo dia
                dtFuncao = DateDiff(DateInterval.Day, #12:00:00 AM#, totaldiaFaltas(0, 4))
            End If
        Else
            ' Partial day: nothing happens unless there is a positive minimum of hours.
            If varMinimoHoras > #12:00:00 AM# Then

                ' indiceFaltas here still holds whatever value the shared counter had on entry.
                If intTotaldiaFaltas(indiceFaltas, 8) = 2 Then strEstadoFalta = "2"

                'Horario Corrido e Turnos
                If intTipoHorario = 3 Or intTipoHorario = 4 Then
                    'Calculo do trabalho de Noite
                    dtTotalHorasFalta = saldos(varNumeroEmpregado, intTipoHorario, lngHorario, varData, HorasDia, totaldiaEfectivo, False, #12:00:00 AM#, lngHorario2, lngHorario3, intTemp, dtToleranciaDiaAmamentacao)
                    'Saldo do trabalho noite para marcar a falta de noite
                    'Acresce tempo de noite
                    dtFoint = dtTotalHorasFalta

                    ' Type 3 only: when saldos returned a positive balance with intTemp -1, each
                    ' absence row's duration is taken off the balance.
                    If intTipoHorario = 3 Then
                        'Alterei a 26/04/2006 porque nao via faltas de noite
                        If dtTotalHorasFalta > #12:00:00 AM# And intTemp = -1 Then
                            ' Row stop condition here is the array upper bound, not an empty
                            ' duration, so rows with no duration are skipped rather than ending
                            ' the walk.
                            indiceFaltas = 0
                            While indiceFaltas < UBound(totaldiaFaltas, 1)
                                If totaldiaFaltas(indiceFaltas, 3) <> Nothing And totaldiaFaltas(indiceFaltas, 1) > #12:00:00 AM# Then
                                    ' Rows flagged 1 in column 5 on a partial day are raised to at
                                    ' least diaEntradatrabalhoNoite before being taken off.
                                    If intTotaldiaFaltas(indiceFaltas, 5) = 1 And FaltouTodoDia = False And totaldiaFaltas(indiceFaltas, 3) < diaEntradatrabalhoNoite Then
                                        totaldiaFaltas(indiceFaltas, 3) = diaEntradatrabalhoNoite
                                    End If
                                    'dtFoint - dtFoint.se subtrai a falta!
                                    dtTotalHorasFalta = SomaHoras(dtTotalHorasFalta, totaldiaFaltas(indiceFaltas, 3), -1)
                                End If
                                indiceFaltas = indiceFaltas + 1
                                ' Re-read on every row: when balance plus coded absences is
                                ' negative and the balance is still above the day tolerance,
                                ' dtFoint becomes that sum.
                                dtTotal = FaltasCodificadas(varNumeroEmpregado, varData)
                                If dtTotal > #12:00:00 AM# Then
                                    If SomaHoras(dtTotalHorasFalta, dtTotal, 1) < #12:00:00 AM# And dtTotalHorasFalta > dtToleranciaDia Then
                                        dtFoint = SomaHoras(dtTotalHorasFalta, dtTotal, 1)
                                    End If
                                End If
                            End While

                            ' Coded absences are taken off the balance only when they do not
                            ' exceed it; otherwise the balance is kept unchanged.
                            If FaltasCodificadas(varNumeroEmpregado, varData) > dtTotalHorasFalta Then
                            Else
                                dtTotalHorasFalta = SomaHoras(dtTotalHorasFalta, FaltasCodificadas(varNumeroEmpregado, varData), -1)
                            End If
                        End If
                    End If

                    '+- 28/04/2006 o horario de noite só conta como adicional de horario se asn 1ºs horas do noicturno estiverem todas em Falta!
                    'Insere as horas do trabalho de Noite o caso das Horas de Noite serem mais do que 2 horas
                    If intTemp = -1 And Format(dtTotalHorasFalta, "HH:mm") > dtToleranciaDia Then
                        ' SaldoNoveVint keeps this night balance net of breastfeeding tolerance.
                        ' The final block can record it in place of, or on top of, the worked
                        ' time.
                        SaldoNoveVint = dtTotalHorasFalta
                        If dtToleranciaDiaAmamentacao <> #12:00:00 AM# Then SaldoNoveVint = SomaHoras(SaldoNoveVint, dtToleranciaDiaAmamentacao, -1)
                        Call InserirHorasEmpregado(varNumeroEmpregado, varData, varData, varData, SaldoNoveVint, 1, 0, intTotaldiaFaltas(0, 10), 1,
                            varArredondarFaltasPara,
                            varArredondarFaltasDepoisDe,
                            varLimiteSuperiorTempoFalta, False, 0,
                            Oficinas(0, 0), False, False, Nothing, 0, False, strEstadoFalta, 0, lngHorario)
                    End If
                End If
                ' Adds up consecutive absence rows that have a duration and a positive start. J
                ' stops at the first row failing either test or at the upper bound.
                J = 0
                'Faltas normais e Horario flexiveis
                While J < UBound(totaldiaFaltas, 1) And totaldiaFaltas(J, 3) <> Nothing And totaldiaFaltas(J, 1) > #12:00:00 AM#
                    dtTotalHorasFalta = SomaHoras(dtTotalHorasFalta, totaldiaFaltas(J, 3), 1)
                    J = J + 1
                End While

                If varData <> #12:00:00 AM# Then
                    ' With no value in column 7 of the stopping row, a justified absence
                    ' overlapping the minimum hours is logged through RegistaErro as work during a
                    ' scheduled absence.
                    If totaldiaFaltas(J, 7) = Nothing Then
                        If temFaltaJustificada(varNumeroEmpregado, varData, varMinimoHoras) Then Call RegistaErro(0, "Trabalho em ausência programada. Verifique ...", "Empregado: " & varNumeroEmpregado & " Data: " & varData)
                    End If
                End If

                'Inserção de Falta para horários flexiveis
                If intTipoHorario <> 3 And intTipoHorario <> 4 And (aTrabalhar = True Or FaltouTodoDia = True) _
                And varMinimoHoras > #12:00:00 AM# And strEstadoFalta <> "2" Then
                    ' One punch or a whole-day absence: row 0 is rewritten to span the schedule
                    ' with dtMinimoHorasDia as its duration. Row 1 gets a zero duration so later
                    ' loops stop after row 0.
                    If NumPicagensDia = 1 Or FaltouTodoDia = True Then
                        'Coloca-se o inicio do dia de trabalho e fim do dia de trabalho antes de incerir a falta
                        If totaldiaFaltas(0, 1) = Nothing Then totaldiaFaltas(0, 1) = dtDataHoraInicioHorario
                        totaldiaFaltas(0, 3) = IIf(dtTotalHorasFalta > varMinimoHoras, dtTotalHorasFalta, varMinimoHoras)
                        totaldiaFaltas(0, 2) = dtDataHoraFimHorario
                        totaldiaFaltas(1, 3) = #12:00:00 AM#
                        dtTotalHorasFalta = dtMinimoHorasDia
                        totaldiaFaltas(0, 3) = dtTotalHorasFalta
                    Else

                        ' Otherwise the current absence row is stretched to the schedule end, and
                        ' the gap between its old end and the schedule end is added to its
                        ' duration.
                        If totaldiaFaltas(indiceFaltas, 2) < dtDataHoraFimHorario Then
                            totaldiaFaltas(indiceFaltas, 3) = SomaHoras(totaldiaFaltas(indiceFaltas, 3), SomaDataHora(dtDataHoraFimHorario, totaldiaFaltas(indiceFaltas, 2), -1), 1)
                            totaldiaFaltas(indiceFaltas, 2) = dtDataHoraFimHorario
                        End If

                        'Em horários flexíveis a baixa parte no TotalDiaFaltas(i,en 1)trada para as extras
                        '(Mas sempre que termina um periodo de trabalho é preciso verifcar se é para pagar, ou se termina na mesma hora
                        For J = 0 To indiceEfectivo
                            ' Effective slices with a nonzero start hour that begin after the
                            ' schedule start or end before the schedule end count toward the day's
                            ' total. Column 8 equal to 2 here also switches the state to "2".
                            If Hour(totaldiaEfectivo(J, 1)) > 0 And (totaldiaEfectivo(J, 1) > dtDataHoraInicioHorario Or totaldiaEfectivo(J, 2) < dtDataHoraFimHorario) Then
                                dtTotalHorasFalta = SomaHoras(dtTotalHorasFalta, totaldiaEfectivo(J, 3), 1)
                                If intTotaldiaEfectivo(J, 8) = 2 Then strEstadoFalta = "2"
                            End If
                        Next

                        ' The total now combines the counted slices, the normal hours so far and
                        ' the coded absences. It is the figure checked against the minimum below.
                        dtTotalHorasFalta = SomaHoras(SomaHoras(dtTotalHorasFalta, dtHoraNormais, 1), FaltasCodificadas(varNumeroEmpregado, varData), 1)


                        'Pode existir mais que uma Falta para o periodo Nocturno (se o periodo Nocturno se iniciar dentro de um periodo
                        If indiceFaltas > 0 Then
                            ' The shortfall row is written one past indiceFaltas, or at row 0 when
                            ' the counter is zero.
                            J = indiceFaltas + 1
                        Else
                            J = 0
                        End If

                        ' Pads a day that is below the minimum. With an 08:00 minimum and 06:00
                        ' counted, a 02:00 row ending at the schedule end is added, and
                        ' dtHoraNormais grows by 02:00.
                        If dtTotalHorasFalta > #12:00:00 AM# And dtTotalHorasFalta < varMinimoHoras Then
                            totaldiaFaltas(J, 1) = SomaDataHora(dtDataHoraFimHorario, SomaDataHora(varMinimoHoras, dtTotalHorasFalta, -1), -1)
                            totaldiaFaltas(J, 2) = dtDataHoraFimHorario
                            totaldiaFaltas(J, 3) = SomaHoras(varMinimoHoras, dtTotalHorasFalta, -1)
                            dtHoraNormais = SomaHoras(dtHoraNormais, totaldiaFaltas(J, 3), 1)
                        End If
                    End If
                    ' Cleared so the insert loop below starts from zero and uses each row's own
                    ' duration.
                    dtTotalHorasFalta = #12:00:00 AM#
                End If

                J = 0

                If intTotaldiaFaltas(0, 8) = 2 Then strEstadoFalta = "2"

                ' Inserts each absence row in turn, using the same stop conditions as the summing
                ' loop above.
                While J < UBound(totaldiaFaltas, 1) And totaldiaFaltas(J, 3) <> Nothing And totaldiaFaltas(J, 1) > #12:00:00 AM#
                    'Caso o Inicio da Falta nao seja maior que 20:00 (ou outra Tolerancia colocada), quer dizer que o Trabalho de Noite existe
                    If TimeSerial(Hour(dtHoraNormais), Minute(dtHoraNormais), 0) > dtToleranciaDia Then
                        SaldoNoveVint = dtHoraNormais
                        ' Breastfeeding tolerance is used up across rows. With 01:00 of tolerance,
                        ' a 00:40 row drops to zero and 00:20 remains. A following 00:50 row then
                        ' becomes 00:30 and the tolerance reaches zero.
                        If dtToleranciaDiaAmamentacao <> #12:00:00 AM# Then
                            If totaldiaFaltas(J, 3) > dtToleranciaDiaAmamentacao Then
                                totaldiaFaltas(J, 3) = SomaHoras(totaldiaFaltas(J, 3), dtToleranciaDiaAmamentacao, -1)
                                dtToleranciaDiaAmamentacao = #12:00:00 AM#
                            Else
                                dtToleranciaDiaAmamentacao = SomaHoras(dtToleranciaDiaAmamentacao, totaldiaFaltas(J, 3), -1)
                                totaldiaFaltas(J, 3) = #12:00:00 AM#
                            End If
                        End If

                        ' Column 6 selects the pause type: 1 gives FaltaPausaPaga, 2 gives
                        ' FaltaPausaNaoPaga, and anything else gives 0.
                        If intTotaldiaFaltas(J, 6) = 1 Then
                            tipoPausa = FaltaPausaPaga
                        ElseIf intTotaldiaFaltas(J, 6) = 2 Then
                            tipoPausa = FaltaPausaNaoPaga
                        Else
                            tipoPausa = 0
                        End If

                        'Coloca-se o Inicio e o fim da Falta: não se pode usar existeFalta porque Ae trabalha entre 10 e 16 e Af sendo as faltas mais que uma várias faltas no mesmo período nao são inseridas
                        If temFalta(varNumeroEmpregado, totaldiaFaltas(J, 1), totaldiaFaltas(J, 3), True, strEstadoFalta) = False Then

                            'Acerta-se o horario de Falta
                            '+- 16-10-2012 Já não possivel que havia inserção de faltas na hora das refeiões
                            data_Inicio = IIf(strEstadoFalta = "2", dtDataHoraInicioHorario, totaldiaFaltas(J, 1))
                            data_fim = IIf(strEstadoFalta = "2", dtDataHoraFimHorario, totaldiaFaltas(J, 2))

                            'Força a que não se insiram faltas a meio de um Evento caso isto seja detectado
                            If TemFaltaEntre(varNumeroEmpregado, data_Inicio, data_fim, totaldiaFaltas(J, 3)) = False Then
                                'Coloca o horario de inicio a data corrigida bem como a falta corrigida
                                If TimeSerial(Hour(totaldiaFaltas(J, 3)), Minute(totaldiaFaltas(J, 3)), 0) <= dtToleranciaDia And dtToleranciaDiaAmamentacao = #12:00:00 AM# Then
                                    dtTotalHorasFalta = #12:00:00 AM#
                                Else
                                    If FaltouTodoDia = False Then
                                        If dtToleranciaDiaAmamentacao = #12:00:00 AM# Then
                                            dtTotalHorasFalta = totaldiaFaltas(J, 3)
                                        Else
                                            dtTotalHorasFalta = totaldiaFaltas(J, 3)
                                        End If
                                    Else
                                        dtTotalHorasFalta = totaldiaFaltas(J, 3)
                                    End If
                                End If

                                If dtTotalHorasFalta > #12:00:00 AM# Then
                                    Call InserirHorasEmpregado(varNumeroEmpregado, varData, totaldiaFaltas(J, 1), totaldiaFaltas(J, 2), dtTotalHorasFalta, 1, 0, tipoPausa, 1,
                                        varArredondarFaltasPara,
                                        varArredondarFaltasDepoisDe,
                                        varLimiteSuperiorTempoFalta, False, intTotaldiaFaltas(J, 4),
                                        Oficinas(J, 0), False, False, Nothing, 0, False, strEstadoFalta, 0, intTotaldiaFaltas(J, 9))
                                End If

                                ' Each checked row uses up day tolerance, inserted or not. With
                                ' 00:15 of tolerance and two 00:10 rows, the first is dropped and
                                ' leaves 00:05, so the second is recorded.
                                dtToleranciaDia = SomaHoras(dtToleranciaDia, totaldiaFaltas(J, 3), -1)
                            End If

                        End If

                    End If
                    J = J + 1
                End While
            End If
        End If

        'Inserção de Extras

        'Somatório dos Turnos de Extras. indiceExtras atinjido na função devidaCasa
        ArredondaHoraEntradaSaidaDia(totaldiaextras, varArredondarExtrasPara, varArredondarExtrasDepoisDe, blnArredondarEntradaSaidaDia)
        ' dtAlmoco starts at the day's break time and tracks how much of each row's break cap is
        ' already used.
        dtAlmoco = dttempoAlmocodia
        ' Scans extras up to indiceExtras inclusive and skips rows with no duration or no start.
        ' Every kept row's duration is added to dtFoint, the worked-time total.
        For J = 0 To indiceExtras
            If totaldiaextras(J, 3) > #12:00:00 AM# And totaldiaextras(J, 1) > #12:00:00 AM# Then

                If intTotaldiaextras(J, 8) = 2 Then strEstadoFalta = "2"
                dtFoint = SomaHoras(dtFoint, totaldiaextras(J, 3), 1)

                ' Extras are recorded only when the day has an even number of punches.
                If NumPicagensDia Mod 2 = 0 Then

                    If totaldiaextras(J, 6) <> #12:00:00 AM# And intExtraPeriodoDescanso = 0 Then
                        ' Rows with a cap in column 6 (mode 0) fill the allowance. If dtAlmoco is
                        ' 00:30, the cap is 01:00 and the row is 00:45, the row is cut to 00:30
                        ' and dtAlmoco reaches 01:00. When dtAlmoco is zero, the row is left
                        ' unchanged.
                        If SomaHoras(dtAlmoco, totaldiaextras(J, 3), 1) <= totaldiaextras(J, 6) Then
                            dtAlmoco = SomaHoras(dtAlmoco, totaldiaextras(J, 3), 1)
                        Else
                            If dtAlmoco > #12:00:00 AM# Then
                                '00/000/2007 INSERIDA A FORMATAÇÃO 'Format(xxx,"HH:mm")
                                totaldiaextras(J, 3) = Format(SomaHoras(totaldiaextras(J, 6), dtAlmoco, -1), "HH:mm")
                                dtAlmoco = totaldiaextras(J, 6)
                            End If
                        End If
                    'No caso de não existir menos de Duas Horas por falta é preciso somar ao inicio do percurso a hora de almoço ja utilizada no caso existir Extra de Almoço
                    ElseIf totaldiaextras(J, 6) <> #12:00:00 AM# And intExtraPeriodoDescanso = 1 And dttempoAlmocodia > #12:00:00 AM# Then
                        ' Mode 1 with a break time for the day discards capped rows entirely.
                        totaldiaextras(J, 3) = #12:00:00 AM#
                    End If

                    ' Mode 2 skips a row whose cap equals arrTempoAlmoco(0, 8) when both the row
                    ' and its distance to the schedule end are at least that cap.
                    If intExtraPeriodoDescanso = 2 And totaldiaextras(J, 6) <> #12:00:00 AM# And totaldiaextras(J, 6) = arrTempoAlmoco(0, 8) _
                    And totaldiaextras(J, 3) >= totaldiaextras(J, 6) _
                    And Format(SomaDataHora(dtDataHoraFimHorario, totaldiaextras(J, 2), -1), "HH:mm") >= totaldiaextras(J, 6) Then
                        'Filtra os casos em que a Pausa paga é no fim do Horario de trabalho Porque já sahiu do trabalho
                        'Não gravamos o tempo de almoço
                    Else
                        '+-9-11-2012 insiro as faltas se forem internas da paga acrescentando de manhã!!! só se nao for segmentado
                        If totaldiaextras(J, 3) > #12:00:00 AM# And (Format(totaldiaextras(J, 6), "HH:mm") = #12:00:00 AM# Or (TimeSerial(0, Minute(totaldiaextras(J, 3)), 0) >= varLimiteInferiorTempoExtra Or Minute(totaldiaextras(J, 3)) = 0)) Then
                            '+-10/05/2013 Acrescentei o blnFeriados no caso de existir duas Faltas ... campo numero de empregados duplicado aqui ...
                            If blnFeriados = True Then
                                ' With blnFeriados, the row's own start becomes the record date
                                ' and the span start is clamped up to varData. Otherwise varData
                                ' is the date and the raw start is used.
                                Call InserirHorasEmpregado(varNumeroEmpregado, totaldiaextras(J, 1), IIf(totaldiaextras(J, 1) < varData, varData, totaldiaextras(J, 1)), totaldiaextras(J, 2), totaldiaextras(J, 3), intTotaldiaextras(J, 0), intTotaldiaextras(J, 4), 0, 1,
                                    varArredondarExtrasPara,
                                    varArredondarExtrasDepoisDe,
                                    totaldiaextras(J, 5), (blnArredondamentoParcial = True And totaldiaextras(J, 5) <> TimeSerial(0, 0, 1)), 0, "",
                                    False, False, totaldiaextras(J, 6), intExtraPeriodoDescanso, blnFeriados, strEstadoFalta, 0, intTotaldiaextras(J, 9))
                            Else
                                Call InserirHorasEmpregado(varNumeroEmpregado, varData, totaldiaextras(J, 1), totaldiaextras(J, 2), totaldiaextras(J, 3), intTotaldiaextras(J, 0), intTotaldiaextras(J, 4), 0, 1,
                                    varArredondarExtrasPara,
                                    varArredondarExtrasDepoisDe,
                                    totaldiaextras(J, 5), (blnArredondamentoParcial = True And totaldiaextras(J, 5) <> TimeSerial(0, 0, 1)), 0, "",
                                    False, False, totaldiaextras(J, 6), intExtraPeriodoDescanso, False, strEstadoFalta, 0, intTotaldiaextras(J, 9))
                            End If
                        End If
                    End If

                End If

            End If
        Next

        ' For shift-type schedules with an extras code on a working day, the remaining absence
        ' time becomes an extra under CodigoExtra. This needs intTemp 1, a value at least the
        ' lower extras limit, and not a whole-day absence.
        If CodigoExtra > 0 And intTipoHorario >= 3 Then
            'Caso de Adaptabilidade a noite
            If DiaTrabalho = True Then 'Marca Caso no Caso de Feriado nota Âncora!
                If intTemp = 1 And dtTotalHorasFalta >= varLimiteInferiorTempoExtra Then
                    If FaltouTodoDia = True Then
                    Else
                        Call InserirHorasEmpregado(varNumeroEmpregado, varData, varData, varData, dtTotalHorasFalta, 2, CodigoExtra, 0, 1,
                            varArredondarExtrasPara,
                            varArredondarExtrasDepoisDe,
                            varLimiteInferiorTempoExtra, blnArredondamentoParcial, 0, "",
                            False, False, #12:00:00 AM#, 0, False, strEstadoFalta, intTemp, lngHorario)
                    End If
                End If
            End If
        End If

        Call escaloes(varNumeroEmpregado, varData, intTipoHorario, lngHorario, totaldiaEfectivo)

        ' With a schedule and not a whole-day absence, a zero total for types other than 3 and 4
        ' is refilled from saldos before the summary record.
        If lngHorario <> 0 And Not FaltouTodoDia Then
            If dtTotalHorasFalta = #12:00:00 AM# And (intTipoHorario <> 3 And intTipoHorario <> 4) Then
                dtTotalHorasFalta = saldos(varNumeroEmpregado, intTipoHorario, lngHorario, varData, HorasDia, totaldiaEfectivo, False, P, lngHorario2, lngHorario3, intTemp, dtToleranciaDiaAmamentacao)
            End If

            ' The shared effective counter is reset and then left pointing at the first row with
            ' no duration.
            indiceEfectivo = 0
            dtFoint = #12:00:00 AM#

            While totaldiaEfectivo(indiceEfectivo, 3) > #12:00:00 AM#
                dtFoint = SomaHoras(dtFoint, totaldiaEfectivo(indiceEfectivo, 3), 1)
                If intTotaldiaEfectivo(indiceEfectivo, 8) = 2 Then strEstadoFalta = "2"
                indiceEfectivo = indiceEfectivo + 1
            End While

            ' With no minimum hours, the summary uses the summed effective time instead of the
            ' balance.
            If varMinimoHoras = #12:00:00 AM# And dtFoint > #12:00:00 AM# Then dtTotalHorasFalta = dtFoint
            ' The final argument maps an intTemp of 0 to 1 and passes -1 or 1 through unchanged.
            Call InserirHorasEmpregado(varNumeroEmpregado, varData, varData, varData, dtTotalHorasFalta, 4, 0, 0, 0, Nothing, Nothing, Nothing, False, 0, "", False, False, Nothing, 0, False, "0", IIf(intTemp = 0, 1, intTemp), lngHorario)

            'Criar Extra de Ferias
            'Extra de Ferias: Se o empregado faltou alguns dias Descontam-se as faltan ao tempo de Ferias
            levaFerias = Val(FastExecScalar("Select sisConfiguracaoGeral.ExtraFerias From sisConfiguracaoGeral Where sisConfiguracaoGeral.Codigo=1") & "")
            ' A positive configured extras code leads to a record only when FaltaFerias reports
            ' positive time for the day.
            If levaFerias > 0 Then
                totalFeriasEmpregados = FaltaFerias(varNumeroEmpregado, varData)
                If totalFeriasEmpregados > #12:00:00 AM# Then
                    Call InserirHorasEmpregado(varNumeroEmpregado, varData, varData, varData, dtTotalHorasFalta, 2, levaFerias, 0, 0, Nothing, Nothing, Nothing, False, 0, "", False, False, Nothing, 0, False, "0", 1, lngHorario)
                End If
            End If
        Else
            ' With no schedule, a partial day still gets a summary of effective time, provided a
            ' date is given.
            If FaltouTodoDia = False Then
                indiceEfectivo = 0
                dtFoint = #12:00:00 AM#
                While totaldiaEfectivo(indiceEfectivo, 3) > #12:00:00 AM#
                    dtFoint = SomaHoras(dtFoint, totaldiaEfectivo(indiceEfectivo, 3), 1)
                    If intTotaldiaEfectivo(indiceEfectivo, 8) = 2 Then strEstadoFalta = "2"
                    indiceEfectivo = indiceEfectivo + 1
                End While
                If varData <> Nothing Then Call InserirHorasEmpregado(varNumeroEmpregado, varData, varData, varData, dtFoint, 4, 0, 0, 0, Nothing, Nothing, Nothing, False, 0, "", False, False, Nothing, 0, False, "0", IIf(intTemp = 0, 1, intTemp), lngHorario)
            Else
                If FaltouTodoDia Then
                    ' A whole-day absence counts at least the minimum hours before being compared
                    ' with FaltasServico.
                    If dtTotalHorasFalta < varMinimoHoras Then dtTotalHorasFalta = varMinimoHoras

                    If dtTotalHorasFalta > #12:00:00 AM# Then

                        tempoUmDiaFalta = FaltasServico(varNumeroEmpregado, varData)

                        ' The difference sets intTemp's sign. With 08:00 counted and 06:00 of
                        ' service, 02:00 goes with -1; against 09:00, 01:00 goes with 1. Equal
                        ' values give zero and leave intTemp as it was.
                        If dtTotalHorasFalta < tempoUmDiaFalta Then
                            dtTotalHorasFalta = SomaHoras(tempoUmDiaFalta, dtTotalHorasFalta, -1)
                            intTemp = 1
                        Else
                            dtTotalHorasFalta = SomaHoras(dtTotalHorasFalta, tempoUmDiaFalta, -1)
                            If dtTotalHorasFalta > #12:00:00 AM# Then
                                intTemp = -1
                            End If
                        End If

                        'Posso colocar esta afectacção. Se tiver refeição dentro da falta esta fica registada
                        If dtToleranciaDiaAmamentacao <> #12:00:00 AM# Then dtTotalHorasFalta = SomaHoras(dtTotalHorasFalta, dtToleranciaDiaAmamentacao, -1)
                        Call InserirHorasEmpregado(varNumeroEmpregado, varData, varData, varData, dtTotalHorasFalta, 4, 0, 0, 0, Nothing, Nothing, Nothing, False, 0, "", False, False, Nothing, 0, False, "0", IIf(intTemp = 0, 1, intTemp), lngHorario)

                    End If
                End If
            End If
        End If

        ' Worked time outside a whole-day absence gets a record. Otherwise a working day gets one
        ' with no time.
        If dtFoint > #12:00:00 AM# And Not FaltouTodoDia Then
            ' With blnAnularTemposExtrasSaldo and a night balance, only that balance is recorded
            ' in place of the worked total.
            If blnAnularTemposExtrasSaldo = True And SaldoNoveVint <> #12:00:00 AM# Then
                Call InserirHorasEmpregado(varNumeroEmpregado, varData, varData, varData, SaldoNoveVint, 0, 0, 0, 0, Nothing, Nothing, Nothing, False, 0, "", False, False, Nothing, 0, False, strEstadoFalta, 0, lngHorario)
            Else
                Call InserirHorasEmpregado(varNumeroEmpregado, varData, varData, varData, dtFoint, 0, 0, 0, 0, Nothing, Nothing, Nothing, False, 0, "", False, False, Nothing, 0, False, strEstadoFalta, 0, lngHorario)
                If blnAnularTemposExtras = True And SaldoNoveVint <> #12:00:00 AM# Then
                    ' The night balance overwrites HorasNormais on this employee-day's record. For
                    ' SQL backends it is prefixed with the 1899-12-30 base date, and the filter
                    ' date is wrapped in sep.
                    hdia = Format(SaldoNoveVint, "HH:mm")
                    If BaseSqlCronos <> "" Then hdia = "1899-12-30 " & hdia
                    Call AlteraCampoTabela("HorasEmpregado", "HorasNormais", "'" & hdia & "'", "HorasEmpregado.TipoHora = 0 And HorasEmpregado.NumeroEmpregado = " & varNumeroEmpregado & " And HorasEmpregado.DataInicio = " & sep & Format(varData, "yyyy-MM-dd HH:mm:ss") & sep)
                End If
            End If
        Else
            If varData <> Nothing Then
                If DiaTrabalho = True Then
                    Call InserirHorasEmpregado(varNumeroEmpregado, varData, varData, varData, Nothing, 0, 0, 0, 0, Nothing, Nothing, Nothing, False, 0, "", False, False, Nothing, 0, False, strEstadoFalta, 0, lngHorario)
                End If
            End If
        End If

        ' Stops normal flow before the handler label.
        Exit Sub
Erro:
        If MsgOk = 0 Then
            ' MsgOk 0 appends the error to ErrosWS.txt in the application directory instead of
            ' showing a message box.
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " InserirFaltasExtras() " & Err.Description)
        Else
            MsgBox("Erro imprevisto no Empregado: " & Str(varNumeroEmpregado) & "  " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If

        ' Resumes after the statement that failed, so the remaining records for the day are still
        ' attempted.
        Resume Next


    End Sub
End Module
