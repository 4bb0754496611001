' Computes per-day time figures for an employee: coded absence hours read from the database, the
' daily balance of worked time against the schedule, and the rounding of a day's first entry and
' last exit. Durations are carried as Date values whose time part holds the amount, and are
' combined through SomaHoras, TimeDif and DateTimeDif. saldos reads module-level settings
' (blnAnularTemposExtras, blnAnularTemposExtrasSaldo, dtTemposExtrasAnterioresA,
' dtTemposExtrasPosterioresA), and the rounding reads dtArredondarExtrasPara,
' dtArredondarExtrasDepoisDe, blnArredondarEntradaSaidaDia and indiceExtras, so these must be set
' before the calls. On error each routine writes to ErrosWS.txt when MsgOk is 0, and otherwise
' shows a message box.
Imports WelnoLia.LordaVex
Partial Module Processamento

    'Parametros de Arredondamentos geridos pela Empresa


    'Procura a existencia de codificações de Faltas para o Empregado e Dia indicados e devolve o Total de Horas Codificado
    Public Function FaltasCodificadas(ByVal lngNumeroEmpregado As Long, ByVal dtData As Date) As Date

        ' FaltasCodificadas sums the type 1 hours for the employee on a date that also appears in
        ' DiasProcessamento, and returns the total as a time of day; with no matching row it
        ' returns the default Date value.
        Dim rowsFaltas As New DataTable
        Dim RowsHorasEmpregado As New DataTable

        On Error GoTo TrataErro
        Dim intRow As Integer
        'Obter as Faltas Codificadas para nesta data e para este Empregado
        Dim text As String
        ' A non-empty BaseSqlCronos selects the SQL Server syntax with quote-delimited dates;
        ' otherwise dates are wrapped in # for the other engine.
        If BaseSqlCronos <> "" Then
            text = "'"
        Else
            text = "#"
        End If
        FaltasCodificadas = Nothing
        Dim StrSql As String
        If BaseSqlCronos <> "" Then
            ' In this branch the sum is taken in minutes from the 1899-12-30 base, with abs so
            ' each stored time counts as a positive duration; a stored 01:30 gives 90.
            StrSql = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, Sum(Case When not HorasEmpregado.Horas Is Null Then abs(DateDiff(minute ,'1899-12-30',HorasEmpregado.Horas)) end) As HorasFalta From DiasProcessamento, HorasEmpregado WHERE HorasEmpregado.TipoHora = 1 And HorasEmpregado.Data = DiasProcessamento.Dia And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.Data = " & text & Format(dtData, "yyyy-MM-dd") & text & " Group By HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data"
        Else
            ' In this branch Horas is summed directly and comes back as a date-time value.
            StrSql = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, Sum(HorasEmpregado.Horas) As HorasFalta From DiasProcessamento, HorasEmpregado WHERE HorasEmpregado.TipoHora = 1 And HorasEmpregado.Data = DiasProcessamento.Dia And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.Data = " & text & Format(dtData, "yyyy-MM-dd") & text & " Group By HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data"
        End If

        rowsFaltas = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(StrSql)

        ' Grouping by employee and date yields at most one row, and the total is read from row 0.
        For intRow = 0 To rowsFaltas.Rows.Count - 1 Step 1
            If BaseSqlCronos <> "" Then
                ' A zero total is only logged through RegistaErro; it is still returned.
                If rowsFaltas.Rows(0).Item("HorasFalta") = 0 Then
                    RegistaErro(0, "Falta codificada com 0 Horas", "Empregado: " & rowsFaltas.Rows(intRow).Item("NumeroEmpregado") & " Data: " & rowsFaltas.Rows(intRow).Item("Data"))
                End If
            Else
                If rowsFaltas.Rows(0).Item("HorasFalta") = Date.MinValue Then
                    RegistaErro(0, "Falta codificada com 0 Horas", "Empregado: " & rowsFaltas.Rows(intRow).Item("NumeroEmpregado") & " Data: " & rowsFaltas.Rows(intRow).Item("Data"))
                End If
            End If

            ' Minutes are turned back into a time by adding them to 1899-12-30, so 90 becomes
            ' 01:30 on that day.
            FaltasCodificadas = If(BaseSqlCronos <> "", DateAdd(DateInterval.Minute, CDbl(rowsFaltas.Rows(0).Item("HorasFalta")), CDate("1899-12-30")), rowsFaltas.Rows(0).Item("HorasFalta"))

        Next

        rowsFaltas.Clear()

Sair:
        Exit Function

