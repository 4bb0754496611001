' Offsets an employee's absence hours against open overtime records (TipoHora 2, not validated, no
' JustificacaoExtra) in HorasEmpregado, and rounds stored hours over ranges of employees and
' dates. CompensacaoDiaria works within one day and CompensacaoMensal within a processing period.
' Both read candidate overtime rows in EspecialidadesEscaloes compensation order, cut the row that
' absorbs the absence into a compensated part and a remainder inserted through
' InserirHorasEmpregado, and stamp the compensated part with the absence code and justification so
' later queries skip it. temExtraConfirmada is a separate check for a registered overtime row on a
' date, and arredondarextras hands each employee/day pair to ArredondaHorasEmpregado. Every
' routine builds literal SQL with a date delimiter chosen from BaseSqlCronos and reports errors
' according to MsgOk.
Imports System.Net.Mail
Imports System.Data.OleDb
Imports WelnoLia.LordaVex.DAL.OLEDB
Imports WelnoLia.LordaVex.FuncoesWeb
Imports WelnoLia.LordaVex.Contratos
Imports WelnoLia.Lib.Windows.Forms
Imports System.ComponentModel
Partial Module Processamento

    ''' <summary>
    ''' Returns True when the employee has a TipoHora 2 row on the date of dtDataHoraIni, registered
    ''' by someone (RegistadoPor set), whose Horas is at least dtHoras. Only the first returned row
    ''' is compared, and the comparison is on "HH:mm" strings, which order correctly because both
    ''' are zero-padded 24-hour text: "02:30" against "01:45" gives True. No row, or an error,
    ''' leaves the result False.
    ''' </summary>
    Public Function temExtraConfirmada(ByVal lngNumeroEmpregado As Long, ByVal dtDataHoraIni As Date, ByVal dtHoras As Date) As Boolean
        Dim rsHEC As New DataTable
        On Error GoTo TrataErro

        Dim strDelimitador As String
        ' A non-empty BaseSqlCronos selects the SQL Server dialect, where date literals are quoted
        ' with '; otherwise the Access/Jet dialect needs # around dates. The same choice is
        ' repeated in every routine here.
        If BaseSqlCronos <> "" Then
            strDelimitador = "'"
        Else
            strDelimitador = "#"
        End If

        Dim SQLAux As String
        SQLAux = "SELECT HorasEmpregado.Numeroempregado, HorasEmpregado.DataInicio" & _
           ", HorasEmpregado.DataFim, HorasEmpregado.Horas" & _
           ", HorasEmpregado.TipoHora " & _
           " FROM HorasEmpregado " & _
           " WHERE HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & _
           " AND HorasEmpregado.Data = " & strDelimitador & Format(dtDataHoraIni, "yyyy-MM-dd") & strDelimitador & _
           " And HorasEmpregado.TipoHora = 2" & _
           " And not HorasEmpregado.RegistadoPor Is Null" '//no registo da notificação do próprio trabalhador
        rsHEC = LigacaoFastOLEDB.FastExecReader(SQLAux)
        If rsHEC.Rows.Count <> 0 Then
            If Not Format(rsHEC.Rows(0)("Horas"), "HH:mm") < Format(dtHoras, "HH:mm") Then
                temExtraConfirmada = True
            Else
                temExtraConfirmada = False
            End If
        Else
            temExtraConfirmada = False
        End If
        rsHEC.Clear()
        Exit Function
TrataErro:
        ' With MsgOk = 0 the error is appended to ErrosWS.txt in the application directory instead
        ' of being shown in a dialog; the function then returns its default False.
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " TemExtra() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Function

    ''' <summary>
    ''' Compensates dtHorasFalta of absence against the employee's open overtime on dtData, limited
    ''' to one CodigoExtra when CodigoExtraCompensacao is positive. Rows come lowest
    ''' OrdemCompensacao first and, within that, latest start first. The first row that still has
    ''' time left after taking off the absence is split at DataInicio plus the absence: the original
    ''' row is cut to the compensated part and marked, and a new overtime row holds the rest.
    ''' </summary>
    Public Sub CompensacaoDiaria(ByVal lngNumeroEmpregado As Long, _
                                    ByVal dtHorasFalta As Date, _
                                    ByVal intCodigoFalta As Integer, _
                                    ByVal dtData As Date, ByVal intJustificacaoExtra As Integer, ByVal CodigoExtraCompensacao As Integer)
        Dim VarHorasToRemove As Date
        On Error GoTo TrataErro

        Dim strDelimitador As String
        Dim rsCD As New DataTable, RSCD2 As New DataTable, lngNumRegistos As Long, N As Integer
        Dim VarHoras As Date
        Dim vHistorico As Integer
        Dim vData(1, 2) As Date
        Dim sqlstring As String

        If BaseSqlCronos <> "" Then
            strDelimitador = "'"
        Else
            strDelimitador = "#"
        End If

        '//esqueci-me do validado
        sqlstring = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.DataInicio" & _
                ", HorasEmpregado.DataFim, HorasEmpregado.Horas" & _
                ", HorasEmpregado.CodigoExtra" & _
                ", HorasEmpregado.TipoHora" & _
                ", HorasEmpregado.JustificacaoExtra" & _
                ", HorasEmpregado.CodigoFalta " & _
                " FROM HorasEmpregado " & _
                " INNER JOIN EspecialidadesEscaloes ON HorasEmpregado.CodigoExtra = EspecialidadesEscaloes.Escalao " & _
                " WHERE HorasEmpregado.TipoHora = 2" & _
                " AND HorasEmpregado.JustificacaoExtra Is Null" & _
                " And (HorasEmpregado.Validado =0 Or HorasEmpregado.Validado Is Null)" & _
                " AND HorasEmpregado.NumeroEmpregado = " & Str(lngNumeroEmpregado) & _
                " And HorasEmpregado.Data = " & strDelimitador & Format(dtData, "yyyy-MM-dd") & strDelimitador & _
                IIf(CodigoExtraCompensacao > 0, " And HorasEmpregado.CodigoExtra=" & CodigoExtraCompensacao, "") & _
                " ORDER BY EspecialidadesEscaloes.OrdemCompensacao, HorasEmpregado.DataInicio DESC"

        rsCD = LigacaoFastOLEDB.FastExecReader(sqlstring)

        For N = 0 To rsCD.Rows.Count - 1

            ' dtHorasFalta is reset to Nothing (Date.MinValue) after the first split, so later
            ' rows are skipped; a row that cannot absorb the absence leaves it untouched and the
            ' next row is tried.
            If dtHorasFalta > Date.MinValue Then
                If VarHorasToRemove < Date.MinValue Then
                    VarHorasToRemove = SomaHoras(rsCD.Rows(N)("Horas"), Format(VarHorasToRemove, "HH:mm"), -1)
                Else
                    ' Remaining overtime is the row's Horas minus the absence. For example, a 3:00
                    ' row (18:00–21:00) against a 1:00 absence leaves 2:00.
                    VarHorasToRemove = SomaHoras(rsCD.Rows(N)("Horas"), Format(dtHorasFalta, "HH:mm"), -1)
                End If
                ' Re-parsing the "HH:mm" text drops the date part, so the test passes only when
                ' some time is left; a zero remainder does not split the row.
                If CDate(Format(VarHorasToRemove, "HH:mm")) > Date.MinValue Then
                    ' Split point: in the example 18:00 + 1:00 = 19:00, so the inserted row runs
                    ' 19:00–21:00 with 2:00 and carries the absence code.
                    vData(1, 1) = SomaHoras(rsCD.Rows(N)("DataInicio"), Format(dtHorasFalta, "HH:mm"), 1)
                    vData(1, 2) = rsCD.Rows(N)("DataFim")
                    InserirHorasEmpregado(rsCD.Rows(N)("NumeroEmpregado"), dtData, vData(1, 1), vData(1, 2), VarHorasToRemove, 2, rsCD.Rows(N)("CodigoExtra"), intCodigoFalta, -1, Date.MinValue, Date.MinValue, Date.MinValue, False, 0, "", False, False, Date.MinValue, 0, False, "0", 0, 0)
                    dtHorasFalta = Nothing
                    ' The original row is found again by its old DataInicio, which the inserted
                    ' row does not share because its start is later. The row is shortened to end
                    ' at 19:00, and its Horas becomes the difference between the remainder and the
                    ' original hours (1:00 in the example). Setting JustificacaoExtra takes the
                    ' row out of the JustificacaoExtra Is Null filter that later compensations
                    ' use.
                    sqlstring = "Update HorasEmpregado" & _
                                " Set DataFim='" & Format(vData(1, 1), "yyyy-MM-dd HH:mm") & _
                                "', Horas='1899-12-30 " & DateTimeDif(VarHorasToRemove, rsCD.Rows(N)("Horas")) & _
                                "', CodigoFalta=" & intCodigoFalta & _
                                ", JustificacaoExtra=" & intJustificacaoExtra & _
                                " WHERE HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & _
                                " And HorasEmpregado.TipoHora = 2" & _
                                " And HorasEmpregado.DataInicio = " & strDelimitador & Format(rsCD.Rows(N)("DataInicio"), "yyyy-MM-dd HH:mm") & strDelimitador
                    lngNumRegistos = LigacaoFastOLEDB.FastExecNonQuery(sqlstring)
                End If
            End If

        Next

        rsCD.Clear()
        Exit Sub
TrataErro:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " CompensacaoDiaria(). " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Sub

    ''' <summary>
    ''' Compensates an absence that starts at dtInicioFalta and lasts dtHorasFalta against overtime
    ''' of code CodigoExtraCompensacao anywhere between dtDataInicioProc and dtDataFimProc. Returns
    ''' False without changes when the period's total open overtime is below the absence, and True
    ''' once the loop and any leftover handling finish; an error leaves it False.
    ''' </summary>
    Public Function CompensacaoMensal(ByVal lngNumeroEmpregado As Long, _
                                        ByVal dtInicioFalta As Date, _
                                        ByVal dtHorasFalta As Date, _
                                        ByVal intCodigoFalta As Integer, _
                                        ByVal dtDataInicioProc As Date, _
                                        ByVal dtDataFimProc As Date, _
                                        ByVal intJustificacaoExtra As Integer, _
                                        ByVal CodigoExtraCompensacao As Integer, _
                                        ByVal AlterarFalta As Boolean, _
                                        ByVal dblAtrasos As Boolean, _
                                        ByVal intExtraPeriodoDescanso As Integer) As Boolean
        Dim VarHorasToRemove As Date
        On Error GoTo TrataErro

        Dim strDelimitador As String

        If BaseSqlCronos <> "" Then
            strDelimitador = "'"
        Else
            strDelimitador = "#"
        End If

        CompensacaoMensal = False
        Dim rsCM As New DataTable, rsCM2 As New DataTable, rsCM3 As New DataTable, m As Integer, dtHorasExtras As Date, dtHorasToRemove As Date
        Dim dtHorasExtrasTodas As Date, lngNumRegistos As Long, N As Integer, CS As String
        Dim vData(1, 2) As Date, vHoras As Date, VarHoras As Date
        Dim dtVarData As Date, i As Integer, VarAux As Integer
        Dim dtHorasExtrasComFaltasTodas As Date
        Dim dtHorasExtrasSemPeriodoDescanso As Date
        Dim sqlstring As String
        If BaseSqlCronos <> "" Then
            strDelimitador = "'"
            ' Time values cannot be summed directly on SQL Server, so each Horas is turned into
            ' minutes from the 1899-12-30 base date and the minutes are summed. Access stores
            ' dates as numbers, so the Jet branch sums Horas as is.
            CS = "SELECT Sum(Case When not HorasEmpregado.Horas Is Null Then abs(DateDiff(minute ,'1899-12-30',HorasEmpregado.Horas)) end) As TotalMinutos" & _
                 " FROM HorasEmpregado" & _
                 " WHERE HorasEmpregado.TipoHora = 2" & _
                 " AND HorasEmpregado.JustificacaoExtra Is Null" & _
                 " And (HorasEmpregado.Validado = 0 Or HorasEmpregado.Validado Is Null)" & _
                 " AND HorasEmpregado.NumeroEmpregado = " & Str(lngNumeroEmpregado) & _
                 " And HorasEmpregado.Data >= " & strDelimitador & Format(dtDataInicioProc, "yyyy-MM-dd") & strDelimitador & _
                 " And HorasEmpregado.Data <= " & strDelimitador & Format(dtDataFimProc, "yyyy-MM-dd") & strDelimitador & _
                 " And HorasEmpregado.CodigoExtra=" & CodigoExtraCompensacao
        Else
            strDelimitador = "#"
            CS = "SELECT Sum(iif(not HorasEmpregado.Horas Is Null ,HorasEmpregado.Horas)) As TotalHoras" & _
                 " FROM HorasEmpregado" & _
                 " WHERE HorasEmpregado.TipoHora = 2" & _
                 " AND HorasEmpregado.JustificacaoExtra Is Null" & _
                 " And (HorasEmpregado.Validado = 0 Or HorasEmpregado.Validado Is Null)" & _
                 " AND HorasEmpregado.NumeroEmpregado = " & Str(lngNumeroEmpregado) & _
                 " And HorasEmpregado.Data >= " & strDelimitador & Format(dtDataInicioProc, "yyyy-MM-dd") & strDelimitador & _
                 " And HorasEmpregado.Data <= " & strDelimitador & Format(dtDataFimProc, "yyyy-MM-dd") & strDelimitador & _
                 " And HorasEmpregado.CodigoExtra=" & CodigoExtraCompensacao
        End If
        rsCM = LigacaoFastOLEDB.FastExecReader(CS)
        dtHorasExtrasTodas = Nothing
        If rsCM.Rows.Count <> 0 Then
            If BaseSqlCronos <> "" Then
                If Not IsDBNull(rsCM.Rows(0)("TotalMinutos")) Then
                    ' Minutes are turned back into a time on the 1899-12-30 base so they can be
                    ' compared with dtHorasFalta: 150 minutes becomes 02:30. A NULL sum leaves the
                    ' total at Nothing.
                    dtHorasExtrasTodas = DateAdd(DateInterval.Minute, CDbl(rsCM.Rows(0)("TotalMinutos")), CDate("1899-12-30"))
                End If
            Else
                dtHorasExtrasTodas = rsCM.Rows(0)("TotalHoras")
            End If
        End If
        rsCM.Clear()
        ' Not enough overtime in the period, so nothing is changed and the result stays False.
        If dtHorasExtrasTodas < dtHorasFalta Then
            Exit Function
        End If

        ' Same filter as the total, now row by row, ordered by compensation order, then day, then
        ' latest start first.
        sqlstring = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim" & _
                    ", HorasEmpregado.Horas, HorasEmpregado.CodigoExtra" & _
                    ", HorasEmpregado.TipoHora" & _
                    ", HorasEmpregado.JustificacaoExtra" & _
                    ", HorasEmpregado.CodigoFalta" & _
                    " FROM HorasEmpregado INNER JOIN EspecialidadesEscaloes ON HorasEmpregado.CodigoExtra = EspecialidadesEscaloes.Escalao" & _
                    " WHERE HorasEmpregado.TipoHora = 2" & _
                    " AND HorasEmpregado.JustificacaoExtra Is Null" & _
                    " And (HorasEmpregado.Validado = 0 Or HorasEmpregado.Validado Is Null)" & _
                    " AND HorasEmpregado.NumeroEmpregado = " & Str(lngNumeroEmpregado) & _
                    " And HorasEmpregado.Data >= " & strDelimitador & Format(dtDataInicioProc, "yyyy-MM-dd") & strDelimitador & _
                    " And HorasEmpregado.Data <= " & strDelimitador & Format(dtDataFimProc, "yyyy-MM-dd") & strDelimitador & _
                    " And HorasEmpregado.CodigoExtra=" & CodigoExtraCompensacao & _
                    " ORDER BY EspecialidadesEscaloes.OrdemCompensacao, HorasEmpregado.Data, HorasEmpregado.DataInicio DESC"

        rsCM2 = LigacaoFastOLEDB.FastExecReader(sqlstring)

        VarAux = 1
        N = 0
        ' The loop ends when the rows run out or when the absence has been fully placed
        ' (dtHorasFalta set to Nothing).
        Do While N < rsCM2.Rows.Count And dtHorasFalta > Date.MinValue
            ' With dblAtrasos set, a row is used only while the running total still covers the
            ' remaining absence; otherwise every row is used.
            If IIf(dblAtrasos, dtHorasExtrasTodas >= dtHorasFalta, True) Then
                dtHorasExtras = SomaHoras(rsCM2.Rows(N)("Horas"), Format(dtHorasFalta, "HH:mm"), -1)
                ' This branch consumes the whole row without splitting it. The row gets the
                ' absence code and justification, its hours are taken off both the period total
                ' and the remaining absence, and they are added to VarHorasToRemove, which
                ' collects all compensated hours.
                If dtHorasExtras < Date.MinValue Then
                    rsCM3 = LigacaoFastOLEDB.FastExecReader("Update HorasEmpregado" & _
                                " Set CodigoFalta=" & intCodigoFalta & _
                                ", JustificacaoExtra=" & intJustificacaoExtra & _
                                " WHERE HorasEmpregado.NumeroEmpregado = " & rsCM2.Rows(N)("NumeroEmpregado") & _
                                " And HorasEmpregado.TipoHora = 2" & _
                                " And HorasEmpregado.DataInicio = " & strDelimitador & Format(rsCM2.Rows(N)("DataInicio"), "yyyy-MM-dd HH:mm") & strDelimitador) '//ESta linha pode ser re-escrita. Mas nao quero estragar
                    dtHorasExtrasTodas = DateTimeDif(rsCM2.Rows(N)("Horas"), dtHorasExtrasTodas)
                    dtHorasFalta = DateTimeDif(rsCM2.Rows(N)("Horas"), dtHorasFalta)
                    VarHorasToRemove = SomaHoras(VarHorasToRemove, rsCM2.Rows(N)("Horas"), 1)
                    GoTo CO_SegueProximo
                End If
                ' Split case: the original row is cut to end at DataInicio plus the remaining
                ' absence and is marked as compensation. The row inserted below runs from that
                ' point to the old DataFim with the leftover dtHorasExtras, absence code 0 and
                ' intExtraPeriodoDescanso.
                vData(1, 1) = SomaHoras(rsCM2.Rows(N)("DataInicio"), Format(dtHorasFalta, "HH:mm"), 1)
                vData(1, 2) = rsCM2.Rows(N)("DataFim")
                ' The update runs before the insert and is matched by the original DataInicio,
                ' which differs from the new row's start. The compensated Horas is stored as an
                ' "HH:mm" time on the 1899-12-30 base.
                rsCM3 = LigacaoFastOLEDB.FastExecReader("Update HorasEmpregado" & _
                        " Set DataFim=" & strDelimitador & Format(vData(1, 1), "yyyy-MM-dd HH:mm") & strDelimitador & "," & _
                            " Horas=" & strDelimitador & "1899-12-30 " & Format(DateTimeDif(dtHorasExtras, rsCM2.Rows(N)("Horas")), "HH:mm") & strDelimitador & "," & _
                            " CodigoFalta=" & intCodigoFalta & _
                        ", JustificacaoExtra=" & intJustificacaoExtra & _
                        " WHERE HorasEmpregado.NumeroEmpregado = " & rsCM2.Rows(N)("NumeroEmpregado") & _
                        " And HorasEmpregado.TipoHora = 2" & _
                        " And HorasEmpregado.DataInicio = " & strDelimitador & Format(rsCM2.Rows(N)("DataInicio"), "yyyy-MM-dd HH:mm") & strDelimitador)
                ' The compensated part of this row is added to the collected total that is used
                ' after the loop.
                VarHorasToRemove = SomaHoras(VarHorasToRemove, DateTimeDif(dtHorasExtras, rsCM2.Rows(N)("Horas")), 1)
                InserirHorasEmpregado(rsCM2.Rows(N)("NumeroEmpregado"), rsCM2.Rows(N)("Data"), vData(1, 1), vData(1, 2), dtHorasExtras, 2, rsCM2.Rows(N)("CodigoExtra"), 0, -1, Date.MinValue, Date.MinValue, Date.MinValue, False, 0, "", False, False, Date.MinValue, intExtraPeriodoDescanso, False, "0", 0, 0)
                dtHorasFalta = Nothing

                ' When AlterarFalta is set, the absence record itself (TipoHora 1 starting at
                ' dtInicioFalta, matched to the second) also gets the absence code; the result of
                ' that update is not checked.
                If AlterarFalta Then
                    If Not AlteraCampoTabela("HorasEmpregado", "CodigoFalta", intCodigoFalta, "HorasEmpregado.TipoHora = 1 And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.DataInicio = " & strDelimitador & Format(dtInicioFalta, "yyyy-MM-dd HH:mm:ss") & strDelimitador) Then
                    End If
                End If

            End If
CO_SegueProximo:
            N = N + 1
            VarAux = VarAux + 1
        Loop

        rsCM2.Clear()

        ' Without dblAtrasos, absence hours still unplaced after all rows are split off the
        ' absence record. The TipoHora 1 row is cut to the compensated VarHorasToRemove, ending at
        ' dtInicioFalta plus that amount, and a new TipoHora 1 row with intCodigoFalta carries the
        ' remaining dtHorasFalta from that point. For example, a 3:00 absence from 09:00 with 2:00
        ' compensated gives 09:00–11:00 and 11:00–12:00.
        If (Not dblAtrasos) And dtHorasFalta > Date.MinValue Then
            rsCM3 = LigacaoFastOLEDB.FastExecReader("Update HorasEmpregado Set DataFim='" & Format(SomaHoras(dtInicioFalta, VarHorasToRemove, 1), "yyyy-MM-dd HH:mm") & "', Horas='1899-12-30 " & Format(VarHorasToRemove, "HH:mm") & "' Where TipoHora=1 And NumeroEmpregado=" & lngNumeroEmpregado & " And DataInicio=" & strDelimitador & Format(dtInicioFalta, "yyyy-MM-dd HH:mm") & strDelimitador)
            InserirHorasEmpregado(lngNumeroEmpregado, Format(dtInicioFalta, "yyyy-MM-dd"), SomaHoras(dtInicioFalta, VarHorasToRemove, 1), SomaHoras(dtInicioFalta, SomaHoras(VarHorasToRemove, dtHorasFalta, 1), 1), dtHorasFalta, 1, 0, intCodigoFalta, -1, Date.MinValue, Date.MinValue, Date.MinValue, False, 0, "", False, False, Date.MinValue, intExtraPeriodoDescanso, False, "0", 0, 0)
        End If

        CompensacaoMensal = True
        Exit Function
TrataErro:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " CompensacaoMensal(). ")
        Else
            MsgBox(Err.Description)
        End If
    End Function

    ''' <summary>
    ''' Rounds hours of type intTipoHora for each employee number between the two bounds and each
    ''' date in the range. The GROUP BY yields one row per employee and day, so
    ''' ArredondaHorasEmpregado is called once per pair, however many records that day holds. The
    ''' rounding target, threshold and partial flag are passed on unchanged.
    ''' </summary>
    Sub arredondarextras(ByVal intTipoHora As Integer, _
                           ByVal lngNumeroEmpregadoIni As Long, _
                           ByVal lngNumeroEmpregadoFim As Long, _
                            ByVal VarDataIni As Date, _
                            ByVal VarDataFim As Date, _
                            ByVal varArredondarExtrasPara As Date, _
                            ByVal varArredondarExtrasDepoisDe As Date, _
                            ByVal blnArredondamentoParcial As Boolean)
        Dim strSQL As String
        Dim rs0 As New DataTable
        Dim i As Integer
        On Error GoTo TrataErro

        Dim strDelimitador As String

        If BaseSqlCronos <> "" Then
            strDelimitador = "'"
        Else
            strDelimitador = "#"
        End If

        strSQL = "Select HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data" & _
                 " From HorasEmpregado" & _
                 " Where HorasEmpregado.NumeroEmpregado >= " & lngNumeroEmpregadoIni & _
                 " And HorasEmpregado.NumeroEmpregado <= " & lngNumeroEmpregadoFim & _
                 " And HorasEmpregado.TipoHora=" & intTipoHora & _
                 " And HorasEmpregado.Data>=" & strDelimitador & Format(VarDataIni, "yyyy-MM-dd") & strDelimitador & _
                 " And HorasEmpregado.Data<=" & strDelimitador & Format(VarDataFim, "yyyy-MM-dd") & strDelimitador & _
                 " Group By HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data"
        rs0 = LigacaoFastOLEDB.FastExecReader(strSQL)
        For i = 0 To rs0.Rows.Count - 1
            ArredondaHorasEmpregado(rs0.Rows(i)("NumeroEmpregado"), rs0.Rows(i)("Data"), intTipoHora, varArredondarExtrasPara, varArredondarExtrasDepoisDe, blnArredondamentoParcial, False)
        Next
        rs0.Clear()

        Exit Sub
TrataErro:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " arredondarextras(). ")
        Else
            MsgBox(Err.Description)
        End If
    End Sub

End Module
