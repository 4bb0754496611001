Partial Module Processamento

    Public Sub DiasProcessamentoEmpregado2Sql(ByVal strSql As String, ByVal dtIniProcessamento As DateTime, ByVal dtFimProcessamento As DateTime, ByVal blnVariosHorariosporDia As Boolean, ByVal intTipoEvento As Integer)

        'FUNCAO:            DiasProcessamentoEmpregado2Sql
        'DESCRIÇÃO:         Função que vai preencher a tabela DiasProcEmpregado com as faltas dos empregados. Com Sql Server
        'PARAMETROS:        strSql(I) - string com a declaração SQL a executar.
        '                   dtIniProcessamento (I) - Data inicial do processamento
        '                   dtFimProcessamento(I) - Data final do processamento
        '                   blnVariosHorariosPorDia(I) - Variável que indica se o processamento trabalha com 3 horários diários.

        On Error GoTo TrataErro

        Dim blnFeriado As Boolean
        Dim blnVesperaFeriado As Boolean
        Dim blnDiaSeguinteFeriado As Boolean
        Dim intHorario1 As Integer
        Dim intHorario2 As Integer
        Dim intHorario3 As Integer

        Dim rsFaltas As New DataTable
        Dim dtFronteiraInicioFimDia As Date
        Dim dtDataInico As DateTime
        Dim rsDiasProcesso As New DataTable
        'Variaveis para o x inicio magico
        Dim intDiadeSemana As Integer
        Dim intHorarioDiaTrabalho As Integer

        Dim lngNumAtribuidos As Long
        Dim lngNumProcessados As Long
        Dim lngCodAuxiliar As Long
        Dim lngCodAuxiliar1 As Long
        Dim strCentroCusto As String

        Dim lngNumParamsUpdate As Long
        Dim strSqlUpdate As String

        Dim strSqlDelete As String
        Dim strFronteiraInicioFimDia As String
        Dim strLimiteLJ As String

        If Principal.BaseSqlCronos <> "" Then
            strFronteiraInicioFimDia = "'"
        Else
            strFronteiraInicioFimDia = "#"
        End If

        strSqlUpdate = "Update HorarioEmpregado Set HorarioEmpregado.Data = Cast(HorarioEmpregado.DataVigor As Date) Where HorarioEmpregado.Data Is Null"

        FastExecNonQuery(strSqlUpdate)

        blnVesperaFeriado = CBool(LerCampoTabela("sisConfiguracaoGeral", "ProcessamentoVesperaFeriado", "Codigo=1", 0))

        rsFaltas = FastExecReader(strSql)

        lngNumAtribuidos = 1

        dtFronteiraInicioFimDia = CDate(LerCampoTabela("SisConfiguracaoGeral", "FronteiraInicioFimDia", "Codigo=1", "#12:00:00 PM#"))

        lngNumProcessados = rsFaltas.Rows.Count

        lngCodAuxiliar = 0

        dtDataInico = #12:00:00 AM#

        For rsFaltas_I = 0 To rsFaltas.Rows.Count - 1

            If intTipoEvento <> 14 Then
                sisEventosLog(lngEvento, CLng(rsFaltas.Rows(rsFaltas_I).Item("NumeroEmpregado")), lngNumProcessados, lngNumAtribuidos, dtIniProcessamento, "A verificar.")
            End If

            If Not IsDBNull(rsFaltas.Rows(rsFaltas_I).Item("Horario")) Then
                intHorario1 = CInt(rsFaltas.Rows(rsFaltas_I).Item("Horario"))
            Else
                intHorario1 = 0
            End If

            strCentroCusto = ""

            strLimiteLJ = "*"

            If IsDBNull(rsFaltas.Rows(rsFaltas_I).Item("CentroCusto")) And Not IsDBNull(rsFaltas.Rows(rsFaltas_I).Item("CentroCustoActual")) Then
                strCentroCusto = CStr(rsFaltas.Rows(rsFaltas_I).Item("CentroCustoActual"))
                strLimiteLJ = CStr(LerCampoTabela("CentroCusto", "ZonaTerritorial", "CentroCusto='" & Replace(strCentroCusto, "'", "''") & "'", "*"))
            ElseIf Not IsDBNull(rsFaltas.Rows(rsFaltas_I).Item("CentroCustoActual")) Then
                strCentroCusto = CStr(rsFaltas.Rows(rsFaltas_I).Item("CentroCustoActual"))
                If rsFaltas.Rows(rsFaltas_I).Item("CentroCusto") <> rsFaltas.Rows(rsFaltas_I).Item("CentroCustoActual") Then
                    strLimiteLJ = CStr(LerCampoTabela("CentroCusto", "ZonaTerritorial", "CentroCusto='" & Replace(strCentroCusto, "'", "''") & "'", "*"))
                End If

            End If

            If blnVesperaFeriado = True Then
                blnDiaSeguinteFeriado = DiaFeriado(DateAdd(DateInterval.Day, 1, CDate(rsFaltas.Rows(rsFaltas_I).Item("Data"))), strLimiteLJ)
            End If

            blnFeriado = DiaFeriado(CDate(rsFaltas.Rows(rsFaltas_I).Item("Data")), strLimiteLJ)

            If blnFeriado = True Then
                intDiadeSemana = -1
            Else
                If blnDiaSeguinteFeriado = True Then
                    intDiadeSemana = -3
                Else
                    intDiadeSemana = Weekday(CDate(rsFaltas.Rows(rsFaltas_I).Item("Data")))
                End If
            End If

            If intDiadeSemana <> -1 And strLimiteLJ <> "*" Then
                If blnVesperaFeriado = True Then
                    blnDiaSeguinteFeriado = DiaFeriado(DateAdd(DateInterval.Day, 1, CDate(rsFaltas.Rows(rsFaltas_I).Item("Data"))), strLimiteLJ)
                End If

                blnFeriado = DiaFeriado(CDate(rsFaltas.Rows(rsFaltas_I).Item("Data")), strLimiteLJ)

                If blnFeriado = True Then
                    intDiadeSemana = -1
                Else
                    If blnDiaSeguinteFeriado = True Then
                        intDiadeSemana = -3
                    Else
                        intDiadeSemana = Weekday(CDate(rsFaltas.Rows(rsFaltas_I).Item("Data")))
                    End If
                End If

            End If

            intHorarioDiaTrabalho = intHorario1

            If dtDataInico <= rsFaltas.Rows(rsFaltas_I).Item("Data") Or intHorario1 = 0 Then
                intHorario1 = verHorarioEmpregadoData(CLng(rsFaltas.Rows(rsFaltas_I).Item("NumeroEmpregado")), CDate(rsFaltas.Rows(rsFaltas_I).Item("Data")), dtDataInico, intHorarioDiaTrabalho, intDiadeSemana, blnVariosHorariosporDia, intHorario2, intHorario3)
            Else
                intHorarioDiaTrabalho = VerificarHorarioDiaTrabalho(intHorarioDiaTrabalho, CDate(rsFaltas.Rows(rsFaltas_I).Item("Data")), intDiadeSemana)
            End If

            intHorarioDiaTrabalho = VerificarHorarioDiaTrabalho(intHorarioDiaTrabalho, CDate(rsFaltas.Rows(rsFaltas_I).Item("Data")), intDiadeSemana)

            If blnVariosHorariosporDia = True And intHorarioDiaTrabalho > 0 Then

                strSqlUpdate = "Select dbo.Horario2(DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio, " & intHorario1 & ") From DiasProcEmpregado Where DiasProcEmpregado.NumeroEmpregado=" & rsFaltas.Rows(rsFaltas_I).Item("NumeroEmpregado") & " And DiasProcEmpregado.Inicio='" & Format(rsFaltas.Rows(rsFaltas_I).Item("Data"), "yyyy-MM-dd") & "'"
                intHorario2 = Val(FastExecScalar(strSqlUpdate) & "")
                intHorario3 = 0

                If intHorario2 > 0 Then
                    strSqlUpdate = "Select dbo.Horario2(DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio, " & intHorario1 & ", " & intHorario2 & ") From DiasProcEmpregado Where DiasProcEmpregado.NumeroEmpregado=" & rsFaltas.Rows(rsFaltas_I).Item("NumeroEmpregado") & " And DiasProcEmpregado.Inicio='" & Format(rsFaltas.Rows(rsFaltas_I).Item("Data"), "yyyy-MM-dd") & "'"
                    intHorario3 = Val(FastExecScalar(strSqlUpdate) & "")
                End If

            End If

            If strCentroCusto = "" Then

                strSqlDelete = "Update DiasProcEmpregado Set DiasProcEmpregado.FronteiraInicioFimDia=" & strFronteiraInicioFimDia & dtFronteiraInicioFimDia & strFronteiraInicioFimDia & _
                                ", DiasProcEmpregado.DiadeSemana=" & intDiadeSemana & _
                                ", DiasProcEmpregado.Horario1=" & intHorario1 & _
                                ", DiasProcEmpregado.Horario2=" & intHorario2 & _
                                ", DiasProcEmpregado.Horario3=" & intHorario3 & _
                                ", DiasProcEmpregado.HorarioDiaTrabalho=" & intHorarioDiaTrabalho & _
                                " WHERE DiasProcEmpregado.NumeroEmpregado=" & rsFaltas.Rows(rsFaltas_I).Item("NumeroEmpregado") & " And DiasProcEmpregado.Inicio=" & strFronteiraInicioFimDia & Format(rsFaltas.Rows(rsFaltas_I).Item("Data"), "yyyy-MM-dd") & strFronteiraInicioFimDia

                lngNumParamsUpdate = FastExecNonQuery(strSqlDelete)

            Else

                strSqlDelete = "Update DiasProcEmpregado Set DiasProcEmpregado.FronteiraInicioFimDia=" & strFronteiraInicioFimDia & dtFronteiraInicioFimDia & strFronteiraInicioFimDia & _
                                ", DiasProcEmpregado.DiadeSemana=" & intDiadeSemana & _
                                ", DiasProcEmpregado.Horario1=" & intHorario1 & _
                                ", DiasProcEmpregado.Horario2=" & intHorario2 & _
                                ", DiasProcEmpregado.Horario3=" & intHorario3 & _
                                ", DiasProcEmpregado.HorarioDiaTrabalho=" & intHorarioDiaTrabalho & _
                                ", CentroCusto='" & Replace(strCentroCusto, "'", "''") & "'" & _
                                " WHERE DiasProcEmpregado.NumeroEmpregado=" & rsFaltas.Rows(rsFaltas_I).Item("NumeroEmpregado") & " And DiasProcEmpregado.Inicio=" & strFronteiraInicioFimDia & Format(rsFaltas.Rows(rsFaltas_I).Item("Data"), "yyyy-MM-dd") & strFronteiraInicioFimDia

                lngNumParamsUpdate = FastExecNonQuery(strSqlDelete)

            End If

            lngCodAuxiliar1 = CLng(rsFaltas.Rows(rsFaltas_I).Item("NumeroEmpregado"))

            lngNumAtribuidos = lngNumAtribuidos + 1

        Next rsFaltas_I

        rsFaltas.Clear()

        Exit Sub