TrataErro:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " " & "FaltasCodificadas() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Resume Sair

    End Function

    'Devolve o Saldo Diário do Empregado tendo em conta o seu Horário de Trabalho e as Horas reais de trabalho
    Public Function saldos(ByVal lngNumeroEmpregado As Long, ByVal intTipoHorario As Integer, ByVal lngHorario As Long, ByVal dtData As Date, ByVal HorasDia As Date, ByVal totaldiaEfectivo As Object, ByVal blnTurnosValidosNosFeriados As Boolean, ByRef HorasDiaSemExtras As Date, ByVal lngHorario2 As Long, ByVal lngHorario3 As Long, ByRef intSinal As Integer, ByVal dtToleranciaDiaAmamentacao As Date) As Date
        Dim dtHorariodoDia As Date
        ' Collects worked time that falls before or after the extra-time cut-offs, to be
        ' discounted from the day.
        Dim HorasDiaExtrasAB As Date = Nothing
        Dim varentrada As Date
        Dim varsaida As Date
        Dim dtHorasFalta As Date
        Dim i As Integer
        Dim dtHorasDiaPos As Date
        Dim dtHorasMaximas As Date

        On Error GoTo TrataErro

        ' The sign starts positive; only the shortfall branches and the absence adjustment change
        ' it.
        intSinal = 1

        'Obter o Total de Horas que o Empregado tem que fazer neste Dia da Semana
        If lngHorario > 0 Then

            ' HorasHorario supplies the scheduled hours and, through dtHorasMaximas, the daily
            ' maximum; formatting as HH:mm keeps only hours and minutes.
            dtHorariodoDia = Format(HorasHorario(lngNumeroEmpregado, lngHorario, lngHorario2, lngHorario3, intTipoHorario, dtData, totaldiaEfectivo, dtHorasMaximas, Nothing), "HH:mm")

            If dtToleranciaDiaAmamentacao <> Nothing Then
                ' When set, the tolerance is taken off the scheduled hours, so 08:00 minus 01:00
                ' leaves 07:00.
                dtHorariodoDia = SomaHoras(dtHorariodoDia, dtToleranciaDiaAmamentacao, -1)
            End If

            'Calcular o Total de Horas de Trabalho do Dia tendo em conta os Picagens
            i = 0
            HorasDia = TimeSerial(0, 0, 0)
            ' Rows of totaldiaEfectivo hold entry (column 1), exit (2) and duration (3); the scan
            ' stops at the first empty duration or after 15 rows.
            Do While totaldiaEfectivo(i, 3) <> Date.MinValue And i < 15
                If totaldiaEfectivo(i, 3) > Date.MinValue Then

                    HorasDia = SomaHoras(HorasDia, totaldiaEfectivo(i, 3), 1)

                    ' Time worked before dtTemposExtrasAnterioresA on this date counts as extra
                    ' when either cancel flag is set.
                    varentrada = Format(dtData, "yyyy-MM-dd") & " " & Format(dtTemposExtrasAnterioresA, "HH:mm")

                    If (blnAnularTemposExtras Or blnAnularTemposExtrasSaldo) And totaldiaEfectivo(i, 1) < varentrada Then

                        ' An interval that ends by the cut-off is extra in full; otherwise only
                        ' the part from entry to the cut-off, recomputed on the entry's own date,
                        ' is extra. For 07:00–09:00 with an 08:00 cut-off, 01:00 is added.
                        If totaldiaEfectivo(i, 2) <= varentrada Then

                            HorasDiaExtrasAB = SomaHoras(HorasDiaExtrasAB, totaldiaEfectivo(i, 3), 1)
                        Else

                            varentrada = Format(totaldiaEfectivo(i, 1), "yyyy-MM-dd") & " " & Format(dtTemposExtrasAnterioresA, "HH:mm")

                            HorasDiaExtrasAB = SomaHoras(HorasDiaExtrasAB, SomaHoras(varentrada, totaldiaEfectivo(i, 1), -1), 1)
                        End If
                    End If

                    'Verificar se os Tempos Após o Horário são para considerar
                    If dtTemposExtrasPosterioresA < dtTemposExtrasAnterioresA Then
                        'Trata-se de um Horário a cair sobre Dois Dias (Ex: 22:00 às 02:00)
                        varsaida = SomaDataHora(DateAdd(DateInterval.Day, 1, dtData), dtTemposExtrasPosterioresA, 1)
                    Else
                        'Trata-se de um Horário Seguido (Ex: 09:00 às 18:00)
                        varsaida = SomaDataHora(dtData, dtTemposExtrasPosterioresA, 1)
                    End If

                    ' Likewise, time after the end cut-off is extra: the whole interval if it
                    ' starts at or after the cut-off, otherwise the part from the cut-off to the
                    ' exit.
                    If (blnAnularTemposExtras Or blnAnularTemposExtrasSaldo) And varsaida < totaldiaEfectivo(i, 2) Then
                        If totaldiaEfectivo(i, 1) >= varsaida Then
                            HorasDiaExtrasAB = SomaHoras(HorasDiaExtrasAB, totaldiaEfectivo(i, 3), 1)
                        Else
                            If totaldiaEfectivo(i, 1) < varsaida Then
                                HorasDiaExtrasAB = SomaHoras(HorasDiaExtrasAB, SomaHoras(totaldiaEfectivo(i, 2), varsaida, -1), 1)
                            End If
                        End If
                    End If

                End If
                i = i + 1
            Loop

            'Procurar se existei Falta para este dia
            dtHorasFalta = FaltasServico(lngNumeroEmpregado, dtData)

            'DOIs CENARIOS PARA A CONTABILIZACAO DAS HORAS...
            'SE EXISTE UMA ANULACAO DE HORAS
            'OU SE EXISTE UMA PAUSA

            HorasDiaSemExtras = HorasDia

            ' The balance is worked out only when worked time differs from the schedule or extras
            ' were found; otherwise dtHorasDiaPos stays zero and the balance reduces to the
            ' absence adjustment.
            If Format(dtHorariodoDia, "HH:mm") <> Format(HorasDia, "HH:mm") Or HorasDiaExtrasAB > Nothing Then

                ' Extras are removed only when they do not exceed the worked time and both the
                ' schedule and the extras are non-zero.
                If (blnAnularTemposExtras Or blnAnularTemposExtrasSaldo) And HorasDiaSemExtras >= HorasDiaExtrasAB And dtHorariodoDia > Nothing And HorasDiaExtrasAB > Nothing Then

                    ' Inserido Novo teste para correcção dos saldos a 0:00 - 20.04.2010
                    HorasDiaSemExtras = SomaHoras(HorasDiaSemExtras, HorasDiaExtrasAB, -1)

                    ' The discounted time never exceeds the daily maximum when one is set.
                    If HorasDiaSemExtras > dtHorasMaximas And dtHorasMaximas > Nothing Then
                        'Isto acontece no segundo dia quando os tempos extras ultrapassam as horas diarias necessarias
                        HorasDiaSemExtras = dtHorasMaximas
                    End If

                    ' Se as Horas até Á entrada somadas ás Horas de Falta
                    ' forem superiores ás horas dos dias sem extras subtrair as extras ao dia e ás horas de falta
                    If SomaHoras(HorasDiaSemExtras, dtHorasFalta, 1) > dtHorasMaximas And dtHorasMaximas > Nothing Then
                        ' Worked time plus absence is held to the maximum by removing the excess:
                        ' with 07:00 worked, 02:00 absence and an 08:00 maximum, 01:00 is removed,
                        ' leaving 06:00.
                        HorasDiaSemExtras = SomaHoras(HorasDiaSemExtras, SomaHoras(SomaHoras(HorasDiaSemExtras, dtHorasFalta, 1), dtHorasMaximas, -1), -1)
                    End If

                End If

                ' A worked time of 24 hours or more has rolled into the next day, so the balance
                ' is rebuilt from 24 plus its hour minus the scheduled hour; 25:30 against 08:00
                ' gives 17:30.
                If DateDiff(DateInterval.Hour, Date.MinValue, HorasDiaSemExtras) >= 24 Then

                    'Horas a Pagar do Dia Anterior
                    dtHorasDiaPos = TimeSerial(24 + Hour(HorasDiaSemExtras) - Hour(dtHorariodoDia), Minute(HorasDiaSemExtras), 0)

                    ' The scheduled minutes are subtracted separately because the TimeSerial above
                    ' used only the schedule's hours.
                    dtHorasDiaPos = SomaHoras(dtHorasDiaPos, TimeSerial(0, Minute(dtHorariodoDia), 0), -1)

                Else

                    If dtHorariodoDia < Nothing Then

                        ' In this branch the balance is the worked time itself, either without
                        ' extras or in full, depending on blnAnularTemposExtrasSaldo.
                        If blnAnularTemposExtrasSaldo Then

                            dtHorasDiaPos = TimeValue(HorasDiaSemExtras)
                        Else

                            dtHorasDiaPos = TimeValue(HorasDia)
                        End If

                    Else

                        'Calcular as Horas a Pagar do dia
                        dtHorasDiaPos = TimeDif(TimeValue(HorasDiaSemExtras), TimeValue(dtHorariodoDia), intSinal)

                        If blnAnularTemposExtrasSaldo Then

                            ' With blnAnularTemposExtrasSaldo the difference uses the time without
                            ' extras, and the sign set by TimeDif is kept.
                            dtHorasDiaPos = DateTimeDif(TimeValue(dtHorariodoDia), TimeValue(HorasDiaSemExtras))
                        Else

                            ' Otherwise the difference uses total worked time and the sign is set
                            ' here: 07:15 worked against 08:00 gives 00:45 with intSinal -1.
                            dtHorasDiaPos = DateTimeDif(TimeValue(dtHorariodoDia), TimeValue(HorasDia))

                            If TimeValue(HorasDia) < TimeValue(dtHorariodoDia) Then

                                intSinal = -1
                            Else

                                intSinal = 1
                            End If
                        End If
                    End If

                End If

                ' Without a schedule, no discounted worked time is reported.
                If dtHorariodoDia = Nothing Then

                    HorasDiaSemExtras = Nothing
                End If

            End If

            'Calcular o Saldo do Dia
            saldos = dtHorasDiaPos

            ' Absence hours offset a shortfall or add to a surplus.
            If dtHorasFalta > Nothing Then

                'Temos que tirar aos Saldo as Horas Falta
                If intSinal = -1 Then

                    ' Equal shortfall and absence leave zero. A larger shortfall stays negative,
                    ' reduced by the absence. A smaller one flips to positive, so being 00:45
                    ' short with 01:00 of absence gives +00:15.
                    If dtHorasDiaPos = dtHorasFalta Then
                        intSinal = 1
                        saldos = Nothing
                    Else
                        If dtHorasDiaPos > dtHorasFalta Then
                            saldos = SomaHoras(dtHorasDiaPos, dtHorasFalta, -1)
                        Else
                            intSinal = 1
                            saldos = SomaHoras(dtHorasFalta, dtHorasDiaPos, -1)
                        End If
                    End If
                Else
                    saldos = SomaHoras(dtHorasDiaPos, dtHorasFalta, 1)
                End If

            End If
        Else
            ' With no schedule, the balance is the time part of the supplied HorasDia, always
            ' positive.
            saldos = TimeValue(HorasDia)

        End If
