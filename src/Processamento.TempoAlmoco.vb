' Adjusts an employee's day of clocked segments for the lunch break. The result is the zero time
' set at the start on every path; the real output is written into the totaldiaEfectivo array
' passed by reference. The lunch window is built from the date and day offsets, and may be
' narrowed by coded absence records read from HorasEmpregado. Each filled row of the array is then
' compared with the window to total the time worked inside it and the gaps between segments.
' Depending on TipoHoras, those totals either take a break shortfall out of a row's column 3 or
' write the capped break into the first empty row.
Imports System.Data.OleDb
Imports System.Math
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.FuncoesWeb
Imports WelnoLia.LordaVex.DAL.OLEDB

Partial Module Processamento
    Public Function TempoAlmoco(ByVal lngNumeroEmpregado As Long, ByRef totaldiaEfectivo As Object, ByVal dtData As Date, ByVal DiaInicio As Integer, ByVal IniAlmoco As Date, ByVal DiaFim As Integer, ByVal FimAlmoco As Date, ByVal dtMinimoHoras As Date, ByVal dtMaximoHoras As Date, ByVal TipoHoras As Integer, ByVal dtFaltasEmServicoAlmoco As Date) As Date
        Dim dtRsTempAlm As New DataTable
        On Error GoTo TrataErro
        Dim Inicio As Date
        Dim Fim As Date
        Dim Inicio1 As Date
        Dim Fim1 As Date
        Dim TempoIntervalo As Date
        Dim tempoTotaldiaEfectivo As Date
        Dim Ind As Integer
        Dim tempoTotal2 As Date
        Dim Intervalof1 As Date
        Dim Intervalof2 As Date
        Dim registos As Integer
        Dim Argumento As String
        Dim bolHorarioRotativo As Boolean
        TempoAlmoco = #12:00:00 AM#
        ' Format returns HH:mm text that is converted back to Date, so the date part and seconds
        ' are dropped and only a time of day remains; later comparisons with TimeSerial values
        ' depend on this.
        IniAlmoco = Format(IniAlmoco, "HH:mm")
        FimAlmoco = Format(FimAlmoco, "HH:mm")
        dtMinimoHoras = Format(dtMinimoHoras, "HH:mm")
        dtMaximoHoras = Format(dtMaximoHoras, "HH:mm")
        Intervalof2 = #12:00:00 AM#
        registos = 0
        tempoTotal2 = #12:00:00 AM#
        tempoTotaldiaEfectivo = #12:00:00 AM#
        ' Inicio and Fim are full date-times of the lunch window: dtData moved by DiaInicio or
        ' DiaFim days, combined with the lunch time through SomaHoras with sign 1; DiaInicio 0 at
        ' 12:00 and DiaFim 0 at 13:00 give 12:00–13:00 on dtData.
        Inicio = SomaHoras(DateAdd(DateInterval.Day, DiaInicio, dtData), IniAlmoco, 1)
        Fim = SomaHoras(DateAdd(DateInterval.Day, DiaFim, dtData), FimAlmoco, 1)
        ' 20121003 P.8695 Min-Max Horas sem Almoco
        bolHorarioRotativo = (blnAnularTempoDuranteRefeicao = True And DateTime.Compare(dtMinimoHoras, #12:00:00 AM#) > 0)
        ' The absence query and most later cases run only when the global flag is set and a
        ' minimum break above zero is configured.
        If bolHorarioRotativo = True Then
            ' Finds coded absence rows (TipoHora 1 with a CodigoFalta) that overlap only one edge
            ' of the window: starting inside it and ending after Fim, or ending inside it and
            ' starting before Inicio.
            Argumento = "Select DataInicio, DataFim " & _
            "From HorasEmpregado Where TipoHora=1 And Not CodigoFalta Is Null And NumeroEmpregado=" & lngNumeroEmpregado & " AND " & _
            "((HorasEmpregado.DataInicio > '" & Format(Inicio, "yyyy-MM-dd HH:mm") & "'" & _
            " And HorasEmpregado.DataInicio < '" & Format(Fim, "yyyy-MM-dd HH:mm") & "'" & _
            " And HorasEmpregado.DataFim > '" & Format(Fim, "yyyy-MM-dd HH:mm") & "')" & _
            " Or (HorasEmpregado.DataFim > '" & Format(Inicio, "yyyy-MM-dd HH:mm") & "'" & _
            " And HorasEmpregado.DataFim < '" & Format(Fim, "yyyy-MM-dd HH:mm") & "'" & _
            " And HorasEmpregado.DataInicio < '" & Format(Inicio, "yyyy-MM-dd HH:mm") & "'))"
            dtRsTempAlm = LigacaoFastOLEDB.FastExecReader(Argumento)
            If dtRsTempAlm.Rows.Count > 0 Then
                ' Only the first returned row is used: covering the window's start moves the lunch
                ' start to its end, otherwise covering the end moves the lunch end to its start.
                ' Inicio and Fim are not rebuilt, so only the time-of-day values used later
                ' change.
                If dtRsTempAlm.Rows(0)("DataInicio") < Inicio Then
                    IniAlmoco = Format(dtRsTempAlm.Rows(0)("Datafim"), "HH:mm")
                Else
                    If dtRsTempAlm.Rows(0)("Datafim") > Fim Then
                        FimAlmoco = Format(dtRsTempAlm.Rows(0)("DataInicio"), "HH:mm")
                    End If
                End If
            End If
            dtRsTempAlm.Clear()
        End If

        ' Ind ends as the index of the last row whose column 3 is set, scanning indexes 0 to 15;
        ' with no filled row it is -1.
        Ind = 0
        Do While totaldiaEfectivo(Ind, 3) <> #12:00:00 AM# And Ind < 15
            Ind = Ind + 1
        Loop
        Ind = Ind - 1
        ' Columns 1 and 2 hold a segment's start and end; the loop stops at the first row whose
        ' column 3 is zero.
        Do While totaldiaEfectivo(registos, 3) <> #12:00:00 AM# And registos < 15
            ' A row flagged 1:00 in column 5 is passed over, and the next row is handled only if
            ' it is filled.
            If totaldiaEfectivo(registos, 5) = #1:00:00 AM# Then
                registos = registos + 1
                If totaldiaEfectivo(registos, 3) = #12:00:00 AM# Then Exit Do
            End If
            ' A segment spanning the whole window, or one whose end wrapped below its start, has
            ' the full minimum break taken straight from its column 3.
            If totaldiaEfectivo(registos, 1) <> totaldiaEfectivo(registos, 2) And _
            totaldiaEfectivo(registos, 1) <= Inicio And _
            (totaldiaEfectivo(registos, 2) >= Fim Or _
            totaldiaEfectivo(registos, 2) < totaldiaEfectivo(registos, 1) And _
            totaldiaEfectivo(registos, 2) <= Fim) Then
                totaldiaEfectivo(registos, 3) = SomaHoras(totaldiaEfectivo(registos, 3), dtMinimoHoras, -1)
            Else
                ' A segment starting before the window and ending inside it: its end time less the
                ' lunch start is time worked into lunch, e.g. 08:00–12:30 with lunch at 12:00
                ' gives 0:30. It counts only below the tolerance or when the tolerance is zero.
                If (bolHorarioRotativo = True Or TipoHoras = 0) And _
                (totaldiaEfectivo(registos, 1) <> totaldiaEfectivo(registos, 2) And _
                totaldiaEfectivo(registos, 1) <= Inicio And _
                totaldiaEfectivo(registos, 2) > Inicio) Then
                    TempoIntervalo = SomaHoras(TimeSerial(Hour(totaldiaEfectivo(registos, 2)), _
                    Minute(totaldiaEfectivo(registos, 2)), 0), IniAlmoco, -1)
                    If DateTime.Compare(TempoIntervalo, (dtToleranciaAnularTempos)) < 0 Or DateTime.Compare(dtToleranciaAnularTempos, #12:00:00 AM#) = 0 Then
                        tempoTotal2 = SomaHoras(tempoTotal2, TempoIntervalo, 1)
                    End If
                Else
                    ' A segment resuming inside the window and running past its end adds its gap
                    ' from the previous end Fim1 to the break taken, and counts the difference
                    ' between lunch end and its start under the same tolerance rule; Fim1 is zero
                    ' on the first row, so a previous segment is needed.
                    If (bolHorarioRotativo = True Or TipoHoras = 0) And _
                    (totaldiaEfectivo(registos, 1) <> totaldiaEfectivo(registos, 2) And _
                    totaldiaEfectivo(registos, 1) <= Fim And _
                    totaldiaEfectivo(registos, 2) >= Fim) And DateTime.Compare(Fim1, #12:00:00 AM#) > 0 Then
                        tempoTotaldiaEfectivo = SomaHoras(tempoTotaldiaEfectivo, FuncoesWeb.DateTimeDif(Fim1, totaldiaEfectivo(registos, 1)), 1)
                        TempoIntervalo = FuncoesWeb.DateTimeDif(FimAlmoco, TimeSerial(Hour(totaldiaEfectivo(registos, 1)), _
                        Minute(totaldiaEfectivo(registos, 1)), 0))
                        If DateTime.Compare(TempoIntervalo, dtToleranciaAnularTempos) < 0 Or DateTime.Compare(dtToleranciaAnularTempos, #12:00:00 AM#) = 0 Then
                            tempoTotal2 = SomaHoras(tempoTotal2, TempoIntervalo, 1)
                        End If
                    Else
                        ' When the last filled segment ends before the lunch end, the whole length
                        ' of the current segment is counted, without the schedule condition of the
                        ' other cases.
                        If Fim > totaldiaEfectivo(Ind, 2) Then
                            TempoIntervalo = FuncoesWeb.DateTimeDif(totaldiaEfectivo(registos, 2), totaldiaEfectivo(registos, 1))
                            If DateTime.Compare(TempoIntervalo, (dtToleranciaAnularTempos)) < 0 Or DateTime.Compare(dtToleranciaAnularTempos, #12:00:00 AM#) = 0 Then
                                tempoTotal2 = SomaHoras(tempoTotal2, TempoIntervalo, 1)
                            End If
                        Else
                            ' A same-day segment lying wholly inside the window adds its gap from
                            ' the previous end to the break total and its full length to
                            ' tempoTotal2, with no tolerance check.
                            If (bolHorarioRotativo = True Or TipoHoras = 0) And _
                            (totaldiaEfectivo(registos, 1) <> totaldiaEfectivo(registos, 2) And _
                            totaldiaEfectivo(registos, 1) >= Inicio And _
                            totaldiaEfectivo(registos, 2) <= Fim) And _
                            Format(totaldiaEfectivo(registos, 1), "yyyy-MM-dd") = Format(totaldiaEfectivo(registos, 2), "yyyy-MM-dd") Then
                                tempoTotaldiaEfectivo = SomaHoras(tempoTotaldiaEfectivo, _
                                FuncoesWeb.SomaHoras(totaldiaEfectivo(registos, 1), Fim1, -1), 1)
                                tempoTotal2 = SomaHoras(SomaHoras(totaldiaEfectivo(registos, 2), totaldiaEfectivo(registos, 1), -1), tempoTotal2, 1)
                            End If
                        End If
                    End If
                End If
            End If
            ' Fim1 carries this end to the next row; after the loop it is the last processed end
            ' and registos points at the first unfilled row, or 15.
            Fim1 = totaldiaEfectivo(registos, 2)
            registos = registos + 1
        Loop
        ' With TipoHoras -1 the break actually taken is the span from lunch start (or the first
        ' clock-in if later) to the last end capped at Fim, less the time worked within it.
        If DateTime.Compare(tempoTotal2, #12:00:00 AM#) > 0 And TipoHoras = -1 Then
            If IniAlmoco < TimeSerial(Hour(totaldiaEfectivo(0, 1)), Minute(totaldiaEfectivo(0, 1)), 0) Then
                Inicio1 = totaldiaEfectivo(0, 1)
            Else
                Inicio1 = CStr(Format(totaldiaEfectivo(0, 1), "yyyy-MM-dd") & " " & Format(IniAlmoco, "HH:mm"))
            End If
            If Fim < Fim1 Then Fim1 = Fim
            Intervalof1 = SomaHoras(Fim1, Inicio1, -1)
            ' Window 12:00–13:00, clock-in 08:00, last end 13:00 and tempoTotal2 0:30 give
            ' Intervalof1 1:00 and Intervalof2 0:30.
            Intervalof2 = CStr(Format(SomaHoras(Intervalof1, tempoTotal2, -1), "HH:mm"))
            ' A non-zero break below the minimum, with no service absence in the window, on a
            ' rotating schedule takes the shortfall (minimum less break, 0:30 for a 1:00 minimum)
            ' from the last row if it holds enough and row 2 starts before Fim, else from the row
            ' before it when that one holds enough.
            If (Hour(Intervalof2) > 0 Or Minute(Intervalof2) > 0) And DateTime.Compare(dtMinimoHoras, Intervalof2) > 0 Then
                If TemFaltaServicoEntre(lngNumeroEmpregado, Inicio, Fim, dtFaltasEmServicoAlmoco) = False Then
                    If bolHorarioRotativo = True Then
                        If totaldiaEfectivo(registos - 1, 3) >= SomaHoras(dtMinimoHoras, Intervalof2, -1) And DateTime.Compare(SomaHoras(dtMinimoHoras, Intervalof2, -1), #12:00:00 AM#) > 0 And totaldiaEfectivo(2, 1) < Fim Then
                            totaldiaEfectivo(registos - 1, 3) = SomaHoras(totaldiaEfectivo(registos - 1, 3), SomaHoras(dtMinimoHoras, Intervalof2, -1), -1)
                        Else
                            If registos >= 2 Then
                                If totaldiaEfectivo(registos - 2, 3) >= SomaHoras(dtMinimoHoras, Intervalof2, -1) And DateTime.Compare(SomaHoras(dtMinimoHoras, Intervalof2, -1), #12:00:00 AM#) > 0 Then
                                    totaldiaEfectivo(registos - 2, 3) = SomaHoras(totaldiaEfectivo(registos - 2, 3), SomaHoras(dtMinimoHoras, Intervalof2, -1), -1)
                                End If
                            End If
                        End If
                    End If
                Else
                    totaldiaEfectivo(registos - 1, 3) = totaldiaEfectivo(registos - 1, 3)
                End If
            Else
                ' Otherwise RegistosDia for the day of Fim is read; appending "" before Val turns
                ' an empty result into 0.
                Dim RsAusenciaMM As String = "Select RegistosDia from DiasProcEmpregado Where DiasProcEmpregado.NumeroEmpregado=" & (lngNumeroEmpregado) & _
                        " And DiasProcEmpregado.Inicio='" & Format(Fim, "yyyy-MM-dd") & "'"
                Dim AusenciaMM As Integer = Val(LigacaoFastOLEDB.FastExecScalar(RsAusenciaMM) & "")

                ' With two records, no break at all and more than 5 hours in the last row, the
                ' full minimum is deducted, e.g. 6:30 with a 1:00 minimum leaves 5:30.
                If AusenciaMM = 2 And DateTime.Compare(Intervalof2, #12:00:00 AM#) = 0 And totaldiaEfectivo(registos - 1, 3) > #5:00:00 AM# Then
                    totaldiaEfectivo(registos - 1, 3) = SomaHoras(totaldiaEfectivo(registos - 1, 3), dtMinimoHoras, -1)
                End If
            End If
        Else
            ' For TipoHoras 0 the break taken is written into the first unfilled row, capped at
            ' dtMaximoHoras: maximum less (maximum less break) equals the break, so 1:00 and 0:40
            ' give 0:40. The zero-padded HH:mm text compares in time order.
            If TipoHoras = 0 And DateTime.Compare(tempoTotaldiaEfectivo, (#12:00:00 AM#)) <> 0 Then
                If Format(tempoTotaldiaEfectivo, "HH:mm") <= Format(dtMaximoHoras, "HH:mm") Then
                    totaldiaEfectivo(registos, 3) = SomaHoras(dtMaximoHoras, SomaHoras(dtMaximoHoras, _
                    tempoTotaldiaEfectivo, -1), -1)
                Else
                    totaldiaEfectivo(registos, 3) = dtMaximoHoras
                End If
            Else
                GoTo Fim
            End If
        End If
Fim:
        Return TempoAlmoco
' Errors are logged with a timestamp to ErrosWS.txt in the application folder when MsgOk is 0,
' otherwise shown; Resume Fim returns the zero value, and array changes made before the error
' remain.
TrataErro:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " " & "TempoAlmoco() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Resume Fim
    End Function
End Module