TrataErro:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " DiasProcessamento2() " & Err.Description)
            Resume Next
        End If

        MsgBox(Err.Description)

    End Sub

    Public Sub DiasProcEmpregadoRegistosDia(ByVal strFiltro As String, ByVal dtDataInicio As DateTime, ByVal dtDataFim As DateTime, ByVal lngEvento As Long, ByVal strFiltroEmpregados As String)

        'FUNCAO:            DiasProcEmpregadoRegistosDia
        'DESCRIÇÃO:         Função que actualiza o campo RegistosDia na tabela de DiasProcEmpregado 
        'PARAMETROS:        strFiltro (I)- String que contem um filtro qpara os empregados a processar, vazio no caso de serem todos.
        '                   dtDataInicio(I) - Data ínicial do processamento.
        '                   dtDataFim(I) - Data final do processamento.

        On Error GoTo TrataErro

        Dim rsRegistosDia As New DataTable
        Dim rsDiasProcesso As New DataTable
        Dim intNumRegistosPonto As Integer
        Dim lngEmpregadoAnt As Long
        Dim strSql As String

        Dim strFronteiraInicioFimDia As String

        If Principal.BaseSqlCronos <> "" Then
            strFronteiraInicioFimDia = "'"
        Else
            strFronteiraInicioFimDia = "#"
        End If

        If strFiltro <> "" Then
            strFiltro = StrTran(strFiltro, "DiasProcEmpregado.NumeroEmpregado", "qryPontoRegistosDia.NumeroEmpregado", 0, 0)
            If Left(strFiltro, 5) = " And " Then strFiltro = Mid(strFiltro, 5)
        End If

        If lngEvento <> 0 And Val(strFiltroEmpregados) <> 0 Then
            strSql = "SELECT qryPontoRegistosDia.NumeroEmpregado, qryPontoRegistosDia.Data, qryPontoRegistosDia.NumeroPicagens " & _
                     "From qryPontoRegistosDia, DiasProcEmpregado " & _
                     "Where qryPontoRegistosDia.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado " & _
                     "And qryPontoRegistosDia.Data = DiasProcEmpregado.Inicio " & _
                     "And (DiasProcEmpregado.RegistosDia Is Null Or qryPontoRegistosDia.NumeroPicagens <> DiasProcEmpregado.RegistosDia)" & _
                     IIf(strFiltro <> "", " And ", "") & strFiltro & _
                     " And qryPontoRegistosDia.NumeroEmpregado In (" & strFiltroEmpregados & ")" & _
                     " And qryPontoRegistosDia.Data >= " & strFronteiraInicioFimDia & Format(dtDataInicio, "yyyy-MM-dd") & strFronteiraInicioFimDia & _
                     " And qryPontoRegistosDia.Data <= " & strFronteiraInicioFimDia & Format(dtDataFim, "yyyy-MM-dd") & strFronteiraInicioFimDia & _
                     " Group By qryPontoRegistosDia.NumeroEmpregado, qryPontoRegistosDia.Data, qryPontoRegistosDia.NumeroPicagens" & _
                     " Order By qryPontoRegistosDia.NumeroEmpregado, qryPontoRegistosDia.Data"

        Else
            strSql = "SELECT qryPontoRegistosDia.NumeroEmpregado, qryPontoRegistosDia.Data, qryPontoRegistosDia.NumeroPicagens " & _
                     "From qryPontoRegistosDia, DiasProcEmpregado " & _
                     "Where qryPontoRegistosDia.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado " & _
                     "And qryPontoRegistosDia.Data = DiasProcEmpregado.Inicio " & _
                     "And (DiasProcEmpregado.RegistosDia Is Null Or qryPontoRegistosDia.NumeroPicagens <> DiasProcEmpregado.RegistosDia)" & _
                     IIf(strFiltro <> "", " And ", "") & strFiltro & _
                     " And qryPontoRegistosDia.Data >= " & strFronteiraInicioFimDia & Format(dtDataInicio, "yyyy-MM-dd") & strFronteiraInicioFimDia & _
                     " And qryPontoRegistosDia.Data <= " & strFronteiraInicioFimDia & Format(dtDataFim, "yyyy-MM-dd") & strFronteiraInicioFimDia & _
                     " Group By qryPontoRegistosDia.NumeroEmpregado, qryPontoRegistosDia.Data, qryPontoRegistosDia.NumeroPicagens" & _
                     " Order By qryPontoRegistosDia.NumeroEmpregado, qryPontoRegistosDia.Data"

        End If

        rsRegistosDia = FastExecReader(strSql)

        lngEmpregadoAnt = 0

        For rsRegistosDia_I = 0 To rsRegistosDia.Rows.Count - 1

            If Not IsDBNull(rsRegistosDia.Rows(rsRegistosDia_I).Item("NumeroPicagens")) Then
                intNumRegistosPonto = CInt(rsRegistosDia.Rows(rsRegistosDia_I).Item("NumeroPicagens"))
            Else
                intNumRegistosPonto = 0
            End If

            FastExecReader("UPDATE DiasProcEmpregado SET DiasProcEmpregado.RegistosDia = " & intNumRegistosPonto & _
                           " Where DiasProcEmpregado.NumeroEmpregado=" & rsRegistosDia.Rows(rsRegistosDia_I).Item("NumeroEmpregado") & _
                           " And DiasProcEmpregado.Inicio=" & strFronteiraInicioFimDia & Format(rsRegistosDia.Rows(rsRegistosDia_I).Item("Data"), "yyyy-MM-dd") & strFronteiraInicioFimDia)

            lngEmpregadoAnt = CLng(rsRegistosDia.Rows(rsRegistosDia_I).Item("NumeroEmpregado"))

        Next rsRegistosDia_I

        rsRegistosDia.Clear()

        Exit Sub

TrataErro:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " DiasProcEmpregadoRegistosDia() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Sub

End Module
