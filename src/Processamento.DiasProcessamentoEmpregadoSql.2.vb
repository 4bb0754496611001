' Fills the DiasProcEmpregado table so that every selected employee has one row per calendar day
' in a date range, then hands a built SELECT to DiasProcessamentoEmpregado2Sql and finally copies
' day-type values from ObjectosDatas onto those rows. A single method carries the whole run, in a
' fixed order: resolve the dates, detect days with two or more schedules, insert missing
' employee-day rows, build the follow-up query, call the cascade, then apply the ObjectosDatas
' updates. Module-level state is read and written along the way, notably strFiltroEntrada,
' lngTotalEmpregados and MsgOk. A Lock flag in sisUtilizadoresLogon plus a computer registration
' bracket the run and are released both on normal exit and in the error handler.
Imports WelnoLia.LordaVex

Partial Module Processamento

    ''' <summary>
    ''' The order of phases matters: the day rows must exist before the SELECT handed to
    ''' DiasProcessamentoEmpregado2Sql is built and run, and the ObjectosDatas update pass runs
    ''' last. An empty date is passed as Date.MinValue, and lngEmpregadoIni = 0 drops the employee
    ''' range from every query.
    ''' </summary>
    Public Sub DiasProcessamentoEmpregadoSql(ByVal lngEmpregadoIni As Long, ByVal lngEmpregadoFim As Long, ByVal dtIniProcessamento As Date, ByVal dtFimProcessamento As Date, ByVal TodosEmpregados As Boolean, ByVal intTipoEvento As Integer, ByVal lngEvento As Long, ByVal lngExecutadoPor As Long)
        'CHAMA EM CASCATA   DiasProcessamentoEmpregado2Sql() e depois trata dos dias vazios durante um período de datas e empregados
        'Preenche a tabela DiasProcEmpregado com a correspondencia dia a dia e cada empregado
        'Se Empregado inicio = 0 é todos
        'Se datas "" é igual a última data existente até hoje
        Dim blnDiaHorario2 As Boolean
        Dim dt1RegInfo As DataTable 'data table com informação dos Dias

        Dim rs As New DataTable
        Dim intCiclos As Integer
        Dim dataIni As Date
        Dim dtIniEvento As Date

        Dim lngN As Long
        Dim lngRegistos As Long
        Dim strEmpregados As String
        Dim strSql As String
        Dim strFiltroEmpSisEventosPessoal As String
        Dim strFiltroEmpregado As String
        Dim strPndsEmpregado As String
        Dim strCelula As String
        Dim intDias As Integer

        On Error GoTo TrataErro

        ' The start and end message boxes, and the on-screen error box, appear only when MsgOk is
        ' 2.
        If MsgOk = 2 Then MsgBox("Inicio cálculo de diasProcessamentoEmpregado. Filtro: Empregado " & lngEmpregadoIni & " a " & lngEmpregadoFim & " Data de " & dtIniProcessamento & " a " & dtFimProcessamento, vbInformation, "Informação")

        ' strCelula wraps every date literal below, which is always formatted yyyy-MM-dd. It is a
        ' single quote when BaseSqlCronos is set and # for Access.
        If BaseSqlCronos <> "" Then
            strCelula = "'"
        Else
            'Access
            strCelula = "#"
        End If

        'gravar log
        Dim Aplicacao As String = "WelnoLia"
        ' The registration made here is undone by AnulaRegistoComputador both at the normal end
        ' and in TrataErro.
        RegistaComputador(Aplicacao)


        ' Sets Lock to 6 on the logon row matching this application, current user and computer.
        ' Both exit paths put it back to 0.
        FuncoesWeb.AlteraCampoTabela("sisUtilizadoresLogon", "Lock", 5 + 1, "sisUtilizadoresLogon.Aplicacao='" & Aplicacao & "' And sisUtilizadoresLogon.NumeroEmpregado=" & Str(lngUtilizadorActual) & " AND sisUtilizadoresLogon.NomeComputador='" & FuncoesWeb.NomeComputador() & "'")


        ' With no start date, the first and last Dia of DiasProcessamento become the range, and
        ' any end date that was passed is replaced. With only the end missing, it becomes the
        ' latest Inicio already in DiasProcEmpregado.
        If dtIniProcessamento = Date.MinValue Then
            dt1RegInfo = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT DiasProcessamento.Dia From DiasProcessamento Order By DiasProcessamento.Dia")

            If dt1RegInfo.Rows.Count <> 0 Then
                dtIniProcessamento = dt1RegInfo.Rows(0).Item("Dia")
                dtFimProcessamento = dt1RegInfo.Rows(dt1RegInfo.Rows.Count - 1).Item("Dia")
            End If
            dt1RegInfo.Clear()
        Else
            If dtFimProcessamento = Date.MinValue Then
                dt1RegInfo = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT Top 1 DiasProcEmpregado.Inicio From DiasProcEmpregado Order By DiasProcEmpregado.Inicio Desc")
                'ultimo dia ja aberto
                If dt1RegInfo.Rows.Count <> 0 Then
                    dtFimProcessamento = dt1RegInfo.Rows(0).Item("Inicio")
                End If
                dt1RegInfo.Clear()
            End If
        End If

        ' If the tables were empty, a date still unset falls back to Now, so the range can be a
        ' single day.
        If dtIniProcessamento = Date.MinValue Then dtIniProcessamento = Now
        If dtFimProcessamento = Date.MinValue Then dtFimProcessamento = Now

        If lngEmpregadoIni > 0 Then
            'Dados Pnds_Empregado
        Else
            '"Informações Gerais"
        End If

        dtIniEvento = Now

        FuncoesWeb.RegistaAccao("WelnoLia, Início Evento 15 '" & lngUtilizadorActual & "' Local: '" & FuncoesWeb.NomeComputador() & "' Filtro: Emp. entre " & lngEmpregadoIni & " e " & lngEmpregadoFim & " Período entre " & dtIniProcessamento & " e " & dtFimProcessamento)
        'Para cada dia a partir de dtIniProcessamento
        'Verifica Horário2

        Call LerFeriados(dtIniProcessamento, DateAdd(DateInterval.Day, 1, dtFimProcessamento))

        ' The range uses inclusive bounds. It is empty when lngEmpregadoIni is 0, so every
        ' employee's schedules are counted.
        strEmpregados = IIf(lngEmpregadoIni = 0, "", " And HorarioEmpregado.NumeroEmpregado>=" & lngEmpregadoIni & " And " & "HorarioEmpregado.NumeroEmpregado<=" & lngEmpregadoFim)

        ' Each result row is the number of HorarioEmpregado rows for one employee on one date up
        ' to the end date, with no lower date bound.
        strSql = "SELECT Count(HorarioEmpregado.Data) As NumHorarios " & _
                 "From HorarioEmpregado " & _
                 "Where HorarioEmpregado.Data <= " & strCelula & Format(dtFimProcessamento, "yyyy-MM-dd") & strCelula & strEmpregados & " " & _
                 "Group By HorarioEmpregado.NumeroEmpregado, HorarioEmpregado.Data"

        rs = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)

        intCiclos = 0
        ' The scan stops at the first group with two or more schedules by pushing intCiclos to the
        ' row count. blnDiaHorario2 then stays True and is passed to
        ' DiasProcessamentoEmpregado2Sql. If no row reaches 2, it keeps the value of the last row,
        ' which is False.
        While intCiclos < rs.Rows.Count

            blnDiaHorario2 = (rs.Rows(intCiclos).Item("NumHorarios") >= 2)
            If blnDiaHorario2 Then intCiclos = rs.Rows.Count
            intCiclos = intCiclos + 1
        End While


        dataIni = Now
        ' The count is inclusive: a start and end six days apart give 7. That count is then
        ' compared against each employee's stored days.
        intDias = DateDiff(dateinterval.Day, dtIniProcessamento, dtFimProcessamento, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1

        ' The returned string is used as an IN list, but only when Val of it is non-zero, that is,
        ' when it starts with a non-zero number.
        strFiltroEmpSisEventosPessoal = Funcoes.LersisEventosPessoal(lngEvento)
        strFiltroEmpregado = IIf(lngEmpregadoIni = 0, "", " And Pessoal.NumeroEmpregado>=" & lngEmpregadoIni & " And " & "Pessoal.NumeroEmpregado<=" & lngEmpregadoFim)

        ' strFiltroEntrada is module state and is rewritten here. The leading space lets the "
        ' NumeroEmpregado" search below match a column name at the very start. The match is then
        ' qualified as Pessoal.NumeroEmpregado.
        If strFiltroEntrada <> "" Then
            strFiltroEntrada = " " & strFiltroEntrada
        End If

        If InStr(1, strFiltroEntrada, " NumeroEmpregado") Then
            strFiltroEntrada = FuncoesWeb.StrTran(strFiltroEntrada, " NumeroEmpregado", " Pessoal.NumeroEmpregado", 0, 0)
        End If

        ' The shared entry filter applies only when no explicit employee range was given.
        ' Otherwise the range wins.
        If strFiltroEmpregado = "" And strFiltroEntrada <> "" Then
            strFiltroEmpregado = " And " & strFiltroEntrada
        End If

        ' Only employees with number 1 or above are read, and only those not dismissed on or
        ' before the start date. The query is further narrowed to the event's employee list when
        ' one exists.
        If lngEvento <> 0 And Val(strFiltroEmpSisEventosPessoal) <> 0 Then
            strSql = "SELECT NumeroEmpregado From Pessoal Where Pessoal.NumeroEmpregado >= 1 And (Demissao Is Null Or Demissao > " & strCelula & Format(dtIniProcessamento, "yyyy-MM-dd") & strCelula & ")" & strFiltroEmpregado & " And Pessoal.NumeroEmpregado In (" & strFiltroEmpSisEventosPessoal & ") Order By Pessoal.NumeroEmpregado"
            rs = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)
        Else
            strSql = "SELECT NumeroEmpregado From Pessoal Where Pessoal.NumeroEmpregado >= 1 And (Demissao Is Null Or Demissao > " & strCelula & Format(dtIniProcessamento, "yyyy-MM-dd") & strCelula & ")" & strFiltroEmpregado & " Order By Pessoal.NumeroEmpregado"
            rs = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)
        End If

        ' The total is kept from the previous value when no employee matches. lngN counts
        ' employees from 1 and feeds the progress log.
        If rs.Rows.Count > 0 Then lngTotalEmpregados = rs.Rows.Count
        lngN = 1

        intCiclos = 0
        While intCiclos < rs.Rows.Count
            'para cada Empregado
            If intTipoEvento <> 14 Then
                ' Progress is logged per employee except for event type 14.
                FuncoesWeb.sisEventosLog(lngEvento, rs.Rows(intCiclos).Item("NumeroEmpregado"), lngTotalEmpregados, lngN, dtIniProcessamento, "A verificar.")
            End If

            Dim blnExiste As Boolean
            Dim TbDiasProcEmp As New DataTable
            Dim dTAux As Date

            strSql = "SELECT Count(DiasProcEmpregado.Inicio) As Dias " & _
                    "From DiasProcEmpregado " & _
                    "Where DiasProcEmpregado.Horario=DiasProcEmpregado.Horario1" & _
                    " And DiasProcEmpregado.NumeroEmpregado=" & rs.Rows(intCiclos).Item("NumeroEmpregado") & _
                    " And DiasProcEmpregado.Inicio >= " & strCelula & Format(dtIniProcessamento, "yyyy-MM-dd") & strCelula & _
                    " And DiasProcEmpregado.Inicio <= " & strCelula & Format(dtFimProcessamento, "yyyy-MM-dd") & strCelula

            TbDiasProcEmp = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)
            ' The existing-row check counts days in range where Horario equals Horario1. The
            ' day-by-day pass runs only when that count differs from intDias, or no row came back.
            ' For example, with a 7-day range and 7 such rows, the employee is skipped.
            blnExiste = If(TbDiasProcEmp.Rows.Count <> 0, TbDiasProcEmp.Rows(0).Item("Dias") <> intDias, True)
            TbDiasProcEmp.Clear()
            If blnExiste Then
                dTAux = dtIniProcessamento
                ' Walks each day of the range and inserts a row holding only NumeroEmpregado and
                ' Inicio when none exists. An empty scalar result, after appending "", means no
                ' row. The MinValue test stops the walk if the date ever becomes MinValue.
                While dTAux <= dtFimProcessamento And dTAux <> Date.MinValue
                    'Verificar a existencia do registo do Empregado e dia 
                    If LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar("Select NumeroEmpregado From DiasProcEmpregado Where NumeroEmpregado=" & rs.Rows(intCiclos).Item("NumeroEmpregado") & " And DiasProcEmpregado.Inicio=" & strCelula & Format(dTAux, "yyyy-MM-dd") & strCelula) & "" = "" Then
                        lngRegistos = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("INSERT INTO DiasProcEmpregado(NumeroEmpregado, Inicio) Values(" & rs.Rows(intCiclos).Item("NumeroEmpregado") & ", " & strCelula & Format(dTAux, "yyyy-MM-dd") & strCelula & ")")
                    End If
                    'proximo dia
                    dTAux = DateAdd(dateinterval.Day, 1, dTAux)
                End While

            End If
            lngN = lngN + 1  'incrementa ciclo empregado
            intCiclos = intCiclos + 1
        End While
        rs.Clear()
        Dim strSqlEvento14 As String
        Dim strTbCC As String

        ' When dblCentroCustoData is set, the cost centre comes from the latest PessoalCentroCusto
        ' entry whose DataVigor is on or before each row's day. Otherwise it is the employee's
        ' current Pessoal.CentroCusto.
        If dblCentroCustoData Then
            strTbCC = " (select Top 1 PessoalCentroCusto.CentroCusto from " & _
                                     "PessoalCentroCusto where PessoalCentroCusto.NumeroEmpregado = " & _
                                     "DiasProcEmpregado.NumeroEmpregado And PessoalCentroCusto.DataVigor <= DiasProcEmpregado.Inicio Order " & _
                                     "By PessoalCentroCusto.DataVigor DESC) AS CentroCustoActual"
        Else
            strTbCC = " (select Pessoal.CentroCusto from " & _
                                      "Pessoal where Pessoal.NumeroEmpregado = " & _
                                      "DiasProcEmpregado.NumeroEmpregado) AS CentroCustoActual"
        End If


        ' The employee filter is re-targeted from Pessoal to DiasProcEmpregado so it can be reused
        ' on the day rows.
        If strFiltroEmpregado <> "" Then
            strFiltroEmpregado = FuncoesWeb.StrTran(strFiltroEmpregado, "Pessoal.NumeroEmpregado", "DiasProcEmpregado.NumeroEmpregado", 0, 0)
        End If

        ' This path is used when all employees are requested with no filter. It reads the
        ' qryDiasProcEmpregado query over the date range, optionally limited to the event's
        ' employees. Since strFiltroEmpregado is empty here, strPndsEmpregado adds nothing.
        If TodosEmpregados And strFiltroEmpregado = "" Then
            strPndsEmpregado = strFiltroEmpregado
            If strPndsEmpregado <> "" Then strPndsEmpregado = FuncoesWeb.StrTran(strPndsEmpregado, "DiasProcEmpregado.NumeroEmpregado", "NumeroEmpregado", 0, 0)

            If lngEvento <> 0 And Val(strFiltroEmpSisEventosPessoal) <> 0 Then
                strSqlEvento14 = "SELECT qryDiasProcEmpregado.* " & _
                                "From qryDiasProcEmpregado Where qryDiasProcEmpregado.Data >= " & strCelula & Format(dtIniProcessamento, "yyyy-MM-dd") & strCelula & _
                                " And qryDiasProcEmpregado.Data <= " & strCelula & Format(dtFimProcessamento, "yyyy-MM-dd") & strCelula & _
                                " And qryDiasProcEmpregado.NumeroEmpregado In (" & strFiltroEmpSisEventosPessoal & ")" & _
                                strPndsEmpregado & " ORDER BY qryDiasProcEmpregado.NumeroEmpregado, qryDiasProcEmpregado.Data"
            Else
                strSqlEvento14 = "SELECT qryDiasProcEmpregado.* " & _
                                "From qryDiasProcEmpregado Where qryDiasProcEmpregado.Data >= " & strCelula & Format(dtIniProcessamento, "yyyy-MM-dd") & strCelula & _
                                " And qryDiasProcEmpregado.Data <= " & strCelula & Format(dtFimProcessamento, "yyyy-MM-dd") & strCelula & _
                                strPndsEmpregado & " ORDER BY qryDiasProcEmpregado.NumeroEmpregado, qryDiasProcEmpregado.Data"

            End If

        Else
            'todos menos os Ferias (Empregados sem filtro)
            If lngEvento <> 0 And Val(strFiltroEmpSisEventosPessoal) <> 0 Then
                ' With an event employee list, rows are taken regardless of DiaDeSemana. Without
                ' one (branch below), only rows whose DiaDeSemana is Null or 0 are taken. The
                ' GROUP BY collapses duplicate employee-day rows.
                strSqlEvento14 = "SELECT DiasProcEmpregado.numeroempregado, DiasProcEmpregado.FronteiraInicioFimDia, " & _
                "DiasProcEmpregado.Inicio As Data, DiasProcEmpregado.DiadeSemana, " & _
                "DiasProcEmpregado.Horario1 As Horario, " & _
                "DiasProcEmpregado.CentroCusto," & _
                strTbCC & _
                " From DiasProcEmpregado Where DiasProcEmpregado.NumeroEmpregado >= 1 And DiasProcEmpregado.NumeroEmpregado In (" & strFiltroEmpSisEventosPessoal & ")" & _
                strFiltroEmpregado & " " & _
                "And DiasProcEmpregado.Inicio >= " & strCelula & Format(dtIniProcessamento, "yyyy-MM-dd") & strCelula & " And DiasProcEmpregado.Inicio <= " & strCelula & Format(dtFimProcessamento, "yyyy-MM-dd") & strCelula & " " & _
                    "GROUP BY DiasProcEmpregado.numeroempregado, DiasProcEmpregado.FronteiraInicioFimDia, DiasProcEmpregado.Inicio, DiasProcEmpregado.DiadeSemana, DiasProcEmpregado.Horario1, DiasProcEmpregado.CentroCusto " & _
                    "ORDER BY DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio"
            Else
                strSqlEvento14 = "SELECT DiasProcEmpregado.numeroempregado, DiasProcEmpregado.FronteiraInicioFimDia, " & _
               "DiasProcEmpregado.Inicio As Data, DiasProcEmpregado.DiadeSemana, " & _
               "DiasProcEmpregado.Horario1 As Horario, " & _
                "DiasProcEmpregado.CentroCusto," & _
               strTbCC & _
               " From DiasProcEmpregado Where DiasProcEmpregado.NumeroEmpregado >= 1 And (DiasProcEmpregado.DiaDeSemana Is Null Or DiasProcEmpregado.DiaDeSemana =0)" & strFiltroEmpregado & " " & _
               "And DiasProcEmpregado.Inicio >= " & strCelula & Format(dtIniProcessamento, "yyyy-MM-dd") & strCelula & " And DiasProcEmpregado.Inicio <= " & strCelula & Format(dtFimProcessamento, "yyyy-MM-dd") & strCelula & " " & _
                    "GROUP BY DiasProcEmpregado.numeroempregado, DiasProcEmpregado.FronteiraInicioFimDia, DiasProcEmpregado.Inicio, DiasProcEmpregado.DiadeSemana, DiasProcEmpregado.Horario1, DiasProcEmpregado.CentroCusto " & _
                    "ORDER BY DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio"
            End If
        End If

        ' The SELECT built above and the multi-schedule flag drive the cascade. It runs after the
        ' inserts so the newly created days are included.
        DiasProcessamentoEmpregado2Sql(strSqlEvento14, dtIniProcessamento, dtFimProcessamento, blnDiaHorario2, intTipoEvento)

        'Todos os dias de feria - Coloca no Dia Feriado.....

        strTbCC = "SELECT ObjectosDatas.NumeroEmpregado, Pessoal.Nome, Pessoal.CentroCusto, " & _
                  "ObjectosDatas.Data, ObjectosDatas.DiadeSemana, ObjectosDatas.IdObjecto, ObjectosDatas.TipoData " & _
                  "FROM Pessoal INNER JOIN ObjectosDatas ON (Pessoal.IdObjecto = ObjectosDatas.IdObjecto) AND (Pessoal.NumeroEmpregado = ObjectosDatas.NumeroEmpregado) Where Not ObjectosDatas.DiadeSemana Is Null And " & _
                  "ObjectosDatas.Data>=" & strCelula & Format(dtIniProcessamento, "yyyy-MM-dd") & strCelula & " And " & "ObjectosDatas.Data<=" & strCelula & Format(dtFimProcessamento, "yyyy-MM-dd") & strCelula & " Order By ObjectosDatas.NumeroEmpregado, ObjectosDatas.Data"
        ' strTbCC is reused to hold this ObjectosDatas query. It returns dated entries with a
        ' non-null DiadeSemana in the range, joined to Pessoal on both IdObjecto and
        ' NumeroEmpregado.
        rs = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strTbCC)
        intCiclos = 0
        ' Each returned entry writes its DiadeSemana onto the matching employee-day row. Because
        ' this pass follows the cascade call, these are the last DiadeSemana values this method
        ' sets.
        While intCiclos < rs.Rows.Count
            'para cada data
            lngRegistos = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Update DiasProcEmpregado Set DiasProcEmpregado.DiadeSemana=" & rs.Rows(intCiclos).Item("DiadeSemana") & " WHERE DiasProcEmpregado.NumeroEmpregado=" & rs.Rows(intCiclos).Item("NumeroEmpregado") & " And DiasProcEmpregado.Inicio=" & strCelula & Format(rs.Rows(intCiclos).Item("Data"), "yyyy-MM-dd") & strCelula)
            intCiclos = intCiclos + 1
        End While
        rs.Clear()

        ' The duration is the elapsed seconds turned into a time by TimeSerial, which carries
        ' overflow: 3725 seconds shows as 01:02:05.
        FuncoesWeb.RegistaAccao("WelnoLia, Fim Evento 15 '" & lngUtilizadorActual & " duração = " & TimeSerial(0, 0, DateDiff(DateInterval.Second, dtIniEvento, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)))

        FuncoesWeb.AlteraCampoTabela("sisUtilizadoresLogon", "Lock", 0, "sisUtilizadoresLogon.Aplicacao='" & Aplicacao & "' And sisUtilizadoresLogon.NumeroEmpregado=" & Str(lngUtilizadorActual) & " And sisUtilizadoresLogon.NomeComputador='" & FuncoesWeb.NomeComputador() & "'")

        Funcoes.AnulaRegistoComputador(Aplicacao)

