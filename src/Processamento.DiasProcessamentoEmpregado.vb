Partial Module Processamento

    Public Sub DiasProcessamentoEmpregado(ByVal lngEmpregadoIni As Long, ByVal lngEmpregadoFim As Long, ByVal dtIniProcessamento As Date, ByVal dtFimProcessamento As Date, ByVal TodosEmpregados As Boolean _
                                          , intTipoEvento As Integer, lngEvento As Long, lngExecutadoPor As Long)
        Dim blnVesperaFeriadoMeiaHora As Boolean = False
        Dim blnEstado As Boolean
        Dim rsDias As New DataTable
        Dim rsEmpregados As New DataTable
        Dim rsTemp As New DataTable
        Dim rsTmp As DataTable
        Dim StrCentroCusto As String
        Dim strFiltroEmpregado1 As String
        Dim strSQL As String
        Dim intIndice As Integer
        Dim Delimitador As String

        Dim datInicio As Date
        Dim datInicioProcessamento As Date
        Dim lngLin As Integer
        Dim lngNumErrr As Long
        Dim lngDiaActual As Date
        Dim lngTotalEmpregados As Long
        Dim strEventosModulos As String
        Dim strCriterioEmpregados As String
        Dim i As Integer

        Dim blnResultado As Boolean
        Dim strNomeRotina As String
        Dim rs_Aux As DataTable

        On Error GoTo TrataErro

        If Principal.MsgOk = 2 Then MsgBox("Inicio cálculo de diaProcEmpregado. Filtro: Empregado " & lngEmpregadoIni & " a " & lngEmpregadoFim & " Data de " & dtIniProcessamento & " a " & dtFimProcessamento, vbInformation, "Informação")

        strNomeRotina = "WelnoLia"
        Delimitador = IIf(Principal.BaseSqlCronos <> "", "'", "#")

        Funcoes.RegistaComputador(strNomeRotina)
        LordaVex.FuncoesWeb.AlteraCampoTabela("sisUtilizadoresLogon", "Lock", 6, "sisUtilizadoresLogon.Aplicacao='" & strNomeRotina & "' And sisUtilizadoresLogon.NumeroEmpregado=" & Str(Principal.lngUtilizadorActual) & " AND sisUtilizadoresLogon.NomeComputador='" & LordaVex.FuncoesWeb.NomeComputador & "'")

        If dtIniProcessamento = Nothing Then

            rsDias = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT DiasProcessamento.Dia From DiasProcessamento Order By DiasProcessamento.Dia")

            If rsDias.Rows.Count <> 0 Then
                dtIniProcessamento = CDate(rsDias.Rows(0)("Dia"))
                dtFimProcessamento = CDate(rsDias.Rows(rsDias.Rows.Count - 1)("Dia"))
            End If
            rsDias.Clear()
        Else
            If dtFimProcessamento = Nothing Then

                rsDias = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT Top 1 DiasProcEmpregado.Inicio As Data From DiasProcEmpregado Order By DiasProcEmpregado.Inicio Desc")
                If rsDias.Rows.Count <> 0 Then dtFimProcessamento = CDate(rsDias.Rows(0)("Data"))

                rsDias.Clear()
            End If
        End If

        If dtIniProcessamento = Nothing Then dtIniProcessamento = Now
        If dtFimProcessamento = Nothing Then dtFimProcessamento = Now

        datInicio = Now

        LordaVex.FuncoesWeb.RegistaAccao("WelnoLia, Início Evento 15 '" & Principal.lngUtilizadorActual & "' Local: '" & LordaVex.FuncoesWeb.NomeComputador & "' Filtro: Emp. entre " & lngEmpregadoIni & " e " & lngEmpregadoFim & " Período entre " & dtIniProcessamento & " e " & dtFimProcessamento)
        LerFeriados(dtIniProcessamento, DateAdd(DateInterval.Day, 1, dtFimProcessamento))

        strFiltroEmpregado1 = IIf(lngEmpregadoIni = 0, "", " And HorarioEmpregado.NumeroEmpregado>=" & lngEmpregadoIni & " And HorarioEmpregado.NumeroEmpregado<=" & lngEmpregadoFim)

        strSQL = "SELECT Count(HorarioEmpregado.Data) As NumHorarios From HorarioEmpregado Where HorarioEmpregado.Data <= " & Delimitador & Format$(dtFimProcessamento, "yyyy-MM-dd") & Delimitador & strFiltroEmpregado1 & " Group By HorarioEmpregado.NumeroEmpregado, HorarioEmpregado.Data"

        rs_Aux = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSQL)

        intIndice = 0
        Do While intIndice < rs_Aux.Rows.Count
            blnVesperaFeriadoMeiaHora = rs_Aux.Rows(intIndice)("NumHorarios") >= 2
            If blnVesperaFeriadoMeiaHora Then
                intIndice = rs_Aux.Rows.Count
            End If
            intIndice = intIndice + 1
        Loop

        ' Actualiza o Horario no dia a vespera do feriado de meio dia

        blnEstado = CBool(LordaVex.FuncoesWeb.LerCampoTabela("sisConfiguracaoGeral", "ProcessamentoVesperaFeriado", "Codigo=1", 0))
        If blnEstado Then

            lngDiaActual = dtIniProcessamento

            Do Until lngDiaActual > dtFimProcessamento
                If DiaFeriado(DateAdd(DateInterval.Day, 1, lngDiaActual), "*") Then
                    LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Update DiasProcEmpregado Set Horario = Null Where DiadeSemana <> -3" & IIf(Principal.strFiltroEntrada <> "", " And ", "") & Principal.strFiltroEntrada & IIf(lngEmpregadoIni = 0, "", " And DiasProcEmpregado.NumeroEmpregado>=" & lngEmpregadoIni & " And DiasProcEmpregado.NumeroEmpregado<=" & lngEmpregadoFim) & " And DiasProcEmpregado.Inicio=" & Delimitador & Format$(lngDiaActual, "yyyy-MM-dd") & Delimitador)
                End If
                lngDiaActual = DateAdd("d", 1, lngDiaActual)
            Loop

        Else

            If LordaVex.FuncoesWeb.LerCampoTabela("DiasProcEmpregado", "DiadeSemana", "DiadeSemana=-3", 0) <> 0 Then
                LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Update DiasProcEmpregado Set Horario = Null Where DiadeSemana = -3" & IIf(Principal.strFiltroEntrada <> "", " And ", "") & Principal.strFiltroEntrada & " And DiasProcEmpregado.Inicio >= " & Delimitador & Format$(dtIniProcessamento, "yyyy-MM-dd") & Delimitador & " And DiasProcEmpregado.Inicio <= " & Delimitador & Format$(dtFimProcessamento, "yyyy-MM-dd") & Delimitador)
            End If
        End If

        datInicioProcessamento = Now
        lngLin = DateDiff(DateInterval.Day, dtIniProcessamento, dtFimProcessamento) + 1

        strEventosModulos = LersisEventosPessoal(lngEvento)

        strFiltroEmpregado1 = IIf(lngEmpregadoIni = 0, "", " And Pessoal.NumeroEmpregado>=" & lngEmpregadoIni & " And Pessoal.NumeroEmpregado<=" & lngEmpregadoFim)

        If Principal.strFiltroEntrada <> "" Then Principal.strFiltroEntrada = " " & Principal.strFiltroEntrada
        If InStr(1, Principal.strFiltroEntrada, " NumeroEmpregado") <> 0 Then Principal.strFiltroEntrada = LordaVex.FuncoesWeb.StrTran(Principal.strFiltroEntrada, " NumeroEmpregado", " Pessoal.NumeroEmpregado", 0, 0)

        If strFiltroEmpregado1 = "" And Principal.strFiltroEntrada <> "" Then
            strFiltroEmpregado1 = (" And " & Principal.strFiltroEntrada)
        End If

        If lngEvento <> 0 And Val(strEventosModulos) <> 0 Then
            strSQL = "SELECT NumeroEmpregado From Pessoal Where Pessoal.NumeroEmpregado >= 1 And (Demissao Is Null Or Demissao > " & Delimitador & Format$(dtIniProcessamento, "yyyy-MM-dd") & Delimitador & ")" & strFiltroEmpregado1 & " And Pessoal.NumeroEmpregado In (" & strEventosModulos & ") Order By Pessoal.NumeroEmpregado"
            rsEmpregados = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSQL)
        Else
            strSQL = "SELECT NumeroEmpregado From Pessoal Where Pessoal.NumeroEmpregado >= 1 And (Demissao Is Null Or Demissao > " & Delimitador & Format$(dtIniProcessamento, "yyyy-MM-dd") & Delimitador & ")" & strFiltroEmpregado1 & " Order By Pessoal.NumeroEmpregado"
            rsEmpregados = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSQL)
        End If

        If rsEmpregados.Rows.Count > 0 Then Principal.lngTotalEmpregados = rsEmpregados.Rows.Count


        lngTotalEmpregados = 1
        i = 0
        Do While i < rsEmpregados.Rows.Count
            If Not (intTipoEvento = 14) Then LordaVex.FuncoesWeb.sisEventosLog(lngEvento, rsEmpregados.Rows(i)("NumeroEmpregado"), Principal.lngTotalEmpregados, lngTotalEmpregados, dtIniProcessamento, "A verificar.")

            rsTmp = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT Count(DiasProcEmpregado.Inicio) As Dias From DiasProcEmpregado Where DiasProcEmpregado.NumeroEmpregado=" & rsEmpregados.Rows(i)("NumeroEmpregado") & " And DiasProcEmpregado.Inicio >= " & Delimitador & Format$(dtIniProcessamento, "yyyy-MM-dd") & Delimitador & " And DiasProcEmpregado.Inicio <= " & Delimitador & Format$(dtFimProcessamento, "yyyy-MM-dd") & Delimitador)

            If rsTmp.Rows.Count <> 0 Then
                blnResultado = (rsTmp.Rows(0)("Dias") <> lngLin)
            Else : blnResultado = True : End If
            rsTmp.Clear()


            If blnResultado Then

                lngDiaActual = dtIniProcessamento
                Do While lngDiaActual <= dtFimProcessamento And lngDiaActual <> Nothing

                    If LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar("Select NumeroEmpregado From DiasProcEmpregado Where NumeroEmpregado=" & rsEmpregados.Rows(i)("NumeroEmpregado") & " And Inicio=" & Delimitador & Format$(lngDiaActual, "yyyy-MM-dd") & Delimitador) & "" = "" Then

                        lngNumErrr = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("INSERT INTO DiasProcEmpregado ( NumeroEmpregado, Inicio, RegistosDia) Values(" & rsEmpregados.Rows(i)("NumeroEmpregado") & ", " & Delimitador & Format$(lngDiaActual, "yyyy-MM-dd") & Delimitador & ", 0)")
                    End If
                    lngDiaActual = DateAdd(DateInterval.Day, 1, lngDiaActual)
                Loop
            End If


            lngTotalEmpregados = lngTotalEmpregados + 1
            i = i + 1
        Loop
        rsEmpregados.Clear()

        If Principal.dblCentroCustoData Then
            StrCentroCusto = " (select Top 1 PessoalCentroCusto.CentroCusto from PessoalCentroCusto where PessoalCentroCusto.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado And PessoalCentroCusto.DataVigor <= DiasProcEmpregado.Inicio Order By PessoalCentroCusto.DataVigor DESC) AS CentroCustoActual"
        Else
            StrCentroCusto = " (select Pessoal.CentroCusto from Pessoal where Pessoal.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado) AS CentroCustoActual"
        End If

        If strFiltroEmpregado1 <> "" Then strFiltroEmpregado1 = LordaVex.FuncoesWeb.StrTran(strFiltroEmpregado1, "Pessoal.NumeroEmpregado", "DiasProcEmpregado.NumeroEmpregado", 0, 0)

        If TodosEmpregados = True And strFiltroEmpregado1 = "" Then
            If Principal.BaseSqlCronos <> "" Then

                strCriterioEmpregados = strFiltroEmpregado1
                If strCriterioEmpregados <> "" Then strCriterioEmpregados = LordaVex.FuncoesWeb.StrTran(strCriterioEmpregados, "DiasProcEmpregado.NumeroEmpregado", "NumeroEmpregado", 0, 0)
                If lngEvento <> 0 And Val(strEventosModulos) <> 0 Then

                    strSQL = "SELECT qryDiasProcEmpregado.* From qryDiasProcEmpregado Where qryDiasProcEmpregado.Data >= " & Delimitador & Format$(dtIniProcessamento, "yyyy-MM-dd") & Delimitador & " And qryDiasProcEmpregado.Data <= " & Delimitador & Format$(dtFimProcessamento, "yyyy-MM-dd") & Delimitador & " And qryDiasProcEmpregado.NumeroEmpregado In (" & strEventosModulos & ")" & strCriterioEmpregados & " ORDER BY qryDiasProcEmpregado.NumeroEmpregado, qryDiasProcEmpregado.Data"
                Else
                    strSQL = "SELECT qryDiasProcEmpregado.* From qryDiasProcEmpregado Where qryDiasProcEmpregado.Data >= " & Delimitador & Format$(dtIniProcessamento, "yyyy-MM-dd") & Delimitador & " And qryDiasProcEmpregado.Data <= " & Delimitador & Format$(dtFimProcessamento, "yyyy-MM-dd") & Delimitador & strCriterioEmpregados & " ORDER BY qryDiasProcEmpregado.NumeroEmpregado, qryDiasProcEmpregado.Data"
                End If
            Else

                strSQL = "SELECT DiasProcEmpregado.numeroempregado, DiasProcEmpregado.FronteiraInicioFimDia, DiasProcEmpregado.Inicio AS Data, DiasProcEmpregado.DiadeSemana, DiasProcEmpregado.Horario, DiasProcEmpregado.CentroCusto," & StrCentroCusto & " From DiasProcEmpregado, HorarioEmpregado Where HorarioEmpregado.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado And DiasProcEmpregado.NumeroEmpregado >= 1 And (DiasProcEmpregado.Horario Is Null Or DiasProcEmpregado.Horario =0)" & strFiltroEmpregado1 & " And DiasProcEmpregado.Inicio >= " & Delimitador & Format$(dtIniProcessamento, "yyyy-MM-dd") & Delimitador & " And DiasProcEmpregado.Inicio <= " & Delimitador & Format$(dtFimProcessamento, "yyyy-MM-dd") & Delimitador & " GROUP BY DiasProcEmpregado.numeroempregado, DiasProcEmpregado.FronteiraInicioFimDia, DiasProcEmpregado.Inicio, DiasProcEmpregado.DiadeSemana, DiasProcEmpregado.Horario, DiasProcEmpregado.CentroCusto ORDER BY DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio"
            End If
        Else
            If lngEvento <> 0 And Val(strEventosModulos) <> 0 Then

                strSQL = "SELECT DiasProcEmpregado.numeroempregado, DiasProcEmpregado.FronteiraInicioFimDia, DiasProcEmpregado.Inicio AS Data, DiasProcEmpregado.DiadeSemana, DiasProcEmpregado.Horario, DiasProcEmpregado.CentroCusto," & StrCentroCusto & " From DiasProcEmpregado Where DiasProcEmpregado.NumeroEmpregado >= 1 And (DiasProcEmpregado.Horario Is Null Or DiasProcEmpregado.Horario =0) And DiasProcEmpregado.NumeroEmpregado In (" & strEventosModulos & ")" & strFiltroEmpregado1 & " And DiasProcEmpregado.Inicio >= " & Delimitador & Format$(dtIniProcessamento, "yyyy-MM-dd") & Delimitador & " And DiasProcEmpregado.Inicio <= " & Delimitador & Format$(dtFimProcessamento, "yyyy-MM-dd") & Delimitador & " GROUP BY DiasProcEmpregado.numeroempregado, DiasProcEmpregado.FronteiraInicioFimDia, DiasProcEmpregado.Inicio, DiasProcEmpregado.DiadeSemana, DiasProcEmpregado.Horario, DiasProcEmpregado.CentroCusto ORDER BY DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio"

            Else

                strSQL = "SELECT DiasProcEmpregado.numeroempregado, DiasProcEmpregado.FronteiraInicioFimDia, DiasProcEmpregado.Inicio AS Data, DiasProcEmpregado.DiadeSemana, DiasProcEmpregado.Horario, DiasProcEmpregado.CentroCusto," & StrCentroCusto & " From DiasProcEmpregado Where DiasProcEmpregado.NumeroEmpregado >= 1 And (DiasProcEmpregado.Horario Is Null Or DiasProcEmpregado.Horario =0)" & strFiltroEmpregado1 & " And DiasProcEmpregado.Inicio >= " & Delimitador & Format$(dtIniProcessamento, "yyyy-MM-dd") & Delimitador & " And DiasProcEmpregado.Inicio <= " & Delimitador & Format$(dtFimProcessamento, "yyyy-MM-dd") & Delimitador & " GROUP BY DiasProcEmpregado.numeroempregado, DiasProcEmpregado.FronteiraInicioFimDia, DiasProcEmpregado.Inicio, DiasProcEmpregado.DiadeSemana, DiasProcEmpregado.Horario, DiasProcEmpregado.CentroCusto ORDER BY DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio"
            End If
        End If
        Call DiasProcessamentoEmpregado2(strSQL, dtIniProcessamento, dtFimProcessamento, blnVesperaFeriadoMeiaHora, intTipoEvento)


        strSQL = "Delete From DiasProcEmpregado Where DiasProcEmpregado.Horario Is Null Or DiasProcEmpregado.NumeroEmpregado <= 0"

        lngNumErrr = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strSQL)

        DiasProcEmpregadoRegistosDia(strFiltroEmpregado1, dtIniProcessamento, dtFimProcessamento, lngEvento, strEventosModulos)

        strSQL = "SELECT ObjectosDatas.NumeroEmpregado, Pessoal.Nome, Pessoal.CentroCusto, ObjectosDatas.Data, ObjectosDatas.DiadeSemana, ObjectosDatas.IdObjecto, ObjectosDatas.TipoData FROM Pessoal INNER JOIN ObjectosDatas ON (Pessoal.IdObjecto = ObjectosDatas.IdObjecto) AND (Pessoal.NumeroEmpregado = ObjectosDatas.NumeroEmpregado) Where Not ObjectosDatas.DiadeSemana Is Null And ObjectosDatas.Data>=" & Delimitador & Format$(dtIniProcessamento, "yyyy-MM-dd") & Delimitador & " And ObjectosDatas.Data<=" & Delimitador & Format$(dtFimProcessamento, "yyyy-MM-dd") & Delimitador & " Order By ObjectosDatas.NumeroEmpregado, ObjectosDatas.Data"
        rsTemp = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSQL)

        intIndice = 0
        Do While intIndice < rsTemp.Rows.Count
            lngNumErrr = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Update DiasProcEmpregado Set DiasProcEmpregado.DiadeSemana=" & rsTemp.Rows(intIndice)("DiadeSemana") & " WHERE DiasProcEmpregado.NumeroEmpregado=" & rsTemp.Rows(intIndice)("NumeroEmpregado") & " And DiasProcEmpregado.Inicio=" & Delimitador & Format(rsTemp.Rows(intIndice)("Data"), "yyyy-MM-dd") & Delimitador)
            intIndice = intIndice + 1
        Loop
        rsTemp.Clear()


        LordaVex.FuncoesWeb.RegistaAccao("WelnoLia, Fim Evento 15 '" & Principal.lngUtilizadorActual & " duração = " & TimeSerial(0, 0, DateDiff(DateInterval.Second, datInicio, Now)))


        LordaVex.FuncoesWeb.AlteraCampoTabela("sisUtilizadoresLogon", "Lock", 0, "sisUtilizadoresLogon.Aplicacao='" & strNomeRotina & "' And sisUtilizadoresLogon.NumeroEmpregado=" & Str(Principal.lngUtilizadorActual) & " And sisUtilizadoresLogon.NomeComputador='" & LordaVex.FuncoesWeb.NomeComputador & "'")
        Call Funcoes.AnulaRegistoComputador(strNomeRotina)
Fim:
        If Principal.MsgOk = 2 Then MsgBox("Fim cálculo de diaProcEmpregado. Registos processados: " & IIf(lngTotalEmpregados > 0, lngTotalEmpregados - 1, 0), vbInformation, "Informação")

Exit Sub

TrataErro:
        If Err.Number = 3022 Or Err.Number = 3146 Then
            Resume Next
        End If
        If Principal.MsgOk = 2 Then MsgBox("Erro imprevisto em (DiasProcessamentoEmpregado): " & Err.Description, vbCritical, "Erro") Else LordaVex.FuncoesWeb.GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " DiasProcessamentoEmpregado() " & Err.Description)
        LordaVex.FuncoesWeb.AlteraCampoTabela("sisUtilizadoresLogon", "Lock", 0, "sisUtilizadoresLogon.Aplicacao='" & strNomeRotina & "' And sisUtilizadoresLogon.NumeroEmpregado=" & Str(Principal.lngUtilizadorActual) & " And sisUtilizadoresLogon.NomeComputador='" & LordaVex.FuncoesWeb.NomeComputador & "'")
        Call Funcoes.AnulaRegistoComputador(strNomeRotina)
        Resume Fim

    End Sub


End Module
