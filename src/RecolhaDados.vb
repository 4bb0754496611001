Imports System.IO
Imports WelnoLia.LordaVex.FuncoesWeb
Imports WelnoLia.LordaVex.DAL.OLEDB.LigacaoOLEDB
Imports WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB

''' <summary>
''' Reads punches from the terminal's Access file and sends them to the web service, then moves each
''' punch in the Ponto table to the workday it belongs to, and inserts expected punches, including
''' lunch breaks, from the staff schedules. Dates in SQL use cFecho: a single quote when
''' BaseSqlCronos is set, otherwise the Access "#" delimiter.
''' </summary>
Module RecolhaDados

    ''' <summary>
    ''' Always returns True, whatever the import does. The punch count returned by
    ''' ImportarDadosAnviz_MDB is discarded, and nothing runs when CronosWeb is empty.
    ''' </summary>
    Function LerFicheirosMdb(ByVal msg_Ok As Integer) As Boolean
        LerFicheirosMdb = True
        If Principal.CronosWeb <> "" Then
            Call ImportarDadosAnviz_MDB(Principal.FicheiroMdb, Principal.dtDataUltimaRecolha)
        End If
    End Function

    ''' <summary>
    ''' Sends every CheckInOut row at or after the last collection time to the web service and
    ''' returns how many the service answered "Ok". The date passed in is replaced by the server's
    ''' DataUltimaRecolha whenever the server returns a non-empty value. If anything fails before
    ''' the count is assigned, the function returns 0.
    ''' </summary>
    Function ImportarDadosAnviz_MDB(ByVal strficheiroCompleto As String, ByVal dtDataUltimaRecolha As Date) As Long

        Dim rs As New System.Data.DataTable
        Dim strSql As String
        Dim dtData As Date
        Dim i As Integer
        Dim lngContador As Long
        Dim intManual As Integer = 0
        Dim dtDataAjusteTempo As Date
        Dim blnMudouHora As Boolean
        Dim MsgOk As Integer = 10
        Dim blnInseridosPontos As Boolean = False
        Dim lngNumeroEmpregado As Long
        Dim MsgTxt As String
        Dim cFecho As String
        Dim dtDataHora As String
        Dim strCronosWeb As String
        Dim objRecolhaDados As Object
        Dim intErro As Integer
        Dim strCampo As String
        Dim STR_StatusEntradaSaida As String

        ' The handler reports the last intErro value reached, so intErro must be set before each
        ' step that can fail if the message is to point at the right step.
        On Error GoTo ImportarDadosAnviz_MDB_err

        strCronosWeb = Principal.CronosWeb & "/cronosservice.asmx?wsdl"

        ' The SOAP client is late-bound through its COM ProgID. Every call below is resolved at
        ' run time against the WSDL, so a misspelt method only fails when it executes.
        objRecolhaDados = CreateObject("MSSOAP.SoapClient30")
        intErro = 3
        intErro = 4
        objRecolhaDados.MSSoapInit(strCronosWeb, "", "", "")
        intErro = 5
        intErro = 6
        objRecolhaDados.ConnectorProperty("EnableAutoProxy") = True
        intErro = 7
        ' Semicolons are stripped from the returned field before it is converted to a Date. A
        ' string that cannot be converted sends control to the handler, and no punch is sent.
        strCampo = objRecolhaDados.LerCamposTabela("sisConfiguracaoGeral", "DataUltimaRecolha", "Codigo=1")
        If strCampo <> "" Then
            dtDataUltimaRecolha = StrTran(strCampo, ";", "")
        End If
        ' MsgOk = 2 is the interactive mode. Other values write to ErrosWS.txt instead of showing
        ' boxes.
        If Principal.MsgOk = 2 Then
            MsgBox("Data Ultima Recolha: " & dtDataUltimaRecolha)
        End If
        blnMudouHora = True

        On Error GoTo ImportarDadosAnviz_MDB_err

        If Principal.BaseSqlCronos <> "" Then
            cFecho = "'"
        Else
            cFecho = "#"
        End If

        ' The whole CheckInOut table is read and the date filter runs in code, so every run scans
        ' every row in the file.
        strSql = "Select UserID, CheckTime From CheckInOut"
        rs = LigaTabelaAccess(strficheiroCompleto, strSql)
        For i = 0 To rs.Rows.Count - 1
            STR_StatusEntradaSaida = ""
            lngNumeroEmpregado = rs.Rows(i).Item("UserID")
            dtData = rs.Rows(i).Item("CheckTime")
            ' The test is inclusive, so a punch stamped exactly at the stored collection time is
            ' sent again on the next run.
            If dtData >= dtDataUltimaRecolha Then

                ' Seconds are dropped, so the service receives minute precision. A punch at
                ' 08:05:42 is sent as 08:05.
                dtDataHora = Format(dtData, "yyyy-MM-dd") & " " & Format(dtData, "HH:mm")
                blnInseridosPontos = True
                ' The status MsgOk passed here is the local value 10, not Principal.MsgOk. Only
                ' the exact reply "Ok" is counted and written to the text file.
                STR_StatusEntradaSaida = objRecolhaDados.InserirPonto(lngNumeroEmpregado, dtDataHora, MsgOk, 0)
                If STR_StatusEntradaSaida = "Ok" Then
                    lngContador = lngContador + 1
                    If Principal.FicheiroTXT <> "" Then
                        ' Text line layout: status,employee,"yyyy-MM-dd HH:mm",0,0,0.
                        MsgTxt = CStr(MsgOk) & "," & CStr(lngNumeroEmpregado) & "," & dtDataHora & ",0,0,0"
                        GravaLinha(Principal.FicheiroTXT, MsgTxt)
                    End If
                End If
                ' Tracks the newest punch sent in this run, whether or not the service accepted
                ' it. It starts at the Date default, so the first sent punch always replaces it.
                ' Its day names the archive file.
                If dtDataAjusteTempo < dtData Then
                    dtDataAjusteTempo = dtData
                End If
            End If
        Next
        rs.Clear()
        ' The count is assigned before archiving. An archive failure therefore cannot change the
        ' result, and ArquivarFicheiro2 never raises.
        ImportarDadosAnviz_MDB = lngContador

        ' Archives the text log, not the Access file, and only when an archive folder is
        ' configured and at least one punch was accepted.
        If (Principal.DirectoriaArquivo <> "") And (lngContador > 0) Then
            ArquivarFicheiro2(Principal.FicheiroTXT, dtDataAjusteTempo, Principal.DirectoriaArquivo, ".Txt")
        End If

        Exit Function

