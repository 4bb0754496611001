' Fills in the day type, schedules and cost centre of each DiasProcEmpregado row that the caller's
' query returns. Each row is classed as a holiday (-1), the eve of a holiday (-3) or a weekday
' number. Its schedule then comes from verHorarioEmpregadoData or VerificarHorarioDiaTrabalho, and
' an UPDATE keyed on employee number and Inicio date writes the results. intHorario,
' dtDiaAnteiorMudanca and the progress counters carry over from row to row, so results depend on
' each employee's rows arriving together and in date order.
Imports WelnoLia.LordaVex

Partial Module Processamento


    Public Sub DiasProcessamentoEmpregado2(ByVal strSql As String, ByVal dtIniProcessamento As Date, ByVal dtFimProcessamento As Date, ByVal blnVariosHorariosporDia As Boolean, ByVal intTipoEvento As Integer)
        ' Any error jumps to TrataErro and ends the run; rows already updated keep their changes.
        On Error GoTo TrataErro
        Dim RsEmp As New DataTable
        Dim i As Integer
        Dim rsDP As New DataTable
        Dim intResult As Integer
        Dim intHorDiaTrab As Integer
        Dim intHorario As Integer
        Dim intHorario2 As Integer
        Dim intHorario3 As Integer
        Dim lngCont As Long
        Dim lngEmpregadoAnt As Long
        Dim lngResultadoExec As Long
        Dim strCentroCusto As String
        Dim blnDiaAnteriorFeriado As Boolean
        Dim strCamposCentroCusto As String
        Dim blnFeriado As Boolean
        Dim blnProcessamentoVesperaFeriado As Boolean

        Dim aspasCronos As String
        ' The date delimiter is a single quote on the SQL backend (BaseSqlCronos set) and #
        ' otherwise, matching each backend's date-literal syntax.
        If BaseSqlCronos <> "" Then
            aspasCronos = "'"
        Else
            aspasCronos = "#"
        End If

        Dim SqlMed As String = "Update HorarioEmpregado Set HorarioEmpregado.Data = Cast(HorarioEmpregado.DataVigor As Date) Where HorarioEmpregado.Data Is Null"
        ' On the SQL backend only, rows with a null HorarioEmpregado.Data get it from DataVigor
        ' before any schedule lookup.
        If BaseSqlCronos <> "" Then
            LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(SqlMed)
        End If

        blnProcessamentoVesperaFeriado = LerCampoTabela("sisConfiguracaoGeral", "ProcessamentoVesperaFeriado", "Codigo=1", 0)
        RsEmp = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)

        lngCont = 0
        ' Falls back to noon when the setting is absent; the same value is written to every
        ' updated row.
        Dim dtAux As Date = LerCampoTabela("SisConfiguracaoGeral", "FronteiraInicioFimDia", "Codigo=1", "#12:00:00 PM#")

        lngEmpregadoAnt = 0
        Dim dtDiaAnteiorMudanca As Date
        For i = 0 To RsEmp.Rows.Count - 1
            ' Resetting to 0 on a new employee forces a fresh schedule lookup below instead of
            ' reusing the previous employee's.
            If lngEmpregadoAnt <> RsEmp.Rows(i)("NumeroEmpregado") Then intHorario = 0
            strCentroCusto = ""
            strCamposCentroCusto = "*"

            ' If the history cost centre is null, or differs from the current one, the current
            ' centre's ZonaTerritorial is read for holiday checks; if both match,
            ' strCamposCentroCusto stays "*". If the current one is null, strCentroCusto stays ""
            ' and CentroCusto is not updated.
            If IsDBNull(RsEmp.Rows(i)("CentroCusto")) = True And IsDBNull(RsEmp.Rows(i)("CentroCustoActual")) = False Then
                strCentroCusto = RsEmp.Rows(i)("CentroCustoActual")
                strCamposCentroCusto = LerCampoTabela("CentroCusto", "ZonaTerritorial", "CentroCusto='" & Replace(strCentroCusto, "'", "''") & "'", "*")
            Else
                If IsDBNull(RsEmp.Rows(i)("CentroCustoActual")) = False Then
                    strCentroCusto = RsEmp.Rows(i)("CentroCustoActual")
                    If RsEmp.Rows(i)("CentroCusto") <> RsEmp.Rows(i)("CentroCustoActual") Then
                        strCamposCentroCusto = LerCampoTabela("CentroCusto", "ZonaTerritorial", "CentroCusto='" & Replace(strCentroCusto, "'", "''") & "'", "*")
                    End If
                End If
            End If

            If blnProcessamentoVesperaFeriado = True Then
                ' Tests the following day, so a day whose next day is a holiday is marked -3.
                blnDiaAnteriorFeriado = DiaFeriado(DateAdd(DateInterval.Day, 1, RsEmp.Rows(i)("Data")), strCamposCentroCusto)
            End If


            ' A holiday (-1) outranks a holiday eve (-3); otherwise Weekday counts from Sunday,
            ' e.g. a plain Wednesday gives 4.
            blnFeriado = DiaFeriado(RsEmp.Rows(i)("Data"), strCamposCentroCusto)
            If blnFeriado = True Then
                intResult = -1
            Else
                If blnDiaAnteriorFeriado = True Then
                    intResult = -3
                Else
                    intResult = Weekday(RsEmp.Rows(i)("Data"), vbSunday)
                End If
            End If
            ' Repeats the classification with the same arguments when a specific territorial zone
            ' applies and the day is not a holiday.
            If intResult <> -1 And strCamposCentroCusto <> "*" Then
                If blnProcessamentoVesperaFeriado = True Then
                    blnDiaAnteriorFeriado = DiaFeriado(DateAdd(DateInterval.Day, 1, RsEmp.Rows(i)("Data")), strCamposCentroCusto)
                End If
                blnFeriado = DiaFeriado(RsEmp.Rows(i)("Data"), strCamposCentroCusto)

                If blnFeriado = True Then
                    intResult = -1
                Else
                    If blnDiaAnteriorFeriado = True Then
                        intResult = -3
                    Else
                        intResult = Weekday(RsEmp.Rows(i)("Data"), vbSunday)
                    End If
                End If
            End If

            ' Starts from the previous row's schedule, or 0 for a new employee.
            intHorDiaTrab = intHorario
            '*** se o proximo empregado ou se a data da linha actual for maior que a encontrada entretanto é porque tem
            '***  de se analisar o novo horario
            '***   caso contrário utilizamos o anterior horario do empregado (caso este nao tenha horario para todo o periodo)
            '***   , e procura-se qual o dia de trabalho
            If dtDiaAnteiorMudanca <= RsEmp.Rows(i)("Data") Or intHorario = 0 Then
                intHorario = verHorarioEmpregadoData(RsEmp.Rows(i)("NumeroEmpregado"), RsEmp.Rows(i)("Data"), dtDiaAnteiorMudanca, intHorDiaTrab, intResult, blnVariosHorariosporDia, intHorario2, intHorario3)
            Else

                ' Otherwise the schedule is kept and only its working day is recalculated for this
                ' date and day type.
                intHorDiaTrab = VerificarHorarioDiaTrabalho(intHorDiaTrab, RsEmp.Rows(i)("Data"), intResult)
            End If

            If strCentroCusto = "" Then

                ' Dates are formatted yyyy-MM-dd inside the chosen delimiter; dtAux uses its
                ' default string conversion.
                lngResultadoExec = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Update DiasProcEmpregado Set FronteiraInicioFimDia=" & aspasCronos & dtAux & aspasCronos & ", DiadeSemana=" & intResult & ", Horario=" & intHorario & ", Horario2=" & intHorario2 & ", Horario3=" & intHorario3 & ", HorarioDiaTrabalho=" & intHorDiaTrab & " WHERE DiasProcEmpregado.NumeroEmpregado=" & RsEmp.Rows(i)("NumeroEmpregado") & " And DiasProcEmpregado.Inicio=" & aspasCronos & Format(RsEmp.Rows(i)("Data"), "yyyy-MM-dd") & aspasCronos)
            Else
                ' Same update, plus CentroCusto with its single quotes doubled.
                lngResultadoExec = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Update DiasProcEmpregado Set FronteiraInicioFimDia=" & aspasCronos & dtAux & aspasCronos & ", DiadeSemana=" & intResult & ", Horario=" & intHorario & ", Horario2=" & intHorario2 & ", Horario3=" & intHorario3 & ", HorarioDiaTrabalho=" & intHorDiaTrab & ", CentroCusto='" & Replace(strCentroCusto, "'", "''") & "'" & " WHERE DiasProcEmpregado.NumeroEmpregado=" & RsEmp.Rows(i)("NumeroEmpregado") & " And DiasProcEmpregado.Inicio=" & aspasCronos & Format(RsEmp.Rows(i)("Data"), "yyyy-MM-dd") & aspasCronos)
            End If

            '*MarcaAcronos Progresso
            If lngEmpregadoAnt <> RsEmp.Rows(i)("NumeroEmpregado") Or i = 0 Then

                ' lngCont counts employees, not rows; the i = 0 test also counts a first employee
                ' numbered 0.
                lngCont = lngCont + 1

                ' Event type 14 skips the progress log.
                If intTipoEvento <> 14 Then
                    sisEventosLog(lngEvento, RsEmp.Rows(i)("NumeroEmpregado"), lngTotalEmpregados, lngCont, dtIniProcessamento, "A verificar.")
                End If
            End If

            lngEmpregadoAnt = RsEmp.Rows(i)("NumeroEmpregado")
        Next
        RsEmp.Clear()

        Exit Sub
TrataErro:
        ' With MsgOk 0 the error is appended, time-stamped, to ErrosWS.txt in the application
        ' folder; otherwise a message box shows it.
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " DiasProcessamento2() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Sub

End Module
