Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.OLEDB

Partial Module Processamento
    Public Sub DiasProcessamentoEmpregado2Sql(strSql As String, _
                                              dtIniProcessamento As Date, _
                                              dtFimProcessamento As Date, _
                                              blnVariosHorariosporDia As Boolean, _
                                              intTipoEvento As Integer)

        ' Se não foi escolhido o filtro de Centro de Custo, analisa os ultimos que o usuario atribuiu
        Dim blnDiaSeguinteFeriado As Boolean
        Dim intHor2 As Integer
        Dim intHor3 As Integer

        On Error GoTo TrataErro

        Dim blnTrabalho As Boolean
        Dim blnFeriadoVespera As Boolean
        Dim tblDiasProc As New DataTable
        Dim dtFronteiraInicioFimdia As Date
        Dim dtVariosHorarios As Date
        Dim tblVariosHorarios As New DataTable
        Dim k As Integer
        Dim intDiadeSemana As Integer
        Dim intHorario As Integer
        Dim intHorTrabalho As Integer
        Dim lngPasso As Long
        Dim lngNumeroEmpregado As Long
        Dim lngNumeroRegistos As Long
        Dim lngNumeroPassos As Long
        Dim strCentroCusto As String
        Dim strDelimitador As String

        If BaseSqlCronos <> "" Then
            strDelimitador = "'"
        Else
            strDelimitador = "#"
        End If

        Dim strSqlComando As String = "Update HorarioEmpregado Set HorarioEmpregado.Data = Cast(HorarioEmpregado.DataVigor As Date) Where HorarioEmpregado.Data Is Null"
        DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strSqlComando)

        blnFeriadoVespera = LordaVex.FuncoesWeb.LerCampoTabela("sisConfiguracaoGeral", "ProcessamentoVesperaFeriado", "Codigo=1", 0)

        tblDiasProc = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)

        lngPasso = 1
        dtFronteiraInicioFimdia = LordaVex.FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "FronteiraInicioFimDia", "Codigo=1", "#12:00:00 PM#")

        lngNumeroPassos = tblDiasProc.Rows.Count

        lngNumeroEmpregado = 0

        dtVariosHorarios = Nothing

        k = 0
        Do While k < tblDiasProc.Rows.Count

            If intTipoEvento <> 14 Then
                Call LordaVex.FuncoesWeb.sisEventosLog(lngEvento, tblDiasProc.Rows(k)("NumeroEmpregado"), lngNumeroPassos, lngPasso, dtIniProcessamento, "A verificar.")
            End If

            If IsDBNull(tblDiasProc.Rows(k)("Horario")) = False Then
                intHorario = tblDiasProc.Rows(k)("Horario")
            Else
                intHorario = 0
            End If

            strCentroCusto = ""
            Dim strZonaTerritorial As String = "*"
            ' 14/12/2011. Alterado para ficar igual ao Processamento.vb
            If (IsDBNull(tblDiasProc.Rows(k)("CentroCusto")) = True And IsDBNull(tblDiasProc.Rows(k)("CentroCustoActual")) = False) Then
                strCentroCusto = tblDiasProc.Rows(k)("CentroCustoActual")
                strZonaTerritorial = LordaVex.FuncoesWeb.LerCampoTabela("CentroCusto", "ZonaTerritorial", "CentroCusto='" & Replace(strCentroCusto, "'", "''") & "'", "*")
            Else
                If IsDBNull(tblDiasProc.Rows(k)("CentroCustoActual")) = False Then
                    strCentroCusto = tblDiasProc.Rows(k)("CentroCustoActual")
                    If tblDiasProc.Rows(k)("CentroCusto") <> tblDiasProc.Rows(k)("CentroCustoActual") Then
                        strZonaTerritorial = LordaVex.FuncoesWeb.LerCampoTabela("CentroCusto", "ZonaTerritorial", "CentroCusto='" & Replace(strCentroCusto, "'", "''") & "'", "*")
                    End If
                End If
            End If

            If blnFeriadoVespera Then
                blnDiaSeguinteFeriado = Funcoes.DiaFeriado(DateAdd(DateInterval.Day, 1, CDate(tblDiasProc.Rows(k)("Data"))), strZonaTerritorial)
            End If

            blnTrabalho = Funcoes.DiaFeriado(tblDiasProc.Rows(k)("Data"), strZonaTerritorial)

            If blnTrabalho Then
                intDiadeSemana = -1
            ElseIf blnDiaSeguinteFeriado Then
                intDiadeSemana = -3
            Else
                intDiadeSemana = Weekday(tblDiasProc.Rows(k)("Data"), vbSunday)
            End If

            If intDiadeSemana <> -1 And strZonaTerritorial <> "*" Then
                If blnFeriadoVespera Then
                    blnDiaSeguinteFeriado = Funcoes.DiaFeriado(DateAdd(DateInterval.Day, 1, CDate(tblDiasProc.Rows(k)("Data"))), strZonaTerritorial)
                End If
                blnTrabalho = Funcoes.DiaFeriado(tblDiasProc.Rows(k)("Data"), strZonaTerritorial)
                If blnTrabalho Then
                    intDiadeSemana = -1
                ElseIf blnDiaSeguinteFeriado Then
                    intDiadeSemana = -3
                Else
                    intDiadeSemana = Weekday(tblDiasProc.Rows(k)("Data"), vbSunday)
                End If
            End If

            If lngNumeroEmpregado <> tblDiasProc.Rows(k)("NumeroEmpregado") Then intHorario = 0
            intHor2 = 0
            intHor3 = 0
            intHorTrabalho = intHorario

            If dtVariosHorarios <= tblDiasProc.Rows(k)("Data") Or intHorario = 0 Then
                intHorario = Funcoes.verHorarioEmpregadoData(tblDiasProc.Rows(k)("NumeroEmpregado"), tblDiasProc.Rows(k)("Data"), dtVariosHorarios, intHorTrabalho, intDiadeSemana, blnVariosHorariosporDia, intHor2, intHor3)
            Else
                intHorTrabalho = Funcoes.VerificarHorarioDiaTrabalho(intHorTrabalho, tblDiasProc.Rows(k)("Data"), intDiadeSemana)
            End If

            intHorTrabalho = Funcoes.VerificarHorarioDiaTrabalho(intHorTrabalho, tblDiasProc.Rows(k)("Data"), intDiadeSemana)

            If blnVariosHorariosporDia And intHorTrabalho > 0 Then
                strSqlComando = "Select dbo.Horario2(DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio, " & intHorario & ") From DiasProcEmpregado Where DiasProcEmpregado.NumeroEmpregado=" & tblDiasProc.Rows(k)("NumeroEmpregado") & " And DiasProcEmpregado.Inicio='" & Format(tblDiasProc.Rows(k)("Data"), "yyyy-MM-dd") & "'"
                intHor2 = CInt(Val(DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(strSqlComando) & ""))
                If intHor2 > 0 Then
                    strSqlComando = "Select dbo.Horario2(DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio, " & intHorario & ", " & intHor2 & ") From DiasProcEmpregado Where DiasProcEmpregado.NumeroEmpregado=" & tblDiasProc.Rows(k)("NumeroEmpregado") & " And DiasProcEmpregado.Inicio='" & Format(tblDiasProc.Rows(k)("Data"), "yyyy-MM-dd") & "'"
                    intHor3 = CInt(Val(DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(strSqlComando) & ""))
                End If
            End If

            If strCentroCusto = "" Then
                strSqlComando = "Update DiasProcEmpregado Set DiasProcEmpregado.FronteiraInicioFimDia=" & strDelimitador & dtFronteiraInicioFimdia & strDelimitador _
                         & ", DiasProcEmpregado.DiadeSemana=" & intDiadeSemana & _
                         ", DiasProcEmpregado.Horario1=" & intHorario & _
                         ", DiasProcEmpregado.Horario2=" & intHor2 & _
                         ", DiasProcEmpregado.Horario3=" & intHor3 & _
                         ", DiasProcEmpregado.HorarioDiaTrabalho=" & intHorTrabalho & _
                         " WHERE DiasProcEmpregado.NumeroEmpregado=" & tblDiasProc.Rows(k)("NumeroEmpregado") & " And DiasProcEmpregado.Inicio=" & strDelimitador & Format(tblDiasProc.Rows(k)("Data"), "yyyy-MM-dd") & strDelimitador

                lngNumeroRegistos = DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strSqlComando)
            Else
                strSqlComando = "Update DiasProcEmpregado Set DiasProcEmpregado.FronteiraInicioFimDia=" & strDelimitador & dtFronteiraInicioFimdia & strDelimitador _
                         & ", DiasProcEmpregado.DiadeSemana=" & intDiadeSemana & _
                         ", DiasProcEmpregado.Horario1=" & intHorario & _
                         ", DiasProcEmpregado.Horario2=" & intHor2 & _
                         ", DiasProcEmpregado.Horario3=" & intHor3 & _
                         ", DiasProcEmpregado.HorarioDiaTrabalho=" & intHorTrabalho & _
                         ", CentroCusto='" & Replace(strCentroCusto, "'", "''") & "'" & _
                         " WHERE DiasProcEmpregado.NumeroEmpregado=" & tblDiasProc.Rows(k)("NumeroEmpregado") & " And DiasProcEmpregado.Inicio=" & strDelimitador & Format(tblDiasProc.Rows(k)("Data"), "yyyy-MM-dd") & strDelimitador

                lngNumeroRegistos = DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strSqlComando)
            End If

            lngNumeroEmpregado = tblDiasProc.Rows(k)("NumeroEmpregado")

            k = k + 1
            lngPasso = lngPasso + 1

        Loop

        Call tblDiasProc.Clear()
        Exit Sub
