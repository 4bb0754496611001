' Moves each punch (Ponto row) onto the working day it belongs to, generates punches at schedule
' times, and lists and archives files. VerHoraInicioFimDia walks each employee's punches in time
' order and keeps running state about the previous punch and the current day's count. For each
' unregistered punch it picks an offset of -1, 0 or +1 day, and AlterarData writes that offset
' with a matching StatusEntradaSaida. HoraInicioFimDiaLivre takes over for boundaries that are
' automatic or minute-coded, and keeps the first punch of each day in an array across calls.
' PontoPrevisto chooses the employees and period from the Processar flags and the last collection
' date, then InserirPontoPrevisto inserts entry and exit punches where none exist, optionally
' after EliminarPontoRealizado clears real ones. All SQL is built as strings with strSimboloData
' as the date delimiter, and errors are written to ErrosWS.txt, shown in a message box or dropped,
' depending on MsgOk and the routine.
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.FuncoesWeb

Module RecolhaDados


    ''' <summary>
    ''' Reads DataIni-1 to DataFim+1, so a punch can move into or out of the requested period, but
    ''' rebuilds day totals only for DataIni to DataFim. Rows with a RegistadoPor value are never
    ''' moved by the loop. Every move goes through AlterarData, which also updates DataActual, so
    ''' the day counting at the end of each iteration sees the punch's new day. A nonzero lngEvento
    ''' with a non-empty event list replaces the employee range with that list, both in the status
    ''' resets and in the punch query.
    ''' </summary>
    Public Sub VerHoraInicioFimDia(ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, ByVal DataIni As Date, ByVal DataFim As Date, ByVal lngEvento As Long)

        On Error GoTo Erro_VerHoraInicioFimDia

        Dim strSimboloData As String
        Dim strSelEmp As String
        Dim strSQL As String
        Dim i As Integer
        Dim Empregado As Long
        Dim ContadorPontos As Integer
        Dim IniciofimDiaAutomatico As Boolean
        Dim DataActual As Date
        Dim DataAnt As Date
        Dim DataHoraAnt As Date
        Dim HoraInicioDia As Date
        Dim HoraFimDia As Date
        Dim HoraMin As Date
        Dim HoraInicioFimDia As Date
        Dim DataHoraPonto As Date
        Dim UltimoPontoDiaAntPar As Boolean
        Dim ValorDaIndexPonto As Long
        Dim Horario As Long
        Dim EliminarDiasProc As Boolean
        Dim blnDiaInicioHorario As Boolean
        Dim strFiltro As String
        Dim strSqlHoras As String
        Dim dtFronteiraInicioFimDia As Date
        Dim blnCorrecao As Boolean
        Dim strEventos As String
        Dim dtInicio As Date
        Dim TrabVal4 As New DataTable
        ' This 2x2 array goes to HoraInicioFimDiaLivre, which keeps the last recorded day and its
        ' first punch in row 0 across calls; it starts all zero.
        Dim dDias(1, 1) As Date

        ' Date literals are wrapped in a single quote when BaseSqlCronos is set and in #
        ' otherwise; each date filter in this routine is built with strSimboloData.
        If BaseSqlCronos <> "" Then strSimboloData = "'" Else strSimboloData = "#"

        'Validar Datas
        EliminarDiasProc = False
        ' Each bound is moved inward one day at a time until ValidaData accepts it. If the bounds
        ' meet first, the routine exits with nothing changed; for example, an invalid DataIni that
        ' already equals DataFim exits at once.
        While Not FuncoesWeb.ValidaData(DataIni, #12:00:00 AM#, "", True)
            If DataIni < DataFim Then DataIni = DateAdd(DateInterval.Day, +1, DataIni) Else Exit Sub
        End While
        While Not FuncoesWeb.ValidaData(DataFim, #12:00:00 AM#, "", True)
            If DataFim > DataIni Then DataFim = DateAdd(DateInterval.Day, -1, DataFim) Else Exit Sub
        End While

        'Verificar se existe a chave do dia
        If EmpregadoIni > 0 Then strSelEmp = " And NumeroEmpregado >= " & EmpregadoIni & " And NumeroEmpregado <= " & EmpregadoFim Else strSelEmp = ""
        ' Start time for the duration logged at the end.
        Dim time As Date = Now

        FuncoesWeb.RegistaAccao("WelnoLia, Início Verificação Início/fim do Dia, Local: " & FuncoesWeb.NomeComputador() & " Filtro: Empregados entre " & EmpregadoIni & " e " & EmpregadoFim & " Período entre " & DataIni & " e " & DataFim)

        ' Time of day that separates morning boundaries (before it) from evening ones (at or after
        ' it), with noon passed as the default. Its minute also sets blnCorrecao.
        dtFronteiraInicioFimDia = FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "FronteiraInicioFimDia", "Codigo=1", #12:00:00 PM#)

        ' If the lookup of an employee with Processar=-1 gives 0, the routine flags every
        ' non-dismissed employee in range itself and sets EliminarDiasProc, so that the flags are
        ' cleared again at the end or on error. Otherwise existing flags are left alone. In both
        ' cases DiasProcessamento is called for the period widened by one day on each side, which
        ' is the same range the punch query reads.
        If FuncoesWeb.LerCampoTabela("Pessoal", "NumeroEmpregado", "Pessoal.Processar=-1", 0) = 0 Then
            Processamento.DiasProcessamento(DateAdd(DateInterval.Day, -1, DataIni), (DateAdd(DateInterval.Day, +1, DataFim)), True, 0, "", True, True, 0, 0)
            DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("UPDATE Pessoal SET Pessoal.Processar = -1 Where Pessoal.Demissao Is Null " & strSelEmp)
            EliminarDiasProc = True
        Else
            Processamento.DiasProcessamento(DateAdd(DateInterval.Day, -1, DataIni), (DateAdd(DateInterval.Day, +1, DataFim)), True, 0, "", False, False, 0, 0)
        End If

        ' This is a comma list of employee numbers used inside IN (...). Val(strEventos) <> 0,
        ' meaning the list starts with a nonzero number, is the test used throughout for an active
        ' event filter.
        strEventos = Funcoes.LersisEventosPessoal(lngEvento)

        ' These statements run only when BaseSqlCronos is set. In order: rows with a RegistadoPor
        ' whose Data differs from the calendar date of DataHora get status 2; rows without
        ' RegistadoPor have Data put back to that calendar date; then every row in range gets
        ' status 0. Manual -1 and -6 rows are excluded from all three. In the event branch the
        ' first statement reads sisEventosPessoal directly, while the others use strEventos.
        If BaseSqlCronos <> "" Then
            If lngEvento <> 0 And Val(strEventos) <> 0 Then
                DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("UPDATE Ponto SET StatusEntradaSaida = 2 Where Ponto.Data <> Cast(Ponto.DataHora As Date) And Ponto.NumeroEmpregado In (Select sisEventosPessoal.NumeroEmpregado From sisEventosPessoal Where Evento=" & lngEvento & ") AND Ponto.Data >= " & strSimboloData & Format(DataIni, "yyyy-MM-dd") & strSimboloData & " AND Ponto.Data <= " & strSimboloData & Format(DataFim, "yyyy-MM-dd") & strSimboloData & " And Ponto.Manual <> -1 And Ponto.Manual <> -6 And Not Ponto.RegistadoPor Is Null")
                DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("UPDATE Ponto SET Ponto.Data = Cast(Ponto.DataHora As Date) Where Ponto.Data <> Cast(Ponto.DataHora As Date) And Ponto.NumeroEmpregado In (" & strEventos & ") AND Ponto.Data >= " & strSimboloData & Format(DataIni, "yyyy-MM-dd") & strSimboloData & " AND Ponto.Data <= " & strSimboloData & Format(DataFim, "yyyy-MM-dd") & strSimboloData & " And Ponto.Manual <> -1 And Ponto.Manual <> -6 And Ponto.RegistadoPor Is Null")
                DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("UPDATE Ponto SET StatusEntradaSaida = 0 Where Ponto.NumeroEmpregado In (" & strEventos & ") AND Ponto.Data >= " & strSimboloData & Format(DataIni, "yyyy-MM-dd") & strSimboloData & " AND Ponto.Data <= " & strSimboloData & Format(DataFim, "yyyy-MM-dd") & strSimboloData & " And Ponto.Manual <> -1 And Ponto.Manual <> -6 ")
            Else
                DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("UPDATE Ponto SET StatusEntradaSaida = 2 Where Ponto.Data <> Cast(Ponto.DataHora As Date) And Ponto.NumeroEmpregado >= " & EmpregadoIni & " AND Ponto.NumeroEmpregado <= " & EmpregadoFim & " AND Ponto.Data >= " & strSimboloData & Format(DataIni, "yyyy-MM-dd") & strSimboloData & " AND Ponto.Data <= " & strSimboloData & Format(DataFim, "yyyy-MM-dd") & strSimboloData & " And Ponto.Manual <> -1 And Ponto.Manual <> -6 And Not Ponto.RegistadoPor Is Null")
                DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("UPDATE Ponto SET Ponto.Data = Cast(Ponto.DataHora As Date) Where Ponto.Data <> Cast(Ponto.DataHora As Date) AND Ponto.NumeroEmpregado >= " & EmpregadoIni & " AND Ponto.NumeroEmpregado <= " & EmpregadoFim & " AND Ponto.Data >= " & strSimboloData & Format(DataIni, "yyyy-MM-dd") & strSimboloData & " AND Ponto.Data <= " & strSimboloData & Format(DataFim, "yyyy-MM-dd") & strSimboloData & " And Ponto.Manual <> -1 And Ponto.Manual <> -6 And Ponto.RegistadoPor Is Null")
                DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("UPDATE Ponto SET StatusEntradaSaida = 0 Where Ponto.NumeroEmpregado >= " & EmpregadoIni & " AND Ponto.NumeroEmpregado <= " & EmpregadoFim & " AND Ponto.Data >= " & strSimboloData & Format(DataIni, "yyyy-MM-dd") & strSimboloData & " AND Ponto.Data <= " & strSimboloData & Format(DataFim, "yyyy-MM-dd") & strSimboloData & " And Ponto.Manual <> -1 And Ponto.Manual <> -6 ")
            End If
        End If

        'Caso o empregado tenha eventos, então só vamos verificar as horas desses empregados
        If Funcoes.TemCampo("DiasProcEmpregado", "Horario1") Then
            ' Horario1 joins Horarios, aliased to Horario, when that column exists, and Horario
            ' otherwise, so the loop always reads a column named Horario. The LEFT JOIN keeps
            ' punches whose schedule has no Horarios row; their HoraInicioDia and HoraFimDia come
            ' back null and go to the no-boundary branch of the loop. Cancelled punches and
            ' employee numbers below 1 are excluded.
            strSQL = "SELECT Ponto.NumeroEmpregado, Pessoal.Nome, Pessoal.CentroCusto, Pessoal.Oficina, Ponto.DataHora, Ponto.Data, Ponto.Manual, Ponto.Funcao, Ponto.Relogio, Ponto.NumeroFicheiro, Ponto.StatusEntradaSaida, Ponto.DataHoraHorario, Ponto.Anulado, DiasProcEmpregado.Horario1 As Horario, Horarios.HoraInicioFimDia, Horarios.HoraInicioDia, Horarios.HoraFimDia, Horarios.ExportarInicioFimDiaPonto, Horarios.IniciofimDiaAutomatico, " & _
                "Horarios.TipoHorario, Ponto.RegistadoPor  FROM Pessoal INNER JOIN (Ponto INNER JOIN (DiasProcEmpregado LEFT JOIN Horarios ON DiasProcEmpregado.Horario1 = Horarios.Horario)  " & _
                "ON (Ponto.Data = DiasProcEmpregado.Inicio) AND (Ponto.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado)) ON Pessoal.NumeroEmpregado = Ponto.NumeroEmpregado " & _
                "WHERE Ponto.Anulado = 0 AND Pessoal.NumeroEmpregado>=1"
        Else
            strSQL = "SELECT Ponto.NumeroEmpregado, Pessoal.Nome, Pessoal.CentroCusto, Pessoal.Oficina, Ponto.DataHora, Ponto.Data, Ponto.Manual, Ponto.Funcao, Ponto.Relogio, Ponto.NumeroFicheiro, Ponto.StatusEntradaSaida, Ponto.DataHoraHorario, Ponto.Anulado, DiasProcEmpregado.Horario, Horarios.HoraInicioFimDia, Horarios.HoraInicioDia, Horarios.HoraFimDia, Horarios.ExportarInicioFimDiaPonto, Horarios.IniciofimDiaAutomatico, " & _
                "Horarios.TipoHorario, Ponto.RegistadoPor  FROM Pessoal INNER JOIN (Ponto INNER JOIN (DiasProcEmpregado LEFT JOIN Horarios ON DiasProcEmpregado.Horario = Horarios.Horario)  " & _
                "ON (Ponto.Data = DiasProcEmpregado.Inicio) AND (Ponto.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado)) ON Pessoal.NumeroEmpregado = Ponto.NumeroEmpregado " & _
                "WHERE Ponto.Anulado = 0 AND Pessoal.NumeroEmpregado>=1"
        End If

        ' True when the frontier's minute is a two-digit number ending in 9. Str keeps a leading
        ' space for the sign, so Str(29) is " 29" and its third character is "9". Minutes 19, 29,
        ' 39, 49 and 59 set the flag; 9 gives " 9", which has no third character, so it does not.
        blnCorrecao = Mid(Str(Minute(dtFronteiraInicioFimDia)), 3, 1) = "9"

        If lngEvento <> 0 And Val(strEventos) <> 0 Then
            ' The join is wrapped as a derived table, keeping StatusEntradaSaida up to 2 for the
            ' event list or the employee range over DataIni-1 to DataFim+1. The order by employee
            ' and then DataHora is required, because the loop detects a new employee by a change
            ' of NumeroEmpregado and compares each punch with the one just before it.
            strSqlHoras = "SELECT qryPontoFiltradoHorarios.NumeroEmpregado, qryPontoFiltradoHorarios.DataHora, qryPontoFiltradoHorarios.DataHoraHorario, qryPontoFiltradoHorarios.Data, qryPontoFiltradoHorarios.Manual, qryPontoFiltradoHorarios.Horario, qryPontoFiltradoHorarios.HoraIniciofimDia, " & _
                "qryPontoFiltradoHorarios.HoraInicioDia, qryPontoFiltradoHorarios.HoraFimDia, qryPontoFiltradoHorarios.IniciofimDiaAutomatico, qryPontoFiltradoHorarios.StatusEntradaSaida, qryPontoFiltradoHorarios.Horario, qryPontoFiltradoHorarios.RegistadoPor FROM (" & strSQL & ") As qryPontoFiltradoHorarios " & _
                "WHERE qryPontoFiltradoHorarios.StatusEntradaSaida <= 2 And qryPontoFiltradoHorarios.NumeroEmpregado In (" & strEventos & ")" & _
                " AND qryPontoFiltradoHorarios.Data >= " & strSimboloData & Format(DateAdd(DateInterval.Day, -1, DataIni), "yyyy-MM-dd") & strSimboloData & _
                " AND qryPontoFiltradoHorarios.Data <= " & strSimboloData & Format(DateAdd(DateInterval.Day, +1, DataFim), "yyyy-MM-dd") & strSimboloData & _
                " ORDER BY qryPontoFiltradoHorarios.NumeroEmpregado, qryPontoFiltradoHorarios.DataHora"

        Else
            strSqlHoras = "SELECT qryPontoFiltradoHorarios.NumeroEmpregado, qryPontoFiltradoHorarios.DataHora, qryPontoFiltradoHorarios.DataHoraHorario, qryPontoFiltradoHorarios.Data, qryPontoFiltradoHorarios.Manual, qryPontoFiltradoHorarios.Horario, qryPontoFiltradoHorarios.HoraIniciofimDia, " & _
                "qryPontoFiltradoHorarios.HoraInicioDia, qryPontoFiltradoHorarios.HoraFimDia, qryPontoFiltradoHorarios.IniciofimDiaAutomatico, qryPontoFiltradoHorarios.StatusEntradaSaida, qryPontoFiltradoHorarios.Horario, qryPontoFiltradoHorarios.RegistadoPor FROM (" & strSQL & ") As qryPontoFiltradoHorarios " & _
                "WHERE qryPontoFiltradoHorarios.StatusEntradaSaida <= 2 And qryPontoFiltradoHorarios.NumeroEmpregado >= " & EmpregadoIni & _
                " AND qryPontoFiltradoHorarios.NumeroEmpregado <= " & EmpregadoFim & _
                " AND qryPontoFiltradoHorarios.Data >= " & strSimboloData & Format(DateAdd(DateInterval.Day, -1, DataIni), "yyyy-MM-dd") & strSimboloData & _
                " AND qryPontoFiltradoHorarios.Data <= " & strSimboloData & Format(DateAdd(DateInterval.Day, +1, DataFim), "yyyy-MM-dd") & strSimboloData & _
                " ORDER BY qryPontoFiltradoHorarios.NumeroEmpregado, qryPontoFiltradoHorarios.DataHora"
        End If

        TrabVal4 = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSqlHoras)

        ValorDaIndexPonto = 0
        ContadorPontos = 0

        ' State carried between rows: Empregado, DataAnt and DataHoraAnt (the previous row's Data
        ' and DataHora, after any move), i (punches already counted on the current day), HoraMin
        ' (the previous row's boundary) and dtInicio (the first punch after a calendar-day
        ' change). Look-aheads move ContadorPontos forward and back again, so each row is still
        ' processed once.
        While ContadorPontos < TrabVal4.Rows.Count

            ' Empregado starts at 0 and the query only returns employee numbers from 1 up, so the
            ' first row always enters here. DataHoraAnt and DataAnt are seeded with this row's own
            ' values, so an employee's first punch has a zero gap and satisfies the DataHoraAnt =
            ' DataHora tests further down.
            If Empregado <> TrabVal4.Rows(ContadorPontos).Item("NumeroEmpregado") Then
                HoraMin = #12:00:00 AM#
                HoraInicioFimDia = #12:00:00 AM#
                If IsDBNull(TrabVal4.Rows(ContadorPontos).Item("IniciofimDiaAutomatico")) = False Then
                    IniciofimDiaAutomatico = TrabVal4.Rows(ContadorPontos).Item("IniciofimDiaAutomatico")
                End If

                i = 1
                If ContadorPontos < TrabVal4.Rows.Count Then
                    DataHoraAnt = CDate(TrabVal4.Rows(ContadorPontos).Item("DataHora"))
                    DataAnt = CDate(TrabVal4.Rows(ContadorPontos).Item("Data"))
                End If
                Empregado = TrabVal4.Rows(ContadorPontos).Item("NumeroEmpregado")

            End If

            ' A gap of more than one day in Data clears the count. With DataAnt on day 2 and this
            ' row on day 4, DateDiff is 2 and i becomes 0, so the even-count test below can then
            ' only be met through the DataHora gap.
            If DateDiff(DateInterval.Day, DataAnt, TrabVal4.Rows(ContadorPontos).Item("Data")) > 1 Then i = 0

            ' The boundary for this row is HoraInicioDia if set, else HoraFimDia, else midnight,
            ' which the rest of the loop treats as no boundary. Formatting to HH:mm and assigning
            ' the result to a Date keeps only the time of day.
            If IsDBNull(TrabVal4.Rows(ContadorPontos).Item("HoraInicioDia")) = False Then
                HoraInicioFimDia = Format(TrabVal4.Rows(ContadorPontos).Item("HoraInicioDia"), "HH:mm")
            Else
                If IsDBNull(TrabVal4.Rows(ContadorPontos).Item("HoraFimDia")) = False Then HoraInicioFimDia = Format(TrabVal4.Rows(ContadorPontos).Item("HoraFimDia"), "HH:mm") Else HoraInicioFimDia = #12:00:00 AM#
            End If

            ' When both times are set, the punch's own time picks between them, and the end test
            ' runs last, so it wins. With start 22:00 and end 06:00, a punch at 23:30 gets 22:00,
            ' one at 05:00 gets 06:00, and one at 12:00 matches neither and keeps the start chosen
            ' above.
            If Not (IsDBNull(TrabVal4.Rows(ContadorPontos).Item("HoraInicioDia")) Or IsDBNull(TrabVal4.Rows(ContadorPontos).Item("HoraFimDia"))) Then
                If CDate(Format(TrabVal4.Rows(ContadorPontos).Item("DataHora"), "HH:mm")) >= CDate(Format(TrabVal4.Rows(ContadorPontos).Item("HoraInicioDia"), "HH:mm")) Then
                    HoraInicioFimDia = Format(TrabVal4.Rows(ContadorPontos).Item("HoraInicioDia"), "HH:mm")
                End If
                If CDate(Format(TrabVal4.Rows(ContadorPontos).Item("DataHora"), "HH:mm")) <= CDate(Format(TrabVal4.Rows(ContadorPontos).Item("HoraFimDia"), "HH:mm")) Then
                    HoraInicioFimDia = Format(TrabVal4.Rows(ContadorPontos).Item("HoraFimDia"), "HH:mm")
                End If
            End If


            ' And binds tighter than Or here, so the value is True when an even, non-zero number
            ' of punches preceded this one on its day, or when more than one calendar day
            ' separates it from the previous punch. For the first punch of a new day, i still
            ' holds the previous day's count: a day with two punches makes it True, and a day with
            ' three makes it False.
            If ((i Mod 2 = 0) And (i > 0) Or (DateDiff(DateInterval.Day, DataHoraAnt, TrabVal4.Rows(ContadorPontos).Item("DataHora")) > 1)) Then
                UltimoPontoDiaAntPar = True
            Else
                UltimoPontoDiaAntPar = False
            End If


            ' DateDiff by day counts calendar-day crossings, so 23:50 followed by 00:10 counts as
            ' 1 and marks the 00:10 punch as dtInicio. An employee's first row is compared with
            ' itself and leaves dtInicio as it was.
            If Not (DateDiff(DateInterval.Day, DataHoraAnt, CDate(TrabVal4.Rows(ContadorPontos).Item("DataHora"))) < 1) Then
                dtInicio = CDate(TrabVal4.Rows(ContadorPontos).Item("DataHora"))
            End If

            ' With no boundary on this row, the boundary and automatic flag are borrowed from the
            ' next row when it belongs to the same employee and has one. ContadorPontos is then
            ' stepped back so that the current row is the one processed.
            If (IsDBNull(TrabVal4.Rows(ContadorPontos).Item("HoraInicioDia"))) And (IsDBNull(TrabVal4.Rows(ContadorPontos).Item("HoraFimDia"))) Then
                HoraInicioFimDia = #12:00:00 AM#
                If IsDBNull(TrabVal4.Rows(ContadorPontos).Item("IniciofimDiaAutomatico")) = False Then
                    IniciofimDiaAutomatico = TrabVal4.Rows(ContadorPontos).Item("IniciofimDiaAutomatico")
                End If

                ContadorPontos += 1
                If ContadorPontos < TrabVal4.Rows.Count Then
                    If (Not IsDBNull(TrabVal4.Rows(ContadorPontos).Item("HoraInicioDia")) Or Not IsDBNull(TrabVal4.Rows(ContadorPontos).Item("HoraFimDia"))) And Empregado = TrabVal4.Rows(ContadorPontos).Item("NumeroEmpregado") Then
                        If IsDBNull(TrabVal4.Rows(ContadorPontos).Item("HoraInicioDia")) = False Then
                            HoraInicioFimDia = Format(TrabVal4.Rows(ContadorPontos).Item("HoraInicioDia"), "HH:mm")
                        Else
                            If IsDBNull(TrabVal4.Rows(ContadorPontos).Item("HoraFimDia")) = False Then HoraInicioFimDia = Format(TrabVal4.Rows(ContadorPontos).Item("HoraFimDia"), "HH:mm") Else HoraInicioFimDia = #12:00:00 AM#
                        End If

                        If Not (IsDBNull(TrabVal4.Rows(ContadorPontos).Item("HoraInicioDia")) Or IsDBNull(TrabVal4.Rows(ContadorPontos).Item("HoraFimDia"))) Then
                            If CDate(Format(TrabVal4.Rows(ContadorPontos).Item("DataHora"), "HH:mm")) >= CDate(Format(TrabVal4.Rows(ContadorPontos).Item("HoraInicioDia"), "HH:mm")) Then
                                HoraInicioFimDia = Format(TrabVal4.Rows(ContadorPontos).Item("HoraInicioDia"), "HH:mm")
                            End If
                            If CDate(Format(TrabVal4.Rows(ContadorPontos).Item("DataHora"), "HH:mm")) <= CDate(Format(TrabVal4.Rows(ContadorPontos).Item("HoraFimDia"), "HH:mm")) Then
                                HoraInicioFimDia = Format(TrabVal4.Rows(ContadorPontos).Item("HoraFimDia"), "HH:mm")
                            End If
                        End If
                        If IsDBNull(TrabVal4.Rows(ContadorPontos).Item("IniciofimDiaAutomatico")) = False Then
                            IniciofimDiaAutomatico = TrabVal4.Rows(ContadorPontos).Item("IniciofimDiaAutomatico")
                        End If
                    End If
                End If
                ContadorPontos -= 1

                ' When the borrowed boundary differs from the previous row's, a smaller previous
                ' boundary is kept for punches earlier than its hour. For example, previous 06:00,
                ' borrowed 22:00 and a punch at 03:15 give 06:00. With nothing borrowed, the
                ' boundary stays midnight.
                If Not HoraInicioFimDia = HoraMin Then
                    If HoraMin < HoraInicioFimDia And Hour(TrabVal4.Rows(ContadorPontos).Item("DataHora")) < Hour(HoraMin) Then
                        HoraInicioFimDia = HoraMin
                    End If
                End If
            Else
                ' The times were set but the chosen one is exactly 00:00, which counts as no
                ' boundary, so the same look-ahead to the employee's next row is used.
                If HoraInicioFimDia = #12:00:00 AM# Then
                    ContadorPontos += 1
                    If ContadorPontos < TrabVal4.Rows.Count Then
                        If TrabVal4.Rows(ContadorPontos).Item("NumeroEmpregado") = Empregado Then
                            If IsDBNull(TrabVal4.Rows(ContadorPontos).Item("HoraInicioDia")) = False Then
                                HoraInicioFimDia = Format(TrabVal4.Rows(ContadorPontos).Item("HoraInicioDia"), "HH:mm")
                            Else
                                If IsDBNull(TrabVal4.Rows(ContadorPontos).Item("HoraFimDia")) = False Then HoraInicioFimDia = Format(TrabVal4.Rows(ContadorPontos).Item("HoraFimDia"), "HH:mm") Else HoraInicioFimDia = #12:00:00 AM#
                            End If

                            If Not (IsDBNull(TrabVal4.Rows(ContadorPontos).Item("HoraInicioDia")) Or IsDBNull(TrabVal4.Rows(ContadorPontos).Item("HoraFimDia"))) Then
                                If CDate(Format(TrabVal4.Rows(ContadorPontos).Item("DataHora"), "HH:mm")) >= CDate(Format(TrabVal4.Rows(ContadorPontos).Item("HoraInicioDia"), "HH:mm")) Then
                                    HoraInicioFimDia = Format(TrabVal4.Rows(ContadorPontos).Item("HoraInicioDia"), "HH:mm")
                                End If
                                If CDate(Format(TrabVal4.Rows(ContadorPontos).Item("DataHora"), "HH:mm")) <= CDate(Format(TrabVal4.Rows(ContadorPontos).Item("HoraFimDia"), "HH:mm")) Then
                                    HoraInicioFimDia = Format(TrabVal4.Rows(ContadorPontos).Item("HoraFimDia"), "HH:mm")
                                End If
                            End If
                            If IsDBNull(TrabVal4.Rows(ContadorPontos).Item("IniciofimDiaAutomatico")) = False Then
                                IniciofimDiaAutomatico = TrabVal4.Rows(ContadorPontos).Item("IniciofimDiaAutomatico")
                            End If
                        End If
                    End If
                    ContadorPontos -= 1
                End If
            End If

            ' DataActual starts as the stored Data. AlterarData changes it through ByRef when it
            ' moves the punch, and the day counting below compares the new value.
            DataActual = CDate(TrabVal4.Rows(ContadorPontos).Item("Data"))

            ' A row is considered only if it is unregistered and either has a boundary or is filed
            ' at least one day before its own calendar date.
            If (HoraInicioFimDia > #12:00:00 AM# Or DateDiff(DateInterval.Day, CDate(TrabVal4.Rows(ContadorPontos).Item("Data")), CDate(TrabVal4.Rows(ContadorPontos).Item("DataHora"))) >= 1) And IsDBNull(TrabVal4.Rows(ContadorPontos).Item("RegistadoPor")) Then
                ' This is the punch's time of day, which the rules compare with the boundary and
                ' the frontier.
                DataHoraPonto = CDate(Format(TrabVal4.Rows(ContadorPontos).Item("DataHora"), "HH:mm"))
                ' This branch is taken when the boundary's minute is 1 or a two-digit minute
                ' ending in 1 (Str gives " 1", " 21" and so on), or when IniciofimDiaAutomatico is
                ' set. A boundary of 06:01 or 06:21 qualifies; 06:10 gives " 10" and goes to the
                ' fixed-boundary rules.
                If Mid(Str(Minute(HoraInicioFimDia)), 3, 1) = "1" Or " 1" = Str(Minute(HoraInicioFimDia)) Or IniciofimDiaAutomatico Then
                    ' With blnCorrecao set, the rules below are tried in turn, and each match
                    ' sends the punch through AlterarData.
                    If blnCorrecao Then
                        ' The punch stays on its own calendar date when its hour is past 4 and
                        ' either the hour difference taken from this punch to DataHoraAnt exceeds
                        ' 12 or this is the employee's first row.
                        If (((DateDiff(DateInterval.Hour, CDate(TrabVal4.Rows(ContadorPontos).Item("DataHora")), DataHoraAnt) > 12) Or (DataHoraAnt = TrabVal4.Rows(ContadorPontos).Item("DataHora"))) And (Hour(CDate(TrabVal4.Rows(ContadorPontos).Item("DataHora"))) > 4)) And IsDBNull(TrabVal4.Rows(ContadorPontos).Item("RegistadoPor")) Then

                            AlterarData(TrabVal4.Rows(ContadorPontos).Item("NumeroEmpregado"), TrabVal4.Rows(ContadorPontos).Item("DataHora"), DataActual, 0)
                        Else
                            ' A punch before the boundary hour that is not the first punch after a
                            ' day change, following a day that closed on an even count, stays on
                            ' its own calendar date.
                            If (Hour(CDate(TrabVal4.Rows(ContadorPontos).Item("DataHora"))) < Hour(HoraInicioFimDia)) And (dtInicio <> CDate(TrabVal4.Rows(ContadorPontos).Item("DataHora"))) And UltimoPontoDiaAntPar = True And IsDBNull(TrabVal4.Rows(ContadorPontos).Item("RegistadoPor")) Then
                                AlterarData(TrabVal4.Rows(ContadorPontos).Item("NumeroEmpregado"), TrabVal4.Rows(ContadorPontos).Item("DataHora"), DataActual, 0)
                            Else
                                ' Any other punch before the boundary hour moves to the previous
                                ' day with status 1, unless it is the first punch after a day
                                ' change, the previous day was even and its hour is 4 or later.
                                ' With boundary 06:01, a punch at 02:30 after a three-punch day is
                                ' moved back. Any remaining punch is put on its own date.
                                If (Hour(CDate(TrabVal4.Rows(ContadorPontos).Item("DataHora"))) < Hour(HoraInicioFimDia)) And (dtInicio <> CDate(TrabVal4.Rows(ContadorPontos).Item("DataHora")) Or UltimoPontoDiaAntPar = False Or (UltimoPontoDiaAntPar And dtInicio = CDate(TrabVal4.Rows(ContadorPontos).Item("DataHora")) And Hour(CDate(TrabVal4.Rows(ContadorPontos).Item("DataHora"))) < 4)) And IsDBNull(TrabVal4.Rows(ContadorPontos).Item("RegistadoPor")) Then
                                    AlterarData(TrabVal4.Rows(ContadorPontos).Item("NumeroEmpregado"), TrabVal4.Rows(ContadorPontos).Item("DataHora"), DataActual, -1)
                                Else
                                    If IsDBNull(TrabVal4.Rows(ContadorPontos).Item("RegistadoPor")) Then
                                        AlterarData(TrabVal4.Rows(ContadorPontos).Item("NumeroEmpregado"), TrabVal4.Rows(ContadorPontos).Item("DataHora"), DataActual, 0)
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' Otherwise HoraInicioFimDiaLivre decides, with dDias carrying each day's
                        ' first punch between calls. The outer test already requires a null
                        ' RegistadoPor, so -1 is what is passed here.
                        HoraInicioFimDiaLivre(TrabVal4.Rows(ContadorPontos).Item("NumeroEmpregado"), CDate(TrabVal4.Rows(ContadorPontos).Item("Data")), CDate(TrabVal4.Rows(ContadorPontos).Item("DataHora")), TrabVal4.Rows(ContadorPontos).Item("Manual"), IIf(IsDBNull(TrabVal4.Rows(ContadorPontos).Item("RegistadoPor")) = True, -1, TrabVal4.Rows(ContadorPontos).Item("RegistadoPor")), HoraInicioFimDia, DataHoraPonto, DataActual, DataAnt, DataHoraAnt, UltimoPontoDiaAntPar, dDias, dtFronteiraInicioFimDia)
                        ' DiaInicio of the schedule's type-1 period is read only when the schedule
                        ' differs from the previous row's, since Horario is updated later in the
                        ' iteration. A missing value gives the default 2, which makes the flag
                        ' False.
                        If Not (Horario = TrabVal4.Rows(ContadorPontos).Item("Horario")) Then
                            blnDiaInicioHorario = CBool(FuncoesWeb.LerCampoTabela("HorariosPeriodos", "DiaInicio", "TipoPeriodo=1 And Horario=" & TrabVal4.Rows(ContadorPontos).Item("Horario"), 2) = 0)
                        End If
                    End If
                Else
                    ' For a fixed boundary before the frontier (morning), a punch at or before it
                    ' but after the HoraInicioDia stored at the last day change moves to the
                    ' previous day. With frontier 12:00, boundary 06:00 and stored start 00:00, a
                    ' punch at 05:30 is moved back.
                    If HoraInicioFimDia > #12:00:00 AM# And HoraInicioFimDia < dtFronteiraInicioFimDia And DataHoraPonto <= HoraInicioFimDia And IsDBNull(TrabVal4.Rows(ContadorPontos).Item("RegistadoPor")) And DataHoraPonto > HoraInicioDia Then
                        AlterarData(TrabVal4.Rows(ContadorPontos).Item("NumeroEmpregado"), TrabVal4.Rows(ContadorPontos).Item("DataHora"), DataActual, -1)
                    Else
                        ' For a fixed boundary at or after the frontier (evening), a punch at or
                        ' after it, following a day that closed on an even count, moves to the
                        ' next day with status 2. With boundary 22:00, a punch at 22:30 is filed
                        ' on the next day.
                        If HoraInicioFimDia > #12:00:00 AM# And HoraInicioFimDia >= dtFronteiraInicioFimDia And DataHoraPonto >= HoraInicioFimDia And IsDBNull(TrabVal4.Rows(ContadorPontos).Item("RegistadoPor")) And UltimoPontoDiaAntPar Then
                            AlterarData(TrabVal4.Rows(ContadorPontos).Item("NumeroEmpregado"), TrabVal4.Rows(ContadorPontos).Item("DataHora"), DataActual, 1)
                        Else
                            ' Otherwise the punch goes back to its calendar date when the
                            ' day-of-month of DataHora and Data differ. Only day numbers are
                            ' compared, so DataHora on the 1st with Data on the 31st gives 1 < 31
                            ' and is caught by the second test.
                            If DatePart(DateInterval.Day, CDate(TrabVal4.Rows(ContadorPontos).Item("DataHora"))) > DatePart(DateInterval.Day, CDate(TrabVal4.Rows(ContadorPontos).Item("Data"))) And IsDBNull(TrabVal4.Rows(ContadorPontos).Item("RegistadoPor")) Then
                                AlterarData(TrabVal4.Rows(ContadorPontos).Item("NumeroEmpregado"), TrabVal4.Rows(ContadorPontos).Item("DataHora"), DataActual, 0)
                            Else
                                If DatePart(DateInterval.Day, CDate(TrabVal4.Rows(ContadorPontos).Item("DataHora"))) < DatePart(DateInterval.Day, CDate(TrabVal4.Rows(ContadorPontos).Item("Data"))) And IsDBNull(TrabVal4.Rows(ContadorPontos).Item("RegistadoPor")) Then
                                    AlterarData(TrabVal4.Rows(ContadorPontos).Item("NumeroEmpregado"), TrabVal4.Rows(ContadorPontos).Item("DataHora"), DataActual, 0)
                                End If
                            End If
                        End If

                    End If
                End If
            End If

            ' A new punch on the same day (possibly just changed) adds to the count. A new day, or
            ' a DataHora equal to the previous one, restarts the count at 1 and reloads the day's
            ' start and end times. A boundary matching neither of those came from a look-ahead or
            ' is none, so it is cleared together with the automatic flag.
            If TrabVal4.Rows(ContadorPontos).Item("DataHora") <> DataHoraAnt And Format(DataActual, "yyyy-MM-dd") = Format(DataAnt, "yyyy-MM-dd") Then
                i += 1
            Else
                i = 1
                If IsDBNull(TrabVal4.Rows(ContadorPontos).Item("HoraInicioDia")) = False Then HoraInicioDia = Format(TrabVal4.Rows(ContadorPontos).Item("HoraInicioDia"), "HH:mm") Else HoraInicioDia = #12:00:00 AM#
                If IsDBNull(TrabVal4.Rows(ContadorPontos).Item("HoraFimDia")) = False Then HoraFimDia = Format(TrabVal4.Rows(ContadorPontos).Item("HoraFimDia"), "HH:mm") Else HoraFimDia = #12:00:00 AM#
                If Not HoraInicioFimDia = HoraInicioDia And Not HoraInicioFimDia = HoraFimDia Then
                    HoraInicioFimDia = #12:00:00 AM#
                    IniciofimDiaAutomatico = False
                End If
            End If

            ' The previous-row state for the next iteration uses the values after any move.
            DataHoraAnt = CDate(TrabVal4.Rows(ContadorPontos).Item("DataHora"))
            DataAnt = DataActual

            If IsDBNull(TrabVal4.Rows(ContadorPontos).Item("Horario")) = False Then Horario = TrabVal4.Rows(ContadorPontos).Item("Horario")

            ' HoraMin keeps this row's boundary for the comparison in the no-boundary branch.
            HoraMin = HoraInicioFimDia
            ContadorPontos += 1
            ValorDaIndexPonto += 1
        End While

        ' This resets Processar to 0 for every employee, not only those flagged at 66. It runs
        ' only when this routine set the flag; after an error the handler does the same.
        If EliminarDiasProc = True Then DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("UPDATE Pessoal SET Pessoal.Processar = 0")

        'Retorna as horas de trabalho, intervalo, início e fim do dia, renumera os dias em que não houve início/fim do dia
        strFiltro = "qryPontoRegistosDia.NumeroEmpregado >= " & EmpregadoIni & " And qryPontoRegistosDia.NumeroEmpregado <= " & EmpregadoFim
        ' Day totals are rebuilt once the moves are written, and only for the requested
        ' range without the extra days.
        Processamento.DiasProcEmpregadoRegistosDia(strFiltro, DataIni, DataFim, lngEvento, strEventos)

        ' TimeSerial normalises the seconds into a time, so 125 seconds becomes 00:02:05.
        FuncoesWeb.RegistaAccao("WelnoLia, Fim Verificação Início/fim do Dia,  duração = " & TimeSerial(0, 0, DateDiff(DateInterval.Second, time, Now())))

        TrabVal4.Clear()

        Exit Sub

' Errors go to ErrosWS.txt when MsgOk is 0 and to a message box otherwise. The Processar flag
' set here is then cleared and the day totals are rebuilt.
Erro_VerHoraInicioFimDia:

        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " VerHoraInicioFimDia() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        ' Resume clears the error state before the cleanup steps run.
        Resume Fim_VerHoraInicioFimDia

Fim_VerHoraInicioFimDia:
        ' From here errors are ignored, so a failure during cleanup cannot jump back into the
        ' handler.
        On Error Resume Next
        If EliminarDiasProc = True Then DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("UPDATE Pessoal SET Pessoal.Processar = 0")
        Processamento.DiasProcEmpregadoRegistosDia("qryPontoRegistosDia.NumeroEmpregado >= " & EmpregadoIni & " And qryPontoRegistosDia.NumeroEmpregado <= " & EmpregadoFim, DataIni, DataFim, lngEvento, strEventos)

    End Sub

    ''' <summary>
    ''' Finds one punch by employee and exact DataHora (to the second), moves it to its own calendar
    ''' date plus intDia days, and sets StatusEntradaSaida to 1 for -1, 2 for +1 and 0 otherwise.
    ''' The offset is taken from DataHora, not from the stored Data: a punch at 02:10 on day 10 with
    ''' intDia -1 gets Data day 9 whatever it had before. DataActual changes through ByRef only when
    ''' the punch is found.
    ''' </summary>
    Public Sub AlterarData(ByVal lngNumeroEmpregado As Long, ByVal dtDatahora As Date, ByRef DataActual As Date, ByVal intDia As Integer)

        On Error GoTo Erro_AlterarData

        Dim strSQLTrab As String
        Dim TrabVal As New DataTable
        Dim TrabVal2 As New DataTable
        Dim strSimboloData As String
        Dim intStatusEntradaSaida As Integer

        If BaseSqlCronos <> "" Then strSimboloData = "'" Else strSimboloData = "#"

        strSQLTrab = "SELECT NumeroEmpregado, Data, DataHora, StatusEntradaSaida FROM Ponto " & _
        "WHERE NumeroEmpregado = " & lngNumeroEmpregado & _
        " And DataHora = " & strSimboloData & Format(dtDatahora, "yyyy-MM-dd HH:mm:ss") & strSimboloData

        TrabVal = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSQLTrab)

        If TrabVal.Rows.Count <> 0 Then
            ' Formatting to yyyy-MM-dd and converting back drops the time, so DataActual holds a
            ' pure date.
            DataActual = CDate(Format(DateAdd(DateInterval.Day, intDia, dtDatahora), "yyyy-MM-dd"))
            If intDia = -1 Then
                intStatusEntradaSaida = 1
            ElseIf intDia = 1 Then
                intStatusEntradaSaida = 2
            Else
                intStatusEntradaSaida = 0
            End If


            ' The UPDATE matches on employee and DataHora, so every row sharing that time is
            ' changed. It runs through FastExecReader.
            strSQLTrab = "Update Ponto Set Data=" & strSimboloData & Format(DateAdd(DateInterval.Day, intDia, dtDatahora), "yyyy-MM-dd") & strSimboloData & ", StatusEntradaSaida=" & intStatusEntradaSaida & " WHERE NumeroEmpregado = " & Str(lngNumeroEmpregado) & " And DataHora = " & strSimboloData & Format(dtDatahora, "yyyy-MM-dd HH:mm:ss") & strSimboloData
            TrabVal2 = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSQLTrab)

        Else
            GoTo Fim_AlterarData
        End If


Fim_AlterarData:

        Exit Sub

Erro_AlterarData:

        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " AlterarData() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Resume Fim_AlterarData

    End Sub

    ''' <summary>
    ''' Placement rules for free or automatic boundaries, called once per punch in time order.
    ''' PrimeiroPontoDiaProcessamento is the caller's 2x2 dDias array: (0,0) holds the day last
    ''' recorded and (0,1) the first punch seen for it, and both start at zero. The rules are tried
    ''' in order and the first match calls AlterarData. Every rule requires lngRegistadoPor = -1.
    ''' </summary>
    Public Sub HoraInicioFimDiaLivre(ByVal lngNumeroEmpregado As Long, ByVal dtData As Date, ByVal dtDataHora As Date, ByVal intManual As Integer, ByVal lngRegistadoPor As Long, ByVal HoraInicioFimDia As Date, ByVal dtHoraPonto As Date, ByRef DataActual As Date, _
                                    ByVal DataAnt As Date, ByVal DataHoraAnt As Date, ByVal UltimoPontoDiaAntPar As Boolean, ByRef PrimeiroPontoDiaProcessamento As Object, ByVal dtFronteiraInicioFimDia As Date)

        On Error GoTo Erro_AlterarData

        Dim blnEntrada As Boolean
        Dim dtEntradaAnt As Date
        Dim blnUltimaEntrada As Boolean
        Dim dtPrimeiraEntrada As Date

        ' This is DateTimeDif of the recorded first punch and DataHoraAnt, kept as HH:mm, and it
        ' stays zero until a first punch is recorded. The move-back rule only fires while this
        ' value is before 16:00.
        If PrimeiroPontoDiaProcessamento(0, 1) > #12:00:00 AM# Then
            dtEntradaAnt = CDate(Format(FuncoesWeb.DateTimeDif(PrimeiroPontoDiaProcessamento(0, 1), DataHoraAnt), "HH:mm"))
        Else
            dtEntradaAnt = #12:00:00 AM#
        End If

        ' Same calculation for the current punch. It stays at zero when nothing is recorded, which
        ' makes blnUltimaEntrada False.
        If PrimeiroPontoDiaProcessamento(0, 1) <> #12:00:00 AM# Then
            dtPrimeiraEntrada = CDate(Format(FuncoesWeb.DateTimeDif(PrimeiroPontoDiaProcessamento(0, 1), dtDataHora), "HH:mm"))
        End If

        ' A punch counts as an entry when both the punch time and the boundary lie after the
        ' frontier. With frontier 12:00 and boundary 22:01, a punch at 21:00 gives True; a
        ' boundary of 06:01 gives False whatever the punch time.
        blnEntrada = ((dtHoraPonto >= dtFronteiraInicioFimDia) And (HoraInicioFimDia > dtFronteiraInicioFimDia))

        'Verifica se a entrada anterior é a última entrada do dia anterior
        blnUltimaEntrada = Not blnEntrada And dtPrimeiraEntrada > #12:00:00 AM# And dtHoraPonto >= dtFronteiraInicioFimDia And UltimoPontoDiaAntPar
        ' blnUltimaEntrada holds for a non-entry punch after the frontier, following a day that
        ' closed even, when a first punch is recorded. If that recorded punch also has the same
        ' day-of-month, blnEntrada is re-evaluated on the punch time alone, without the boundary
        ' condition.
        If blnUltimaEntrada And DatePart(DateInterval.Day, PrimeiroPontoDiaProcessamento(0, 1)) = DatePart(DateInterval.Day, dtDataHora) Then
            blnEntrada = (dtHoraPonto >= dtFronteiraInicioFimDia)
        End If

        'Verificar se o primeiro ponto é a entrada do dia
        If ((blnEntrada And dtPrimeiraEntrada < #12:00:00 PM#) And (((HoraInicioFimDia > #12:00:00 AM#) And (dtHoraPonto > #8:00:00 PM#) And (UltimoPontoDiaAntPar Or (DataHoraAnt = dtDataHora))) And (UltimoPontoDiaAntPar And ((DateDiff("h", DataHoraAnt, dtDataHora) >= Hour(HoraInicioFimDia))) Or UltimoPontoDiaAntPar = False Or (DataHoraAnt = dtDataHora And (intManual = 0 Or intManual = -5))))) And lngRegistadoPor = -1 Then
            ' The punch moves to the next day when three groups of conditions all hold. First, it
            ' counts as an entry and the recorded difference is before 12:00. Second, a boundary
            ' is set, the punch is after 20:00, and the previous day closed even or this is the
            ' employee's first row. Third, the hours since the previous punch reach the boundary's
            ' hour, or the previous day closed odd, or it is the first row with Manual 0 or -5.
            ' For example, an employee's first punch at 23:10 with boundary 22:01 and frontier
            ' 12:00 moves forward on the first call.
            AlterarData(lngNumeroEmpregado, dtDataHora, DataActual, 1)
        Else
            ' The punch also moves forward when it counts as an entry, the previous day closed
            ' even, the punch is at or after a boundary lying after the frontier, and more than 6
            ' hour crossings separate it from the previous punch.
            If ((blnEntrada And UltimoPontoDiaAntPar And (dtHoraPonto >= HoraInicioFimDia)) And (HoraInicioFimDia > dtFronteiraInicioFimDia Or (dtPrimeiraEntrada > #2:00:00 PM# And UltimoPontoDiaAntPar = False))) And DateDiff("h", DataHoraAnt, dtDataHora) > 6 And lngRegistadoPor = -1 Then
                AlterarData(lngNumeroEmpregado, dtDataHora, DataActual, 1)
            Else
                ' For a morning boundary (before the frontier), the punch moves back a day when
                ' all of these hold: DataAnt is the day before it by day-of-month, it is at or
                ' before the boundary, the previous day closed odd or the previous punch is under
                ' 6 hours back, Manual is 0 or -5, and the recorded difference to the previous
                ' punch is before 16:00.
                If ((HoraInicioFimDia > #12:00:00 AM#) And (HoraInicioFimDia < dtFronteiraInicioFimDia) And (DatePart(DateInterval.Day, (DateAdd(DateInterval.Day, -1, dtDataHora))) = DatePart(DateInterval.Day, DataAnt)) And (dtHoraPonto <= HoraInicioFimDia) And ((UltimoPontoDiaAntPar = False) Or (DateDiff("h", DataHoraAnt, dtDataHora) < 6)) And (intManual = 0 Or intManual = -5) And dtEntradaAnt < #4:00:00 PM#) And lngRegistadoPor = -1 Then
                    AlterarData(lngNumeroEmpregado, dtDataHora, DataActual, -1)
                Else
                    ' A punch filed under a different day-of-month than its DataHora goes back to
                    ' its calendar date. When it is filed under a later day number, this also
                    ' needs an odd previous day and a row that is not the employee's first.
                    If (DatePart(DateInterval.Day, dtDataHora) > DatePart(DateInterval.Day, dtData) And (intManual = 0 Or intManual = -5)) And lngRegistadoPor = -1 Then
                        AlterarData(lngNumeroEmpregado, dtDataHora, DataActual, 0)
                    Else
                        If (DatePart(DateInterval.Day, dtDataHora) < DatePart(DateInterval.Day, dtData) And (intManual = 0 Or intManual = -5) And (DataHoraAnt <> dtDataHora) And UltimoPontoDiaAntPar = False) And lngRegistadoPor = -1 Then
                            AlterarData(lngNumeroEmpregado, dtDataHora, DataActual, 0)
                        Else
                            ' The last rules look only at hours. A boundary at 04:xx or earlier
                            ' pushes a 23:xx punch to the next day. A boundary at 22:xx or later
                            ' pulls a 00:xx punch back a day when the previous day closed odd.
                            ' Both need Manual 0 or -5 and skip the employee's first row.
                            If (Hour(HoraInicioFimDia) <= 4) Then
                                If (Hour(dtDataHora) = 23 And (intManual = 0 Or intManual = -5) And (DataHoraAnt <> dtDataHora)) And lngRegistadoPor = -1 Then AlterarData(lngNumeroEmpregado, dtDataHora, DataActual, 1)
                            Else
                                If Hour(HoraInicioFimDia) >= 22 And lngRegistadoPor = -1 Then
                                    If (Hour(dtDataHora) = 0 And (intManual = 0 Or intManual = -5) And (DataHoraAnt <> dtDataHora) And UltimoPontoDiaAntPar = False) Then AlterarData(lngNumeroEmpregado, dtDataHora, DataActual, -1)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' When DataActual, possibly just changed by AlterarData, differs from the stored day, that
        ' day is recorded with this punch as its first. Only row 0 of the array is used.
        If PrimeiroPontoDiaProcessamento(0, 0) <> DataActual Then
            PrimeiroPontoDiaProcessamento(0, 0) = DataActual
            PrimeiroPontoDiaProcessamento(0, 1) = dtDataHora
        End If

Fim_AlterarData:

        Exit Sub

Erro_AlterarData:

        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " HoraInicioFimDiaLivre() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Resume Fim_AlterarData

    End Sub

    ''' <summary>
    ''' Works on non-cancelled punches with StatusEntradaSaida at most 1, grouped by employee and
    ''' Data. The first punch of each group supplies a candidate date: its DataHoraHorario date, if
    ''' that differs from Data and is not in the 23:00 hour. Each punch in the group is rewritten
    ''' only when that date is exactly one day before Data. A group on day 11 whose first
    ''' DataHoraHorario is day 10 at 22:00 moves to day 10; at 23:40 it stays; on day 9 it is two
    ''' days back and changes nothing.
    ''' </summary>
    Public Sub AlterarDataPonto(ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, ByVal DataIni As Date, ByVal DataFim As Date)

        'Esta função retira um dia a pontos registados durante a madrugada

        On Error GoTo Erro_AlterarDataPonto

        Dim dtData As Date
        Dim NumeroEmpregado As Long
        Dim dtDataAnt As Date
        Dim strSql As String
        Dim TrabVal As New DataTable
        Dim TrabVal2 As New DataTable
        Dim i As Integer
        Dim strSimboloData As String

        If BaseSqlCronos <> "" Then strSimboloData = "'" Else strSimboloData = "#"

        strSql = "SELECT * FROM Ponto WHERE Ponto.Anulado=0 and Ponto.StatusEntradaSaida<=1 And Ponto.NumeroEmpregado >= " & Str(EmpregadoIni) & " And Ponto.NumeroEmpregado <= " & EmpregadoFim & " And Ponto.Data >= " & strSimboloData & Format(DataIni, "yyyy-MM-dd") & strSimboloData & " And Ponto.Data <= " & strSimboloData & Format(DataFim, "yyyy-MM-dd") & strSimboloData & " ORDER BY Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHora"

        TrabVal = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)

        i = 0
        While i < TrabVal.Rows.Count
            ' dtDataAnt and NumeroEmpregado hold the previous row's original Data and employee, so
            ' a new group starts on a change of either.
            If dtDataAnt <> TrabVal.Rows(i).Item("Data") Or NumeroEmpregado <> TrabVal.Rows(i).Item("NumeroEmpregado") Then
                dtData = TrabVal.Rows(i).Item("Data")
                If TrabVal.Rows(i).Item("Data") <> Format((TrabVal.Rows(i).Item("DataHoraHorario")), "yyyy-MM-dd") And Not Hour(TrabVal.Rows(i).Item("DataHoraHorario")) = 23 Then
                    dtData = Format((TrabVal.Rows(i).Item("DataHoraHorario")), "yyyy-MM-dd")
                End If
            End If
            NumeroEmpregado = TrabVal.Rows(i).Item("NumeroEmpregado")
            dtDataAnt = TrabVal.Rows(i).Item("Data")

            If CDate(dtData) = DateAdd(DateInterval.Day, -1, CDate(TrabVal.Rows(i).Item("Data"))) Then
                strSql = "Update Ponto Set Data=" & strSimboloData & Format(dtData, "yyyy-MM-dd") & strSimboloData & " Where NumeroEmpregado=" & NumeroEmpregado & " And DataHora=" & strSimboloData & Format(TrabVal.Rows(i).Item("DataHora"), "yyyy-MM-dd HH:mm:ss") & strSimboloData
                TrabVal2 = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)
            End If
Proximo_AlterarDataPonto:
            i = i + 1
        End While

        TrabVal.Clear()

Fim_AlterarDataPonto:

        Exit Sub

' Errors resume at the next row, so one failing row does not stop the loop. Errors go to
' ErrosWS.txt when MsgOk is 0.
Erro_AlterarDataPonto:

        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " AlterarDataPonto() " & Err.Description)
        Else
            MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If
        Resume Proximo_AlterarDataPonto

    End Sub

    ''' <summary>
    ''' The period runs from the event's last collection date, or the configured DataUltimaRecolha
    ''' with an end of now, minus one day. The employees come from Pessoal.Processar. On success the
    ''' end of the period is stored as the new DataUltimaRecolha. The result is
    ''' InserirPontoPrevisto's; it is False when no schedule has InserirPontoPrevisto set, when no
    ''' eligible employee is found, or when an error occurs before that call.
    ''' </summary>
    Public Function PontoPrevisto(ByVal lngEvento As Long) As Boolean

        On Error GoTo ProcessamentoExtrasObras_ERRO
        Dim strSQL As String
        Dim tabela As New DataTable
        Dim dtData As Date
        Dim strDescricao As String
        Dim strSimboloData As String
        Dim EmpregadoIni As Long
        Dim EmpregadoFim As Long
        Dim dtUltimaRecolha As Date
        Dim strEventos As String


        PontoPrevisto = False
        If BaseSqlCronos <> "" Then strSimboloData = "'" Else strSimboloData = "#"

        ' The shared strModulo is filled from configuration before anything else.
        strModulo = FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "Aplicacao", "Codigo=1", "Cronos")

        'Determinar Empregado com número mais baixo e mais alto que tenham o campo Processar <> 0
        tabela = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT Pessoal.NumeroEmpregado From Pessoal Where Pessoal.Processar<>0 Order By Pessoal.NumeroEmpregado")

        ' These are the lowest and highest flagged employee numbers. Both stay 0 when none is
        ' flagged, which the branch below treats as no range.
        If tabela.Rows.Count <> 0 Then
            EmpregadoIni = tabela.Rows(0)("NumeroEmpregado")
            EmpregadoFim = tabela.Rows(tabela.Rows.Count - 1)("NumeroEmpregado")
        End If

        Funcoes.LersisEventosDatas(lngEvento, dtUltimaRecolha, dtData)

        ' A zero date from the event lookup falls back to the configured DataUltimaRecolha, and
        ' the period then ends now.
        If dtUltimaRecolha = #12:00:00 AM# Then
            dtUltimaRecolha = FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "DataUltimaRecolha", "Codigo=1", "0:00")
            dtData = Now()
        End If

        ' After a gap of more than 30 days, the start becomes the latest Data of a punch with
        ' Funcao -2 in the range, if there is one. Appending "" turns an empty result into an
        ' empty string, in which case the date is kept.
        If DateDiff(DateInterval.Day, dtUltimaRecolha, dtData) > 30 Then
            strSQL = "Select Max(Ponto.Data) From Ponto Where Ponto.Funcao=-2 And Ponto.NumeroEmpregado>=" & EmpregadoIni & " And Ponto.NumeroEmpregado<=" & EmpregadoFim
            strDescricao = DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(strSQL) & ""
            If Not strDescricao = "" Then
                dtUltimaRecolha = CDate(strDescricao)
            End If
        End If

        ' This gives one day of overlap with the previous run.
        dtUltimaRecolha = DateAdd(DateInterval.Day, -1, dtUltimaRecolha)

        ' With no flagged employee and an active event, the event's non-dismissed employees are
        ' flagged and the range stays 0, which InserirPontoPrevisto reads as no employee filter.
        ' Without an event, the range comes from flagged employees numbered from 1 who were not
        ' dismissed before the start; with none, the function returns False.
        If EmpregadoIni = 0 Then
            strEventos = Funcoes.LersisEventosPessoal(lngEvento)

            If lngEvento <> 0 And Val(strEventos) <> 0 Then
                DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("UPDATE Pessoal SET Pessoal.Processar = -1 Where Pessoal.Demissao Is Null And Pessoal.NumeroEmpregado In (" & strEventos & ")")
            Else
                'Recolher registos apenas dos empregados com processar=-1
                tabela = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT Pessoal.NumeroEmpregado From Pessoal Where Pessoal.NumeroEmpregado >= 1 And Pessoal.Processar<>0 And (Pessoal.Demissao Is Null Or Pessoal.Demissao > " & strSimboloData & Format(dtUltimaRecolha, "yyyy-MM-dd") & strSimboloData & ") Order By Pessoal.NumeroEmpregado")
                If tabela.Rows.Count = 0 Then
                    Exit Function
                Else
                    EmpregadoIni = tabela.Rows(0)("NumeroEmpregado")
                    EmpregadoFim = tabela.Rows(tabela.Rows.Count - 1)("NumeroEmpregado")
                    tabela.Clear()
                End If

            End If
        End If
        tabela.Clear()
        ' Work continues only when some schedule has InserirPontoPrevisto set, with 0 passed as
        ' the default. The day table is built through the SQL variant when BaseSqlCronos is set
        ' and Horario1 exists, and through the other variant otherwise.
        If FuncoesWeb.LerCampoTabela("Horarios", "InserirPontoPrevisto", "InserirPontoPrevisto<>0", 0) <> 0 Then

            If Not BaseSqlCronos = "" And Funcoes.TemCampo("DiasProcEmpregado", "Horario1") Then
                Processamento.DiasProcessamentoEmpregadoSql(0, 0, dtUltimaRecolha, dtData, True, 0, 0, 0)
            Else
                Processamento.DiasProcessamentoEmpregado(0, 0, dtUltimaRecolha, dtData, True, 0, 0, 0)
            End If

            Dim dtLimiteInferiorTempoExtra As Date = FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "LimiteInferiorTempoExtra", "Codigo=1", "0:00")

            ' Random times are requested, and because ProgramacaoAutomatica is True, only
            ' schedules coded 1 to 4 are used.
            PontoPrevisto = InserirPontoPrevisto(EmpregadoIni, EmpregadoFim, dtUltimaRecolha, dtData, True, True)

            If PontoPrevisto = True Then
                ' The stored value keeps hours and minutes; on the next run, when the event gives
                ' no date, the fallback above reads it and subtracts the overlap day.
                FuncoesWeb.AlteraCampoTabela("SisConfiguracaoGeral", "DataUltimaRecolha", strSimboloData & Format(dtData, "yyyy-MM-dd HH:mm") & strSimboloData, "Codigo=1")
            End If

        End If

