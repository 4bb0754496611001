' Assigns compensation codes to extra-hour records under a monthly cap taken from each employee's
' schedule, and adds midnight closing and reopening punches for schedules flagged to interrupt the
' work period. JustificacaoExtraMaximoBHMensal walks HorasEmpregado rows per compensation code,
' employee and month. It marks rows that fit under the cap, splits the row that crosses it, and
' clears the justification from rows past it. InterromperPeriodoTrabalho writes to Ponto for
' punches filed under the day before their own date. Both build SQL text inline and run it through
' FastExecReader, FastExecScalar and FastExecNonQuery, logging errors to ErrosWS.txt when MsgOk is
' 0 or showing them in a message box otherwise.
Imports System.Data.OleDb
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.FuncoesWeb
Imports WelnoLia.LordaVex.DAL.OLEDB
Imports WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB
Imports System.Data.SqlClient


Partial Module Processamento


    ''' <summary>
    ''' Groups an extra-hour code with two subsidy codes, their active flags, a rest value and a
    ''' maximum-hours value held as a Date.
    ''' </summary>
    Public Structure recArrExtras
        Dim CodigoExtra As Integer
        Dim ExtraActivo As Integer
        Dim CodigoSubsidio As Integer
        Dim CodigoSubsidio2 As Integer
        Dim SubsidioActivo As Integer
        Dim Descanso As Integer
        Dim dtMaximoHoras As Date
    End Structure

    ''' <summary>
    ''' Pairs an extra-hour code with a lower time limit held as a Date.
    ''' </summary>
    Public Structure recArrExtras2
        Dim CodigoExtra As Integer
        Dim dtLimiteInferiorTempoExtra As Date
    End Structure


    ''' <summary>
    ''' Durations are Date values counted from the 1899-12-30 base, so a sum and the cap compare as
    ''' plain dates; the accumulator restarts for each compensation code, each employee and each
    ''' calendar month.
    ''' </summary>
    Public Sub JustificacaoExtraMaximoBHMensal(ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, ByVal dtDataIni As Date, ByVal dtDataFim As Date)
        Dim dtHorasDiaAcumulado As Date
        Dim dtDataUltimo As Date
        Dim dtDataIniH As Date
        Dim tblExtras As New DataTable
        Dim tblHoras As New DataTable
        Dim tblEscaloes As New DataTable
        Dim strParamHorarios As String, strParamHorasEmpregado As String
        Dim strComando1 As String
        Dim strDataTmp As String, strDataTmp2 As String
        Dim strHora As String
        Dim strDataFim As String
        Dim lngNumero As Long
        Dim lngRegistos As Long
        Dim intRec As Integer, intRec2 As Integer
        Dim dtLimiteMaximoHorasMensalTotal As Date
        Dim dtDataIniolf As Date, dtDataFimolf As Date
        Dim dtDataCtrlCiclo As Date

        On Error GoTo TrataErro

        ' The whole routine is skipped when Funcoes.TemCampo reports no MaximoBHMensal column on
        ' Horarios.
        If Funcoes.TemCampo("Horarios", "MaximoBHMensal") = False Then Exit Sub

        ' This is the date literal delimiter: a quote for SQL Server, # for Access. It wraps the
        ' dates in the statements below.
        If BaseSqlCronos <> "" Then
            strDataFim = "'"
        Else
            strDataFim = "#"
        End If

        ' Grouping on Compensacao yields each compensation code once; each code then gets its own
        ' pass with its own monthly budget.
        strParamHorarios = "SELECT EspecialidadesEscaloes.Compensacao FROM EspecialidadesEscaloes WHERE Not EspecialidadesEscaloes.CodigoBancoHoras Is Null And Not EspecialidadesEscaloes.Compensacao Is Null Group BY EspecialidadesEscaloes.Compensacao"

        tblEscaloes = FastExecReader(strParamHorarios)


        For intRec = 0 To tblEscaloes.Rows.Count - 1

            ' Rows come sorted by employee and then start time, so the cap is used up in time
            ' order; the employee and date bounds are inclusive.
            strParamHorasEmpregado = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas" & _
                                     ", HorasEmpregado.CodigoExtra, HorasEmpregado.TipoHora, HorasEmpregado.JustificacaoExtra" & _
                                     " FROM HorasEmpregado " & _
                                     "WHERE HorasEmpregado.NumeroEmpregado>=1" & _
                                     " And HorasEmpregado.TipoHora In (2,3) AND HorasEmpregado.NumeroEmpregado >= " & EmpregadoIni & _
                                     " AND HorasEmpregado.NumeroEmpregado <= " & EmpregadoFim & _
                                     " AND HorasEmpregado.CodigoExtra In (SELECT EspecialidadesEscaloes.Escalao From EspecialidadesEscaloes " & _
                                     "Where EspecialidadesEscaloes.Compensacao=" & tblEscaloes.Rows(intRec).Item("Compensacao") & ")" & _
                                     " AND HorasEmpregado.Data >= " & strDataFim & _
                                     Format(dtDataIni, "yyyy-MM-dd") & _
                                     strDataFim & " AND HorasEmpregado.Data <= " & _
                                     strDataFim & _
                                     Format(dtDataFim, "yyyy-MM-dd") & _
                                     strDataFim & _
                                     " ORDER BY HorasEmpregado.NumeroEmpregado, HorasEmpregado.DataInicio, HorasEmpregado.JustificacaoExtra DESC"

            tblHoras = FastExecReader(strParamHorasEmpregado)

            ' Zero never matches a real employee number (the query requires 1 or more), so the
            ' first row always loads a cap; resetting it here also restarts every budget for the
            ' next code.
            lngNumero = 0

            For intRec2 = 0 To tblHoras.Rows.Count - 1

                If lngNumero <> tblHoras.Rows(intRec2).Item("NumeroEmpregado") Then
                    lngNumero = tblHoras.Rows(intRec2).Item("NumeroEmpregado")
                    ' The base date with a zero time is an empty duration, in the same form
                    ' SomaHoras results are compared in.
                    dtHorasDiaAcumulado = "1899-12-30 0:00"

                    ' The cap comes from the schedule whose DataVigor is the latest on or before
                    ' the first row's Data; that one cap is reused for the employee's later months
                    ' in this pass.
                    strParamHorasEmpregado = "SELECT (Select Horarios.MaximoBHMensal From Horarios Where Horarios.Horario=HorarioEmpregado.Horario) As MaximoBHMensal " & _
                                             "From HorarioEmpregado " & _
                                             "Where HorarioEmpregado.NumeroEmpregado=" & lngNumero & _
                                             " And HorarioEmpregado.DataVigor=(Select Max(HorarioEmpregado.DataVigor) " & _
                                             "From HorarioEmpregado " & _
                                             "Where HorarioEmpregado.NumeroEmpregado=" & lngNumero & _
                                             " And HorarioEmpregado.DataVigor<=" & strDataFim & Format(tblHoras.Rows(intRec2).Item("Data"), "yyyy-MM-dd") & strDataFim & ")"
                    strDataTmp = ((FastExecScalar(strParamHorasEmpregado)) & "")

                    ' An empty result leaves the cap at Nothing, whose date part is year 1, as is
                    ' a time-only string converted by CDate.
                    dtLimiteMaximoHorasMensalTotal = Nothing
                    If strDataTmp <> "" Then dtLimiteMaximoHorasMensalTotal = strDataTmp

                    ' Either way the day difference is 0, and the value is rebuilt on the base
                    ' date, so an empty cap becomes 0:00 and nothing fits under it.
                    If DateDiff(DateInterval.Day, Nothing, dtLimiteMaximoHorasMensalTotal) = 0 Then
                        dtLimiteMaximoHorasMensalTotal = CDate("1899-12-30 " & strDataTmp)
                    End If
                Else
                    ' Only the month number is compared between consecutive rows of one employee.
                    If Month(dtDataUltimo) <> Month(tblHoras.Rows(intRec2).Item("Data")) Then
                        dtHorasDiaAcumulado = "1899-12-30 0:00"
                    End If

                End If

                dtDataUltimo = tblHoras.Rows(intRec2).Item("Data")

                ' A row is justified whole when the running total plus its Horas stays at or under
                ' the cap, equality included.
                If (SomaHoras(dtHorasDiaAcumulado, tblHoras.Rows(intRec2).Item("Horas"), 1) <= dtLimiteMaximoHorasMensalTotal) Then
                    dtHorasDiaAcumulado = SomaHoras(dtHorasDiaAcumulado, tblHoras.Rows(intRec2).Item("Horas"), 1)

                    ' The Is Null test keeps a justification that is already set; the row is
                    ' matched by employee, TipoHora and exact DataInicio.
                    strDataTmp2 = "Update HorasEmpregado Set HorasEmpregado.JustificacaoExtra=" & tblEscaloes.Rows(intRec).Item("Compensacao") & " Where HorasEmpregado.TipoHora=" & tblHoras.Rows(intRec2).Item("TipoHora") & " And HorasEmpregado.JustificacaoExtra Is Null" & _
                                    " AND HorasEmpregado.NumeroEmpregado = " & lngNumero & _
                                    " AND HorasEmpregado.DataInicio = " & strDataFim & _
                                    Format(tblHoras.Rows(intRec2).Item("DataInicio"), "yyyy-MM-dd HH:mm:ss") & _
                                    strDataFim

                    lngRegistos = FastExecNonQuery(strDataTmp2)
                Else
                    ' The row crosses the cap, so it is split. Example: cap 10:00, running 8:30, a
                    ' 3:00 row starting 18:00 gives remainder 1:30, split point 19:30 and overflow
                    ' 1:30.
                    If (dtHorasDiaAcumulado < dtLimiteMaximoHorasMensalTotal) Then
                        dtDataIniolf = SomaHoras(dtLimiteMaximoHorasMensalTotal, dtHorasDiaAcumulado, -1)
                        dtDataIniH = SomaHoras(tblHoras.Rows(intRec2).Item("DataInicio"), dtDataIniolf, 1)
                        dtDataFimolf = SomaHoras(tblHoras.Rows(intRec2).Item("Horas"), dtDataIniolf, -1)

                        ' HH:mm drops seconds and any whole days from the remainder; SQL Server
                        ' gets the base date in front, so the value stays a time on that base.
                        strHora = Format(dtDataIniolf, "HH:mm")

                        If BaseSqlCronos <> "" Then
                            strHora = "1899-12-30 " & strHora
                        End If

                        ' The original row is cut to end at the split point, keeps only the
                        ' remainder as Horas, and takes the compensation code even if it held
                        ' another one.
                        strComando1 = "Update HorasEmpregado Set HorasEmpregado.DataFim=" & _
                                      strDataFim & Format(dtDataIniH, "yyyy-MM-dd HH:mm") & strDataFim & _
                                      ", HorasEmpregado.Horas=" & _
                                      strDataFim & strHora & strDataFim & _
                                      ", HorasEmpregado.JustificacaoExtra=" & _
                                      tblEscaloes.Rows(intRec).Item("Compensacao") & _
                                      " Where HorasEmpregado.TipoHora=" & tblHoras.Rows(intRec2).Item("TipoHora") & _
                                      " AND HorasEmpregado.NumeroEmpregado = " & lngNumero & _
                                      " AND HorasEmpregado.DataInicio = " & _
                                       strDataFim & Format(tblHoras.Rows(intRec2).Item("DataInicio"), "yyyy-MM-dd HH:mm:ss") & _
                                       strDataFim

                        lngRegistos = FastExecNonQuery(strComando1)

                        ' The overflow becomes a new row from the split point to split point plus
                        ' overflow, dated with the current row's Data and keeping its TipoHora and
                        ' CodigoExtra.
                        dtDataCtrlCiclo = dtDataIniH

                        dtDataIniH = SomaHoras(dtDataCtrlCiclo, _
                                              dtDataFimolf, 1)

                        Call InserirHorasEmpregado(lngNumero, dtDataUltimo, dtDataCtrlCiclo, dtDataIniH, dtDataFimolf, tblHoras.Rows(intRec2).Item("TipoHora"), tblHoras.Rows(intRec2).Item("CodigoExtra"), 0, -1, Nothing, Nothing, Nothing, False, 0, "", False, False, Nothing, 0, False, "0", 1, 0)

                        ' The full Horas is added, not only the remainder, so the total passes the
                        ' cap (11:30 in the example) and every later row that month falls to the
                        ' clearing branch.
                        dtHorasDiaAcumulado = SomaHoras(dtHorasDiaAcumulado, tblHoras.Rows(intRec2).Item("Horas"), 1)

                    Else
                        ' Rows past the cap lose a justification they already had, but only where
                        ' RegistadoPor is null; the running total is not raised for them.
                        If IsDBNull(tblHoras.Rows(intRec2).Item("JustificacaoExtra")) Then
                        Else
                            strDataTmp2 = "Update HorasEmpregado Set HorasEmpregado.JustificacaoExtra=Null Where HorasEmpregado.TipoHora=" & tblHoras.Rows(intRec2).Item("TipoHora") & " And HorasEmpregado.RegistadoPor Is Null" & _
                                          " AND HorasEmpregado.NumeroEmpregado = " & lngNumero & _
                                          " AND HorasEmpregado.DataInicio = " & strDataFim & _
                                          Format(tblHoras.Rows(intRec2).Item("DataInicio"), "yyyy-MM-dd HH:mm:ss") & _
                                          strDataFim

                            lngRegistos = FastExecNonQuery(strDataTmp2)

                        End If

                    End If

                End If

            Next

            tblHoras.Clear()

        Next

        tblEscaloes.Clear()

        Exit Sub