TrataErro:
        If MsgOk = 0 Then
            Call LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " " & "DiasProcessamento2() " & Err.Description)
            Resume Next
        End If
        MsgBox(Err.Description)

    End Sub

    Public Sub DiasProcEmpregadoRegistosDia(strFiltro As String, dtDataInicio As Date, dtDataFim As Date, lngEvento As Long, strFiltroEmpregados As String)

        On Error GoTo TrataErro

        Dim tblRegistosDia As New DataTable
        Dim tblUpdate As New DataTable
        Dim i As Integer
        Dim intRegistosDia As Integer
        Dim lngNumeroEmpregado As Long
        Dim strSQL As String
        Dim strDelimitador As String

        If BaseSqlCronos <> "" Then
            strDelimitador = "'"
        Else
            strDelimitador = "#"
        End If

        If strFiltro <> "" Then
            strFiltro = LordaVex.FuncoesWeb.StrTran(strFiltro, "DiasProcEmpregado.NumeroEmpregado", "qryPontoRegistosDia.NumeroEmpregado", 0, 0)
            If Left(strFiltro, 5) = " And " Then
                strFiltro = Mid(strFiltro, 5)
            End If
        End If

        If lngEvento <> 0 And Val(strFiltroEmpregados) <> 0 Then
            strSQL = "SELECT qryPontoRegistosDia.NumeroEmpregado, qryPontoRegistosDia.Data, qryPontoRegistosDia.NumeroPicagens" & _
                     " From qryPontoRegistosDia, DiasProcEmpregado" & _
                     " Where qryPontoRegistosDia.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado" & _
                     " And qryPontoRegistosDia.Data = DiasProcEmpregado.Inicio" & _
                     " And (DiasProcEmpregado.RegistosDia Is Null Or qryPontoRegistosDia.NumeroPicagens <> DiasProcEmpregado.RegistosDia)" & _
                     IIf(strFiltro <> "", " And ", "") & strFiltro & _
                     " And qryPontoRegistosDia.NumeroEmpregado In (" & strFiltroEmpregados & ")" & _
                     " And qryPontoRegistosDia.Data >= " & strDelimitador & Format(dtDataInicio, "yyyy-MM-dd") & strDelimitador & _
                     " And qryPontoRegistosDia.Data <= " & strDelimitador & Format(dtDataFim, "yyyy-MM-dd") & strDelimitador & _
                     " Group By qryPontoRegistosDia.NumeroEmpregado, qryPontoRegistosDia.Data, qryPontoRegistosDia.NumeroPicagens" & _
                     " Order By qryPontoRegistosDia.NumeroEmpregado, qryPontoRegistosDia.Data"
        Else
            strSQL = "SELECT qryPontoRegistosDia.NumeroEmpregado, qryPontoRegistosDia.Data, qryPontoRegistosDia.NumeroPicagens" & _
                     " From qryPontoRegistosDia, DiasProcEmpregado" & _
                     " Where qryPontoRegistosDia.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado" & _
                     " And qryPontoRegistosDia.Data = DiasProcEmpregado.Inicio" & _
                     " And (DiasProcEmpregado.RegistosDia Is Null Or qryPontoRegistosDia.NumeroPicagens <> DiasProcEmpregado.RegistosDia)" & _
                     IIf(strFiltro <> "", " And ", "") & strFiltro & _
                     " And qryPontoRegistosDia.Data >= " & strDelimitador & Format(dtDataInicio, "yyyy-MM-dd") & strDelimitador & _
                     " And qryPontoRegistosDia.Data <= " & strDelimitador & Format(dtDataFim, "yyyy-MM-dd") & strDelimitador & _
                     " Group By qryPontoRegistosDia.NumeroEmpregado, qryPontoRegistosDia.Data, qryPontoRegistosDia.NumeroPicagens" & _
                     " Order By qryPontoRegistosDia.NumeroEmpregado, qryPontoRegistosDia.Data"
        End If
        tblRegistosDia = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSQL)

        lngNumeroEmpregado = 0

        For i = 0 To tblRegistosDia.Rows.Count - 1

            If lngNumeroEmpregado <> tblRegistosDia.Rows(i)("NumeroEmpregado") Then
            End If

            If IsDBNull(tblRegistosDia.Rows(i)("NumeroPicagens")) = False Then
                intRegistosDia = tblRegistosDia.Rows(i)("NumeroPicagens")
            Else
                intRegistosDia = 0
            End If

            DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("UPDATE DiasProcEmpregado SET DiasProcEmpregado.RegistosDia = " & intRegistosDia & " Where DiasProcEmpregado.NumeroEmpregado=" & tblRegistosDia.Rows(i)("NumeroEmpregado") & " And DiasProcEmpregado.Inicio=" & strDelimitador & Format(tblRegistosDia.Rows(i)("Data"), "yyyy-MM-dd") & strDelimitador)

            lngNumeroEmpregado = tblRegistosDia.Rows(i)("NumeroEmpregado")

        Next

        Call tblRegistosDia.Clear()
        Exit Sub
TrataErro:
        If MsgOk = 0 Then
            Call LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " " & "DiasProcEmpregadoRegistosDia() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

    End Sub

End Module
