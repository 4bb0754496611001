Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.OLEDB

Partial Module Processamento

    Public Sub DiasProcessamentoEmpregadoSql(ByVal lngEmpregadoIni As Long, ByVal lngEmpregadoFim As Long, ByVal dtIniProcessamento As Date, ByVal dtFimProcessamento As Date, ByVal TodosEmpregados As Boolean, ByVal intTipoEvento As Integer, ByVal lngEvento As Long, ByVal lngExecutadoPor As Long)

        On Error GoTo ErrorHandler

        Dim encontrado As Boolean
        Dim RsDiasProc As New DataTable
        Dim i As Integer
        Dim RsEmpIni As New DataTable
        Dim TotalDiasFiltro As Integer 'Soma o número de dias entre as datas inicio e fim do processamento
        Dim dtActual As Date
        Dim dtTrabalho As Date
        Dim dtInicioEvento As Date
        Dim diasEmFalta As Boolean
        Dim registoActual As Long
        Dim numregProc As Long
        Dim strSQL As String
        Dim strAux As String
        Dim strEmpregadosEvento As String
        Dim myDescricaoAccao As String
        Dim strCamposIncluir As String


        If MsgOk = 2 Then
            MsgBox("Inicio cálculo de diasProcessamentoEmpregado" & _
                   ". Filtro: Empregado " & lngEmpregadoIni & " a " & lngEmpregadoFim & " Data de " & dtIniProcessamento & " a " & dtFimProcessamento, MsgBoxStyle.Information, "Informação")
        End If


        Dim CampoDelim As String

        If BaseSqlCronos <> "" Then
            CampoDelim = "'"
        Else
            CampoDelim = "#"
        End If

        Dim AccessFiltro As String
        Dim ConjCriterios As String
        Dim AplicacaoWs As String

        AplicacaoWs = "WelnoLia"
        Call RegistaComputador(AplicacaoWs)

        Call FuncoesWeb.AlteraCampoTabela("sisUtilizadoresLogon", _
                              "Lock", 6, "sisUtilizadoresLogon.Aplicacao='" & AplicacaoWs & "' And sisUtilizadoresLogon.NumeroEmpregado=" & Str(lngUtilizadorActual) & " AND sisUtilizadoresLogon.NomeComputador='" & FuncoesWeb.NomeComputador & "'")

        If dtIniProcessamento = Date.MinValue Then
            RsDiasProc = LigacaoFastOLEDB.FastExecReader("SELECT DiasProcessamento.Dia From DiasProcessamento Order By DiasProcessamento.Dia")
            If RsDiasProc.Rows.Count Then
                dtIniProcessamento = RsDiasProc.Rows(0)("Dia")
                dtFimProcessamento = RsDiasProc.Rows(RsDiasProc.Rows.Count - 1)("Dia") 'Assume como fim de processamento a ultima data inserida na tabela
            End If
            RsDiasProc.Clear()
        Else
            If dtFimProcessamento = Date.MinValue Then
                RsDiasProc = LigacaoFastOLEDB.FastExecReader("SELECT Top 1 DiasProcEmpregado.Inicio From DiasProcEmpregado Order By DiasProcEmpregado.Inicio Desc")
                If RsDiasProc.Rows.Count Then
                    dtFimProcessamento = RsDiasProc.Rows(0)("Inicio")
                End If
                RsDiasProc.Clear()
            End If
        End If
        If dtIniProcessamento = Date.MinValue Then
            dtIniProcessamento = Now
        End If
        If dtFimProcessamento = Date.MinValue Then
            dtFimProcessamento = Now
        End If

        dtInicioEvento = Now
        myDescricaoAccao = "WelnoLia, Início Evento 15 '" & lngUtilizadorActual & "' Local: '" & FuncoesWeb.NomeComputador & "' Filtro: Emp. entre " & lngEmpregadoIni & " e " & lngEmpregadoFim & " Período entre " & dtIniProcessamento & " e " & dtFimProcessamento

        Call FuncoesWeb.RegistaAccao(myDescricaoAccao)

        Call LerFeriados(dtIniProcessamento, DateAdd(DateInterval.Day, 1, dtFimProcessamento)) 'Le os feriados, desde a data inicio, até 1 dia mais do que a data inserida

        strAux = IIf(lngEmpregadoIni = 0, "", " And HorarioEmpregado.NumeroEmpregado>=" & lngEmpregadoIni & " And HorarioEmpregado.NumeroEmpregado<=" & lngEmpregadoFim)
        ConjCriterios = "SELECT Count(HorarioEmpregado.Data) As NumHorarios From HorarioEmpregado Where HorarioEmpregado.Data <= " & CampoDelim & Format(dtFimProcessamento, "yyyy-MM-dd") & CampoDelim & strAux & " Group By HorarioEmpregado.NumeroEmpregado, HorarioEmpregado.Data"
        RsDiasProc = LigacaoFastOLEDB.FastExecReader(ConjCriterios)
        i = 0
        While i < RsDiasProc.Rows.Count
            encontrado = (RsDiasProc.Rows(i)("NumHorarios") >= 2)
            If encontrado Then
                i = RsDiasProc.Rows.Count
            End If
            i = i + 1
        End While

        dtActual = Now
        TotalDiasFiltro = DateDiff(DateInterval.Day, dtIniProcessamento, dtFimProcessamento) + 1
        strEmpregadosEvento = LersisEventosPessoal(lngEvento)
        strAux = IIf(lngEmpregadoIni = 0, "", " And Pessoal.NumeroEmpregado>=" & lngEmpregadoIni & " And Pessoal.NumeroEmpregado<=" & lngEmpregadoFim)
        If strFiltroEntrada <> "" Then
            strFiltroEntrada = " " & strFiltroEntrada
            If InStr(1, strFiltroEntrada, " NumeroEmpregado") Then
                strFiltroEntrada = FuncoesWeb.StrTran(strFiltroEntrada, " NumeroEmpregado", " Pessoal.NumeroEmpregado", 0, 0)
            End If
        End If
        If strAux = "" And strFiltroEntrada <> "" Then
            strAux = " And " & strFiltroEntrada
        End If
        If lngEvento <> 0 And Val(strEmpregadosEvento) <> 0 Then
            ConjCriterios = "SELECT NumeroEmpregado From Pessoal Where Pessoal.NumeroEmpregado >= 1 And (Demissao Is Null Or Demissao > " & CampoDelim & Format(dtIniProcessamento, "yyyy-MM-dd") & CampoDelim & ")" & strAux & " And Pessoal.NumeroEmpregado In (" & strEmpregadosEvento & ") Order By Pessoal.NumeroEmpregado"
            RsEmpIni = LigacaoFastOLEDB.FastExecReader(ConjCriterios)
        Else
            ConjCriterios = "SELECT NumeroEmpregado From Pessoal Where Pessoal.NumeroEmpregado >= 1 And (Demissao Is Null Or Demissao > " & CampoDelim & Format(dtIniProcessamento, "yyyy-MM-dd") & CampoDelim & ")" & strAux & " Order By Pessoal.NumeroEmpregado"
            RsEmpIni = LigacaoFastOLEDB.FastExecReader(ConjCriterios)
        End If
        If RsEmpIni.Rows.Count > 0 Then
            lngTotalEmpregados = RsEmpIni.Rows.Count
        End If
        registoActual = 0

        i = 0
        While i < RsEmpIni.Rows.Count
            registoActual = registoActual + 1
            If intTipoEvento <> 14 Then
                Call FuncoesWeb.sisEventosLog(lngEvento, (RsEmpIni.Rows(i)("NumeroEmpregado")), lngTotalEmpregados, registoActual, dtIniProcessamento, "A verificar.")
            End If
            strSQL = "SELECT Count(DiasProcEmpregado.Inicio) As Dias From DiasProcEmpregado Where DiasProcEmpregado.Horario=DiasProcEmpregado.Horario1 And DiasProcEmpregado.NumeroEmpregado=" & (RsEmpIni.Rows(i)("NumeroEmpregado")) & " And DiasProcEmpregado.Inicio >= " & CampoDelim & Format(dtIniProcessamento, "yyyy-MM-dd") & CampoDelim & " And DiasProcEmpregado.Inicio <= " & CampoDelim & Format(dtFimProcessamento, "yyyy-MM-dd") & CampoDelim
            RsDiasProc = LigacaoFastOLEDB.FastExecReader(strSQL)
            If RsDiasProc.Rows.Count Then
                diasEmFalta = (RsDiasProc.Rows(0)("Dias") <> TotalDiasFiltro)
            Else
                diasEmFalta = True
            End If
            RsDiasProc.Clear()
            If diasEmFalta Then
                dtTrabalho = dtIniProcessamento
                While dtTrabalho <= dtFimProcessamento And dtTrabalho <> Date.MinValue 'Apanha o período entre a data inicio do filtro e a data fim
                    If LigacaoFastOLEDB.FastExecScalar("Select NumeroEmpregado From DiasProcEmpregado Where NumeroEmpregado=" & RsEmpIni.Rows(i)("NumeroEmpregado") & " And DiasProcEmpregado.Inicio=" & CampoDelim & Format(dtTrabalho, "yyyy-MM-dd") & CampoDelim) & "" = "" Then
                        numregProc = LigacaoFastOLEDB.FastExecNonQuery("INSERT INTO DiasProcEmpregado(NumeroEmpregado, Inicio) Values(" & RsEmpIni.Rows(i)("NumeroEmpregado") & ", " & CampoDelim & Format(dtTrabalho, "yyyy-MM-dd") & CampoDelim & ")") 'Cria o registo na tabela diasprocempregado
                    End If
                    dtTrabalho = DateAdd(DateInterval.Day, 1, dtTrabalho) 'Passa ao dia seguinte
                End While
            End If
            i = i + 1
        End While
        RsEmpIni.Clear()
        If dblCentroCustoData = True Then
            strCamposIncluir = " (select Top 1 PessoalCentroCusto.CentroCusto from PessoalCentroCusto where PessoalCentroCusto.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado And PessoalCentroCusto.DataVigor <= DiasProcEmpregado.Inicio Order By PessoalCentroCusto.DataVigor DESC) AS CentroCustoActual"
        Else
            strCamposIncluir = " (select Pessoal.CentroCusto from Pessoal where Pessoal.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado) AS CentroCustoActual"
        End If
        If strAux <> "" Then
            strAux = FuncoesWeb.StrTran(strAux, "Pessoal.NumeroEmpregado", "DiasProcEmpregado.NumeroEmpregado", 0, 0)
        End If
        If TodosEmpregados And strAux = "" Then
            AccessFiltro = strAux
            If AccessFiltro <> "" Then
                AccessFiltro = FuncoesWeb.StrTran(AccessFiltro, "DiasProcEmpregado.NumeroEmpregado", "NumeroEmpregado", 0, 0)
            End If
            If lngEvento <> 0 And Val(strEmpregadosEvento) <> 0 Then
                ConjCriterios = "SELECT qryDiasProcEmpregado.* From qryDiasProcEmpregado Where qryDiasProcEmpregado.Data >= " & CampoDelim & Format(dtIniProcessamento, "yyyy-MM-dd") & CampoDelim & " And qryDiasProcEmpregado.Data <= " & CampoDelim & Format(dtFimProcessamento, "yyyy-MM-dd") & CampoDelim & " And qryDiasProcEmpregado.NumeroEmpregado In (" & strEmpregadosEvento & ")" & AccessFiltro & " ORDER BY qryDiasProcEmpregado.NumeroEmpregado, qryDiasProcEmpregado.Data"

            Else
                ConjCriterios = "SELECT qryDiasProcEmpregado.* From qryDiasProcEmpregado Where qryDiasProcEmpregado.Data >= " & CampoDelim & Format(dtIniProcessamento, "yyyy-MM-dd") & CampoDelim & " And qryDiasProcEmpregado.Data <= " & CampoDelim & Format(dtFimProcessamento, "yyyy-MM-dd") & CampoDelim & AccessFiltro & " ORDER BY qryDiasProcEmpregado.NumeroEmpregado, qryDiasProcEmpregado.Data"
            End If
        Else
            If lngEvento <> 0 And Val(strEmpregadosEvento) <> 0 Then
                ConjCriterios = "SELECT DiasProcEmpregado.numeroempregado, DiasProcEmpregado.FronteiraInicioFimDia, DiasProcEmpregado.Inicio As Data, DiasProcEmpregado.DiadeSemana, DiasProcEmpregado.Horario1 As Horario, DiasProcEmpregado.CentroCusto," & strCamposIncluir & " From DiasProcEmpregado Where DiasProcEmpregado.NumeroEmpregado >= 1 And DiasProcEmpregado.NumeroEmpregado In (" & strEmpregadosEvento & ")" & strAux & " And DiasProcEmpregado.Inicio >= " & CampoDelim & Format(dtIniProcessamento, "yyyy-MM-dd") & CampoDelim & " And DiasProcEmpregado.Inicio <= " & CampoDelim & Format(dtFimProcessamento, "yyyy-MM-dd") & CampoDelim & " GROUP BY DiasProcEmpregado.numeroempregado, DiasProcEmpregado.FronteiraInicioFimDia, DiasProcEmpregado.Inicio, DiasProcEmpregado.DiadeSemana, DiasProcEmpregado.Horario1, DiasProcEmpregado.CentroCusto ORDER BY DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio"
            Else
                ConjCriterios = "SELECT DiasProcEmpregado.numeroempregado, DiasProcEmpregado.FronteiraInicioFimDia, DiasProcEmpregado.Inicio As Data, DiasProcEmpregado.DiadeSemana, DiasProcEmpregado.Horario1 As Horario, DiasProcEmpregado.CentroCusto," & strCamposIncluir & " From DiasProcEmpregado Where DiasProcEmpregado.NumeroEmpregado >= 1 And (DiasProcEmpregado.DiaDeSemana Is Null Or DiasProcEmpregado.DiaDeSemana =0)" & strAux & " And DiasProcEmpregado.Inicio >= " & CampoDelim & Format(dtIniProcessamento, "yyyy-MM-dd") & CampoDelim & " And DiasProcEmpregado.Inicio <= " & CampoDelim & Format(dtFimProcessamento, "yyyy-MM-dd") & CampoDelim & " GROUP BY DiasProcEmpregado.numeroempregado, DiasProcEmpregado.FronteiraInicioFimDia, DiasProcEmpregado.Inicio, DiasProcEmpregado.DiadeSemana, DiasProcEmpregado.Horario1, DiasProcEmpregado.CentroCusto ORDER BY DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio"
            End If
        End If
        Call DiasProcessamentoEmpregado2Sql(ConjCriterios, dtIniProcessamento, dtFimProcessamento, encontrado, intTipoEvento)


        'Ir buscar todos os dias do período de processamento que tenham ObjectosDatas
        ConjCriterios = "SELECT ObjectosDatas.NumeroEmpregado, Pessoal.Nome, Pessoal.CentroCusto, ObjectosDatas.Data, ObjectosDatas.DiadeSemana, ObjectosDatas.IdObjecto, ObjectosDatas.TipoData FROM Pessoal INNER JOIN ObjectosDatas ON (Pessoal.IdObjecto = ObjectosDatas.IdObjecto) AND (Pessoal.NumeroEmpregado = ObjectosDatas.NumeroEmpregado) Where Not ObjectosDatas.DiadeSemana Is Null And ObjectosDatas.Data>=" & CampoDelim & Format(dtIniProcessamento, "yyyy-MM-dd") & CampoDelim & " And ObjectosDatas.Data<=" & CampoDelim & Format(dtFimProcessamento, "yyyy-MM-dd") & CampoDelim & " Order By ObjectosDatas.NumeroEmpregado, ObjectosDatas.Data"
        RsDiasProc = LigacaoFastOLEDB.FastExecReader(ConjCriterios)
        i = 0
        While i < RsDiasProc.Rows.Count
            numregProc = LigacaoFastOLEDB.FastExecNonQuery("Update DiasProcEmpregado Set DiasProcEmpregado.DiadeSemana=" & RsDiasProc.Rows(i)("DiadeSemana") & " WHERE DiasProcEmpregado.NumeroEmpregado=" & RsDiasProc.Rows(i)("NumeroEmpregado") & " And DiasProcEmpregado.Inicio=" & CampoDelim & Format(RsDiasProc.Rows(i)("Data"), "yyyy-MM-dd") & CampoDelim)
            i = i + 1
        End While
        RsDiasProc.Clear()

        Call FuncoesWeb.RegistaAccao("WelnoLia, Fim Evento 15 '" & lngUtilizadorActual & " duração = " & TimeSerial(0, 0, DateDiff(DateInterval.Second, dtInicioEvento, Now)))

        Call FuncoesWeb.AlteraCampoTabela("sisUtilizadoresLogon", _
                              "Lock", 0, "sisUtilizadoresLogon.Aplicacao='" & AplicacaoWs & "' And sisUtilizadoresLogon.NumeroEmpregado=" & Str(lngUtilizadorActual) & " And sisUtilizadoresLogon.NomeComputador='" & FuncoesWeb.NomeComputador & "'")
        Call AnulaRegistoComputador(AplicacaoWs)

Saida:
        If MsgOk = 2 Then
            MsgBox("Fim cálculo de diasProcessamentoEmpregado" & _
                   ". Registos processados: " & registoActual, MsgBoxStyle.Information, "Informação")
        End If
        Exit Sub

ErrorHandler:
        If Err.Number = 3022 Or Err.Number = 3146 Then 'chave duplicada
            Resume Next
        End If
        ' Without message boxes the error goes to ErrosWS.txt, so a stopped run is not taken for
        ' a finished one.
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (DiasProcessamentoEmpregado): " & Err.Description, MsgBoxStyle.Critical, "Erro")
        Else
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " DiasProcessamentoEmpregadoSql() " & Err.Description)
        End If
        Call FuncoesWeb.AlteraCampoTabela("sisUtilizadoresLogon", _
                              "Lock", 0, "sisUtilizadoresLogon.Aplicacao='" & AplicacaoWs & "' And sisUtilizadoresLogon.NumeroEmpregado=" & Str(lngUtilizadorActual) & " And sisUtilizadoresLogon.NomeComputador='" & FuncoesWeb.NomeComputador & "'")
        Call AnulaRegistoComputador(AplicacaoWs)
        Resume Saida

    End Sub

End Module
