' Works out the lunch-break adjustment for one employee's day by editing the effective-time column
' of the ByRef segment table totaldiaEfectivo. The function's own return value is only ever
' midnight. It builds the absolute lunch window from the day offsets. It may then narrow the lunch
' times around an absence found in HorasEmpregado. Next it walks the filled rows, sorting each
' against the window and adding up the time worked inside lunch and the gaps between segments. For
' TipoHoras -1 it may deduct a shortfall against dtMinimoHoras from the last rows, and for
' TipoHoras 0 it writes the capped gap total into the row after the last one.
Imports WelnoLia.LordaVex

Partial Module Processamento

    Function TempoAlmoco(ByVal lngNumeroEmpregado As Long, ByRef totaldiaEfectivo As Object, ByVal dtData As Date, ByVal DiaInicio As Integer, _
                         ByVal IniAlmoco As Date, ByVal DiaFim As Integer, ByVal FimAlmoco As Date, ByVal dtMinimoHoras As Date, ByVal dtMaximoHoras As Date, _
                         ByVal TipoHoras As Integer, ByVal dtFaltasEmServicoAlmoco As Date) As Date
        Dim horaultimotrabal As Date
        Dim RsFaltas As New DataTable
        On Error GoTo Erro_Renamed
        Dim TinicioAlmoco, TFimAlmoco As Date

        Dim horaini, horadif, tempoIntervalo, horamed, tempoTotalAlmoco, dtDiaCalcAlmoco As Date
        Dim p, r As Integer
        Dim analisaIntervalo As Boolean
        Dim strSql As String
        Dim dayCounter As Integer

        TempoAlmoco = #12:00:00 AM#

        ' Converting through an HH:mm string drops the date part and the seconds, so later
        ' comparisons with TimeSerial values and formatted times compare clock times only.
        IniAlmoco = Format(IniAlmoco, "HH:mm")
        FimAlmoco = Format(FimAlmoco, "HH:mm")
        dtMinimoHoras = Format(dtMinimoHoras, "HH:mm")
        dtMaximoHoras = Format(dtMaximoHoras, "HH:mm")

        horadif = #12:00:00 AM#
        p = 0
        tempoTotalAlmoco = #12:00:00 AM#
        tempoIntervalo = #12:00:00 AM#

        ' The window is absolute: DiaInicio and DiaFim are day offsets from dtData, so a lunch
        ' that crosses midnight can use a larger DiaFim.
        TinicioAlmoco = SomaHoras(DateAdd(DateInterval.Day, DiaInicio, dtData), IniAlmoco, 1)
        TFimAlmoco = SomaHoras(DateAdd(DateInterval.Day, DiaFim, dtData), FimAlmoco, 1)

        ' The absence lookup runs only when meal-time cancelling is switched on and a non-zero
        ' minimum break is set; the partial-overlap branches below also run when TipoHoras is 0.
        analisaIntervalo = blnAnularTempoDuranteRefeicao And dtMinimoHoras > #12:00:00 AM#

        If analisaIntervalo Then

            strSql = "Select DataInicio, DataFim From HorasEmpregado Where TipoHora=1 " & _
                     "And Not CodigoFalta Is Null And NumeroEmpregado=" & lngNumeroEmpregado & _
                     " AND ((HorasEmpregado.DataInicio > '" & Format(TinicioAlmoco, "yyyy-MM-dd HH:mm") & "' And HorasEmpregado.DataInicio < '" & Format(TFimAlmoco, "yyyy-MM-dd HH:mm") & "' And HorasEmpregado.DataFim > '" & Format(TFimAlmoco, "yyyy-MM-dd HH:mm") & "') Or " & _
                     "(HorasEmpregado.DataFim > '" & Format(TinicioAlmoco, "yyyy-MM-dd HH:mm") & "' And HorasEmpregado.DataFim < '" & Format(TFimAlmoco, "yyyy-MM-dd HH:mm") & "' And HorasEmpregado.DataInicio < '" & Format(TinicioAlmoco, "yyyy-MM-dd HH:mm") & "'))"
            RsFaltas = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)
            If RsFaltas.Rows.Count > 0 Then
                ' Only the first matching absence is used. If it began before lunch, the lunch
                ' start moves to its end; otherwise, if it runs past lunch end, the lunch end
                ' moves to its start. Only IniAlmoco and FimAlmoco change, so the window tests
                ' below still use the original TinicioAlmoco and TFimAlmoco.
                If RsFaltas.Rows(0).Item("DataInicio") < TinicioAlmoco Then
                    IniAlmoco = Format(RsFaltas.Rows(0).Item("Datafim"), "HH:mm")
                Else
                    If RsFaltas.Rows(0).Item("Datafim") > TFimAlmoco Then
                        FimAlmoco = Format(RsFaltas.Rows(0).Item("DataInicio"), "HH:mm")
                    End If
                End If
            End If
            Call RsFaltas.Clear()
        End If

        dayCounter = 0
        ' Finds the index of the last filled row (column 3 non-zero), or -1 when the first row is
        ' empty. Because And does not short-circuit, the table's first dimension must reach index
        ' 15.
        While totaldiaEfectivo(dayCounter, 3) <> #12:00:00 AM# And dayCounter < 15
            dayCounter += 1
        End While
        dayCounter -= 1

        ' Columns 1 and 2 hold a segment's start and end, and column 3 holds its effective time. A
        ' segment covering the whole window, including one whose end wraps past midnight, has
        ' dtMinimoHoras taken straight off column 3.
        While totaldiaEfectivo(p, 3) <> #12:00:00 AM# And p < 15
            ' A row flagged 1:00 in column 5 is passed over, and the next row is used only if it
            ' is filled.
            If totaldiaEfectivo(p, 5) = #1:00:00 AM# Then
                p += 1
                If totaldiaEfectivo(p, 3) = #12:00:00 AM# Then Exit While
            End If

            'ANALISE DO INICIO DO ALMOCO
            If totaldiaEfectivo(p, 1) <> totaldiaEfectivo(p, 2) And totaldiaEfectivo(p, 1) <= TinicioAlmoco And _
               (totaldiaEfectivo(p, 2) >= TFimAlmoco Or (totaldiaEfectivo(p, 2) < totaldiaEfectivo(p, 1) And totaldiaEfectivo(p, 2) <= TFimAlmoco)) Then

                'SE NAO EXISTE ALMOCO
                totaldiaEfectivo(p, 3) = SomaHoras(totaldiaEfectivo(p, 3), dtMinimoHoras, -1)

            ElseIf (analisaIntervalo Or TipoHoras = 0) And (totaldiaEfectivo(p, 1) <> totaldiaEfectivo(p, 2) And _
                   totaldiaEfectivo(p, 1) <= TinicioAlmoco And totaldiaEfectivo(p, 2) > TinicioAlmoco) Then

                ' The segment started before lunch and ended inside it. The clock time from lunch
                ' start to its end counts as worked lunch: an end of 12:45 with lunch at 12:30
                ' gives 0:15. It counts only when below dtToleranciaAnularTempos, or always when
                ' that tolerance is zero.
                dtDiaCalcAlmoco = SomaHoras(TimeSerial(Hour(totaldiaEfectivo(p, 2)), Minute(totaldiaEfectivo(p, 2)), 0), IniAlmoco, -1)
                If dtDiaCalcAlmoco < dtToleranciaAnularTempos Or dtToleranciaAnularTempos = #12:00:00 AM# Then
                    tempoTotalAlmoco = SomaHoras(tempoTotalAlmoco, dtDiaCalcAlmoco, 1)
                End If

                'ANALISE DO FIM DO ALMOCO
            ElseIf (analisaIntervalo Or TipoHoras = 0) And (totaldiaEfectivo(p, 1) <> totaldiaEfectivo(p, 2) And _
                   totaldiaEfectivo(p, 1) <= TFimAlmoco And totaldiaEfectivo(p, 2) >= TFimAlmoco) And horaultimotrabal > #12:00:00 AM# Then

                ' The segment began inside lunch and ran past its end. The gap since the previous
                ' segment adds to tempoIntervalo, and the span between lunch end and the segment
                ' start adds to the worked-lunch total under the same tolerance rule.
                tempoIntervalo = SomaHoras(tempoIntervalo, DateTimeDif(horaultimotrabal, totaldiaEfectivo(p, 1)), 1)
                dtDiaCalcAlmoco = DateTimeDif(FimAlmoco, TimeSerial(Hour(totaldiaEfectivo(p, 1)), Minute(totaldiaEfectivo(p, 1)), 0))
                If dtDiaCalcAlmoco < dtToleranciaAnularTempos Or dtToleranciaAnularTempos = #12:00:00 AM# Then
                    tempoTotalAlmoco = SomaHoras(tempoTotalAlmoco, dtDiaCalcAlmoco, 1)
                End If

            ElseIf TFimAlmoco > totaldiaEfectivo(dayCounter, 2) Then

                ' Reached when lunch ends after the day's last segment. The whole segment's
                ' duration counts, under the tolerance rule.
                dtDiaCalcAlmoco = DateTimeDif(totaldiaEfectivo(p, 2), totaldiaEfectivo(p, 1))
                If dtDiaCalcAlmoco < dtToleranciaAnularTempos Or dtToleranciaAnularTempos = #12:00:00 AM# Then
                    tempoTotalAlmoco = SomaHoras(tempoTotalAlmoco, dtDiaCalcAlmoco, 1)
                End If

            ElseIf (analisaIntervalo Or TipoHoras = 0) And (totaldiaEfectivo(p, 1) <> totaldiaEfectivo(p, 2) And _
                    totaldiaEfectivo(p, 1) >= TinicioAlmoco And totaldiaEfectivo(p, 2) <= TFimAlmoco) And _
                    Format(totaldiaEfectivo(p, 1), "yyyy-MM-dd") = Format(totaldiaEfectivo(p, 2), "yyyy-MM-dd") Then

                ' For a segment wholly inside the window on one calendar day, its gap from the
                ' previous end goes to tempoIntervalo and its full length goes to the worked-lunch
                ' total, with no tolerance check.
                tempoIntervalo = SomaHoras(tempoIntervalo, SomaHoras(totaldiaEfectivo(p, 1), horaultimotrabal, -1), 1)
                tempoTotalAlmoco = SomaHoras(SomaHoras(totaldiaEfectivo(p, 2), totaldiaEfectivo(p, 1), -1), tempoTotalAlmoco, 1)

            End If

            'VALORES TEMPORÁRIOS
            horaultimotrabal = totaldiaEfectivo(p, 2)

            ' After the loop, p is one past the last row handled; the code below relies on this
            ' for p - 1, p - 2 and p.
            p += 1
        End While


        If tempoTotalAlmoco > #12:00:00 AM# And TipoHoras = -1 Then
            ' The span starts at the first segment's start when lunch begins earlier than that;
            ' otherwise it starts at the lunch time on that segment's date.
            If IniAlmoco < TimeSerial(Hour(totaldiaEfectivo(0, 1)), Minute(totaldiaEfectivo(0, 1)), 0) Then
                horaini = totaldiaEfectivo(0, 1)
            Else
                horaini = CDate(Format(totaldiaEfectivo(0, 1), "yyyy-MM-dd") & " " & Format(IniAlmoco, "HH:mm"))
            End If

            If TFimAlmoco < horaultimotrabal Then
                horaultimotrabal = TFimAlmoco
            End If


            horamed = SomaHoras(horaultimotrabal, horaini, -1)

            ' horadif is the span minus the time worked in lunch, that is, the break actually
            ' taken. For example, 12:30 to 13:30 is 1:00; with 0:40 worked this gives 0:20, and a
            ' 1:00 minimum leaves a 0:40 shortfall.
            horadif = Format(SomaHoras(horamed, tempoTotalAlmoco, -1), "HH:mm")
            If (Hour(horadif) > 0 Or Minute(horadif) > 0) And TimeSerial(Hour(dtMinimoHoras), Minute(dtMinimoHoras), 0) > TimeSerial(Hour(horadif), Minute(horadif), 0) Then
                ' With no in-service absence over lunch, the shortfall comes off the last row if
                ' it can absorb it and the third row starts before lunch end. Otherwise it comes
                ' off the row before, when that row can absorb it.
                If Not TemFaltaServicoEntre(lngNumeroEmpregado, TinicioAlmoco, TFimAlmoco, dtFaltasEmServicoAlmoco) Then
                    If totaldiaEfectivo(p - 1, 3) >= SomaHoras(dtMinimoHoras, horadif, -1) And SomaHoras(dtMinimoHoras, horadif, -1) > #12:00:00 AM# And _
                        totaldiaEfectivo(2, 1) < TFimAlmoco Then
                        totaldiaEfectivo(p - 1, 3) = SomaHoras(totaldiaEfectivo(p - 1, 3), SomaHoras(dtMinimoHoras, horadif, -1), -1)
                    ElseIf p >= 2 Then
                        If totaldiaEfectivo(p - 2, 3) >= SomaHoras(dtMinimoHoras, horadif, -1) And SomaHoras(dtMinimoHoras, horadif, -1) > #12:00:00 AM# Then
                            totaldiaEfectivo(p - 2, 3) = SomaHoras(totaldiaEfectivo(p - 2, 3), SomaHoras(dtMinimoHoras, horadif, -1), -1)
                        End If
                    End If
                Else
                    totaldiaEfectivo(p - 1, 3) = totaldiaEfectivo(p - 1, 3)
                End If
            Else
                ' When there is no shortfall, a day with exactly two records, no break taken and
                ' more than 5:00 in the last row loses the full minimum.
                r = Val(LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar("Select RegistosDia from DiasProcEmpregado Where DiasProcEmpregado.NumeroEmpregado=" & lngNumeroEmpregado & _
                        " And DiasProcEmpregado.Inicio='" & Format(TFimAlmoco, "yyyy-MM-dd") & "'") & "")
                If r = 2 And horadif = #12:00:00 AM# And totaldiaEfectivo(p - 1, 3) > #5:00:00 AM# Then
                    totaldiaEfectivo(p - 1, 3) = SomaHoras(totaldiaEfectivo(p - 1, 3), dtMinimoHoras, -1)
                End If
            End If
        Else
            ' TipoHoras 0 writes the summed gaps, capped at dtMaximoHoras, into row p. Max minus
            ' (max minus gap) equals the gap: 0:40 against 1:00 gives 0:40. The HH:mm strings
            ' compare in time order because both share the same zero-padded layout.
            If TipoHoras = 0 And tempoIntervalo <> #12:00:00 AM# Then
                If Format(tempoIntervalo, "HH:mm") <= Format(dtMaximoHoras, "HH:mm") Then
                    totaldiaEfectivo(p, 3) = SomaHoras(dtMaximoHoras, SomaHoras(dtMaximoHoras, tempoIntervalo, -1), -1)
                Else
                    totaldiaEfectivo(p, 3) = dtMaximoHoras
                End If
                Exit Function
            End If
        End If


Sair:
        Exit Function

Erro_Renamed:

        ' Errors are logged to ErrosWS.txt when MsgOk is 0 and shown in a message box otherwise.
        ' In both cases control resumes at Sair and the function returns midnight.
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " TempoAlmoco() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Resume Sair
    End Function

End Module
