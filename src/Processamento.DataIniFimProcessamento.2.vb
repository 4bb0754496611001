' Creates derived hour records (TipoHora 2) from hours already booked against certain absence
' codes, and works out the start and end of a processing window from the open/closed month
' periods. CriarExtraaPartirServicoExterno reads each Faltas row of type 2 or 14 that maps to an
' extra, second extra or night code. It loads the matching TipoHora 1 rows in HorasEmpregado for
' the employee and date range, and each qualifying row is written back through
' InserirHorasEmpregado. Both functions read BaseSqlCronos to choose the date delimiter in their
' SQL, and errors fall to a local handler.
Partial Module Processamento

    Public Function CriarExtraaPartirServicoExterno(ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, ByVal dtDataIni As Date, ByVal dtDataFim As Date) As Boolean

        Dim TabelaEH As New DataTable
        Dim Tab1 As New DataTable

        Dim dtHorasEmp As Date
        Dim dtHoras As Date
        Dim dtInicio As Date
        Dim CodigoExtra As Integer
        Dim CodigoExtra2 As Integer
        Dim CodigoSubNoct As Integer
        Dim CodigoFalta As Integer
        Dim Horario As Long
        Dim lNumEmp As Long
        Dim Linha As Integer
        Dim Linha1 As Integer
        Dim strHoraInicioSubTurno As String

        Dim Sql As String = ""

        ' Errors jump to TrataErro. The return value is set to True just below, before any work,
        ' so the caller also receives True after a handled error.
        On Error GoTo TrataErro

        CriarExtraaPartirServicoExterno = True

        ' Only absence codes with at least one target code are loaded. The first non-zero code in
        ' the order CodigoExtra, CodigoExtra2, CodigoSubNocturno decides the query and the branch
        ' used for that code.
        TabelaEH = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Select Faltas.CodigoFalta, Faltas.CodigoExtra, Faltas.CodigoExtra2, Faltas.CodigoSubNocturno From Faltas Where Faltas.TipoFalta In(2,14) And (Not Faltas.CodigoExtra Is Null Or Not Faltas.CodigoExtra2 Is Null Or Not Faltas.CodigoSubNocturno Is Null)")

        For Linha = 0 To TabelaEH.Rows.Count - 1

            CodigoFalta = TabelaEH.Rows(Linha).Item("CodigoFalta")
            ' A null target code becomes 0, which the later branches read as "not configured".
            If Not IsDBNull(TabelaEH.Rows(Linha).Item("CodigoExtra")) Then
                CodigoExtra = TabelaEH.Rows(Linha).Item("CodigoExtra")
            Else
                CodigoExtra = 0
            End If

            If Not IsDBNull(TabelaEH.Rows(Linha).Item("CodigoExtra2")) Then
                CodigoExtra2 = TabelaEH.Rows(Linha).Item("CodigoExtra2")
            Else
                CodigoExtra2 = 0
            End If
            If Not IsDBNull(TabelaEH.Rows(Linha).Item("CodigoSubNocturno")) Then
                CodigoSubNoct = TabelaEH.Rows(Linha).Item("CodigoSubNocturno")
            Else
                CodigoSubNoct = 0
            End If

            Dim Veraspas As String

            ' With BaseSqlCronos set, dates are quoted with a single quote, otherwise with '#' as
            ' Access/Jet date literals need. Both forms wrap the yyyy-MM-dd text used throughout.
            If BaseSqlCronos <> "" Then
                Veraspas = "'"
            Else
                Veraspas = "#"
            End If

            ' For the extra code, the inner query joins the processed-day schedule to get the
            ' period's MinimoHoras. The outer query sums each day's TipoHora 1 hours as minutes
            ' from the 1899-12-30 base. The result is one row per employee, day, interval and
            ' schedule.
            If CodigoExtra <> 0 Then
                Sql = "Select NumeroEmpregado, Data, DataInicio, DataFim, Sum(Case When not TotalHorasDia.Horas Is Null Then abs(DateDiff(minute ,'1899-12-30',TotalHorasDia.Horas)) end) As TotHoras, MinimoHoras, Horario From " & "(SELECT HorasEmpregado.TipoHora, HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, HorariosPeriodos.MinimoHoras, HorasEmpregado.Horario " & "FROM HorasEmpregado, DiasProcEmpregado, Horarios, HorariosPeriodos WHERE HorasEmpregado.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado And HorasEmpregado.Data = DiasProcEmpregado.Inicio And Horarios.Horario = DiasProcEmpregado.Horario And Horarios.Horario = HorariosPeriodos.Horario And HorariosPeriodos.TipoPeriodo=1 And " & "HorasEmpregado.NumeroEmpregado >= " & EmpregadoIni & " AND HorasEmpregado.NumeroEmpregado <= " & EmpregadoFim & " And HorasEmpregado.Data >= " & Veraspas & Format(dtDataIni, "yyyy-MM-dd") & Veraspas & " And HorasEmpregado.Data <= " & Veraspas & Format(dtDataFim, "yyyy-MM-dd") & Veraspas & " And HorasEmpregado.TipoHora=1 And HorasEmpregado.CodigoFalta = " & CodigoFalta & " " & "Group By HorasEmpregado.TipoHora, HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, HorariosPeriodos.MinimoHoras, HorasEmpregado.Horario) As TotalHorasDia " & _
                      "GROUP BY TotalHorasDia.NumeroEmpregado, TotalHorasDia.Data, TotalHorasDia.MinimoHoras, DataInicio, DataFim, Horario Order By TotalHorasDia.NumeroEmpregado, TotalHorasDia.Data, TotalHorasDia.DataInicio"
            Else
                ' The second extra and night codes read the raw TipoHora 1 rows with their Horas,
                ' one row per booked interval. The rows are ordered by employee, day and start.
                If CodigoExtra2 <> 0 Then
                    Sql = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, HorasEmpregado.Horario FROM HorasEmpregado Where HorasEmpregado.NumeroEmpregado >= " & _
                    EmpregadoIni & " AND HorasEmpregado.NumeroEmpregado <= " & EmpregadoFim & " And HorasEmpregado.Data >= " & Veraspas & Format(dtDataIni, "yyyy-MM-dd") & Veraspas & " And HorasEmpregado.Data <= " & Veraspas & Format(dtDataFim, "yyyy-MM-dd") & Veraspas & " And HorasEmpregado.TipoHora=1 And HorasEmpregado.CodigoFalta = " & CodigoFalta &
                    " Order By HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.DataInicio"
                Else
                    If CodigoSubNoct <> 0 Then
                        Sql = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, HorasEmpregado.Horario FROM HorasEmpregado Where HorasEmpregado.NumeroEmpregado >= " & _
                        EmpregadoIni & " AND HorasEmpregado.NumeroEmpregado <= " & EmpregadoFim & " And HorasEmpregado.Data >= " & Veraspas & Format(dtDataIni, "yyyy-MM-dd") & Veraspas & " And HorasEmpregado.Data <= " & Veraspas & Format(dtDataFim, "yyyy-MM-dd") & Veraspas & " And HorasEmpregado.TipoHora=1 And HorasEmpregado.CodigoFalta = " & CodigoFalta &
                        " Order By HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.DataInicio"
                    End If
                End If
            End If

            Tab1 = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(Sql)
            ' lNumEmp is reset per absence code and then follows the employee of the current row,
            ' so every lookup and insert below uses that row's employee.
            lNumEmp = 0
            For Linha1 = 0 To Tab1.Rows.Count - 1

                If lNumEmp = 0 Or lNumEmp <> Tab1.Rows(Linha1).Item("NumeroEmpregado") Then
                    lNumEmp = Tab1.Rows(Linha1).Item("NumeroEmpregado")
                End If

                ' Reads the day's TipoHora 0 hours for the same employee. Date.MinValue is the
                ' default when no row exists.
                dtHorasEmp = LordaVex.FuncoesWeb.LerCampoTabela("HorasEmpregado", "Horas", "TipoHora = 0 And NumeroEmpregado=" & lNumEmp & " And Data=" & Veraspas & Format(Tab1.Rows(Linha1).Item("Data"), "yyyy-MM-dd") & Veraspas, Date.MinValue)

                If CodigoExtra <> 0 Then
                    If Not IsDBNull(Tab1.Rows(Linha1).Item("Tothoras")) Then
                        ' TotHoras is a minute count turned back into a time on the 1899-12-30
                        ' base. For example, 600 minutes gives 10:00 on that day.
                        dtHoras = DateAdd(DateInterval.Minute, CDbl(Tab1.Rows(Linha1).Item("Tothoras")), CDate("1899-12-30"))
                        ' The summed time is combined with the day's TipoHora 0 hours using sign
                        ' 1, then with the schedule's MinimoHoras using sign -1. The result is the
                        ' amount to record as extra.
                        dtHoras = LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(dtHoras, dtHorasEmp, 1), Tab1.Rows(Linha1).Item("MinimoHoras"), -1)
                    Else
                        dtHoras = Date.MinValue
                    End If
                    ' Only a result above Date.MinValue is inserted, so days with no summed hours
                    ' or no positive remainder produce nothing. A null Horario is passed as 0.
                    If dtHoras > Date.MinValue Then

                        Horario = CLng(IIf(IsDBNull(Tab1.Rows(Linha1).Item("Horario")), 0, Tab1.Rows(Linha1).Item("Horario")))

                        InserirHorasEmpregado(lNumEmp, Tab1.Rows(Linha1).Item("Data"), Tab1.Rows(Linha1).Item("DataInicio"), Tab1.Rows(Linha1).Item("DataFim"), dtHoras, 2, CodigoExtra, 0, -1, Nothing, Nothing, Nothing, False, 0, "", False, False, Nothing, 0, False, "0", 1, Horario)
                    End If
                Else
                    ' Second extra code: the booked interval's Horas are copied as they stand into
                    ' a TipoHora 2 record under CodigoExtra2.
                    If CodigoExtra2 <> 0 Then
                        dtHoras = Tab1.Rows(Linha1).Item("Horas")
                        If dtHoras > Date.MinValue Then

                            Horario = CLng(IIf(IsDBNull(Tab1.Rows(Linha1).Item("Horario")), 0, Tab1.Rows(Linha1).Item("Horario")))

                            InserirHorasEmpregado(lNumEmp, Tab1.Rows(Linha1).Item("Data"), Tab1.Rows(Linha1).Item("DataInicio"), Tab1.Rows(Linha1).Item("DataFim"), dtHoras, 2, CodigoExtra2, 0, -1, Nothing, Nothing, Nothing, False, 0, "", False, False, Nothing, 0, False, "0", 1, Horario)
                        End If
                    Else
                        If CodigoSubNoct <> 0 Then
                            ' The employee's sub-shift start time is read as text. An empty result
                            ' sends the row to the Else branch, which copies the whole record.
                            strHoraInicioSubTurno = CStr(LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar("Select Pessoal.HoraInicioSubTurno From Pessoal Where Not Pessoal.HoraInicioSubTurno Is Null And Pessoal.NumeroEmpregado=" & lNumEmp) & "")
                            If strHoraInicioSubTurno <> "" Then
                                ' The start time is placed on the row's day. For example, with a
                                ' start of 22:00 and a row from 20:00 to 06:00 the next day,
                                ' dtInicio is 22:00 on Data. That lies inside the interval, so
                                ' only 22:00 to 06:00 is recorded.
                                dtInicio = CDate(Format(Tab1.Rows(Linha1).Item("Data"), "yyyy-MM-dd") & " " & strHoraInicioSubTurno)
                                ' A start time outside the interval, including one equal to
                                ' DataFim, produces no record for that row.
                                If dtInicio >= Tab1.Rows(Linha1).Item("DataInicio") And dtInicio < Tab1.Rows(Linha1).Item("DataFim") Then
                                    dtHoras = LordaVex.FuncoesWeb.DateTimeDif(dtInicio, Tab1.Rows(Linha1).Item("DataFim"))
                                    If dtHoras > Date.MinValue Then
                                        Horario = CLng(IIf(IsDBNull(Tab1.Rows(Linha1).Item("Horario")), 0, Tab1.Rows(Linha1).Item("Horario")))
                                        InserirHorasEmpregado(lNumEmp, Tab1.Rows(Linha1).Item("Data"), dtInicio, Tab1.Rows(Linha1).Item("DataFim"), dtHoras, 2, CodigoSubNoct, 0, -1, Nothing, Nothing, Nothing, False, 0, "", False, False, Nothing, 0, False, "0", 1, Horario)
                                    End If
                                End If
                            Else
                                ' Without a sub-shift start time, the full interval and its Horas
                                ' are recorded under the night code.
                                Horario = CLng(IIf(IsDBNull(Tab1.Rows(Linha1).Item("Horario")), 0, Tab1.Rows(Linha1).Item("Horario")))
                                InserirHorasEmpregado(lNumEmp, Tab1.Rows(Linha1).Item("Data"), Tab1.Rows(Linha1).Item("DataInicio"), Tab1.Rows(Linha1).Item("DataFim"), Tab1.Rows(Linha1).Item("Horas"), 2, CodigoSubNoct, 0, -1, Nothing, Nothing, Nothing, False, 0, "", False, False, Nothing, 0, False, "0", 1, Horario)
                            End If
                        End If
                    End If
                End If
                lNumEmp = Tab1.Rows(Linha1).Item("NumeroEmpregado")
            Next
            ' The result set is emptied before the next absence code fills Tab1 again.
            Tab1.Clear()
        Next

        TabelaEH.Clear()
        Exit Function
