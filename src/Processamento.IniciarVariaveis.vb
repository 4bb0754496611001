' Resets the per-day working arrays and scalar state of a time-keeping calculation, and checks
' whether an employee's absence is covered by a justified-absence record. IniArr clears a
' caller-supplied day table along with the module-level faltas, extras, efectivo and lunch-time
' arrays, all by the same row index. IniArrTempoAlmoco clears only the caller table and the lunch
' array, and InistrArr blanks two columns of ten rows. IniciarVariaveis puts a set of ByRef flags,
' counters and previous-value trackers back to their start values. temFaltaJustificada queries
' HorasEmpregado and walks the rows in DataInicio order. Every routine with a handler reports
' errors to a log file or a message box, depending on MsgOk.
Partial Module Processamento

    ''' <summary>
    ''' TotalDia is typed Object, so the indexing is late-bound. Rows 0 to Indice are cleared in
    ''' every array. Only TotalDia's bound limits the loop, so an index outside a module array jumps
    ''' to TrataErro. Rows already cleared stay cleared, and the later rows keep their old values.
    ''' </summary>
    Public Sub IniArr(ByVal TotalDia As Object, ByVal Indice As Integer, ByVal IniciarPos8 As Boolean)

        On Error GoTo TrataErro

        ' Only the first dimension of TotalDia is checked. Example: with UBound 30 and Indice 40,
        ' the loop runs from 0 to 30.
        If Indice > UBound(TotalDia, 1) Then

            Indice = UBound(TotalDia, 1)

        End If

        For i As Integer = 0 To Indice

            ' Every column gets the Date value for midnight on Date's default day, whatever the
            ' comment says the column holds. temFaltaJustificada treats this same value as having
            ' no start.
            TotalDia(i, 0) = #12:00:00 AM# ' Horas
            TotalDia(i, 1) = #12:00:00 AM# ' Minutos
            TotalDia(i, 2) = #12:00:00 AM# ' DataInicio
            TotalDia(i, 3) = #12:00:00 AM#
            TotalDia(i, 4) = #12:00:00 AM#  'Entrada/Saida
            TotalDia(i, 5) = #12:00:00 AM#  'Tipo Hora
            TotalDia(i, 6) = #12:00:00 AM#  'marcacao intervalo
            TotalDia(i, 7) = #12:00:00 AM#  'codigo intervalo
            ' Column 8 is written only when IniciarPos8 is True, so a caller can keep its value
            ' across a reset.
            If IniciarPos8 = True Then
                TotalDia(i, 8) = #12:00:00 AM# ' DataFim
            End If

            ' Array de faltas
            intTotaldiaFaltas(i, 0) = 0 ' Horas
            intTotaldiaFaltas(i, 1) = 0 ' Minutos
            intTotaldiaFaltas(i, 2) = 0 ' DataInicio
            intTotaldiaFaltas(i, 3) = 0 ' DataFim
            intTotaldiaFaltas(i, 4) = 0 ' Entrada/Saida
            intTotaldiaFaltas(i, 5) = 0 ' Tipo Hora
            intTotaldiaFaltas(i, 6) = 0 ' Intervalo da almoco, marcacao
            intTotaldiaFaltas(i, 7) = 0 ' Intervalo da almoco, horas

            ' Columns 9 and 10 of the faltas and extras arrays are cleared on every call; only
            ' column 8 depends on the flag.
            If IniciarPos8 = True Then
                intTotaldiaFaltas(i, 8) = 0 ' Totais 551
            End If

            intTotaldiaFaltas(i, 9) = 0 ' Hora entrada
            intTotaldiaFaltas(i, 10) = 0 ' Hora saida

            ' Array de extras
            intTotaldiaextras(i, 0) = 0 ' Horas
            intTotaldiaextras(i, 1) = 0 ' Minutos
            intTotaldiaextras(i, 2) = 0 ' DataInicio
            intTotaldiaextras(i, 3) = 0 ' DataFim
            intTotaldiaextras(i, 4) = 0 ' Entrada/Saida
            intTotaldiaextras(i, 5) = 0 ' Tipo Hora
            intTotaldiaextras(i, 6) = 0 ' Intervalo da almoco, marcacao
            intTotaldiaextras(i, 7) = 0 ' Intervalo da almoco, horas

            If IniciarPos8 = True Then
                intTotaldiaextras(i, 8) = 0 ' Totais 551
            End If

            intTotaldiaextras(i, 9) = 0 ' Hora entrada
            intTotaldiaextras(i, 10) = 0 ' Hora saida

            ' Array de Horas Efectivo
            intTotaldiaEfectivo(i, 0) = 0 ' Horas
            intTotaldiaEfectivo(i, 1) = 0 ' Minutos
            intTotaldiaEfectivo(i, 2) = 0 ' DataInicio
            intTotaldiaEfectivo(i, 3) = 0 ' DataFim
            intTotaldiaEfectivo(i, 4) = 0 ' Entrada/Saida
            intTotaldiaEfectivo(i, 5) = 0 ' Tipo Hora
            intTotaldiaEfectivo(i, 6) = 0 ' Intervalo da almoco, marcacao
            intTotaldiaEfectivo(i, 7) = 0 ' Intervalo da almoco, horas
            ' In this array column 8 is zeroed whatever IniciarPos8 is, so the conditional write
            ' below only repeats the same zero.
            intTotaldiaEfectivo(i, 8) = 0 ' Tempo almoco
            intTotaldiaEfectivo(i, 9) = 0 ' Hora entrada
            intTotaldiaEfectivo(i, 10) = 0 ' Hora saida

            If IniciarPos8 = True Then
                intTotaldiaEfectivo(i, 8) = 0
            End If

            ' Array Tempo Almoco
            intArrTempoAlmoco(i, 0) = 0          ' Horas
            intArrTempoAlmoco(i, 1) = 0          ' Minutos
            intArrTempoAlmoco(i, 2) = 0          ' DataInicio
            intArrTempoAlmoco(i, 3) = 0          ' DataFim
            intArrTempoAlmoco(i, 4) = 0          ' Entrada/Saida
            intArrTempoAlmoco(i, 5) = 0          ' Tipo Hora
            intArrTempoAlmoco(i, 6) = 0          ' Intervalo da almoco, marcacao
            intArrTempoAlmoco(i, 7) = 0          ' Intervalo da almoco, horas

            ' The lunch array is cleared only up to column 8, and column 8 only with the flag; no
            ' columns 9 or 10 are touched.
            If IniciarPos8 = True Then
                intArrTempoAlmoco(i, 8) = 0          ' Totais 551
            End If
        Next

        ' Keeps the normal path from falling into the handler.
        Exit Sub

TrataErro:

        ' When MsgOk is 0, a line with the time, the routine name and the error text is appended
        ' to ErrosWS.txt under DirectoriaAplicacao. Any other value shows a message box instead.
        ' The handler has no Resume, so the sub returns after reporting.
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " IniArr() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

    End Sub

    ''' <summary>
    ''' Same clearing as IniArr, limited to TotalDia and the lunch array. Indice is not clamped
    ''' here, so a value past TotalDia's bound ends in the handler after the existing rows are
    ''' cleared.
    ''' </summary>
    Public Sub IniArrTempoAlmoco(ByVal TotalDia As Object, ByVal Indice As Integer, ByVal IniciarPos8 As Boolean)

        On Error GoTo TrataErro

        For i As Integer = 0 To Indice

            TotalDia(i, 0) = #12:00:00 AM# ' Horas
            TotalDia(i, 1) = #12:00:00 AM# ' Minutos
            TotalDia(i, 2) = #12:00:00 AM# ' DataInicio
            TotalDia(i, 3) = #12:00:00 AM#
            TotalDia(i, 4) = #12:00:00 AM#  'Entrada/Saida
            TotalDia(i, 5) = #12:00:00 AM#  'Tipo Hora
            TotalDia(i, 6) = #12:00:00 AM#  'marcacao intervalo
            TotalDia(i, 7) = #12:00:00 AM#  'codigo intervalo
            If IniciarPos8 = True Then
                TotalDia(i, 8) = #12:00:00 AM# ' DataFim
            End If

            ' Array Tempo Almoco
            intArrTempoAlmoco(i, 0) = 0          ' Horas
            intArrTempoAlmoco(i, 1) = 0          ' Minutos
            intArrTempoAlmoco(i, 2) = 0          ' DataInicio
            intArrTempoAlmoco(i, 3) = 0          ' DataFim
            intArrTempoAlmoco(i, 4) = 0          ' Entrada/Saida
            intArrTempoAlmoco(i, 5) = 0          ' Tipo Hora
            intArrTempoAlmoco(i, 6) = 0          ' Intervalo da almoco, marcacao
            intArrTempoAlmoco(i, 7) = 0          ' Intervalo da almoco, horas

            If IniciarPos8 = True Then
                intArrTempoAlmoco(i, 8) = 0          ' Totais 551
            End If
        Next

        Exit Sub

