' Assigns bank-hours compensation codes to overtime entries up to each employee's monthly cap, and
' formats an employee's accumulated bank-hours balance as a signed "H:MM" string.
' JustificacaoExtraMaximoBHMensal walks HorasEmpregado rows in start-time order per employee and
' month, keeping a running total on the 1899-12-30 base date. It splits the entry that crosses the
' cap into a justified part and an inserted remainder. SaldoAcumuladoBHEmpregado sums minutes from
' three queries (type-6 entries, filled overtime and compensable absences) and combines them
' according to intAcumulacao. Both build dates with "#" when BaseSqlCronos is empty and with
' single quotes otherwise.
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.OLEDB

Partial Module Processamento

    ''' <summary>
    ''' Processes each compensation code separately; within one code the running total restarts per
    ''' employee and per calendar month, so the cap applies to each month's hours of that code on
    ''' their own.
    ''' </summary>
    Public Sub JustificacaoExtraMaximoBHMensal(EmpregadoIni As Long, EmpregadoFim As Long, dtDataIni As Date, dtDataFim As Date)
        Dim dtDia As Date
        ' Running total of hours already justified this month, held as a time on the 1899-12-30
        ' base date so it can be compared directly with the cap.
        Dim dtDiaAnterior As Date
        Dim dtDataInicio As Date, dtDataFinal As Date, dtDataFimAUx As Date, dtDataInicioAUx As Date, tdsHorasEmpregado As New DataTable
        Dim tdsHorasEmpregado1 As New DataTable, tdsJustificacaoExtras As New DataTable

        Dim lngNumeroEmpregado As Long
        Dim i As Integer
        Dim j As Integer

        ' Monthly cap for the current employee as a base-date time; stays at 1899-12-30 0:00
        ' (zero) when the schedule has no cap.
        Dim dtMaximoBHMes As Date
        Dim strMaximoBHMes As String = ""
        Dim strSQL As String
        Dim strAlteraSQL As String
        Dim strAspasAcessoSqlCronos As String

        Dim strHoras As String

        Dim ss As Long

        On Error GoTo ErrorHandler

        ' Databases without the MaximoBHMensal column have no caps to apply, so nothing is
        ' changed.
        If TemCampo("Horarios", "MaximoBHMensal") = False Then
            Exit Sub
        End If


        ' A non-empty BaseSqlCronos selects single-quoted date literals; otherwise Access-style #
        ' delimiters are used in every query below.
        If BaseSqlCronos <> "" Then
            strAspasAcessoSqlCronos = Chr(39)
        Else
            strAspasAcessoSqlCronos = "#"
        End If

        ' Grouping yields each distinct compensation code once, limited to grades that have a
        ' bank-hours code.
        strSQL = "SELECT EspecialidadesEscaloes.Compensacao FROM EspecialidadesEscaloes WHERE Not EspecialidadesEscaloes.CodigoBancoHoras Is Null And Not EspecialidadesEscaloes.Compensacao Is Null Group BY EspecialidadesEscaloes.Compensacao"
        tdsJustificacaoExtras = FastExecReader(strSQL)

        For j = 0 To tdsJustificacaoExtras.Rows.Count - 1
            'Fim da procura das vigencias com maximo horas de banco de horas no mes
            strAlteraSQL = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, HorasEmpregado.CodigoExtra, HorasEmpregado.TipoHora, HorasEmpregado.JustificacaoExtra " +
                "FROM HorasEmpregado " +
                "WHERE HorasEmpregado.NumeroEmpregado>=1 And HorasEmpregado.TipoHora In (2,3) " +
                "AND HorasEmpregado.NumeroEmpregado >= " & EmpregadoIni &
                " AND HorasEmpregado.NumeroEmpregado <= " & EmpregadoFim &
                " AND HorasEmpregado.CodigoExtra In (SELECT EspecialidadesEscaloes.Escalao From EspecialidadesEscaloes Where EspecialidadesEscaloes.Compensacao=" & tdsJustificacaoExtras.Rows(j).Item("Compensacao") & ")" &
                " AND HorasEmpregado.Data >= " & strAspasAcessoSqlCronos & Format(dtDataIni, "yyyy-MM-dd") & strAspasAcessoSqlCronos &
                " AND HorasEmpregado.Data <= " & strAspasAcessoSqlCronos & Format(dtDataFim, "yyyy-MM-dd") & strAspasAcessoSqlCronos &
                " ORDER BY HorasEmpregado.NumeroEmpregado, HorasEmpregado.DataInicio, HorasEmpregado.JustificacaoExtra DESC"
            ' Ordering by employee then DataInicio makes the loop consume hours chronologically,
            ' so the earliest hours of a month are the ones kept within the cap.
            tdsHorasEmpregado = FastExecReader(strAlteraSQL)

            lngNumeroEmpregado = 0
            i = 0
            Do While i <= tdsHorasEmpregado.Rows.Count - 1
                ' The rows arrive grouped by employee, so a change of number marks the start of a
                ' new employee's block.
                If lngNumeroEmpregado <> tdsHorasEmpregado.Rows(i).Item("NumeroEmpregado") Then
                    lngNumeroEmpregado = tdsHorasEmpregado.Rows(i).Item("NumeroEmpregado")
                    dtDiaAnterior = "1899-12-30 0:00"

                    ' Takes the cap from the schedule whose DataVigor is the latest on or before
                    ' the first row's Data; later schedule changes inside the range are not looked
                    ' up again for this employee.
                    strAlteraSQL = "SELECT (Select Horarios.MaximoBHMensal From Horarios Where Horarios.Horario=HorarioEmpregado.Horario) As MaximoBHMensal From HorarioEmpregado Where HorarioEmpregado.NumeroEmpregado=" & lngNumeroEmpregado & " And HorarioEmpregado.DataVigor=(Select Max(HorarioEmpregado.DataVigor) From HorarioEmpregado Where HorarioEmpregado.NumeroEmpregado=" & lngNumeroEmpregado & " And HorarioEmpregado.DataVigor<=" & strAspasAcessoSqlCronos & Format(tdsHorasEmpregado.Rows(i).Item("Data"), "yyyy-MM-dd") & strAspasAcessoSqlCronos & ")"
                    ' Appending "" turns a null scalar into an empty string, which selects the
                    ' no-cap branch below.
                    strMaximoBHMes = FastExecScalar(strAlteraSQL) & ""
                    If strMaximoBHMes <> "" Then
                        dtMaximoBHMes = strMaximoBHMes
                    Else
                        dtMaximoBHMes = Date.MinValue
                    End If

                    ' A cap read as a bare time such as "20:00" converts to 0001-01-01 20:00.
                    ' Rebasing it to 1899-12-30 20:00 puts it on the same base date as the running
                    ' total, so the <= test works. An employee with no cap ends up at
                    ' 1899-12-30 0:00, which is a zero cap.
                    If DateDiff(DateInterval.Day, System.DateTime.MinValue, CDate(dtMaximoBHMes)) = 0 Then
                        dtMaximoBHMes = "1899-12-30 " & strMaximoBHMes
                    End If

                Else
                    ' Only the month number is compared with the previous row's Data, and the
                    ' total restarts when it differs.
                    If Month(dtDia) <> Month(tdsHorasEmpregado.Rows(i).Item("Data")) Then
                        dtDiaAnterior = "1899-12-30 0:00"
                    End If
                End If

                ' dtDia keeps this row's Data for the month test on the next row and for the
                ' inserted remainder row.
                dtDia = tdsHorasEmpregado.Rows(i).Item("Data")
                'Processar lancamento
                If SomaHoras(dtDiaAnterior, tdsHorasEmpregado.Rows(i).Item("Horas"), 1) <= dtMaximoBHMes Then
                    dtDiaAnterior = SomaHoras(dtDiaAnterior, tdsHorasEmpregado.Rows(i).Item("Horas"), 1)

                    ' Only rows whose JustificacaoExtra is still null receive the code, so a
                    ' justification already set is left as it is.
                    strAlteraSQL = "Update HorasEmpregado Set HorasEmpregado.JustificacaoExtra=" & tdsJustificacaoExtras.Rows(j).Item("Compensacao") & " Where HorasEmpregado.TipoHora=" & tdsHorasEmpregado.Rows(i).Item("TipoHora") & " And HorasEmpregado.JustificacaoExtra Is Null AND HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " AND HorasEmpregado.DataInicio = " & strAspasAcessoSqlCronos & Format(tdsHorasEmpregado.Rows(i).Item("DataInicio"), "yyyy-MM-dd HH:mm:ss") & strAspasAcessoSqlCronos
                    ss = FastExecNonQuery(strAlteraSQL)
                Else
                    'Horas que nao vao ser pagas
                    If dtDiaAnterior < dtMaximoBHMes Then
                        'Separar as horas para pagar das horas a nao pagar
                        dtDataFimAUx = SomaHoras(dtMaximoBHMes, dtDiaAnterior, -1)
                        ' Example: cap 20:00, running total 18:30, entry starting 17:00 with 03:00
                        ' hours. The remaining allowance is 01:30, the split point is 18:30 and
                        ' the overflow is 01:30.
                        dtDataInicio = SomaHoras(tdsHorasEmpregado.Rows(i).Item("DataInicio"), dtDataFimAUx, 1)
                        dtDataFinal = SomaHoras(tdsHorasEmpregado.Rows(i).Item("Horas"), dtDataFimAUx, -1)

                        ' Only hours and minutes of the allowance are written; for the quoted form
                        ' the base date is prefixed so the column receives a full date-time.
                        strHoras = Format(dtDataFimAUx, "HH:mm")
                        If BaseSqlCronos <> "" Then
                            strHoras = "1899-12-30 " & strHoras
                        End If

                        ' Shrinks the original entry to end at the split point with the allowance
                        ' as its hours and marks it with the compensation code, continuing the
                        ' example as 17:00 to 18:30 with 01:30.
                        strAlteraSQL = "Update HorasEmpregado Set HorasEmpregado.DataFim=" + strAspasAcessoSqlCronos + Format(dtDataInicio, "yyyy-MM-dd HH:mm") + strAspasAcessoSqlCronos + ", HorasEmpregado.Horas=" + strAspasAcessoSqlCronos + strHoras + strAspasAcessoSqlCronos + ", HorasEmpregado.JustificacaoExtra=" & tdsJustificacaoExtras.Rows(j).Item("Compensacao") & " Where HorasEmpregado.TipoHora=" & tdsHorasEmpregado.Rows(i).Item("TipoHora") & " AND HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " AND HorasEmpregado.DataInicio = " & strAspasAcessoSqlCronos & Format(tdsHorasEmpregado.Rows(i).Item("DataInicio"), "yyyy-MM-dd HH:mm:ss") & strAspasAcessoSqlCronos
                        ss = FastExecNonQuery(strAlteraSQL)

                        ' The split point becomes the start of the remainder, and its end is the
                        ' split point plus the overflow (18:30 to 20:00 in the example).
                        dtDataInicioAUx = dtDataInicio
                        dtDataInicio = SomaHoras(dtDataInicioAUx, dtDataFinal, 1)

                        ' Inserts the overflow as a new entry with the same day, hour type and
                        ' extra code but no justification.
                        InserirHorasEmpregado(lngNumeroEmpregado, dtDia, dtDataInicioAUx, dtDataInicio, dtDataFinal, tdsHorasEmpregado.Rows(i).Item("TipoHora"), tdsHorasEmpregado.Rows(i).Item("CodigoExtra"),
                                                                     0, -1, Date.MinValue, Date.MinValue, Date.MinValue, False, 0, "", False, False, Date.MinValue, 0, False, "0", 1, 0)

                        ' Adding the full original hours leaves the total above the cap (21:30 in
                        ' the example), so every later row that month takes the branch below.
                        dtDiaAnterior = SomaHoras(dtDiaAnterior, tdsHorasEmpregado.Rows(i).Item("Horas"), 1)
                    Else
                        'Limpar o campo Justificacao Extra
                        If IsDBNull(tdsHorasEmpregado.Rows(i).Item("JustificacaoExtra")) = False And strMaximoBHMes <> "" Then
                            ' Once the cap is reached, an earlier justification is cleared only on
                            ' rows with no RegistadoPor and only when the employee has a cap.
                            strAlteraSQL = "Update HorasEmpregado Set HorasEmpregado.JustificacaoExtra=Null Where HorasEmpregado.TipoHora=" & tdsHorasEmpregado.Rows(i).Item("TipoHora") & " And HorasEmpregado.RegistadoPor Is Null AND HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " AND HorasEmpregado.DataInicio = " & strAspasAcessoSqlCronos & Format(tdsHorasEmpregado.Rows(i).Item("DataInicio"), "yyyy-MM-dd HH:mm:ss") & strAspasAcessoSqlCronos
                            ss = FastExecNonQuery(strAlteraSQL)
                        End If
                    End If
                End If

                i = i + 1
            Loop

            ' Empties the rows before the next compensation code reloads the table.
            tdsHorasEmpregado.Clear()

        Next


        tdsJustificacaoExtras.Clear()

        Exit Sub

ErrorHandler:
        ' Errors 3022 and 3146 skip the failing statement and processing continues with the next
        ' one.
        If Err.Number = 3022 Or Err.Number = 3146 Then
            Resume Next
        End If
        ' Other errors end the routine; with MsgOk = 0 they are appended to ErrosWS.txt in the
        ' application folder, otherwise they are shown in a message box.
        If MsgOk = 0 Then
            GravaLinha((DirectoriaAplicacao & "\ErrosWS.txt"), (Now & " EscaloesMaximoMes() " & Err.Description))
        Else
            MsgBox(Err.Description)
        End If
    End Sub

    ''' <summary>
    ''' Returns the balance as "H:MM" with a leading "-" when negative, or "" when neither the
    ''' filled-overtime sum nor the absence sum has a value. strCodigosFaltaCompensacao is placed
    ''' directly after In, so it must already be a parenthesised list.
    ''' </summary>
    Public Function SaldoAcumuladoBHEmpregado(lngNumeroEmpregado As Long, dtDataInicioProcessamento As Date, dtData As Date, strCodigosFaltaCompensacao As String, intPeriodicidadeCompensacao As Integer, intAcumulacao As Integer) As String
        'Calcular saldo de banco de horas sem considerar o que esta acumulado do mesmo mes
        'E na soma das horas faz o respectivo arredondamento
        Dim tdsHorasExtralegaisBHSaldoAcumulado As New DataTable
        Dim tdsHorasExtralegaisBHSaldoAcumuladoBMAHoras As New DataTable
        Dim tdsHorasEmpregadoExtraBHFuturo As New DataTable
        Dim tdsHorasEmpregado As New DataTable
        Dim intMinutos3 As Integer
        ' intMinutos4 is the final balance in minutes and stays 0 when no branch below assigns it.
        Dim intMinutos4 As Integer = 0

        Dim strNegativo As String
        Dim strSqlSaldoAcumuladoBH As String
        Dim strSqlSaldoAcumuladoBHPreenchidasWhere As String
        Dim strSqlSaldoAcumuladoBHPreenchidas As String
        Dim strSqlSaldoAcumuladoBHFaltas As String
        Dim strSqlSaldoAcumulado As String
        Dim strAspasAcessoSqlCronos As String

        Dim strZero As String

        On Error GoTo ErrorHandler

        'Saldos acumulados pela periodicidade de compensacao
        If intPeriodicidadeCompensacao = 1 Then
            strSqlSaldoAcumuladoBHPreenchidasWhere = "(HorasEmpregado.TipoHora in(2,3))"
            ' With a processing start on day 1, the type-6 entries come from that same month and
            ' year.
            If DatePart(DateInterval.Day, dtDataInicioProcessamento) = 1 Then
                strSqlSaldoAcumuladoBH = "(HorasEmpregado.TipoHora = 6 And Year(HorasEmpregado.Data)=" & Year(dtDataInicioProcessamento) & " And Month(HorasEmpregado.Data)=" & Month(dtDataInicioProcessamento) & ")"
            Else
                ' Otherwise they come from the month after the start, but with the year taken from
                ' dtData.
                strSqlSaldoAcumuladoBH = "(HorasEmpregado.TipoHora = 6 And Year(HorasEmpregado.Data)=" & Year(dtData) & " And Month(HorasEmpregado.Data)=" & Month(DateAdd(DateInterval.Month, 1, dtDataInicioProcessamento)) & ")"
            End If

        Else
            strSqlSaldoAcumuladoBHPreenchidasWhere = "(HorasEmpregado.TipoHora in(2,3))"
            ' For any other periodicity, type-6 entries from every month after January count, in
            ' any year.
            strSqlSaldoAcumuladoBH = "(HorasEmpregado.TipoHora = 6 And Month(HorasEmpregado.Data)>1)"
        End If

        If BaseSqlCronos <> "" Then
            strAspasAcessoSqlCronos = Chr(39)
        Else
            strAspasAcessoSqlCronos = "#"
        End If

        ' First sum: type-6 entries for the employee, restricted only by the periodicity filter
        ' built above and not by the date range.
        strSqlSaldoAcumulado = "Select Sum(MinutosDia) As SaldoBH"
        strSqlSaldoAcumulado = strSqlSaldoAcumulado & " From (SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data"
        ' Minutes are measured from the 1899-12-30 base, so full days stored in Horas are counted;
        ' absences (type 1) count negatively and other types use the row's Sinal.
        strSqlSaldoAcumulado = strSqlSaldoAcumulado & ", (DateDiff(MINUTE ,'1899-12-30',HorasEmpregado.Horas) * Case When HorasEmpregado.TipoHora = 1 Then -1 Else HorasEmpregado.Sinal End) As MinutosDia"
        strSqlSaldoAcumulado = strSqlSaldoAcumulado & " From EspecialidadesEscaloes INNER JOIN (JustificacaoExtras RIGHT JOIN HorasEmpregado ON JustificacaoExtras.JustificacaoExtra = HorasEmpregado.JustificacaoExtra) ON EspecialidadesEscaloes.Escalao = HorasEmpregado.CodigoExtra"
        strSqlSaldoAcumulado = strSqlSaldoAcumulado & " Where " & strSqlSaldoAcumuladoBH
        strSqlSaldoAcumulado = strSqlSaldoAcumulado & " And HorasEmpregado.NumeroEmpregado=" & lngNumeroEmpregado
        ' Grouping by employee, start, day, hours and sign collapses rows that are identical on
        ' those fields into one before summing.
        strSqlSaldoAcumulado = strSqlSaldoAcumulado & " GROUP BY HorasEmpregado.NumeroEmpregado, HorasEmpregado.DataInicio, HorasEmpregado.Data, HorasEmpregado.Horas"
        strSqlSaldoAcumulado = strSqlSaldoAcumulado & ", Case When HorasEmpregado.TipoHora = 1 Then -1 Else HorasEmpregado.Sinal End) As qrySaldoAcumuladoBH"

        ' Second sum: overtime of types 2 and 3 within the processing range that goes to the bank
        ' of hours.
        strSqlSaldoAcumuladoBHPreenchidas = "Select Sum(MinutosDia) As SaldoBH"
        strSqlSaldoAcumuladoBHPreenchidas = strSqlSaldoAcumuladoBHPreenchidas & " From (SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data"
        ' Here minutes come from the hour and minute parts only, so any day part of Horas is
        ' ignored.
        strSqlSaldoAcumuladoBHPreenchidas = strSqlSaldoAcumuladoBHPreenchidas & ", ((DatePart(HOUR ,HorasEmpregado.Horas) * 60 + DatePart(MINUTE ,HorasEmpregado.Horas)) * Case When HorasEmpregado.TipoHora = 1 Then -1 Else HorasEmpregado.Sinal End) As MinutosDia"
        strSqlSaldoAcumuladoBHPreenchidas = strSqlSaldoAcumuladoBHPreenchidas & " From EspecialidadesEscaloes INNER JOIN (JustificacaoExtras RIGHT JOIN HorasEmpregado ON JustificacaoExtras.JustificacaoExtra = HorasEmpregado.JustificacaoExtra) ON EspecialidadesEscaloes.Escalao = HorasEmpregado.CodigoExtra"
        strSqlSaldoAcumuladoBHPreenchidas = strSqlSaldoAcumuladoBHPreenchidas & " Where " & strSqlSaldoAcumuladoBHPreenchidasWhere
        strSqlSaldoAcumuladoBHPreenchidas = strSqlSaldoAcumuladoBHPreenchidas & " And HorasEmpregado.NumeroEmpregado=" & lngNumeroEmpregado
        strSqlSaldoAcumuladoBHPreenchidas = strSqlSaldoAcumuladoBHPreenchidas & " And HorasEmpregado.Data >= " & strAspasAcessoSqlCronos & Format(dtDataInicioProcessamento, "yyyy-MM-dd") & strAspasAcessoSqlCronos
        strSqlSaldoAcumuladoBHPreenchidas = strSqlSaldoAcumuladoBHPreenchidas & " And HorasEmpregado.Data <= " & strAspasAcessoSqlCronos & Format(dtData, "yyyy-MM-dd") & strAspasAcessoSqlCronos
        ' Together with the last filter, a row qualifies either unjustified on a grade with
        ' ControloExtras=1 or justified with a code whose Valor is 0.
        strSqlSaldoAcumuladoBHPreenchidas = strSqlSaldoAcumuladoBHPreenchidas & " And (Not HorasEmpregado.JustificacaoExtra Is Null Or EspecialidadesEscaloes.ControloExtras=1)"
        strSqlSaldoAcumuladoBHPreenchidas = strSqlSaldoAcumuladoBHPreenchidas & " And EspecialidadesEscaloes.CodigoBancoHoras > 0"
        strSqlSaldoAcumuladoBHPreenchidas = strSqlSaldoAcumuladoBHPreenchidas & " And (HorasEmpregado.JustificacaoExtra Is Null Or JustificacaoExtras.Valor=0) "

        strSqlSaldoAcumuladoBHPreenchidas = strSqlSaldoAcumuladoBHPreenchidas & " GROUP BY HorasEmpregado.NumeroEmpregado, HorasEmpregado.DataInicio, HorasEmpregado.Data, HorasEmpregado.Horas"
        strSqlSaldoAcumuladoBHPreenchidas = strSqlSaldoAcumuladoBHPreenchidas & ", Case When HorasEmpregado.TipoHora = 1 Then -1 Else HorasEmpregado.Sinal End) As qrySaldoAcumuladoBH"


        ' Third sum: absences whose code is in the compensation list, always negative minutes,
        ' filtered by employee and date range in the outer query.
        strSqlSaldoAcumuladoBHFaltas = "Select Sum(MinutosDia) As SaldoBH" & _
                                                " From (SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, ((DatePart(HOUR ,HorasEmpregado.Horas) * 60 + DatePart(MINUTE ,HorasEmpregado.Horas)) * Case When HorasEmpregado.TipoHora = 1 Then -1 Else 1 End) As MinutosDia" & _
                                                " From HorasEmpregado" & _
                                                " WHERE HorasEmpregado.TipoHora = 1 And HorasEmpregado.CodigoFalta In " & strCodigosFaltaCompensacao & _
                                                " GROUP BY HorasEmpregado.NumeroEmpregado, HorasEmpregado.DataInicio, HorasEmpregado.Data, HorasEmpregado.Horas, Case When HorasEmpregado.TipoHora = 1 Then -1 Else 1 End) As qrySaldoAcumuladoBH" & _
                                                " Where qrySaldoAcumuladoBH.NumeroEmpregado=" & lngNumeroEmpregado & _
                                                " And qrySaldoAcumuladoBH.Data >= " & strAspasAcessoSqlCronos & Format(dtDataInicioProcessamento, "yyyy-MM-dd") & strAspasAcessoSqlCronos & _
                                                " And qrySaldoAcumuladoBH.Data <= " & strAspasAcessoSqlCronos & Format(dtData, "yyyy-MM-dd") & strAspasAcessoSqlCronos

        tdsHorasExtralegaisBHSaldoAcumuladoBMAHoras = FastExecReader(strSqlSaldoAcumulado)
        tdsHorasExtralegaisBHSaldoAcumulado = FastExecReader(strSqlSaldoAcumuladoBHPreenchidas)
        tdsHorasEmpregadoExtraBHFuturo = FastExecReader(strSqlSaldoAcumuladoBHFaltas)

        ' The balance is built only when the filled-overtime sum or the absence sum has a value;
        ' the type-6 sum alone is not enough.
        If tdsHorasExtralegaisBHSaldoAcumulado.Rows.Count > 0 And IsDBNull(tdsHorasExtralegaisBHSaldoAcumulado.Rows(0).Item(0)) = False Or tdsHorasEmpregadoExtraBHFuturo.Rows.Count > 0 And IsDBNull(tdsHorasEmpregadoExtraBHFuturo.Rows(0).Item(0)) = False Then
            'Obter saldo de banco de horas
            'SE A ACUMULACAO FOR BH + HE * PAGAMENTO DO MINIMO
            If intAcumulacao = 1 Then
                ' With a null type-6 sum this mode leaves the balance at 0, giving "0:00".
                If tdsHorasExtralegaisBHSaldoAcumuladoBMAHoras.Rows.Count > 0 And IsDBNull(tdsHorasExtralegaisBHSaldoAcumuladoBMAHoras.Rows(0).Item(0)) = False Then
                    If tdsHorasExtralegaisBHSaldoAcumuladoBMAHoras.Rows(0).Item(0) > 0 Then
                        If tdsHorasEmpregadoExtraBHFuturo.Rows.Count > 0 And IsDBNull(tdsHorasEmpregadoExtraBHFuturo.Rows(0).Item(0)) = False Then
                            ' Positive type-6 balance: absences are first set against it. Example:
                            ' 120 + -180 = -60, so with 300 filled minutes the result is 300 + -60
                            ' = 240.
                            intMinutos3 = tdsHorasExtralegaisBHSaldoAcumuladoBMAHoras.Rows(0).Item(0) + tdsHorasEmpregadoExtraBHFuturo.Rows(0).Item(0)
                            If intMinutos3 > 0 And IsDBNull(tdsHorasExtralegaisBHSaldoAcumulado.Rows(0).Item(0)) = False Then
                                intMinutos4 = tdsHorasExtralegaisBHSaldoAcumulado.Rows(0).Item(0)
                            ElseIf intMinutos3 <= 0 And IsDBNull(tdsHorasExtralegaisBHSaldoAcumulado.Rows(0).Item(0)) = False Then
                                intMinutos4 = tdsHorasExtralegaisBHSaldoAcumulado.Rows(0).Item(0) + intMinutos3
                            End If
                        Else
                            ' Without absences the filled-overtime sum is taken as is.
                            intMinutos4 = tdsHorasExtralegaisBHSaldoAcumulado.Rows(0).Item(0)
                        End If
                    ElseIf tdsHorasExtralegaisBHSaldoAcumuladoBMAHoras.Rows(0).Item(0) <= 0 Then
                        ' Non-positive type-6 balance: filled overtime is set against it first.
                        ' Example: -90 + 60 = -30; with absences of -45 the result is -75, shown
                        ' as "-1:15".
                        If tdsHorasExtralegaisBHSaldoAcumulado.Rows.Count > 0 And IsDBNull(tdsHorasExtralegaisBHSaldoAcumulado.Rows(0).Item(0)) = False Then
                            intMinutos3 = tdsHorasExtralegaisBHSaldoAcumuladoBMAHoras.Rows(0).Item(0) + tdsHorasExtralegaisBHSaldoAcumulado.Rows(0).Item(0)
                            If intMinutos3 > 0 Then
                                intMinutos4 = intMinutos3
                            ElseIf intMinutos3 <= 0 Then
                                If tdsHorasEmpregadoExtraBHFuturo.Rows.Count > 0 And IsDBNull(tdsHorasEmpregadoExtraBHFuturo.Rows(0).Item(0)) = False Then
                                    intMinutos4 = tdsHorasEmpregadoExtraBHFuturo.Rows(0).Item(0) + intMinutos3
                                End If
                            End If
                        End If
                    End If
                End If
            Else
                'SE A ACUMULACAO FOR MAIOR ABONO
                '*************
                'SINAL DO RESULTADO PAGAMENTO DAS FALTAS
                'AQUI FICA A VERIFICAR SI HE SAO SUFICIENTES PARA ABONO DE FALTA
                'COMO AQUI SO ENTRA NO ULTIMO DIA NAO PRECISA DE VERIFICAR SE A INICIO DA VIGENCIA SE FOI ABONADO OU NAO O CODIGO DE FALTA DO MES
                '*************
                If tdsHorasExtralegaisBHSaldoAcumuladoBMAHoras.Rows.Count > 0 And IsDBNull(tdsHorasExtralegaisBHSaldoAcumuladoBMAHoras.Rows(0).Item(0)) = False Then
                    ' In this mode the type-6 sum counts only when the filled-overtime sum is
                    ' null, because the next assignment replaces it.
                    intMinutos4 = tdsHorasExtralegaisBHSaldoAcumuladoBMAHoras.Rows(0).Item(0)
                End If
                If tdsHorasExtralegaisBHSaldoAcumulado.Rows.Count > 0 And IsDBNull(tdsHorasExtralegaisBHSaldoAcumulado.Rows(0).Item(0)) = False Then
                    intMinutos4 = tdsHorasExtralegaisBHSaldoAcumulado.Rows(0).Item(0)
                End If
                If tdsHorasEmpregadoExtraBHFuturo.Rows.Count > 0 And IsDBNull(tdsHorasEmpregadoExtraBHFuturo.Rows(0).Item(0)) = False Then
                    ' Absences are then added: 150 filled minutes and -200 of absences give -50,
                    ' shown as "-0:50".
                    intMinutos4 = intMinutos4 + tdsHorasEmpregadoExtraBHFuturo.Rows(0).Item(0)
                End If
            End If

            ' The sign is taken off first so the division and Mod below work on a positive count.
            strNegativo = ""
            If intMinutos4 < 0 Then
                intMinutos4 = intMinutos4 * -1
                strNegativo = "-"
            End If

            ' Minutes below 10 get a leading zero, so 5 becomes "0:05" and 75 becomes "1:15".
            If Int(intMinutos4 Mod 60) < 10 Then
                strZero = "0"
            Else
                strZero = ""
            End If

            ' Int of the division drops the fractional hour, leaving whole hours before the colon.
            SaldoAcumuladoBHEmpregado = strNegativo & "" & CStr(Int(intMinutos4 / 60)) & ":" & strZero & CStr(Int(intMinutos4 Mod 60)) & ""
        Else
            SaldoAcumuladoBHEmpregado = ""
        End If

        Exit Function
' Any error ends the function here; the caller gets Nothing unless a result was already assigned.
ErrorHandler:

    End Function


End Module