TrataErro:
        ' Error 3167 is ignored with no log or message.
        If Err.Number = 3167 Then
        Else
            ' With MsgOk at 0, the error is appended with a timestamp to ErrosWS.txt in the
            ' application folder. Otherwise it is shown in a message box.
            If MsgOk = 0 Then
                LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " CriarExtraaPartirServicoExterno() " & Err.Description)
            Else
                MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
            End If
        End If

    End Function

    ''' <summary>
    ''' Fills dtDataInicio and dtDataFim from the open/closed period that contains dtData. When no
    ''' period contains it, both ByRef values are returned unchanged. dtdataInicioProc is not read.
    ''' </summary>
    Public Function DataIniFimProcessamento(ByVal dtData As Date, ByRef dtDataInicio As Date, ByRef dtDataFim As Date, ByVal dtdataInicioProc As Date, ByVal dtDataFimProc As Date) As Boolean

        On Error GoTo TrataErro

        Dim TabMAF As New DataTable
        Dim HaAberturasFechos As Boolean

        DataIniFimProcessamento = True

        Dim Veraspas As String

        If BaseSqlCronos <> "" Then
            Veraspas = "'"
        Else
            Veraspas = "#"
        End If


        ' BETWEEN includes both ends, so a dtData equal to a period's first or last day matches
        ' that period. Only the first returned row is used.
        TabMAF = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT MesesAberturaFecho.DataInicio, MesesAberturaFecho.DataFim From MesesAberturaFecho WHERE " & Veraspas & Format(dtData, "yyyy-MM-dd") & Veraspas & " between MesesAberturaFecho.DataInicio And MesesAberturaFecho.DataFim")

        HaAberturasFechos = (TabMAF.Rows.Count > 0)

        If HaAberturasFechos = True Then
            If Not IsDBNull(TabMAF.Rows(0).Item("DataInicio")) Then
                dtDataInicio = CDate(TabMAF.Rows(0).Item("DataInicio"))
            Else
                ' A period with no start date falls back to dtData itself.
                dtDataInicio = dtData
            End If
            If Not IsDBNull(TabMAF.Rows(0).Item("DataFim")) Then
                ' The period end replaces the incoming dtDataFim only when it is earlier.
                ' Otherwise dtDataFimProc is used. For example, with a period ending on day 30 and
                ' an incoming end on day 31, day 30 is returned. A null period end leaves
                ' dtDataFim as it was.
                If TabMAF.Rows(0).Item("DataFim") < dtDataFim Then
                    dtDataFim = CDate(TabMAF.Rows(0).Item("DataFim"))
                Else
                    dtDataFim = dtDataFimProc
                End If
            End If
        End If

        TabMAF.Clear()

        Exit Function
' The handler does nothing, and since the result was set to True earlier, the function returns
' True even when an error occurred.
TrataErro:
    End Function

End Module