ExitHere:
        ' lngN started at 1 and was incremented once per employee, so lngN - 1 is the number of
        ' employees looped. For example, three employees leave lngN at 4 and report 3.
        If MsgOk = 2 Then MsgBox("Fim cálculo de diasProcessamentoEmpregado. Registos processados: " & IIf(lngN > 0, lngN - 1, 0), vbInformation, "Informação")
        Exit Sub

TrataErro:

        ' Only errors 3022 and 3146 resume at the next statement, so the run carries on past them.
        ' Any other error is shown (MsgOk 2) or written to ErrosWS.txt, resets Lock to 0, calls
        ' AnulaRegistoComputador and then jumps to ExitHere.
        If Err.Number = 3022 Or Err.Number = 3146 Then Resume Next

        If MsgOk = 2 Then MsgBox("Erro imprevisto em (DiasProcessamentoEmpregado): " & Err.Description, vbCritical, "Erro") Else FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " DiasProcessamentoEmpregadoSql() " & Err.Description)
        FuncoesWeb.AlteraCampoTabela("sisUtilizadoresLogon", "Lock", 0, "sisUtilizadoresLogon.Aplicacao='" & Aplicacao & "' And sisUtilizadoresLogon.NumeroEmpregado=" & Str(lngUtilizadorActual) & " And sisUtilizadoresLogon.NomeComputador='" & FuncoesWeb.NomeComputador() & "'")
        Funcoes.AnulaRegistoComputador(Aplicacao)
        Resume ExitHere

    End Sub


End Module