Fim_ProcessamentoExtrasObras:
        Exit Function

ProcessamentoExtrasObras_ERRO:

        ' There is no Resume, so the function returns whatever PontoPrevisto held when the error
        ' occurred, which is False unless InserirPontoPrevisto had already returned True.
        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " ProcessamentoExtrasObras() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

    End Function

    ''' <summary>
    ''' Inserts entry and exit punches through InserirNovoPonto for schedule periods of
    ''' DiasProcEmpregado days from DataInicio to DataFim, passing -2 as the last argument, the
    ''' value the deletes here test Funcao against. Periods come from the HorarioDiaTrabalho,
    ''' Horario2 and Horario3 columns, limited to allowed InserirPontoPrevisto codes and to period
    ''' types with TipoHoras 0. Days on or after dismissal get nothing. Returns True when the loop
    ''' finishes and False on error.
    ''' </summary>
    Public Function InserirPontoPrevisto(ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, ByVal DataInicio As Date, ByVal DataFim As Date, ByVal pontoAleatorio As Boolean, ByVal ProgramacaoAutomatica As Boolean) As Boolean

        On Error GoTo InserirPontoPrevisto_ERRO

        Dim TrabDados As New DataTable
        Dim dtHoraInicio As Date
        Dim dtHoraFim As Date
        Dim dtIniAux As Date
        Dim dtFimAux As Date
        Dim dtIniAux2 As Date
        Dim dtFimAux2 As Date
        Dim dtIniAux3 As Date
        Dim dtFimAux3 As Date
        Dim strSimboloData As String
        Dim strSQL As String
        Dim strSQL2 As String
        Dim strSQLHoras2 As String
        Dim dtInsertInic As Date
        Dim dtInsertFim As Date
        Dim intCont As Integer
        Dim lngNumLinhas As Long
        Dim lngNumEmpregado As Long
        Dim lngResult As Long
        Dim intPontoPrevisto As Integer
        Dim strHorariosAutomaticos As String
        Dim dtFronteiraInicioFimDia As Date
        Dim i As Integer
        Dim strascPT As String = ""
        Dim ValorCalc As Integer
        Dim dtHoraFimPesquisaAnt As Date
        Dim strSqlHoras As String
        Dim intPerfilAcesso As Integer
        Dim NumeroEmpregado As Long
        Dim lngData As Date
        Dim dtDemissao As Date
        Dim dtToleranciaPontoPrevisto As Date

        InserirPontoPrevisto = False

        ' ProgramacaoAutomatica limits schedules to codes 1 to 4; without it, code 12 is also
        ' accepted.
        strHorariosAutomaticos = IIf(ProgramacaoAutomatica, "1,2,3,4", "1,2,3,4,12")

        If BaseSqlCronos <> "" Then strSimboloData = "'" Else strSimboloData = "#"

        dtFronteiraInicioFimDia = FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "FronteiraInicioFimDia", "Codigo=1", "#12:00:00 PM#")

        ' Builds a comma list of period types with TipoHoras 0, used in the IN filter of all three
        ' queries.
        TrabDados = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Select HorariosTiposPeriodos.TipoPeriodo From HorariosTiposPeriodos Where HorariosTiposPeriodos.TipoHoras=0")

        For i = 0 To TrabDados.Rows.Count - 1
            strascPT = strascPT & IIf(Not strascPT = "", ",", "") & TrabDados.Rows(i).Item("TipoPeriodo")
        Next

        TrabDados.Clear()

        ' Turns each period into absolute times: the day offset (DiaInicio or DiaFim) is added to
        ' the day, then the hour and minute of HoraInicio or HoraFim. Day 10 with DiaInicio 1 and
        ' HoraInicio 06:30 gives day 11 at 06:30, and a DiaFim of 1 lets a night period end on the
        ' following day.
        strSQL = "SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio As Data, DateAdd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraInicio) ,DateAdd(""D"", HorariosPeriodos.DiaInicio, DiasProcEmpregado.Inicio))) As DataHoraInicio, DateAdd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraFim),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraFim) ,DateAdd(""D"", HorariosPeriodos.DiaFim, DiasProcEmpregado.Inicio))) AS DataHoraFim, HorariosPeriodos.MinimoHoras, Horarios.HoraInicioFimDia, Horarios.InserirPontoPrevisto, Horarios.ToleranciaPontoPrevisto " & _
            "FROM Horarios INNER JOIN (DiasProcEmpregado INNER JOIN HorariosPeriodos ON (DiasProcEmpregado.HorarioDiaTrabalho=HorariosPeriodos.Horario) AND (DiasProcEmpregado.DiadeSemana = HorariosPeriodos.DiaDeSemana)) ON Horarios.Horario = DiasProcEmpregado.HorarioDiaTrabalho " & _
            "Where Horarios.InserirPontoPrevisto in(" & strHorariosAutomaticos & ") And HorariosPeriodos.TipoPeriodo In(" & strascPT & ") " & _
            "And DiasProcEmpregado.Inicio >= " & strSimboloData & Format(DataInicio, "yyyy-MM-dd") & strSimboloData & " And DiasProcEmpregado.Inicio <= " & strSimboloData & Format(DataFim, "yyyy-MM-dd") & strSimboloData


        If EmpregadoIni > 0 Then strSQL = strSQL & " And DiasProcEmpregado.NumeroEmpregado >= " & EmpregadoIni & " And DiasProcEmpregado.NumeroEmpregado <= " & EmpregadoFim

        ' Same query shape, reading periods through Horario2.
        strSQL2 = "SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio As Data, DateAdd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraInicio) ,DateAdd(""D"", HorariosPeriodos.DiaInicio, DiasProcEmpregado.Inicio))) As DataHoraInicio, DateAdd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraFim),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraFim) ,DateAdd(""D"", HorariosPeriodos.DiaFim, DiasProcEmpregado.Inicio))) AS DataHoraFim, HorariosPeriodos.MinimoHoras, Horarios.HoraInicioFimDia, Horarios.InserirPontoPrevisto, Horarios.ToleranciaPontoPrevisto " & _
            "FROM Horarios INNER JOIN (DiasProcEmpregado INNER JOIN HorariosPeriodos ON (DiasProcEmpregado.Horario2 = HorariosPeriodos.Horario) AND (DiasProcEmpregado.DiadeSemana = HorariosPeriodos.DiaDeSemana)) ON Horarios.Horario = DiasProcEmpregado.Horario2 " & _
            "Where Horarios.InserirPontoPrevisto in(" & strHorariosAutomaticos & ") And HorariosPeriodos.TipoPeriodo In(" & strascPT & ") " & _
            "And DiasProcEmpregado.Inicio >= " & strSimboloData & Format(DataInicio, "yyyy-MM-dd") & strSimboloData & " And DiasProcEmpregado.Inicio <= " & strSimboloData & Format(DataFim, "yyyy-MM-dd") & strSimboloData

        If EmpregadoIni > 0 Then strSQL2 = strSQL2 & " And DiasProcEmpregado.NumeroEmpregado >= " & EmpregadoIni & " And DiasProcEmpregado.NumeroEmpregado <= " & EmpregadoFim

        ' Same query shape, reading periods through Horario3.
        strSQLHoras2 = "SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio As Data, DateAdd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraInicio) ,DateAdd(""D"", HorariosPeriodos.DiaInicio, DiasProcEmpregado.Inicio))) As DataHoraInicio, DateAdd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraFim),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraFim) ,DateAdd(""D"", HorariosPeriodos.DiaFim, DiasProcEmpregado.Inicio))) AS DataHoraFim, HorariosPeriodos.MinimoHoras, Horarios.HoraInicioFimDia, Horarios.InserirPontoPrevisto, Horarios.ToleranciaPontoPrevisto " & _
            "FROM Horarios INNER JOIN (DiasProcEmpregado INNER JOIN HorariosPeriodos ON (DiasProcEmpregado.Horario3 = HorariosPeriodos.Horario) AND (DiasProcEmpregado.DiadeSemana = HorariosPeriodos.DiaDeSemana)) ON Horarios.Horario = DiasProcEmpregado.Horario3 " & _
            "Where Horarios.InserirPontoPrevisto in(" & strHorariosAutomaticos & ") And HorariosPeriodos.TipoPeriodo In(" & strascPT & ") " & _
            "And DiasProcEmpregado.Inicio >= " & strSimboloData & Format(DataInicio, "yyyy-MM-dd") & strSimboloData & " And DiasProcEmpregado.Inicio <= " & strSimboloData & Format(DataFim, "yyyy-MM-dd") & strSimboloData

        If EmpregadoIni > 0 Then strSQLHoras2 = strSQLHoras2 & " And DiasProcEmpregado.NumeroEmpregado >= " & EmpregadoIni & " And DiasProcEmpregado.NumeroEmpregado <= " & EmpregadoFim

        ' UNION drops identical rows, so a period reached through two schedule columns appears
        ' once, and Demissao is looked up per employee. The grouping loop depends on the order by
        ' employee, day and start.
        strSqlHoras = "Select Horarios.*, (Select Pessoal.Demissao From Pessoal Where Pessoal.NumeroEmpregado=Horarios.NumeroEmpregado) As Demissao From (" & strSQL & " Union " & strSQL2 & " Union " & strSQLHoras2 & ") As Horarios"

        strSqlHoras = strSqlHoras & " Order By NumeroEmpregado, Data, DataHoraInicio"
        TrabDados = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSqlHoras)

        lngNumLinhas = 0
        intCont = 0
        ' Each iteration handles one row in the random branch, or a whole employee-day group in
        ' the exact-time branch, which advances intCont itself.
        While intCont < TrabDados.Rows.Count
            intPontoPrevisto = TrabDados.Rows(intCont).Item("InserirPontoPrevisto")
            dtIniAux2 = #12:00:00 AM#
            dtIniAux3 = #12:00:00 AM#
            dtHoraInicio = TrabDados.Rows(intCont).Item("DataHorainicio")
            dtHoraFim = TrabDados.Rows(intCont).Item("DataHoraFim")
            ' Computes the period's midpoint: 08:00 to 12:00 is 240 minutes, so
            ' dtHoraFimPesquisaAnt becomes 10:00. The entry search ends there and the exit search
            ' starts there.
            ValorCalc = DateDiff(DateInterval.Minute, dtHoraInicio, dtHoraFim)
            dtHoraFimPesquisaAnt = dtHoraInicio
            dtHoraFimPesquisaAnt = DateAdd(DateInterval.Minute, ValorCalc / 2, dtHoraFimPesquisaAnt)
            If Not IsDBNull(TrabDados.Rows(intCont).Item("Demissao")) Then dtDemissao = TrabDados.Rows(intCont).Item("Demissao") Else dtDemissao = #12:00:00 AM#

            ' These steps run once per employee. With pontoAleatorio and code 3 or 4, real punches
            ' are first removed by EliminarPontoRealizado over the whole period. For a dismissed
            ' employee, Funcao -2 punches from the dismissal date on are deleted.
            If NumeroEmpregado <> TrabDados.Rows(intCont).Item("NumeroEmpregado") Then
                NumeroEmpregado = TrabDados.Rows(intCont).Item("NumeroEmpregado")
                lngData = TrabDados.Rows(intCont).Item("Data")
                If pontoAleatorio And (intPontoPrevisto = 3 Or intPontoPrevisto = 4) Then
                    EliminarPontoRealizado(NumeroEmpregado, NumeroEmpregado, DataInicio, DataFim)
                End If

                If Not dtDemissao = #12:00:00 AM# Then
                    strSQL = "Delete from Ponto " & _
                    "Where Ponto.Funcao=-2 And Ponto.NumeroEmpregado=" & NumeroEmpregado & _
                    " And Ponto.Data>=" & strSimboloData & Format(dtDemissao, "yyyy-MM-dd") & strSimboloData
                    lngResult = DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strSQL)
                End If
            Else
                If lngData <> TrabDados.Rows(intCont).Item("Data") Then
                    lngData = TrabDados.Rows(intCont).Item("Data")
                End If
            End If

            ' Only the minute part of the tolerance is used below. Int(m * Rnd() + 1) gives 1 to m
            ' minutes, so 00:10 gives 1 to 10, while 01:00 always gives 1.
            dtToleranciaPontoPrevisto = CDate(IIf(IsDBNull(TrabDados.Rows(intCont).Item("ToleranciaPontoPrevisto")) = True, #12:00:00 AM#, TrabDados.Rows(intCont).Item("ToleranciaPontoPrevisto")))

            ' In the random branch, one row is handled at a time. The start is shifted by a random
            ' 1 to m minutes through DateTimeDif, and the end is moved later by 1 to m minutes.
            ' When both times fall on hour 0 and MinimoHoras is set, the end is first extended by
            ' MinimoHoras' hours. Codes 1, 2 and 12 use access profile -5, and all others use 0.
            If (pontoAleatorio Or intPontoPrevisto = 3) And Not dtToleranciaPontoPrevisto = #12:00:00 AM# Then
                If intPontoPrevisto = 1 Or intPontoPrevisto = 2 Or intPontoPrevisto = 12 Then
                    intPerfilAcesso = -5
                Else
                    intPerfilAcesso = 0
                End If
                dtHoraInicio = FuncoesWeb.DateTimeDif(TimeSerial(0, Int(Minute(dtToleranciaPontoPrevisto) * Rnd() + 1), 0), TrabDados.Rows(intCont).Item("DataHorainicio"))
                If Not IsDBNull(TrabDados.Rows(intCont).Item("MinimoHoras")) And Hour(TrabDados.Rows(intCont).Item("DataHorainicio")) = 0 And Hour(TrabDados.Rows(intCont).Item("DataHoraFim")) = 0 Then
                    dtHoraFim = DateAdd(DateInterval.Hour, Hour(CDate(TrabDados.Rows(intCont).Item("MinimoHoras"))), CDate(TrabDados.Rows(intCont).Item("DataHoraFim")))
                    dtHoraFim = DateAdd(DateInterval.Minute, Int(Minute(dtToleranciaPontoPrevisto) * Rnd() + 1), dtHoraFim)
                Else
                    dtHoraFim = DateAdd(DateInterval.Minute, Int(Minute(dtToleranciaPontoPrevisto) * Rnd() + 1), CDate(TrabDados.Rows(intCont).Item("DataHoraFim")))
                End If
                intCont += 1
            Else
                ' In the exact-time branch, all rows of this employee and day are consumed. The
                ' first gives dtIniAux and dtFimAux, the second and third are kept in the Aux2 and
                ' Aux3 slots, and later rows are skipped. intCont ends on the first row of the
                ' next group.
                intPerfilAcesso = -5
                dtIniAux = TrabDados.Rows(intCont).Item("DataHorainicio")
                dtFimAux = TrabDados.Rows(intCont).Item("DataHoraFim")
                lngData = TrabDados.Rows(intCont).Item("Data")

                Do While intCont < TrabDados.Rows.Count
                    If TrabDados.Rows(intCont).Item("NumeroEmpregado") = NumeroEmpregado And TrabDados.Rows(intCont).Item("Data") = lngData Then
                        intCont += 1
                        If intCont < TrabDados.Rows.Count AndAlso (TrabDados.Rows(intCont).Item("NumeroEmpregado") = NumeroEmpregado And TrabDados.Rows(intCont).Item("Data") = lngData And dtIniAux2 = #12:00:00 AM#) Then
                            dtIniAux2 = TrabDados.Rows(intCont).Item("DataHorainicio")
                            dtFimAux2 = TrabDados.Rows(intCont).Item("DataHoraFim")
                        ElseIf intCont < TrabDados.Rows.Count AndAlso (TrabDados.Rows(intCont).Item("NumeroEmpregado") = NumeroEmpregado And TrabDados.Rows(intCont).Item("Data") = lngData And dtIniAux3 = #12:00:00 AM#) Then
                            dtIniAux3 = TrabDados.Rows(intCont).Item("DataHorainicio")
                            dtFimAux3 = TrabDados.Rows(intCont).Item("DataHoraFim")
                        End If
                    Else
                        Exit Do
                    End If
                Loop
                dtHoraInicio = dtIniAux
                dtHoraFim = dtFimAux

                ' Touching periods are merged, so 08:00-12:00, 12:00-14:00 and 14:00-17:00 become
                ' one 08:00-17:00 pair. A gap keeps the later period separate: 08:00-12:00 and
                ' 13:00-17:00 give two pairs.
                If dtHoraFim = dtIniAux2 Then
                    dtHoraFim = dtFimAux2
                    dtIniAux2 = #12:00:00 AM#
                End If

                If dtHoraFim = dtIniAux3 Then
                    dtHoraFim = dtFimAux3
                    dtIniAux3 = #12:00:00 AM#
                End If
            End If

            'Tratar os pontos anteriores restantes ao processamento
            If dtDemissao = #12:00:00 AM# Or (dtDemissao <> #12:00:00 AM# And lngData < dtDemissao) Then
                If IIf(ProgramacaoAutomatica, DateTime.Compare(dtHoraFim, Now) < 0, True) Then
                    If Not TemFaltaDia(NumeroEmpregado, dtHoraInicio) And Not Funcoes.TemPontoManual(NumeroEmpregado, lngData) Then
                        ' The main pair is skipped on a day with an absence or a manual punch. The
                        ' entry is inserted only when TemPontoEntre finds no punch from the 3-hour
                        ' SomaHoras offset of the start up to the midpoint. The exit is inserted
                        ' only when none lies between the midpoint and the 3-hour offset of the
                        ' end. Only codes 1 to 4 insert here.
                        dtInsertInic = FuncoesWeb.SomaHoras(dtHoraInicio, TimeSerial(3, 0, 0), -1)
                        If Not ProcessamentoObras.TemPontoEntre(NumeroEmpregado, dtInsertInic, dtHoraFimPesquisaAnt) And (intPontoPrevisto = 1 Or intPontoPrevisto = 2 Or intPontoPrevisto = 3 Or intPontoPrevisto = 4) Then Processamento.InserirNovoPonto(NumeroEmpregado, lngData, dtHoraInicio, intPerfilAcesso, 0, -2)

                        dtInsertFim = FuncoesWeb.SomaHoras(dtHoraFim, TimeSerial(3, 0, 0), -1)
                        If Not ProcessamentoObras.TemPontoEntre(NumeroEmpregado, dtHoraFimPesquisaAnt, FuncoesWeb.SomaHoras(dtHoraFim, TimeSerial(3, 0, 0), 1)) And (intPontoPrevisto = 1 Or intPontoPrevisto = 2 Or intPontoPrevisto = 3 Or intPontoPrevisto = 4) Then Processamento.InserirNovoPonto(NumeroEmpregado, lngData, CDate(dtHoraFim), intPerfilAcesso, 0, -2)
                    End If

                    ' Unmerged second and third periods get their own pair, each searched in a
                    ' window around its own time. Only an absence blocks them, and no code test
                    ' applies.
                    If Not dtIniAux2 = #12:00:00 AM# Then
                        If Not TemFaltaDia(NumeroEmpregado, dtIniAux2) Then
                            dtInsertInic = FuncoesWeb.SomaHoras(dtIniAux2, TimeSerial(3, 0, 0), -1)
                            If Not ProcessamentoObras.TemPontoEntre(NumeroEmpregado, dtInsertInic, FuncoesWeb.SomaHoras(dtIniAux2, TimeSerial(3, 0, 0), 1)) Then Processamento.InserirNovoPonto(NumeroEmpregado, lngData, CDate(dtIniAux2), intPerfilAcesso, 0, -2)

                            dtInsertFim = FuncoesWeb.SomaHoras(dtFimAux2, TimeSerial(3, 0, 0), -1)
                            If Not ProcessamentoObras.TemPontoEntre(NumeroEmpregado, dtInsertFim, FuncoesWeb.SomaHoras(dtFimAux2, TimeSerial(3, 0, 0), 1)) Then Processamento.InserirNovoPonto(NumeroEmpregado, lngData, CDate(dtFimAux2), intPerfilAcesso, 0, -2)

                        End If
                    End If

                    If Not dtIniAux3 = #12:00:00 AM# Then
                        If Not TemFaltaDia(NumeroEmpregado, dtIniAux3) Then
                            dtInsertInic = FuncoesWeb.SomaHoras(dtIniAux3, TimeSerial(3, 0, 0), -1)
                            If Not ProcessamentoObras.TemPontoEntre(NumeroEmpregado, dtInsertInic, FuncoesWeb.SomaHoras(dtIniAux3, TimeSerial(3, 0, 0), 1)) Then Processamento.InserirNovoPonto(NumeroEmpregado, lngData, CDate(dtIniAux3), intPerfilAcesso, 0, -2)

                            dtInsertFim = FuncoesWeb.SomaHoras(dtFimAux3, TimeSerial(3, 0, 0), -1)
                            If Not ProcessamentoObras.TemPontoEntre(NumeroEmpregado, dtInsertFim, FuncoesWeb.SomaHoras(dtFimAux3, TimeSerial(3, 0, 0), 1)) Then Processamento.InserirNovoPonto(NumeroEmpregado, lngData, CDate(dtFimAux3), intPerfilAcesso, 0, -2)
                        End If
                    End If
                End If
            End If
            lngNumEmpregado = NumeroEmpregado
            lngNumLinhas += 1

        End While
        ' Reached only after the loop; the error path leaves the False set at the start.
        InserirPontoPrevisto = True

        TrabDados.Clear()

Fim_InserirPontoPrevisto:
        Exit Function

InserirPontoPrevisto_ERRO:

        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " InserirPontoPrevisto() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Exit Function

    End Function


    ''' <summary>
    ''' Adds a break (an out punch and a return punch) inside reference periods on days that already
    ''' have a punch. With blnFiltrarHorariosPontoPrevisto only the listed codes are used; else,
    ''' with blnInserirPontosEmFalta, only schedules with InserirPontosEmFalta 2; else every
    ''' schedule. blninserirEvento receives the result of the last InserirNovoPonto call and is left
    ''' untouched when nothing is inserted.
    ''' </summary>
    Public Sub InserirPontoPrevistoAlmoco(ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, ByVal dtInicioProcessamento As Date, ByVal dtFimProcessamento As Date, ByVal pontoAleatorio As Boolean, _
ByVal dtLimiteInferiorTempoExtra As Date, ByVal blnFiltrarHorariosPontoPrevisto As Boolean, ByVal ProgramacaoAutomatica As Boolean, ByRef blninserirEvento As Boolean, ByVal blnInserirPontosEmFalta As Boolean)

        On Error GoTo InserirPontoPrevistoAlmoco_ERRO

        Dim TrabDados As New DataTable
        Dim dtSaidaAlmoco As Date
        Dim dtHoraInicio As Date
        Dim dtHoraFim As Date
        Dim dtOutroPontoEntre As Date
        Dim strSimboloData As String
        Dim strSQL As String
        Dim diferenca As Integer
        Dim dtInsertInic As Date
        Dim dtLimiteInf As Date
        Dim intCont As Integer
        Dim dtHoraInicioAux As Date
        Dim dtHoraFimAux As Date
        Dim lngNumLinhas As Long
        Dim lngNumEmpregado As Long
        Dim lngResult As Long
        Dim strHorariosAutomaticos As String
        Dim dtFronteiraInicioFimDia As Date
        Dim dtToleranciaPontoPrevisto As Date
        Dim intPerfilAcesso As Integer
        Dim intVersao As Integer

        ' An even value from this lookup gives access profile -5 in the random branch.
        intVersao = FuncoesWeb.LerCampoTabela("SisAplicacoes", "Licencas", "sisAplicacoes.Aplicacao='CronosWeb'", 0)

        Dim strFiltroEventos As String = "*"

        ' ProgramacaoAutomatica gives codes 2, 4 and 5; without it, 6, 12 and 15 are added. The
        ' list applies only when blnFiltrarHorariosPontoPrevisto is set.
        strHorariosAutomaticos = IIf(ProgramacaoAutomatica, "2,4,5", "2,4,5,6,12,15")

        If BaseSqlCronos <> "" Then strSimboloData = "'" Else strSimboloData = "#"

        dtFronteiraInicioFimDia = FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "FronteiraInicioFimDia", "Codigo=1", "#12:00:00 PM#")

        strSQL = "SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio As Data, DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodosRef.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodosRef.HoraInicio) ,DateAdd(""D"", qryHorariosPeriodosRef.DiaInicio, DiasProcEmpregado.Inicio))) As DataHoraInicio, DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodosRef.HoraFim),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodosRef.HoraFim) ,DateAdd(""D"", qryHorariosPeriodosRef.DiaFim, DiasProcEmpregado.Inicio))) AS DataHoraFim, qryHorariosPeriodosRef.MinimoHoras, Horarios.HoraInicioFimDia, Horarios.InserirPontoPrevisto, Horarios.ToleranciaPontoPrevisto, Horarios.InserirPontosEmFalta " & _
            "FROM Horarios INNER JOIN (DiasProcEmpregado INNER JOIN qryHorariosPeriodosRef ON (DiasProcEmpregado.Horario = qryHorariosPeriodosRef.Horario) AND (DiasProcEmpregado.DiadeSemana = qryHorariosPeriodosRef.DiaDeSemana)) ON Horarios.Horario = DiasProcEmpregado.Horario " & _
            "Where DiasProcEmpregado.Inicio >= " & strSimboloData & Format(dtInicioProcessamento, "yyyy-MM-dd") & strSimboloData & " And DiasProcEmpregado.Inicio <= " & strSimboloData & Format(dtFimProcessamento, "yyyy-MM-dd") & strSimboloData

        If EmpregadoIni > 0 Then strSQL = strSQL & " And DiasProcEmpregado.NumeroEmpregado >= " & EmpregadoIni & " And DiasProcEmpregado.NumeroEmpregado <= " & EmpregadoFim

        If blnFiltrarHorariosPontoPrevisto Then
            strSQL = strSQL & " And Horarios.InserirPontoPrevisto in(" & strHorariosAutomaticos & ")"
        Else
            If blnInserirPontosEmFalta Then strSQL = strSQL & " And Horarios.InserirPontosEmFalta=2"
        End If


        TrabDados = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSQL)

        lngNumLinhas = 0

        If TrabDados.Rows.Count > 0 Then
            ' The tolerance is read from the first row here and again for each row in the loop.
            ' A zero tolerance falls back to dtLimiteInferiorTempoExtra.
            dtToleranciaPontoPrevisto = CDate(IIf(IsDBNull(TrabDados.Rows(intCont).Item("ToleranciaPontoPrevisto")) = True, #12:00:00 AM#, TrabDados.Rows(intCont).Item("ToleranciaPontoPrevisto")))
            If dtToleranciaPontoPrevisto = #12:00:00 AM# Then dtToleranciaPontoPrevisto = dtLimiteInferiorTempoExtra
        End If

        intCont = 0
        While intCont < TrabDados.Rows.Count

            dtToleranciaPontoPrevisto = CDate(IIf(IsDBNull(TrabDados.Rows(intCont).Item("ToleranciaPontoPrevisto")) = True, #12:00:00 AM#, TrabDados.Rows(intCont).Item("ToleranciaPontoPrevisto")))
            If dtToleranciaPontoPrevisto = #12:00:00 AM# Then dtToleranciaPontoPrevisto = dtLimiteInferiorTempoExtra

            ' A break is added only on days that already have a non-cancelled punch; TemPontoDia
            ' compares the date alone.
            If TemPontoDia(TrabDados.Rows(intCont).Item("NumeroEmpregado"), TrabDados.Rows(intCont).Item("DataHorainicio"), strSimboloData) Then
                ' The break is randomised when pontoAleatorio is set or the code is 4, 5, 6 or 15,
                ' and the tolerance has a non-zero time of day.
                If (pontoAleatorio Or TrabDados.Rows(intCont).Item("InserirPontoPrevisto") = 4 Or TrabDados.Rows(intCont).Item("InserirPontoPrevisto") = 5 Or TrabDados.Rows(intCont).Item("InserirPontoPrevisto") = 6 Or TrabDados.Rows(intCont).Item("InserirPontoPrevisto") = 15) And CDate(Format(dtToleranciaPontoPrevisto, "HH:mm")) > #12:00:00 AM# Then

                    If intVersao Mod 2 = 0 Or TrabDados.Rows(intCont).Item("InserirPontoPrevisto") = 1 Or TrabDados.Rows(intCont).Item("InserirPontoPrevisto") = 2 Or TrabDados.Rows(intCont).Item("InserirPontoPrevisto") = 12 Then
                        intPerfilAcesso = -5
                    Else
                        intPerfilAcesso = 0
                    End If

                    'Início pausa
                    dtHoraInicioAux = TrabDados.Rows(intCont).Item("DataHorainicio")
                    dtHoraFimAux = TrabDados.Rows(intCont).Item("DataHoraFim")
                    ' The break is centred on the period's midpoint and lasts MinimoHoras. With a
                    ' 12:00-14:00 window and MinimoHoras 01:00, the midpoint is 13:00 and the
                    ' length 60 minutes, so the break-out is half of that before the midpoint, at
                    ' 12:30, plus a random 1 to m minutes.
                    diferenca = DateDiff(DateInterval.Minute, dtHoraInicioAux, dtHoraFimAux)
                    dtHoraInicio = dtHoraInicioAux
                    dtHoraInicio = DateAdd(DateInterval.Minute, diferenca / 2, dtHoraInicio)
                    diferenca = DateDiff(DateInterval.Minute, dtHoraInicio, FuncoesWeb.SomaHoras(dtHoraInicio, TrabDados.Rows(intCont).Item("MinimoHoras"), +1))

                    dtSaidaAlmoco = FuncoesWeb.SomaHoras(dtHoraInicio, TimeSerial(0, diferenca / 2, 0), -1)
                    dtSaidaAlmoco = DateAdd(DateInterval.Minute, Int(Minute(dtToleranciaPontoPrevisto) * Rnd() + 1), dtSaidaAlmoco)

                    ' If TemPontoEntre reports a punch inside the window in dtOutroPontoEntre, the
                    ' break-out moves to MinimoHoras before that punch, which then serves as the
                    ' return. This happens only when that limit is after the window start and the
                    ' random time is later than the limit less the tolerance. With a punch at
                    ' 13:40, MinimoHoras 01:00 and tolerance 00:10, the limit is 12:40, and a
                    ' break-out of 12:35 is later than 12:30, so it becomes 12:40.
                    If ProcessamentoObras.TemPontoEntre(TrabDados.Rows(intCont).Item("NumeroEmpregado"), dtHoraInicioAux, dtHoraFimAux, dtOutroPontoEntre) Then
                        dtLimiteInf = FuncoesWeb.SomaHoras(dtOutroPontoEntre, TrabDados.Rows(intCont).Item("MinimoHoras"), -1)
                        If dtLimiteInf > dtHoraInicioAux And dtSaidaAlmoco > FuncoesWeb.SomaHoras(dtLimiteInf, dtToleranciaPontoPrevisto, -1) Then dtSaidaAlmoco = dtLimiteInf
                    End If

                    'Fim pausa
                    dtHoraFim = FuncoesWeb.SomaHoras(FuncoesWeb.SomaHoras(dtSaidaAlmoco, TrabDados.Rows(intCont).Item("MinimoHoras"), +1), TimeSerial(0, Int(Minute(dtToleranciaPontoPrevisto) * 2 * Rnd()), 0), -1)
                    ' The return is the break-out plus MinimoHoras, offset by Int(m * 2 * Rnd()),
                    ' which is 0 to 2m-1 minutes, through SomaHoras with sign -1, and capped at
                    ' the period end.
                    If dtHoraFim > TrabDados.Rows(intCont).Item("DataHoraFim") Then
                        dtHoraFim = TrabDados.Rows(intCont).Item("DataHoraFim")
                    End If
                Else
                    ' In the non-random branch, codes 1 and 2 or InserirPontosEmFalta 2 get
                    ' profile -2 when blnInserirPontosEmFalta is set, else -5; all other schedules
                    ' get 0.
                    If TrabDados.Rows(intCont).Item("InserirPontoPrevisto") = 1 Or TrabDados.Rows(intCont).Item("InserirPontoPrevisto") = 2 Or TrabDados.Rows(intCont).Item("InserirPontosEmFalta") = 2 Then
                        intPerfilAcesso = IIf(blnInserirPontosEmFalta, -2, -5)
                    Else
                        intPerfilAcesso = 0
                    End If

                    dtHoraInicioAux = TrabDados.Rows(intCont).Item("DataHorainicio")
                    dtHoraFimAux = TrabDados.Rows(intCont).Item("DataHoraFim")
                    diferenca = DateDiff(DateInterval.Minute, dtHoraInicioAux, dtHoraFimAux)
                    dtHoraInicio = dtHoraInicioAux
                    dtHoraInicio = DateAdd(DateInterval.Minute, diferenca / 2, dtHoraInicio)
                    diferenca = DateDiff(DateInterval.Minute, dtHoraInicio, FuncoesWeb.SomaHoras(dtHoraInicio, TrabDados.Rows(intCont).Item("MinimoHoras"), +1))

                    ' Here half of MinimoHoras is added to the midpoint instead: a midpoint of
                    ' 13:00 and 60 minutes gives 13:30 before the random 1 to m minutes. The rest
                    ' of the calculation matches the random branch.
                    dtSaidaAlmoco = DateAdd(DateInterval.Minute, diferenca / 2, dtHoraInicio)
                    dtSaidaAlmoco = DateAdd(DateInterval.Minute, Int(Minute(dtToleranciaPontoPrevisto) * Rnd() + 1), dtSaidaAlmoco)

                    If ProcessamentoObras.TemPontoEntre(TrabDados.Rows(intCont).Item("NumeroEmpregado"), dtHoraInicioAux, dtHoraFimAux, dtOutroPontoEntre) Then
                        dtLimiteInf = FuncoesWeb.SomaHoras(dtOutroPontoEntre, TrabDados.Rows(intCont).Item("MinimoHoras"), -1)
                        If dtLimiteInf > dtHoraInicioAux And dtSaidaAlmoco > FuncoesWeb.SomaHoras(dtLimiteInf, dtToleranciaPontoPrevisto, -1) Then dtSaidaAlmoco = dtLimiteInf
                    End If

                    dtHoraFim = FuncoesWeb.SomaHoras(FuncoesWeb.SomaHoras(dtSaidaAlmoco, TrabDados.Rows(intCont).Item("MinimoHoras"), +1), TimeSerial(0, Int(Minute(dtToleranciaPontoPrevisto) * 2 * Rnd()), 0), -1)

                    If dtHoraFim > TrabDados.Rows(intCont).Item("DataHoraFim") Then
                        dtHoraFim = TrabDados.Rows(intCont).Item("DataHoraFim")
                    End If
                End If

                ' Code 6 also cancels (Anulado -1) punches with Manual 0 and Funcao other than -2
                ' that lie strictly inside the break, narrowed by the tolerance at each end. A
                ' 12:35-13:30 break with tolerance 00:10 cancels punches after 12:45 and before
                ' 13:20.
                If TrabDados.Rows(intCont).Item("InserirPontoPrevisto") = 6 Then

                    strSQL = "Update Ponto Set Ponto.Anulado=-1 Where Ponto.Manual=0 and Ponto.Funcao<>-2 And Ponto.NumeroEmpregado=" & TrabDados.Rows(intCont).Item("NumeroEmpregado") & "And ponto.DataHoraHorario>" & strSimboloData & Format(FuncoesWeb.SomaHoras(dtSaidaAlmoco, dtToleranciaPontoPrevisto, 1), "yyyy-MM-dd HH:mm:ss") & strSimboloData & " And ponto.DataHoraHorario<" & strSimboloData & Format(FuncoesWeb.SomaHoras(dtHoraFim, dtToleranciaPontoPrevisto, -1), "yyyy-MM-dd HH:mm:ss") & strSimboloData
                    lngResult = DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strSQL)
                End If

                ' dtInsertInic is reused as a search margin. A period of 30 minutes or less gives
                ' twice the tolerance minutes when those are under 15, otherwise 5 minutes; longer
                ' periods give 15. Tolerance 00:10 on a 30-minute period gives 20.
                If Not DateDiff(DateInterval.Minute, TrabDados.Rows(intCont).Item("DataHoraInicio"), TrabDados.Rows(intCont).Item("DataHoraFim")) > 30 Then
                    If Minute(dtToleranciaPontoPrevisto) < 15 Then
                        dtInsertInic = TimeSerial(0, Int(Minute(dtToleranciaPontoPrevisto) * 2), 0)
                    Else
                        dtInsertInic = TimeSerial(0, 5, 0)
                    End If
                Else
                    dtInsertInic = TimeSerial(0, 15, 0)
                End If

                ' The break-out is inserted when, under ProgramacaoAutomatica, its time has
                ' passed, no punch lies from the window start to the midpoint plus the margin, and
                ' the window holds at most one punch.
                If IIf(ProgramacaoAutomatica, DateTime.Compare(dtSaidaAlmoco, Now) < 0, True) And Not ProcessamentoObras.TemPontoEntre(TrabDados.Rows(intCont).Item("NumeroEmpregado"), dtHoraInicioAux, FuncoesWeb.SomaHoras(dtHoraInicio, dtInsertInic, 1)) Then
                    If NumeroPontosEntre(TrabDados.Rows(intCont).Item("NumeroEmpregado"), dtHoraInicioAux, dtHoraFimAux) <= 1 Then blninserirEvento = Processamento.InserirNovoPonto(TrabDados.Rows(intCont).Item("NumeroEmpregado"), TrabDados.Rows(intCont).Item("Data"), dtSaidaAlmoco, intPerfilAcesso, 0, -2)
                End If

                ' The return is searched from the period end less twice the margin minutes to the
                ' end plus the margin; end 14:00 with margin 15 gives 13:30 to 14:15. If that span
                ' is clear, the return is inserted only when the period holds exactly one punch.
                ' Otherwise, with no punch reported in dtOutroPontoEntre, it is inserted when
                ' exactly one punch lies between the return time and the period end.
                If IIf(ProgramacaoAutomatica, DateTime.Compare(dtHoraFim, Now) < 0, True) And Not ProcessamentoObras.TemPontoEntre(TrabDados.Rows(intCont).Item("NumeroEmpregado"), FuncoesWeb.SomaHoras(TrabDados.Rows(intCont).Item("DataHoraFim"), TimeSerial(0, Int(Minute(dtInsertInic) * 2), 0), -1), FuncoesWeb.SomaHoras(TrabDados.Rows(intCont).Item("DataHoraFim"), dtInsertInic, 1), dtOutroPontoEntre) Then
                    If ProcessamentoObras.NumeroPontosEntre(TrabDados.Rows(intCont).Item("NumeroEmpregado"), TrabDados.Rows(intCont).Item("DataHoraInicio"), TrabDados.Rows(intCont).Item("DataHoraFim")) = 1 Then blninserirEvento = Processamento.InserirNovoPonto(TrabDados.Rows(intCont).Item("NumeroEmpregado"), TrabDados.Rows(intCont).Item("Data"), dtHoraFim, intPerfilAcesso, 0, -2)
                Else

                    If dtOutroPontoEntre = #12:00:00 AM# Then
                        If ProcessamentoObras.NumeroPontosEntre(TrabDados.Rows(intCont).Item("NumeroEmpregado"), dtHoraFim, TrabDados.Rows(intCont).Item("DataHoraFim")) = 1 Then blninserirEvento = Processamento.InserirNovoPonto(TrabDados.Rows(intCont).Item("NumeroEmpregado"), TrabDados.Rows(intCont).Item("Data"), dtHoraFim, intPerfilAcesso, 0, -2)
                    End If
                End If
            End If
            lngNumEmpregado = TrabDados.Rows(intCont).Item("NumeroEmpregado")
            lngNumLinhas += 1
            intCont += 1

        End While

        TrabDados.Clear()

        Exit Sub

InserirPontoPrevistoAlmoco_ERRO:

        ' With MsgOk 0 nothing is logged, and in both cases the sub exits without Resume.
        If MsgOk = 0 Then
        Else
            MsgBox(Err.Description)
        End If

        Exit Sub

    End Sub

    ''' <summary>
    ''' Deletes punches with Manual 0 and Funcao other than -2 on every day whose schedule has
    ''' InserirPontoPrevisto 3 or 4 and a matching qryHorariosPeriodosNor period. A day matched by
    ''' several periods is deleted more than once, which removes nothing further. An error skips the
    ''' remaining days.
    ''' </summary>
    Public Sub EliminarPontoRealizado(ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, ByVal DataInicio As Date, ByVal DataFim As Date)

        On Error GoTo Err_EliminarPontoRealizado

        Dim TrabVal5 As New DataTable
        Dim strSql As String
        Dim strSimboloData As String
        Dim lngNumLinhas As Integer
        Dim lngResult As Long

        If BaseSqlCronos <> "" Then strSimboloData = "'" Else strSimboloData = "#"

        strSql = "SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio As Data FROM Horarios INNER JOIN (DiasProcEmpregado INNER JOIN qryHorariosPeriodosNor ON (DiasProcEmpregado.Horario = qryHorariosPeriodosNor.Horario) AND (DiasProcEmpregado.DiadeSemana = qryHorariosPeriodosNor.DiaDeSemana)) ON Horarios.Horario = DiasProcEmpregado.Horario " & _
                "Where Horarios.InserirPontoPrevisto In (3,4) And DiasProcEmpregado.Inicio >= " & strSimboloData & Format(DataInicio, "yyyy-MM-dd") & strSimboloData & " And DiasProcEmpregado.Inicio <= " & strSimboloData & Format(DataFim, "yyyy-MM-dd") & strSimboloData

        If EmpregadoIni > 0 Then strSql = strSql & " And DiasProcEmpregado.NumeroEmpregado >= " & EmpregadoIni & " And DiasProcEmpregado.NumeroEmpregado <= " & EmpregadoFim

        strSql = strSql & " Order By DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio"
        TrabVal5 = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)

        lngNumLinhas = 0
        While lngNumLinhas < TrabVal5.Rows.Count

            strSql = "Delete from Ponto " & _
             "Where Ponto.Manual=0 and Ponto.Funcao<>-2 And Ponto.NumeroEmpregado=" & TrabVal5.Rows(lngNumLinhas).Item("NumeroEmpregado") & _
             " And Ponto.Data=" & strSimboloData & Format(TrabVal5.Rows(lngNumLinhas).Item("Data"), "yyyy-MM-dd") & strSimboloData
            lngResult = DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strSql)

            lngNumLinhas += 1
        End While

        TrabVal5.Clear()

Fim_EliminarPontoRealizado:

        Exit Sub

Err_EliminarPontoRealizado:

        If MsgOk = 0 Then
        Else
            MsgBox(Err.Description)
        End If
        Resume Fim_EliminarPontoRealizado

    End Sub

    ''' <summary>
    ''' True when the employee has any non-cancelled punch filed on that day; the caller supplies
    ''' the date delimiter. On error it returns False, after a message box when MsgOk is not 0.
    ''' </summary>
    Public Function TemPontoDia(ByVal lngNumeroEmpregado As Long, ByVal Data As Date, ByVal strSimboloData As String) As Boolean

        On Error GoTo TemPontoDia_ERR

        'Verifica se já existe algum ponto inserido no dia
        Dim TrabVal6 As New DataTable
        Dim strSQL6 As String

        TemPontoDia = False

        strSQL6 = " SELECT Ponto.NumeroEmpregado, Ponto.Data " & _
           "FROM Ponto WHERE Ponto.Anulado=0 And Ponto.NumeroEmpregado = " & Str(lngNumeroEmpregado) & _
           " And Ponto.Data=" & strSimboloData & Format(Data, "yyyy-MM-dd") & strSimboloData
        TrabVal6 = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSQL6)

        If TrabVal6.Rows.Count <> 0 Then
            'já existe, retorna true
            TemPontoDia = True
        End If
        TrabVal6.Clear()

Fim_TemPontoDia:
        Exit Function

TemPontoDia_ERR:

        If MsgOk = 0 Then
            Exit Function
        Else
            MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' True when HorasEmpregado has a row for that day with a CodigoFalta. On error it returns
    ''' False, showing a message only when MsgOk is not 0.
    ''' </summary>
    Public Function TemFaltaDia(ByVal lngNumeroEmpregado As Long, ByVal Data As Date) As Boolean


        On Error GoTo TemFaltaDia_ERR

        Dim TrabVal6 As New DataTable
        Dim strSQL6 As String

        TemFaltaDia = False

        strSQL6 = " SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data " & _
           "FROM HorasEmpregado WHERE HorasEmpregado.NumeroEmpregado = " & Str(lngNumeroEmpregado) & _
           " And HorasEmpregado.Data='" & Format(Data, "yyyy-MM-dd") & "' And Not HorasEmpregado.CodigoFalta is null"
        TrabVal6 = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSQL6)

        If TrabVal6.Rows.Count <> 0 Then
            'já existe, retorna true
            TemFaltaDia = True
        End If
        TrabVal6.Clear()

Fim_TemFaltaDia:
        Exit Function

TemFaltaDia_ERR:

        If MsgOk = 0 Then
            Exit Function
        Else
            MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Fills Ficheiros with the names matching nomeFicheiro, prefixed with the folder from
    ''' Funcoes.verPath when there is one, and leaves out the two log file names tested below; the
    ''' return value is always "". A first Dir pass counts every match to size the array, so there
    ''' is always at least one empty slot at the end. With three plain files, the third being
    ''' ErrosWS.txt, the array gets four slots and only the first two are filled.
    ''' </summary>
    Public Function VerFicheiros(ByVal nomeFicheiro As String, ByRef Ficheiros() As String, Optional ByVal verDir As Boolean = False) As String

        On Error GoTo existeFicheiro_ERR

        Dim NumFicheiros As Integer = 0
        Dim File0 As String
        VerFicheiros = ""

        If verDir = False Then
            File0 = Dir(nomeFicheiro, FileAttribute.Directory)
        Else
            File0 = Dir(nomeFicheiro)
        End If

        If Not File0 = "" Then
            While Not File0 = ""
                File0 = Dir()
                NumFicheiros += 1
            End While

            ReDim Ficheiros(NumFicheiros)

            NumFicheiros = 0

            File0 = Dir(nomeFicheiro, FileAttribute.Normal)

            ' The first name is stored bare when verPath gives no folder, even if it is a log
            ' file, and with the folder otherwise. A skipped log file steps the index back, so the
            ' next name reuses that slot.
            If Funcoes.verPath(nomeFicheiro) = "" Then
                Ficheiros(NumFicheiros) = File0
            ElseIf Not (File0 = "WelnoLia_Log.txt" Or File0 = "ErrosWS.txt") Then
                Ficheiros(NumFicheiros) = Funcoes.verPath(nomeFicheiro) & "\" & File0
            Else
                NumFicheiros -= 1
            End If

            ' The last pass increments the index for the final empty Dir result without storing
            ' anything, which leaves the trailing slot empty.
            While File0 <> ""
                NumFicheiros = NumFicheiros + 1
                File0 = Dir()
                If File0 = "WelnoLia_Log.txt" Or File0 = "ErrosWS.txt" Then
                    NumFicheiros -= 1
                ElseIf Not File0 = "" Then
                    Ficheiros(NumFicheiros) = Funcoes.verPath(nomeFicheiro) & "\" & File0
                End If
            End While
        Else
            ' With no match, the array is redimensioned to a single empty slot.
            ReDim Ficheiros(NumFicheiros)
        End If

Fim_existeFicheiro:
        Exit Function
' With MsgOk 0 the error is logged; otherwise the function simply ends, returning "".
existeFicheiro_ERR:
        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " " & Err.Description)
            Exit Function
        End If
    End Function

    Public Function ArquivarFicheiro2(ByVal nomeFicheiro As String, ByVal dtData As Date, ByVal Directoria_Arquivo As String, ByVal strExtensao As String) As Boolean
        '====================================================================
        '=            Rotina para Guardar Ficheiro Copiado na Pasta         =
        '= Parâmetros: Nome do Ficheiro A Guardar, Data a guardar os dados =
        '= Retorno = False Ocorreu um erro, True - Ok                       =
        '====================================================================


        On Error Resume Next

        ' Under On Error Resume Next a failing step does not stop the routine; success is judged
        ' only by whether the copy exists afterwards.
        ArquivarFicheiro2 = True

        Dim NomeArquivo As String
        Dim ContadorLV As Integer

        If Directoria_Arquivo = "" Then
            'se directoria arquivar estiver vazia, copia para o mesmo local do ficheiro
            Directoria_Arquivo = Funcoes.verPath(nomeFicheiro)
        End If

        ' The archive name is F, then the last two digits of the year (Mid of the four-digit Year
        ' from position 3), then the month and day each passed through rshift with "0" and 2, then
        ' strExtensao.
        NomeArquivo = Directoria_Arquivo & "\F" & Mid(Year(dtData), 3, 2) & FuncoesWeb.rshift(Month(dtData), "0", 2) & FuncoesWeb.rshift(DatePart(DateInterval.Day, dtData), "0", 2) & strExtensao
        'Normaliza Nome para Nova Extensão
        ContadorLV = 65
        ' While the name exists, a letter is inserted before the extension, starting with Chr(65),
        ' "A", and replacing the previous letter on each retry: name.txt, then nameA.txt, then
        ' nameB.txt.
        While Dir(NomeArquivo) <> ""
            If ContadorLV = 65 Then
                NomeArquivo = FuncoesWeb.StrTran(NomeArquivo, strExtensao, Chr(ContadorLV) & strExtensao, 0, 0)
            Else
                NomeArquivo = FuncoesWeb.StrTran(NomeArquivo, Chr(ContadorLV - 1) & strExtensao, Chr(ContadorLV) & strExtensao, 0, 0)
            End If
            ContadorLV += 1
        End While

        ' The folder is created only after a free name is chosen; Dir on a missing folder returns
        ' "", so in that case the loop above ends at once.
        If Dir(Directoria_Arquivo, FileAttribute.Directory) = "" Then 'cria directoria se não existir
            MkDir(Directoria_Arquivo)
        End If
        FileCopy(nomeFicheiro, NomeArquivo)
        If Dir(NomeArquivo) = "" Then
            ArquivarFicheiro2 = False
        End If
        ' The source is deleted only when the copy was found, so a failed copy leaves the original
        ' in place.
        If ArquivarFicheiro2 = True Then Kill(nomeFicheiro)

    End Function

End Module
