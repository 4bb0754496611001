' Moves employees' overtime hours into a time-bank code, within a per-day cap and an annual limit
' read from EspecialidadesEscaloes. It also has two standalone functions for time limits and punch
' checks. escaloesBancoHoras first reads the bank-eligible codes. It then loads matching
' HorasEmpregado rows ordered by employee and start. For each employee and day, it either recodes
' a row whole or splits it so only the allowed part moves, adding rows through
' InserirHorasEmpregado. Durations are Date values counted from 1899-12-30, and SQL date literals
' use ' or # depending on BaseSqlCronos. Errors go to ErrosWS.txt or a message box depending on
' MsgOk.
Partial Module Processamento

    ''' <summary>
    ''' Consecutive rows with the same employee and Data form a group: the daily cap restarts and
    ''' the year-to-date total is re-read whenever either value changes. Each UPDATE and insert is
    ''' issued as it runs, with no rollback in this method, so an error partway through leaves
    ''' earlier rows already changed.
    ''' </summary>
    Public Sub escaloesBancoHoras(EmpregadoIni As Long, EmpregadoFim As Long, dtDataIni As Date, dtDataFim As Date)
        Dim tm1 As Date
        Dim dtLimiteInferiorTempoExtra As Date
        Dim TotalMes As Date
        Dim rs As New DataTable
        Dim rsUpdate2 As New DataTable
        Dim sSql As String
        Dim strExtrasSQL As String
        Dim i As Integer
        Dim DataHoraFim As Date
        Dim DataHoraFim3 As Date
        Dim intExtra As Integer
        Dim MaxExtra As Integer
        Dim Empregado As Long
        Dim ArrExtrasTrat(5, 1) As Integer
        Dim dtortExtra As Date
        Dim Data As Date
        Dim rsAux As New DataTable
        Dim dataAux As Date
        Dim limdata As Date
        Dim dtLimiteSemanal As Date
        Dim dtDataHoraFim As Date

        Dim CaracterData As String
        ' For error numbers 3022 and 3146 the handler resumes at the next statement. Any other
        ' error is reported and ends the sub, so the remaining rows are not processed.
        On Error GoTo TrataErro

        ' A non-empty BaseSqlCronos selects '-quoted date literals and the DateDiff/Case total
        ' below. Otherwise # literals and iif are used.
        If BaseSqlCronos <> "" Then
            CaracterData = "'"
        Else
            CaracterData = "#"
        End If

        tm1 = Now
        LordaVex.FuncoesWeb.RegistaAccao("WelnoLia, cálculo Banco Horas Uitlizador: (" & CStr(lngUtilizadorActual) & ") Local: " & LordaVex.FuncoesWeb.NomeComputador() & " Filtro: Emp. entre " & CStr(EmpregadoIni) & " e " & CStr(EmpregadoFim) & " Período entre " & CStr(dtDataIni) & " e " & CStr(dtDataFim))

        'Criar Array com Extras Aproveitamento BH
        sSql = "SELECT EspecialidadesEscaloes.Escalao, EspecialidadesEscaloes.CodigoBancoHoras, EspecialidadesEscaloes.CodigoSubNocturno FROM EspecialidadesEscaloes WHERE EspecialidadesEscaloes.CodigoBancoHoras > 0"
        rs = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(sSql)
        strExtrasSQL = ""
        If rs.Rows.Count <> 0 Then
            intExtra = 0
            ' The bank code is taken from the first returned row only. The query has no ORDER BY,
            ' so with several rows the choice depends on the order the database returns them in.
            MaxExtra = CInt(rs.Rows(0)("CodigoBancoHoras"))
            For i = 0 To rs.Rows.Count - 1
                ' Every eligible Escalao joins the comma list used in the main query's IN clause,
                ' whether or not it has a substitute code.
                strExtrasSQL = strExtrasSQL & IIf(strExtrasSQL = "", "", ",") & rs.Rows(i)("Escalao")

                ' Only escalões with a CodigoSubNocturno get a slot in ArrExtrasTrat, which pairs
                ' the escalão (column 0) with its substitute code (column 1). The array has six
                ' slots, indices 0 to 5.
                If Not IsDBNull(rs.Rows(i)("CodigoSubNocturno")) Then
                    ArrExtrasTrat(intExtra, 0) = CInt(rs.Rows(i)("Escalao"))
                    ArrExtrasTrat(intExtra, 1) = CInt(rs.Rows(i)("CodigoSubNocturno"))
                    intExtra = intExtra + 1
                End If
            Next i
        End If
        rs.Clear()
        ' With no bank-eligible escalão there is nothing to move, so the sub ends before writing
        ' its closing log entry.
        If strExtrasSQL = "" Then
            Exit Sub
        End If

        'Obter limites extra caso haja limites
        sSql = "SELECT EspecialidadesEscaloes.NumeroHorasEscalao, EspecialidadesEscaloes.MaximoEscalaoAno FROM EspecialidadesEscaloes WHERE EspecialidadesEscaloes.Escalao = " & CStr(MaxExtra)
        rs = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(sSql)
        If rs.Rows.Count <> 0 Then
            ' NumeroHorasEscalao is the per-day cap, read as a time. A null leaves midnight, which
            ' fails the later limdata > 1899-12-30 test for every row.
            dtortExtra = IIf(IsDBNull(rs.Rows(0)("NumeroHorasEscalao")), #12:00:00 AM#, rs.Rows(0)("NumeroHorasEscalao"))
            dtLimiteInferiorTempoExtra = "1899-12-30"
            If Not IsDBNull(rs.Rows(0)("MaximoEscalaoAno")) Then
                ' MaximoEscalaoAno hours become an offset from 1899-12-30. For example, 150 hours
                ' gives Int(150/24) = 6 days plus 150 Mod 24 = 6 hours, i.e. 1900-01-05 06:00.
                dtLimiteInferiorTempoExtra = DateAdd(DateInterval.Day, Int(rs.Rows(0)("MaximoEscalaoAno") / 24), dtLimiteInferiorTempoExtra)
                dtLimiteInferiorTempoExtra = DateAdd(DateInterval.Hour, rs.Rows(0)("MaximoEscalaoAno") Mod 24, dtLimiteInferiorTempoExtra)
            End If
        End If
        rs.Clear()


        'começa a altera a partir de 1 de janeiro do ano da data de fim 
        dataAux = DateSerial(Year(dtDataFim), 1, 1)

        'por empregado irase criar o calculo de banco de horas
        sSql = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, HorasEmpregado.CodigoExtra, HorasEmpregado.TipoHora FROM HorasEmpregado WHERE HorasEmpregado.JustificacaoExtra Is Null And HorasEmpregado.TipoHora In (2,3) And HorasEmpregado.CodigoExtra In(" & strExtrasSQL & ") AND HorasEmpregado.NumeroEmpregado >= " & EmpregadoIni & " AND HorasEmpregado.NumeroEmpregado <= " & EmpregadoFim & " AND HorasEmpregado.Data >= " & CaracterData & Format(dtDataIni, "yyyy-MM-dd") & CaracterData & " AND HorasEmpregado.Data <= " & CaracterData & Format(dtDataFim, "yyyy-MM-dd") & CaracterData & " ORDER BY HorasEmpregado.NumeroEmpregado, HorasEmpregado.DataInicio"
        ' Rows already carrying a justification, or with TipoHora other than 2 or 3, are never
        ' touched. The ordering by employee then DataInicio lets the loop spot group changes by
        ' comparing each row with the previous one.
        rs = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(sSql)
        Empregado = 0
        For i = 0 To rs.Rows.Count - 1

            ' On a new employee or Data, the remaining cap resets to the full daily cap. The time
            ' already under the bank code is re-read, from 1 January of dtDataFim's year up to
            ' dtDataFim.
            If Empregado <> rs.Rows(i)("NumeroEmpregado") Or Data <> rs.Rows(i)("Data") Then

                limdata = dtortExtra
                If BaseSqlCronos <> "" Then
                    ' Sums each row's Horas as minutes from 1899-12-30, while the other branch
                    ' sums the date values themselves.
                    sSql = "SELECT Sum(Case When not HorasEmpregado.Horas Is Null Then abs(DateDiff(minute ,'1899-12-30',HorasEmpregado.Horas)) end) As TotalAno FROM HorasEmpregado WHERE HorasEmpregado.CodigoExtra = " & CStr(MaxExtra) & " AND HorasEmpregado.NumeroEmpregado = " & rs.Rows(i)("NumeroEmpregado") & " AND HorasEmpregado.Data >= " & CaracterData & Format(dataAux, "yyyy-MM-dd") & CaracterData & " AND HorasEmpregado.Data <= " & CaracterData & Format(dtDataFim, "yyyy-MM-dd") & CaracterData
                Else
                    sSql = "SELECT Sum(iif(not HorasEmpregado.Horas Is Null ,HorasEmpregado.Horas)) As TotalAno FROM HorasEmpregado WHERE HorasEmpregado.CodigoExtra = " & CStr(MaxExtra) & " AND HorasEmpregado.NumeroEmpregado = " & rs.Rows(i)("NumeroEmpregado") & " AND HorasEmpregado.Data >= " & CaracterData & Format(dataAux, "yyyy-MM-dd") & CaracterData & " AND HorasEmpregado.Data <= " & CaracterData & Format(dtDataFim, "yyyy-MM-dd") & CaracterData
                End If
                rsAux = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(sSql)
                ' With no bank rows yet, TotalMes stays Nothing, the default Date.
                TotalMes = Nothing
                If rsAux.Rows.Count <> 0 Then
                    If Not IsDBNull(rsAux.Rows(0)("TotalAno")) Then
                        ' The minute total is added back onto 1899-12-30, so both branches give
                        ' TotalMes as an offset from that date. For example, 90 minutes becomes
                        ' 1899-12-30 01:30.
                        TotalMes = IIf(BaseSqlCronos <> "", DateAdd(DateInterval.Minute, rsAux.Rows(0)("TotalAno"), "1899-12-30"), rsAux.Rows(0)("TotalAno"))
                    End If
                End If
                rsAux.Clear()
            End If

            Empregado = rs.Rows(i)("NumeroEmpregado")
            Data = rs.Rows(i)("Data")

            ' This is recomputed for each row from the running TotalMes, so the annual room
            ' shrinks as rows within the same group move into the bank.
            dtLimiteSemanal = LordaVex.FuncoesWeb.DateTimeDif(TotalMes, dtLimiteInferiorTempoExtra)

            ' limdata keeps the smaller of the remaining daily cap and dtLimiteSemanal.
            If limdata > dtLimiteSemanal Then
                limdata = dtLimiteSemanal
            End If

            ' Once the allowance is used up, later rows of the group are left as they are. This
            ' happens when limdata is cleared to Nothing or reduced to 1899-12-30 or below.
            If limdata > "1899-12-30" Then

                'soma horas para fim aproveita horas
                intExtra = 0

                ' The search ends at index 5 when no slot matches. The checks before each
                ' substitute insert confirm a real match.
                While intExtra <= 4 And ArrExtrasTrat(intExtra, 0) <> rs.Rows(i)("CodigoExtra")
                    intExtra = intExtra + 1
                End While

                ' A row longer than the allowance is split: its final stretch of length limdata
                ' goes to the bank code and the rest keeps its code. For example, Horas 03:00,
                ' limdata 02:00 and DataFim 20:00 give DataHoraFim3 01:00 and DataHoraFim 18:00.
                ' The row then ends at 18:00 with 01:00, and a new bank row covers 18:00 to 20:00
                ' with 02:00.
                If rs.Rows(i)("Horas") > limdata Then

                    DataHoraFim3 = LordaVex.FuncoesWeb.SomaHoras(rs.Rows(i)("Horas"), limdata, -1)
                    Data = rs.Rows(i)("Data")
                    DataHoraFim = LordaVex.FuncoesWeb.SomaHoras(rs.Rows(i)("DataFim"), limdata, -1)
                    dtDataHoraFim = rs.Rows(i)("DataFim")

                    ' The row is found again by employee, TipoHora and DataInicio to the minute.
                    ' Only the HH:mm of the shortened duration is written back, on 1899-12-30.
                    rsUpdate2 = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Update HorasEmpregado Set DataFim=" & CaracterData &
                        Format(DataHoraFim, "yyyy-MM-dd HH:mm") & CaracterData & "," &
                        " Horas=" & CaracterData & "1899-12-30 " & Format(DataHoraFim3, "HH:mm") & CaracterData &
                        " WHERE HorasEmpregado.NumeroEmpregado = " & CStr(Empregado) &
                        " And HorasEmpregado.TipoHora = " & rs.Rows(i)("TipoHora") & " And HorasEmpregado.DataInicio = " & CaracterData & Format(rs.Rows(i)("DataInicio"), "yyyy-MM-dd HH:mm") & CaracterData)

                    'inserir linha com extra e fim de semana
                    InserirHorasEmpregado(Empregado, Data, DataHoraFim, dtDataHoraFim, limdata, 2, MaxExtra, 0, -1, #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, False, 0, "", False, False, #12:00:00 AM#, 0, False, "0", 0, 0)
                    'ver extra mas substitui por extra 30%
                    If ArrExtrasTrat(intExtra, 0) = rs.Rows(i)("CodigoExtra") And ArrExtrasTrat(intExtra, 1) > 0 And limdata >= "1899-12-30" Then
                        ' A type 3 row with the substitute code is added for the same banked
                        ' interval only when the row's code matched a slot with a positive
                        ' substitute.
                        InserirHorasEmpregado(Empregado, Data, DataHoraFim, dtDataHoraFim, limdata, 3, ArrExtrasTrat(intExtra, 1), 0, -1, #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, False, 0, "", False, False, #12:00:00 AM#, 0, False, "0", 0, 0)
                    Else
                    End If
                    ' The banked part raises the running total. Clearing limdata to Nothing, a
                    ' date before 1899-12-30, then uses up the allowance for the rest of this
                    ' group.
                    TotalMes = LordaVex.FuncoesWeb.SomaHoras(TotalMes, limdata, 1)
                    limdata = Nothing
                Else
                    ' A row that fits moves whole, and its Horas come off the remaining cap. For
                    ' example, a cap of 02:00 and Horas of 00:45 leave 01:15 for the group's next
                    ' row.
                    limdata = LordaVex.FuncoesWeb.SomaHoras(limdata, rs.Rows(i)("Horas"), -1)
                    If ArrExtrasTrat(intExtra, 0) = rs.Rows(i)("CodigoExtra") And ArrExtrasTrat(intExtra, 1) > 0 And limdata >= "1899-12-30" Then
                        'ver extra mas substitui por extra 30%
                        InserirHorasEmpregado(Empregado, Data, rs.Rows(i)("DataInicio"), rs.Rows(i)("DataFim"), rs.Rows(i)("Horas"), 3, ArrExtrasTrat(intExtra, 1), 0, -1, #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, False, 0, "", False, False, #12:00:00 AM#, 0, False, "0", 0, 0)
                    Else

                    End If
                    ' When the whole row moves, its code is rewritten to the bank code in place
                    ' rather than a new type 2 row being inserted.
                    rsUpdate2 = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Update HorasEmpregado Set CodigoExtra=" & MaxExtra & " WHERE HorasEmpregado.NumeroEmpregado = " & CStr(Empregado) &
                        " And HorasEmpregado.TipoHora = " & rs.Rows(i)("TipoHora") & " And HorasEmpregado.DataInicio = " & CaracterData &
                        Format(rs.Rows(i)("DataInicio"), "yyyy-MM-dd HH:mm") & CaracterData)
                    TotalMes = LordaVex.FuncoesWeb.SomaHoras(TotalMes, rs.Rows(i)("Horas"), 1)
                End If
            End If
        Next i
        ' The elapsed seconds are shown as a time of day through TimeSerial.
        LordaVex.FuncoesWeb.RegistaAccao("WelnoLia, fim cálculo Banco Horas,  duração = " & TimeSerial(0, 0, DateDiff(DateInterval.Second, tm1, Now)))
        Return
TrataErro:
        ' Resume Next continues after the failing statement, so a failed update or insert for one
        ' row does not stop the loop.
        If Err.Number = 3022 Or Err.Number = 3146 Then
            Resume Next
        End If
        ' MsgOk = 0 writes the error to ErrosWS.txt in DirectoriaAplicacao; any other value shows
        ' a message box.
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " EscaloesBancoHoras() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Sub

    ''' <summary>
    ''' Devolve o limite inferior de tempo extra definido para o código extra indicado
    ''' </summary>
    Function LimiteInferiorTempoExtra_Codigo(intCodigoExtra As Integer, dtLimiteInferiorTempoExtra As Date, ArrExtras2 As Object) As Date
        On Error GoTo TrataErro
        Dim i As Integer
        LimiteInferiorTempoExtra_Codigo = dtLimiteInferiorTempoExtra
        For i = 0 To UBound(ArrExtras2)
            If ArrExtras2(i).CodigoExtra = intCodigoExtra And ArrExtras2(i).dtLimiteInferiorTempoExtra > "1899-12-30" Then
                ' Going through Format with "HH:mm" keeps only hours and minutes, so whole days in
                ' the limit are dropped. For example, 1900-01-05 06:00 comes back as 06:00.
                LimiteInferiorTempoExtra_Codigo = Format(ArrExtras2(i).dtLimiteInferiorTempoExtra, "HH:mm")
                Exit Function
            End If
        Next i
        Exit Function
' On error the function still returns the value last assigned, normally the passed-in limit.
TrataErro:
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " LimiteInferiorTempoExtra_Codigo() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Exit Function
    End Function

    Public Function TrabalhouEntre(ByVal lngNumeroEmpregado As Long,
                            ByVal DataHoraIni As Date,
                            ByVal DataHoraFim As Date) As Boolean
        ' Devolve VERDADEIRO se o empregado tiver trabalhado entre as duas datas
        ' como trabalhar em todas as especialidades exceptuando as horas extra
        Dim rs As New DataTable
        Dim sSql As String
        Dim CaracterData As String
        Dim rsAVerTrab As New DataTable
        On Error GoTo TrataErro

        TrabalhouEntre = False

        If BaseSqlCronos <> "" Then
            CaracterData = "'"
        Else
            CaracterData = "#"
        End If

        ' Se data inicio for nula, não devia ser passada...
        If Not DataHoraIni = #12:00:00 AM# And Not DataHoraFim = #12:00:00 AM# Then

            ' The day before DataHoraIni is the Ponto.Data searched, so punches filed under the
            ' previous day are the ones that count.
            DataHoraIni = DateAdd(DateInterval.Day, -1, DataHoraIni)

            ' A match needs a non-annulled Ponto row for that day whose DataHoraHorario is at or
            ' after DataHoraFim. There is no upper bound, and DataHoraIni's time of day is not
            ' used.
            sSql = " SELECT Ponto.NumeroEmpregado, Ponto.DataHoraHorario" &
                    " FROM Ponto" &
                    " WHERE Ponto.Anulado <> -1 and Ponto.NumeroEmpregado = " & Str(lngNumeroEmpregado) &
                        " And Ponto.Data = " & CaracterData & Format$(DataHoraIni, "yyyy-MM-dd") & CaracterData &
                        " And Ponto.DataHoraHorario >= " & CaracterData & Format$(DataHoraFim, "yyyy-MM-dd HH:mm:ss") & CaracterData

            rsAVerTrab = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(sSql)

            If rsAVerTrab.Rows.Count <> 0 Then
                TrabalhouEntre = True
            End If
            rsAVerTrab.Clear()
        End If
        Exit Function
TrataErro:
        ' Error 3167 is ignored silently. In every error case the function returns the value
        ' already set, which is False unless a row had been found.
        If Err.Number = 3167 Then
            'O registo já foi apagado
        Else
            If MsgOk = 0 Then
                LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " TrabalhouEntre() " & Err.Description)
            Else
                MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
            End If
        End If
        Exit Function
    End Function
End Module
