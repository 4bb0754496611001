' Compensates an employee's absence time against unjustified, unvalidated extra-hour rows
' (TipoHora 2) in HorasEmpregado, for one day or across a date range, and checks or rounds those
' rows. CompensacaoDiaria and CompensacaoMensal both walk candidate extras in
' EspecialidadesEscaloes.OrdemCompensacao order and stamp each used row with the absence code and
' JustificacaoExtra. A partly used row is split into a consumed part and a newly inserted
' remainder. temExtraConfirmada reads back extras that already carry a JustificacaoExtra, and
' arredondarextras hands each employee/day pair to ArredondaHorasEmpregado. All of them send SQL
' text through LigacaoFastOLEDB, pick literal delimiters from BaseSqlCronos, and report errors to
' ErrosWS.txt or a message box depending on MsgOk.
Imports WelnoLia.LordaVex.FuncoesWeb
Imports WelnoLia.LordaVex.DAL.OLEDB

Partial Module Processamento

    ''' <summary>
    ''' Returns True when the employee has a justified extra row (TipoHora 2 with JustificacaoExtra
    ''' set) on the day of dtDataHoraIni whose Horas is at least dtHoras; no such row gives False.
    ''' </summary>
    Function temExtraConfirmada(ByVal lngNumeroEmpregado As Long, ByVal dtDataHoraIni As DateTime, ByVal dtHoras As DateTime) As Boolean

        Dim RsPedidos As New DataTable
        Dim db As String
        Dim strSql As String
        Dim boolExisteHora As Boolean

        On Error GoTo TrataErro

        ' Literals are wrapped in single quotes when BaseSqlCronos is set and in # delimiters
        ' otherwise; the same switch is repeated in every method here, so a query must keep using
        ' db around dates to work on both kinds of base.
        If BaseSqlCronos <> "" Then
            db = "'"
        Else
            db = "#"
        End If

        strSql = "SELECT HorasEmpregado.Numeroempregado, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, " & _
                "HorasEmpregado.Horas, HorasEmpregado.TipoHora " & _
                " FROM HorasEmpregado " & _
                " WHERE HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & _
                " AND HorasEmpregado.Data = " & db & Format(dtDataHoraIni, "yyyy-MM-dd") & db & _
                " And HorasEmpregado.TipoHora = 2" & _
                " And not HorasEmpregado.JustificacaoExtra Is Null"

        ' The query has no ORDER BY, so when several justified extras exist on the day, which one
        ' is row 0 is left to the database.
        RsPedidos = LigacaoFastOLEDB.FastExecReader(strSql)

        If RsPedidos.Rows.Count <> 0 Then
            ' Both sides are formatted as zero-padded 24-hour HH:mm text, so the string comparison
            ' orders like times, e.g. "09:30" >= "08:45" is True; the date parts are ignored.
            If Format(RsPedidos.Rows(0).Item("Horas"), "HH:mm") >= Format(dtHoras, "HH:mm") Then
                boolExisteHora = True
            Else
                boolExisteHora = False
            End If

        Else
            boolExisteHora = False
        End If

        RsPedidos.Clear()
        temExtraConfirmada = boolExisteHora

        Exit Function
' Reached on any runtime error; the result is whatever boolExisteHora held, so an error before it
' was set returns False.
TrataErro:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " TemExtra() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

        temExtraConfirmada = boolExisteHora

    End Function

    ''' <summary>
    ''' Uses one day's unjustified, unvalidated extras to cover dtHorasFalta, in OrdemCompensacao
    ''' order and then latest DataInicio first. Each visited extra is stamped with intCodigoFalta
    ''' and intJustificacaoExtra. A row with time left over is cut at the point where the shortfall
    ''' is covered, and the remainder is inserted as a new extra row.
    ''' </summary>
    Sub CompensacaoDiaria(ByVal lngNumeroEmpregado As Long, ByVal dtHorasFalta As DateTime, ByVal intCodigoFalta As Integer, ByVal dtData As Date, ByVal intJustificacaoExtra As Integer, ByVal CodigoExtraCompensacao As Integer)
        On Error GoTo TrataErro

        Dim RsHoras As New DataTable
        Dim RsUpdate As New DataTable
        Dim intContador As Integer

        Dim datArray(1, 2) As DateTime
        Dim strSQL As String
        Dim db As String
        Dim dtHorasExtra As DateTime

        If BaseSqlCronos <> "" Then
            db = "'"
        Else
            db = "#"
        End If

        ' A CodigoExtraCompensacao of 0 or less drops the CodigoExtra filter. Because of the inner
        ' join, an extra whose CodigoExtra has no Escalao in EspecialidadesEscaloes is never
        ' picked.
        strSQL = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, " & _
                    "HorasEmpregado.CodigoExtra, HorasEmpregado.TipoHora, HorasEmpregado.JustificacaoExtra, " & _
                    "HorasEmpregado.CodigoFalta " & _
                    "FROM HorasEmpregado INNER JOIN EspecialidadesEscaloes ON HorasEmpregado.CodigoExtra = EspecialidadesEscaloes.Escalao " & _
            "WHERE HorasEmpregado.TipoHora = 2 " & _
                    "AND HorasEmpregado.JustificacaoExtra Is Null And (HorasEmpregado.Validado =0 Or HorasEmpregado.Validado Is Null) AND HorasEmpregado.NumeroEmpregado = " & Str(lngNumeroEmpregado) & _
                " And HorasEmpregado.Data = " & db & Format(dtData, "yyyy-MM-dd") & db & _
                IIf(CodigoExtraCompensacao > 0, " And HorasEmpregado.CodigoExtra=" & CodigoExtraCompensacao, "") & _
                " ORDER BY EspecialidadesEscaloes.OrdemCompensacao, HorasEmpregado.DataInicio DESC"

        RsHoras = LigacaoFastOLEDB.FastExecReader(strSQL)

        For intContador = 0 To RsHoras.Rows.Count - 1
            ' Every row is visited, but once dtHorasFalta reaches 00:00 the remaining rows are
            ' left untouched.
            If dtHorasFalta > CDate("00:00") Then
                'Calcula horas extras para compensar atrasos
                If dtHorasExtra < CDate("00:00") Then
                    ' dtHorasExtra is the time this row keeps after the shortfall. A result above
                    ' 00:00 takes the split branch below, and anything else takes the whole-row
                    ' branch.
                    dtHorasExtra = SomaHoras(CDate(RsHoras.Rows(intContador).Item("Horas")), CDate(Format(dtHorasExtra, "HH:mm")), -1)
                Else
                    dtHorasExtra = SomaHoras(CDate(RsHoras.Rows(intContador).Item("Horas")), CDate(Format(dtHorasFalta, "HH:mm")), -1)
                End If

                ' Se as horas são extras, verifica periodo de descanso e insere horas
                If dtHorasExtra > CDate("00:00") Then
                    ' Split point is DataInicio plus the shortfall. For example, a 18:00-20:00
                    ' extra of 02:00 against a 01:30 shortfall leaves 00:30, splits at 19:30, and
                    ' inserts a 19:30-20:00 row of 00:30 carrying the same CodigoExtra.
                    datArray(1, 1) = SomaHoras(CDate(RsHoras.Rows(intContador).Item("DataInicio")), CDate(Format(dtHorasFalta, "HH:mm")), 1)
                    datArray(1, 2) = CDate(RsHoras.Rows(intContador).Item("DataFim"))
                    'Insere horas para compensar atrasos
                    InserirHorasEmpregado(RsHoras.Rows(intContador).Item("NumeroEmpregado"), dtData, datArray(1, 1), datArray(1, 2), dtHorasExtra, 2, RsHoras.Rows(intContador).Item("CodigoExtra"), intCodigoFalta, -1, CDate("00:00"), CDate("00:00"), CDate("00:00"), False, 0, "", False, False, CDate("00:00"), 0, False, "0", 0, 0L)
                    ' Zeroing the shortfall stops compensation on any later row.
                    dtHorasFalta = CDate("00:00")
                Else
                    ' Fully used extra keeps its own end.
                    datArray(1, 1) = CDate(RsHoras.Rows(intContador).Item("DataFim"))
                    ' The whole row is used up, so the new DataFim equals the old one and the
                    ' shortfall shrinks by this row's Horas before the next row is tried.
                    dtHorasFalta = DateTimeDif(CDate(RsHoras.Rows(intContador).Item("Horas")), dtHorasFalta)
                End If

                'Actualiza horas de forma a ficarem electrões, o resto fica para a próxima
                strSQL = "Update HorasEmpregado Set DataFim='" & Format(datArray(1, 1), "yyyy-MM-dd HH:mm") & "', " & _
                         "Horas='1899-12-30 " & DateTimeDif(dtHorasExtra, CDate(RsHoras.Rows(intContador).Item("Horas"))) & _
                         "', CodigoFalta=" & intCodigoFalta & _
                         ", JustificacaoExtra=" & intJustificacaoExtra & _
                         " WHERE HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & _
                         " And HorasEmpregado.TipoHora = 2" & _
                         " And HorasEmpregado.DataInicio = " & db & Format(RsHoras.Rows(intContador).Item("DataInicio"), "yyyy-MM-dd HH:mm") & db

                ' The row is matched only by employee, TipoHora 2 and DataInicio to the minute, so
                ' two extras starting in the same minute would both be rewritten. In the 18:00
                ' example, DataFim becomes 19:30 and Horas the difference between 00:30 and 02:00,
                ' i.e. 01:30.
                RsUpdate = LigacaoFastOLEDB.FastExecReader(strSQL)

            End If

        Next

        RsHoras.Clear()
        Exit Sub

' Rows already updated or inserted before the error are not undone here.
TrataErro:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " CompensacaoDiaria(). " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If


    End Sub

    ''' <summary>
    ''' Month-level compensation over dtDataInicioProc to dtDataFimProc for a single
    ''' CodigoExtraCompensacao. First it totals the available extras and gives up with False when
    ''' they cannot cover dtHorasFalta. Otherwise it consumes extras like CompensacaoDiaria and,
    ''' when dblAtrasos is False and time is still uncovered, splits the absence row itself. It
    ''' returns True once the loop and the final absence split have run.
    ''' </summary>
    Function CompensacaoMensal(ByVal lngNumeroEmpregado As Long, ByVal dtInicioFalta As DateTime, _
ByVal dtHorasFalta As DateTime, ByVal intCodigoFalta As Integer, _
ByVal dtDataInicioProc As DateTime, ByVal dtDataFimProc As DateTime, _
ByVal intJustificacaoExtra As Integer, ByVal CodigoExtraCompensacao As Integer, _
ByVal AlterarFalta As Boolean, ByVal dblAtrasos As Boolean, ByVal intExtraPeriodoDescanso As Integer) As Boolean

        On Error GoTo TrataErro

        Dim dtHorasUpDate As DateTime
        Dim RsHoras As New DataTable
        Dim RsTotalHoras As New DataTable
        Dim RsUpdate As New DataTable
        Dim intContador As Integer
        Dim datArray(1, 2) As DateTime
        Dim strSQL As String
        Dim db As String
        Dim curSoma As Integer
        Dim dtAjuste As DateTime
        Dim strPv_Data As String
        Dim boolReturn As Boolean
        Dim dtHorasAcumulado As DateTime

        If BaseSqlCronos <> "" Then
            db = "'"
        Else
            db = "#"
        End If

        boolReturn = False

        If BaseSqlCronos <> "" Then
            db = "'"

            ' This branch sums minutes rather than times. For example, extras of 01:00 and 00:45
            ' give TotalMinutos 105, which is rebuilt below as 1899-12-30 01:45. Unlike the daily
            ' query, the CodigoExtra filter is applied even when CodigoExtraCompensacao is 0.
            strSQL = "SELECT Sum(Case When not HorasEmpregado.Horas Is Null Then abs(DateDiff(minute ,'1899-12-30',HorasEmpregado.Horas)) end) As TotalMinutos " & _
                    "FROM HorasEmpregado " & _
                    "WHERE HorasEmpregado.TipoHora = 2 " & _
                    "AND HorasEmpregado.JustificacaoExtra Is Null And (HorasEmpregado.Validado = 0 Or HorasEmpregado.Validado Is Null) AND HorasEmpregado.NumeroEmpregado = " & Str(lngNumeroEmpregado) & _
                    " And HorasEmpregado.Data >= " & db & Format(dtDataInicioProc, "yyyy-MM-dd") & db & _
                    " And HorasEmpregado.Data <= " & db & Format(dtDataFimProc, "yyyy-MM-dd") & db & _
                    " And HorasEmpregado.CodigoExtra=" & CodigoExtraCompensacao
        Else
            db = "#"

            ' In the # branch, Horas values are summed directly and read back below as a DateTime
            ' total in TotalHoras.
            strSQL = "SELECT Sum(iif(not HorasEmpregado.Horas Is Null ,HorasEmpregado.Horas)) As TotalHoras " & _
                    "FROM HorasEmpregado " & _
                    "WHERE HorasEmpregado.TipoHora = 2 " & _
                    "AND HorasEmpregado.JustificacaoExtra Is Null And (HorasEmpregado.Validado = 0 Or HorasEmpregado.Validado Is Null) AND HorasEmpregado.NumeroEmpregado = " & Str(lngNumeroEmpregado) & _
                    " And HorasEmpregado.Data >= " & db & Format(dtDataInicioProc, "yyyy-MM-dd") & db & _
                    " And HorasEmpregado.Data <= " & db & Format(dtDataFimProc, "yyyy-MM-dd") & db & _
                    " And HorasEmpregado.CodigoExtra=" & CodigoExtraCompensacao
        End If

        RsTotalHoras = LigacaoFastOLEDB.FastExecReader(strSQL)

        ' With no rows or a null sum, the total stays at the default DateTime, so any positive
        ' shortfall fails the coverage check below.
        dtHorasAcumulado = New DateTime

        If RsTotalHoras.Rows.Count <> 0 Then

            If BaseSqlCronos <> "" Then
                If IsDBNull(RsTotalHoras.Rows(0).Item("TotalMinutos")) = False Then
                    dtHorasAcumulado = DateAdd(DateInterval.Minute, RsTotalHoras.Rows(0).Item("TotalMinutos"), "1899-12-30")
                End If
            Else
                If IsDBNull(RsTotalHoras.Rows(0).Item("TotalHoras")) = False Then
                    dtHorasAcumulado = RsTotalHoras.Rows(0).Item("TotalHoras")
                End If
            End If
        End If

        RsTotalHoras.Clear()

        ' Nothing is written when the available extras are less than the shortfall.
        If dtHorasAcumulado < dtHorasFalta Then
            Return boolReturn
        End If

        strSQL = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, " & _
                "HorasEmpregado.CodigoExtra, HorasEmpregado.TipoHora, HorasEmpregado.JustificacaoExtra, " & _
                "HorasEmpregado.CodigoFalta " & _
            "FROM HorasEmpregado INNER JOIN EspecialidadesEscaloes ON HorasEmpregado.CodigoExtra = EspecialidadesEscaloes.Escalao " & _
"WHERE HorasEmpregado.TipoHora = 2 " & _
                "AND HorasEmpregado.JustificacaoExtra Is Null And (HorasEmpregado.Validado = 0 Or HorasEmpregado.Validado Is Null) AND HorasEmpregado.NumeroEmpregado = " & Str(lngNumeroEmpregado) & _
                    " And HorasEmpregado.Data >= " & db & Format(dtDataInicioProc, "yyyy-MM-dd") & db & _
                    " And HorasEmpregado.Data <= " & db & Format(dtDataFimProc, "yyyy-MM-dd") & db & _
                    " And HorasEmpregado.CodigoExtra=" & CodigoExtraCompensacao & _
" ORDER BY EspecialidadesEscaloes.OrdemCompensacao, HorasEmpregado.Data, HorasEmpregado.DataInicio DESC"


        'saber que período cai dentro do suplemento

        RsHoras = LigacaoFastOLEDB.FastExecReader(strSQL)

        curSoma = 1
        intContador = 0

        ' The loop ends at the first of two events: rows run out, or the shortfall is fully
        ' covered.
        Do While intContador < RsHoras.Rows.Count And dtHorasFalta > CDate("00:00")

            ' With dblAtrasos True, a row is used only while the running total still covers the
            ' remaining shortfall; with False, every row qualifies.
            If IIf(dblAtrasos, dtHorasAcumulado >= dtHorasFalta, True) Then

                'Calcula horas extras para compensar atrasos

                dtHorasUpDate = SomaHoras(CDate(RsHoras.Rows(intContador).Item("Horas")), CDate(Format(dtHorasFalta, "HH:mm")), -1)
                'para o caso de existir sábado que também tem extra 
                'e extra será menor ou igual a 0 , ou seja , foram necessárias mais horas 
                'do que as existentes na extra para compensar a falta.

                'feito em 11/05/2006
                If dtHorasUpDate < CDate("00:00") Then
                    'atualiza justificação de extra
                    RsUpdate = LigacaoFastOLEDB.FastExecReader("Update HorasEmpregado Set CodigoFalta=" & intCodigoFalta & _
                                        ", JustificacaoExtra=" & intJustificacaoExtra & _
                                        " WHERE HorasEmpregado.NumeroEmpregado = " & RsHoras.Rows(intContador).Item("NumeroEmpregado") & _
                                        " And HorasEmpregado.TipoHora = 2" & _
                                        " And HorasEmpregado.DataInicio = " & db & Format(RsHoras.Rows(intContador).Item("DataInicio"), "yyyy-MM-dd HH:mm") & db)

                    ' The running total and the shortfall both drop by this row's full Horas,
                    ' keeping them in step for the dblAtrasos check on the next row.
                    dtHorasAcumulado = DateTimeDif(CDate(RsHoras.Rows(intContador).Item("Horas")), dtHorasAcumulado)


                    'Para ver quantas horas são necessárias, para poder ajusta as horas de falta        
                    dtHorasFalta = DateTimeDif(CDate(RsHoras.Rows(intContador).Item("Horas")), dtHorasFalta)
                    ' dtAjuste accumulates how much of the absence has been covered so far, and it
                    ' is later used to cut the absence row.
                    dtAjuste = SomaHoras(dtAjuste, CDate(RsHoras.Rows(intContador).Item("Horas")), 1)

                Else

                    ' Se as horas são extras, verifica periodo de descanso e insere horas

                    datArray(1, 1) = SomaHoras(CDate(RsHoras.Rows(intContador).Item("DataInicio")), CDate(Format(dtHorasFalta, "HH:mm")), 1)
                    ' Same split as the daily case, except the new row takes this row's Data. A
                    ' leftover of exactly 00:00 also lands here, so the inserted remainder then
                    ' has 00:00 Horas.
                    datArray(1, 2) = CDate(RsHoras.Rows(intContador).Item("DataFim"))

                    'Actualiza horas de forma a ficarem electrões, o resto fica para a próxima
                    RsUpdate = LigacaoFastOLEDB.FastExecReader("Update HorasEmpregado Set DataFim=" & db & Format(datArray(1, 1), "yyyy-MM-dd HH:mm") & db & "," & _
                                        " Horas=" & db & "1899-12-30 " & Format(DateTimeDif(dtHorasUpDate, CDate(RsHoras.Rows(intContador).Item("Horas"))), "HH:mm") & db & _
                                        ", CodigoFalta=" & intCodigoFalta & _
                                        ", JustificacaoExtra=" & intJustificacaoExtra & _
                                        " WHERE HorasEmpregado.NumeroEmpregado = " & RsHoras.Rows(intContador).Item("NumeroEmpregado") & _
                                        " And HorasEmpregado.TipoHora = 2" & _
                                        " And HorasEmpregado.DataInicio = " & db & Format(RsHoras.Rows(intContador).Item("DataInicio"), "yyyy-MM-dd HH:mm") & db)

                    ' Only the consumed part, the difference between the leftover and the row's
                    ' Horas, is added to the covered total.
                    dtAjuste = SomaHoras(dtAjuste, DateTimeDif(dtHorasUpDate, CDate(RsHoras.Rows(intContador).Item("Horas"))), 1)

                    'Insere horas para compensar atrasos
                    InserirHorasEmpregado(RsHoras.Rows(intContador).Item("NumeroEmpregado"), RsHoras.Rows(intContador).Item("Data"), datArray(1, 1), datArray(1, 2), dtHorasUpDate, 2, RsHoras.Rows(intContador).Item("CodigoExtra"), 0, -1, CDate("00:00"), CDate("00:00"), CDate("00:00"), False, 0, "", False, False, CDate("00:00"), intExtraPeriodoDescanso, False, "0", 0, 0L)
                    ' The remainder was inserted with CodigoFalta 0 and intExtraPeriodoDescanso,
                    ' and zeroing the shortfall ends the loop.
                    dtHorasFalta = CDate("00:00")


                    'Altera falta no menos que exista e não tenha iniciada com outro tipo de falta
                    If AlterarFalta = True Then

                        strPv_Data = Format(dtInicioFalta, "yyyy-MM-dd HH:mm:ss")


                        ' The absence row is matched by its start to the second. The result of
                        ' AlteraCampoTabela does not change the flow.
                        If AlteraCampoTabela("HorasEmpregado", "CodigoFalta", intCodigoFalta, "HorasEmpregado.TipoHora = 1 And " & _
                                "HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & _
                                " And HorasEmpregado.DataInicio = " & db & strPv_Data & db & "") = False Then
                        End If

                    End If

                End If

            End If

            ' Both counters advance whether or not the row was used.
            intContador = intContador + 1
            curSoma = curSoma + 1

        Loop

        'falta
        RsHoras.Clear()

        ' The absence row keeps dtInicioFalta as its start but is cut to the covered length. For
        ' example, a 3:00 absence at 08:00 with 2:00 covered becomes 08:00-10:00 with Horas 02:00.
        If dblAtrasos = False And dtHorasFalta > CDate("00:00") Then

            RsUpdate = LigacaoFastOLEDB.FastExecReader("Update HorasEmpregado Set DataFim='" & Format(SomaHoras(dtInicioFalta, dtAjuste, 1), "yyyy-MM-dd HH:mm") & "', Horas='1899-12-30 " & Format(dtAjuste, "HH:mm") & "' Where TipoHora=1 And NumeroEmpregado=" & lngNumeroEmpregado & " And DataInicio=" & db & Format(dtInicioFalta, "yyyy-MM-dd HH:mm") & db)

            ' The uncovered remainder becomes a new TipoHora 1 row with intCodigoFalta; in the
            ' example above it runs 10:00-11:00 with Horas 01:00.
            InserirHorasEmpregado(lngNumeroEmpregado, Format(dtInicioFalta, "yyyy-MM-dd"), SomaHoras(dtInicioFalta, dtAjuste, 1), SomaHoras(dtInicioFalta, SomaHoras(dtAjuste, dtHorasFalta, 1), 1), dtHorasFalta, 1, 0, intCodigoFalta, -1, CDate("00:00"), CDate("00:00"), CDate("00:00"), False, 0, "", False, False, CDate("00:00"), intExtraPeriodoDescanso, False, "0", 0, 0L)
        End If
        ' True is returned even when dblAtrasos is True and some shortfall is left uncovered.
        Return True

' Returns False, and anything already written stays in the table.
TrataErro:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " CompensacaoMensal(). ")
        Else
            MsgBox(Err.Description)
        End If

        Return boolReturn

    End Function

    ''' <summary>
    ''' Applies extra-hour rounding to every employee in the number range who has rows of
    ''' intTipoHora between the two dates, one ArredondaHorasEmpregado call per employee and day.
    ''' </summary>
    Sub arredondarextras(ByVal intTipoHora As Integer, ByVal lngNumeroEmpregadoIni As Long, ByVal lngNumeroEmpregadoFim As Long, ByVal VarDataIni As DateTime, ByVal VarDataFim As DateTime, ByVal varArredondarExtrasPara As DateTime, ByVal varArredondarExtrasDepoisDe As DateTime, ByVal blnArredondamentoParcial As Boolean)

        On Error GoTo TrataErro

        Dim RsData As New DataTable
        Dim intContador As Integer

        Dim db As String

        If BaseSqlCronos <> "" Then
            db = "'"
        Else
            db = "#"
        End If

        ' GROUP BY collapses each employee and day to a single pair, so a day with several rows is
        ' rounded only once.
        RsData = LigacaoFastOLEDB.FastExecReader("Select HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data From HorasEmpregado " & _
                "Where HorasEmpregado.NumeroEmpregado >= " & lngNumeroEmpregadoIni & _
                " And HorasEmpregado.NumeroEmpregado <= " & lngNumeroEmpregadoFim & _
                " And HorasEmpregado.TipoHora=" & intTipoHora & _
                " And HorasEmpregado.Data>=" & db & Format(VarDataIni, "yyyy-MM-dd") & db & _
                " And HorasEmpregado.Data<=" & db & Format(VarDataFim, "yyyy-MM-dd") & db & _
                " Group By HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data")


        For intContador = 0 To RsData.Rows.Count - 1

            ArredondaHorasEmpregado(RsData.Rows(intContador).Item("NumeroEmpregado"), RsData.Rows(intContador).Item("Data"),
                                    intTipoHora, varArredondarExtrasPara,
                                    varArredondarExtrasDepoisDe, blnArredondamentoParcial, False)
        Next

        RsData.Clear()

        Exit Sub

' An error stops the loop, and the pairs rounded before it keep their changes.
TrataErro:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " CompensacaoMensal(). ")
        Else
            MsgBox(Err.Description)
        End If

    End Sub

End Module
