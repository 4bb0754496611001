' Generates replacement hour records from absence hour records, and looks up the accounting period
' that contains a date. CriarExtraaPartirServicoExterno reads the absence codes of type 2 or 14
' that carry a replacement code. For each one it queries that absence's hour rows for an employee
' and date range, derives an amount per row, and writes it back through InserirHorasEmpregado
' under the replacement code. The four period functions run the same BETWEEN query on
' MesesAberturaFecho and read only the first row. Each query with a date literal takes its
' delimiter from BaseSqlCronos, and all five functions trap errors with On Error GoTo.
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.OLEDB
Partial Module Processamento
#Region "CriarExtraaPartirServicoExterno"
    Public Function CriarExtraaPartirServicoExterno(ByVal EmpregadoIni As Int64, ByVal EmpregadoFim As Int64, ByVal dtDataIni As Date, ByVal dtDataFim As Date) As Boolean
        Dim DOCSubstituicoes As New DataTable, DTHorasEmpregado As New DataTable
        Dim DtHorasdoDia As Date, HoraFimTR As Date, HoraInicioTR As Date, DthorasAFim As Date
        Dim i As Integer, x As Integer, CodigoFalta As Integer, CodigoExtra As Integer, CodigoExtra2 As Integer, CodigoSubNocturno As Integer, CodigoHorario As Int64, NumeroEmpregado As Int64
        Dim ComandoSql As String = ""
        Dim DelimitadorSql As String
        On Error GoTo Erro
        ' The result is set here and changed to False by the handler when an error stops processing.
        ' The handler also logs the error or shows it.
        CriarExtraaPartirServicoExterno = True
        ' Only absences with at least one non-null replacement code are read. When a row has
        ' several codes, the If chains below use the first non-zero one in the order CodigoExtra,
        ' CodigoExtra2, CodigoSubNocturno.
        DOCSubstituicoes = LigacaoFastOLEDB.FastExecReader("Select Faltas.CodigoFalta, Faltas.CodigoExtra, Faltas.CodigoExtra2, Faltas.CodigoSubNocturno From Faltas Where " _
                        & " Faltas.TipoFalta In(2,14) And (Not Faltas.CodigoExtra Is Null Or Not Faltas.CodigoExtra2 Is Null Or Not Faltas.CodigoSubNocturno Is Null)")
        For i = 0 To DOCSubstituicoes.Rows.Count - 1
            CodigoFalta = DOCSubstituicoes.Rows(i).Item("CodigoFalta")
            ' Null codes become 0, which is the value the If chains below test to pick or skip a
            ' branch.
            If Not IsDBNull(DOCSubstituicoes.Rows(i).Item("CodigoExtra")) Then CodigoExtra = DOCSubstituicoes.Rows(i).Item("CodigoExtra") Else CodigoExtra = 0
            If Not IsDBNull(DOCSubstituicoes.Rows(i).Item("CodigoExtra2")) Then CodigoExtra2 = DOCSubstituicoes.Rows(i).Item("CodigoExtra2") Else CodigoExtra2 = 0
            If Not IsDBNull(DOCSubstituicoes.Rows(i).Item("CodigoSubNocturno")) Then CodigoSubNocturno = DOCSubstituicoes.Rows(i).Item("CodigoSubNocturno") Else CodigoSubNocturno = 0
            ' When BaseSqlCronos is set, date literals are wrapped in single quotes; otherwise
            ' they use the # form of Access/Jet SQL.
            If BaseSqlCronos <> "" Then DelimitadorSql = "'" Else DelimitadorSql = "#"
            If CodigoExtra <> 0 Then
                ' Sums the absence minutes per employee, day and interval, joined to the day's
                ' processed schedule (DiasProcEmpregado.Inicio = Data) and to its TipoPeriodo 1
                ' row for MinimoHoras. The inner Group By also groups on Horas, so identical rows
                ' collapse into one before the outer sum. Horas holds a time on the 1899-12-30
                ' base, so DateDiff from that base gives its length in minutes.
                ComandoSql = "Select NumeroEmpregado, Data, DataInicio, DataFim, Sum(Case " _
                                & "When not TotalHorasDia.Horas Is Null Then abs(DateDiff(minute ,'1899-12-30',TotalHorasDia.Horas)) " _
                                & "end) As TotHoras, " _
                                & "MinimoHoras, Horario From " _
                                & "(SELECT HorasEmpregado.TipoHora, HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, HorariosPeriodos.MinimoHoras, HorasEmpregado.Horario " _
                                & "FROM HorasEmpregado, DiasProcEmpregado, Horarios, HorariosPeriodos " _
                                & "WHERE HorasEmpregado.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado And HorasEmpregado.Data = DiasProcEmpregado.Inicio " _
                                & "And Horarios.Horario = DiasProcEmpregado.Horario And " _
                                & "Horarios.Horario = HorariosPeriodos.Horario And " _
                                & "HorariosPeriodos.TipoPeriodo=1 And " _
                                & "HorasEmpregado.NumeroEmpregado >= " & EmpregadoIni & " " _
                                & "AND HorasEmpregado.NumeroEmpregado <= " & EmpregadoFim & " " _
                                & "And HorasEmpregado.Data >= " & DelimitadorSql & Format(dtDataIni, "yyyy-MM-dd") & DelimitadorSql & " " _
                                & "And HorasEmpregado.Data <= " & DelimitadorSql & Format(dtDataFim, "yyyy-MM-dd") & DelimitadorSql & " " _
                                & "And HorasEmpregado.TipoHora=1 And " _
                                & "HorasEmpregado.CodigoFalta = " & CodigoFalta _
                                & " Group By HorasEmpregado.TipoHora, HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.DataInicio, " _
                                & "HorasEmpregado.DataFim, HorasEmpregado.Horas, HorariosPeriodos.MinimoHoras, HorasEmpregado.Horario) As TotalHorasDia " _
                                & "GROUP BY TotalHorasDia.NumeroEmpregado, TotalHorasDia.Data, TotalHorasDia.MinimoHoras, DataInicio, DataFim, Horario " _
                                & "Order By TotalHorasDia.NumeroEmpregado, TotalHorasDia.Data, TotalHorasDia.DataInicio"
            ElseIf CodigoExtra2 <> 0 Then
                ' Returns the raw absence rows with no aggregation. The CodigoSubNocturno query
                ' below is the same text; only the later handling of Horas differs.
                ComandoSql = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, " _
                                & "HorasEmpregado.Horas, HorasEmpregado.Horario " _
                                & "FROM HorasEmpregado Where HorasEmpregado.NumeroEmpregado >= " & EmpregadoIni _
                                & " AND HorasEmpregado.NumeroEmpregado <= " & EmpregadoFim _
                                & " And HorasEmpregado.Data >= " & DelimitadorSql & Format(dtDataIni, "yyyy-MM-dd") & DelimitadorSql _
                                & " And HorasEmpregado.Data <= " & DelimitadorSql & Format(dtDataFim, "yyyy-MM-dd") & DelimitadorSql _
                                & " And HorasEmpregado.TipoHora=1 And HorasEmpregado.CodigoFalta = " & CodigoFalta _
                                & " Order By HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.DataInicio"
            ElseIf CodigoSubNocturno <> 0 Then
                ComandoSql = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, " _
                                & "HorasEmpregado.Horas, HorasEmpregado.Horario " _
                                & "FROM HorasEmpregado Where HorasEmpregado.NumeroEmpregado >= " & EmpregadoIni _
                                & " AND HorasEmpregado.NumeroEmpregado <= " & EmpregadoFim _
                                & " And HorasEmpregado.Data >= " & DelimitadorSql & Format(dtDataIni, "yyyy-MM-dd") & DelimitadorSql _
                                & " And HorasEmpregado.Data <= " & DelimitadorSql & Format(dtDataFim, "yyyy-MM-dd") & DelimitadorSql _
                                & " And HorasEmpregado.TipoHora=1 And HorasEmpregado.CodigoFalta = " & CodigoFalta _
                                & " Order By HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.DataInicio"
            End If
            DTHorasEmpregado = LigacaoFastOLEDB.FastExecReader(ComandoSql)
            NumeroEmpregado = 0
            For x = 0 To DTHorasEmpregado.Rows.Count - 1
                If NumeroEmpregado = 0 Or NumeroEmpregado <> DTHorasEmpregado.Rows(x).Item("NumeroEmpregado") Then
                    NumeroEmpregado = DTHorasEmpregado.Rows(x).Item("NumeroEmpregado")
                End If
                ' Reads the day's TipoHora 0 hours for this employee, with midnight passed as the
                ' last argument. This value is used only by the CodigoExtra branch.
                DtHorasdoDia = FuncoesWeb.LerCampoTabela("HorasEmpregado", "Horas", "TipoHora = 0 And NumeroEmpregado=" & NumeroEmpregado & " And Data=" _
                                                        & DelimitadorSql & Format(DTHorasEmpregado.Rows(x).Item("Data"), "yyyy-MM-dd") & DelimitadorSql, #12:00:00 AM#)
                If CodigoExtra <> 0 Then
                    ' Turns the summed minutes back into a time on the 1899-12-30 base, so 570
                    ' minutes gives 09:30 on that day.
                    ' A day whose absence rows have no hours sums to Null and gets no record.
                    If IsDBNull(DTHorasEmpregado.Rows(x).Item("Tothoras")) Then Continue For
                    DthorasAFim = DateAdd(DateInterval.Minute, CDbl(DTHorasEmpregado.Rows(x).Item("Tothoras")), CDate("1899-12-30"))
                    ' SomaHoras is applied with 1 to the day's TipoHora 0 hours and with -1 to the
                    ' schedule's MinimoHoras. A record is written only when the resulting time is
                    ' after midnight.
                    HoraInicioTR = FuncoesWeb.SomaHoras(FuncoesWeb.SomaHoras(DthorasAFim, DtHorasdoDia, 1), CDate(DTHorasEmpregado.Rows(x).Item("MinimoHoras")), -1)
                    If HoraInicioTR > #12:00:00 AM# Then
                        ' A Null schedule is stored as 0. All four insert calls pass the same
                        ' constants apart from the row's times and the replacement code.
                        CodigoHorario = IIf(IsDBNull(DTHorasEmpregado.Rows(x).Item("Horario")), 0, (DTHorasEmpregado.Rows(x).Item("Horario")))
                        InserirHorasEmpregado(NumeroEmpregado, DTHorasEmpregado.Rows(x).Item("Data"), DTHorasEmpregado.Rows(x).Item("DataInicio"), _
                                          DTHorasEmpregado.Rows(x).Item("DataFim"), HoraInicioTR, 2, CodigoExtra, 0, -1, #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, False, 0, "", _
                                          False, False, #12:00:00 AM#, 0, False, "0", 1, CodigoHorario)
                    End If
                ElseIf CodigoExtra2 <> 0 Then
                    ' For CodigoExtra2, the absence row's own hours are copied unchanged, and
                    ' zero-length rows are skipped.
                    HoraInicioTR = DTHorasEmpregado.Rows(x).Item("Horas")
                    If HoraInicioTR > #12:00:00 AM# Then
                        CodigoHorario = IIf(IsDBNull(DTHorasEmpregado.Rows(x).Item("Horario")), 0, (DTHorasEmpregado.Rows(x).Item("Horario")))
                        InserirHorasEmpregado(NumeroEmpregado, DTHorasEmpregado.Rows(x).Item("Data"), DTHorasEmpregado.Rows(x).Item("DataInicio"), _
                                          DTHorasEmpregado.Rows(x).Item("DataFim"), HoraInicioTR, 2, CodigoExtra2, 0, -1, #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, False, 0, "", _
                                          False, False, #12:00:00 AM#, 0, False, "0", 1, CodigoHorario)
                    End If
                ElseIf CodigoSubNocturno <> 0 Then
                    ' Appending "" turns a missing scalar into an empty string, so an employee
                    ' with no sub-shift start takes the Else branch.
                    Dim HoraInicioSubTurno As String = LigacaoFastOLEDB.FastExecScalar("Select Pessoal.HoraInicioSubTurno From Pessoal Where Not Pessoal.HoraInicioSubTurno Is Null And Pessoal.NumeroEmpregado=" & NumeroEmpregado) & ""
                    If HoraInicioSubTurno <> "" Then
                        ' Puts the sub-shift start on the row's Data date. For an interval from
                        ' 20:00 to 02:00 the next day, a start of "22:00" passes the test below. A
                        ' start of "01:00" lands on Data at 01:00, before DataInicio, so nothing
                        ' is written.
                        HoraFimTR = CDate(Format(DTHorasEmpregado.Rows(x).Item("Data"), "yyyy-MM-dd") & " " & HoraInicioSubTurno)
                        ' The start must fall inside the interval, inclusive at DataInicio and
                        ' exclusive at DataFim. Otherwise the row produces no record.
                        If HoraFimTR >= DTHorasEmpregado.Rows(x).Item("DataInicio") And HoraFimTR < DTHorasEmpregado.Rows(x).Item("DataFim") Then
                            ' DateTimeDif is given the sub-shift start and the interval end, and
                            ' the insert below also starts the new record at HoraFimTR rather than
                            ' at DataInicio.
                            HoraInicioTR = FuncoesWeb.DateTimeDif(HoraFimTR, DTHorasEmpregado.Rows(x).Item("DataFim"))
                            If HoraInicioTR > #12:00:00 AM# Then
                                CodigoHorario = IIf(IsDBNull(DTHorasEmpregado.Rows(x).Item("Horario")), 0, (DTHorasEmpregado.Rows(x).Item("Horario")))
                                InserirHorasEmpregado(NumeroEmpregado, DTHorasEmpregado.Rows(x).Item("Data"), HoraFimTR, _
                                    DTHorasEmpregado.Rows(x).Item("DataFim"), HoraInicioTR, 2, CodigoSubNocturno, 0, -1, #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, False, 0, "", _
                                    False, False, #12:00:00 AM#, 0, False, "0", 1, CodigoHorario)
                            End If
                        End If
                    Else
                        ' Without a configured sub-shift start, the whole absence interval and its
                        ' hours are copied under CodigoSubNocturno, with no check that the hours
                        ' are above midnight.
                        CodigoHorario = IIf(IsDBNull(DTHorasEmpregado.Rows(x).Item("Horario")), 0, (DTHorasEmpregado.Rows(x).Item("Horario")))
                        InserirHorasEmpregado(NumeroEmpregado, DTHorasEmpregado.Rows(x).Item("Data"), DTHorasEmpregado.Rows(x).Item("DataInicio"), _
                                      DTHorasEmpregado.Rows(x).Item("DataFim"), DTHorasEmpregado.Rows(x).Item("Horas"), 2, CodigoSubNocturno, 0, -1, #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, False, 0, "", _
                                      False, False, #12:00:00 AM#, 0, False, "0", 1, CodigoHorario)
                    End If
                End If
                NumeroEmpregado = DTHorasEmpregado.Rows(x).Item("NumeroEmpregado")
            Next
            ' Clears the per-code table before the next absence code's query refills it.
            DTHorasEmpregado.Clear()
        Next
        DOCSubstituicoes.Clear()

        Exit Function
Erro:
        ' Any error stops the remaining rows and codes. Records already inserted stay, and the
        ' caller only sees False.
        CriarExtraaPartirServicoExterno = False
        ' Errors numbered 3167 are neither logged nor shown, but the result is still False.
        If Err.Number <> 3167 Then
            ' When MsgOk is 0, the error is appended with a timestamp to ErrosWS.txt in
            ' DirectoriaAplicacao; otherwise a message box is shown.
            If MsgOk = 0 Then
                FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " CriarExtraaPartirServicoExterno() " & Err.Description)
            Else
                MsgBox("Erro imprevisto: " & Err.Description, vbCritical, "Erro")
            End If
        End If
        Return CriarExtraaPartirServicoExterno
    End Function
#End Region

#Region "Datas do processamento"
    ''' <summary>
    ''' Finds the accounting period containing dtData. BETWEEN includes both ends, and when several
    ''' periods match the first row returned is used. With no match both ByRef dates keep their
    ''' values, and any error gives a False result.
    ''' </summary>
    Public Function DataIniFimProcessamento(ByVal dtData As Date, ByRef dtDataInicio As Date, _
                                        ByRef dtDataFim As Date, ByVal dtdataInicioProc As Date, ByVal dtDataFimProc As Date) As Boolean
        On Error GoTo Erro
        Dim DOCSQL As New DataTable, DelimitadorSql As String
        DataIniFimProcessamento = True
        If BaseSqlCronos <> "" Then DelimitadorSql = "'" Else DelimitadorSql = "#"
        DOCSQL = LigacaoFastOLEDB.FastExecReader("SELECT MesesAberturaFecho.DataInicio, MesesAberturaFecho.DataFim From MesesAberturaFecho WHERE " & DelimitadorSql _
                    & Format(dtData, "yyyy-MM-dd") & DelimitadorSql & " between MesesAberturaFecho.DataInicio And MesesAberturaFecho.DataFim")
        If DOCSQL.Rows.Count > 0 Then
            If Not IsDBNull(DOCSQL.Rows(0).Item("DataInicio")) Then
                dtDataInicio = CDate(DOCSQL.Rows(0).Item("DataInicio"))
            Else
                dtDataInicio = dtData
            End If
            If Not IsDBNull(DOCSQL.Rows(0).Item("DataFim")) Then
                ' Keeps the earlier of the period end and the dtDataFim the caller passed in. With
                ' a period ending on the 25th, a caller value of the 31st becomes the 25th, while
                ' a caller value of the 20th is replaced by dtDataFimProc. A Null period end
                ' leaves dtDataFim unchanged.
                If DOCSQL.Rows(0).Item("DataFim") < dtDataFim Then
                    dtDataFim = CDate(DOCSQL.Rows(0).Item("DataFim"))
                Else
                    dtDataFim = dtDataFimProc
                End If
            End If
        End If
        DOCSQL.Clear()
        Exit Function
Erro:
        DataIniFimProcessamento = False
    End Function
    ''' <summary>
    ''' Same period lookup as DataIniFimProcessamento, except that the period's DataFim is taken as
    ''' it stands and a Null end falls back to dtDataFimProc. With no matching row, both ByRef dates
    ''' keep their values; any error returns False.
    ''' </summary>
    Public Function DataIniFimMeses(ByVal dtData As Date, ByRef dtDataInicio As Date, _
                                        ByRef dtDataFim As Date, ByVal dtdataInicioProc As Date, ByVal dtDataFimProc As Date) As Boolean
        On Error GoTo Erro
        Dim DOCSQL As New DataTable, DelimitadorSql As String
        DataIniFimMeses = True
        If BaseSqlCronos <> "" Then DelimitadorSql = "'" Else DelimitadorSql = "#"
        DOCSQL = LigacaoFastOLEDB.FastExecReader("SELECT MesesAberturaFecho.DataInicio, MesesAberturaFecho.DataFim From MesesAberturaFecho WHERE " & DelimitadorSql _
                    & Format(dtData, "yyyy-MM-dd") & DelimitadorSql & " between MesesAberturaFecho.DataInicio And MesesAberturaFecho.DataFim")
        If DOCSQL.Rows.Count > 0 Then
            If Not IsDBNull(DOCSQL.Rows(0).Item("DataInicio")) Then
                dtDataInicio = CDate(DOCSQL.Rows(0).Item("DataInicio"))
            Else
                dtDataInicio = dtData
            End If
            If Not IsDBNull(DOCSQL.Rows(0).Item("DataFim")) Then
                dtDataFim = CDate(DOCSQL.Rows(0).Item("DataFim"))
            Else
                dtDataFim = dtDataFimProc
            End If
        End If
        DOCSQL.Clear()
        Exit Function
Erro:
        DataIniFimMeses = False
    End Function
    ''' <summary>
    ''' Returns the start of the period containing dtData. With no match, the result stays midnight
    ''' with no date part, the same value as #12:00:00 AM#. A Null DataInicio returns dtData itself.
    ''' </summary>
    Public Function DataInicioProcessamento(ByVal dtData As Date) As Date
        On Error GoTo Erro
        Dim DOCSQL As New DataTable, DelimitadorSql As String
        DataInicioProcessamento = "0:00"
        If BaseSqlCronos <> "" Then DelimitadorSql = "'" Else DelimitadorSql = "#"
        DOCSQL = LigacaoFastOLEDB.FastExecReader("SELECT MesesAberturaFecho.DataInicio From MesesAberturaFecho WHERE " & DelimitadorSql _
                    & Format(dtData, "yyyy-MM-dd") & DelimitadorSql & " between MesesAberturaFecho.DataInicio And MesesAberturaFecho.DataFim")
        If DOCSQL.Rows.Count > 0 Then
            If Not IsDBNull(DOCSQL.Rows(0).Item("DataInicio")) Then
                DataInicioProcessamento = CDate(DOCSQL.Rows(0).Item("DataInicio"))
            Else
                DataInicioProcessamento = dtData
            End If
        End If
        DOCSQL.Clear()
        Exit Function
' The handler adds nothing, so an error returns whatever value the function held at that point,
' usually the midnight default.
Erro:
    End Function
    ''' <summary>
    ''' Mirror of DataInicioProcessamento for the period end: midnight when no period matches,
    ''' dtData when DataFim is Null, and the value held so far on error.
    ''' </summary>
    Public Function DataFimProcessamento(ByVal dtData As Date) As Date
        On Error GoTo Erro
        Dim DOCSQL As New DataTable, DelimitadorSql As String
        DataFimProcessamento = "0:00"
        If BaseSqlCronos <> "" Then DelimitadorSql = "'" Else DelimitadorSql = "#"
        DOCSQL = LigacaoFastOLEDB.FastExecReader("SELECT MesesAberturaFecho.DataFim From MesesAberturaFecho WHERE " & DelimitadorSql _
                    & Format(dtData, "yyyy-MM-dd") & DelimitadorSql & " between MesesAberturaFecho.DataInicio And MesesAberturaFecho.DataFim")
        If DOCSQL.Rows.Count > 0 Then
            If Not IsDBNull(DOCSQL.Rows(0).Item("DataFim")) Then
                DataFimProcessamento = CDate(DOCSQL.Rows(0).Item("DataFim"))
            Else
                DataFimProcessamento = dtData
            End If
        End If
        DOCSQL.Clear()
        Exit Function
Erro:
    End Function
#End Region
End Module