TrataErro:

        ' Same reporting choice on MsgOk as in IniArr.
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " IniArrTempoAlmoco() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

    End Sub

    ''' <summary>
    ''' The Indice argument is overwritten with 0 before use, and it is ByVal. Rows 0 to 9 are
    ''' therefore always the ones blanked, and the caller's value never changes. A table with fewer
    ''' than ten rows reaches the handler after its last row.
    ''' </summary>
    Public Sub InistrArr(ByVal TotalDia As Object, ByVal Indice As Integer)

        On Error GoTo TrataErro
        Indice = 0

        Do While Indice < 10

            TotalDia(Indice, 0) = "" ' Horas
            TotalDia(Indice, 1) = "" ' Minutos

            Indice = Indice + 1
        Loop

        Exit Sub

TrataErro:

        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " InistrArr() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

    End Sub

    ''' <summary>
    ''' Every parameter is ByRef, so the caller's own variables are reset. The routine has no error
    ''' handler.
    ''' </summary>
    Public Sub IniciarVariaveis(ByRef Trabalho As Boolean, _
                                ByRef aTrabalhar As Boolean, _
                                ByRef temExtras As Boolean, _
                                ByRef temSubsidio As Boolean, _
                                ByRef TrabalhoExtra As Boolean, _
                                ByRef varCodigoExtra As Integer, _
                                ByRef intCodigoSubsidio As Integer, _
                                ByRef FaltouTodoDia As Boolean, _
                                ByRef HoraAnt As Date, _
                                ByRef indiceFaltas As Integer, _
                                ByRef indiceEfectivo As Integer, _
                                ByRef indiceExtras As Integer, _
                                ByRef TipoHorasAnt As Integer, _
                                ByRef TipoAnt As String, _
                                ByRef EntSaidaAnt As Integer, _
                                ByRef varMinimoHoras As Date, _
                                ByRef intFuncao As Integer)

        Trabalho = False
        aTrabalhar = False
        temExtras = False
        temSubsidio = False
        TrabalhoExtra = False
        varCodigoExtra = 0
        intCodigoSubsidio = 0
        ' This is the only flag that starts as True.
        FaltouTodoDia = True
        HoraAnt = #12:00:00 AM#
        indiceFaltas = 0
        indiceEfectivo = 0
        indiceExtras = 0
        TipoHorasAnt = 0
        TipoAnt = ""
        ' It starts at 3, not at 0 like the other integer trackers.
        EntSaidaAnt = 3
        varMinimoHoras = #12:00:00 AM#
        intFuncao = 0

    End Sub

    ''' <summary>
    ''' The parameters are ByVal. The loop below changes DataHoraIni and HorasFalta only as local
    ''' working copies. On error, the function returns whatever value it held when the error
    ''' occurred.
    ''' </summary>
    Public Function temFaltaJustificada(ByVal lngNumeroEmpregado As Long, ByVal DataHoraIni As Date, ByVal HorasFalta As Date) As Boolean
        Dim rsRegistoEmp As New DataTable

        On Error GoTo TrataErro

        Dim i As Integer
        Dim StrSql As String
        Dim char_Renamed As String

        ' Inicializar false
        temFaltaJustificada = False

        ' A start equal to the default midnight, as written by IniArr, returns False without
        ' querying.
        If DataHoraIni = #12:00:00 AM# Then
            Exit Function
        End If

        ' A non-empty BaseSqlCronos selects single-quoted date literals. Otherwise the # delimiter
        ' used by Jet/Access date literals is used.
        If BaseSqlCronos <> "" Then
            char_Renamed = "'"
        Else
            char_Renamed = "#"
        End If

        ' Any start within hour 0, such as 00:30, takes the whole-day query. That query matches
        ' rows whose Data is that day, or whose DataInicio–DataFim span includes the day. Other
        ' starts, such as 08:15, must fall inside the span to the minute.
        If Hour(DataHoraIni) = 0 Then
            StrSql = "SELECT HorasEmpregado.Numeroempregado, HorasEmpregado.Data, HorasEmpregado.DataInicio,"
            StrSql = StrSql & " HorasEmpregado.DataFim, HorasEmpregado.Horas, HorasEmpregado.TipoHora "
            StrSql = StrSql & " FROM HorasEmpregado "
            ' Only rows with TipoHora = 1 and a non-null CodigoFalta for this employee are read.
            ' The values are concatenated into the SQL text.
            StrSql = StrSql & " WHERE HorasEmpregado.TipoHora = 1 And Not HorasEmpregado.CodigoFalta is null And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & _
                    " And (HorasEmpregado.Data=" & char_Renamed & Microsoft.VisualBasic.Format(DataHoraIni, "yyyy-MM-dd") & char_Renamed & _
                    " Or " & char_Renamed & Microsoft.VisualBasic.Format(DataHoraIni, "yyyy-MM-dd") & char_Renamed & " Between HorasEmpregado.DataInicio AND HorasEmpregado.DataFim)"
            StrSql = StrSql & " ORDER BY HorasEmpregado.DataInicio"
        Else
            StrSql = "SELECT HorasEmpregado.Numeroempregado, HorasEmpregado.Data, HorasEmpregado.DataInicio,"
            StrSql = StrSql & " HorasEmpregado.DataFim, HorasEmpregado.Horas, HorasEmpregado.TipoHora "
            StrSql = StrSql & " FROM HorasEmpregado "
            StrSql = StrSql & " WHERE HorasEmpregado.TipoHora = 1 And Not HorasEmpregado.CodigoFalta is null And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & _
                  " AND " & char_Renamed & Microsoft.VisualBasic.Format(DataHoraIni, "yyyy-MM-dd HH:mm") & char_Renamed & " Between HorasEmpregado.DataInicio "
            StrSql = StrSql & " AND HorasEmpregado.DataFim"
            StrSql = StrSql & " ORDER BY HorasEmpregado.DataInicio"
        End If

        ' When no rows come back, the loop does not run and the result stays False.
        rsRegistoEmp = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(StrSql)

        ' Inicializar false
        temFaltaJustificada = False

        ' Rows are checked in DataInicio order until one of them covers the date. A shorter row
        ' sets True and leaves the rest of the period to the rows after it, which can set False.
        For i = 0 To rsRegistoEmp.Rows.Count - 1

            ' DateDiff by day counts the calendar-day boundaries crossed. A row from 22:00 to
            ' 06:00 the next day gives 1 and justifies the absence at once, even though it spans
            ' only eight hours.
            If DateDiff(DateInterval.Day, CDate(rsRegistoEmp.Rows(i).Item("DataInicio")), CDate(rsRegistoEmp.Rows(i).Item("DataFim"))) >= 1 Then
                temFaltaJustificada = True
                Exit For
            Else
                ' The times are compared as zero-padded 24-hour "HH:mm" strings, which sort like
                ' times: "02:00" < "03:30" means the row covers less than the absence. The day
                ' test compares only the day of the month of Data with that of the start or of
                ' DataFim.
                If Microsoft.VisualBasic.Format(rsRegistoEmp.Rows(i).Item("Horas"), "HH:mm") < Microsoft.VisualBasic.Format(HorasFalta, "HH:mm") _
                        And (DatePart(DateInterval.Day, CDate(rsRegistoEmp.Rows(i).Item("Data"))) = DatePart(DateInterval.Day, DataHoraIni) _
                             Or DatePart(DateInterval.Day, CDate(rsRegistoEmp.Rows(i).Item("Data"))) = DatePart(DateInterval.Day, CDate(rsRegistoEmp.Rows(i).Item("DataFim")))) Then

                    ' On a partial cover, the start is recomputed from the row's DataInicio and
                    ' Horas, and the remaining absence from HorasFalta and Horas. Later rows are
                    ' tested against these new values, because the loop continues.
                    DataHoraIni = LordaVex.FuncoesWeb.SomaDataHora(CDate(rsRegistoEmp.Rows(i).Item("DataInicio")), CDate(rsRegistoEmp.Rows(i).Item("Horas")), 1)
                    HorasFalta = LordaVex.FuncoesWeb.SomaHoras(HorasFalta, CDate(rsRegistoEmp.Rows(i).Item("Horas")), -1)
                    temFaltaJustificada = True
                Else
                    ' A row starting at exactly the absence's start minute justifies it, and the
                    ' loop stops.
                    If Microsoft.VisualBasic.Format(DataHoraIni, "yyyy-MM-dd HH:mm") = Microsoft.VisualBasic.Format(rsRegistoEmp.Rows(i).Item("DataInicio"), "yyyy-MM-dd HH:mm") Then
                        temFaltaJustificada = True
                        Exit For
                    Else
                        ' These "yyyy-MM-dd HH:mm" strings sort chronologically. If the start plus
                        ' the remaining absence does not pass the row's DataFim, the absence lies
                        ' within the row, so the result is True and the loop stops.
                        If Not Microsoft.VisualBasic.Format(LordaVex.FuncoesWeb.SomaDataHora(DataHoraIni, HorasFalta, 1), "yyyy-MM-dd HH:mm") > Microsoft.VisualBasic.Format(rsRegistoEmp.Rows(i).Item("DataFim"), "yyyy-MM-dd HH:mm") Then
                            HorasFalta = LordaVex.FuncoesWeb.SomaHoras(HorasFalta, CDate(rsRegistoEmp.Rows(i).Item("Horas")), -1)
                            temFaltaJustificada = True
                            Exit For
                        Else
                            ' This can turn the True of an earlier, shorter row back to False.
                            temFaltaJustificada = False
                        End If
                    End If
                End If
            End If
        Next i

        ' The rows are cleared only on the normal path; the error path skips this call.
        rsRegistoEmp.Clear()

' The handler resumes here, so the function returns after logging instead of propagating the
' error.
Sair:
        Exit Function

TrataErro:

        ' Same reporting choice on MsgOk as the other routines in this module.
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " TemFaltaJustificada() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

        Resume Sair
    End Function

End Module
