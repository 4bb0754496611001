' Computes per-day figures for an employee's attendance: the total of coded absence hours on one
' processing day, the balance between hours worked and hours scheduled, and the rounding of the
' day's first entry and last exit. FaltasCodificadas sums TipoHora 1 rows from HorasEmpregado.
' saldos walks an interval array (column 1 start, 2 end, 3 duration) and strips time outside the
' extras window when the cancel flags are set. It then compares the result with HorasHorario and
' adjusts by FaltasServico, reporting the sign through intSinal. Module-level settings
' (BaseSqlCronos, extras window bounds, cancel flags, MsgOk) drive every method.
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.OLEDB
Imports System.Math

Partial Module Processamento


#Region "Instâncias"




#End Region

#Region "Faltas Codificadas"

    ''' <summary>
    ''' Returns the day's coded absence total as a time-of-day Date, or Nothing when no row matches
    ''' or an error occurs.
    ''' </summary>
    Public Function FaltasCodificadas(ByVal lngNumeroEmpregado As Long, ByVal dtData As Date) As Date
        Dim tabelaHorasFalta As New DataTable
        Dim tabelaFalta As New DataTable
        On Error GoTo TrataErro

        Dim strTecnica As String


        ' SQL Server needs date literals in single quotes, Access in #; the same delimiter wraps
        ' the yyyy-MM-dd date in both queries.
        If BaseSqlCronos <> "" Then
            strTecnica = "'"
        Else
            strTecnica = "#"
        End If
        FaltasCodificadas = Nothing
        Dim SQL As String = ""
        If BaseSqlCronos <> "" Then

            ' Hours are stored as datetimes based on 1899-12-30, so minutes since that base give
            ' the duration (07:30 gives 450); the CASE makes null hours drop out of the Sum. The
            ' join with DiasProcessamento returns nothing when the date is not a processing day.
            SQL = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, " & _
                "" & _
                "Sum(Case" & _
                " When not HorasEmpregado.Horas Is Null " & _
                "" & _
                "Then" & _
              " abs(DateDiff(minute ,'1899-12-30',HorasEmpregado.Horas))" & _
                " end) As HorasFalta From DiasProcessamento, HorasEmpregado" & _
                " WHERE HorasEmpregado.TipoHora = 1 And HorasEmpregado.Data = DiasProcessamento.Dia" & _
                " And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.Data = " & strTecnica & Format(dtData, "yyyy-MM-dd") & strTecnica & "" & _
                " Group By HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data"
        Else

            ' Access sums Date/Time values directly, so 03:00 plus 04:30 yields 07:30 as a time
            ' value.
            SQL = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, " & _
                "" & _
                "Sum(HorasEmpregado.Horas) As HorasFalta" & _
                " From DiasProcessamento, HorasEmpregado WHERE HorasEmpregado.TipoHora = 1 And" & _
                " HorasEmpregado.Data = DiasProcessamento.Dia And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.Data = " & strTecnica & Format(dtData, "yyyy-MM-dd") & strTecnica & "" & _
                " Group By HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data"
        End If

        tabelaHorasFalta = LigacaoFastOLEDB.FastExecReader(SQL)


        Dim intcont As Integer = 0

        ' Number and date are both fixed and grouped, so the query yields at most one row and the
        ' loop runs zero or one time.
        While intcont < tabelaHorasFalta.Rows.Count
            If BaseSqlCronos <> "" Then
                ' A zero total is only logged through RegistaErro; the zero is still returned
                ' below.
                If tabelaHorasFalta.Rows(0).Item("HorasFalta") = 0 Then
                    Call RegistaErro(0, "Falta codificada com 0 Horas", "Empregado: " & tabelaHorasFalta.Rows(intcont).Item("NumeroEmpregado") & " Data: " & tabelaHorasFalta.Rows(intcont).Item("Data"))
                End If
            Else
                If tabelaHorasFalta.Rows(0).Item("HorasFalta") = #12:00:00 AM# Then
                    Call RegistaErro(0, "Falta codificada com 0 Horas", "Empregado: " & tabelaHorasFalta.Rows(intcont).Item("NumeroEmpregado") & " Data: " & tabelaHorasFalta.Rows(intcont).Item("Data"))
                End If
            End If
            ' On SQL Server the minute sum is turned back into a time by adding it to 1899-12-30,
            ' so 450 becomes 07:30; the Access sum is already a time.
            FaltasCodificadas = If(BaseSqlCronos <> "", DateAdd(DateInterval.Minute, tabelaHorasFalta.Rows(0).Item("HorasFalta"), "1899-12-30"), tabelaHorasFalta.Rows(0).Item("HorasFalta"))
            intcont = intcont + 1
        End While

        tabelaHorasFalta.Clear()