TrataErro:
        ' These two error numbers resume at the next statement; any other error is reported and
        ' ends the Sub.
        If Err.Number = 3022 Or Err.Number = 3146 Then Resume Next
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now() & " EscaloesMaximoMes() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Sub

    ''' <summary>
    ''' This applies to schedules flagged InterromperPeriodoTrab. A punch taken after midnight but
    ''' filed under the previous day gets a closing punch at 00:00:02 under that previous day and a
    ''' reopening punch at 00:00:03 under its own day. The punch itself is then re-dated to its own
    ''' day. The function returns False when an error stops it, and True otherwise.
    ''' </summary>
    Public Function InterromperPeriodoTrabalho(ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, ByVal DataInicio As Date, ByVal DataFim As Date, ByVal lngUtilizadorActual As Long) As Boolean

        Dim blnOk As Boolean
        Dim dtDataDe As Date, dtDataAte As Date, dtDataNovoPeriodo As Date
        Dim strParamEmpregados As String
        Dim strParamPonto As String
        Dim intRec As Integer
        Dim rsEmpregados As New DataTable
        Dim lngRegistos As Long
        Dim lngNumEmpregado As Long
        Dim dtDataAtePonto As Date
        Dim strHorarios As String = ""
        Dim strAux As String

        On Error GoTo Trata_Erro

        blnOk = True ' Se nada a inserir

        ' Schedule codes are joined raw into a comma list, ready for the In clause below.
        strParamEmpregados = "SELECT Horarios.Horario FROM Horarios WHERE Horarios.InterromperPeriodoTrab=-1"
        rsEmpregados = FastExecReader(strParamEmpregados)
        intRec = 0
        lngNumEmpregado = 0
        While (intRec <= rsEmpregados.Rows.Count - 1)
            strHorarios = strHorarios & (IIf(strHorarios <> "", ",", "") & rsEmpregados.Rows(intRec).Item("Horario"))
            intRec = intRec + 1
        End While
        rsEmpregados.Clear()
        ' When no schedule carries the flag, nothing is read and True is returned.
        If strHorarios = "" Then
            InterromperPeriodoTrabalho = blnOk
            Exit Function
        End If
        ' An employee qualifies if any DiasProcEmpregado row in the range has a flagged schedule,
        ' and then every punch of theirs in the range is checked. Day() compares day of month
        ' only, so a mismatch across a month end is still caught.
        strParamEmpregados = "SELECT Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHora FROM Ponto" & _
                             " WHERE Ponto.NumeroEmpregado In (Select DiasProcEmpregado.NumeroEmpregado From DiasProcEmpregado" & _
                             " Where DiasProcEmpregado.Horario In (" & strHorarios & ")" & _
                             " And DiasProcEmpregado.NumeroEmpregado >= " & EmpregadoIni & _
                             " And DiasProcEmpregado.NumeroEmpregado <= " & EmpregadoFim & _
                             " And DiasProcEmpregado.Inicio >= '" & Format(DataInicio, "yyyy-MM-dd") & _
                             "' And DiasProcEmpregado.Inicio <= '" & Format(DataFim, "yyyy-MM-dd") & _
                             "') And Ponto.NumeroEmpregado >= " & EmpregadoIni & _
                             " And Ponto.NumeroEmpregado <= " & EmpregadoFim & _
                             " And Ponto.Data >= '" & Format(DataInicio, "yyyy-MM-dd") & _
                             "' And Ponto.Data <= '" & Format(DataFim, "yyyy-MM-dd") & _
                             "' And Day(Ponto.Data) <> Day(Ponto.DataHora)"
        rsEmpregados = FastExecReader(strParamEmpregados)
        If rsEmpregados.Rows.Count > 0 Then
            intRec = 0
            lngNumEmpregado = 0
            While (intRec <= rsEmpregados.Rows.Count - 1)
                lngNumEmpregado = rsEmpregados.Rows(intRec).Item("NumeroEmpregado")
                dtDataDe = rsEmpregados.Rows(intRec).Item("Data")
                dtDataAtePonto = rsEmpregados.Rows(intRec).Item("DataHora")
                ' Only punches filed exactly one day before their own date are handled. For
                ' example, a punch at 00:40 on day 15 filed under day 14 gets a closing punch at
                ' day 15 00:00:02 under day 14. Punches filed one day after their date take the
                ' empty ElseIf branch and are left alone.
                If rsEmpregados.Rows(intRec).Item("Data") = DateAdd(DateInterval.Day, -1, CDate(Format(rsEmpregados.Rows(intRec).Item("DataHora"), "yyyy-MM-dd"))) And lngNumEmpregado = rsEmpregados.Rows(intRec).Item("NumeroEmpregado") Then
                    dtDataAte = CDate(Format(dtDataAtePonto, "yyyy-MM-dd") & " 00:00:02")
                    dtDataNovoPeriodo = CDate(Format(dtDataAtePonto, "yyyy-MM-dd") & " 00:00:03")
                    ' Looks for a punch of this employee at exactly the closing time, whatever day
                    ' it is filed under. Empty means none exists.
                    strParamPonto = "Select Ponto.Anulado From Ponto Where Ponto.NumeroEmpregado=" & lngNumEmpregado & " And DataHora='" & Format(dtDataAte, "yyyy-MM-dd HH:mm:ss") & "'"
                    strAux = FastExecScalar(strParamPonto) & ""
                    ' If a closing punch already exists and is not cancelled, no close or reopen
                    ' is added, so reruns over the same range add no duplicates; the punch is
                    ' still re-dated. A cancelled one (-1) is reactivated rather than inserted again.
                    If strAux = "" Or strAux = "-1" Then
                        If strAux = "-1" Then
                            strParamPonto = "Update Ponto Set Ponto.Anulado=0, Ponto.Situacao=0, RegistadoPor=" & lngUtilizadorActual & ", RegistadoEm='" & Format(Now(), "yyyy-MM-dd HH:mm") & "' Where Ponto.NumeroEmpregado=" & lngNumEmpregado & " And DataHora='" & Format(dtDataAte, "yyyy-MM-dd HH:mm:ss") & "'"
                            lngRegistos = FastExecNonQuery(strParamPonto)
                        Else
                            ' The closing punch is filed under the old day (dtDataDe) though its
                            ' DataHora is on the new day, so it ends the old period.
                            strParamPonto = "INSERT INTO Ponto (NumeroEmpregado, Data, DataHora, DataHoraHorario, Manual, Funcao, RegistadoPor, RegistadoEm, StatusEntradaSaida, Situacao)  VALUES (" & lngNumEmpregado & ", '" & Format(dtDataDe, "yyyy-MM-dd") & "', '" & Format(dtDataAte, "yyyy-MM-dd HH:mm:ss") & "', '" & Format(dtDataAte, "yyyy-MM-dd HH:mm:ss") & "', -3, 0, " & lngUtilizadorActual & ", '" & Format(Now(), "yyyy-MM-dd HH:mm") & "', 0, 0)"
                            lngRegistos = FastExecNonQuery(strParamPonto)
                        End If
                        ' The reopening punch is always inserted here whenever the closing one was
                        ' added or reactivated; this step does not check for an existing one.
                        strParamPonto = "INSERT INTO Ponto (NumeroEmpregado, Data, DataHora, DataHoraHorario, Manual, Funcao, RegistadoPor, RegistadoEm, StatusEntradaSaida, Situacao)  VALUES (" & lngNumEmpregado & ", '" & Format(dtDataNovoPeriodo, "yyyy-MM-dd") & "', '" & Format(dtDataNovoPeriodo, "yyyy-MM-dd HH:mm:ss") & "', '" & Format(dtDataNovoPeriodo, "yyyy-MM-dd HH:mm:ss") & "', -3, 0, " & lngUtilizadorActual & ", '" & Format(Now(), "yyyy-MM-dd HH:mm") & "', 0, 0)"
                        lngRegistos = FastExecNonQuery(strParamPonto)
                    End If
                    ' The re-date matches on employee and DataHora only, so it moves the punch
                    ' whatever day it was filed under. The closing punch itself stays on its day.
                    If dtDataAtePonto <> dtDataAte Then
                        strParamPonto = "Update Ponto Set Ponto.Data='" & Format(dtDataNovoPeriodo, "yyyy-MM-dd") & "' Where NumeroEmpregado=" & lngNumEmpregado & " And DataHora='" & Format(dtDataAtePonto, "yyyy-MM-dd HH:mm:ss") & "'"
                        lngRegistos = FastExecNonQuery(strParamPonto)
                    End If
                ElseIf rsEmpregados.Rows(intRec).Item("Data") = DateAdd(DateInterval.Day, 1, CDate(Format(rsEmpregados.Rows(intRec).Item("DataHora"), "yyyy-MM-dd"))) And lngNumEmpregado = rsEmpregados.Rows(intRec).Item("NumeroEmpregado") Then
                End If
                intRec = intRec + 1
            End While
        End If
        rsEmpregados.Clear()

        InterromperPeriodoTrabalho = blnOk

        Exit Function

Trata_Erro:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now() & " InterromperPeriodoTrabalho() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        ' The handler does not resume, so rows after the failing one are skipped, and False tells
        ' the caller the pass stopped part way.
        InterromperPeriodoTrabalho = False
    End Function


End Module