Sair:
        Exit Function

TrataErro:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " " & "Saldos() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Resume Sair


    End Function

    Public Sub ArredondaHoraEntradaSaidaDia(ByVal totaldiaextras As Object, ByVal varArredondarExtrasPara As Date, ByVal varArredondarExtrasDepoisDe As Date, ByVal blnArredondarEntradaSaida As Boolean)

        ' The routine rounds the entry of row 0 and the exit of row indiceExtras in place. The
        ' array is a reference shared with the caller, so values written back reach it.
        Dim j As Integer
        Dim varEntradaNovo As Date
        Dim varSaidaNovo As Date

        On Error GoTo TrataErro


        If Not blnArredondarEntradaSaida Then Exit Sub

        ' j keeps its default of 0, so this tests row 0; an empty first duration means there are
        ' no intervals and nothing is rounded.
        If totaldiaextras(j, 3) <> Date.MinValue Then

            ' Row 0's entry and duration go to ArredondaHoraEntrada and are written back after the
            ' call.
            varEntradaNovo = totaldiaextras(0, 1)
            varSaidaNovo = totaldiaextras(0, 3)

            ArredondaHoraEntrada(varEntradaNovo, varSaidaNovo, dtArredondarExtrasPara, dtArredondarExtrasDepoisDe, blnArredondarEntradaSaidaDia, 0)

            totaldiaextras(0, 3) = varSaidaNovo
            totaldiaextras(0, 1) = varEntradaNovo

            ' The exit and duration of the row at indiceExtras go to ArredondaHoraSaida and are
            ' written back after the call.
            varEntradaNovo = totaldiaextras(indiceExtras, 2)
            varSaidaNovo = totaldiaextras(indiceExtras, 3)

            ArredondaHoraSaida(varEntradaNovo, varSaidaNovo, dtArredondarExtrasPara, dtArredondarExtrasDepoisDe, blnArredondarEntradaSaidaDia, 0)

            totaldiaextras(indiceExtras, 3) = varSaidaNovo
            totaldiaextras(indiceExtras, 2) = varEntradaNovo

        End If

        Exit Sub

TrataErro:
        ' This handler has no Resume, so the sub ends after logging.
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " " & "ArredondaHoraEntradaSaidaDia() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

    End Sub

End Module