Sair:
        Exit Function

TrataErro:
        ' MsgOk 0 means no UI, so the error goes to ErrosWS.txt in the application directory;
        ' otherwise it is shown in a message box.
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now() & " FaltasCodificadas() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Resume Sair

    End Function

#End Region

    ''' <summary>
    ''' Returns the day's balance magnitude as a time and its sign in intSinal (1 or -1), and passes
    ''' back in HorasDiaSemExtras the worked hours with extras removed. Without a schedule
    ''' (lngHorario not above 0) it just returns HorasDia as a time.
    ''' </summary>
    Function saldos(ByVal lngNumeroEmpregado As Long, ByVal intTipoHorario As Integer, ByVal lngHorario As Long, ByVal dtData As Date, ByVal HorasDia As Date, _
          ByVal totaldiaEfectivo As Object, ByVal blnTurnosValidosNosFeriados As Boolean, ByRef HorasDiaSemExtras As Date, ByVal lngHorario2 As Long, ByVal lngHorario3 As Long, ByRef intSinal As Integer, ByVal dtToleranciaDiaAmamentacao As Date) As Date
        Dim HorasDeFalta As Date, HorasDeAcrescimo As Date, HorarioHoras As Date, HorasEsperadas As Date, dtInicioExtras As Date
        Dim x As Integer, intMaximoIntervalos As Integer, dtFimExtras As Date, HorasFalta As Date, dtServico As Date
        Dim dtSaldo As Date
        On Error GoTo TrataErro
        Dim intHora As Integer, intMinutos As Integer, intSegundos As Integer
        Dim Copiadetotaldiatotal As Object
        intSinal = 1

        If lngHorario > 0 Then
            ' Formatting to HH:mm drops seconds and the date part before the value is turned back
            ' into a Date.
            HorarioHoras = Format(HorasHorario(lngNumeroEmpregado, lngHorario, lngHorario2, lngHorario3, intTipoHorario, dtData, totaldiaEfectivo, dtServico, Nothing), "HH:mm")

            If dtToleranciaDiaAmamentacao <> Nothing Then
                'na apresetação está a somar tamb a toleriancia, logo agora é necessário retirar a tolerancia do dia da amamentacao
                HorarioHoras = SomaHoras(HorarioHoras, dtToleranciaDiaAmamentacao, -1)
            End If

            x = 0
            ' The incoming HorasDia is discarded and rebuilt from the interval durations.
            HorasDia = TimeSerial(0, 0, 0)
            ' Stops at the first zero duration or after 15 rows; negative durations are skipped by
            ' the test below.
            While totaldiaEfectivo(x, 3) <> #12:00:00 AM# And x < 15
                If totaldiaEfectivo(x, 3) > #12:00:00 AM# Then
                    HorasDia = SomaHoras(HorasDia, totaldiaEfectivo(x, 3), 1)
                    'caso cruze dois dias significa que terá que somar um dia as extras / ou subtrair se do horario
                    dtInicioExtras = Format(dtData, "yyyy-MM-dd") & " " & Format(dtTemposExtrasAnterioresA, "HH:mm")


                    ' An interval starting before the extras start counts whole as extras if it
                    ' also ends by then, else only the part up to the threshold, e.g. 06:00 to
                    ' 10:00 against 07:00 adds 01:00.
                    If ((blnAnularTemposExtras Or blnAnularTemposExtrasSaldo) And totaldiaEfectivo(x, 1) < dtInicioExtras) Then
                        If totaldiaEfectivo(x, 2) <= dtInicioExtras Then
                            HorasDeAcrescimo = SomaHoras(HorasDeAcrescimo, totaldiaEfectivo(x, 3), 1)
                        Else
                            dtInicioExtras = Format(totaldiaEfectivo(x, 1), "yyyy-MM-dd") & " " & Format(dtTemposExtrasAnterioresA, "HH:mm")

                            HorasDeAcrescimo = SomaHoras(HorasDeAcrescimo, SomaHoras(dtInicioExtras, totaldiaEfectivo(x, 1), -1), 1)
                        End If
                    End If

                    ' An end threshold earlier than the start threshold means the window crosses
                    ' midnight, so the end moves to the next day (start 07:00, end 02:00 gives
                    ' 02:00 of dtData plus one).
                    If dtTemposExtrasPosterioresA < dtTemposExtrasAnterioresA Then
                        dtFimExtras = SomaDataHora(DateAdd(DateInterval.Day, 1, dtData), dtTemposExtrasPosterioresA, 1)
                    Else
                        dtFimExtras = SomaDataHora(dtData, dtTemposExtrasPosterioresA, 1)
                    End If

                    ' An interval ending after the extras end counts whole if it starts at or
                    ' after it, else the part past it, e.g. 16:00 to 20:00 against 18:00 adds
                    ' 02:00.
                    If ((blnAnularTemposExtras Or blnAnularTemposExtrasSaldo) And dtFimExtras < totaldiaEfectivo(x, 2)) Then
                        If totaldiaEfectivo(x, 1) >= dtFimExtras Then
                            HorasDeAcrescimo = SomaHoras(HorasDeAcrescimo, totaldiaEfectivo(x, 3), 1)
                        Else
                            If totaldiaEfectivo(x, 1) < dtFimExtras Then
                                HorasDeAcrescimo = SomaHoras(HorasDeAcrescimo, SomaHoras(totaldiaEfectivo(x, 2), dtFimExtras, -1), 1)
                            End If
                        End If
                    End If
                End If
                x = x + 1
            End While

            HorasFalta = FaltasServico(lngNumeroEmpregado, dtData)

            HorasDiaSemExtras = HorasDia
            ' When worked hours equal the schedule and there are no extras, dtSaldo keeps its
            ' default of zero.
            If Format(HorarioHoras, "HH:mm") <> Format(HorasDia, "HH:mm") Or HorasDeAcrescimo > Nothing Then
                If ((blnAnularTemposExtras Or blnAnularTemposExtrasSaldo) And (HorasDiaSemExtras >= HorasDeAcrescimo) And (HorarioHoras > Nothing) And (HorasDeAcrescimo > Nothing)) Then
                    HorasDiaSemExtras = SomaHoras(HorasDiaSemExtras, HorasDeAcrescimo, -1)
                    If HorasDiaSemExtras > dtServico And dtServico > Nothing Then
                        HorasDiaSemExtras = dtServico
                    End If

                    If HorasDeAcrescimo > Nothing Then
                    End If
                    ' Caps worked plus service absence at dtServico by removing the excess: worked
                    ' 07:00, absence 02:00, service 08:00 leaves 06:00.
                    If (SomaHoras(HorasDiaSemExtras, HorasFalta, 1) > dtServico And dtServico > Nothing) Then
                        HorasDiaSemExtras = SomaHoras(HorasDiaSemExtras, SomaHoras(SomaHoras(HorasDiaSemExtras, HorasFalta, 1), dtServico, -1), -1)
                    End If

                End If

                ' At 24 hours or more the hour part has wrapped, so 24 is added back: worked 25:30
                ' against 08:15 gives 17:30, then minus 00:15 gives 17:15.
                If Not (DateDiff(DateInterval.Hour, #12:00:00 AM#, HorasDiaSemExtras) < 24) Then
                    dtSaldo = TimeSerial(24 + Hour(HorasDiaSemExtras) - Hour(HorarioHoras), Minute(HorasDiaSemExtras), 0)
                    dtSaldo = SomaHoras(dtSaldo, TimeSerial(Nothing, Minute(HorarioHoras), Nothing), -1)
                Else
                    If HorarioHoras < Nothing Then
                        If blnAnularTemposExtrasSaldo Then
                            dtSaldo = TimeValue(CStr(HorasDiaSemExtras))
                        Else
                            dtSaldo = TimeValue(CStr(HorasDia))
                        End If
                    Else
                        dtSaldo = TimeDif(TimeValue(CStr(HorasDiaSemExtras)), TimeValue(CStr(HorarioHoras)), intSinal)

                        If blnAnularTemposExtrasSaldo Then
                            ' DateTimeDif yields the unsigned gap; with the saldo cancel flag the
                            ' sign is not recomputed here.
                            dtSaldo = DateTimeDif(TimeValue(CStr(HorarioHoras)), TimeValue(CStr(HorasDiaSemExtras)))
                        Else
                            dtSaldo = DateTimeDif(TimeValue(CStr(HorarioHoras)), TimeValue(CStr(HorasDia)))
                            ' Sign follows whether worked hours reach the schedule, e.g. 07:00
                            ' against 08:00 gives -1 with a 01:00 gap.
                            If TimeValue(CStr(HorasDia)) >= TimeValue(CStr(HorarioHoras)) Then
                                intSinal = 1
                            Else
                                intSinal = -1
                            End If
                        End If

                    End If

                End If
                ' With no scheduled hours nothing counts as hours without extras.
                If HorarioHoras = Nothing Then
                    HorasDiaSemExtras = #12:00:00 AM#
                End If
            End If

            Saldos = dtSaldo
            ' Service absence counts toward the day: a 02:00 deficit with 03:00 absence becomes
            ' +01:00, an equal deficit becomes zero and positive, and a positive balance simply
            ' grows.
            If HorasFalta > Nothing Then
                If intSinal = -1 Then
                    If dtSaldo = HorasFalta Then
                        intSinal = 1
                        Saldos = #12:00:00 AM#
                    Else
                        If dtSaldo > HorasFalta Then
                            Saldos = SomaHoras(dtSaldo, HorasFalta, -1)
                        Else
                            intSinal = 1
                            Saldos = SomaHoras(HorasFalta, dtSaldo, -1)
                        End If
                    End If
                Else
                    Saldos = SomaHoras(dtSaldo, HorasFalta, 1)
                End If
            End If
        Else
            Saldos = TimeValue(CStr(HorasDia))
        End If

Sair:
        Exit Function

TrataErro:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now() & " Saldos() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Resume Sair
    End Function

    ''' <summary>
    ''' Rounds the start of the first interval and the end of the interval at indiceExtras, writing
    ''' back both the time and the duration that the rounding routines return. Rounding uses the
    ''' module-level dtArredondarExtrasPara, dtArredondarExtrasDepoisDe and
    ''' blnArredondarEntradaSaidaDia.
    ''' </summary>
    Public Sub ArredondaHoraEntradaSaidaDia(ByVal totaldiaextras As Object, ByVal varArredondarExtrasPara As Date, ByVal varArredondarExtrasDepoisDe As Date, ByVal blnArredondarEntradaSaida As Boolean)
        Dim Horas1 As Date, Horas2 As Date
        Dim x As Integer
        On Error GoTo TrataErro
        If blnArredondarEntradaSaida = False Then Exit Sub

        ' x is still 0 here, so a day whose first interval has no duration is left untouched.
        If totaldiaextras(x, 3) <> #12:00:00 AM# Then

            Horas1 = totaldiaextras(0, 1)
            Horas2 = totaldiaextras(0, 3)
            ArredondaHoraEntrada(Horas1, Horas2, dtArredondarExtrasPara, dtArredondarExtrasDepoisDe, blnArredondarEntradaSaidaDia, 0)
            totaldiaextras(0, 3) = Horas2
            totaldiaextras(0, 1) = Horas1

            Horas1 = totaldiaextras(indiceExtras, 2)
            Horas2 = totaldiaextras(indiceExtras, 3)
            ArredondaHoraSaida(Horas1, Horas2, dtArredondarExtrasPara, dtArredondarExtrasDepoisDe, blnArredondarEntradaSaidaDia, 0)
            totaldiaextras(indiceExtras, 3) = Horas2
            totaldiaextras(indiceExtras, 2) = Horas1

        End If
        Exit Sub

TrataErro:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now() & " ArredondaHoraEntradaSaidaDia() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        ' Resume Next carries on after the failing statement, so the remaining write-backs still
        ' run.
        Resume Next
    End Sub

End Module
