' Offsets an employee's absence hours against unused overtime records in HorasEmpregado, and runs
' the end-of-day absence rules stored in Atrasos. CompensacaoMensalAnual first totals the eligible
' overtime in a date window and gives up early, changing nothing, when that credit is below the
' absence. Otherwise it walks the overtime rows in compensation order: it hands whole rows to the
' absence, and splits the row that covers the remainder into a consumed part and a new leftover
' overtime record. FaltaFimDia picks the active period-3 rules and hands one query to
' CalcFaltaFimDia for the code named in AposCodigoFalta, then a second query for every other code.
' Both methods build SQL text whose date delimiters depend on Principal.BaseSqlCronos, and both
' write through LigacaoFastOLEDB.
Imports WelnoLia.LordaVex.FuncoesWeb

Partial Module Processamento

    ''' <summary>
    ''' Returns the available credit when it is below dtHorasFalta, and 00:00 otherwise, so a zero
    ''' credit and a full compensation both come back as 00:00. intTipoCompensacao only narrows the
    ''' window used for the credit total. dblAtrasos gates each row on the remaining credit and
    ''' suppresses the final split of the absence record.
    ''' </summary>
    Public Function CompensacaoMensalAnual(ByVal lngNumeroEmpregado As Long, ByVal dtInicioFalta As Date, ByVal dtHorasFalta As Date, _
                                       ByVal intCodigoFalta As Integer, ByVal dtdataInicioProc As Date, ByVal dtDataFimProc As Date, _
                                       ByVal intJustificacaoExtra As Integer, ByVal CodigoExtraCompensacao As Integer, ByVal AlterarFalta As Boolean, ByVal dblAtrasos As Boolean, _
                                       ByVal intTipoCompensacao As Integer) As Date
        ' Any runtime error jumps to PmdError, which logs or shows it and then rethrows.
        On Error GoTo PmdError
        Dim Ok As Boolean
        Dim dtHoraInicioNova As Date
        Dim dtHoraSaidaNova As Date
        Dim dtCreditoHorasExtra As Date
        Dim dtHorasCompensadas As Date
        Dim Rs_Aux As New DataTable
        Dim dtHorasSobra As Date
        Dim dtHorasExtra As DataTable = New DataTable
        Dim Readers As Integer
        Dim Registos As Long
        ' Only row 1, columns 1 and 2 are used: the start and end of the leftover overtime record
        ' created when a row is split.
        Dim Mat_DatasHoras(0 To 1, 0 To 2) As Date
        Dim Seq As Integer
        Dim Sql As String
        Dim Sql2 As String
        Dim StrHoras As String
        Dim strSqlData As String
        Dim dtTotalVirtual As DataTable = New DataTable


        ' A non-empty BaseSqlCronos selects quote-delimited date literals; otherwise the
        ' Access-style # delimiter is used.
        strSqlData = IIf(Principal.BaseSqlCronos <> "", "'", "#")

        ' Default result, kept whenever the credit is enough to go on.
        CompensacaoMensalAnual = "00:00"

        ' With type 0 the credit counts overtime over the whole processing period; any other type
        ' stops at the absence date, so only overtime earned up to the absence counts.
        If intTipoCompensacao = 0 Then
            Sql2 = " HorasEmpregado.Data >= " & strSqlData & Format(dtdataInicioProc, "yyyy-MM-dd") & strSqlData & _
                   " And HorasEmpregado.Data <= " & strSqlData & Format(dtDataFimProc, "yyyy-MM-dd") & strSqlData
        Else
            Sql2 = " HorasEmpregado.Data >= " & strSqlData & Format(dtdataInicioProc, "yyyy-MM-dd") & strSqlData & _
                   " And HorasEmpregado.Data <= " & strSqlData & Format(dtInicioFalta, "yyyy-MM-dd") & strSqlData
        End If

        '*************************************************************************
        '* Verifica se o funcionario tem horas extraordinarias suficientes para  *
        '* compensar a falta                                                     *
        '*************************************************************************
        If Principal.BaseSqlCronos <> "" Then
            ' For SQL Server, Horas is a datetime on the 1899-12-30 base, so DateDiff in minutes
            ' from that base gives the duration; e.g. 1899-12-30 02:30 yields 150. Only
            ' unvalidated overtime (TipoHora 2 or 3) with no justification and the given
            ' CodigoExtra is summed.
            Sql = "SELECT" & _
                  " Sum(Case When not HorasEmpregado.Horas Is Null" & _
                  " Then abs(DateDiff(minute ,'1899-12-30',HorasEmpregado.Horas)) end) As TotalHoras" & _
                  " FROM HorasEmpregado" & _
                  " WHERE HorasEmpregado.TipoHora in(2,3)" & _
                  " And HorasEmpregado.JustificacaoExtra Is Null" & _
                  " And (HorasEmpregado.Validado = 0 Or HorasEmpregado.Validado Is Null)" & _
                  " AND HorasEmpregado.NumeroEmpregado = " & Str(lngNumeroEmpregado) & _
                  " And " & Sql2 & _
                  " And HorasEmpregado.CodigoExtra=" & CodigoExtraCompensacao
        Else
            ' In the Access branch the date/time values are summed directly, so the total stays a
            ' time value and needs no conversion.
            Sql = "SELECT" & _
                  " Sum(iif(not HorasEmpregado.Horas Is Null" & _
                  " ,HorasEmpregado.Horas)) As TotalHoras" & _
                  " FROM HorasEmpregado" & _
                  " WHERE HorasEmpregado.TipoHora in(2,3)" & _
                  " And HorasEmpregado.JustificacaoExtra Is Null" & _
                  " And (HorasEmpregado.Validado = 0 Or HorasEmpregado.Validado Is Null)" & _
                  " AND HorasEmpregado.NumeroEmpregado = " & Str(lngNumeroEmpregado) & _
                  " And " & Sql2 & _
                  " And HorasEmpregado.CodigoExtra=" & CodigoExtraCompensacao
        End If

        dtTotalVirtual = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(Sql)

        If dtTotalVirtual.Rows.Count > 0 Then

            ' SUM over no matching rows returns NULL, which is read as zero credit.
            If IsDBNull(dtTotalVirtual.Rows(0).Item("TotalHoras")) Then
                dtCreditoHorasExtra = CDate("00:00")
            Else
                ' The SQL Server minute total is turned back into a time by adding it to
                ' 1899-12-30, e.g. 150 gives 02:30. A total that is not positive leaves the
                ' variable at its default Date value.
                If dtTotalVirtual.Rows(0).Item("TotalHoras") > 0 Then
                    dtCreditoHorasExtra = IIf(Principal.BaseSqlCronos <> "", _
                                          DateAdd(DateInterval.Minute, dtTotalVirtual.Rows(0).Item("TotalHoras"), CDate("1899-12-30")), _
                                          dtTotalVirtual.Rows(0).Item("TotalHoras"))
                End If
            End If

        End If

        dtTotalVirtual.Clear()

        ' Insufficient credit: no rows are touched and the caller receives the credit that was
        ' found.
        If dtCreditoHorasExtra < dtHorasFalta Then
            CompensacaoMensalAnual = dtCreditoHorasExtra
            Exit Function
        End If

        '*************************************************************************
        '* Verifica as horas extra em dia                                        *
        '*************************************************************************
        Sql = "SELECT" & _
              " HorasEmpregado.NumeroEmpregado," & _
              " HorasEmpregado.Data," & _
              " HorasEmpregado.DataInicio," & _
              " HorasEmpregado.DataFim," & _
              " HorasEmpregado.Horas," & _
              " HorasEmpregado.CodigoExtra," & _
              " HorasEmpregado.TipoHora," & _
              " HorasEmpregado.JustificacaoExtra," & _
              " HorasEmpregado.CodigoFalta" & _
              " FROM HorasEmpregado" & _
              " INNER JOIN EspecialidadesEscaloes" & _
              " ON HorasEmpregado.CodigoExtra = EspecialidadesEscaloes.Escalao" & _
              " WHERE HorasEmpregado.TipoHora in(2,3)" & _
              " AND HorasEmpregado.JustificacaoExtra Is Null" & _
              " And (HorasEmpregado.Validado = 0 Or HorasEmpregado.Validado Is Null)" & _
              " AND HorasEmpregado.NumeroEmpregado = " & Str(lngNumeroEmpregado) & _
              " And HorasEmpregado.Data >= " & strSqlData & Format(dtdataInicioProc, "yyyy-MM-dd") & strSqlData & _
              " And HorasEmpregado.Data <= " & strSqlData & Format(dtDataFimProc, "yyyy-MM-dd") & strSqlData & _
              " And HorasEmpregado.CodigoExtra=" & CodigoExtraCompensacao & _
              " ORDER BY EspecialidadesEscaloes.OrdemCompensacao, HorasEmpregado.Data, HorasEmpregado.DataInicio DESC"

        ' Rows come ordered by the tier's OrdemCompensacao, then by date, with the latest start
        ' first within a day. The inner join leaves out overtime whose CodigoExtra has no
        ' EspecialidadesEscaloes row.
        dtHorasExtra = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(Sql)

        Seq = 1

        '*************************************************************************
        '* Percorre os registos das horas extraordinarias e altera o periodo de  *
        '* falta                                                                 *
        '*************************************************************************
        Readers = 0
        ' Stops when the rows run out or when the absence is fully covered.
        Do While Readers < dtHorasExtra.Rows.Count And dtHorasFalta > CDate("00:00")

            ' With dblAtrasos set, a row is used only while the remaining credit still covers the
            ' remaining absence; without it, every row is used.
            If IIf(dblAtrasos, dtCreditoHorasExtra >= dtHorasFalta, True) Then

                '*************************************************************************
                '* A pessoa tem mais horas de extraordinario que o periodo de falta      *
                '*************************************************************************
                dtHorasSobra = SomaHoras(dtHorasExtra.Rows(Readers).Item("Horas"), Format(dtHorasFalta, "HH:mm"), -1)
                '*************************************************************************
                '* A Falta ainda não possui creditos deste registo de extraordinario    *
                '*************************************************************************
                If dtHorasExtra.Rows(Readers).Item("Horas") < dtHorasFalta Then
                    '*************************************************************************
                    '* O extraordinario é menor que a falta                                  *
                    Sql = "Update HorasEmpregado" & _
                          " Set HorasEmpregado.CodigoFalta=" & CStr(intCodigoFalta) & "," & _
                          " HorasEmpregado.JustificacaoExtra=" & CStr(intJustificacaoExtra) & _
                          " Where HorasEmpregado.TipoHora=" & dtHorasExtra.Rows(Readers).Item("TipoHora") & _
                          " And HorasEmpregado.NumeroEmpregado = " & dtHorasExtra.Rows(Readers).Item("NumeroEmpregado") & _
                          " And HorasEmpregado.DataInicio = " & strSqlData & _
                          Format(dtHorasExtra.Rows(Readers).Item("DataInicio"), "yyyy-MM-dd HH:mm:ss") & strSqlData

                    ' Hands the whole overtime row, which is shorter than the remaining absence,
                    ' to the absence. The row is located by TipoHora, employee and exact
                    ' DataInicio, so that combination must identify a single record.
                    Registos = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(Sql)

                    ' The row's hours leave the credit and the remaining absence and add to the
                    ' compensated total; e.g. absence 03:00 with a 01:00 row leaves 02:00 to cover
                    ' and 01:00 compensated.
                    dtCreditoHorasExtra = SomaHoras(dtCreditoHorasExtra, dtHorasExtra.Rows(Readers).Item("Horas"), -1)
                    dtHorasFalta = SomaHoras(dtHorasFalta, dtHorasExtra.Rows(Readers).Item("Horas"), -1)
                    dtHorasCompensadas = SomaHoras(dtHorasCompensadas, dtHorasExtra.Rows(Readers).Item("Horas"), 1)
                Else
                    '*************************************************************************
                    '* O extraordinario é superior ou igual à falta                          *
                    Mat_DatasHoras(1, 1) = SomaHoras(dtHorasExtra.Rows(Readers).Item("DataInicio"), Format(dtHorasFalta, "HH:mm"), 1)
                    ' The row covers the rest, so it is split at start plus remaining absence.
                    ' E.g. row 18:00–21:00 (03:00) against 01:30 gives a boundary of 19:30; the
                    ' leftover 01:30 runs from 19:30 to the original end, 21:00.
                    Mat_DatasHoras(1, 2) = dtHorasExtra.Rows(Readers).Item("DataFim")
                    ' Format yields text that is converted back to Date, which truncates the
                    ' boundary to whole seconds.
                    dtHoraInicioNova = Format(Mat_DatasHoras(1, 1), "yyyy-MM-dd HH:mm:ss")
                    ' Row hours minus leftover is the consumed duration, equal to the remaining
                    ' absence (01:30 in the example), not a clock time.
                    dtHoraSaidaNova = SomaHoras(dtHorasExtra.Rows(Readers).Item("Horas"), dtHorasSobra, -1)

                    '*************************************************************************
                    '* Actualiza o registo de extraordinario sobre o qual vai ser criado    *
                    '* uma nova falta com parte das horas do extraordinario                  *
                    StrHoras = Format(dtHoraSaidaNova, "HH:mm")

                    If Principal.BaseSqlCronos <> "" Then
                        ' SQL Server stores durations as datetimes on the 1899-12-30 base,
                        ' matching what the credit query reads back; Access takes the bare time.
                        StrHoras = "1899-12-30 " & StrHoras
                    End If

                    ' The existing row is cut to end at the boundary, carries only the consumed
                    ' hours and is tagged with the absence code and justification.
                    Sql = "Update HorasEmpregado" & _
                          " Set HorasEmpregado.CodigoFalta=" & CStr(intCodigoFalta) & "," & _
                          " HorasEmpregado.JustificacaoExtra=" & CStr(intJustificacaoExtra) & "," & _
                          " HorasEmpregado.DataFim=" & strSqlData & Format(dtHoraInicioNova, "yyyy-MM-dd HH:mm:ss") & strSqlData & "," & _
                          " HorasEmpregado.Horas=" & strSqlData & StrHoras & strSqlData & _
                          " Where HorasEmpregado.TipoHora = " & dtHorasExtra.Rows(Readers).Item("TipoHora") & _
                          " And HorasEmpregado.NumeroEmpregado = " & dtHorasExtra.Rows(Readers).Item("NumeroEmpregado") & _
                          " And HorasEmpregado.DataInicio = " & strSqlData & _
                          Format(dtHorasExtra.Rows(Readers).Item("DataInicio"), "yyyy-MM-dd HH:mm:ss") & strSqlData

                    Registos = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(Sql)

                    '*************************************************************************
                    '* Cria o novo registo de falta                                          *
                    '*************************************************************************
                    dtHorasCompensadas = SomaHoras(dtHorasCompensadas, SomaHoras(dtHorasExtra.Rows(Readers).Item("Horas"), dtHorasSobra, -1), 1)
                    ' Creates the leftover as a fresh TipoHora 2 row with the same date and
                    ' CodigoExtra and absence code 0, so it stays eligible for later compensation.
                    ' The other fixed arguments take their meaning from InserirHorasEmpregado.
                    Ok = InserirHorasEmpregado(dtHorasExtra.Rows(Readers).Item("NumeroEmpregado"), _
                                               dtHorasExtra.Rows(Readers).Item("Data"), _
                                               Mat_DatasHoras(1, 1), _
                                               Mat_DatasHoras(1, 2), _
                                               dtHorasSobra, _
                                               2, dtHorasExtra.Rows(Readers).Item("CodigoExtra"), 0, -1, _
                                               Date.MinValue, Date.MinValue, Date.MinValue, False, 0, "", False, False, _
                                               Date.MinValue, 0, False, "0", 1, 0L)

                    ' The absence is now fully covered; the zero also keeps the post-loop split
                    ' from running.
                    dtHorasFalta = "00:00"
                    If AlterarFalta Then

                        ' Stamps the original absence record, found by TipoHora 1, employee and
                        ' dtInicioFalta, with intCodigoFalta.
                        If Not AlteraCampoTabela("HorasEmpregado", "CodigoFalta", intCodigoFalta, "HorasEmpregado.TipoHora = 1 And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.DataInicio = " & strSqlData & Format(dtInicioFalta, "yyyy-MM-dd HH:mm:ss") & strSqlData) Then

                        End If

                    End If
                    ' No further overtime rows are consumed once the absence is covered.
                    Exit Do
                End If
            End If

            Readers = Readers + 1
            Seq = Seq + 1

        Loop
        dtHorasExtra.Clear()

        ' The rows ran out before the absence was covered. The absence record is cut to the
        ' compensated part and the rest becomes a new absence. E.g. start 09:00, compensated
        ' 01:00, remaining 02:00 gives 09:00–10:00 (01:00) plus a new record 10:00–12:00 (02:00).
        If dblAtrasos = False And dtHorasFalta > CDate("00:00") Then

            '*************************************************************************
            '* Altera o intervalo da falta do dia.  Gera uma falta só com as horas   *
            '* extraordinárias.                                                      *
            '*************************************************************************

            strSqlData = IIf(Principal.BaseAccessCronos <> "", "#", "'")

            ' The delimiter is re-chosen here from BaseAccessCronos. Timestamps are formatted to
            ' the minute, so the DataInicio match finds the absence only when its start has zero
            ' seconds.
            Sql = "Update HorasEmpregado Set DataFim=" & strSqlData & _
                  Format(SomaHoras(dtInicioFalta, dtHorasCompensadas, 1), "yyyy-MM-dd HH:mm") & strSqlData & _
                  ", Horas=" & strSqlData & IIf(Principal.BaseSqlCronos <> "", "1899-12-30 ", "") & Format(dtHorasCompensadas, "HH:mm") & strSqlData & _
                  " Where TipoHora=1 And NumeroEmpregado=" & lngNumeroEmpregado & _
                  " And DataInicio=" & strSqlData & Format(dtInicioFalta, "yyyy-MM-dd HH:mm") & strSqlData
            LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(Sql)

            ' The uncovered remainder becomes a TipoHora 1 record with intCodigoFalta and
            ' CodigoExtra 0, starting where the compensated part ends.
            Ok = InserirHorasEmpregado(lngNumeroEmpregado, _
                                       dtInicioFalta.Date, _
                                       SomaHoras(dtInicioFalta, dtHorasCompensadas, 1), _
                                       SomaHoras(SomaHoras(dtInicioFalta, dtHorasCompensadas, 1), dtHorasFalta, 1), _
                                       dtHorasFalta, _
                                       1, 0, intCodigoFalta, -1, _
                                       Date.MinValue, Date.MinValue, Date.MinValue, False, 0, "", False, False, _
                                       Date.MinValue, 0, False, "0", 1, 0L)

        End If


        ' Normal exit, so the handler below runs only on error.
        Exit Function
