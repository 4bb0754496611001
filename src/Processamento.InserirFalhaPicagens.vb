' Creates automatic punch records for employees whose day in the given range has an odd number of
' punches, at one of four schedule points chosen by Periodo: 1 for the entry, 2 for the start of
' the break, 3 for the end of the break, and 4 for the exit. The method builds a chain of nested
' SQL strings and combines them into one final query for that Periodo. That query joins scheduled
' times, break windows and odd-day punches, and is run through LigacaoFastOLEDB.FastExecReader.
' The result rows are then walked in groups of one employee and one day. Each group's punch times
' are compared with the schedule, TemPontoEntre is asked whether a punch already lies near the
' candidate time, and InserirNovoPonto is called if none does. Once an insertion sets blnFalha,
' later rows of the same group are skipped. Errors are logged or shown and the function returns
' False; a completed pass returns True.
Imports WatchComm
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.OLEDB


Partial Module Processamento

#Region "PROCESSAMENTO PICAGENS 2.0"

       ''' <summary>
       ''' Cria picagens automáticas "Falha de Picagem"
       ''' </summary>
       ''' <param name="Periodo">1-InserirPontosImparesEntrada, 2-InserirPontosImparesSaidaInicioAlmoco, 3-InserirPontosImparesSaidaFimAlmoco, 4-InserirPontosImparesSaida</param>
       Public Function InserirFalhaPicagens(ByVal Periodo As Byte, ByVal lngEmpregadoIni As Long, ByVal lngEmpregadoFim As Long, ByVal dtDataInicio As Date, ByVal dtDataFim As Date, ByVal blnObras As Boolean) As Boolean
           ' The final query picked by Select Case Periodo. It stays empty when Periodo is not 1
           ' to 4, because no Case matches.
           Dim strSql As String = ""
           ' Replaced by the DataTable that FastExecReader returns. Rows are read by column name,
           ' and the column set depends on which Case built strSql.
           Dim rs As New DataTable
           ' Row index of the For loop. The Periodo 2 and Periodo 3 branches advance it by one to
           ' peek at the next row, then step it back before the loop's Next.
           Dim i As Integer
           ' Data of the current row, passed to TemPontoEntre as the day to search.
           Dim dtData As Date
           ' Despite its name, this holds the Hora of the previous row in the same employee-day
           ' group. Nothing means the current row is the first of its group; the Periodo 2 and 3
           ' branches test this.
           Dim dtDiaAnterior As Date
           ' Lower bound of the plus or minus one hour search window used in Periodo 1 and 4.
           Dim dtHoraAnterior As Date
           ' Employee number of the previous row. It starts at 0, so the first row always looks
           ' like a new employee unless its number is also 0.
           Dim lngEmpregadoAnt As Long
           ' Set once a punch has been inserted for the current group, so the remaining rows of
           ' that employee and day are not examined. It is reset at each group change.
           Dim blnFalha As Boolean
           ' Stage marker. TrataErro writes it into the log line, showing how far the method got
           ' before an error: 1 is query execution, 3 to 6 are the Periodo branches and 7 is the
           ' end-of-row bookkeeping.
           Dim bTrys As Integer
           ' MaximoHoras of the break as a time of day. Periodo 2 halves it to find the point in
           ' the break after which a punch counts as a late lunch exit.
           Dim dtHorarioPodeSair As Date
           ' Break start for the current group, read from the InicioAlmoco column in Periodo 3 and
           ' 4. It holds Nothing when the column is DBNull.
           Dim dtInicioAlmoco As Date
           ' Break end for the current group, read from the FimAlmoco column in Periodo 1 and 2.
           ' Nothing means no break was found for that day.
           Dim dtFimAlmoco As Date
           ' Upper bound of the plus or minus one hour search window in Periodo 1 and 4.
           Dim dtHoraPodeSair As Date
           ' Periodo 3 result of InicioObraAposAlmoco. It replaces dtPontoSaida only when it is
           ' not Nothing.
           Dim dtInicioObra As Date
           ' Computed time of the punch to insert in Periodo 2 and 3. It is clamped against
           ' Horario before use.
           Dim dtPontoSaida As Date

           ' Pairs each DiasProcessamento day with the TurnoDataFiltrado row whose DataInicio to
           ' DataFim range contains it, giving Turno, Data, Horario and DiadeSemana.
           Dim strSqlTurnoDataFiltrado As String
           ' Scheduled period start per employee and processed day. It is built as a UNION of a
           ' direct schedule assignment branch and a shift-based branch, and is used as
           ' qryHorarioEntradaSub.
           Dim strSqlHorarioPeriodos As String
           ' Parenthesised derived table of Ponto rows on days whose DiasProcEmpregado.RegistosDia
           ' is odd, limited to dtDataInicio through dtDataFim. It is reused as the alias Ponto in
           ' several queries below.
           Dim strSqlPontosDia As String
           ' Schedule start rows LEFT JOINed to that day's odd-day punches, so a scheduled start
           ' with no punch still appears with a null PontoEntrada. Min picks the earliest punch
           ' and collapses the remaining columns.
           Dim strSqlHorarioEntrada As String
           ' Counts the non-cancelled punches (Anulado = 0) per employee and day in the range,
           ' ignoring employee numbers below 1.
           Dim strSqlPontosDiaImpares As String
           ' Keeps only the days whose live punch count is odd. For example, 3 punches gives 3 % 2
           ' = 1 and is kept, while 4 gives 0 and is dropped.
           Dim strSqlPontosDiaTrue As String
           ' DiasProcEmpregado rows with an odd RegistosDia whose Inicio falls in the range. These
           ' are the days on which a punch may be missing.
           Dim strSqlPontoDiasProcEmpregadoTrue As String
           ' Every punch of a day that is odd both in DiasProcEmpregado and in the live Ponto
           ' count, together with that day's Horario, TipoHorario and InserirPontosEmFalta.
           Dim strSqlPontoDia As String
           ' Earliest DataHora per employee and day from the odd-day punches. This becomes the
           ' Hora compared against the scheduled entry in Periodo 1.
           Dim strSqlPontosImparesEntrada As String
           ' Schedule periods whose period type has TipoHoras = -1. Only these periods feed the
           ' break queries strSqlHorariosPeriodosRefTrue and strSqlPerido.
           Dim strSqlHorariosPeriodosRef As String
           ' Shift calendar rows restricted to those overlapping the requested dates. It is
           ' embedded in the shift branches of the break queries.
           Dim strSqlTurnoData As String
           ' Break end per odd day: Inicio shifted by DiaFim days plus the hour and minute of
           ' HoraFim, with ToleranciaFim as Tolerancia. The second UNION branch covers employees
           ' whose HorarioEmpregado.Horario is Null, taking the break from the shift's schedule
           ' for that day or from a period with Horario 0.
           Dim strSqlHorariosPeriodosRefTrue As String
           ' Joins the earliest punch of each odd day with the scheduled entry. FimAlmoco is read
           ' by a correlated subquery from qryHorarioSaidaAlmoco by name in the database.
           Dim strSqlPrincipalImparEntrada As String
           ' Break start per odd day, built like strSqlHorariosPeriodosRefTrue but from
           ' HoraInicio, DiaInicio and ToleranciaInicio. It is used under the alias
           ' qryHorarioEntradaAlmoco.
           Dim strSqlPerido As String
           ' Every odd-day punch joined to strSqlPontoDia on employee and date only. A day with n
           ' punches therefore yields n rows per punch, and the GROUP BY in Case 2 and Case 3
           ' collapses them to one row per distinct Hora.
           Dim strSqlPrincipalHorarioPonto As String
           ' Periodo 2 source: each punch's DataHoraHorario as Hora, the break start as Horario,
           ' that break's MinimoHoras and MaximoHoras, and the break end as FimAlmoco.
           Dim strSqlPrincipalPontoImparesEntrada As String
           ' Periodo 3 source: each punch's DataHoraHorario as Hora, the break end as Horario with
           ' its MinimoHoras and MaximoHoras, and the break start as InicioAlmoco.
           Dim strSqlPrincipalPontoImparesSaidaInicioAlmoco As String
           ' Scheduled period end per employee and processed day, mirroring strSqlHorarioPeriodos
           ' but built from HoraFim, DiaFim and ToleranciaFim.
           Dim strSqlHorarioSaidaSub As String
           ' Scheduled end rows LEFT JOINed to the odd-day punches. Max gives the latest punch as
           ' PontoSaida and collapses the other columns.
           Dim strSqlHorarioSaida As String
           ' Latest DataHora per employee and day from the odd-day punches. This becomes the Hora
           ' compared against the scheduled exit in Periodo 4.
           Dim strSqlPontoImparesHorario As String
           ' Joins the latest punch with the scheduled end. InicioAlmoco is read by a correlated
           ' subquery from qryHorarioEntradaAlmoco by name.
           Dim strSqlPontosImparesHorarioSaida As String

           ' Any runtime error jumps to TrataErro, which leaves the function result at False.
           On Error GoTo TrataErro

           ' Stage 0 means the error, if any, happened while building the queries.
           bTrys = 0
           ' The result stays False unless the method reaches Return True, so both the early exit
           ' and an error report failure.
           InserirFalhaPicagens = False

           ' A Date set to Nothing equals Date.MinValue. If either bound was not supplied, the
           ' method exits returning False and inserts nothing.
           If dtDataInicio = Nothing Or dtDataFim = Nothing Then
               Exit Function
           End If


           'TURNODATAFILTRADO 
           strSqlTurnoDataFiltrado = "SELECT TurnoDataFiltrado.Turno, DiasProcessamento.Dia AS Data, TurnoDataFiltrado.Horario, DiasProcessamento.DiadeSemana " &
           "FROM DiasProcessamento, TurnoDataFiltrado " &
           "WHERE (DiasProcessamento.Dia Between TurnoDataFiltrado.DataInicio And TurnoDataFiltrado.DataFim)"
           'qryTurnoDataHorariosN
           strSqlHorarioPeriodos = "SELECT Pessoal.numeroempregado, " &
                                   " HorarioEmpregado.DataVigor, DiasProcessamento.dia AS Data, " &
                                   " DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodos_0.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodos_0.HoraInicio) ,DateAdd( ""D"", qryHorariosPeriodos_0.DiaInicio, DiasProcessamento.dia))) AS Hora, " &
                                   " Horarios.Tipohorario, Horarios.Horario, qryHorariosPeriodos_0.ToleranciaInicio As Tolerancia, qryHorariosPeriodos_0.MinimoHoras, Horarios.HoraInicioFimDia, Horarios.InserirPontoPrevisto, HorarioEmpregado.Emissor, HorarioEmpregado.OrdemTrabalho, HorarioEmpregado.Oficina, Horarios.ToleranciaPontoPrevisto" &
                                   " FROM qryHorariosPeriodos_0, Horarios, HorarioEmpregado, Pessoal, DiasProcessamento, FixadiasSemana"

           ' Direct assignment branch. It uses the HorarioEmpregado row with the greatest
           ' DataVigor among rows whose Data is on or before the processed day, and a
           ' HorarioEmpregado.Horario of 0 matches any schedule. The day of the week must match
           ' one of FixaDiasSemana's Seg to Fer columns for the row whose Dia equals the period's
           ' DiadeSemana, unless that DiadeSemana is 0. Hora is the processed day plus DiaInicio
           ' days plus HoraInicio's hour and minute; for example, DiaInicio 1 and HoraInicio 22:30
           ' gives 22:30 on the following day.
           strSqlHorarioPeriodos &= " WHERE Pessoal.NumeroEmpregado > 0 And Pessoal.NumeroEmpregado>=" & lngEmpregadoIni & " And Pessoal.NumeroEmpregado <= " & lngEmpregadoFim &
                                   " And Horarios.Horario = qryHorariosPeriodos_0.Horario" &
                                   " and qryHorariosPeriodos_0.DiadeSemana = FixaDiasSemana.Dia And" &
                                   " (DiasProcessamento.DiadeSemana In (Seg, Ter, Qua, Qui, Sex, Sab, Dom, Fer) OR qryHorariosPeriodos_0.DiadeSemana = 0)" &
                                   " and (HorarioEmpregado.Horario = qryHorariosPeriodos_0.Horario or HorarioEmpregado.Horario = 0)" &
                                   " and HorarioEmpregado.NumeroEmpregado =  Pessoal.numeroempregado" &
                                   " and HorarioEmpregado.datavigor = ( SELECT Max(HorarioEmpregado.DataVigor) AS MaxOfDataVigor " &
                                   " FROM HorarioEmpregado  where HorarioEmpregado.Data <= DiasProcessamento.Dia And HorarioEmpregado.NumeroEmpregado =  Pessoal.NumeroEmpregado)"

           ' Shift branch. The schedule comes from qryTurnoDataHorario through
           ' HorarioEmpregado.Turno, and Hora uses the same DiaInicio and HoraInicio arithmetic on
           ' the shift day's Data. UNION drops rows that both branches produce identically.
           strSqlHorarioPeriodos &= " Union " &
                                    "SELECT Pessoal.NumeroEmpregado, " &
                                    " HorarioEmpregado.DataVigor, qryTurnoDataHorario.Data," &
                                    " DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodos_0.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodos_0.HoraInicio) ,DateAdd( ""D"", qryHorariosPeriodos_0.DiaInicio, qryTurnoDataHorario.Data))) As Hora, " &
                                    " Horarios.TipoHorario, Horarios.Horario, qryHorariosPeriodos_0.ToleranciaInicio AS Tolerancia, qryHorariosPeriodos_0.MinimoHoras, " &
                                    " Horarios.HoraInicioFimDia, Horarios.InserirPontoPrevisto, HorarioEmpregado.Emissor, HorarioEmpregado.OrdemTrabalho, " &
                                    " HorarioEmpregado.Oficina, Horarios.ToleranciaPontoPrevisto" &
                                    " FROM (HorarioEmpregado INNER JOIN (HorariosTiposPeriodos INNER JOIN ((Horarios INNER JOIN qryTurnoDataHorario ON Horarios.Horario = qryTurnoDataHorario.Horario) INNER JOIN (FixaDiasSemana INNER JOIN qryHorariosPeriodos_0 ON FixaDiasSemana.Dia = qryHorariosPeriodos_0.DiaDeSemana) ON Horarios.Horario = qryHorariosPeriodos_0.Horario) ON HorariosTiposPeriodos.TipoPeriodo = qryHorariosPeriodos_0.TipoPeriodo) ON HorarioEmpregado.Turno = qryTurnoDataHorario.Turno) INNER JOIN Pessoal ON HorarioEmpregado.NumeroEmpregado = Pessoal.NumeroEmpregado"

           ' This branch requires Pessoal.Processar <> 0 and a HorarioEmpregado.Data no later than
           ' the shift day. The first branch instead requires NumeroEmpregado > 0. Both apply the
           ' employee range.
           strSqlHorarioPeriodos &= " WHERE Pessoal.Processar<>0 And Pessoal.NumeroEmpregado>=" & lngEmpregadoIni & " And Pessoal.NumeroEmpregado <= " & lngEmpregadoFim &
                                    " AND ( (((Horarios.Horario)>0 And HorarioEmpregado.Data <= qryTurnoDataHorario.Data AND (Horarios.Horario)=qryHorariosPeriodos_0.Horario) AND ((qryTurnoDataHorario.DiadeSemana) In (Seg,Ter,Qua,Qui,Sex,Sab,Dom,Fer)) AND ((qryHorariosPeriodos_0.DiaDeSemana)=FixaDiasSemana.Dia) AND ((HorariosTiposPeriodos.TipoPeriodo)=qryHorariosPeriodos_0.TipoPeriodo)) OR (((Horarios.Horario)=qryHorariosPeriodos_0.Horario)  AND ((qryHorariosPeriodos_0.DiaDeSemana)=0 And (qryHorariosPeriodos_0.DiaDeSemana)=FixaDiasSemana.Dia) AND ((HorariosTiposPeriodos.TipoPeriodo)=qryHorariosPeriodos_0.TipoPeriodo)))"


           'dá os pontos existentes
           strSqlPontosDia = "(Select Ponto.* From Ponto Inner Join DiasProcEmpregado On Ponto.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado " &
                            "AND Ponto.Data = DiasProcEmpregado.Inicio " &
                            "Where DiasProcEmpregado.RegistosDia % 2 <> 0 " &
                            "And Ponto.Data>='" & Format(dtDataInicio, "yyyy-MM-dd") & "' " &
                            "And Ponto.Data<='" & Format(dtDataFim, "yyyy-MM-dd") & "')"

           'qryHorarioEntrada
           strSqlHorarioEntrada = "SELECT qryHorarioEntradaSub.NumeroEmpregado, qryHorarioEntradaSub.DataVigor, qryHorarioEntradaSub.Data, " &
                    "qryHorarioEntradaSub.Hora AS Horario, qryHorarioEntradaSub.TipoHorario, " &
                    "Min(Ponto.DataHoraHorario) AS PontoEntrada, Min(qryHorarioEntradaSub.Tolerancia) AS Tolerancia, " &
                    "Min(qryHorarioEntradaSub.MinimoHoras) AS MinimoHoras, Min(qryHorarioEntradaSub.HoraInicioFimDia) AS HoraInicioFimDia, " &
                    "Min(qryHorarioEntradaSub.InserirPontoPrevisto) AS InserirPontoPrevisto, qryHorarioEntradaSub.ToleranciaPontoPrevisto, " &
                    "Min(qryHorarioEntradaSub.Emissor) AS Emissor, Min(qryHorarioEntradaSub.OrdemTrabalho) AS OrdemTrabalho, " &
                    "Min(qryHorarioEntradaSub.Oficina) AS Oficina " &
                    "FROM (" & strSqlHorarioPeriodos & ") As qryHorarioEntradaSub" &
                    " LEFT JOIN (" & strSqlPontosDia & ") As Ponto" &
                    " ON (qryHorarioEntradaSub.Data = Ponto.Data) AND (qryHorarioEntradaSub.numeroempregado = Ponto.NumeroEmpregado)" &
                    " GROUP BY qryHorarioEntradaSub.NumeroEmpregado, qryHorarioEntradaSub.DataVigor, qryHorarioEntradaSub.Data, qryHorarioEntradaSub.Hora, qryHorarioEntradaSub.TipoHorario, qryHorarioEntradaSub.ToleranciaPontoPrevisto"

           'PARA FALHA SAIDA FIM , SAIDA INICIO ALMOCO, ENTRADA FIM ALMOCO
           'qryPontoRegistosDia
           strSqlPontosDiaImpares = "SELECT Ponto.NumeroEmpregado, Ponto.Data, Count(Ponto.DataHora) AS NumeroPicagens " &
                           " FROM Ponto  Where (Ponto.Anulado = 0 And Ponto.NumeroEmpregado >= 1) And Ponto.Data>='" & Format(dtDataInicio, "yyyy-MM-dd") & "' And Ponto.Data<='" & Format(dtDataFim, "yyyy-MM-dd") & "'" &
                           " Group By Ponto.NumeroEmpregado, Ponto.Data"
           'qryPontoRegistosImpares
           strSqlPontosDiaTrue = "SELECT qryPontoRegistosDia.NumeroEmpregado, qryPontoRegistosDia.Data, qryPontoRegistosDia.NumeroPicagens " &
                                   "FROM (" & strSqlPontosDiaImpares & ") As qryPontoRegistosDia " &
                                   "WHERE qryPontoRegistosDia.NumeroPicagens % 2 <> 0"

           'condições para as falhas
           strSqlPontoDiasProcEmpregadoTrue = "(Select * From DiasProcEmpregado Where DiasProcEmpregado.RegistosDia % 2 <> 0" &
                                              " And DiasProcEmpregado.Inicio>='" & Format(dtDataInicio, "yyyy-MM-dd") & "' And DiasProcEmpregado.Inicio<='" & Format(dtDataFim, "yyyy-MM-dd") & " ')"

           'qryPontoRegistosImparesHorario
           strSqlPontoDia = "SELECT Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHora, Ponto.DataHoraHorario, Ponto.Manual, DiasProcEmpregado.Horario, Horarios.TipoHorario, Horarios.InserirPontosEmFalta " &
                            "FROM (Horarios INNER JOIN (" & strSqlPontoDiasProcEmpregadoTrue & ") As DiasProcEmpregado ON Horarios.Horario = DiasProcEmpregado.Horario) " &
                            "INNER JOIN ((" & strSqlPontosDia & ") As Ponto INNER JOIN (" & strSqlPontosDiaTrue & ") As qryPontoRegistosImpares " &
                            "ON (Ponto.Data = qryPontoRegistosImpares.Data) AND (Ponto.NumeroEmpregado = qryPontoRegistosImpares.NumeroEmpregado) AND (Ponto.Data = qryPontoRegistosImpares.Data)) " &
                            "ON (DiasProcEmpregado.Inicio = qryPontoRegistosImpares.Data) AND (DiasProcEmpregado.NumeroEmpregado = qryPontoRegistosImpares.NumeroEmpregado)"
           ' Only schedules flagged InserirPontosEmFalta and of TipoHorario 1 or 2 can produce
           ' automatic punches. Every query built on strSqlPontoDia inherits this filter.
           strSqlPontoDia &= " Where Horarios.InserirPontosEmFalta<>0 And (Horarios.TipoHorario=1 OR Horarios.TipoHorario=2)"

           'qryPontosImparesEntrada
           strSqlPontosImparesEntrada = "SELECT qryPontoRegistosImparesHorario.NumeroEmpregado, qryPontoRegistosImparesHorario.Data, Min(qryPontoRegistosImparesHorario.DataHora) AS Hora, Max(qryPontoRegistosImparesHorario.InserirPontosEmFalta) As InserirPontosEmFalta " &
                                        " FROM (" & strSqlPontoDia & ") As qryPontoRegistosImparesHorario GROUP BY qryPontoRegistosImparesHorario.NumeroEmpregado, qryPontoRegistosImparesHorario.Data"

           'qryHorariosPeriodosRef
           strSqlHorariosPeriodosRef = "SELECT HorariosPeriodos.Horario, HorariosPeriodos.TipoPeriodo, HorariosPeriodos.DiaDeSemana, HorariosPeriodos.HoraInicio, HorariosPeriodos.FlexInicio, " &
                                       "HorariosPeriodos.ToleranciaInicio, HorariosPeriodos.HoraFim, HorariosPeriodos.FlexFim, HorariosPeriodos.ToleranciaFim, " &
                                       "HorariosPeriodos.MinimoHoras, HorariosPeriodos.MaximoHoras, HorariosPeriodos.DiaInicio, HorariosPeriodos.DiaFim, HorariosPeriodos.Oficina " &
                                       "FROM HorariosTiposPeriodos INNER JOIN HorariosPeriodos ON HorariosTiposPeriodos.TipoPeriodo = HorariosPeriodos.TipoPeriodo " &
                                       "WHERE HorariosTiposPeriodos.TipoHoras=-1"
           ' Only TurnoData rows that overlap the requested range are kept. A shift row that
           ' starts before dtDataInicio or ends after dtDataFim is still seen by the shift
           ' branches of the lunch queries.
           strSqlTurnoData = "(Select * From TurnoData Where TurnoData.DataInicio<='" & Format(dtDataFim, "yyyy-MM-dd") & "' And TurnoData.DataFim>='" & Format(dtDataInicio, "yyyy-MM-dd") & " ')"

           'Horarios---------------------------------------------------------------------------------------
           'qryHorarioSaidaAlmoco
           strSqlHorariosPeriodosRefTrue = "SELECT DiasProcEmpregado.numeroempregado, DiasProcEmpregado.Inicio AS Data, " &
                                 " DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodosRef.HoraFim),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodosRef.HoraFim) ,DateAdd(""D"", qryHorariosPeriodosRef.DiaFim, DiasProcEmpregado.Inicio))) AS Horario, " &
                                 "Horarios.Tipohorario, qryHorariosPeriodosRef.MinimoHoras, qryHorariosPeriodosRef.MaximoHoras, qryHorariosPeriodosRef.ToleranciaFim As Tolerancia, Horarios.HoraInicioFimDia, " &
                                 " Horarios.InserirPontoPrevisto, Horarios.AnularTempDuranteRefeicao, Horarios.InserirPontosEmFalta " &
                                 " FROM (" & strSqlHorariosPeriodosRef & ") As qryHorariosPeriodosRef, Horarios, horarioempregado, (" & strSqlPontoDiasProcEmpregadoTrue & ") As DiasProcEmpregado" &
                                 " WHERE DiasProcEmpregado.NumeroEmpregado > 0 And Horarios.Horario = qryHorariosPeriodosRef.Horario and" &
                                 "  qryHorariosPeriodosRef.DiadeSemana =  DiasProcEmpregado.DiadeSemana and (HorarioEmpregado.Horario = qryHorariosPeriodosRef.Horario or HorarioEmpregado.Horario = 0) and HorarioEmpregado.NumeroEmpregado =  DiasProcEmpregado.numeroempregado" &
                                 " and HorarioEmpregado.datavigor = ( SELECT Max(horarioempregado.DataVigor) AS MaxOfDataVigor" &
                                 " FROM horarioempregado  where horarioempregado.DataVigor <= DiasProcEmpregado.Inicio And horarioempregado.NumeroEmpregado =  DiasProcEmpregado.NumeroEmpregado" &
                                 " ) UNION" &
                                 " SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio AS Data, " &
                                 " DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodosRef.HoraFim),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodosRef.HoraFim) ,DateAdd(""D"", qryHorariosPeriodosRef.DiaFim, DiasProcEmpregado.Inicio))) AS Horario, " &
                                 "Horarios.TipoHorario, qryHorariosPeriodosRef.MinimoHoras, qryHorariosPeriodosRef.MaximoHoras, qryHorariosPeriodosRef.ToleranciaFim As Tolerancia, Horarios.HoraInicioFimDia, " &
                                 " Horarios.InserirPontoPrevisto, Horarios.AnularTempDuranteRefeicao, Horarios.InserirPontosEmFalta" &
                                 " FROM (" & strSqlHorariosPeriodosRef & ") As qryHorariosPeriodosRef, Horarios, horarioempregado, (" & strSqlPontoDiasProcEmpregadoTrue & ") As DiasProcEmpregado" &
                                 " WHERE DiasProcEmpregado.NumeroEmpregado > 0 And (((Horarios.Horario)=qryHorariosPeriodosRef.[Horario]) AND ((qryHorariosPeriodosRef.Horario)=(select TurnoData.Horario From (" & strSqlTurnoData & ") As TurnoData where TurnoData.DataInicio <= DiasProcEmpregado.Inicio and TurnoData.DataFim >= DiasProcEmpregado.Inicio and TurnoData.Turno = HorarioEmpregado.Turno) Or (qryHorariosPeriodosRef.Horario)=0) AND ((qryHorariosPeriodosRef.DiaDeSemana) = DiasProcEmpregado.DiadeSemana) AND ((horarioempregado.NumeroEmpregado)=DiasProcEmpregado.numeroempregado) AND (horarioempregado.Horario) Is Null) AND ((horarioempregado.DataVigor)=(SELECT Max(horarioempregado.DataVigor) AS MaxOfDataVigor FROM horarioempregado where horarioempregado.DataVigor <= DiasProcEmpregado.Inicio And horarioempregado.NumeroEmpregado =  DiasProcEmpregado.NumeroEmpregado ))"

           'qryPontosImparesEntradaHorario
           strSqlPrincipalImparEntrada = "SELECT qryPontosImparesEntrada.NumeroEmpregado, qryPontosImparesEntrada.Data, qryPontosImparesEntrada.Hora, qryHorarioEntrada.Horario, qryHorarioEntrada.Tolerancia, qryHorarioEntrada.TipoHorario, (Select qryHorarioSaidaAlmoco.Horario From qryHorarioSaidaAlmoco Where qryHorarioSaidaAlmoco.Data = qryPontosImparesEntrada.Data AND qryHorarioSaidaAlmoco.numeroempregado = qryPontosImparesEntrada.NumeroEmpregado) AS FimAlmoco, qryPontosImparesEntrada.InserirPontosEmFalta " &
                         "FROM (" & strSqlHorarioEntrada & ") As qryHorarioEntrada INNER JOIN (" & strSqlPontosImparesEntrada & ") As qryPontosImparesEntrada ON (qryHorarioEntrada.Data = qryPontosImparesEntrada.Data) AND (qryHorarioEntrada.NumeroEmpregado = qryPontosImparesEntrada.NumeroEmpregado)"


           'qryHorarioEntradaAlmoco
           strSqlPerido = "SELECT DiasProcEmpregado.numeroempregado, DiasProcEmpregado.Inicio AS Data, " &
                           " DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodosRef.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodosRef.HoraInicio) ,DateAdd(""D"", qryHorariosPeriodosRef.DiaInicio, DiasProcEmpregado.Inicio))) AS Horario, " &
                           "Horarios.Tipohorario, qryHorariosPeriodosRef.MinimoHoras, qryHorariosPeriodosRef.MaximoHoras, qryHorariosPeriodosRef.ToleranciaInicio As Tolerancia, Horarios.HoraInicioFimDia, " &
                           " Horarios.InserirPontoPrevisto, Horarios.ToleranciaPontoPrevisto, Horarios.AnularTempDuranteRefeicao, Horarios.InserirPontosEmFalta" &
                           " FROM (" & strSqlHorariosPeriodosRef & ") As qryHorariosPeriodosRef, Horarios, horarioempregado, (" & strSqlPontoDiasProcEmpregadoTrue & ") As DiasProcEmpregado" &
                           " WHERE DiasProcEmpregado.NumeroEmpregado > 0 And Horarios.Horario = qryHorariosPeriodosRef.Horario and" &
                           "  qryHorariosPeriodosRef.DiadeSemana =  DiasProcEmpregado.DiadeSemana and (HorarioEmpregado.Horario = qryHorariosPeriodosRef.Horario or HorarioEmpregado.Horario = 0) and HorarioEmpregado.NumeroEmpregado =  DiasProcEmpregado.numeroempregado" &
                           " and HorarioEmpregado.datavigor = ( SELECT Max(horarioempregado.DataVigor) AS MaxOfDataVigor" &
                           " FROM horarioempregado  where horarioempregado.DataVigor <= DiasProcEmpregado.Inicio And horarioempregado.NumeroEmpregado =  DiasProcEmpregado.NumeroEmpregado) UNION" &
                           " SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio AS Data, " &
                           " DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodosRef.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodosRef.HoraInicio) ,DateAdd(""D"", qryHorariosPeriodosRef.DiaInicio, DiasProcEmpregado.Inicio))) AS Horario, " &
                           "Horarios.TipoHorario, qryHorariosPeriodosRef.MinimoHoras, qryHorariosPeriodosRef.MaximoHoras, qryHorariosPeriodosRef.ToleranciaInicio As Tolerancia, Horarios.HoraInicioFimDia, " &
                           " Horarios.InserirPontoPrevisto, Horarios.ToleranciaPontoPrevisto, Horarios.AnularTempDuranteRefeicao, Horarios.InserirPontosEmFalta" &
                           " FROM (" & strSqlHorariosPeriodosRef & ") As qryHorariosPeriodosRef, Horarios, horarioempregado, (" & strSqlPontoDiasProcEmpregadoTrue & ") As DiasProcEmpregado" &
                           " WHERE DiasProcEmpregado.NumeroEmpregado > 0 And (((Horarios.Horario)=qryHorariosPeriodosRef.[Horario]) AND ((qryHorariosPeriodosRef.Horario)=(select TurnoData.Horario From (" & strSqlTurnoData & ") As TurnoData where TurnoData.DataInicio <= DiasProcEmpregado.Inicio and TurnoData.DataFim >= DiasProcEmpregado.Inicio and TurnoData.Turno = HorarioEmpregado.Turno) Or (qryHorariosPeriodosRef.Horario)=0) AND ((qryHorariosPeriodosRef.DiaDeSemana) = DiasProcEmpregado.DiadeSemana) AND ((horarioempregado.NumeroEmpregado)=DiasProcEmpregado.numeroempregado) AND (horarioempregado.Horario) Is Null) AND ((horarioempregado.DataVigor)=(SELECT Max(horarioempregado.DataVigor) AS MaxOfDataVigor FROM horarioempregado where horarioempregado.DataVigor <= DiasProcEmpregado.Inicio And horarioempregado.NumeroEmpregado =  DiasProcEmpregado.NumeroEmpregado ))"

           'qryPontosImpares
           strSqlPrincipalHorarioPonto = "SELECT Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHora, Ponto.DataHoraHorario, Ponto.Manual, qryPontoRegistosImparesHorario.Horario, qryPontoRegistosImparesHorario.TipoHorario, qryPontoRegistosImparesHorario.InserirPontosEmFalta " &
                        "FROM (" & strSqlPontosDia & ") As Ponto INNER JOIN (" & strSqlPontoDia & ") As qryPontoRegistosImparesHorario ON Ponto.Data = qryPontoRegistosImparesHorario.Data AND Ponto.NumeroEmpregado = qryPontoRegistosImparesHorario.NumeroEmpregado"

           'qryPontosImparesSaidaInicioAlmoco
           strSqlPrincipalPontoImparesEntrada = "SELECT qryPontosImpares.NumeroEmpregado, qryPontosImpares.Data, qryPontosImpares.DataHoraHorario AS Hora, qryHorarioEntradaAlmoco.Horario, qryHorarioEntradaAlmoco.MinimoHoras, qryHorarioEntradaAlmoco.MaximoHoras, qryHorarioSaidaAlmoco.Horario AS FimAlmoco, qryPontosImpares.InserirPontosEmFalta " &
                                                "FROM (" & strSqlHorariosPeriodosRefTrue & ") As qryHorarioSaidaAlmoco INNER JOIN ((" & strSqlPerido & ") As qryHorarioEntradaAlmoco INNER JOIN (" & strSqlPrincipalHorarioPonto & ") As qryPontosImpares ON (qryHorarioEntradaAlmoco.Data = qryPontosImpares.Data) AND (qryHorarioEntradaAlmoco.numeroempregado = qryPontosImpares.NumeroEmpregado)) ON (qryHorarioSaidaAlmoco.Data = qryPontosImpares.Data) AND (qryHorarioSaidaAlmoco.numeroempregado = qryPontosImpares.NumeroEmpregado)"

           'qryPontosImparesEntradaFimAlmoco
           strSqlPrincipalPontoImparesSaidaInicioAlmoco = "SELECT qryPontosImpares.NumeroEmpregado, qryPontosImpares.Data, qryPontosImpares.DataHoraHorario AS Hora, qryHorarioSaidaAlmoco.Horario, qryHorarioSaidaAlmoco.MinimoHoras, qryHorarioSaidaAlmoco.MaximoHoras, qryHorarioEntradaAlmoco.Horario AS InicioAlmoco, qryPontosImpares.InserirPontosEmFalta " &
                                                          "FROM (" & strSqlPerido & ") As qryHorarioEntradaAlmoco INNER JOIN ((" & strSqlHorariosPeriodosRefTrue & ") As qryHorarioSaidaAlmoco INNER JOIN (" & strSqlPrincipalHorarioPonto & ") As qryPontosImpares ON (qryHorarioSaidaAlmoco.Data = qryPontosImpares.Data) AND (qryHorarioSaidaAlmoco.numeroempregado = qryPontosImpares.NumeroEmpregado)) ON (qryHorarioEntradaAlmoco.Data = qryPontosImpares.Data) AND (qryHorarioEntradaAlmoco.numeroempregado = qryPontosImpares.NumeroEmpregado)"

           'qryHorarioSaidaSub-------------------------------------------------------------------------------------
           strSqlHorarioSaidaSub = "SELECT Pessoal.numeroempregado, " &
                                   " HorarioEmpregado.DataVigor, DiasProcessamento.dia AS Data, " &
                                   " DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodos_0.HoraFim),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodos_0.HoraFim) ,DateAdd( ""D"", qryHorariosPeriodos_0.DiaFim, DiasProcessamento.dia))) AS Hora, " &
                                   " Horarios.Tipohorario, Horarios.Horario, qryHorariosPeriodos_0.ToleranciaFim As Tolerancia, Horarios.HoraInicioFimDia, " &
                                   " Horarios.InserirPontoPrevisto, HorarioEmpregado.Emissor, HorarioEmpregado.OrdemTrabalho, HorarioEmpregado.Oficina" &
                                   " FROM qryHorariosPeriodos_0, Horarios, HorarioEmpregado, Pessoal, DiasProcessamento, FixaDiasSemana" &
                                " WHERE Pessoal.NumeroEmpregado > 0 And Horarios.Horario = qryHorariosPeriodos_0.Horario And qryHorariosPeriodos_0.DiadeSemana = FixaDiasSemana.Dia And" &
                                   " (DiasProcessamento.DiadeSemana In (Seg, Ter, Qua, Qui, Sex, Sab, Dom, Fer) OR qryHorariosPeriodos_0.DiadeSemana = 0) and (HorarioEmpregado.Horario = qryHorariosPeriodos_0.Horario or HorarioEmpregado.Horario = 0) and HorarioEmpregado.NumeroEmpregado =  Pessoal.numeroempregado " &
                                   " and HorarioEmpregado.datavigor = ( SELECT Max(HorarioEmpregado.DataVigor) AS MaxOfDataVigor" &
                                   " FROM HorarioEmpregado  where HorarioEmpregado.Data <= DiasProcessamento.Dia And HorarioEmpregado.NumeroEmpregado =  Pessoal.NumeroEmpregado )"

           strSqlHorarioSaidaSub &= " UNION " &
                                   "SELECT Pessoal.NumeroEmpregado, " &
                                  " HorarioEmpregado.DataVigor, qryTurnoDataHorario.Data, " &
                                   " DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodos_0.HoraFim),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodos_0.HoraFim) ,DateAdd( ""D"", qryHorariosPeriodos_0.DiaFim, qryTurnoDataHorario.Data))) As Hora, " &
                                  " Horarios.TipoHorario, Horarios.Horario, qryHorariosPeriodos_0.ToleranciaFim AS Tolerancia," &
                                  " Horarios.HoraInicioFimDia, Horarios.InserirPontoPrevisto, HorarioEmpregado.Emissor, HorarioEmpregado.OrdemTrabalho," &
                                  " HorarioEmpregado.Oficina" &
                                  " FROM (HorarioEmpregado INNER JOIN (HorariosTiposPeriodos INNER JOIN ((Horarios INNER JOIN qryTurnoDataHorario ON Horarios.Horario = qryTurnoDataHorario.Horario) INNER JOIN (FixaDiasSemana INNER JOIN qryHorariosPeriodos_0 ON FixaDiasSemana.Dia = qryHorariosPeriodos_0.DiaDeSemana) ON Horarios.Horario = qryHorariosPeriodos_0.Horario) ON HorariosTiposPeriodos.TipoPeriodo = qryHorariosPeriodos_0.TipoPeriodo) ON HorarioEmpregado.Turno = qryTurnoDataHorario.Turno) INNER JOIN Pessoal ON HorarioEmpregado.NumeroEmpregado = Pessoal.NumeroEmpregado" &
                                  " WHERE Pessoal.Processar<>0 AND" &
                                  " ( (((Horarios.Horario)>0 And HorarioEmpregado.Data <= qryTurnoDataHorario.Data AND " &
                                  " (Horarios.Horario)=[qryHorariosPeriodos_0].[Horario]) AND ((qryTurnoDataHorario.DiadeSemana) In ([Seg],[Ter],[Qua],[Qui],[Sex],[Sab],[Dom],[Fer])) AND ((qryHorariosPeriodos_0.DiaDeSemana)=[FixaDiasSemana].[Dia]) AND ((HorariosTiposPeriodos.TipoPeriodo)=[qryHorariosPeriodos_0].[TipoPeriodo])) OR (((Horarios.Horario)=[qryHorariosPeriodos_0].[Horario]) " &
                                  " AND ((qryHorariosPeriodos_0.DiaDeSemana)=0 And (qryHorariosPeriodos_0.DiaDeSemana)=[FixaDiasSemana].[Dia]) AND ((HorariosTiposPeriodos.TipoPeriodo)=[qryHorariosPeriodos_0].[TipoPeriodo])))"

           'qryHorarioSaida
           strSqlHorarioSaida = "SELECT qryHorarioSaidaSub.NumeroEmpregado, qryHorarioSaidaSub.DataVigor, qryHorarioSaidaSub.Data, " &
               " qryHorarioSaidaSub.Hora AS Horario, qryHorarioSaidaSub.TipoHorario, Max(Ponto.DataHoraHorario) AS PontoSaida, Max(qryHorarioSaidaSub.Tolerancia) AS Tolerancia, " &
               " Max(qryHorarioSaidaSub.HoraInicioFimDia) AS HoraInicioFimDia, Max(qryHorarioSaidaSub.InserirPontoPrevisto) AS InserirPontoPrevisto, Max(qryHorarioSaidaSub.Emissor) AS Emissor, " &
               " Max(qryHorarioSaidaSub.OrdemTrabalho) AS OrdemTrabalho, Max(qryHorarioSaidaSub.Oficina) AS Oficina" &
               " FROM (" & strSqlHorarioSaidaSub & ") As qryHorarioSaidaSub" &
               " LEFT JOIN (" & strSqlPontosDia & ") As Ponto" &
               " ON (qryHorarioSaidaSub.numeroempregado = Ponto.NumeroEmpregado) AND (qryHorarioSaidaSub.Data = Ponto.Data)" &
               " GROUP BY qryHorarioSaidaSub.NumeroEmpregado, qryHorarioSaidaSub.DataVigor, qryHorarioSaidaSub.Data, qryHorarioSaidaSub.Hora, qryHorarioSaidaSub.TipoHorario"

           'qryPontosImparesSaida
           strSqlPontoImparesHorario = "SELECT qryPontoRegistosImparesHorario.NumeroEmpregado, qryPontoRegistosImparesHorario.Data, Max(qryPontoRegistosImparesHorario.DataHora) AS Hora, Max(qryPontoRegistosImparesHorario.InserirPontosEmFalta) As InserirPontosEmFalta" &
                                       " FROM (" & strSqlPontoDia & ") As qryPontoRegistosImparesHorario GROUP BY qryPontoRegistosImparesHorario.NumeroEmpregado, qryPontoRegistosImparesHorario.Data"

           'qryPontosImparesSaidaHorario
           strSqlPontosImparesHorarioSaida = "SELECT qryPontosImparesSaida.NumeroEmpregado, qryPontosImparesSaida.Data, qryPontosImparesSaida.Hora, qryHorarioSaida.Horario, qryHorarioSaida.Tolerancia, qryHorarioSaida.TipoHorario, (Select qryHorarioEntradaAlmoco.Horario From qryHorarioEntradaAlmoco Where qryHorarioEntradaAlmoco.Data = qryPontosImparesSaida.Data AND qryHorarioEntradaAlmoco.numeroempregado = qryPontosImparesSaida.NumeroEmpregado) AS InicioAlmoco, qryPontosImparesSaida.InserirPontosEmFalta " &
                                             "FROM (" & strSqlHorarioSaida & ") As qryHorarioSaida INNER JOIN (" & strSqlPontoImparesHorario & ") As qryPontosImparesSaida ON (qryHorarioSaida.Data = qryPontosImparesSaida.Data) AND (qryHorarioSaida.NumeroEmpregado = qryPontosImparesSaida.NumeroEmpregado)"

           ' Chooses the final query. Each Case exposes a different pair of columns (FimAlmoco for
           ' 1 and 2, InicioAlmoco for 3 and 4), which the loop below reads by name.
           Select Case Periodo
               ' Entry failures: Hora is the earliest punch of the day and Horario is the
               ' scheduled start, limited again to the employee and date range and to TipoHorario
               ' 1 or 2.
               Case 1
                   'APENAS FALHAS DO PERIODO NORMAL
                   strSql = "SELECT qryPontosImparesEntradaHorario.NumeroEmpregado, qryPontosImparesEntradaHorario.Data, qryPontosImparesEntradaHorario.Hora, qryPontosImparesEntradaHorario.Horario, qryPontosImparesEntradaHorario.FimAlmoco" &
                   " FROM (" & strSqlPrincipalImparEntrada & ") As qryPontosImparesEntradaHorario" &
                   " WHERE qryPontosImparesEntradaHorario.InserirPontosEmFalta<>0 And qryPontosImparesEntradaHorario.NumeroEmpregado >= " & lngEmpregadoIni & " And qryPontosImparesEntradaHorario.NumeroEmpregado <= " & lngEmpregadoFim & " And qryPontosImparesEntradaHorario.Data >= '" & Format(dtDataInicio, "yyyy-MM-dd") & "' And qryPontosImparesEntradaHorario.Data <= '" & Format(dtDataFim, "yyyy-MM-dd") & "' And (qryPontosImparesEntradaHorario.TipoHorario=1 OR qryPontosImparesEntradaHorario.TipoHorario=2)"

               ' Start-of-break failures: one row per punch of an odd day, with Horario as the
               ' break start and FimAlmoco as the break end.
               Case 2
                   'APENAS FALHAS DE SAIDA INICIO ALMOCO 2.0
                   strSql = "SELECT qryPontosImparesSaidaInicioAlmoco.NumeroEmpregado, qryPontosImparesSaidaInicioAlmoco.Data, qryPontosImparesSaidaInicioAlmoco.Hora, qryPontosImparesSaidaInicioAlmoco.Horario, qryPontosImparesSaidaInicioAlmoco.MinimoHoras, qryPontosImparesSaidaInicioAlmoco.MaximoHoras, qryPontosImparesSaidaInicioAlmoco.FimAlmoco" &
                   " FROM (" & strSqlPrincipalPontoImparesEntrada & ") As qryPontosImparesSaidaInicioAlmoco" &
                   " WHERE qryPontosImparesSaidaInicioAlmoco.InserirPontosEmFalta<>0 And qryPontosImparesSaidaInicioAlmoco.NumeroEmpregado >= " & lngEmpregadoIni & " And qryPontosImparesSaidaInicioAlmoco.NumeroEmpregado <= " & lngEmpregadoFim & " And qryPontosImparesSaidaInicioAlmoco.Data >= '" & Format(dtDataInicio, "yyyy-MM-dd") & "' And qryPontosImparesSaidaInicioAlmoco.Data <= '" & Format(dtDataFim, "yyyy-MM-dd") & "'"
                   ' Removes the duplicate rows created by the employee and date join in
                   ' strSqlPrincipalHorarioPonto, leaving one row per punch time.
                   strSql &= " Group By qryPontosImparesSaidaInicioAlmoco.NumeroEmpregado, qryPontosImparesSaidaInicioAlmoco.Data, qryPontosImparesSaidaInicioAlmoco.Hora, qryPontosImparesSaidaInicioAlmoco.Horario, qryPontosImparesSaidaInicioAlmoco.MinimoHoras, qryPontosImparesSaidaInicioAlmoco.MaximoHoras, qryPontosImparesSaidaInicioAlmoco.FimAlmoco "
                   ' Ordering by employee, date and Hora keeps each day's punches adjacent and in
                   ' time order. The group change test and the one-row lookahead depend on that
                   ' order.
                   strSql &= " Order By qryPontosImparesSaidaInicioAlmoco.NumeroEmpregado, qryPontosImparesSaidaInicioAlmoco.Data, qryPontosImparesSaidaInicioAlmoco.Hora"

               ' End-of-break failures: one row per punch of an odd day, with Horario as the break
               ' end and InicioAlmoco as the break start.
               Case 3
                   'APENAS FALHAS FIM ALMOCO--------------------------------------------------------------
                   strSql = "SELECT qryPontosImparesEntradaFimAlmoco.NumeroEmpregado, qryPontosImparesEntradaFimAlmoco.Data, qryPontosImparesEntradaFimAlmoco.Hora, qryPontosImparesEntradaFimAlmoco.Horario, qryPontosImparesEntradaFimAlmoco.MinimoHoras, qryPontosImparesEntradaFimAlmoco.MaximoHoras, qryPontosImparesEntradaFimAlmoco.InicioAlmoco" &
                   " FROM (" & strSqlPrincipalPontoImparesSaidaInicioAlmoco & ") As qryPontosImparesEntradaFimAlmoco" &
                   " WHERE qryPontosImparesEntradaFimAlmoco.InserirPontosEmFalta<>0 And qryPontosImparesEntradaFimAlmoco.NumeroEmpregado >= " & lngEmpregadoIni & " And qryPontosImparesEntradaFimAlmoco.NumeroEmpregado <= " & lngEmpregadoFim & " And qryPontosImparesEntradaFimAlmoco.Data >= '" & Format(dtDataInicio, "yyyy-MM-dd") & "' And qryPontosImparesEntradaFimAlmoco.Data <= '" & Format(dtDataFim, "yyyy-MM-dd") & "'"
                   ' Collapses the duplicate join rows, as in Case 2.
                   strSql &= " Group By qryPontosImparesEntradaFimAlmoco.NumeroEmpregado, qryPontosImparesEntradaFimAlmoco.Data, qryPontosImparesEntradaFimAlmoco.Hora, qryPontosImparesEntradaFimAlmoco.Horario, qryPontosImparesEntradaFimAlmoco.MinimoHoras, qryPontosImparesEntradaFimAlmoco.MaximoHoras, qryPontosImparesEntradaFimAlmoco.InicioAlmoco"
                   ' Same ordering requirement as Case 2, because the Periodo 3 branches compare
                   ' each punch with the previous one and peek at the next.
                   strSql &= " Order By qryPontosImparesEntradaFimAlmoco.NumeroEmpregado, qryPontosImparesEntradaFimAlmoco.Data, qryPontosImparesEntradaFimAlmoco.Hora"

               ' Exit failures: Hora is the latest punch of the day and Horario is the scheduled
               ' end, limited to TipoHorario 1 or 2.
               Case 4
                   'APENAS FALHAS DE SAIDA--------------------------------------------------------------
                   strSql = "SELECT qryPontosImparesSaidaHorario.NumeroEmpregado, qryPontosImparesSaidaHorario.Data, qryPontosImparesSaidaHorario.Hora, qryPontosImparesSaidaHorario.Horario, qryPontosImparesSaidaHorario.InicioAlmoco" &
                   " FROM (" & strSqlPontosImparesHorarioSaida & ") As qryPontosImparesSaidaHorario" &
                   " WHERE qryPontosImparesSaidaHorario.InserirPontosEmFalta<>0 And qryPontosImparesSaidaHorario.NumeroEmpregado >= " & Str(lngEmpregadoIni) & " AND qryPontosImparesSaidaHorario.NumeroEmpregado <= " & lngEmpregadoFim & " AND qryPontosImparesSaidaHorario.Data >= '" & Format(dtDataInicio, "yyyy-MM-dd") & "' AND qryPontosImparesSaidaHorario.Data <= '" & Format(dtDataFim, "yyyy-MM-dd") & "' And (qryPontosImparesSaidaHorario.TipoHorario=1 OR qryPontosImparesSaidaHorario.TipoHorario=2)"

                   ' Groups rows by employee and date so that group changes are detected; within a
                   ' day, rows are sorted by scheduled end.
                   strSql &= " Order By qryPontosImparesSaidaHorario.NumeroEmpregado, qryPontosImparesSaidaHorario.Data, qryPontosImparesSaidaHorario.Horario"
           End Select
           ' Stage 1 covers running the built query.
           bTrys = 1
           ' The whole result is loaded into a DataTable before any punch is inserted, so the
           ' inserts made below do not appear in rs.
           rs = LigacaoFastOLEDB.FastExecReader(strSql)
           ' Stage 2 covers reading the group header columns.
           bTrys = 2
           ' With no rows nothing is inserted, and the method still returns True.
           If rs.Rows.Count <> 0 Then
               ' No previous punch before the first row.
               dtDiaAnterior = Nothing
               ' The loop bound is evaluated once. Inner branches may move i forward to look at
               ' the next row but always move it back before Next.
               For i = 0 To rs.Rows.Count - 1
                   ' Data of this row, passed to TemPontoEntre below.
                   dtData = rs.Rows(i).Item("Data")
                   ' Starts a new group when the day of the month or the employee differs from the
                   ' previous row. On the first row lngEmpregadoAnt is 0, so any nonzero employee
                   ' number forces a reset.
                   If rs.Rows(i).Item("Data").day <> dtDiaAnterior.Day Or lngEmpregadoAnt <> rs.Rows(i).Item("NumeroEmpregado") Then
                       ' Clearing the previous punch makes the Periodo 2 and 3 branches treat this
                       ' row as the group's first punch.
                       dtDiaAnterior = Nothing
                       ' Allows one more insertion for the new group.
                       blnFalha = False
                       ' Only the Periodo 1 and 2 queries have a FimAlmoco column, and only
                       ' Periodo 3 and 4 have InicioAlmoco. Reading the wrong one would raise and
                       ' end in TrataErro.
                       If Periodo = 1 Or Periodo = 2 Then

                           ' A DBNull FimAlmoco means no break end was found for that employee and
                           ' day.
                           If Not IsDBNull(rs.Rows(i).Item("FimAlmoco")) Then
                               ' The break end is taken once from the first row of the group and
                               ' reused for its later rows.
                               dtFimAlmoco = rs.Rows(i).Item("FimAlmoco") 'DADO 2.0
                           Else
                               ' Periodo 1 treats Nothing as "no break", which removes the upper
                               ' limit on Horario.
                               dtFimAlmoco = Nothing
                           End If
                       ElseIf Periodo = 3 Or Periodo = 4 Then
                           ' The break start comes from the group's first row, for Periodo 3 and
                           ' 4.
                           If Not IsDBNull(rs.Rows(i).Item("InicioAlmoco")) Then
                               ' Kept for the whole group. The Periodo 3 branches compare the
                               ' previous punch with it, and InicioObraAposAlmoco receives it.
                               dtInicioAlmoco = rs.Rows(i).Item("InicioAlmoco") 'DADO 2.0
                           Else
                               ' A missing break start is stored as Date.MinValue.
                               dtInicioAlmoco = Nothing
                           End If
                       End If
                   End If
                   ' Stage 3 covers the Periodo 1 and 4 comparisons.
                   bTrys = 3
                   ' After one insertion in this group, the remaining rows of the same employee
                   ' and day are ignored.
                   If Not blnFalha Then
                       ' Periodo 1 example: Horario 09:00, earliest punch 13:00, break end 12:00.
                       ' 13:00 is after 08:00 and 09:00 is before 12:00, so the entry is checked.
                       ' A first punch at 07:30 is not. Periodo 4 example: Horario 18:00, latest
                       ' punch 14:00, break start 12:00. 14:00 is before 17:00 and 18:00 is after
                       ' 12:00, so the exit is checked.
                       If (Periodo = 1 And rs.Rows(i).Item("Hora") > SomaHoras(rs.Rows(i).Item("Horario"), TimeSerial(1, 0, 0), -1) And (rs.Rows(i).Item("Horario") < dtFimAlmoco Or dtFimAlmoco = Nothing)) Or
                          (Periodo = 4 And rs.Rows(i).Item("Hora") < SomaHoras(rs.Rows(i).Item("Horario"), TimeSerial(1, 0, 0), -1) And rs.Rows(i).Item("Horario") > dtInicioAlmoco) Then

                           ' Stage 4 covers the entry and exit search and insert.
                           bTrys = 4
                           ' Only scheduled times that have already passed are filled. A future
                           ' entry or exit still has time to be punched.
                           If rs.Rows(i).Item("Horario") < Now Then
                               ' One hour before the scheduled time, with SomaHoras called with
                               ' sign -1.
                               dtHoraAnterior = SomaHoras(rs.Rows(i).Item("Horario"), TimeSerial(1, 0, 0), -1)
                               ' One hour after the scheduled time, with sign 1. Together with the
                               ' line above, this gives a two-hour window centred on Horario.
                               dtHoraPodeSair = SomaHoras(rs.Rows(i).Item("Horario"), TimeSerial(1, 0, 0), 1)

                               'Não tem picagem entre Horario - 1 e Horario + 1
                               If Not TemPontoEntre(CLng(rs.Rows(i).Item("NumeroEmpregado")), dtData, dtHoraAnterior, dtHoraPodeSair, Nothing) Then
                                   ' Inserts the punch exactly at the scheduled time. The date
                                   ' argument is the calendar date of Horario, which can differ
                                   ' from Data when DiaInicio or DiaFim moves the period to
                                   ' another day. Every insert in this method passes -2, 0, 0 as
                                   ' the last three arguments.
                                   InserirNovoPonto(rs.Rows(i).Item("NumeroEmpregado"), Format(rs.Rows(i).Item("Horario"), "yyyy-MM-dd"), rs.Rows(i).Item("Horario"), -2, 0, 0)
                                   ' Stops any further insertion for this employee and day.
                                   blnFalha = True
                               End If
                           End If

                       ElseIf Periodo = 2 Then 'Saida 2.0

                           ' Stage 5 covers the start-of-break logic.
                           bTrys = 5

                           ' Needs an earlier punch in the same group. The first punch of a day is
                           ' only examined through the last-punch check below.
                           If dtDiaAnterior > Nothing Then
                               ' Max Hora Saida = Max Hora Entra do Almoco
                               If Not IsDBNull(rs.Rows(i).Item("MaximoHoras")) Then
                                   ' MaximoHoras is formatted as HH:mm and stored as a Date, so
                                   ' only its time of day is used.
                                   dtHorarioPodeSair = Format(rs.Rows(i).Item("MaximoHoras"), "HH:mm")
                               Else
                                   ' With no MaximoHoras, the halved length below becomes 0
                                   ' minutes, because a time-only literal and Nothing share the
                                   ' same date.
                                   dtHorarioPodeSair = Nothing
                               End If

                               ' The punch must lie after the break start, after the break start
                               ' plus half of MaximoHoras, and no later than the break end.
                               ' Example: break 12:00 to 14:00 with MaximoHoras 02:00 gives a
                               ' threshold of 13:00, so a punch at 13:30 qualifies and one at
                               ' 12:40 does not.
                               If rs.Rows(i).Item("Hora") >= rs.Rows(i).Item("Horario") And (rs.Rows(i).Item("Hora") > DateAdd(DateInterval.Minute, DateDiff(DateInterval.Minute, #12:00:00 AM#, dtHorarioPodeSair) / 2, rs.Rows(i).Item("Horario"))) And rs.Rows(i).Item("Hora") <= dtFimAlmoco Then
                                   ' The exit is placed MinimoHoras before the punch. For example,
                                   ' a punch at 13:30 with MinimoHoras 01:00 gives an exit at
                                   ' 12:30.
                                   dtPontoSaida = SomaHoras(rs.Rows(i).Item("Hora"), rs.Rows(i).Item("MinimoHoras"), -1)
                                   ' The computed exit may not fall before the break start.
                                   If dtPontoSaida < rs.Rows(i).Item("Horario") Then
                                       ' For example, a punch at 12:50 with MinimoHoras 01:00
                                       ' gives 11:50, which is raised to a break start of 12:00.
                                       dtPontoSaida = rs.Rows(i).Item("Horario")
                                   End If
                                   ' Only times already in the past are inserted.
                                   If dtPontoSaida < Now Then
                                       ' Searches 15 minutes either side of the computed exit. For
                                       ' an exit at 12:30 this is 12:15 to 12:45.
                                       If Not TemPontoEntre(CLng(rs.Rows(i).Item("NumeroEmpregado")), dtData, SomaHoras(dtPontoSaida, TimeSerial(0, 15, 0), -1), SomaHoras(dtPontoSaida, TimeSerial(0, 15, 0), 1), Nothing) Then
                                           ' Inserts the inferred start-of-break punch.
                                           InserirNovoPonto(rs.Rows(i).Item("NumeroEmpregado"), Format(rs.Rows(i).Item("Horario"), "yyyy-MM-dd"), dtPontoSaida, -2, 0, 0)
                                           ' Marks the group as handled. The last-punch check
                                           ' below still runs in this same iteration.
                                           blnFalha = True
                                       End If
                                   End If
                               End If
                           End If

                           ' Records this row as the previous one before peeking, so the next row
                           ' can be tested for a group change.
                           lngEmpregadoAnt = rs.Rows(i).Item("NumeroEmpregado")
                           ' Stores this row's punch time as the previous punch.
                           dtDiaAnterior = rs.Rows(i).Item("Hora")
                           ' Temporarily moves to the next row to see whether the current row is
                           ' the last punch of its group.
                           i = i + 1
                           ' Next row exists: decide by group change. No next row: the current row
                           ' is the last one overall.
                           If i < rs.Rows.Count Then
                               ' Same group change test as at the top of the loop, applied to the
                               ' next row.
                               If rs.Rows(i).Item("Data").day <> dtDiaAnterior.Day Or lngEmpregadoAnt <> rs.Rows(i).Item("NumeroEmpregado") Then
                                   ' Moves back to the current row, which is the last punch of its
                                   ' employee and day.
                                   i = i - 1
                                   'Como é o ultimo ponto que entrou para o proximo dia ou outro empregado
                                   If Not IsDBNull(rs.Rows(i).Item("MaximoHoras")) AndAlso rs.Rows(i).Item("Hora") <= SomaHoras(rs.Rows(i).Item("Horario"), rs.Rows(i).Item("MaximoHoras"), 1) Then
                                       ' For the last punch of the day, if it falls no later than
                                       ' the break start plus MaximoHoras, the exit is placed
                                       ' MinimoHoras before it. Example: break start 12:00,
                                       ' MaximoHoras 02:00, last punch 13:30, MinimoHoras 01:00
                                       ' gives 12:30. This also applies when the day has only one
                                       ' punch in the result.
                                       dtPontoSaida = SomaHoras(rs.Rows(i).Item("Hora"), rs.Rows(i).Item("MinimoHoras"), -1)
                                       ' Same rule as the main branch: the exit is not placed
                                       ' before the break start.
                                       If dtPontoSaida < rs.Rows(i).Item("Horario") Then
                                           ' Raising the exit to the break start keeps the
                                           ' inserted punch inside the break window.
                                           dtPontoSaida = rs.Rows(i).Item("Horario")
                                       End If

                                       ' Future times are skipped.
                                       If dtPontoSaida < Now Then
                                           'Se não tem picagem + ou - 15 minutos entao cria
                                           If Not TemPontoEntre(CLng(rs.Rows(i).Item("NumeroEmpregado")), dtData, SomaHoras(dtPontoSaida, TimeSerial(0, 15, 0), -1), SomaHoras(dtPontoSaida, TimeSerial(0, 15, 0), 1), Nothing) Then
                                               ' Inserts the inferred exit for the day's last
                                               ' punch.
                                               InserirNovoPonto(rs.Rows(i).Item("NumeroEmpregado"), Format(rs.Rows(i).Item("Horario"), "yyyy-MM-dd"), dtPontoSaida, -2, 0, 0)
                                               ' The flag matters only for rows after this one, and
                                               ' the next row already belongs to another group.
                                               blnFalha = True
                                           End If
                                       End If
                                   End If
                               Else
                                   ' Next row is in the same group, so nothing more is done here.
                                   ' The index returns to the current row.
                                   i = i - 1
                               End If
                           Else
                               ' No row follows: returns to the final row and applies the same
                               ' last-punch check.
                               i = i - 1
                               ' Null MaximoHoras skips this check. AndAlso keeps SomaHoras from
                               ' being called with DBNull.
                               If Not IsDBNull(rs.Rows(i).Item("MaximoHoras")) AndAlso rs.Rows(i).Item("Hora") <= SomaHoras(rs.Rows(i).Item("Horario"), rs.Rows(i).Item("MaximoHoras"), 1) Then
                                   ' Exit is the punch minus MinimoHoras, as above.
                                   dtPontoSaida = SomaHoras(rs.Rows(i).Item("Hora"), rs.Rows(i).Item("MinimoHoras"), -1)

                                   ' The computed exit is not allowed before the break start.
                                   If dtPontoSaida < rs.Rows(i).Item("Horario") Then
                                       ' For example, a punch at 12:40 with MinimoHoras 01:00
                                       ' gives 11:40, which is raised to 12:00.
                                       dtPontoSaida = rs.Rows(i).Item("Horario")
                                   End If

                                   ' Only times already in the past are inserted.
                                   If dtPontoSaida < Now Then
                                       'Se não tem picagem + ou - 15 minutos entao cria
                                       If Not TemPontoEntre(CLng(rs.Rows(i).Item("NumeroEmpregado")), dtData, SomaHoras(dtPontoSaida, TimeSerial(0, 15, 0), -1), SomaHoras(dtPontoSaida, TimeSerial(0, 15, 0), 1), Nothing) Then
                                           ' Inserts the inferred exit for the very last row of
                                           ' the result.
                                           InserirNovoPonto(rs.Rows(i).Item("NumeroEmpregado"), Format(rs.Rows(i).Item("Horario"), "yyyy-MM-dd"), dtPontoSaida, -2, 0, 0)
                                           ' Marks the group as handled, even though no rows
                                           ' follow.
                                           blnFalha = True
                                       End If
                                   End If
                               End If
                           End If
                       ElseIf Periodo = 3 Then

                           ' Stage 6 covers the end-of-break logic. Three branches are tried in
                           ' order, and each needs a previous punch in the group.
                           bTrys = 6
                           ' The punch falls inside the window from the break end minus
                           ' MaximoHoras up to the break end, and the previous punch came before
                           ' the break start. Example: break 12:00 to 14:00, MaximoHoras 02:00,
                           ' previous punch 08:00, current 12:20. The window is 12:00 to 14:00, so
                           ' this branch runs.
                           If dtDiaAnterior > Nothing And (rs.Rows(i).Item("Hora") >= SomaHoras(rs.Rows(i).Item("Horario"), rs.Rows(i).Item("MaximoHoras"), -1) And dtDiaAnterior < dtInicioAlmoco And rs.Rows(i).Item("Hora") <= rs.Rows(i).Item("Horario")) Then
                               ' The return is placed MinimoHoras after the current punch. For
                               ' example, 12:20 plus 01:00 gives 13:20.
                               dtPontoSaida = SomaHoras(rs.Rows(i).Item("Hora"), rs.Rows(i).Item("MinimoHoras"), 1)

                               ' The return may not be later than the break end. For example, a
                               ' punch at 13:30 plus 01:00 gives 14:30, which is lowered to 14:00.
                               If dtPontoSaida > rs.Rows(i).Item("Horario") Then dtPontoSaida = rs.Rows(i).Item("Horario")

                               ' With blnObras, the time from InicioObraAposAlmoco replaces the
                               ' computed return altogether.
                               If blnObras Then
                                   ' Receives the employee, the group's break start and the break
                                   ' end. The clamped value from above is discarded.
                                   dtPontoSaida = InicioObraAposAlmoco(CLng(rs.Rows(i).Item("NumeroEmpregado")), dtInicioAlmoco, rs.Rows(i).Item("Horario"))
                                   ' A Nothing result means nothing is inserted for this row.
                                   If dtPontoSaida <> Nothing And dtPontoSaida < Now Then
                                       'Não tem picagem + ou - 15 minutos
                                       If Not TemPontoEntre(CLng(rs.Rows(i).Item("NumeroEmpregado")), dtData, SomaHoras(dtPontoSaida, TimeSerial(0, 15, 0), -1), SomaHoras(dtPontoSaida, TimeSerial(0, 15, 0), 1), Nothing) Then
                                           ' Inserts the return at the time given by
                                           ' InicioObraAposAlmoco.
                                           InserirNovoPonto(rs.Rows(i).Item("NumeroEmpregado"), Format(rs.Rows(i).Item("Horario"), "yyyy-MM-dd"), dtPontoSaida, -2, 0, 0)
                                           ' Marks the group as handled.
                                           blnFalha = True
                                       End If
                                   End If
                               ElseIf Not blnObras Then
                                   ' Without blnObras, the clamped return time from above is used.
                                   If dtPontoSaida < Now Then
                                       'Não tem picagem + ou - 15 minutos
                                       If Not TemPontoEntre(CLng(rs.Rows(i).Item("NumeroEmpregado")), dtData, SomaHoras(dtPontoSaida, TimeSerial(0, 15, 0), -1), SomaHoras(dtPontoSaida, TimeSerial(0, 15, 0), 1), Nothing) Then
                                           ' Inserts the inferred return from break.
                                           InserirNovoPonto(rs.Rows(i).Item("NumeroEmpregado"), Format(rs.Rows(i).Item("Horario"), "yyyy-MM-dd"), dtPontoSaida, -2, 0, 0)
                                           ' Marks the group as handled.
                                           blnFalha = True
                                       End If
                                   End If
                               End If

                           ElseIf dtDiaAnterior <> Nothing And (dtDiaAnterior <= SomaHoras(rs.Rows(i).Item("Horario"), rs.Rows(i).Item("MaximoHoras"), -1) And rs.Rows(i).Item("Hora") > rs.Rows(i).Item("Horario")) Then
                               'Se não existir picagem Antes
                               dtPontoSaida = SomaHoras(dtDiaAnterior, rs.Rows(i).Item("MinimoHoras"), 1)

                               ' Second branch: the previous punch is no later than the break end
                               ' minus MaximoHoras, and the current punch is after the break end.
                               ' The return is the previous punch plus MinimoHoras, capped at the
                               ' break end. Example: break end 14:00 with MaximoHoras 02:00 needs
                               ' the previous punch at or before 12:00; a previous punch at 11:50
                               ' with MinimoHoras 01:00 gives 12:50.
                               If dtPontoSaida > rs.Rows(i).Item("Horario") Then dtPontoSaida = rs.Rows(i).Item("Horario")

                               ' With blnObras, InicioObraAposAlmoco may override the computed
                               ' return.
                               If blnObras Then
                                   ' Called with the same arguments as in the first branch.
                                   dtInicioObra = InicioObraAposAlmoco(CLng(rs.Rows(i).Item("NumeroEmpregado")), dtInicioAlmoco, rs.Rows(i).Item("Horario"))
                                   ' Unlike the first branch, a Nothing result keeps the computed
                                   ' return instead of cancelling the insert.
                                   If dtInicioObra <> Nothing Then
                                       ' The InicioObraAposAlmoco result replaces the
                                       ' previous-punch based time.
                                       dtPontoSaida = dtInicioObra
                                   End If
                               End If

                               ' Only times already in the past are inserted.
                               If dtPontoSaida < Now Then
                                   'Se não tem picagem + ou - 15 minutos entao cria
                                   If Not TemPontoEntre(CLng(rs.Rows(i).Item("NumeroEmpregado")), dtData, SomaHoras(dtPontoSaida, TimeSerial(0, 15, 0), -1), SomaHoras(dtPontoSaida, TimeSerial(0, 15, 0), 1), Nothing) Then
                                       ' Inserts the inferred return from break.
                                       InserirNovoPonto(rs.Rows(i).Item("NumeroEmpregado"), Format(rs.Rows(i).Item("Horario"), "yyyy-MM-dd"), dtPontoSaida, -2, 0, 0)
                                       ' Marks the group as handled.
                                       blnFalha = True
                                   End If
                               End If
                           ElseIf dtDiaAnterior <> Nothing Then
                               ' Third branch: neither window matched. The row is recorded as
                               ' previous and the next row is peeked, as in Periodo 2, to find the
                               ' last punch of the group.
                               lngEmpregadoAnt = rs.Rows(i).Item("NumeroEmpregado")
                               ' Stores this punch as the previous one before the peek.
                               dtDiaAnterior = rs.Rows(i).Item("Hora")
                               ' Temporarily moves to the next row.
                               i = i + 1
                               ' Without a next row, the current row is treated as the last punch.
                               If i < rs.Rows.Count Then
                                   ' A change of day or employee means the current row closes its
                                   ' group.
                                   If rs.Rows(i).Item("Data").day <> dtDiaAnterior.Day Or lngEmpregadoAnt <> rs.Rows(i).Item("NumeroEmpregado") Then
                                       ' Returns to the current row.
                                       i = i - 1
                                       'Como é o ultimo ponto que entrou para o proximo dia ou outro empregado
                                       If rs.Rows(i).Item("Hora") > rs.Rows(i).Item("Horario") Then

                                           ' When the day's last punch is after the break end, the
                                           ' return is placed exactly at the break end. Example:
                                           ' break end 14:00 and last punch 15:00 gives 14:00,
                                           ' checked against 13:45 to 14:15.
                                           dtPontoSaida = rs.Rows(i).Item("Horario")
                                           ' Only times already in the past are inserted.
                                           If dtPontoSaida < Now Then
                                               'Se não tem picagem + ou - 15 minutos entao cria
                                               If Not TemPontoEntre(CLng(rs.Rows(i).Item("NumeroEmpregado")), dtData, SomaHoras(dtPontoSaida, TimeSerial(0, 15, 0), -1), SomaHoras(dtPontoSaida, TimeSerial(0, 15, 0), 1), Nothing) Then
                                                   ' Inserts the return at the break end.
                                                   InserirNovoPonto(rs.Rows(i).Item("NumeroEmpregado"), Format(rs.Rows(i).Item("Horario"), "yyyy-MM-dd"), dtPontoSaida, -2, 0, 0)
                                                   ' Marks the group as handled.
                                                   blnFalha = True
                                               End If
                                           End If
                                       End If
                                   Else
                                       ' Same group continues, so the index is restored and
                                       ' nothing is inserted.
                                       i = i - 1
                                   End If
                               Else
                                   ' End of the result: back to the final row for the same
                                   ' last-punch test.
                                   i = i - 1
                                   ' Only a last punch after the break end leads to an insert.
                                   If rs.Rows(i).Item("Hora") > rs.Rows(i).Item("Horario") Then

                                       ' The return is placed at the break end, as above.
                                       dtPontoSaida = rs.Rows(i).Item("Horario")
                                       ' Only times already in the past are inserted.
                                       If dtPontoSaida < Now Then
                                           'Se não tem picagem + ou - 15 minutos entao cria
                                           If Not TemPontoEntre(CLng(rs.Rows(i).Item("NumeroEmpregado")), dtData, SomaHoras(dtPontoSaida, TimeSerial(0, 15, 0), -1), SomaHoras(dtPontoSaida, TimeSerial(0, 15, 0), 1), Nothing) Then
                                               ' Inserts the return at the break end for the final
                                               ' row.
                                               InserirNovoPonto(rs.Rows(i).Item("NumeroEmpregado"), Format(rs.Rows(i).Item("Horario"), "yyyy-MM-dd"), dtPontoSaida, -2, 0, 0)
                                               ' Marks the group as handled.
                                               blnFalha = True
                                           End If
                                       End If
                                   End If
                               End If
                           End If
                       End If
                   End If
                   ' Stage 7 covers the bookkeeping after each row.
                   bTrys = 7
                   ' Remembered for the group change test on the next row.
                   lngEmpregadoAnt = rs.Rows(i).Item("NumeroEmpregado")
                   ' Every row, including skipped ones, becomes the previous punch for the next
                   ' row. The Periodo 2 and 3 comparisons rely on this.
                   dtDiaAnterior = rs.Rows(i).Item("Hora")
               Next
           End If

           ' Empties the table once all rows have been processed.
           rs.Clear()

           ' Reports success. The handler below is only reached through On Error.
           Return True

' Reached only on an error. The result keeps the False set at the start.
TrataErro:
           ' MsgOk selects the reporting path: 0 writes to a file, any other value shows a message
           ' box.
           If MsgOk = 0 Then
               ' Declared here because it is only needed on the logging path.
               Dim stlinha As String
               ' Log file ErrosWS.txt in DirectoriaAplicacao.
               stlinha = DirectoriaAplicacao & "\" & "ErrosWS.txt"
               ' The line holds the current time, the method name, the bTrys stage and the error
               ' description.
               FuncoesWeb.GravaLinha(stlinha, Now & " InserirFalhaPicagens(" & bTrys & ") " & Err.Description)
           Else
               ' Shows only the error description, without the stage number.
               MsgBox(Err.Description)
           End If
       End Function
#End Region

   End Module
