Imports WelnoLia.LordaVex

Partial Module Processamento
    Public Sub DiasProcessamentoEmpregado(ByVal lngEmpregadoIni As Long, ByVal lngEmpregadoFim As Long, _
    ByVal dtIniProcessamento As Date, ByVal dtFimProcessamento As Date, ByVal TodosEmpregados As Boolean, _
    ByVal intTipoEvento As Integer, ByVal lngEvento As Long, ByVal lngExecutadoPor As Long)

        Dim FDS As Boolean
        Dim FD As Boolean
        Dim rstFeriados As New DataTable
        Dim dtAux As Date
        Dim dtAuxFeriados As Date

        Dim rstAux As New DataTable

        On Error GoTo ErrTrataSql

        Dim i As Integer
        Dim dtIniAux As Date
        Dim DataInicioMovimento As Date

        Dim blnRecalcula As Boolean

        Dim lngDiasInterv As Integer

        Dim lngRegistoActual As Long
        Dim lngRegistosFuturos As Long

        Dim blnTotalEmpregados As Boolean

        Dim NomeComputador As String
        Dim strSQLCamposCentrocusto As String
        Dim strEventosPessoal As String
        Dim strAux3 As String
        Dim strSQLFiltaBaseSQL As String
        Dim strSqlTermino As String
        Dim strAux2 As String
        Dim strSqlFiltro As String

        If MsgOk = 2 Then
            MsgBox("Inicio cálculo de diaProcEmpregado. Filtro: Empregado " & CStr(lngEmpregadoIni) & " a " & CStr(lngEmpregadoFim) & _
            " Data de " & CStr(dtIniProcessamento) & " a " & CStr(dtFimProcessamento), MsgBoxStyle.Information, "Informação")
        End If

        If BaseSqlCronos <> "" Then
            strSqlTermino = "'"
        Else
            strSqlTermino = "#"
        End If

        NomeComputador = "WelnoLia"
        Call Funcoes.RegistaComputador(NomeComputador)

        Call FuncoesWeb.AlteraCampoTabela("sisUtilizadoresLogon", "Lock", 6, "sisUtilizadoresLogon.Aplicacao='" & NomeComputador & "' And sisUtilizadoresLogon.NumeroEmpregado=" & Str(lngUtilizadorActual) & " AND sisUtilizadoresLogon.NomeComputador='" & FuncoesWeb.NomeComputador & "'")


        'Se a data inicial do processamento for Nula, determina-se nos diassemana
        If dtIniProcessamento = Nothing Then
            rstFeriados = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT DiasProcessamento.Dia From DiasProcessamento Order By DiasProcessamento.Dia")
            'Calcula datas entre as quais efectua o processamento....................
            If rstFeriados.Rows.Count <> 0 Then
                dtIniProcessamento = rstFeriados.Rows(0)("Dia")
                dtFimProcessamento = rstFeriados.Rows(rstFeriados.Rows.Count - 1)("Dia")
            End If
            rstFeriados.Clear()
        Else
            'Se a data final do processamento for Nula
            If dtFimProcessamento = Nothing Then
                rstFeriados = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT Top 1 DiasProcEmpregado.Inicio As Data From DiasProcEmpregado Order By DiasProcEmpregado.Inicio Desc")
                If rstFeriados.Rows.Count <> 0 Then
                    dtFimProcessamento = rstFeriados.Rows(0)("Data")
                End If
                rstFeriados.Clear()
            End If
        End If

        'Param para tratamento de datas
        If dtIniProcessamento = Nothing Then
            dtIniProcessamento = Now
        End If

        If dtFimProcessamento = Nothing Then
            dtFimProcessamento = Now
        End If

        'Param para ter todos os empgs
        If lngEmpregadoIni > 0 Then
            blnTotalEmpregados = False
        Else
            blnTotalEmpregados = True
        End If

        DataInicioMovimento = Now

        Call FuncoesWeb.RegistaAccao("WelnoLia, Início Evento 15 '" & lngUtilizadorActual & "' Local: '" & FuncoesWeb.NomeComputador & "' Filtro: Emp. entre " & lngEmpregadoIni & " e " & lngEmpregadoFim & " Período entre " & dtIniProcessamento & " e " & dtFimProcessamento)

        ' Chama Procedimento que lê os dias feriados..............................
        Call Funcoes.LerFeriados(dtIniProcessamento, DateAdd(DateInterval.Day, 1, dtFimProcessamento))


        strAux3 = IIf(lngEmpregadoIni = 0, "", " And HorarioEmpregado.NumeroEmpregado>=" & CStr(lngEmpregadoIni) & " And HorarioEmpregado.NumeroEmpregado<=" & CStr(lngEmpregadoFim))
        strAux2 = "SELECT Count(HorarioEmpregado.Data) As NumHorarios From HorarioEmpregado Where HorarioEmpregado.Data <= " & _
                strSqlTermino & Format$(dtFimProcessamento, "yyyy-MM-dd") & strSqlTermino & _
                strAux3 & " Group By HorarioEmpregado.NumeroEmpregado, HorarioEmpregado.Data"
        rstFeriados = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strAux2)

        i = 0
        While i < rstFeriados.Rows.Count
            FDS = rstFeriados.Rows(i).Item("NumHorarios") >= 2
            If FDS Then
                i = rstFeriados.Rows.Count
            End If
            i = i + 1
        End While

        FD = CBool(FuncoesWeb.LerCampoTabela("sisConfiguracaoGeral", "ProcessamentoVesperaFeriado", "Codigo=1", 0))
        If FD Then

            dtAuxFeriados = dtIniProcessamento
            While dtAuxFeriados <= dtFimProcessamento

                If Funcoes.DiaFeriado(DateAdd(DateInterval.Day, 1, dtAuxFeriados), "*") Then

                    DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Update DiasProcEmpregado Set Horario = Null Where DiadeSemana <> -3" & IIf(strFiltroEntrada <> "", " And ", "") & strFiltroEntrada & IIf(lngEmpregadoIni = 0, "", " And DiasProcEmpregado.NumeroEmpregado>=" & CStr(lngEmpregadoIni) & " And DiasProcEmpregado.NumeroEmpregado<=" & CStr(lngEmpregadoFim)) & " And DiasProcEmpregado.Inicio=" & strSqlTermino & Format$(dtAuxFeriados, "yyyy-MM-dd") & strSqlTermino)

                End If
                dtAuxFeriados = DateAdd("d", 1, CDate(dtAuxFeriados))
            End While

        Else
            ' LIMPAR TODOS OS VESPERAS-FERIADO............................
            If FuncoesWeb.LerCampoTabela("DiasProcEmpregado", "DiadeSemana", "DiadeSemana=-3", 0) <> 0 Then

                DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Update DiasProcEmpregado Set Horario = Null Where DiadeSemana = -3" & IIf(strFiltroEntrada <> "", " And ", "") & strFiltroEntrada & " And DiasProcEmpregado.Inicio >= " & strSqlTermino & Format$(dtIniProcessamento, "yyyy-MM-dd") & strSqlTermino & " And DiasProcEmpregado.Inicio <= " & strSqlTermino & Format$(dtFimProcessamento, "yyyy-MM-dd") & strSqlTermino)

            End If

        End If

        dtIniAux = Now


        lngDiasInterv = DateDiff(DateInterval.Day, dtIniProcessamento, dtFimProcessamento) + 1

        ' Calcula eventos assocuiados ao pessoal
        strEventosPessoal = Funcoes.LersisEventosPessoal(lngEvento)

        strAux3 = IIf(lngEmpregadoIni = 0, "", " And Pessoal.NumeroEmpregado>=" & CStr(lngEmpregadoIni) & " And Pessoal.NumeroEmpregado<=" & CStr(lngEmpregadoFim))

        If strFiltroEntrada <> "" Then
            strFiltroEntrada = " " & strFiltroEntrada
        End If

        If InStr(1, strFiltroEntrada, " NumeroEmpregado") <> 0 Then
            strFiltroEntrada = FuncoesWeb.StrTran(strFiltroEntrada, " NumeroEmpregado", " Pessoal.NumeroEmpregado", 0, 0)
        End If

        If strAux3 = "" And strFiltroEntrada <> "" Then
            strAux3 = " And " & strFiltroEntrada
        End If

        If lngEvento <> 0 And (Val(strEventosPessoal) <> 0) Then
            strAux2 = "SELECT NumeroEmpregado From Pessoal Where Pessoal.NumeroEmpregado >= 1 And (Demissao Is Null Or Demissao > " & strSqlTermino & Format$(dtIniProcessamento, "yyyy-MM-dd") & strSqlTermino & ")" & strAux3 & " And Pessoal.NumeroEmpregado In (" & strEventosPessoal & ") Order By Pessoal.NumeroEmpregado"
            rstFeriados = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strAux2)

        Else
            strAux2 = "SELECT NumeroEmpregado From Pessoal Where Pessoal.NumeroEmpregado >= 1 And (Demissao Is Null Or Demissao > " & strSqlTermino & Format$(dtIniProcessamento, "yyyy-MM-dd") & strSqlTermino & ")" & strAux3 & " Order By Pessoal.NumeroEmpregado"
            rstFeriados = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strAux2)

        End If
        If rstFeriados.Rows.Count > 0 Then
            lngTotalEmpregados = rstFeriados.Rows.Count
        End If

        lngRegistoActual = 1

        i = 0
        While i < rstFeriados.Rows.Count
            If intTipoEvento <> 14 Then
                FuncoesWeb.sisEventosLog(lngEvento, rstFeriados.Rows(i)("NumeroEmpregado"), lngTotalEmpregados, lngRegistoActual, dtIniProcessamento, "A verificar.")
            End If

            rstAux = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT Count(DiasProcEmpregado.Inicio) As Dias From DiasProcEmpregado Where DiasProcEmpregado.NumeroEmpregado=" & rstFeriados.Rows(i)("NumeroEmpregado") & " And DiasProcEmpregado.Inicio >= " & strSqlTermino & Format$(dtIniProcessamento, "yyyy-MM-dd") & strSqlTermino & " And DiasProcEmpregado.Inicio <= " & strSqlTermino & Format$(dtFimProcessamento, "yyyy-MM-dd") & strSqlTermino)

            If rstAux.Rows.Count <> 0 Then
                blnRecalcula = (rstAux.Rows(0)("Dias") <> lngDiasInterv)
            Else
                blnRecalcula = True
            End If
            rstAux.Clear()


            If blnRecalcula Then
                dtAux = dtIniProcessamento
                While dtAux <= dtFimProcessamento And dtAux <> Nothing
                    If DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar("Select NumeroEmpregado From DiasProcEmpregado Where NumeroEmpregado=" & rstFeriados.Rows(i)("NumeroEmpregado") & " And Inicio=" & strSqlTermino & Format$(dtAux, "yyyy-MM-dd") & strSqlTermino) & "" = "" Then
                        lngRegistosFuturos = DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("INSERT INTO DiasProcEmpregado ( NumeroEmpregado, Inicio, RegistosDia) " & _
                                                "Values(" & rstFeriados.Rows(i)("NumeroEmpregado") & ", " & strSqlTermino & Format$(dtAux, "yyyy-MM-dd") & strSqlTermino & ", 0)")
                    End If

                    dtAux = DateAdd(DateInterval.Day, 1, dtAux)
                End While
            End If

            lngRegistoActual = lngRegistoActual + 1
            i = i + 1
        End While

        rstFeriados.Clear()


        If dblCentroCustoData Then
            strSQLCamposCentrocusto = " (select Top 1 PessoalCentroCusto.CentroCusto from PessoalCentroCusto where PessoalCentroCusto.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado" & _
                    " And PessoalCentroCusto.DataVigor <= DiasProcEmpregado.Inicio Order By PessoalCentroCusto.DataVigor DESC) AS CentroCustoActual"
        Else
            strSQLCamposCentrocusto = " (select Pessoal.CentroCusto from Pessoal where Pessoal.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado) AS CentroCustoActual"
        End If

        If strAux3 <> "" Then
            strAux3 = FuncoesWeb.StrTran(strAux3, "Pessoal.NumeroEmpregado", "DiasProcEmpregado.NumeroEmpregado", 0, 0)
        End If

        If TodosEmpregados = True And strAux3 = "" Then

            If BaseSqlCronos <> "" Then
                strSQLFiltaBaseSQL = strAux3
                If strSQLFiltaBaseSQL <> "" Then
                    strSQLFiltaBaseSQL = FuncoesWeb.StrTran(strSQLFiltaBaseSQL, "DiasProcEmpregado.NumeroEmpregado", "NumeroEmpregado", 0, 0)
                End If

                If lngEvento <> 0 And (Val(strEventosPessoal) <> 0) Then
                    strSqlFiltro = "SELECT qryDiasProcEmpregado.* From qryDiasProcEmpregado Where qryDiasProcEmpregado.Data >= " & strSqlTermino & Format$(dtIniProcessamento, "yyyy-MM-dd") & strSqlTermino & " And qryDiasProcEmpregado.Data <= " & strSqlTermino & Format$(dtFimProcessamento, "yyyy-MM-dd") & strSqlTermino & " And qryDiasProcEmpregado.NumeroEmpregado In (" & strEventosPessoal & ")" & strSQLFiltaBaseSQL & " ORDER BY qryDiasProcEmpregado.NumeroEmpregado, qryDiasProcEmpregado.Data"

                Else
                    strSqlFiltro = "SELECT qryDiasProcEmpregado.* From qryDiasProcEmpregado Where qryDiasProcEmpregado.Data >= " & strSqlTermino & Format$(dtIniProcessamento, "yyyy-MM-dd") & strSqlTermino & " And qryDiasProcEmpregado.Data <= " & strSqlTermino & Format$(dtFimProcessamento, "yyyy-MM-dd") & strSqlTermino & strSQLFiltaBaseSQL & " ORDER BY qryDiasProcEmpregado.NumeroEmpregado, qryDiasProcEmpregado.Data"

                End If
            Else
                strSqlFiltro = "SELECT DiasProcEmpregado.numeroempregado, DiasProcEmpregado.FronteiraInicioFimDia, DiasProcEmpregado.Inicio AS Data, DiasProcEmpregado.DiadeSemana, DiasProcEmpregado.Horario, DiasProcEmpregado.CentroCusto," & _
                strSQLCamposCentrocusto & " From DiasProcEmpregado, HorarioEmpregado Where HorarioEmpregado.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado And DiasProcEmpregado.NumeroEmpregado >= 1 And (DiasProcEmpregado.Horario Is Null Or DiasProcEmpregado.Horario =0)" & strAux3 & " And DiasProcEmpregado.Inicio >= " & strSqlTermino & Format$(dtIniProcessamento, "yyyy-MM-dd") & strSqlTermino & " And DiasProcEmpregado.Inicio <= " & strSqlTermino & Format$(dtFimProcessamento, "yyyy-MM-dd") & strSqlTermino & " GROUP BY DiasProcEmpregado.numeroempregado, DiasProcEmpregado.FronteiraInicioFimDia, DiasProcEmpregado.Inicio, DiasProcEmpregado.DiadeSemana, DiasProcEmpregado.Horario, DiasProcEmpregado.CentroCusto ORDER BY DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio"

            End If
        Else

            If lngEvento <> 0 And (Val(strEventosPessoal) <> 0) Then
                strSqlFiltro = "SELECT DiasProcEmpregado.numeroempregado, DiasProcEmpregado.FronteiraInicioFimDia, DiasProcEmpregado.Inicio AS Data, DiasProcEmpregado.DiadeSemana, DiasProcEmpregado.Horario, DiasProcEmpregado.CentroCusto," & _
                strSQLCamposCentrocusto & " From DiasProcEmpregado Where DiasProcEmpregado.NumeroEmpregado >= 1 And (DiasProcEmpregado.Horario Is Null Or DiasProcEmpregado.Horario =0) And DiasProcEmpregado.NumeroEmpregado In (" & strEventosPessoal & ")" & strAux3 & " And DiasProcEmpregado.Inicio >= " & strSqlTermino & Format$(dtIniProcessamento, "yyyy-MM-dd") & strSqlTermino & " And DiasProcEmpregado.Inicio <= " & strSqlTermino & Format$(dtFimProcessamento, "yyyy-MM-dd") & strSqlTermino & " GROUP BY DiasProcEmpregado.numeroempregado, DiasProcEmpregado.FronteiraInicioFimDia, DiasProcEmpregado.Inicio, DiasProcEmpregado.DiadeSemana, DiasProcEmpregado.Horario, DiasProcEmpregado.CentroCusto ORDER BY DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio"

            Else
                strSqlFiltro = "SELECT DiasProcEmpregado.numeroempregado, DiasProcEmpregado.FronteiraInicioFimDia, DiasProcEmpregado.Inicio AS Data, DiasProcEmpregado.DiadeSemana, DiasProcEmpregado.Horario, DiasProcEmpregado.CentroCusto," & _
                strSQLCamposCentrocusto & " From DiasProcEmpregado Where DiasProcEmpregado.NumeroEmpregado >= 1 And (DiasProcEmpregado.Horario Is Null Or DiasProcEmpregado.Horario =0)" & strAux3 & " And DiasProcEmpregado.Inicio >= " & strSqlTermino & Format$(dtIniProcessamento, "yyyy-MM-dd") & strSqlTermino & " And DiasProcEmpregado.Inicio <= " & strSqlTermino & Format$(dtFimProcessamento, "yyyy-MM-dd") & strSqlTermino & " GROUP BY DiasProcEmpregado.numeroempregado, DiasProcEmpregado.FronteiraInicioFimDia, DiasProcEmpregado.Inicio, DiasProcEmpregado.DiadeSemana, DiasProcEmpregado.Horario, DiasProcEmpregado.CentroCusto ORDER BY DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio"

            End If
        End If

        ' agora, ciclo de processamento.....................................
        DiasProcessamentoEmpregado2(strSqlFiltro, dtIniProcessamento, dtFimProcessamento, FDS, intTipoEvento)

        'Param para DiasProcEmpregado, mesmas pessoas
        strSqlFiltro = "Delete From DiasProcEmpregado Where DiasProcEmpregado.Horario Is Null Or DiasProcEmpregado.NumeroEmpregado <= 0"
        lngRegistosFuturos = DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strSqlFiltro)

        ' REALIZA OS PREENCHIMENTO DOS REGISTOS DO DIA - ALTERAÇÃO ENTRE DATAS
        Call DiasProcEmpregadoRegistosDia(strAux3, dtIniProcessamento, dtFimProcessamento, lngEvento, strEventosPessoal)

        ' Preenchimento do Tipo de Dia
        ' Para ter em conta não só o campo do dia da semana mas tb as definições Utilizador nível 1 e 2

        strAux2 = "SELECT ObjectosDatas.NumeroEmpregado, Pessoal.Nome, Pessoal.CentroCusto, ObjectosDatas.Data, ObjectosDatas.DiadeSemana, ObjectosDatas.IdObjecto, ObjectosDatas.TipoData " &
            "FROM Pessoal INNER JOIN ObjectosDatas ON (Pessoal.IdObjecto = ObjectosDatas.IdObjecto) AND (Pessoal.NumeroEmpregado = ObjectosDatas.NumeroEmpregado) " &
            "Where Not ObjectosDatas.DiadeSemana Is Null And ObjectosDatas.Data>=" & strSqlTermino & Format$(dtIniProcessamento, "yyyy-MM-dd") & strSqlTermino & " And ObjectosDatas.Data<=" & strSqlTermino & Format$(dtFimProcessamento, "yyyy-MM-dd") & strSqlTermino &
            " Order By ObjectosDatas.NumeroEmpregado, ObjectosDatas.Data"
        rstFeriados = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strAux2)

        i = 0
        While i < rstFeriados.Rows.Count
            ' Altera todos os dias (inclusive os dias = 7 (dia isento))
            lngRegistosFuturos = DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Update DiasProcEmpregado Set DiasProcEmpregado.DiadeSemana=" & rstFeriados.Rows(i)("DiadeSemana") &
                                                    " WHERE DiasProcEmpregado.NumeroEmpregado=" & rstFeriados.Rows(i)("NumeroEmpregado") & " And DiasProcEmpregado.Inicio=" & strSqlTermino & Format$(rstFeriados.Rows(i)("Data"), "yyyy-MM-dd") & strSqlTermino)

            i = i + 1
        End While
        rstFeriados.Clear()

        'Finaliza calculo diasprocempregados

        Call FuncoesWeb.RegistaAccao("WelnoLia, Fim Evento 15 '" & lngUtilizadorActual & " duração = " & TimeSerial(0, 0, DateDiff(DateInterval.Second, DataInicioMovimento, Now)))

        Call FuncoesWeb.AlteraCampoTabela("sisUtilizadoresLogon", "Lock", 0, "sisUtilizadoresLogon.Aplicacao='" & NomeComputador & "' And sisUtilizadoresLogon.NumeroEmpregado=" & Str(lngUtilizadorActual) & " And sisUtilizadoresLogon.NomeComputador='" & FuncoesWeb.NomeComputador & "'")
        Call Funcoes.AnulaRegistoComputador(NomeComputador)

ErrTrata:
        If MsgOk = 2 Then
            MsgBox("Fim cálculo de diaProcEmpregado. Registos processados: " & CStr(IIf(lngRegistoActual > 0, lngRegistoActual - 1, 0)), MsgBoxStyle.Information, "Informação")
        End If
        Exit Sub

ErrTrataSql:
        If (Err.Number = 3022) Or (Err.Number = 3146) Then
            Resume Next
        End If

        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (DiasProcessamentoEmpregado): " & Err.Description, MsgBoxStyle.Critical, "Erro")
        Else
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " DiasProcessamentoEmpregado() " & Err.Description)
        End If

        If NomeComputador <> "" Then
            Call FuncoesWeb.AlteraCampoTabela("sisUtilizadoresLogon", "Lock", 0, "sisUtilizadoresLogon.Aplicacao='" & NomeComputador & "' And sisUtilizadoresLogon.NumeroEmpregado=" & Str(lngUtilizadorActual) & " And sisUtilizadoresLogon.NomeComputador='" & FuncoesWeb.NomeComputador & "'")
            Call Funcoes.AnulaRegistoComputador(NomeComputador)
        End If

        Resume ErrTrata

    End Sub

End Module