PmdError:
        ' The exception is captured before logging so it can be rethrown afterwards.
        Dim Erro As Exception = Err.GetException()
        If Principal.MsgOk = 0 Then
            ' When MsgOk is 0, no message box can be shown, so the error is appended to
            ' ErrosWS.txt.
            GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Format(Now) & " CompensacaoMensalAnual(). " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        ' The error is passed on, so the caller does not read the 00:00 as a full compensation.
        Throw Erro

    End Function

    ''' <summary>
    ''' Runs the end-of-day rules (Periodo 3) for a range of employees and dates in two passes, so
    ''' that the absence code named in AposCodigoFalta is processed before all others. The result is
    ''' True on every path, including after a handled error.
    ''' </summary>
    Public Function FaltaFimDia(ByVal NumeroEmpregadoIni As Long, ByVal NumeroEmpregadoFim As Long, ByVal dtDataInicio As Date, ByVal dtDataFim As Date) As Boolean
        On Error GoTo PmdError
        Dim Sql As String
        Dim Rs_Atrasos As New DataTable
        Dim CodigoCompensar As Integer

        FaltaFimDia = True

        '*************************************************************************
        '* Tentar compensar as faltas de uma so vez                              *
        '*************************************************************************

        Sql = "SELECT" & _
              " Atrasos.AposCodigoFalta" & _
              " FROM Atrasos" & _
              " Where Atrasos.Activo<>0 And Atrasos.Periodo=3 AND Atrasos.AposCodigoFalta > 0 " & _
              " GROUP BY Atrasos.AposCodigoFalta"

        ' GROUP BY returns each distinct AposCodigoFalta of the active period-3 rules once.
        Rs_Atrasos = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(Sql)

        If Rs_Atrasos.Rows.Count > 0 Then

            ' Only the first returned code is used, even when several rules name different codes.
            CodigoCompensar = Rs_Atrasos.Rows(0).Item("AposCodigoFalta")
            Rs_Atrasos.Clear()

            Sql = "SELECT" & _
                  " Atrasos.CodigoFalta," & _
                  " Faltas.Descricao," & _
                  " Atrasos.AtrasoDe," & _
                  " Atrasos.AtrasoAte," & _
                  " Atrasos.CodigoExtra," & _
                  " Atrasos.CreditoMensal," & _
                  " Atrasos.Tipo," & _
                  " Atrasos.AposCodigoFalta," & _
                  " Atrasos.JustificacaoExtra," & _
                  " Atrasos.Periodo" & _
                  " FROM Atrasos, Faltas" & _
                  " Where Atrasos.Activo<>0 And Atrasos.Periodo=3" & _
                  " And Atrasos.CodigoFalta = " & Str(CodigoCompensar) & _
                  " AND  Faltas.CodigoFalta = Atrasos.CodigoFalta" & _
                  " ORDER BY Atrasos.Tipo, Atrasos.AtrasoDe, Atrasos.AtrasoAte"

            ' First pass: the rules for that code only, ordered by Tipo and then by the
            ' AtrasoDe/AtrasoAte bounds, applied to the employee range and the dates.
            CalcFaltaFimDia(Sql, NumeroEmpregadoIni, NumeroEmpregadoFim, dtDataInicio, dtDataFim)
        End If

        ' When the first query returned nothing, CodigoCompensar stays 0, so the next filter
        ' excludes no real code.
        Rs_Atrasos.Clear()

        '*************************************************************************
        '* Tentar compensar as faltas por ordem do codigo das faltas             *
        '*************************************************************************
        Sql = "SELECT" & _
              " Atrasos.CodigoFalta," & _
              " Faltas.Descricao," & _
              " Atrasos.AtrasoDe," & _
              " Atrasos.AtrasoAte," & _
              " Atrasos.CodigoExtra," & _
              " Atrasos.CreditoMensal," & _
              " Atrasos.Tipo," & _
              " Atrasos.AposCodigoFalta," & _
              " Atrasos.JustificacaoExtra," & _
              " Atrasos.Periodo" & _
              " FROM Atrasos, Faltas" & _
              " Where Atrasos.Activo<>0 And Atrasos.Periodo=3" & _
              " And Atrasos.CodigoFalta <> " & Str(CodigoCompensar) & _
              " And  Faltas.CodigoFalta = Atrasos.CodigoFalta" & _
              " ORDER BY Atrasos.Tipo, Atrasos.AtrasoDe, Atrasos.AtrasoAte"

        ' Second pass over every other active period-3 code, using the same ordering.
        CalcFaltaFimDia(Sql, NumeroEmpregadoIni, NumeroEmpregadoFim, dtDataInicio, dtDataFim)

        Exit Function
PmdError:
        ' These two error numbers resume at the statement after the failing one, so processing
        ' continues past them.
        If Err.Number = 3022 Or Err.Number = 3146 Then
            Resume Next
        End If
        ' Other errors are logged when no message box can be shown, otherwise displayed; unlike
        ' CompensacaoMensalAnual, nothing is rethrown.
        If Principal.MsgOk = 0 Then
            GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Format(Now) & " CalcAtrasos(). " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

    End Function

End Module