' There is no Resume, so the function ends here. Punches already sent stay sent, and the return
' value is 0 unless the count was assigned first.
ImportarDadosAnviz_MDB_err:
        If Principal.MsgOk = 2 Then
            MsgBox("Erro imprevisto em (Form_Load): Linha:" & intErro & Err.Description, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Erro")
        Else
            GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now() & "  Linha:" & intErro & " " & Err.Description)
        End If
    End Function

    ''' <summary>
    ''' Abre o ficheiro Access indicado pelo fornecedor Jet e devolve as linhas do comando Sql.
    ''' Os erros (ficheiro inexistente, tabela em falta) passam para quem chama.
    ''' </summary>
    Function LigaTabelaAccess(ByVal strFicheiroMdb As String, ByVal strSql As String) As DataTable
        Dim Cx As New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strFicheiroMdb & ";")
        Dim DA As New System.Data.OleDb.OleDbDataAdapter(strSql, Cx)

        LigaTabelaAccess = New DataTable
        DA.Fill(LigaTabelaAccess)
    End Function

    ''' <summary>
    ''' Reassigns Ponto.Data, the workday of each punch, for the employee range or event and the
    ''' period given. It compares each punch's time of day with the schedule's start or end hour and
    ''' the global boundary FronteiraInicioFimDia. Rows must be processed in employee and DataHora
    ''' order, because each decision depends on the previous punch of the same employee.
    ''' </summary>
    Sub VerHoraInicioFimDia(ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, ByVal DataIni As Date, ByVal DataFim As Date, ByVal lngEvento As Long)
        Dim trsProc As New DataTable
        Dim rsPon As New DataTable
        Dim DataHora, DataActual, DataAnt, DataHoraAnt As Date
        Dim dtHoraInicioDia, dtHoraFimDia, dtHoraAnt As Date
        Dim HoraEntrada, HoraSaida As Date
        Dim dtHoraFronteiraFimDia As Date
        Dim dtDataHora As Date
        Dim blnPrimeiroDiaProc As Boolean
        Dim blnFronteiraInicioFimDia, blnIniFimDiaAutomatico As Boolean
        Dim blnPrimeiroPontoInicioFimDiaDifMeiaNoite As Boolean
        Dim numEmpregado As Long
        Dim x, intDiaInicio As Integer
        Dim intRegistadoPor As Integer
        Dim PrimeiroPontoDiaProcessamento(1, 1) As Date
        Dim LngCont As Long
        Dim strSql, intaux8 As String
        Dim lngHorarioAnterior As Long
        Dim lngNumeroInseridoRecord As Long
        Dim cFecho As String
        Dim strFiltro As String
        Dim blnResetarInicioFimDia As Boolean
        Dim strEventosPessoal As String
        Dim strSQLSeleccao As String

        On Error GoTo VerHoraInicioFimDia_err

        If Principal.BaseSqlCronos <> "" Then
            cFecho = "'"
        Else
            cFecho = "#"
        End If
        blnResetarInicioFimDia = False

        ' Moves DataIni forward and DataFim back until ValidaData accepts each of them. If the two
        ' meet without an accepted day, the sub exits before changing anything.
        While Not ValidaData(DataIni, Nothing, "", True)
            If DataIni < DataFim Then
                DataIni = DateAdd(DateInterval.Day, 1, DataIni)
            Else
                Exit Sub
            End If
        End While
        While Not ValidaData(DataFim, Nothing, "", True)
            If DataFim > DataIni Then
                DataFim = DateAdd(DateInterval.Day, -1, DataFim)
            Else
                Exit Sub
            End If
        End While

        ' strFiltro is used only by the Pessoal update below. The Ponto statements use
        ' EmpregadoIni and EmpregadoFim directly, even when they are 0.
        If EmpregadoIni > 0 Then
            strFiltro = " And NumeroEmpregado >= " & CStr(EmpregadoIni) & " And NumeroEmpregado <= " & CStr(EmpregadoFim)
        Else
            strFiltro = ""
        End If

        dtDataHora = Now()

        RegistaAccao("WelnoLia, Início Verificação Início/fim do Dia, Local: " & NomeComputador() & " Filtro: Empregados entre " & EmpregadoIni & " e " & EmpregadoFim & " Período entre " & DataIni & " e " & DataFim)

        ' The boundary defaults to noon when no configuration row is found.
        dtHoraFronteiraFimDia = LerCampoTabela("SisConfiguracaoGeral", "FronteiraInicioFimDia", "Codigo=1", #12:00:00 PM#)

        If LerCampoTabela("Pessoal", "NumeroEmpregado", "Pessoal.Processar=-1", 0) = 0 Then
            Processamento.DiasProcessamento(DateAdd(DateInterval.Day, -1, DataIni), DateAdd(DateInterval.Day, 1, DataFim), True, 0, "", True, True, 0, 0)
            FastExecNonQuery("UPDATE Pessoal SET Pessoal.Processar = -1 Where Pessoal.Demissao Is Null " & strFiltro)
            blnResetarInicioFimDia = True
        Else
            Processamento.DiasProcessamento(DateAdd(DateInterval.Day, -1, DataIni), DateAdd(DateInterval.Day, 1, DataFim), True, 0, "", False, False, 0, 0)
        End If

        strEventosPessoal = Funcoes.LersisEventosPessoal(lngEvento)
        ' These resets use T-SQL Cast and run only on SQL Server. On Access the existing Data
        ' values are kept as the starting point.
        If Principal.BaseSqlCronos <> "" Then
            If lngEvento <> 0 And (Val(strEventosPessoal) <> 0) Then
                ' Step 1 marks, with status 2, registered punches whose workday differs from their
                ' calendar day. Manual codes -1 and -6 are never touched.
                strSQLSeleccao = "UPDATE Ponto SET StatusEntradaSaida = 2"
                strSQLSeleccao &= " Where Ponto.Data <> Cast(Ponto.DataHora As Date)"
                strSQLSeleccao = strSQLSeleccao & " And Ponto.NumeroEmpregado In (Select sisEventosPessoal.NumeroEmpregado From sisEventosPessoal Where Evento=" & CStr(lngEvento) & ")"
                strSQLSeleccao = strSQLSeleccao & " AND Ponto.Data >= " & cFecho & Format(DataIni, "yyyy-MM-dd") & cFecho
                strSQLSeleccao = strSQLSeleccao & " AND Ponto.Data <= " & cFecho & Format(DataFim, "yyyy-MM-dd") & cFecho
                strSQLSeleccao = strSQLSeleccao & " And Ponto.Manual <> -1 And Ponto.Manual <> -6 And Not Ponto.RegistadoPor Is Null"
                lngNumeroInseridoRecord = FastExecNonQuery(strSQLSeleccao)
                ' Step 2 puts unregistered automatic punches back on the day of DataHoraHorario.
                ' It must run between the two status updates so that step 3 sees the reset
                ' workday. The bound "< DataFim + 1" keeps all of DataFim even if Data carries a
                ' time part.
                strSQLSeleccao = "UPDATE Ponto SET Ponto.Data = Cast(Ponto.DataHoraHorario As Date)"
                strSQLSeleccao &= " Where Ponto.Data <> Cast(Ponto.DataHoraHorario As Date)"
                strSQLSeleccao = strSQLSeleccao & " And Ponto.NumeroEmpregado In (" & strEventosPessoal & ")"
                strSQLSeleccao = strSQLSeleccao & " AND Ponto.Data >= " & cFecho & Format(DataIni, "yyyy-MM-dd") & cFecho
                strSQLSeleccao = strSQLSeleccao & " AND Ponto.Data < " & cFecho & Format(DateAdd(DateInterval.Day, 1, DataFim), "yyyy-MM-dd") & cFecho
                strSQLSeleccao = strSQLSeleccao & " And Ponto.Manual = 0 And Ponto.RegistadoPor Is Null"
                lngNumeroInseridoRecord = FastExecNonQuery(strSQLSeleccao)
                ' Step 3 sets status 0 across the range, so the loop below starts from a clean
                ' status on these rows.
                strSQLSeleccao = "UPDATE Ponto SET StatusEntradaSaida = 0"
                strSQLSeleccao = strSQLSeleccao & " Where Ponto.NumeroEmpregado In (" & strEventosPessoal & ")"
                strSQLSeleccao = strSQLSeleccao & " AND Ponto.Data >= " & cFecho & Format(DataIni, "yyyy-MM-dd") & cFecho
                strSQLSeleccao = strSQLSeleccao & " AND Ponto.Data <= " & cFecho & Format(DataFim, "yyyy-MM-dd") & cFecho
                strSQLSeleccao = strSQLSeleccao & " And Ponto.Manual <> -1 And Ponto.Manual <> -6 "
                lngNumeroInseridoRecord = FastExecNonQuery(strSQLSeleccao)
            Else
                strSQLSeleccao = "UPDATE Ponto SET StatusEntradaSaida = 2"
                strSQLSeleccao &= " Where Ponto.Data <> Cast(Ponto.DataHora As Date)"
                strSQLSeleccao = strSQLSeleccao & " And Ponto.NumeroEmpregado >= " & CStr(EmpregadoIni)
                strSQLSeleccao = strSQLSeleccao & " AND Ponto.NumeroEmpregado <= " & CStr(EmpregadoFim)
                strSQLSeleccao = strSQLSeleccao & " AND Ponto.Data >= " & cFecho & Format(DataIni, "yyyy-MM-dd") & cFecho
                strSQLSeleccao = strSQLSeleccao & " AND Ponto.Data <= " & cFecho & Format(DataFim, "yyyy-MM-dd") & cFecho
                strSQLSeleccao = strSQLSeleccao & " And Ponto.Manual <> -1 And Ponto.Manual <> -6 And Not Ponto.RegistadoPor Is Null"
                lngNumeroInseridoRecord = FastExecNonQuery(strSQLSeleccao)
                strSQLSeleccao = "UPDATE Ponto SET Ponto.Data = Cast(Ponto.DataHoraHorario As Date)"
                strSQLSeleccao &= " Where Ponto.Data <> Cast(Ponto.DataHoraHorario As Date)"
                strSQLSeleccao = strSQLSeleccao & " AND Ponto.NumeroEmpregado >= " & CStr(EmpregadoIni)
                strSQLSeleccao = strSQLSeleccao & " AND Ponto.NumeroEmpregado <= " & CStr(EmpregadoFim)
                strSQLSeleccao = strSQLSeleccao & " AND Ponto.Data >= " & cFecho & Format(DataIni, "yyyy-MM-dd") & cFecho
                strSQLSeleccao = strSQLSeleccao & " AND Ponto.Data < " & cFecho & Format(DateAdd(DateInterval.Day, 1, DataFim), "yyyy-MM-dd") & cFecho
                strSQLSeleccao = strSQLSeleccao & " And Ponto.Manual = 0 And Ponto.RegistadoPor Is Null"
                lngNumeroInseridoRecord = FastExecNonQuery(strSQLSeleccao)
                strSQLSeleccao = "UPDATE Ponto SET StatusEntradaSaida = 0"
                strSQLSeleccao = strSQLSeleccao & " Where Ponto.NumeroEmpregado >= " & CStr(EmpregadoIni)
                strSQLSeleccao = strSQLSeleccao & " AND Ponto.NumeroEmpregado <= " & CStr(EmpregadoFim)
                strSQLSeleccao = strSQLSeleccao & " AND Ponto.Data >= " & cFecho & Format(DataIni, "yyyy-MM-dd") & cFecho
                strSQLSeleccao = strSQLSeleccao & " AND Ponto.Data <= " & cFecho & Format(DataFim, "yyyy-MM-dd") & cFecho
                strSQLSeleccao = strSQLSeleccao & " And Ponto.Manual = 0 "
                lngNumeroInseridoRecord = FastExecNonQuery(strSQLSeleccao)
            End If
        End If

        ' Picks the schedule column: Horario1 when DiasProcEmpregado has it, otherwise Horario. It
        ' is aliased so that later code always reads "Horario". Ponto is inner-joined to
        ' DiasProcEmpregado on the workday, so punches without a processing-day row are skipped.
        ' Horarios is a left join, so its columns may be DBNull.
        If Funcoes.TemCampo("DiasProcEmpregado", "Horario1") Then
            intaux8 = "SELECT Ponto.NumeroEmpregado, Pessoal.Nome, Pessoal.CentroCusto, Pessoal.Oficina, Ponto.DataHora, Ponto.Data, Ponto.Manual, Ponto.Funcao, Ponto.Relogio, Ponto.NumeroFicheiro, Ponto.StatusEntradaSaida, Ponto.DataHoraHorario, Ponto.Anulado, DiasProcEmpregado.Horario1 As Horario, Horarios.HoraInicioFimDia, Horarios.HoraInicioDia, Horarios.HoraFimDia, Horarios.ExportarInicioFimDiaPonto, Horarios.IniciofimDiaAutomatico, Horarios.TipoHorario, Ponto.RegistadoPor " & _
           " FROM Pessoal INNER JOIN (Ponto INNER JOIN (DiasProcEmpregado LEFT JOIN Horarios ON DiasProcEmpregado.Horario1 = Horarios.Horario) " & _
           " ON (Ponto.Data = DiasProcEmpregado.Inicio) AND (Ponto.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado)) ON Pessoal.NumeroEmpregado = Ponto.NumeroEmpregado" & _
           " WHERE Ponto.Anulado = 0 AND Pessoal.NumeroEmpregado>=1"
        Else
            intaux8 = "SELECT Ponto.NumeroEmpregado, Pessoal.Nome, Pessoal.CentroCusto, Pessoal.Oficina, Ponto.DataHora, Ponto.Data, Ponto.Manual, Ponto.Funcao, Ponto.Relogio, Ponto.NumeroFicheiro, Ponto.StatusEntradaSaida, Ponto.DataHoraHorario, Ponto.Anulado, DiasProcEmpregado.Horario, Horarios.HoraInicioFimDia, Horarios.HoraInicioDia, Horarios.HoraFimDia, Horarios.ExportarInicioFimDiaPonto, Horarios.IniciofimDiaAutomatico, Horarios.TipoHorario, Ponto.RegistadoPor " & _
           " FROM Pessoal INNER JOIN (Ponto INNER JOIN (DiasProcEmpregado LEFT JOIN Horarios ON DiasProcEmpregado.Horario = Horarios.Horario) " & _
           " ON (Ponto.Data = DiasProcEmpregado.Inicio) AND (Ponto.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado)) ON Pessoal.NumeroEmpregado = Ponto.NumeroEmpregado" & _
           " WHERE Ponto.Anulado = 0 AND Pessoal.NumeroEmpregado>=1"
        End If
        ' Flag taken from the boundary's minute. Str adds a leading space, so minute 59 gives "
        ' 59" and the third character is "9", which sets the flag. Minutes 19, 29, 39, 49 and 59
        ' set it; minute 9 gives " 9", whose third character is empty, so it does not.
        blnPrimeiroPontoInicioFimDiaDifMeiaNoite = (Mid(Str(Minute(dtHoraFronteiraFimDia)), 3, 1) = "9")

        ' With an event and a non-empty staff list, the list selects the employees. Otherwise the
        ' number range does. The day window is one day wider each side than the period, and the
        ' ORDER BY is required by the change-of-employee test in the loop.
        If lngEvento <> 0 And (Val(strEventosPessoal) <> 0) Then
            strSql = "SELECT qryPontoFiltradoHorarios.NumeroEmpregado, qryPontoFiltradoHorarios.DataHora, qryPontoFiltradoHorarios.DataHoraHorario, qryPontoFiltradoHorarios.Data, qryPontoFiltradoHorarios.Manual, qryPontoFiltradoHorarios.Horario, qryPontoFiltradoHorarios.HoraIniciofimDia, qryPontoFiltradoHorarios.HoraInicioDia, qryPontoFiltradoHorarios.HoraFimDia, qryPontoFiltradoHorarios.IniciofimDiaAutomatico, qryPontoFiltradoHorarios.StatusEntradaSaida, qryPontoFiltradoHorarios.Horario, qryPontoFiltradoHorarios.RegistadoPor FROM (" & intaux8 & ") As qryPontoFiltradoHorarios WHERE qryPontoFiltradoHorarios.StatusEntradaSaida <= 2 And qryPontoFiltradoHorarios.NumeroEmpregado In (" & strEventosPessoal & ")"
            strSql = strSql & " AND qryPontoFiltradoHorarios.Data >= " & cFecho & Format(DateAdd(DateInterval.Day, -1, DataIni), "yyyy-MM-dd") & cFecho
            strSql = strSql & " AND qryPontoFiltradoHorarios.Data <= " & cFecho & Format(DateAdd(DateInterval.Day, 1, DataFim), "yyyy-MM-dd") & cFecho
            strSql = strSql & " ORDER BY qryPontoFiltradoHorarios.NumeroEmpregado, qryPontoFiltradoHorarios.DataHora"
        Else
            strSql = "SELECT qryPontoFiltradoHorarios.NumeroEmpregado, qryPontoFiltradoHorarios.DataHora, qryPontoFiltradoHorarios.DataHoraHorario, qryPontoFiltradoHorarios.Data, qryPontoFiltradoHorarios.Manual, qryPontoFiltradoHorarios.Horario, qryPontoFiltradoHorarios.HoraIniciofimDia, qryPontoFiltradoHorarios.HoraInicioDia, qryPontoFiltradoHorarios.HoraFimDia, qryPontoFiltradoHorarios.IniciofimDiaAutomatico, qryPontoFiltradoHorarios.StatusEntradaSaida, qryPontoFiltradoHorarios.Horario, qryPontoFiltradoHorarios.RegistadoPor FROM (" & intaux8 & ") As qryPontoFiltradoHorarios WHERE qryPontoFiltradoHorarios.StatusEntradaSaida <= 2 And qryPontoFiltradoHorarios.NumeroEmpregado >= " & CStr(EmpregadoIni)
            strSql = strSql & " AND qryPontoFiltradoHorarios.NumeroEmpregado <= " & CStr(EmpregadoFim)
            strSql = strSql & " AND qryPontoFiltradoHorarios.Data >= " & cFecho & Format(DateAdd(DateInterval.Day, -1, DataIni), "yyyy-MM-dd") & cFecho
            strSql = strSql & " AND qryPontoFiltradoHorarios.Data <= " & cFecho & Format(DateAdd(DateInterval.Day, 1, DataFim), "yyyy-MM-dd") & cFecho
            strSql = strSql & " ORDER BY qryPontoFiltradoHorarios.NumeroEmpregado, qryPontoFiltradoHorarios.DataHora"
        End If
        rsPon = FastExecReader(strSql)
        LngCont = 0
        x = 0
VerHoraInicioFimDia_linha:
        While x < rsPon.Rows.Count
            ' Resets the per-employee state. The query excludes employee numbers below 1, so the
            ' first row always takes this branch. From here on, intRegistadoPor is the punch's
            ' position inside the current workday (1 = first); it is not the RegistadoPor column.
            If numEmpregado <> rsPon.Rows(x).Item("NumeroEmpregado") Then
                dtHoraAnt = Nothing
                dtHoraInicioDia = Nothing
                intRegistadoPor = 1
                If x < rsPon.Rows.Count Then
                    DataHora = rsPon.Rows(x).Item("DataHora")
                    DataAnt = rsPon.Rows(x).Item("Data")
                End If
                numEmpregado = rsPon.Rows(x).Item("NumeroEmpregado")
            End If
            If Not IsDBNull(rsPon.Rows(x).Item("IniciofimDiaAutomatico")) Then
                blnIniFimDiaAutomatico = rsPon.Rows(x).Item("IniciofimDiaAutomatico")
            End If

            If (DateDiff(DateInterval.Day, DataAnt, rsPon.Rows(x).Item("Data"))) > 1 Then
                intRegistadoPor = 0
            End If
            ' Reference hour: HoraInicioDia, or HoraFimDia when there is no start. Below, a punch
            ' at or after the start selects the start, and a punch at or before the end selects
            ' the end; the end wins when both hold. Example: with start 06:00 and end 22:00, a
            ' punch at 23:00 selects 06:00, while punches at 05:00 and 10:00 select 22:00.
            If Not IsDBNull(rsPon.Rows(x).Item("HoraInicioDia")) Then
                dtHoraInicioDia = Format(rsPon.Rows(x).Item("HoraInicioDia"), "HH:mm")
            ElseIf Not IsDBNull(rsPon.Rows(x).Item("HoraFimDia")) Then
                dtHoraInicioDia = Format(rsPon.Rows(x).Item("HoraFimDia"), "HH:mm")
            Else
                dtHoraInicioDia = Nothing
            End If
            If (Not IsDBNull(rsPon.Rows(x).Item("HoraInicioDia"))) Then
                If CDate(Format(rsPon.Rows(x).Item("DataHora"), "HH:mm")) >= CDate(Format(rsPon.Rows(x).Item("HoraInicioDia"), "HH:mm")) Then
                    dtHoraInicioDia = Format(rsPon.Rows(x).Item("HoraInicioDia"), "HH:mm")
                End If
            End If
            If (Not IsDBNull(rsPon.Rows(x).Item("HoraFimDia"))) Then
                If CDate(Format(rsPon.Rows(x).Item("DataHora"), "HH:mm")) <= CDate(Format(rsPon.Rows(x).Item("HoraFimDia"), "HH:mm")) Then
                    dtHoraInicioDia = Format(rsPon.Rows(x).Item("HoraFimDia"), "HH:mm")
                End If
            End If

            ' A punch is on a boundary when its position is even (2nd, 4th and so on) or when more
            ' than one calendar midnight separates it from the previous punch.
            blnFronteiraInicioFimDia = ((intRegistadoPor Mod 2 = 0 And intRegistadoPor > 0) Or (DateDiff(DateInterval.Day, DataHora, rsPon.Rows(x).Item("DataHora")) > 1))

            If intRegistadoPor = 0 Then
                blnFronteiraInicioFimDia = True
            End If
            ' DataHoraAnt records the first punch on a later calendar day. The tests below compare
            ' it with the current punch to recognise that punch.
            If (DateDiff(DateInterval.Day, DataHora, rsPon.Rows(x).Item("DataHora"))) >= 1 Then
                DataHoraAnt = rsPon.Rows(x).Item("DataHora")
            End If
            ' The schedule has neither hour, so the next row of the same employee is consulted for
            ' its reference hour and auto flag, and x is restored afterwards. Unlike the first
            ' pass, the refinement here needs both hours to be present.
            If (IsDBNull(rsPon.Rows(x).Item("HoraInicioDia"))) And (IsDBNull(rsPon.Rows(x).Item("HoraFimDia"))) Then
                dtHoraInicioDia = Nothing
                If Not IsDBNull(rsPon.Rows(x).Item("IniciofimDiaAutomatico")) Then
                    blnIniFimDiaAutomatico = rsPon.Rows(x).Item("IniciofimDiaAutomatico")
                End If
                x = x + 1
                If x < rsPon.Rows.Count Then
                    If (Not IsDBNull(rsPon.Rows(x).Item("HoraInicioDia")) Or Not IsDBNull(rsPon.Rows(x).Item("HoraFimDia"))) And numEmpregado = rsPon.Rows(x).Item("NumeroEmpregado") Then
                        If (Not IsDBNull(rsPon.Rows(x).Item("HoraInicioDia"))) Then
                            dtHoraInicioDia = Format(rsPon.Rows(x).Item("HoraInicioDia"), "HH:mm")
                        ElseIf (Not IsDBNull(rsPon.Rows(x).Item("HoraFimDia"))) Then
                            dtHoraInicioDia = Format(rsPon.Rows(x).Item("HoraFimDia"), "HH:mm")
                        Else
                            dtHoraInicioDia = Nothing
                        End If
                        If Not IsDBNull(rsPon.Rows(x).Item("HoraInicioDia")) And Not IsDBNull(rsPon.Rows(x).Item("HoraFimDia")) Then
                            If CDate(Format(rsPon.Rows(x).Item("DataHora"), "HH:mm")) >= CDate(Format(rsPon.Rows(x).Item("HoraInicioDia"), "HH:mm")) Then
                                dtHoraInicioDia = Format(rsPon.Rows(x).Item("HoraInicioDia"), "HH:mm")
                            End If
                            If CDate(Format(rsPon.Rows(x).Item("DataHora"), "HH:mm")) <= CDate(Format(rsPon.Rows(x).Item("HoraFimDia"), "HH:mm")) Then
                                dtHoraInicioDia = Format(rsPon.Rows(x).Item("HoraFimDia"), "HH:mm")
                            End If
                        End If
                        If Not IsDBNull(rsPon.Rows(x).Item("IniciofimDiaAutomatico")) Then
                            blnIniFimDiaAutomatico = rsPon.Rows(x).Item("IniciofimDiaAutomatico")
                        End If
                    End If
                End If
                x = x - 1
                ' If the hour borrowed from the next row is later than the previous reference, and
                ' this punch's hour is earlier than the previous reference's hour, the previous
                ' reference is kept.
                If (dtHoraInicioDia <> dtHoraAnt) Then
                    If ((dtHoraAnt < dtHoraInicioDia) And (Hour(rsPon.Rows(x).Item("DataHora")) < Hour(dtHoraAnt))) Then
                        dtHoraInicioDia = dtHoraAnt
                    End If
                End If
            Else
                ' A reference of exactly 00:00 equals Nothing, so a midnight hour is treated as
                ' unset and the next row is consulted as well.
                If dtHoraInicioDia = Nothing Then
                    x = x + 1
                    If x < rsPon.Rows.Count Then
                        If numEmpregado = rsPon.Rows(x).Item("NumeroEmpregado") Then
                            If (Not IsDBNull(rsPon.Rows(x).Item("HoraInicioDia"))) Then
                                dtHoraInicioDia = Format(rsPon.Rows(x).Item("HoraInicioDia"), "HH:mm")
                            ElseIf (Not IsDBNull(rsPon.Rows(x).Item("HoraFimDia"))) Then
                                dtHoraInicioDia = Format(rsPon.Rows(x).Item("HoraFimDia"), "HH:mm")
                            Else
                                dtHoraInicioDia = Nothing
                            End If
                            If Not IsDBNull(rsPon.Rows(x).Item("HoraInicioDia")) And Not IsDBNull(rsPon.Rows(x).Item("HoraFimDia")) Then
                                If CDate(Format(rsPon.Rows(x).Item("DataHora"), "HH:mm")) >= CDate(Format(rsPon.Rows(x).Item("HoraInicioDia"), "HH:mm")) Then
                                    dtHoraInicioDia = Format(rsPon.Rows(x).Item("HoraInicioDia"), "HH:mm")
                                End If
                                If CDate(Format(rsPon.Rows(x).Item("DataHora"), "HH:mm")) <= CDate(Format(rsPon.Rows(x).Item("HoraFimDia"), "HH:mm")) Then
                                    dtHoraInicioDia = Format(rsPon.Rows(x).Item("HoraFimDia"), "HH:mm")
                                End If
                            End If
                            If Not IsDBNull(rsPon.Rows(x).Item("IniciofimDiaAutomatico")) Then
                                blnIniFimDiaAutomatico = rsPon.Rows(x).Item("IniciofimDiaAutomatico")
                            End If
                        End If
                    End If
                    x = x - 1

                End If
            End If
            ' DataActual is the current workday. AlterarData updates it by reference when it
            ' rewrites the row.
            DataActual = rsPon.Rows(x).Item("Data")
            ' Only punches with no RegistadoPor are moved. A punch is considered only when there
            ' is a reference hour or when its stored workday lies before its calendar day.
            If (dtHoraInicioDia > #12:00:00 AM# Or (DateDiff(DateInterval.Day, rsPon.Rows(x).Item("Data"), rsPon.Rows(x).Item("DataHora"))) >= 1) And (IsDBNull(rsPon.Rows(x).Item("RegistadoPor"))) Then
                ' dtHoraFimDia is reused here to hold the punch's time of day, not the schedule's
                ' end.
                dtHoraFimDia = Format(rsPon.Rows(x).Item("DataHora"), "HH:mm")
                ' Reference minute 1, or a two-digit minute ending in 1 (11, 21, 31, 41, 51), or
                ' the schedule's IniciofimDiaAutomatico flag, selects the rules below instead of
                ' the fixed morning and evening rules.
                If (Mid(Str(Minute(dtHoraInicioDia)), 3, 1) = "1" Or Str(Minute(dtHoraInicioDia)) = " 1") Or blnIniFimDiaAutomatico = True Then
                    If blnPrimeiroPontoInicioFimDiaDifMeiaNoite Then
                        ' Keeps the calendar day when the row is the employee's first punch, or
                        ' lies more than 12 hours before the previous punch, and the punch is at
                        ' 05:00 or later.
                        If ((DateDiff(DateInterval.Hour, rsPon.Rows(x).Item("DataHora"), DataHora) > 12) Or (DataHora = rsPon.Rows(x).Item("DataHora"))) And (Hour(rsPon.Rows(x).Item("DataHora")) > 4) And IsDBNull(rsPon.Rows(x).Item("RegistadoPor")) Then
                            AlterarData(rsPon.Rows(x).Item("NumeroEmpregado"), rsPon.Rows(x).Item("DataHora"), DataActual, 0)
                        ElseIf (Hour(rsPon.Rows(x).Item("DataHora")) < Hour(dtHoraInicioDia)) And ((DataHoraAnt <> rsPon.Rows(x).Item("DataHora")) And blnFronteiraInicioFimDia) And IsDBNull(rsPon.Rows(x).Item("RegistadoPor")) Then
                            AlterarData(rsPon.Rows(x).Item("NumeroEmpregado"), rsPon.Rows(x).Item("DataHora"), DataActual, 0)
                        ElseIf (Hour(rsPon.Rows(x).Item("DataHora")) < Hour(dtHoraInicioDia)) And (((DataHoraAnt <> rsPon.Rows(x).Item("DataHora")) Or (Not blnFronteiraInicioFimDia)) Or (blnFronteiraInicioFimDia And (DataHoraAnt = rsPon.Rows(x).Item("DataHora")) And (Hour(rsPon.Rows(x).Item("DataHora")) < 4))) And IsDBNull(rsPon.Rows(x).Item("RegistadoPor")) Then
                            AlterarData(rsPon.Rows(x).Item("NumeroEmpregado"), rsPon.Rows(x).Item("DataHora"), DataActual, -1)
                        ElseIf IsDBNull(rsPon.Rows(x).Item("RegistadoPor")) Then
                            AlterarData(rsPon.Rows(x).Item("NumeroEmpregado"), rsPon.Rows(x).Item("DataHora"), DataActual, 0)
                        End If
                    Else
                        ' The call receives intDiaInicio as read for an earlier row's schedule (0
                        ' on the first call), because the value is refreshed only after the call.
                        ' PrimeiroPontoDiaProcessamento carries the first punch of each workday
                        ' across calls. DiaInicio defaults to 2 when the schedule has no period of
                        ' type 1.
                        HoraInicioFimDiaLivre(rsPon.Rows(x).Item("NumeroEmpregado"), rsPon.Rows(x).Item("Data"), rsPon.Rows(x).Item("DataHora"), rsPon.Rows(x).Item("Manual"), IIf(IsDBNull(rsPon.Rows(x).Item("RegistadoPor")), -1, rsPon.Rows(x).Item("RegistadoPor")), dtHoraInicioDia, dtHoraFimDia, DataActual, DataAnt, DataHora, blnFronteiraInicioFimDia, PrimeiroPontoDiaProcessamento, dtHoraFronteiraFimDia, intDiaInicio)
                        If lngHorarioAnterior <> rsPon.Rows(x).Item("Horario") Then
                            intDiaInicio = LerCampoTabela("HorariosPeriodos", "DiaInicio", "TipoPeriodo=1 And Horario=" & rsPon.Rows(x).Item("Horario"), 2)
                            blnPrimeiroDiaProc = (intDiaInicio = 0)
                        End If
                    End If
                ElseIf dtHoraInicioDia > TimeSerial(0, 0, 0) And dtHoraInicioDia < dtHoraFronteiraFimDia And dtHoraFimDia <= dtHoraInicioDia And IsDBNull(rsPon.Rows(x).Item("RegistadoPor")) And dtHoraFimDia > HoraEntrada Then
                    AlterarData(rsPon.Rows(x).Item("NumeroEmpregado"), rsPon.Rows(x).Item("DataHora"), DataActual, -1)
                ElseIf dtHoraInicioDia > TimeSerial(0, 0, 0) And dtHoraInicioDia >= dtHoraFronteiraFimDia And dtHoraFimDia >= dtHoraInicioDia And IsDBNull(rsPon.Rows(x).Item("RegistadoPor")) And (blnFronteiraInicioFimDia Or Not blnIniFimDiaAutomatico) Then
                    AlterarData(rsPon.Rows(x).Item("NumeroEmpregado"), rsPon.Rows(x).Item("DataHora"), DataActual, 1)
                ElseIf DatePart(DateInterval.Day, rsPon.Rows(x).Item("DataHora")) > DatePart(DateInterval.Day, rsPon.Rows(x).Item("Data")) And IsDBNull(rsPon.Rows(x).Item("RegistadoPor")) Then
                    AlterarData(rsPon.Rows(x).Item("NumeroEmpregado"), rsPon.Rows(x).Item("DataHora"), DataActual, 0)
                ElseIf DatePart(DateInterval.Day, rsPon.Rows(x).Item("DataHora")) < DatePart(DateInterval.Day, rsPon.Rows(x).Item("Data")) And IsDBNull(rsPon.Rows(x).Item("RegistadoPor")) Then
                    AlterarData(rsPon.Rows(x).Item("NumeroEmpregado"), rsPon.Rows(x).Item("DataHora"), DataActual, 0)
                End If
            End If
            ' The position grows while the workday stays the same and the time differs. Otherwise
            ' it restarts at 1, and the schedule's entry and exit hours are reloaded for the new
            ' day.
            If (rsPon.Rows(x).Item("DataHora") <> DataHora) And ((Format(DataActual, "yyyy-MM-dd") = Format(DataAnt, "yyyy-MM-dd"))) Then
                intRegistadoPor = intRegistadoPor + 1
            Else
                intRegistadoPor = 1
                If Not IsDBNull(rsPon.Rows(x).Item("HoraInicioDia")) Then
                    HoraEntrada = Format(rsPon.Rows(x).Item("HoraInicioDia"), "HH:mm")
                Else
                    HoraEntrada = Nothing
                End If
                If Not IsDBNull(rsPon.Rows(x).Item("HoraFimDia")) Then
                    HoraSaida = Format(rsPon.Rows(x).Item("HoraFimDia"), "HH:mm")
                Else
                    HoraSaida = Nothing
                End If
                ' A reference equal to neither schedule hour was borrowed from another row. It is
                ' cleared with the auto flag so that it does not carry into the next row's
                ' decision.
                If dtHoraInicioDia <> HoraEntrada And dtHoraInicioDia <> HoraSaida Then
                    dtHoraInicioDia = Nothing
                    blnIniFimDiaAutomatico = False
                End If
            End If
            DataHora = rsPon.Rows(x).Item("DataHora")
            DataAnt = DataActual
            If Not IsDBNull(rsPon.Rows(x).Item("Horario")) Then
                lngHorarioAnterior = rsPon.Rows(x).Item("Horario")
            End If
            dtHoraAnt = dtHoraInicioDia
            x = x + 1
            LngCont = LngCont + 1
        End While

        If blnResetarInicioFimDia Then
            FastExecNonQuery("UPDATE Pessoal SET Pessoal.Processar = 0")
        End If

        strSQLSeleccao = "qryPontoRegistosDia.NumeroEmpregado >= " & CStr(EmpregadoIni) & " And qryPontoRegistosDia.NumeroEmpregado <= " & CStr(EmpregadoFim)
        Processamento.DiasProcEmpregadoRegistosDia(strSQLSeleccao, DataIni, DataFim, lngEvento, strEventosPessoal)
        RegistaAccao("WelnoLia, Fim Verificação Início/fim do Dia,  duração = " & TimeSerial(0, 0, DateDiff(DateInterval.Second, dtDataHora, Now())))

        rsPon.Clear()

        Exit Sub

' An error is logged. Inside the punch loop processing resumes at the next row; elsewhere it
' resumes after the failing statement, so the batch continues instead of aborting.
VerHoraInicioFimDia_err:
        GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now() & " VerHoraInicioFimDia() " & Err.Description)
        If LngCont < rsPon.Rows.Count Then
            LngCont = LngCont + 1
            x = LngCont
            Resume VerHoraInicioFimDia_linha
        End If
        Resume Next

    End Sub


    ''' <summary>
    ''' Sets the workday of one punch, found by employee and DataHora to the second, to the punch's
    ''' calendar day plus intDia. The status becomes 1 for -1, 2 for +1 and 0 otherwise. Example: a
    ''' punch at 00:30 with intDia -1 goes to the previous calendar day with status 1.
    ''' </summary>
    Sub AlterarData(ByVal lngNumeroEmpregado As Long, ByVal dtDatahora As Date, ByRef DataActual As Date, ByVal intDia As Integer)
        Dim rsSeleccao As New DataTable
        Dim rs As New DataTable
        Dim strSql As String
        Dim int_StatusEntradaSaida As Integer
        Dim lngNumeroRecord As Long
        Dim cFecho As String

        On Error GoTo AlterarData_err
        If Principal.BaseSqlCronos <> "" Then
            cFecho = "'"
        Else
            cFecho = "#"
        End If

        strSql = "SELECT NumeroEmpregado, Data, DataHora, StatusEntradaSaida FROM Ponto WHERE NumeroEmpregado = " & lngNumeroEmpregado & " And DataHora = " & cFecho & Format(dtDatahora, "yyyy-MM-dd HH:mm:ss") & cFecho
        rsSeleccao = FastExecReader(strSql)
        If rsSeleccao.Rows.Count <> 0 Then
            ' DataActual is updated whenever the punch exists, even if the UPDATE below changes
            ' nothing because Manual is not 0. The time part is dropped through the date-only
            ' format.
            DataActual = Format(DateAdd(DateInterval.Day, intDia, dtDatahora), "yyyy-MM-dd")
            If intDia = -1 Then
                int_StatusEntradaSaida = 1
            ElseIf intDia = 1 Then
                int_StatusEntradaSaida = 2
            Else
                int_StatusEntradaSaida = 0
            End If
            lngNumeroRecord = FastExecNonQuery("Update Ponto Set Data=" & cFecho & Format(DateAdd(DateInterval.Day, intDia, dtDatahora), "yyyy-MM-dd") & cFecho & ", StatusEntradaSaida=" & CStr(int_StatusEntradaSaida) & " WHERE Ponto.Manual=0 And Ponto.NumeroEmpregado = " & Str(lngNumeroEmpregado) & " And Ponto.DataHora = " & cFecho & Format(dtDatahora, "yyyy-MM-dd HH:mm:ss") & cFecho)
        End If

AlterarData_fim:
        Exit Sub
AlterarData_err:

        If Principal.MsgOk = 0 Then
            GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now() & " AlterarData() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Resume AlterarData_fim

    End Sub

    ''' <summary>
    ''' Workday rules used when the boundary minute flag is set. Here HoraInicioFimDia is the
    ''' reference hour, dtHoraPonto is the punch's time of day, UltimoPontoDiaAntPar is the caller's
    ''' boundary flag, and lngRegistadoPor is -1 when RegistadoPor is null.
    ''' PrimeiroPontoDiaProcessamento(0,0) holds the workday of its first punch and (0,1) that
    ''' punch's DataHora. Manual codes 0, -5 and -4 count as automatic throughout.
    ''' </summary>
    Sub HoraInicioFimDiaLivre(ByVal lngNumeroEmpregado As Long, ByVal dtData As Date, ByVal dtDataHora As Date, ByVal intManual As Integer, ByVal lngRegistadoPor As Long, ByVal HoraInicioFimDia As Date, ByVal dtHoraPonto As Date, ByRef DataActual As Date, ByRef DataAnt As Date, ByVal DataHoraAnt As Date, ByVal UltimoPontoDiaAntPar As Boolean, ByRef PrimeiroPontoDiaProcessamento As Object, ByVal dtFronteiraInicioFimDia As Date, ByVal intDiaInicio As Integer)
        Dim dtDifTempsAntes As Date
        Dim dtDifTempsDepois As Date
        Dim blnFronteiraInicioFimDia As Boolean
        Dim blnAlmocoCorrido As Boolean

        On Error GoTo HoraInicioFimDiaLivre_err

        ' Until a first punch has been recorded, both elapsed times stay at 00:00. The elapsed
        ' time before is measured up to the previous punch; the elapsed time after is measured up
        ' to this punch.
        If PrimeiroPontoDiaProcessamento(0, 1) > #12:00:00 AM# Then
            dtDifTempsAntes = Format(DateTimeDif(PrimeiroPontoDiaProcessamento(0, 1), DataHoraAnt), "HH:mm")
        Else
            dtDifTempsAntes = Nothing
        End If
        If PrimeiroPontoDiaProcessamento(0, 1) <> #12:00:00 AM# Then
            dtDifTempsDepois = Format(DateTimeDif(PrimeiroPontoDiaProcessamento(0, 1), dtDataHora), "HH:mm")
        End If
        ' The evening boundary applies only when the punch and the reference are both at or after
        ' the global boundary and the schedule's first period starts on the previous day
        ' (DiaInicio = -1).
        blnFronteiraInicioFimDia = ((dtHoraPonto >= dtFronteiraInicioFimDia) And (HoraInicioFimDia > dtFronteiraInicioFimDia)) And (intDiaInicio = -1)
        blnAlmocoCorrido = (Not blnFronteiraInicioFimDia) And (dtDifTempsDepois > #12:00:00 AM# And (dtHoraPonto >= dtFronteiraInicioFimDia) And UltimoPontoDiaAntPar)
        ' When blnAlmocoCorrido holds and the first punch falls on the same day of the month,
        ' being at or after the boundary is enough.
        If blnAlmocoCorrido And (DatePart(DateInterval.Day, PrimeiroPontoDiaProcessamento(0, 1)) = DatePart(DateInterval.Day, dtDataHora)) Then
            blnFronteiraInicioFimDia = (dtHoraPonto >= dtFronteiraInicioFimDia)
        End If

        ' Next day: late punches after 20:00 on the boundary, less than 12 hours after the
        ' workday's first punch, with a reference hour set and a raw punch. The previous punch
        ' must be on the boundary and at least as many hours back as the reference's hour, or the
        ' punch is the first after a calendar change.
        If blnFronteiraInicioFimDia And (dtDifTempsDepois < #12:00:00 PM#) And (HoraInicioFimDia > TimeSerial(0, 0, 0)) And (dtHoraPonto > TimeSerial(20, 0, 0)) And ((UltimoPontoDiaAntPar Or (DataHoraAnt = dtDataHora)) And (UltimoPontoDiaAntPar And DateDiff("h", DataHoraAnt, dtDataHora) >= Hour(HoraInicioFimDia) Or Not UltimoPontoDiaAntPar Or (DataHoraAnt = dtDataHora) And ((intManual = 0) Or (intManual = -5) Or (intManual = -4)))) And lngRegistadoPor = -1 Then
            AlterarData(lngNumeroEmpregado, dtDataHora, DataActual, 1)
        ElseIf blnFronteiraInicioFimDia And UltimoPontoDiaAntPar And dtHoraPonto >= HoraInicioFimDia And (HoraInicioFimDia > dtFronteiraInicioFimDia Or ((dtDifTempsDepois > #2:00:00 PM#) And (Not UltimoPontoDiaAntPar))) And (DateDiff("h", DataHoraAnt, dtDataHora) > 6) And (lngRegistadoPor = -1) Then
            AlterarData(lngNumeroEmpregado, dtDataHora, DataActual, 1)
        ElseIf (HoraInicioFimDia > #12:00:00 AM# And (HoraInicioFimDia < dtFronteiraInicioFimDia) And (DatePart(DateInterval.Day, DateAdd(DateInterval.Day, -1, dtDataHora))) = (DatePart(DateInterval.Day, DataAnt))) And ((dtHoraPonto <= HoraInicioFimDia And (Not UltimoPontoDiaAntPar Or DateDiff("h", DataHoraAnt, dtDataHora) < 6)) And ((intManual = 0) Or (intManual = -5) Or (intManual = -4))) And (dtDifTempsAntes < #4:00:00 PM#) And (lngRegistadoPor = -1) Then
            AlterarData(lngNumeroEmpregado, dtDataHora, DataActual, -1)
        ElseIf (DatePart(DateInterval.Day, dtDataHora) > DatePart(DateInterval.Day, dtData)) And ((intManual = 0) Or (intManual = -5) Or (intManual = -4)) And (lngRegistadoPor = -1) Then
            AlterarData(lngNumeroEmpregado, dtDataHora, DataActual, 0)
        ElseIf (DatePart(DateInterval.Day, dtDataHora) < DatePart(DateInterval.Day, dtData)) And ((intManual = 0) Or (intManual = -5) Or (intManual = -4)) And (DataHoraAnt <> dtDataHora) And Not UltimoPontoDiaAntPar And (lngRegistadoPor = -1) Then
            AlterarData(lngNumeroEmpregado, dtDataHora, DataActual, 0)
        ElseIf (Hour(HoraInicioFimDia) <= 4) And ((blnFronteiraInicioFimDia)) Then
            If (Hour(dtDataHora) = 23) And ((intManual = 0) Or (intManual = -5) Or (intManual = -4)) And (DataHoraAnt <> dtDataHora) And (lngRegistadoPor = -1) Then
                AlterarData(lngNumeroEmpregado, dtDataHora, DataActual, 1)
            End If
        ElseIf (Hour(HoraInicioFimDia) >= 22) And (lngRegistadoPor = -1) Then
            If (Hour(dtDataHora) = 0) And ((intManual = 0) Or (intManual = -5) Or (intManual = -4)) And (DataHoraAnt <> dtDataHora) And (Not UltimoPontoDiaAntPar) Then
                AlterarData(lngNumeroEmpregado, dtDataHora, DataActual, -1)
            End If
        End If

        'Dia do primeiro ponto a processar
        If PrimeiroPontoDiaProcessamento(0, 0) <> DataActual Then
            ' Uses DataActual after any change above, so a moved punch starts the record for its
            ' new workday.
            PrimeiroPontoDiaProcessamento(0, 0) = DataActual
            PrimeiroPontoDiaProcessamento(0, 1) = dtDataHora
        End If

HoraInicioFimDiaLivre_fim:
        Exit Sub
HoraInicioFimDiaLivre_err:
        If Principal.MsgOk = 0 Then
            GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now() & " HoraInicioFimDiaLivre() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Resume HoraInicioFimDiaLivre_fim
    End Sub

    ''' <summary>
    ''' Moves punches back one day to match DataHoraHorario. Only non-annulled punches with status 0
    ''' or 1 are included. Rows are read ordered by employee, workday and time.
    ''' </summary>
    Sub AlterarDataPonto(ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, ByVal DataIni As Date, ByVal DataFim As Date)
        Dim Data, DataActual As Date
        Dim NumEmpregado As Long
        Dim rsPon As New DataTable
        Dim rs As New DataTable
        Dim x As Integer

        On Error GoTo AlterarDataPonto_err
        Dim cFecho As String

        If Principal.BaseSqlCronos <> "" Then
            cFecho = "'"
        Else
            cFecho = "#"
        End If

        rsPon = FastExecReader("SELECT * FROM Ponto WHERE Ponto.Anulado=0 and Ponto.StatusEntradaSaida<=1 And Ponto.NumeroEmpregado >= " & Str(EmpregadoIni) & " And Ponto.NumeroEmpregado <= " & CStr(EmpregadoFim) & " And Ponto.Data >= " & cFecho & Format(DataIni, "yyyy-MM-dd") & cFecho & " And Ponto.Data <= " & cFecho & Format(DataFim, "yyyy-MM-dd") & cFecho & " ORDER BY Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHora")
        x = 0
        While x < (rsPon.Rows.Count)
            ' The target day is chosen once per employee and workday, from the group's first
            ' punch: it is the day of DataHoraHorario unless that punch is in the 23:00 hour. The
            ' whole group follows that choice.
            If (DataActual <> rsPon.Rows(x).Item("Data")) Or (NumEmpregado <> rsPon.Rows(x).Item("NumeroEmpregado")) Then
                Data = rsPon.Rows(x).Item("Data")
                If (rsPon.Rows(x).Item("Data") <> Format(rsPon.Rows(x).Item("DataHoraHorario"), "yyyy-MM-dd")) And Not (Hour(rsPon.Rows(x).Item("DataHoraHorario")) = 23) Then
                    Data = Format(rsPon.Rows(x).Item("DataHoraHorario"), "yyyy-MM-dd")
                End If
            End If
            NumEmpregado = rsPon.Rows(x).Item("NumeroEmpregado")
            DataActual = rsPon.Rows(x).Item("Data")
            ' Only a target exactly one day before the stored workday rewrites the row. Other
            ' differences are left as they are.
            If Data = DateAdd(DateInterval.Day, -1, rsPon.Rows(x).Item("Data")) Then
                rs = FastExecReader("Update Ponto Set Data=" & cFecho & Format(Data, "yyyy-MM-dd") & cFecho & " Where NumeroEmpregado=" & CStr(NumEmpregado) & " And DataHora=" & cFecho & Format(rsPon.Rows(x).Item("DataHora"), "yyyy-MM-dd HH:mm:ss") & cFecho)
            End If
AlterarDataPonto_proximo:
            x = x + 1
        End While
        rsPon.Clear()
        Exit Sub
' When MsgOk = 0 errors go to ErrosWS.txt, and processing continues with the next row in either
' mode.
AlterarDataPonto_err:
        If Principal.MsgOk = 0 Then
            GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now() & " AlterarDataPonto() " & Err.Description)
        Else
            MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Erro")
        End If
        Resume AlterarDataPonto_proximo
    End Sub


    ''' <summary>
    ''' Entry point for inserting expected punches. It works out the employees and the period, makes
    ''' sure the processing days exist, and then calls InserirPontoPrevisto.
    ''' </summary>
    Public Function PontoPrevisto(ByVal lngEvento As Long) As Boolean
        Dim rsDatas As New DataTable
        Dim rsEmpregado As New DataTable
        Dim dtDataUltimo, dtDataProc As Date
        Dim strSql As String
        Dim lngPrimeiroNumero, lngUltimoNumero As Long
        Dim dtLimiteInferiorTempoExtra As Date
        Dim cFecho As String
        Dim strEventosPessoal As String

        On Error GoTo PontoPrevisto_err

        PontoPrevisto = False
        If Principal.BaseSqlCronos <> "" Then
            cFecho = "'"
        Else
            cFecho = "#"
        End If
        Principal.strModulo = LerCampoTabela("SisConfiguracaoGeral", "Aplicacao", "Codigo=1", "Cronos")
        ' The employee range runs from the lowest to the highest number flagged Processar, so
        ' unflagged numbers in between are included.
        rsEmpregado = FastExecReader("SELECT Pessoal.NumeroEmpregado From Pessoal Where Pessoal.Processar<>0 Order By Pessoal.NumeroEmpregado")
        If rsEmpregado.Rows.Count <> 0 Then
            lngPrimeiroNumero = rsEmpregado.Rows(0).Item("NumeroEmpregado")
            lngUltimoNumero = rsEmpregado.Rows(rsEmpregado.Rows.Count - 1).Item("NumeroEmpregado")
        End If

        Funcoes.LersisEventosDatas(lngEvento, dtDataProc, dtDataUltimo)

        ' With no dates for the event, the period runs from the last collection date to now.
        If dtDataProc = Nothing Then
            dtDataProc = LerCampoTabela("SisConfiguracaoGeral", "DataUltimaRecolha", "Codigo=1", "0:00")
            dtDataUltimo = Now()
        End If

        ' With a period longer than 30 days, the start moves to the latest workday that already
        ' has an expected punch (Funcao = -2) in the range, when there is one. Example: a last
        ' collection 45 days ago restarts from that latest expected punch.
        If (DateDiff(DateInterval.Day, dtDataProc, dtDataUltimo)) > 30 Then
            strSql = "Select Max(Ponto.Data) From Ponto Where Ponto.Funcao=-2 And Ponto.NumeroEmpregado>=" & CStr(lngPrimeiroNumero) & " And Ponto.NumeroEmpregado<=" & CStr(lngUltimoNumero)
            strSql = FastExecScalar(strSql) & ""
            If strSql <> "" Then
                dtDataProc = CDate(strSql)
            End If
        End If

        ' Starts one day earlier, so a shift that began the day before is covered.
        dtDataProc = DateAdd(DateInterval.Day, -1, dtDataProc)
        ' For an event, the range stays 0 to 0. InserirPontoPrevisto then applies no employee
        ' filter and relies on the flags set here.
        If lngPrimeiroNumero = 0 Then
            strEventosPessoal = Funcoes.LersisEventosPessoal(lngEvento)
            If lngEvento <> 0 And (Val(strEventosPessoal) <> 0) Then
                FastExecNonQuery("UPDATE Pessoal SET Pessoal.Processar = -1 Where Pessoal.Demissao Is Null And Pessoal.NumeroEmpregado In (" & strEventosPessoal & ")")
            Else
                rsEmpregado = FastExecReader("SELECT Pessoal.NumeroEmpregado From Pessoal Where Pessoal.NumeroEmpregado >= 1 And Pessoal.Processar<>0 And (Pessoal.Demissao Is Null Or Pessoal.Demissao > " & cFecho & Format(dtDataProc, "yyyy-MM-dd") & cFecho & ") Order By Pessoal.NumeroEmpregado")
                ' With no matching employee, nothing is inserted and the function returns False.
                If rsEmpregado.Rows.Count = 0 Then
                    Exit Function
                End If
                lngPrimeiroNumero = rsEmpregado.Rows(0).Item("NumeroEmpregado")
                lngUltimoNumero = rsEmpregado.Rows(rsEmpregado.Rows.Count - 1).Item("NumeroEmpregado")
                rsEmpregado.Clear()
            End If
        End If
        rsEmpregado.Clear()
        ' Continues only if at least one schedule has InserirPontoPrevisto set.
        If LerCampoTabela("Horarios", "InserirPontoPrevisto", "InserirPontoPrevisto<>0", 0) <> 0 Then
            If Not Principal.BaseSqlCronos = "" And Funcoes.TemCampo("DiasProcEmpregado", "Horario1") Then
                Processamento.DiasProcessamentoEmpregadoSql(0, 0, dtDataProc, dtDataUltimo, True, 0, 0, 0)
            Else
                Processamento.DiasProcessamentoEmpregado(0, 0, dtDataProc, dtDataUltimo, True, 0, 0, 0)
            End If

            dtLimiteInferiorTempoExtra = LerCampoTabela("SisConfiguracaoGeral", "LimiteInferiorTempoExtra", "Codigo=1", "0:00")
            PontoPrevisto = InserirPontoPrevisto(lngPrimeiroNumero, lngUltimoNumero, dtDataProc, dtDataUltimo, True, True, False)

            'Se a insercao dos pontos previstos terminou actualiza a data da ultima recolha
            If PontoPrevisto Then
                AlteraCampoTabela("SisConfiguracaoGeral", "DataUltimaRecolha", cFecho & Format(dtDataUltimo, "yyyy-MM-dd HH:mm") & cFecho, "Codigo=1")
            End If

        End If

        Exit Function
PontoPrevisto_err:
        If Principal.MsgOk = 0 Then
            GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now() & " PontoPrevisto() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Inserts expected start and end punches for each scheduled period, drawn from three schedule
    ''' slots (HorarioDiaTrabalho, Horario2, Horario3). A period is skipped when a real punch
    ''' already lies near it, on a day with an absence, or on a day with a manual punch.
    ''' </summary>
    Function InserirPontoPrevisto(ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, ByVal DataInicio As Date, ByVal DataFim As Date, ByVal pontoAleatorio As Boolean, ByVal ProgramacaoAutomatica As Boolean, ByVal blnInserirPontosEmFalta As Boolean) As Boolean
        'A partir de Ponto e DiasProcEmpregado, insere na tabela Ponto
        'os pontos previstos dos periodos indicados na tabela DiasProcEmpregado
        Dim dtDataHorain, dtDataHorafim, dtDataHorainRef, dtDataHoraFIMRef, dtHoraIniRef As Date
        Dim dtDemissao, dtHoraIni, dtHoraFim, MinimoHoras, DataActual As Date
        Dim dtHoraIni1Ref, dtHoraFim1Ref, dtHoraIni2Ref, dtHoraFim2Ref As Date
        Dim dtPontoSalvoComissao, dtHoraFronteiraFimDia, intTolerancia As Date
        Dim rsConsulta As New DataTable
        Dim lngNumEmpregado, lngNumeroEmpregado_Ant, lngNumero, lngNumeroRecord As Long
        Dim x, lngHoras As Integer
        Dim intInserirPontoPrevisto, intInsere As Integer
        Dim strSql As String
        Dim strTiposPeriodos As String = ""
        Dim cFecho As String
        Dim strProcessamentoAutomatic, strProcessamentoAutomatic1, strProcessamentoAutomatic2 As String
        Dim strInserirPontoPrevistoSelect As String = ""

        On Error GoTo InserirPontoPrevisto_err

        InserirPontoPrevisto = False
        ' Missing-punch mode selects schedules with InserirPontosEmFalta = 3. Otherwise modes 1 to
        ' 4 are selected, plus 12 when the run is not automatic.
        If blnInserirPontosEmFalta Then
            strInserirPontoPrevistoSelect = "Horarios.InserirPontosEmFalta=3"
        Else
            strInserirPontoPrevistoSelect = IIf(ProgramacaoAutomatica, "Horarios.InserirPontoPrevisto in(1,2,3,4)", "Horarios.InserirPontoPrevisto in(1,2,3,4,12)")
        End If

        If Principal.BaseSqlCronos <> "" Then
            cFecho = "'"
        Else
            cFecho = "#"
        End If

        dtHoraFronteiraFimDia = LerCampoTabela("SisConfiguracaoGeral", "FronteiraInicioFimDia", "Codigo=1", "#12:00:00 PM#")

        ' Only period types with TipoHoras = 0 are included. If there are none, "In()" makes the
        ' query fail, and the handler logs the error and returns False.
        rsConsulta = FastExecReader("Select HorariosTiposPeriodos.TipoPeriodo From HorariosTiposPeriodos Where HorariosTiposPeriodos.TipoHoras=0")
        For x = 0 To (rsConsulta.Rows.Count) - 1
            strTiposPeriodos = strTiposPeriodos & IIf(strTiposPeriodos <> "", ",", "") & rsConsulta.Rows(x).Item("TipoPeriodo")
        Next x
        rsConsulta.Clear()
        strProcessamentoAutomatic = "SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio As Data,"
        ' Period start = workday + DiaInicio days + HoraInicio hours and minutes. Example:
        ' DiaInicio -1 and 22:30 give 22:30 on the day before the workday.
        strProcessamentoAutomatic = strProcessamentoAutomatic & " DateAdd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraInicio) ,DateAdd(""D"", HorariosPeriodos.DiaInicio, DiasProcEmpregado.Inicio))) As DataHoraInicio,"
        strProcessamentoAutomatic = strProcessamentoAutomatic & " DateAdd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraFim),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraFim) ,DateAdd(""D"", HorariosPeriodos.DiaFim, DiasProcEmpregado.Inicio))) AS DataHoraFim"
        strProcessamentoAutomatic = strProcessamentoAutomatic & ", HorariosPeriodos.MinimoHoras, Horarios.HoraInicioFimDia, Horarios.InserirPontoPrevisto, Horarios.ToleranciaPontoPrevisto, Horarios.InserirPontosEmFalta"

        strProcessamentoAutomatic = strProcessamentoAutomatic & " FROM Horarios INNER JOIN (DiasProcEmpregado INNER JOIN HorariosPeriodos ON (DiasProcEmpregado.HorarioDiaTrabalho=HorariosPeriodos.Horario) AND (DiasProcEmpregado.DiadeSemana = HorariosPeriodos.DiaDeSemana)) ON Horarios.Horario = DiasProcEmpregado.HorarioDiaTrabalho"
        strProcessamentoAutomatic = strProcessamentoAutomatic & " Where " & strInserirPontoPrevistoSelect & " And HorariosPeriodos.TipoPeriodo In(" & strTiposPeriodos & ")"
        strProcessamentoAutomatic = strProcessamentoAutomatic & " And DiasProcEmpregado.Inicio >= " & cFecho & Format(DataInicio, "yyyy-MM-dd") & cFecho
        strProcessamentoAutomatic = strProcessamentoAutomatic & " And DiasProcEmpregado.Inicio <= " & cFecho & Format(DataFim, "yyyy-MM-dd") & cFecho
        If EmpregadoIni > 0 Then
            strProcessamentoAutomatic = strProcessamentoAutomatic & " And DiasProcEmpregado.NumeroEmpregado >= " & CStr(EmpregadoIni) & " And DiasProcEmpregado.NumeroEmpregado <= " & CStr(EmpregadoFim)
        End If
        strProcessamentoAutomatic1 = "SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio As Data,"
        strProcessamentoAutomatic1 = strProcessamentoAutomatic1 & " DateAdd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraInicio) ,DateAdd(""D"", HorariosPeriodos.DiaInicio, DiasProcEmpregado.Inicio))) As DataHoraInicio,"
        strProcessamentoAutomatic1 = strProcessamentoAutomatic1 & " DateAdd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraFim),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraFim) ,DateAdd(""D"", HorariosPeriodos.DiaFim, DiasProcEmpregado.Inicio))) AS DataHoraFim, HorariosPeriodos.MinimoHoras, Horarios.HoraInicioFimDia, Horarios.InserirPontoPrevisto, Horarios.ToleranciaPontoPrevisto, Horarios.InserirPontosEmFalta"
        strProcessamentoAutomatic1 = strProcessamentoAutomatic1 & " FROM Horarios INNER JOIN (DiasProcEmpregado INNER JOIN HorariosPeriodos ON (DiasProcEmpregado.Horario2 = HorariosPeriodos.Horario) AND (DiasProcEmpregado.DiadeSemana = HorariosPeriodos.DiaDeSemana)) ON Horarios.Horario = DiasProcEmpregado.Horario2"
        strProcessamentoAutomatic1 = strProcessamentoAutomatic1 & " Where " & strInserirPontoPrevistoSelect & " And HorariosPeriodos.TipoPeriodo In(" & strTiposPeriodos & ")"
        strProcessamentoAutomatic1 = strProcessamentoAutomatic1 & " And DiasProcEmpregado.Inicio >= " & cFecho & Format(DataInicio, "yyyy-MM-dd") & cFecho
        strProcessamentoAutomatic1 = strProcessamentoAutomatic1 & " And DiasProcEmpregado.Inicio <= " & cFecho & Format(DataFim, "yyyy-MM-dd") & cFecho
        If EmpregadoIni > 0 Then
            strProcessamentoAutomatic1 = strProcessamentoAutomatic1 & " And DiasProcEmpregado.NumeroEmpregado >= " & CStr(EmpregadoIni) & " And DiasProcEmpregado.NumeroEmpregado <= " & CStr(EmpregadoFim)
        End If
        strProcessamentoAutomatic2 = "SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio As Data,"
        strProcessamentoAutomatic2 = strProcessamentoAutomatic2 & " DateAdd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraInicio) ,DateAdd(""D"", HorariosPeriodos.DiaInicio, DiasProcEmpregado.Inicio))) As DataHoraInicio,"
        strProcessamentoAutomatic2 = strProcessamentoAutomatic2 & " DateAdd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraFim),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraFim) ,DateAdd(""D"", HorariosPeriodos.DiaFim, DiasProcEmpregado.Inicio))) AS DataHoraFim, HorariosPeriodos.MinimoHoras, Horarios.HoraInicioFimDia, Horarios.InserirPontoPrevisto, Horarios.ToleranciaPontoPrevisto, Horarios.InserirPontosEmFalta"
        strProcessamentoAutomatic2 = strProcessamentoAutomatic2 & " FROM Horarios INNER JOIN (DiasProcEmpregado INNER JOIN HorariosPeriodos ON (DiasProcEmpregado.Horario3 = HorariosPeriodos.Horario) AND (DiasProcEmpregado.DiadeSemana = HorariosPeriodos.DiaDeSemana)) ON Horarios.Horario = DiasProcEmpregado.Horario3"
        strProcessamentoAutomatic2 = strProcessamentoAutomatic2 & " Where " & strInserirPontoPrevistoSelect & " And HorariosPeriodos.TipoPeriodo In(" & strTiposPeriodos & ")"
        strProcessamentoAutomatic2 = strProcessamentoAutomatic2 & " And DiasProcEmpregado.Inicio >= " & cFecho & Format(DataInicio, "yyyy-MM-dd") & cFecho
        strProcessamentoAutomatic2 = strProcessamentoAutomatic2 & " And DiasProcEmpregado.Inicio <= " & cFecho & Format(DataFim, "yyyy-MM-dd") & cFecho
        If EmpregadoIni > 0 Then
            strProcessamentoAutomatic2 = strProcessamentoAutomatic2 & " And DiasProcEmpregado.NumeroEmpregado >= " & CStr(EmpregadoIni) & " And DiasProcEmpregado.NumeroEmpregado <= " & CStr(EmpregadoFim)
        End If

        ' Union drops identical rows coming from more than one slot. The ORDER BY is required by
        ' the per-employee and per-day grouping below. The alias "Horarios" shadows the table
        ' name.
        strSql = "Select Horarios.*, (Select Pessoal.Demissao From Pessoal Where Pessoal.NumeroEmpregado=Horarios.NumeroEmpregado) As Demissao From (" & strProcessamentoAutomatic & " Union " & strProcessamentoAutomatic1 & " Union " & strProcessamentoAutomatic2 & ") As Horarios"
        strSql = strSql & " Order By NumeroEmpregado, Data, DataHoraInicio"
        rsConsulta = FastExecReader(strSql)
        lngNumero = 0
        x = 0
        While (x < rsConsulta.Rows.Count)
            dtHoraIni1Ref = Nothing
            dtHoraIni2Ref = Nothing

            ' Only the minute part of the tolerance is used. Any minutes above zero switch the row
            ' to random mode, overriding the pontoAleatorio argument.
            intTolerancia = IIf(IsDBNull(rsConsulta.Rows(x).Item("ToleranciaPontoPrevisto")), #12:00:00 AM#, rsConsulta.Rows(x).Item("ToleranciaPontoPrevisto"))
            pontoAleatorio = Minute(intTolerancia) > 0

            intInserirPontoPrevisto = IIf(IsDBNull(rsConsulta.Rows(x).Item("InserirPontoPrevisto")), 2, rsConsulta.Rows(x).Item("InserirPontoPrevisto"))

            dtHoraIni = rsConsulta.Rows(x).Item("DataHorainicio")
            dtHoraFim = rsConsulta.Rows(x).Item("DataHoraFim")

            MinimoHoras = Format(rsConsulta.Rows(x).Item("MinimoHoras"), "HH:mm")

            ' Midpoint of the period. Example: 08:00–12:00 is 240 minutes, so the midpoint is
            ' 10:00. It separates the window searched for the start from the window searched for
            ' the end.
            lngHoras = DateDiff(DateInterval.Minute, dtHoraIni, dtHoraFim)
            dtHoraIniRef = dtHoraIni
            dtHoraIniRef = DateAdd(DateInterval.Minute, lngHoras / 2, dtHoraIniRef)

            If IsDBNull(rsConsulta.Rows(x).Item("Demissao")) = False Then dtDemissao = rsConsulta.Rows(x).Item("Demissao") Else dtDemissao = Nothing
            ' On an employee's first row: modes 3 and 4 in random mode delete the employee's real
            ' automatic punches for the whole period, and a dismissed employee loses expected
            ' punches from the dismissal date on.
            If lngNumEmpregado <> rsConsulta.Rows(x).Item("NumeroEmpregado") Then
                lngNumEmpregado = rsConsulta.Rows(x).Item("NumeroEmpregado")
                DataActual = rsConsulta.Rows(x).Item("Data")
                If pontoAleatorio And (intInserirPontoPrevisto = 3 Or intInserirPontoPrevisto = 4) Then
                    EliminarPontoRealizado(lngNumEmpregado, lngNumEmpregado, DataInicio, DataFim)
                End If
                If dtDemissao <> Nothing Then
                    'remove os pontos previstos posteriores a demissao
                    strSql = "Delete from Ponto Where Ponto.Funcao=-2 And Ponto.NumeroEmpregado=" & CStr(lngNumEmpregado) & " And Ponto.Data>=" & cFecho & Format(dtDemissao, "yyyy-MM-dd") & cFecho
                    lngNumeroRecord = FastExecNonQuery(strSql)
                End If
            Else
                If DataActual <> rsConsulta.Rows(x).Item("Data") Then
                    DataActual = rsConsulta.Rows(x).Item("Data")
                End If
            End If
            'Garantir: ToleranciaPontoPrevisto esta preenchida
            If (pontoAleatorio Or intInserirPontoPrevisto = 3) And (intTolerancia > Nothing) Then
                If (intInserirPontoPrevisto = 1) Or (intInserirPontoPrevisto = 2) Or (intInserirPontoPrevisto = 12) Then
                    intInsere = IIf(blnInserirPontosEmFalta, -2, -5)
                Else
                    intInsere = Nothing
                End If
                dtDataHorain = DateTimeDif(TimeSerial(0, Int(Minute(intTolerancia) * Rnd() + 1), 0), rsConsulta.Rows(x).Item("DataHorainicio"))
                ' A period that starts and ends in the 00:00 hour has its end moved on by
                ' MinimoHoras hours before the random minutes are added.
                If IsDBNull(rsConsulta.Rows(x).Item("MinimoHoras")) = False And Hour(rsConsulta.Rows(x).Item("DataHorainicio")) = 0 And Hour(rsConsulta.Rows(x).Item("DataHoraFim")) = 0 Then
                    dtDataHorafim = DateAdd(DateInterval.Hour, Hour(rsConsulta.Rows(x).Item("MinimoHoras")), rsConsulta.Rows(x).Item("DataHoraFim"))
                    dtDataHorafim = DateAdd(DateInterval.Minute, Int(Minute(intTolerancia) * Rnd() + 1), dtDataHorafim)
                Else
                    dtDataHorafim = DateAdd(DateInterval.Minute, Int(Minute(intTolerancia) * Rnd() + 1), rsConsulta.Rows(x).Item("DataHoraFim"))
                End If

                x = x + 1

            Else
                ' Otherwise all periods of the employee's day are consumed together. The first
                ' period is the base, and up to two further periods are held in dtHoraIni1Ref and
                ' dtHoraIni2Ref. A period starting exactly at the base end is merged, so
                ' 08:00–12:00 and 12:00–17:00 yield a single 08:00/17:00 pair.
                intInsere = IIf(blnInserirPontosEmFalta, -2, -5)
                dtDataHorainRef = rsConsulta.Rows(x).Item("DataHorainicio")
                dtDataHoraFIMRef = rsConsulta.Rows(x).Item("DataHoraFim")
                DataActual = rsConsulta.Rows(x).Item("Data")
                While x < rsConsulta.Rows.Count
                    If lngNumEmpregado = rsConsulta.Rows(x).Item("NumeroEmpregado") And DataActual = rsConsulta.Rows(x).Item("Data") Then
                        x = x + 1
                        If x < rsConsulta.Rows.Count Then
                            If lngNumEmpregado = rsConsulta.Rows(x).Item("NumeroEmpregado") And DataActual = rsConsulta.Rows(x).Item("Data") And dtHoraIni1Ref = Nothing Then
                                dtHoraIni1Ref = rsConsulta.Rows(x).Item("DataHorainicio")
                                dtHoraFim1Ref = rsConsulta.Rows(x).Item("DataHoraFim")
                            ElseIf lngNumEmpregado = rsConsulta.Rows(x).Item("NumeroEmpregado") And DataActual = rsConsulta.Rows(x).Item("Data") And dtHoraIni2Ref = Nothing Then
                                dtHoraIni2Ref = rsConsulta.Rows(x).Item("DataHorainicio")
                                dtHoraFim2Ref = rsConsulta.Rows(x).Item("DataHoraFim")
                            End If
                        End If
                    Else
                        Exit While
                    End If
                End While
                dtDataHorain = dtDataHorainRef
                dtDataHorafim = dtDataHoraFIMRef
                If dtDataHorafim = dtHoraIni1Ref Then
                    dtDataHorafim = dtHoraFim1Ref
                    dtHoraIni1Ref = Nothing
                End If
                If dtDataHorafim = dtHoraIni2Ref Then
                    dtDataHorafim = dtHoraFim2Ref
                    dtHoraIni2Ref = Nothing
                End If
            End If
            ' Requires MinimoHoras not to be 00:00 (an hour of 00:00 counts as unset) and no
            ' dismissal, or a day before the dismissal date.
            If ((MinimoHoras <> Nothing) And dtDemissao = Nothing) Or (DataActual < dtDemissao) Then

                ' Automatic runs insert only periods that have already ended. Manual runs insert
                ' any period.
                If IIf(ProgramacaoAutomatica, dtDataHorafim < Now(), True) Then

                    If Not TemFaltaDia(lngNumEmpregado, dtDataHorain) And Not Funcoes.TemPontoManual(lngNumEmpregado, DataActual) Then
                        'evita duplicar pontos ja existentes no periodo
                        dtPontoSalvoComissao = SomaHoras(dtDataHorain, TimeSerial(3, 0, 0), -1)
                        If Not ProcessamentoObras.TemPontoEntre(lngNumEmpregado, DataActual, dtPontoSalvoComissao, dtHoraIniRef) And (intInserirPontoPrevisto = 1 Or intInserirPontoPrevisto = 2 Or intInserirPontoPrevisto = 3 Or intInserirPontoPrevisto = 4) Then
                            Processamento.InserirNovoPonto(lngNumEmpregado, DataActual, dtDataHorain, intInsere, 0, -2)
                        End If
                        dtPontoSalvoComissao = SomaHoras(dtDataHorafim, TimeSerial(3, 0, 0), -1)
                        If Not ProcessamentoObras.TemPontoEntre(lngNumEmpregado, DataActual, dtHoraIniRef, SomaHoras(dtDataHorafim, TimeSerial(3, 0, 0), 1)) And (intInserirPontoPrevisto = 1 Or intInserirPontoPrevisto = 2 Or intInserirPontoPrevisto = 3 Or intInserirPontoPrevisto = 4) Then
                            Processamento.InserirNovoPonto(lngNumEmpregado, DataActual, dtDataHorafim, intInsere, 0, -2)
                        End If
                    End If

                    ' Extra periods check only for absences, not for manual punches, and search 3
                    ' hours either side of each time.
                    If dtHoraIni1Ref <> Nothing Then
                        If Not TemFaltaDia(lngNumEmpregado, dtHoraIni1Ref) Then
                            dtPontoSalvoComissao = SomaHoras(dtHoraIni1Ref, TimeSerial(3, 0, 0), -1)
                            If Not ProcessamentoObras.TemPontoEntre(lngNumEmpregado, DataActual, dtPontoSalvoComissao, SomaHoras(dtHoraIni1Ref, TimeSerial(3, 0, 0), 1)) Then
                                Processamento.InserirNovoPonto(lngNumEmpregado, DataActual, dtHoraIni1Ref, intInsere, 0, -2)
                            End If
                            dtPontoSalvoComissao = SomaHoras(dtHoraFim1Ref, TimeSerial(3, 0, 0), -1)
                            If Not ProcessamentoObras.TemPontoEntre(lngNumEmpregado, DataActual, dtPontoSalvoComissao, SomaHoras(dtHoraFim1Ref, TimeSerial(3, 0, 0), 1)) Then
                                Processamento.InserirNovoPonto(lngNumEmpregado, DataActual, dtHoraFim1Ref, intInsere, 0, -2)
                            End If
                        End If
                    End If
                    If dtHoraIni2Ref <> Nothing Then
                        If Not TemFaltaDia(lngNumEmpregado, dtHoraIni2Ref) Then
                            dtPontoSalvoComissao = SomaHoras(dtHoraIni2Ref, TimeSerial(3, 0, 0), -1)
                            If Not ProcessamentoObras.TemPontoEntre(lngNumEmpregado, DataActual, dtPontoSalvoComissao, SomaHoras(dtHoraIni2Ref, TimeSerial(3, 0, 0), 1)) Then
                                Processamento.InserirNovoPonto(lngNumEmpregado, DataActual, dtHoraIni2Ref, intInsere, 0, -2)
                            End If
                            dtPontoSalvoComissao = SomaHoras(dtHoraFim2Ref, TimeSerial(3, 0, 0), -1)
                            If Not ProcessamentoObras.TemPontoEntre(lngNumEmpregado, DataActual, dtPontoSalvoComissao, SomaHoras(dtHoraFim2Ref, TimeSerial(3, 0, 0), 1)) Then
                                Processamento.InserirNovoPonto(lngNumEmpregado, DataActual, dtHoraFim2Ref, intInsere, 0, -2)
                            End If
                        End If
                    End If

                End If
            End If

            lngNumeroEmpregado_Ant = lngNumEmpregado
            lngNumero = lngNumero + 1
        End While
        InserirPontoPrevisto = True
        rsConsulta.Clear()
        Exit Function

InserirPontoPrevisto_err:

        If Principal.MsgOk = 0 Then
            GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now() & " InserirPontoPrevisto() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Inserts a lunch exit and return inside the reference period on days that already have at
    ''' least one punch. Random times come from the tolerance minutes, and nothing is inserted where
    ''' enough real punches already exist.
    ''' </summary>
    Sub InserirPontoPrevistoAlmoco(ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, ByVal dtInicioProcessamento As Date, ByVal dtFimProcessamento As Date, ByVal pontoAleatorio As Boolean, ByVal dtLimiteInferiorTempoExtra As Date, ByVal blnFiltrarHorariosPontoPrevisto As Boolean, ByVal ProgramacaoAutomatica As Boolean, ByRef blninserirEvento As Boolean, ByVal blnInserirPontosEmFalta As Boolean)
        'rotina para inserir ponto previsto na hora de almoco

        Dim blnProcAlmocoOK As Boolean
        Dim dtPontoSuperior As Date
        Dim rsTemPonto As New DataTable
        Dim dtFim, dtHoraIniPer2Ref, dtHoraFimPer1Ref, dtHoraFronteiraFimDia, dtHoraIniPer1RefCond As Date
        Dim dtHoraIniPer1Ref, dtHoraIniPer1AlmRef, dtPontoSalvoComissao, dtDurAlmoco, dtHoraIniCompens As Date
        Dim x As Integer
        Dim lngNumero As Long
        Dim intPontoPrevistoAlmoco, intInserirPontosEmFalta, intInserirNovoPontoFimDia As Integer
        Dim lngNumeroRecord As Long
        Dim dtDifHoraIniFim As Integer
        Dim lngEmpregado As Long
        Dim intCodigoQuatro As Integer = LerCampoTabela("SisAplicacoes", "Licencas", "sisAplicacoes.Aplicacao='CronosWeb'", 0)

        On Error GoTo InserirPontoPrevistoAlmoco_err

        ' Manual runs also accept schedule modes 6, 12 and 15.
        Dim strTiposPeriodosIntervaloAlmoco As String = IIf(ProgramacaoAutomatica, "2,4,5", "2,4,5,6,12,15")
        Dim cFecho As String
        Dim strInserirPonto As String

        If Principal.BaseSqlCronos <> "" Then
            cFecho = "'"
        Else
            cFecho = "#"
        End If

        dtHoraFronteiraFimDia = LerCampoTabela("SisConfiguracaoGeral", "FronteiraInicioFimDia", "Codigo=1", "#12:00:00 PM#")

        strInserirPonto = "SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio As Data, DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodosRef.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodosRef.HoraInicio) ,DateAdd(""D"", qryHorariosPeriodosRef.DiaInicio, DiasProcEmpregado.Inicio))) As DataHoraInicioRef, DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodosRef.HoraFim),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodosRef.HoraFim) ,DateAdd(""D"", qryHorariosPeriodosRef.DiaFim, DiasProcEmpregado.Inicio))) AS DataHoraFimRef, qryHorariosPeriodosRef.MinimoHoras, Horarios.HoraInicioFimDia, Horarios.InserirPontoPrevisto, Horarios.ToleranciaPontoPrevisto, Horarios.InserirPontosEmFalta FROM Horarios INNER JOIN (DiasProcEmpregado INNER JOIN qryHorariosPeriodosRef ON (DiasProcEmpregado.Horario = qryHorariosPeriodosRef.Horario) AND (DiasProcEmpregado.DiadeSemana = qryHorariosPeriodosRef.DiaDeSemana)) ON Horarios.Horario = DiasProcEmpregado.Horario Where DiasProcEmpregado.Inicio >= " & cFecho & Format(dtInicioProcessamento, "yyyy-MM-dd") & cFecho & " And DiasProcEmpregado.Inicio <= " & cFecho & Format(dtFimProcessamento, "yyyy-MM-dd") & cFecho
        If EmpregadoIni > 0 Then
            strInserirPonto = strInserirPonto & " And DiasProcEmpregado.NumeroEmpregado >= " & CStr(EmpregadoIni) & " And DiasProcEmpregado.NumeroEmpregado <= " & CStr(EmpregadoFim)
        End If
        If blnFiltrarHorariosPontoPrevisto Then
            strInserirPonto = strInserirPonto & " And Horarios.InserirPontoPrevisto in(" & strTiposPeriodosIntervaloAlmoco & ")"
        Else
            If blnInserirPontosEmFalta Then
                strInserirPonto = strInserirPonto & " And Horarios.InserirPontosEmFalta=3"
            End If
        End If
        rsTemPonto = FastExecReader(strInserirPonto)

        lngNumero = 0
        For x = 0 To (rsTemPonto.Rows.Count - 1)

            dtHoraIniCompens = IIf(IsDBNull(rsTemPonto.Rows(x).Item("ToleranciaPontoPrevisto")), #12:00:00 AM#, rsTemPonto.Rows(x).Item("ToleranciaPontoPrevisto"))

            dtFim = rsTemPonto.Rows(x).Item("Data")
            dtPontoSalvoComissao = Nothing
            If TemPontoDia(rsTemPonto.Rows(x).Item("NumeroEmpregado"), rsTemPonto.Rows(x).Item("Data"), cFecho) Then
                intPontoPrevistoAlmoco = IIf(IsDBNull(rsTemPonto.Rows(x).Item("InserirPontoPrevisto")), 2, rsTemPonto.Rows(x).Item("InserirPontoPrevisto"))

                ' Random branch: schedule modes 4, 5, 6 and 15, or pontoAleatorio, with a
                ' tolerance above 00:00.
                If (pontoAleatorio Or intPontoPrevistoAlmoco = 4 Or intPontoPrevistoAlmoco = 5 Or intPontoPrevistoAlmoco = 6 Or intPontoPrevistoAlmoco = 15) And CDate(Format(dtHoraIniCompens, "HH:mm")) > #12:00:00 AM# Then
                    If intCodigoQuatro Mod 2 = 0 Or intPontoPrevistoAlmoco = 1 Or intPontoPrevistoAlmoco = 2 Or intPontoPrevistoAlmoco = 12 Then
                        intInserirNovoPontoFimDia = -5
                    Else
                        intInserirNovoPontoFimDia = 0
                    End If
                    dtHoraIniPer1Ref = rsTemPonto.Rows(x).Item("DataHorainicioRef")
                    dtHoraFimPer1Ref = rsTemPonto.Rows(x).Item("DataHoraFimRef")
                    dtDifHoraIniFim = DateDiff(DateInterval.Minute, dtHoraIniPer1Ref, dtHoraFimPer1Ref)
                    dtHoraIniPer1AlmRef = dtHoraIniPer1Ref
                    ' Exit = midpoint of the reference period minus half of MinimoHoras, plus 1 to
                    ' N random minutes. Example: a period of 12:00–14:00 with MinimoHoras 01:00
                    ' gives 12:30 plus 1 to N minutes.
                    dtHoraIniPer1AlmRef = DateAdd(DateInterval.Minute, dtDifHoraIniFim / 2, dtHoraIniPer1AlmRef)

                    dtDifHoraIniFim = DateDiff(DateInterval.Minute, dtHoraIniPer1AlmRef, SomaHoras(dtHoraIniPer1AlmRef, rsTemPonto.Rows(x).Item("MinimoHoras"), 1))

                    dtHoraIniPer1RefCond = SomaHoras(dtHoraIniPer1AlmRef, TimeSerial(0, dtDifHoraIniFim / 2, 0), -1)
                    dtHoraIniPer1RefCond = DateAdd(DateInterval.Minute, Int(Minute(dtHoraIniCompens) * Rnd() + 1), dtHoraIniPer1RefCond)

                    ' When the period already holds a punch, the exit can move to that punch minus
                    ' MinimoHoras, provided this is after the period start and the computed exit
                    ' lies more than the tolerance beyond it.
                    If ProcessamentoObras.TemPontoEntre(rsTemPonto.Rows(x).Item("NumeroEmpregado"), dtFim, dtHoraIniPer1Ref, dtHoraFimPer1Ref, dtPontoSalvoComissao) Then
                        dtPontoSuperior = SomaHoras(dtPontoSalvoComissao, rsTemPonto.Rows(x).Item("MinimoHoras"), -1)
                        If dtPontoSuperior > dtHoraIniPer1Ref And dtHoraIniPer1RefCond > SomaHoras(dtPontoSuperior, dtHoraIniCompens, -1) Then
                            dtHoraIniPer1RefCond = dtPontoSuperior
                        End If
                    End If

                    ' Return = exit + MinimoHoras minus 0 to 2N-1 random minutes, never later than
                    ' the period end.
                    dtHoraIniPer2Ref = SomaHoras(SomaHoras(dtHoraIniPer1RefCond, rsTemPonto.Rows(x).Item("MinimoHoras"), 1), TimeSerial(0, Int(Minute(dtHoraIniCompens) * 2 * Rnd()), 0), -1)
                    If dtHoraIniPer2Ref > rsTemPonto.Rows(x).Item("DataHoraFimRef") Then
                        dtHoraIniPer2Ref = rsTemPonto.Rows(x).Item("DataHoraFimRef")
                    End If
                Else
                    If Not IsDBNull(rsTemPonto.Rows(x).Item("InserirPontosEmFalta")) Then
                        intInserirPontosEmFalta = rsTemPonto.Rows(x).Item("InserirPontosEmFalta")
                    Else
                        intInserirPontosEmFalta = 0
                    End If

                    ' Modes 1 and 2, or InserirPontosEmFalta = 2, insert with -5, or -2 in
                    ' missing-punch mode. Mode 5 uses -5 and the others use 0.
                    If (intPontoPrevistoAlmoco = 1) Or (intPontoPrevistoAlmoco = 2) Or (intInserirPontosEmFalta = 2) Then
                        intInserirNovoPontoFimDia = IIf(blnInserirPontosEmFalta, -2, -5)
                    ElseIf (intPontoPrevistoAlmoco = 5) Then
                        intInserirNovoPontoFimDia = -5
                    Else
                        intInserirNovoPontoFimDia = 0
                    End If

                    dtHoraIniPer1Ref = rsTemPonto.Rows(x).Item("DataHorainicioRef")
                    dtHoraFimPer1Ref = rsTemPonto.Rows(x).Item("DataHoraFimRef")
                    dtDifHoraIniFim = DateDiff(DateInterval.Minute, dtHoraIniPer1Ref, dtHoraFimPer1Ref)
                    dtHoraIniPer1AlmRef = dtHoraIniPer1Ref
                    dtHoraIniPer1AlmRef = DateAdd(DateInterval.Minute, dtDifHoraIniFim / 2, dtHoraIniPer1AlmRef)
                    dtDifHoraIniFim = DateDiff(DateInterval.Minute, dtHoraIniPer1AlmRef, SomaHoras(dtHoraIniPer1AlmRef, rsTemPonto.Rows(x).Item("MinimoHoras"), 1))
                    dtHoraIniPer1RefCond = DateAdd(DateInterval.Minute, -(dtDifHoraIniFim / 2), dtHoraIniPer1AlmRef)

                    If Format(dtHoraIniCompens, "HH:mm") <> "00:00" Then
                        dtHoraIniPer1RefCond = DateAdd(DateInterval.Minute, Int(Minute(dtHoraIniCompens) * Rnd() + 1), dtHoraIniPer1RefCond)
                    End If
                    If ProcessamentoObras.TemPontoEntre(rsTemPonto.Rows(x).Item("NumeroEmpregado"), dtFim, dtHoraIniPer1Ref, dtHoraFimPer1Ref, dtPontoSalvoComissao) Then
                        dtPontoSuperior = SomaHoras(dtPontoSalvoComissao, rsTemPonto.Rows(x).Item("MinimoHoras"), -1)
                        If dtPontoSuperior > dtHoraIniPer1Ref And dtHoraIniPer1RefCond > SomaHoras(dtPontoSuperior, dtHoraIniCompens, -1) Then
                            dtHoraIniPer1RefCond = dtPontoSuperior
                        End If
                        blnProcAlmocoOK = True
                    End If
                    dtHoraIniPer2Ref = SomaHoras(SomaHoras(dtHoraIniPer1RefCond, rsTemPonto.Rows(x).Item("MinimoHoras"), 1), TimeSerial(0, Int(Minute(dtHoraIniCompens) * 2 * Rnd()), 0), -1)
                    If (dtPontoSalvoComissao <> Nothing) And blnProcAlmocoOK And (dtPontoSuperior <= dtPontoSalvoComissao) Then
                        dtHoraIniPer2Ref = SomaHoras(dtPontoSalvoComissao, rsTemPonto.Rows(x).Item("MinimoHoras"), 1)
                    End If
                    If dtHoraIniPer2Ref > rsTemPonto.Rows(x).Item("DataHoraFimRef") Then
                        dtHoraIniPer2Ref = rsTemPonto.Rows(x).Item("DataHoraFimRef")
                    End If
                End If

                ' Mode 6 annuls real automatic punches lying strictly between exit + tolerance and
                ' return - tolerance, so the inserted pair replaces them.
                If intPontoPrevistoAlmoco = 6 Then
                    strInserirPonto = "Update Ponto Set Ponto.Anulado=-1 Where Ponto.Manual=0 and Ponto.Funcao<>-2 And Ponto.NumeroEmpregado=" & rsTemPonto.Rows(x).Item("NumeroEmpregado") & "And ponto.DataHoraHorario>" & cFecho & Format(SomaHoras(dtHoraIniPer1RefCond, dtHoraIniCompens, 1), "yyyy-MM-dd HH:mm:ss") & cFecho & " And ponto.DataHoraHorario<" & cFecho & Format(SomaHoras(dtHoraIniPer2Ref, dtHoraIniCompens, -1), "yyyy-MM-dd HH:mm:ss") & cFecho
                    lngNumeroRecord = FastExecNonQuery(strInserirPonto)
                End If
                ' Lunch margin: for periods of 30 minutes or less it is twice the tolerance
                ' minutes when these are under 15, otherwise 5 minutes; longer periods use 15.
                ' Example: a tolerance of 00:05 gives 10 minutes.
                If (DateDiff(DateInterval.Minute, rsTemPonto.Rows(x).Item("DataHoraInicioRef"), rsTemPonto.Rows(x).Item("DataHoraFimRef")) <= 30) Then
                    If (Minute(dtHoraIniCompens) < 15) Then
                        dtDurAlmoco = TimeSerial(0, Int(Minute(dtHoraIniCompens) * 2), 0)
                    Else
                        dtDurAlmoco = TimeSerial(0, 5, 0)
                    End If
                Else
                    dtDurAlmoco = TimeSerial(0, 15, 0)
                End If
                ' The exit is inserted only when no punch lies between the period start and the
                ' midpoint plus the margin, and the period holds at most one punch.
                If IIf(ProgramacaoAutomatica, dtHoraIniPer1RefCond < Now(), True) And Not ProcessamentoObras.TemPontoEntre(rsTemPonto.Rows(x).Item("NumeroEmpregado"), dtFim, dtHoraIniPer1Ref, SomaHoras(dtHoraIniPer1AlmRef, dtDurAlmoco, 1)) Then
                    If ProcessamentoObras.NumeroPontosEntre(rsTemPonto.Rows(x).Item("NumeroEmpregado"), dtHoraIniPer1Ref, dtHoraFimPer1Ref) <= 1 Then
                        blninserirEvento = Processamento.InserirNovoPonto(rsTemPonto.Rows(x).Item("NumeroEmpregado"), rsTemPonto.Rows(x).Item("Data"), dtHoraIniPer1RefCond, intInserirNovoPontoFimDia, 0, -2)
                    End If
                End If
                ' The return is inserted only when the period then holds exactly one punch.
                ' Without any punch found in the period, the alternative branch allows at most one
                ' punch after the return and at most two in the whole period.
                If IIf(ProgramacaoAutomatica, dtHoraIniPer2Ref < Now(), True) And Not ProcessamentoObras.TemPontoEntre(rsTemPonto.Rows(x).Item("NumeroEmpregado"), dtFim, SomaHoras(dtHoraIniPer1RefCond, dtDurAlmoco, 1), SomaHoras(rsTemPonto.Rows(x).Item("DataHoraFimRef"), dtDurAlmoco, 1), dtPontoSalvoComissao) Then
                    If ProcessamentoObras.NumeroPontosEntre(rsTemPonto.Rows(x).Item("NumeroEmpregado"), rsTemPonto.Rows(x).Item("DataHoraInicioRef"), rsTemPonto.Rows(x).Item("DataHoraFimRef")) = 1 Then
                        blninserirEvento = Processamento.InserirNovoPonto(rsTemPonto.Rows(x).Item("NumeroEmpregado"), rsTemPonto.Rows(x).Item("Data"), dtHoraIniPer2Ref, intInserirNovoPontoFimDia, 0, -2)
                    End If
                ElseIf IIf(ProgramacaoAutomatica, dtHoraIniPer2Ref < Now(), True) And (dtPontoSalvoComissao = Nothing) Then
                    If ProcessamentoObras.NumeroPontosEntre(rsTemPonto.Rows(x).Item("NumeroEmpregado"), dtHoraIniPer2Ref, rsTemPonto.Rows(x).Item("DataHoraFimRef")) <= 1 Then
                        If ProcessamentoObras.NumeroPontosEntre(rsTemPonto.Rows(x).Item("NumeroEmpregado"), dtHoraIniPer1Ref, rsTemPonto.Rows(x).Item("DataHoraFimRef")) <= 2 Then
                            blninserirEvento = Processamento.InserirNovoPonto(rsTemPonto.Rows(x).Item("NumeroEmpregado"), rsTemPonto.Rows(x).Item("Data"), dtHoraIniPer2Ref, intInserirNovoPontoFimDia, 0, -2)
                        End If
                    End If
                End If
            End If

            lngEmpregado = rsTemPonto.Rows(x).Item("NumeroEmpregado")
            lngNumero = lngNumero + 1

        Next x

        rsTemPonto.Clear()
        Exit Sub
' When MsgOk = 0 errors are silent. Otherwise the message is shown and the sub ends.
InserirPontoPrevistoAlmoco_err:

        If Principal.MsgOk = 0 Then

            Exit Sub

        End If
        MsgBox(Err.Description)
    End Sub

    ''' <summary>
    ''' Deletes real automatic punches (Manual = 0, Funcao not -2) on each day whose schedule is in
    ''' mode 3 or 4, so that only expected punches remain. A day with several periods repeats the
    ''' same DELETE, which removes nothing the second time.
    ''' </summary>
    Sub EliminarPontoRealizado(ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, ByVal DataInicio As Date, ByVal DataFim As Date)
        Dim Fim As Integer
        Dim rs As New DataTable
        Dim rsEmpregado As New DataTable
        Dim lngNumeroRecord As Long
        Dim cFecho As String
        Dim strProcessamentoAutomatic As String

        On Error GoTo EliminarPontoRealizado_err

        If Principal.BaseSqlCronos <> "" Then
            cFecho = "'"
        Else
            cFecho = "#"
        End If

        strProcessamentoAutomatic = "SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio As Data FROM Horarios INNER JOIN (DiasProcEmpregado INNER JOIN qryHorariosPeriodosNor ON (DiasProcEmpregado.Horario = qryHorariosPeriodosNor.Horario) AND (DiasProcEmpregado.DiadeSemana = qryHorariosPeriodosNor.DiaDeSemana)) ON Horarios.Horario = DiasProcEmpregado.Horario"
        strProcessamentoAutomatic = strProcessamentoAutomatic & " Where Horarios.InserirPontoPrevisto In (3,4) And DiasProcEmpregado.Inicio >= " & cFecho & Format(DataInicio, "yyyy-MM-dd") & cFecho & " And DiasProcEmpregado.Inicio <= " & cFecho & Format(DataFim, "yyyy-MM-dd") & cFecho
        If EmpregadoIni > 0 Then
            strProcessamentoAutomatic = strProcessamentoAutomatic & " And DiasProcEmpregado.NumeroEmpregado >= " & CStr(EmpregadoIni) & " And DiasProcEmpregado.NumeroEmpregado <= " & CStr(EmpregadoFim)
        End If
        strProcessamentoAutomatic = strProcessamentoAutomatic & " Order By DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio"
        rs = FastExecReader(strProcessamentoAutomatic)
        Fim = 0
        While Fim < rs.Rows.Count
            strProcessamentoAutomatic = "Delete from Ponto Where Ponto.Manual=0 and Ponto.Funcao<>-2 And Ponto.NumeroEmpregado=" & rs.Rows(Fim).Item("NumeroEmpregado") & " And Ponto.Data=" & cFecho & Format(rs.Rows(Fim).Item("Data"), "yyyy-MM-dd") & cFecho
            lngNumeroRecord = FastExecNonQuery(strProcessamentoAutomatic)
            Fim = Fim + 1
        End While
        rs.Clear()

EliminarPontoRealizado_fim:
        Exit Sub
EliminarPontoRealizado_err:
        If Principal.MsgOk = 0 Then
        Else
            MsgBox(Err.Description)
        End If
        Resume EliminarPontoRealizado_fim

    End Sub

    Function TemPontoDia(ByVal lngNumeroEmpregado As Long, ByVal Data As Date, ByVal strSimboloData As String) As Boolean
        Dim strSql As String
        Dim rsSeleccao As New DataTable
        TemPontoDia = False

        On Error GoTo TemPontoDia_err

        ' The date is quoted with strSimboloData. On any error the result is False.
        strSql = " SELECT Ponto.NumeroEmpregado, Ponto.Data FROM Ponto" & _
        " WHERE Ponto.Anulado=0 And Ponto.NumeroEmpregado = " & Str(lngNumeroEmpregado) & _
        " And Ponto.Data=" & strSimboloData & Format(Data, "yyyy-MM-dd") & strSimboloData
        rsSeleccao = FastExecReader(strSql)
        If rsSeleccao.Rows.Count <> 0 Then
            TemPontoDia = True
        End If
        rsSeleccao.Clear()
        Exit Function
TemPontoDia_err:
        If Principal.MsgOk = 0 Then
            Exit Function
        Else
            MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Erro")
        End If
        Exit Function
    End Function

    Function TemFaltaDia(ByVal lngNumeroEmpregado As Long, ByVal Data As Date) As Boolean
        Dim strSql As String
        Dim rsSeleccao As New DataTable
        TemFaltaDia = False

        On Error GoTo TemFaltaDia_err

        ' True when the employee has any absence code on that date. On any error the result is
        ' False.
        strSql = " SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data FROM HorasEmpregado" & _
         " WHERE HorasEmpregado.NumeroEmpregado = " & Str(lngNumeroEmpregado) & _
         " And HorasEmpregado.Data='" & Format(Data, "yyyy-MM-dd") & "' And Not HorasEmpregado.CodigoFalta is null"
        rsSeleccao = FastExecReader(strSql)
        If rsSeleccao.Rows.Count <> 0 Then
            TemFaltaDia = True
        End If
        rsSeleccao.Clear()
        Exit Function
TemFaltaDia_err:
        If Principal.MsgOk = 0 Then
            Exit Function
        Else
            MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Erro")
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Fills Ficheiros with the entries matching nomeFicheiro and always returns "". The upper
    ''' bound equals the count from the first pass, so the last slot stays empty, and a pattern with
    ''' no match gives one empty element. The first pass uses the Directory attribute when verDir is
    ''' False; the second pass always uses Normal.
    ''' </summary>
    Public Function VerFicheiros( _
            ByVal nomeFicheiro As String, _
            ByRef Ficheiros() As String, _
            Optional ByVal verDir As Boolean = False _
        ) As String
        Dim linha As String
        Dim i As Integer

        On Error GoTo VerFicheiros_err

        VerFicheiros = ""
        i = 0
        If verDir = False Then
            linha = Dir(nomeFicheiro, FileAttribute.Directory)
        Else
            linha = Dir(nomeFicheiro, FileAttribute.Normal)
        End If
        If linha <> "" Then
            While linha <> ""
                linha = Dir()
                i = i + 1
            End While
            ReDim Ficheiros(i)
            i = 0
            linha = Dir(nomeFicheiro, FileAttribute.Normal)
            If Funcoes.verPath(nomeFicheiro) = "" Then
                Ficheiros(i) = linha
            Else
                ' The two log files are skipped.
                If linha <> "WelnoLia_Log.txt" And linha <> "ErrosWS.txt" Then
                    Ficheiros(i) = Funcoes.verPath(nomeFicheiro) & "\" & linha
                Else
                    i = i - 1
                End If
            End If
            While linha <> ""
                i = i + 1
                linha = Dir()
                If linha = "WelnoLia_Log.txt" Or linha = "ErrosWS.txt" Then
                    i = i - 1
                ElseIf linha <> "" Then
                    Ficheiros(i) = Funcoes.verPath(nomeFicheiro) & "\" & linha
                End If
            End While
        Else
            ReDim Ficheiros(i)
        End If

        Exit Function
VerFicheiros_err:

        If Principal.MsgOk = 0 Then
            GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now() & " " & Err.Description)
        Else

        End If
        Exit Function

    End Function

    ''' <summary>
    ''' Copies the file into the archive folder as F + the last two digits of the year + month +
    ''' day, each passed through rshift with "0" and width 2, followed by the extension. The source
    ''' is deleted only once the copy is found.
    ''' </summary>
    Public Function ArquivarFicheiro2(ByVal nomeFicheiro As String, ByVal dtData As Date, ByVal Directoria_Arquivo As String, ByVal strExtensao As String) As Boolean
        'Move o ficheiro para o historico,
        'gerando o nome do historico segundo directoria, dtData e strExtensao

        Dim i As Integer
        Dim NovoNome As String
        Dim blnErro As Boolean

        ' Every failure is ignored and the function always returns True. A failed copy therefore
        ' leaves the source in place without any report.
        On Error Resume Next
        ArquivarFicheiro2 = True

        blnErro = True
        If Directoria_Arquivo = "" Then
            Directoria_Arquivo = Funcoes.verPath(nomeFicheiro)
        End If

        i = Asc("A")
        NovoNome = Directoria_Arquivo & "\F" & Mid(CStr(DateAndTime.Year(dtData)), 3, 2) & (rshift(CStr(DateAndTime.Month(dtData)), "0", 2)) & (rshift(CStr(DatePart(DateInterval.Day, dtData)), "0", 2)) & strExtensao
        ' Each collision inserts the next letter before the extension: first "A", then "B"
        ' replacing "A", and so on.
        While Dir(NovoNome, FileAttribute.Normal) <> ""
            'verificar se ficheiro existe
            If i = Asc("A") Then
                NovoNome = StrTran(NovoNome, strExtensao, Chr(i) & strExtensao)
            Else
                NovoNome = StrTran(NovoNome, Chr(i - 1) & strExtensao, Chr(i) & strExtensao)
            End If
            i = i + 1
        End While
        If Dir(Directoria_Arquivo, FileAttribute.Directory) = "" Then MkDir(Directoria_Arquivo)
        FileCopy(nomeFicheiro, NovoNome)
        ' blnErro turns False only when the copy cannot be found, which keeps the source.
        If Dir(NovoNome, FileAttribute.Normal) = "" Then
            blnErro = False
        End If
        If blnErro = True Then
            Kill(nomeFicheiro)
        End If

        Exit Function

    End Function

    ''' <summary>
    ''' Returns 2 as soon as any day in the range falls inside a MesesAberturaFecho period with
    ''' Situacao = 2, and otherwise 0; a start after the end gives 0. It runs one query per day, so
    ''' a 10-day range costs up to 10 queries. There is no error handler, so a database error
    ''' reaches the caller.
    ''' </summary>
    Public Function ValidaMesAberto(ByVal dtDataIni As Date, ByVal dtDataFim As Date) As Integer
        Dim rs As New DataTable
        Dim dtData As Date
        Dim Fecho As String
        Dim intAbertura As Integer

        ' cria cadeia conforme tipo dados
        Fecho = "'"

        intAbertura = 0

        dtData = dtDataIni
        While dtData <= dtDataFim
            rs = FastExecReader("SELECT MesesAberturaFecho.Situacao FROM MesesAberturaFecho WHERE MesesAberturaFecho.Situacao=2  And " & Fecho & Format(dtData, "yyyy-MM-dd") & Fecho & " >= DataInicio And " & Fecho & Format(dtData, "yyyy-MM-dd") & Fecho & " <= DataFim")

            If rs.Rows.Count <> 0 Then
                intAbertura = rs.Rows(0).Item(0)
                If intAbertura = 2 Then
                    rs.Clear()
                    Exit While
                End If
            End If
            rs.Clear()
            dtData = DateAdd(DateInterval.Day, 1, dtData)
        End While

        ValidaMesAberto = intAbertura
        Exit Function

    End Function

End Module
