' Fills in one missing punch for employee days whose punch count is odd, for one schedule boundary
' chosen by Periodo. Each Periodo builds its row source from shared nested SQL texts: odd-day
' punches (strSql6, strSql8, strSql9, strSql13, strSql6b) joined to start times (HoraInicio) or
' end times (HoraFim) of the schedules. The result is filtered to the employee and date range and
' ordered by employee, day and punch. The loop walks those rows, with Empregado and Hora2 carrying
' the previous row so it can see day changes and earlier punches. A point is passed to
' InserirNovoPonto only when TemPontoEntre returns False for a window around it. Any runtime error
' jumps to TrataErro, which reports it and leaves the result False.
Imports System
Imports System.IO.Ports
Imports System.Windows.Forms
Imports WelnoLia.LordaVex.FuncoesWeb
Partial Module Processamento
    ''' <summary>
    ''' Periodo chooses the row source from 1 to 4; any other value leaves strSql1 empty.
    ''' lngEmpregadoIni and lngEmpregadoFim bound employee numbers inclusively, and dtDataInicio and
    ''' dtDataFim bound days inclusively. blnObras matters only for Periodo 3. Returns True when the
    ''' walk finishes, even if nothing was inserted. Returns False when either date is unset or an
    ''' error occurs.
    ''' </summary>
    Public Function InserirFalhaPicagens(ByVal Periodo As [Byte], ByVal lngEmpregadoIni As Long, ByVal lngEmpregadoFim As Long, ByVal dtDataInicio As Date, ByVal dtDataFim As Date, ByVal blnObras As Boolean) As Boolean

        ' Holds the rows of strSql1. Its columns depend on Periodo: 1 has FimAlmoco; 2 has
        ' MinimoHoras, MaximoHoras and FimAlmoco; 3 has MinimoHoras, MaximoHoras and InicioAlmoco;
        ' 4 has InicioAlmoco. Each Periodo branch reads only the columns its own query selects.
        Dim dtPontosB As New DataTable
        ' Hora2 is the Hora of the previous row of the same employee and day, and is Nothing at
        ' the start of each group. Hora3 holds MaximoHoras as a time of day. InicioHorario is the
        ' point computed for insertion in Periodo 2 and 3. InicioObra keeps the result of
        ' InicioObraAposAlmoco in the second Periodo 3 branch.
        Dim InicioAlmoco As DateTime, FimAlmoco As DateTime, InicioHorario As DateTime, InicioObra As DateTime, Hora2 As DateTime, Hora3 As DateTime
        ' Row index into dtPontosB. Periodo 2 and 3 move it forward to look at the next row and
        ' then step it back. Each pass therefore still ends with the single increment at the
        ' bottom of the loop.
        Dim iContador As Integer
        ' Once set for a group, every later row of that employee and day skips all insertion
        ' checks. It is reset only when a new group starts.
        Dim blnInseriu As Boolean
        ' Stage marker written into the error log: 0 while building SQL, 1 during the query, 2
        ' after it, 3 to 6 inside the per-row checks, and 7 at the advance to the next row.
        Dim lastIndex As Integer
        ' Empregado is the previous row's employee number and starts at 0. Every strSqlN name in
        ' this declaration is a String.
        Dim Empregado As Long, strSql, strSql2, strSql3, strSql4, strSql5, strSql6, strSql6b, strSql7, strSql8, strSql9, strSql10, strSql11, strSql12, strSql13, strSql14, strSql15, strSql16, strSql17, strSql18, strSql19 As String

        ' Starts empty so the Order By at the end is appended only when one of the four Periodo
        ' branches produced a query.
        Dim strSql1 As String = ""

        ' From here on, any runtime error jumps to TrataErro and skips the rest, including the
        ' Return True.
        On Error GoTo TrataErro
        lastIndex = 0
        ' The result stays False unless the Return True after the loop is reached.
        InserirFalhaPicagens = False

        ' An unset Date equals DateTime's default, midnight of year 1. If either bound is unset,
        ' the function exits with False before any query is built. Or evaluates both comparisons.
        If dtDataInicio = Nothing Or dtDataFim = Nothing Then
            Exit Function
        End If

        ' Pairs each day in DiasProcessamento with every TurnoDataFiltrado shift whose DataInicio
        ' to DataFim range contains that day, carrying the shift's Horario and the day's
        ' DiadeSemana.
        strSql11 = "SELECT TurnoDataFiltrado.Turno, DiasProcessamento.Dia AS Data, TurnoDataFiltrado.Horario, DiasProcessamento.DiadeSemana " &
            "FROM DiasProcessamento, TurnoDataFiltrado WHERE (DiasProcessamento.Dia Between TurnoDataFiltrado.DataInicio And TurnoDataFiltrado.DataFim)"

        'Todos os horários de entrada do empregado
        strSql7 = "SELECT Pessoal.numeroempregado, " & _
            " HorarioEmpregado.DataVigor, DiasProcessamento.dia AS Data, " & _
            " DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodos_0.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodos_0.HoraInicio) ,DateAdd( ""D"", qryHorariosPeriodos_0.DiaInicio, DiasProcessamento.dia))) AS Hora, " & _
            " Horarios.Tipohorario, Horarios.Horario, qryHorariosPeriodos_0.ToleranciaInicio As Tolerancia, qryHorariosPeriodos_0.MinimoHoras," & _
            " Horarios.HoraInicioFimDia, Horarios.InserirPontoPrevisto, HorarioEmpregado.Emissor, HorarioEmpregado.OrdemTrabalho, HorarioEmpregado.Oficina, Horarios.ToleranciaPontoPrevisto" & _
            " FROM qryHorariosPeriodos_0, Horarios, HorarioEmpregado, Pessoal, DiasProcessamento, FixadiasSemana" & _
            " WHERE Pessoal.NumeroEmpregado > 0 And Horarios.Horario = qryHorariosPeriodos_0.Horario" & _
            " and qryHorariosPeriodos_0.DiadeSemana = FixaDiasSemana.Dia" & _
            " And (DiasProcessamento.DiadeSemana In (Seg, Ter, Qua, Qui, Sex, Sab, Dom, Fer) OR qryHorariosPeriodos_0.DiadeSemana = 0)" & _
            " and (HorarioEmpregado.Horario = qryHorariosPeriodos_0.Horario or HorarioEmpregado.Horario = 0)" & _
            " and HorarioEmpregado.NumeroEmpregado =  Pessoal.numeroempregado" & _
            " and HorarioEmpregado.datavigor = ( SELECT Max(HorarioEmpregado.DataVigor) AS MaxOfDataVigor " & _
            " FROM HorarioEmpregado " & _
            " where HorarioEmpregado.Data <= DiasProcessamento.Dia And HorarioEmpregado.NumeroEmpregado =  Pessoal.NumeroEmpregado)" & _
            " Union" & _
            " SELECT Pessoal.NumeroEmpregado, " & _
            " HorarioEmpregado.DataVigor, qryTurnoDataHorario.Data, DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodos_0.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodos_0.HoraInicio) ,DateAdd( ""D"", qryHorariosPeriodos_0.DiaInicio, qryTurnoDataHorario.Data))) As Hora, " & _
            " Horarios.TipoHorario, Horarios.Horario, qryHorariosPeriodos_0.ToleranciaInicio AS Tolerancia, qryHorariosPeriodos_0.MinimoHoras, " & _
            " Horarios.HoraInicioFimDia, Horarios.InserirPontoPrevisto, HorarioEmpregado.Emissor, HorarioEmpregado.OrdemTrabalho, " & _
            " HorarioEmpregado.Oficina, Horarios.ToleranciaPontoPrevisto" & _
            " FROM (HorarioEmpregado INNER JOIN (HorariosTiposPeriodos INNER JOIN ((Horarios INNER JOIN qryTurnoDataHorario ON Horarios.Horario = qryTurnoDataHorario.Horario)" & _
            " INNER JOIN (FixaDiasSemana INNER JOIN qryHorariosPeriodos_0 ON FixaDiasSemana.Dia = qryHorariosPeriodos_0.DiaDeSemana) ON Horarios.Horario = qryHorariosPeriodos_0.Horario)" & _
            " ON HorariosTiposPeriodos.TipoPeriodo = qryHorariosPeriodos_0.TipoPeriodo) ON HorarioEmpregado.Turno = qryTurnoDataHorario.Turno) INNER JOIN Pessoal ON HorarioEmpregado.NumeroEmpregado = Pessoal.NumeroEmpregado" & _
            " WHERE Pessoal.Processar<>0 AND ( (((Horarios.Horario)>0 And HorarioEmpregado.Data <= qryTurnoDataHorario.Data AND (Horarios.Horario)=qryHorariosPeriodos_0.Horario)" & _
            " AND ((qryTurnoDataHorario.DiadeSemana) In (Seg,Ter,Qua,Qui,Sex,Sab,Dom,Fer)) AND ((qryHorariosPeriodos_0.DiaDeSemana)=FixaDiasSemana.Dia) AND ((HorariosTiposPeriodos.TipoPeriodo)=qryHorariosPeriodos_0.TipoPeriodo)) OR" & _
            " (((Horarios.Horario)=qryHorariosPeriodos_0.Horario) " & _
            " AND ((qryHorariosPeriodos_0.DiaDeSemana)=0 And (qryHorariosPeriodos_0.DiaDeSemana)=FixaDiasSemana.Dia) AND ((HorariosTiposPeriodos.TipoPeriodo)=qryHorariosPeriodos_0.TipoPeriodo)))"


        'Todos os pontos do empregado
        strSql6 = "(Select Ponto.* From Ponto Inner Join DiasProcEmpregado On Ponto.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado AND Ponto.Data = DiasProcEmpregado.Inicio" & _
            " Where DiasProcEmpregado.RegistosDia % 2 <> 0" & _
            " And Ponto.Data>='" + Format(dtDataInicio, "yyyy-MM-dd") + "' And Ponto.Data<='" + Format(dtDataFim, "yyyy-MM-dd") + "')"


        'Todas as horas de entrada dos empregados e os os seus pontos respectivos
        strSql4 = "SELECT qryHorarioEntradaSub.NumeroEmpregado, qryHorarioEntradaSub.DataVigor, qryHorarioEntradaSub.Data, qryHorarioEntradaSub.Hora AS Horario, qryHorarioEntradaSub.TipoHorario, " & _
            "Min(Ponto.DataHoraHorario) AS PontoEntrada, Min(qryHorarioEntradaSub.Tolerancia) AS Tolerancia, Min(qryHorarioEntradaSub.MinimoHoras) AS MinimoHoras, Min(qryHorarioEntradaSub.HoraInicioFimDia) AS HoraInicioFimDia, " &
            "Min(qryHorarioEntradaSub.InserirPontoPrevisto) AS InserirPontoPrevisto, qryHorarioEntradaSub.ToleranciaPontoPrevisto, Min(qryHorarioEntradaSub.Emissor) AS Emissor, Min(qryHorarioEntradaSub.OrdemTrabalho) AS OrdemTrabalho, " & _
            "Min(qryHorarioEntradaSub.Oficina) AS Oficina FROM (" & strSql7 & ") As qryHorarioEntradaSub LEFT JOIN (" & strSql6 & ") As Ponto ON (qryHorarioEntradaSub.Data = Ponto.Data) AND (qryHorarioEntradaSub.numeroempregado = Ponto.NumeroEmpregado) " & _
            "GROUP BY qryHorarioEntradaSub.NumeroEmpregado, qryHorarioEntradaSub.DataVigor, qryHorarioEntradaSub.Data, qryHorarioEntradaSub.Hora, qryHorarioEntradaSub.TipoHorario, qryHorarioEntradaSub.ToleranciaPontoPrevisto"


        'Total de picagens por empregados
        strSql14 = "SELECT Ponto.NumeroEmpregado, Ponto.Data, Count(Ponto.DataHora) AS NumeroPicagens " & _
            " FROM Ponto " & _
            " Where (Ponto.Anulado = 0 And Ponto.NumeroEmpregado >= 1) And Ponto.Data>='" + Format(dtDataInicio, "yyyy-MM-dd") + "' And Ponto.Data<='" + Format(dtDataFim, "yyyy-MM-dd") + "'" & _
            " Group By Ponto.NumeroEmpregado, Ponto.Data"

        ' Keeps only the employee days from strSql14 with an odd count: 3 punches are kept, 4 are
        ' dropped. strSql14 counts non-annulled punches of employees numbered 1 or more inside the
        ' date range. strSql8 joins this with strSql6 and with DiasProcEmpregado days whose
        ' RegistosDia is odd. A day therefore reaches the loop only when both counts are odd.
        strSql15 = "SELECT qryPontoRegistosDia.NumeroEmpregado, qryPontoRegistosDia.Data, qryPontoRegistosDia.NumeroPicagens" & _
            " FROM (" & strSql14 & ") As qryPontoRegistosDia" & _
            " WHERE qryPontoRegistosDia.NumeroPicagens % 2 <> 0"

        'Dias de processamento do empregado com registos ímpares
        strSql = "(Select * From DiasProcEmpregado Where DiasProcEmpregado.RegistosDia % 2 <> 0" & _
            " And DiasProcEmpregado.Inicio>='" + Format(dtDataInicio, "yyyy-MM-dd") + "' And DiasProcEmpregado.Inicio<='" + Format(dtDataFim, "yyyy-MM-dd") + " ')"

        'Lista de picagens ímpares
        strSql8 = "SELECT Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHora, Ponto.DataHoraHorario, Ponto.Manual, DiasProcEmpregado.Horario, Horarios.TipoHorario, Horarios.InserirPontosEmFalta" &
                  " FROM (Horarios INNER JOIN (" & strSql & ") As DiasProcEmpregado ON Horarios.Horario = DiasProcEmpregado.Horario) INNER JOIN ((" & strSql6 & ")" &
                  " As Ponto INNER JOIN (" & strSql15 & ")" &
                  " As qryPontoRegistosImpares ON (Ponto.Data = qryPontoRegistosImpares.Data) AND (Ponto.NumeroEmpregado = qryPontoRegistosImpares.NumeroEmpregado) AND (Ponto.Data = qryPontoRegistosImpares.Data)) ON (DiasProcEmpregado.Inicio = qryPontoRegistosImpares.Data) AND (DiasProcEmpregado.NumeroEmpregado = qryPontoRegistosImpares.NumeroEmpregado)"

        'Seleciona a primeira picagem ímpar do dia de cada empregado
        strSql9 = "SELECT qryPontoRegistosImparesHorario.NumeroEmpregado, qryPontoRegistosImparesHorario.Data, Min(qryPontoRegistosImparesHorario.DataHora) AS Hora, Max(qryPontoRegistosImparesHorario.InserirPontosEmFalta) As InserirPontosEmFalta " & _
                  " FROM (" & strSql8 & ")" &
                  " As qryPontoRegistosImparesHorario" &
                  " GROUP BY qryPontoRegistosImparesHorario.NumeroEmpregado, qryPontoRegistosImparesHorario.Data"

        ' Periods whose HorariosTiposPeriodos.TipoHoras is -1. strSql3 turns their HoraFim into a
        ' full time and strSql5 does the same with HoraInicio. Each first adds DiaFim or DiaInicio
        ' days to the processing day, then the hour and minute. For example, DiaFim 1 with HoraFim
        ' 02:30 gives 02:30 on the following day. Both queries union two cases: a HorarioEmpregado
        ' row naming the schedule (or 0), and one whose Horario is Null, resolved through the
        ' TurnoData shift covering the day.
        strSql2 = "SELECT HorariosPeriodos.Horario, HorariosPeriodos.TipoPeriodo, HorariosPeriodos.DiaDeSemana, HorariosPeriodos.HoraInicio, HorariosPeriodos.FlexInicio, HorariosPeriodos.ToleranciaInicio, HorariosPeriodos.HoraFim, HorariosPeriodos.FlexFim, HorariosPeriodos.ToleranciaFim, HorariosPeriodos.MinimoHoras, HorariosPeriodos.MaximoHoras, HorariosPeriodos.DiaInicio, HorariosPeriodos.DiaFim, HorariosPeriodos.Oficina" & _
            " FROM HorariosTiposPeriodos INNER JOIN HorariosPeriodos ON HorariosTiposPeriodos.TipoPeriodo = HorariosPeriodos.TipoPeriodo WHERE HorariosTiposPeriodos.TipoHoras=-1"

        'Seleciona os turnos do período
        Dim strSqlTurnoData As String
        ' Only shifts overlapping the range are kept. A shift that starts before
        ' dtDataInicio or ends after dtDataFim is kept if it covers any day of the range.
        strSqlTurnoData = "(Select * From TurnoData Where TurnoData.DataInicio<='" + Format(dtDataFim, "yyyy-MM-dd") + "' And TurnoData.DataFim>='" + Format(dtDataInicio, "yyyy-MM-dd") + "')"

        'Lista os horários de referência
        strSql3 = "SELECT DiasProcEmpregado.numeroempregado, DiasProcEmpregado.Inicio AS Data, " & _
            " DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodosRef.HoraFim),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodosRef.HoraFim) ,DateAdd(""D"", qryHorariosPeriodosRef.DiaFim, DiasProcEmpregado.Inicio))) AS Horario," & _
            " Horarios.Tipohorario, qryHorariosPeriodosRef.MinimoHoras, qryHorariosPeriodosRef.MaximoHoras, qryHorariosPeriodosRef.ToleranciaFim As Tolerancia, Horarios.HoraInicioFimDia, " & _
            " Horarios.InserirPontoPrevisto, Horarios.AnularTempDuranteRefeicao, Horarios.InserirPontosEmFalta " & _
            " FROM (" & strSql2 & ") As qryHorariosPeriodosRef, Horarios, horarioempregado, (" & strSql & ") As DiasProcEmpregado" & _
            " WHERE DiasProcEmpregado.NumeroEmpregado > 0" & _
            " And Horarios.Horario = qryHorariosPeriodosRef.Horario and  qryHorariosPeriodosRef.DiadeSemana =  DiasProcEmpregado.DiadeSemana" & _
            " and (HorarioEmpregado.Horario = qryHorariosPeriodosRef.Horario or HorarioEmpregado.Horario = 0)" & _
            " and HorarioEmpregado.NumeroEmpregado =  DiasProcEmpregado.numeroempregado" & _
            " and HorarioEmpregado.datavigor = ( SELECT Max(horarioempregado.DataVigor)" & _
            " AS MaxOfDataVigor FROM horarioempregado  where horarioempregado.DataVigor <= DiasProcEmpregado.Inicio" & _
            " And horarioempregado.NumeroEmpregado =  DiasProcEmpregado.NumeroEmpregado )" & _
            " UNION" & _
            " SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio AS Data, " & _
            " DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodosRef.HoraFim),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodosRef.HoraFim) ,DateAdd(""D"", qryHorariosPeriodosRef.DiaFim, DiasProcEmpregado.Inicio))) AS Horario, Horarios.TipoHorario, qryHorariosPeriodosRef.MinimoHoras, qryHorariosPeriodosRef.MaximoHoras, qryHorariosPeriodosRef.ToleranciaFim As Tolerancia, Horarios.HoraInicioFimDia, " & _
            " Horarios.InserirPontoPrevisto, Horarios.AnularTempDuranteRefeicao, Horarios.InserirPontosEmFalta" & _
            " FROM (" & strSql2 & ") As qryHorariosPeriodosRef, Horarios, horarioempregado, (" & strSql & ") As DiasProcEmpregado" & _
            " WHERE DiasProcEmpregado.NumeroEmpregado > 0" & _
            " And (((Horarios.Horario)=qryHorariosPeriodosRef.[Horario]) AND ((qryHorariosPeriodosRef.Horario)=(select TurnoData.Horario From (" & strSqlTurnoData & ") As TurnoData where TurnoData.DataInicio <= DiasProcEmpregado.Inicio and TurnoData.DataFim >= DiasProcEmpregado.Inicio and TurnoData.Turno = HorarioEmpregado.Turno) Or (qryHorariosPeriodosRef.Horario)=0)" & _
            " AND ((qryHorariosPeriodosRef.DiaDeSemana) = DiasProcEmpregado.DiadeSemana)" & _
            " AND ((horarioempregado.NumeroEmpregado)=DiasProcEmpregado.numeroempregado) AND (horarioempregado.Horario) Is Null)" & _
            " AND ((horarioempregado.DataVigor)=(SELECT Max(horarioempregado.DataVigor) AS MaxOfDataVigor FROM horarioempregado" & _
            " where horarioempregado.DataVigor <= DiasProcEmpregado.Inicio And horarioempregado.NumeroEmpregado =  DiasProcEmpregado.NumeroEmpregado ))"

        'Lista todos os horários de entrada com as picagens ímpares de entrada e saída

        strSql17 = "SELECT qryPontosImparesEntrada.NumeroEmpregado, qryPontosImparesEntrada.Data, qryPontosImparesEntrada.Hora, qryHorarioEntrada.Horario, qryHorarioEntrada.Tolerancia, qryHorarioEntrada.TipoHorario," &
                   " (Select qryHorarioSaidaAlmoco.Horario From qryHorarioSaidaAlmoco Where qryHorarioSaidaAlmoco.Data = qryPontosImparesEntrada.Data AND qryHorarioSaidaAlmoco.numeroempregado = qryPontosImparesEntrada.NumeroEmpregado) AS FimAlmoco, qryPontosImparesEntrada.InserirPontosEmFalta" &
                   " FROM (" & strSql4 & ") As qryHorarioEntrada" &
                   " INNER JOIN (" & strSql9 & ") As qryPontosImparesEntrada" &
                   " ON (qryHorarioEntrada.Data = qryPontosImparesEntrada.Data) AND (qryHorarioEntrada.NumeroEmpregado = qryPontosImparesEntrada.NumeroEmpregado)"

        'Lista todos os horários de função do dia com as picagens ímpares de entrada e saída
        strSql5 = "SELECT DiasProcEmpregado.numeroempregado, DiasProcEmpregado.Inicio AS Data, " & _
            " DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodosRef.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodosRef.HoraInicio) ,DateAdd(""D"", qryHorariosPeriodosRef.DiaInicio, DiasProcEmpregado.Inicio))) AS Horario," & _
            " Horarios.Tipohorario, qryHorariosPeriodosRef.MinimoHoras, qryHorariosPeriodosRef.MaximoHoras, qryHorariosPeriodosRef.ToleranciaInicio As Tolerancia, Horarios.HoraInicioFimDia, " & _
            " Horarios.InserirPontoPrevisto, Horarios.ToleranciaPontoPrevisto, Horarios.AnularTempDuranteRefeicao, Horarios.InserirPontosEmFalta" & _
            " FROM (" & strSql2 & ") As qryHorariosPeriodosRef, Horarios, horarioempregado, (" & strSql & ") As DiasProcEmpregado" & _
            " WHERE DiasProcEmpregado.NumeroEmpregado > 0" & _
            " And Horarios.Horario = qryHorariosPeriodosRef.Horario and  qryHorariosPeriodosRef.DiadeSemana =  DiasProcEmpregado.DiadeSemana" & _
            " and (HorarioEmpregado.Horario = qryHorariosPeriodosRef.Horario or HorarioEmpregado.Horario = 0)" & _
            " and HorarioEmpregado.NumeroEmpregado =  DiasProcEmpregado.numeroempregado" & _
            " and HorarioEmpregado.datavigor = ( SELECT Max(horarioempregado.DataVigor)" & _
            " AS MaxOfDataVigor FROM horarioempregado  where horarioempregado.DataVigor <= DiasProcEmpregado.Inicio" & _
            " And horarioempregado.NumeroEmpregado =  DiasProcEmpregado.NumeroEmpregado)" & _
            " UNION" & _
            " SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio AS Data, " & _
            " DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodosRef.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodosRef.HoraInicio) ,DateAdd(""D"", qryHorariosPeriodosRef.DiaInicio, DiasProcEmpregado.Inicio))) AS Horario, Horarios.TipoHorario," &
            " qryHorariosPeriodosRef.MinimoHoras, qryHorariosPeriodosRef.MaximoHoras, qryHorariosPeriodosRef.ToleranciaInicio As Tolerancia, Horarios.HoraInicioFimDia, " &
            " Horarios.InserirPontoPrevisto, Horarios.ToleranciaPontoPrevisto, Horarios.AnularTempDuranteRefeicao, Horarios.InserirPontosEmFalta" & _
            " FROM (" & strSql2 & ") As qryHorariosPeriodosRef, Horarios, horarioempregado, (" & strSql & ") As DiasProcEmpregado" & _
            " WHERE DiasProcEmpregado.NumeroEmpregado > 0" & _
            " And (((Horarios.Horario)=qryHorariosPeriodosRef.[Horario]) AND ((qryHorariosPeriodosRef.Horario)=(select TurnoData.Horario From (" & strSqlTurnoData & ") As TurnoData where TurnoData.DataInicio <= DiasProcEmpregado.Inicio and TurnoData.DataFim >= DiasProcEmpregado.Inicio and TurnoData.Turno = HorarioEmpregado.Turno) Or (qryHorariosPeriodosRef.Horario)=0) AND ((qryHorariosPeriodosRef.DiaDeSemana) = DiasProcEmpregado.DiadeSemana)" & _
            " AND ((horarioempregado.NumeroEmpregado)=DiasProcEmpregado.numeroempregado) AND (horarioempregado.Horario) Is Null) AND ((horarioempregado.DataVigor)=(SELECT Max(horarioempregado.DataVigor) AS MaxOfDataVigor" &
            " FROM horarioempregado where horarioempregado.DataVigor <= DiasProcEmpregado.Inicio And horarioempregado.NumeroEmpregado =  DiasProcEmpregado.NumeroEmpregado ))"

        'Pontos ímpares com o horário do dia
        strSql6b = "SELECT Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHora, Ponto.DataHoraHorario, Ponto.Manual, qryPontoRegistosImparesHorario.Horario, qryPontoRegistosImparesHorario.TipoHorario, qryPontoRegistosImparesHorario.InserirPontosEmFalta" &
                   " FROM (" & strSql6 & ") As Ponto" &
                   " INNER JOIN (" & strSql8 & ") As qryPontoRegistosImparesHorario" &
                   " ON Ponto.Data = qryPontoRegistosImparesHorario.Data AND Ponto.NumeroEmpregado = qryPontoRegistosImparesHorario.NumeroEmpregado"

        'Pontos ímpares com os horários de saída e entrada do almoço (fim do almoço)
        strSql18 = "SELECT qryPontosImpares.NumeroEmpregado, qryPontosImpares.Data, qryPontosImpares.DataHoraHorario AS Hora, qryHorarioEntradaAlmoco.Horario, qryHorarioEntradaAlmoco.MinimoHoras, qryHorarioEntradaAlmoco.MaximoHoras, qryHorarioSaidaAlmoco.Horario AS FimAlmoco, qryPontosImpares.InserirPontosEmFalta" &
                   " FROM (" & strSql3 & ") As qryHorarioSaidaAlmoco" &
                   " INNER JOIN ((" & strSql5 & ") As qryHorarioEntradaAlmoco" &
                   " INNER JOIN (" & strSql6b & ") As qryPontosImpares" &
                   " ON (qryHorarioEntradaAlmoco.Data = qryPontosImpares.Data) AND (qryHorarioEntradaAlmoco.numeroempregado = qryPontosImpares.NumeroEmpregado))" &
                   " ON (qryHorarioSaidaAlmoco.Data = qryPontosImpares.Data) AND (qryHorarioSaidaAlmoco.numeroempregado = qryPontosImpares.NumeroEmpregado)"

        'Pontos ímpares com os horários de saída e entrada do almoço (início do almoço)
        strSql19 = "SELECT qryPontosImpares.NumeroEmpregado, qryPontosImpares.Data, qryPontosImpares.DataHoraHorario AS Hora, qryHorarioSaidaAlmoco.Horario, qryHorarioSaidaAlmoco.MinimoHoras, qryHorarioSaidaAlmoco.MaximoHoras, qryHorarioEntradaAlmoco.Horario AS InicioAlmoco, qryPontosImpares.InserirPontosEmFalta" &
                   " FROM (" & strSql5 & ") As qryHorarioEntradaAlmoco" &
                   " INNER JOIN ((" & strSql3 & ") As qryHorarioSaidaAlmoco" &
                   " INNER JOIN (" & strSql6b & ") As qryPontosImpares" &
                   " ON (qryHorarioSaidaAlmoco.Data = qryPontosImpares.Data) AND (qryHorarioSaidaAlmoco.numeroempregado = qryPontosImpares.NumeroEmpregado))" &
                   " ON (qryHorarioEntradaAlmoco.Data = qryPontosImpares.Data) AND (qryHorarioEntradaAlmoco.numeroempregado = qryPontosImpares.NumeroEmpregado)"

        'Todos os horários de saída do empregado
        strSql16 = "SELECT Pessoal.numeroempregado, " &
            " HorarioEmpregado.DataVigor, DiasProcessamento.dia AS Data, " &
            " DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodos_0.HoraFim),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodos_0.HoraFim) ,DateAdd( ""D"", qryHorariosPeriodos_0.DiaFim, DiasProcessamento.dia))) AS Hora, " &
            " Horarios.Tipohorario, Horarios.Horario, qryHorariosPeriodos_0.ToleranciaFim As Tolerancia, Horarios.HoraInicioFimDia, " &
            " Horarios.InserirPontoPrevisto, HorarioEmpregado.Emissor, HorarioEmpregado.OrdemTrabalho, HorarioEmpregado.Oficina" &
            " FROM qryHorariosPeriodos_0, Horarios, HorarioEmpregado, Pessoal, DiasProcessamento, FixaDiasSemana" &
            " WHERE Pessoal.NumeroEmpregado > 0 And Horarios.Horario = qryHorariosPeriodos_0.Horario" &
            " And qryHorariosPeriodos_0.DiadeSemana = FixaDiasSemana.Dia" &
            " And (DiasProcessamento.DiadeSemana In (Seg, Ter, Qua, Qui, Sex, Sab, Dom, Fer) OR qryHorariosPeriodos_0.DiadeSemana = 0)" &
            " and (HorarioEmpregado.Horario = qryHorariosPeriodos_0.Horario or HorarioEmpregado.Horario = 0)" &
            " and HorarioEmpregado.NumeroEmpregado =  Pessoal.numeroempregado " &
            " and HorarioEmpregado.datavigor = ( SELECT Max(HorarioEmpregado.DataVigor) AS MaxOfDataVigor" &
            " FROM HorarioEmpregado " &
            " where HorarioEmpregado.Data <= DiasProcessamento.Dia And HorarioEmpregado.NumeroEmpregado =  Pessoal.NumeroEmpregado )" &
            " UNION" &
            " SELECT Pessoal.NumeroEmpregado, " &
            " HorarioEmpregado.DataVigor, qryTurnoDataHorario.Data, " &
            " DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodos_0.HoraFim),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodos_0.HoraFim) ,DateAdd( ""D"", qryHorariosPeriodos_0.DiaFim, qryTurnoDataHorario.Data))) As Hora, " &
            " Horarios.TipoHorario, Horarios.Horario, qryHorariosPeriodos_0.ToleranciaFim AS Tolerancia, Horarios.HoraInicioFimDia, Horarios.InserirPontoPrevisto, HorarioEmpregado.Emissor, HorarioEmpregado.OrdemTrabalho, HorarioEmpregado.Oficina" &
            " FROM (HorarioEmpregado INNER JOIN (HorariosTiposPeriodos INNER JOIN ((Horarios INNER JOIN qryTurnoDataHorario ON Horarios.Horario = qryTurnoDataHorario.Horario)" &
            " INNER JOIN (FixaDiasSemana INNER JOIN qryHorariosPeriodos_0 ON FixaDiasSemana.Dia = qryHorariosPeriodos_0.DiaDeSemana) ON Horarios.Horario = qryHorariosPeriodos_0.Horario)" &
            " ON HorariosTiposPeriodos.TipoPeriodo = qryHorariosPeriodos_0.TipoPeriodo) ON HorarioEmpregado.Turno = qryTurnoDataHorario.Turno) INNER JOIN Pessoal ON HorarioEmpregado.NumeroEmpregado = Pessoal.NumeroEmpregado" &
            " WHERE Pessoal.Processar<>0 AND ( (((Horarios.Horario)>0 And HorarioEmpregado.Data <= qryTurnoDataHorario.Data AND " &
            " (Horarios.Horario)=[qryHorariosPeriodos_0].[Horario]) AND ((qryTurnoDataHorario.DiadeSemana) In ([Seg],[Ter],[Qua],[Qui],[Sex],[Sab],[Dom],[Fer])) AND" &
            " ((qryHorariosPeriodos_0.DiaDeSemana)=[FixaDiasSemana].[Dia]) AND ((HorariosTiposPeriodos.TipoPeriodo)=[qryHorariosPeriodos_0].[TipoPeriodo])) OR" &
            " (((Horarios.Horario)=[qryHorariosPeriodos_0].[Horario]) " &
            " AND ((qryHorariosPeriodos_0.DiaDeSemana)=0 And (qryHorariosPeriodos_0.DiaDeSemana)=[FixaDiasSemana].[Dia]) AND ((HorariosTiposPeriodos.TipoPeriodo)=[qryHorariosPeriodos_0].[TipoPeriodo])))"

        'Lista todos os horários de fim de preíodo
        strSql10 = "SELECT qryHorarioSaidaSub.NumeroEmpregado, qryHorarioSaidaSub.DataVigor, qryHorarioSaidaSub.Data, " &
            " qryHorarioSaidaSub.Hora AS Horario, qryHorarioSaidaSub.TipoHorario, Max(Ponto.DataHoraHorario) AS PontoSaida, Max(qryHorarioSaidaSub.Tolerancia) AS Tolerancia, " &
            " Max(qryHorarioSaidaSub.HoraInicioFimDia) AS HoraInicioFimDia, Max(qryHorarioSaidaSub.InserirPontoPrevisto) AS InserirPontoPrevisto, Max(qryHorarioSaidaSub.Emissor) AS Emissor, " &
            " Max(qryHorarioSaidaSub.OrdemTrabalho) AS OrdemTrabalho, Max(qryHorarioSaidaSub.Oficina) AS Oficina" &
            " FROM (" & strSql16 & ") As qryHorarioSaidaSub LEFT JOIN (" & strSql6 & ") As Ponto ON (qryHorarioSaidaSub.numeroempregado = Ponto.NumeroEmpregado) AND (qryHorarioSaidaSub.Data = Ponto.Data)" &
            " GROUP BY qryHorarioSaidaSub.NumeroEmpregado, qryHorarioSaidaSub.DataVigor, qryHorarioSaidaSub.Data, qryHorarioSaidaSub.Hora, qryHorarioSaidaSub.TipoHorario"

        ' Latest odd-day punch (Max of DataHora) per employee and day, the counterpart of
        ' strSql9's earliest one. strSql12 joins this to the end times of strSql10, so Periodo 4
        ' compares the last punch with each end time. strSql17 joins strSql9 to start times, so
        ' Periodo 1 uses the first punch.
        strSql13 = "SELECT qryPontoRegistosImparesHorario.NumeroEmpregado, qryPontoRegistosImparesHorario.Data, Max(qryPontoRegistosImparesHorario.DataHora) AS Hora, Max(qryPontoRegistosImparesHorario.InserirPontosEmFalta) As InserirPontosEmFalta" &
                   " FROM (" & strSql8 & ")" &
                   " As qryPontoRegistosImparesHorario" &
                   " GROUP BY qryPontoRegistosImparesHorario.NumeroEmpregado, qryPontoRegistosImparesHorario.Data"

        'Lista todos os horários de saída com as picagens ímpares de entrada e saída
        strSql12 = "SELECT qryPontosImparesSaida.NumeroEmpregado, qryPontosImparesSaida.Data, qryPontosImparesSaida.Hora, qryHorarioSaida.Horario, qryHorarioSaida.Tolerancia, qryHorarioSaida.TipoHorario," & _
            " (Select qryHorarioEntradaAlmoco.Horario From qryHorarioEntradaAlmoco Where qryHorarioEntradaAlmoco.Data = qryPontosImparesSaida.Data AND qryHorarioEntradaAlmoco.numeroempregado = qryPontosImparesSaida.NumeroEmpregado) AS InicioAlmoco, qryPontosImparesSaida.InserirPontosEmFalta" & _
            " FROM (" & strSql10 & ") As qryHorarioSaida" & _
            " INNER JOIN (" & strSql13 & ") As qryPontosImparesSaida" & _
            " ON (qryHorarioSaida.Data = qryPontosImparesSaida.Data) AND (qryHorarioSaida.NumeroEmpregado = qryPontosImparesSaida.NumeroEmpregado)"

        ' In Periodo 2 (strSql18), Horario is a period start from strSql5 and the FimAlmoco column
        ' is the matching period end from strSql3. In Periodo 3 (strSql19) it is the reverse:
        ' Horario is the period end and InicioAlmoco is the start. Periodo 1 and 4 take their
        ' Horario from the entry and exit schedules.
        If Periodo = 1 Then
            ' Keeps rows whose schedule sets InserirPontosEmFalta, inside the inclusive employee
            ' and day ranges, and only for TipoHorario 1 or 2. The employee numbers are
            ' concatenated into the text as plain numbers.
            strSql1 = "SELECT qryPontosImparesEntradaHorario.NumeroEmpregado, qryPontosImparesEntradaHorario.Data, qryPontosImparesEntradaHorario.Hora, qryPontosImparesEntradaHorario.Horario, qryPontosImparesEntradaHorario.FimAlmoco" &
                  " FROM (" & strSql17 & ")" &
                  " As qryPontosImparesEntradaHorario" &
                  " WHERE qryPontosImparesEntradaHorario.InserirPontosEmFalta<>0 And qryPontosImparesEntradaHorario.NumeroEmpregado >= " & lngEmpregadoIni & " And qryPontosImparesEntradaHorario.NumeroEmpregado <= " & lngEmpregadoFim & " And qryPontosImparesEntradaHorario.Data >= '" + Format(dtDataInicio, "yyyy-MM-dd") + "' And qryPontosImparesEntradaHorario.Data <= '" + Format(dtDataFim, "yyyy-MM-dd") + "' And (qryPontosImparesEntradaHorario.TipoHorario=1 OR qryPontosImparesEntradaHorario.TipoHorario=2)"
        ElseIf Periodo = 2 Then
            ' Same employee, day and InserirPontosEmFalta filters applied to strSql18. Unlike
            ' Periodo 1 and 4, there is no TipoHorario restriction.
            strSql1 = "SELECT qryPontosImparesSaidaInicioAlmoco.NumeroEmpregado, qryPontosImparesSaidaInicioAlmoco.Data, qryPontosImparesSaidaInicioAlmoco.Hora, qryPontosImparesSaidaInicioAlmoco.Horario, qryPontosImparesSaidaInicioAlmoco.MinimoHoras, qryPontosImparesSaidaInicioAlmoco.MaximoHoras, qryPontosImparesSaidaInicioAlmoco.FimAlmoco" &
                  " FROM (" & strSql18 & ")" &
                  " As qryPontosImparesSaidaInicioAlmoco" &
                  " WHERE qryPontosImparesSaidaInicioAlmoco.InserirPontosEmFalta<>0 And qryPontosImparesSaidaInicioAlmoco.NumeroEmpregado >= " & lngEmpregadoIni & " And qryPontosImparesSaidaInicioAlmoco.NumeroEmpregado <= " & lngEmpregadoFim & " And qryPontosImparesSaidaInicioAlmoco.Data >= '" + Format(dtDataInicio, "yyyy-MM-dd") + "' And qryPontosImparesSaidaInicioAlmoco.Data <= '" + Format(dtDataFim, "yyyy-MM-dd") + "'"
            ' strSql6b joins each punch to every odd punch of the same employee and Data, so the
            ' same row can come back several times. Grouping on every selected column collapses
            ' those repeats.
            strSql1 = strSql1 & " Group By qryPontosImparesSaidaInicioAlmoco.NumeroEmpregado, qryPontosImparesSaidaInicioAlmoco.Data, qryPontosImparesSaidaInicioAlmoco.Hora, qryPontosImparesSaidaInicioAlmoco.Horario, qryPontosImparesSaidaInicioAlmoco.MinimoHoras, qryPontosImparesSaidaInicioAlmoco.MaximoHoras, qryPontosImparesSaidaInicioAlmoco.FimAlmoco "
        ElseIf Periodo = 3 Then
            ' Same filters applied to strSql19, again without a TipoHorario restriction.
            strSql1 = "SELECT qryPontosImparesEntradaFimAlmoco.NumeroEmpregado, qryPontosImparesEntradaFimAlmoco.Data, qryPontosImparesEntradaFimAlmoco.Hora, qryPontosImparesEntradaFimAlmoco.Horario, qryPontosImparesEntradaFimAlmoco.MinimoHoras, qryPontosImparesEntradaFimAlmoco.MaximoHoras, qryPontosImparesEntradaFimAlmoco.InicioAlmoco" &
                  " FROM (" & strSql19 & ")" &
                  " As qryPontosImparesEntradaFimAlmoco" &
                  " WHERE qryPontosImparesEntradaFimAlmoco.InserirPontosEmFalta<>0 And qryPontosImparesEntradaFimAlmoco.NumeroEmpregado >= " & lngEmpregadoIni & " And qryPontosImparesEntradaFimAlmoco.NumeroEmpregado <= " & lngEmpregadoFim & " And qryPontosImparesEntradaFimAlmoco.Data >= '" + Format(dtDataInicio, "yyyy-MM-dd") + "' And qryPontosImparesEntradaFimAlmoco.Data <= '" + Format(dtDataFim, "yyyy-MM-dd") + "'"
            ' Grouping on every selected column collapses the repeats that the join in strSql6b
            ' produces.
            strSql1 = strSql1 & " Group By qryPontosImparesEntradaFimAlmoco.NumeroEmpregado, qryPontosImparesEntradaFimAlmoco.Data, qryPontosImparesEntradaFimAlmoco.Hora, qryPontosImparesEntradaFimAlmoco.Horario, qryPontosImparesEntradaFimAlmoco.MinimoHoras, qryPontosImparesEntradaFimAlmoco.MaximoHoras, qryPontosImparesEntradaFimAlmoco.InicioAlmoco"
        ElseIf Periodo = 4 Then
            ' Str puts a leading space before a non-negative number, so 12 becomes " 12", which
            ' the SQL text accepts. The TipoHorario 1 or 2 restriction matches Periodo 1.
            strSql1 = "SELECT qryPontosImparesSaidaHorario.NumeroEmpregado, qryPontosImparesSaidaHorario.Data, qryPontosImparesSaidaHorario.Hora, qryPontosImparesSaidaHorario.Horario, qryPontosImparesSaidaHorario.InicioAlmoco" &
                  " FROM (" & strSql12 & ")" & _
                  " As qryPontosImparesSaidaHorario" & _
                  " WHERE qryPontosImparesSaidaHorario.InserirPontosEmFalta<>0 And qryPontosImparesSaidaHorario.NumeroEmpregado >= " & Str(lngEmpregadoIni) & " AND qryPontosImparesSaidaHorario.NumeroEmpregado <= " & lngEmpregadoFim & " AND qryPontosImparesSaidaHorario.Data >= '" + Format(dtDataInicio, "yyyy-MM-dd") + "' AND qryPontosImparesSaidaHorario.Data <= '" + Format(dtDataFim, "yyyy-MM-dd") + "' And (qryPontosImparesSaidaHorario.TipoHorario=1 OR qryPontosImparesSaidaHorario.TipoHorario=2)"

        End If
        ' The loop depends on this order. Rows of one employee and day must be adjacent and sorted
        ' by punch time, so that Hora2 is the earlier punch and a change of day or employee marks
        ' the next group.
        If strSql1 <> "" Then strSql1 = strSql1 & " Order By NumeroEmpregado, Data, Hora"

        ' A failure while the query runs is logged with stage 1.
        lastIndex = 1
        ' For a Periodo outside 1 to 4, strSql1 is still empty here, and that empty text is what
        ' gets passed.
        dtPontosB = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql1)
        lastIndex = 2
        ' With no rows, the loop is skipped and the function goes straight to Clear and Return
        ' True.
        If dtPontosB.Rows.Count <> 0 Then

            ' Before the first row, Hora2 is Nothing and Empregado is 0. Every row passes through
            ' strSql8, which only keeps employees numbered 1 or more. The first row therefore
            ' always differs from Empregado and opens a group.
            Hora2 = Nothing
            iContador = 0
            While iContador < dtPontosB.Rows.Count
                ' A new group starts when the day of the month of Data differs from the day of the
                ' previous row's Hora, or when the employee changes. For example, employee 7 at
                ' 08:10 then 12:40 on the same day stays one group, and a following row for
                ' employee 8 opens a new one.
                If dtPontosB.Rows(iContador).Item("Data").day <> Hora2.Day Or Empregado <> dtPontosB.Rows(iContador).Item("NumeroEmpregado") Then
                    Hora2 = Nothing
                    blnInseriu = False
                    ' The boundary is loaded only when a group opens and keeps its value for every
                    ' later row of that group.
                    If (Periodo = 1) Or (Periodo = 2) Then
                        ' When this column is null, the boundary is Nothing. Periodo 1 and 2 read
                        ' FimAlmoco into InicioAlmoco, and Periodo 3 and 4 read InicioAlmoco into
                        ' FimAlmoco. Each test below uses the variable its Periodo filled.
                        If Not IsDBNull(dtPontosB.Rows(iContador).Item("FimAlmoco")) Then
                            InicioAlmoco = CType(dtPontosB.Rows(iContador).Item("FimAlmoco"), DateTime)
                        Else
                            ' Set to Nothing, the "InicioAlmoco = Nothing" term in the Periodo 1
                            ' test becomes true, so the punch is not limited by a lunch time.
                            InicioAlmoco = Nothing
                        End If
                    ElseIf (Periodo = 3) Or (Periodo = 4) Then
                        If Not IsDBNull(dtPontosB.Rows(iContador).Item("InicioAlmoco")) Then
                            FimAlmoco = CType(dtPontosB.Rows(iContador).Item("InicioAlmoco"), DateTime)
                        Else
                            ' Set to Nothing, "Hora > FimAlmoco" in the Periodo 4 test holds for
                            ' any punch. In Periodo 3, "Hora2 < FimAlmoco" can then never hold, so
                            ' the first Periodo 3 branch cannot fire.
                            FimAlmoco = Nothing
                        End If
                    End If
                End If

                ' Rows after an insertion in the same group skip every check below and only
                ' advance.
                lastIndex = 3
                If Not blnInseriu Then
                    ' And binds tighter than Or, so this is (Periodo 1 test) Or (Periodo 4 test).
                    ' Only clock hours are compared. For Periodo 1, with Horario 08:45 (hour 8) a
                    ' punch at 10:00 (hour 10 > 9) qualifies, but 09:59 does not. For Periodo 4,
                    ' with Horario 17:15 a punch at 15:59 (hour 15 < 16) qualifies, but 16:05 does
                    ' not.
                    If ((Periodo = 1 And (Hour(CType(dtPontosB.Rows(iContador).Item("Hora"), DateTime)) > (Hour(CType(dtPontosB.Rows(iContador).Item("Horario"), DateTime)) + 1))) _
                        And ((dtPontosB.Rows(iContador).Item("Hora") < InicioAlmoco) Or (InicioAlmoco = Nothing)) Or
                        (Periodo = 4 And (Hour(CType(dtPontosB.Rows(iContador).Item("Hora"), DateTime)) < (Hour(CType(dtPontosB.Rows(iContador).Item("Horario"), DateTime)) - 1))) And (dtPontosB.Rows(iContador).Item("Hora") > FimAlmoco)) Then
                        ' Stage 4 covers the Periodo 1 and 4 insertion.
                        lastIndex = 4
                        'Se a hora do Horário da entrada do Empregado está preenchido então veio de um turno
                        If dtPontosB.Rows(iContador).Item("Horario") < Now() Then

                            Dim strEmpregado As Long = CType(dtPontosB.Rows(iContador).Item("NumeroEmpregado"), Long)
                            ' The window is built from Horario, a TimeSerial of 15 minutes, and
                            ' signs -1 and 1. If SomaHoras steps back for -1 and forward for 1, as
                            ' the clamps below imply, Horario 08:00 gives 07:45 to 08:15.
                            Dim dtInicio As DateTime = SomaHoras(dtPontosB.Rows(iContador).Item("Horario"), TimeSerial(0, 15, 0), -1)
                            Dim dtFim As DateTime = SomaHoras(dtPontosB.Rows(iContador).Item("Horario"), TimeSerial(0, 15, 0), 1)
                            Dim dtTemPontoEntre As DateTime = Nothing
                            ' Only the Boolean result decides whether to insert; dtTemPontoEntre
                            ' is not read afterwards.
                            If Not TemPontoEntre(strEmpregado, dtInicio, dtFim, dtTemPontoEntre) Then
                                ' The day argument is Horario formatted as yyyy-MM-dd and
                                ' converted back, which is midnight of that day. The time inserted
                                ' is Horario itself: the schedule start for Periodo 1 and the
                                ' schedule end for Periodo 4.
                                InserirNovoPonto(dtPontosB.Rows(iContador).Item("NumeroEmpregado"), CDate(Format(dtPontosB.Rows(iContador).Item("Horario"), "yyyy-MM-dd")), dtPontosB.Rows(iContador).Item("Horario"), -2, 0, 0)
                                blnInseriu = True
                            End If
                        End If
                    ElseIf (Periodo = 2) Then

                        ' Stage 5 covers Periodo 2.
                        lastIndex = 5
                        ' Hora2 is past Nothing only from the second row of a group onward, so the
                        ' first punch of a day skips this half-way test.
                        If Hora2 > Nothing Then
                            If Not IsDBNull(dtPontosB.Rows(iContador).Item("MaximoHoras")) Then
                                ' Formatting to HH:mm and converting back gives a time on the
                                ' default day. DateDiff from Nothing then yields its length in
                                ' minutes.
                                Hora3 = CType(Format(dtPontosB.Rows(iContador).Item("MaximoHoras"), "HH:mm"), Date)
                            Else
                                Hora3 = Nothing
                            End If
                            ' With Horario 09:00 and MaximoHoras 04:00, DateDiff gives 240 and
                            ' half is 120, so the punch must be later than 11:00. It must also be
                            ' at or before the period end held in InicioAlmoco. With the end at
                            ' 13:00, a punch at 12:30 qualifies and one at 10:45 does not.
                            If (dtPontosB.Rows(iContador).Item("Hora") >= dtPontosB.Rows(iContador).Item("Horario")) And (dtPontosB.Rows(iContador).Item("Hora") > DateAdd(DateInterval.Minute, DateDiff(DateInterval.Minute, Nothing, Hora3) / 2, dtPontosB.Rows(iContador).Item("Horario"))) And (dtPontosB.Rows(iContador).Item("Hora") <= InicioAlmoco) Then
                                ' The point is MinimoHoras back from the punch, but never before
                                ' the period start. For example, 12:30 with MinimoHoras 03:00
                                ' gives 09:30, which is kept. MinimoHoras 04:00 would give 08:30,
                                ' which is raised to 09:00.
                                InicioHorario = SomaHoras(dtPontosB.Rows(iContador).Item("Hora"), dtPontosB.Rows(iContador).Item("MinimoHoras"), -1)
                                If InicioHorario < dtPontosB.Rows(iContador).Item("Horario") Then InicioHorario = dtPontosB.Rows(iContador).Item("Horario")
                                ' Only points already in the past are inserted.
                                If InicioHorario < Now() Then

                                    Dim strEmpregado As Long = CType(dtPontosB.Rows(iContador).Item("NumeroEmpregado"), Long)
                                    Dim dtInicio As DateTime = SomaHoras(InicioHorario, TimeSerial(0, 15, 0), -1)
                                    Dim dtFim As DateTime = SomaHoras(InicioHorario, TimeSerial(0, 15, 0), 1)
                                    Dim dtTemPontoEntre As DateTime = Nothing
                                    If Not TemPontoEntre(strEmpregado, dtInicio, dtFim, dtTemPontoEntre) Then
                                        InserirNovoPonto(dtPontosB.Rows(iContador).Item("NumeroEmpregado"), CDate(Format(dtPontosB.Rows(iContador).Item("Horario"), "yyyy-MM-dd")), InicioHorario, -2, 0, 0)
                                        blnInseriu = True
                                    End If
                                End If
                            End If
                        End If

                        ' Records this row as the previous one and moves forward to look at the
                        ' next row. Every path below steps back, so the common advance at the
                        ' bottom still moves by exactly one.
                        Empregado = CType(dtPontosB.Rows(iContador).Item("NumeroEmpregado"), Long)
                        Hora2 = dtPontosB.Rows(iContador).Item("Hora")
                        iContador = iContador + 1

                        If iContador < dtPontosB.Rows.Count Then
                            ' The next row belongs to another day or employee, so the current row
                            ' is the last punch of its group.
                            If dtPontosB.Rows(iContador).Item("Data").day <> Hora2.Day Or Empregado <> dtPontosB.Rows(iContador).Item("NumeroEmpregado") Then
                                'Se for a última picagem do dia
                                iContador = iContador - 1
                                ' For the last punch, the half-way rule is dropped. It only has to
                                ' fall no later than the period start plus MaximoHoras, so 09:00 +
                                ' 04:00 allows 12:50. This also covers a group with a single
                                ' punch. AndAlso keeps a null MaximoHoras away from SomaHoras.
                                If Not IsDBNull(dtPontosB.Rows(iContador).Item("MaximoHoras")) AndAlso dtPontosB.Rows(iContador).Item("Hora") <= SomaHoras(dtPontosB.Rows(iContador).Item("Horario"), dtPontosB.Rows(iContador).Item("MaximoHoras"), 1) Then
                                    ' Same computation and start-of-period clamp as in the
                                    ' half-way case above.
                                    InicioHorario = SomaHoras(dtPontosB.Rows(iContador).Item("Hora"), dtPontosB.Rows(iContador).Item("MinimoHoras"), -1)
                                    If InicioHorario < dtPontosB.Rows(iContador).Item("Horario") Then InicioHorario = dtPontosB.Rows(iContador).Item("Horario")
                                    If InicioHorario < Now() Then

                                        Dim strEmpregado As Long = CType(dtPontosB.Rows(iContador).Item("NumeroEmpregado"), Long)
                                        Dim dtInicio As DateTime = SomaHoras(InicioHorario, TimeSerial(0, 15, 0), -1)
                                        Dim dtFim As DateTime = SomaHoras(InicioHorario, TimeSerial(0, 15, 0), 1)
                                        Dim dtTemPontoEntre As DateTime = Nothing
                                        If Not TemPontoEntre(strEmpregado, dtInicio, dtFim, dtTemPontoEntre) Then
                                            InserirNovoPonto(dtPontosB.Rows(iContador).Item("NumeroEmpregado"), CDate(Format(dtPontosB.Rows(iContador).Item("Horario"), "yyyy-MM-dd")), InicioHorario, -2, 0, 0)
                                            blnInseriu = True
                                        End If
                                    End If
                                End If
                            Else
                                'Se nao for a última picagem do dia
                                iContador = iContador - 1
                            End If
                        Else
                            'Se for a última picagem do dia
                            iContador = iContador - 1
                            ' Same last-punch rule, applied when the current row is the last row
                            ' of the whole table.
                            If Not IsDBNull(dtPontosB.Rows(iContador).Item("MaximoHoras")) AndAlso dtPontosB.Rows(iContador).Item("Hora") <= SomaHoras(dtPontosB.Rows(iContador).Item("Horario"), dtPontosB.Rows(iContador).Item("MaximoHoras"), 1) Then
                                InicioHorario = SomaHoras(dtPontosB.Rows(iContador).Item("Hora"), dtPontosB.Rows(iContador).Item("MinimoHoras"), -1)
                                If InicioHorario < dtPontosB.Rows(iContador).Item("Horario") Then InicioHorario = dtPontosB.Rows(iContador).Item("Horario")
                                If InicioHorario < Now() Then

                                    Dim strEmpregado As Long = CType(dtPontosB.Rows(iContador).Item("NumeroEmpregado"), Long)
                                    Dim dtInicio As DateTime = SomaHoras(InicioHorario, TimeSerial(0, 15, 0), -1)
                                    Dim dtFim As DateTime = SomaHoras(InicioHorario, TimeSerial(0, 15, 0), 1)
                                    Dim dtTemPontoEntre As DateTime = Nothing
                                    If Not TemPontoEntre(strEmpregado, dtInicio, dtFim, dtTemPontoEntre) Then
                                        InserirNovoPonto(dtPontosB.Rows(iContador).Item("NumeroEmpregado"), CDate(Format(dtPontosB.Rows(iContador).Item("Horario"), "yyyy-MM-dd")), InicioHorario, -2, 0, 0)
                                        blnInseriu = True
                                    End If
                                End If
                            End If

                        End If
                    ElseIf (Periodo = 3) Then
                        ' Stage 6 covers Periodo 3. Here Horario is the period end and FimAlmoco
                        ' holds the period start. Because every branch needs Hora2, the first row
                        ' of a group, including a single-punch day, inserts nothing.
                        lastIndex = 6
                        ' First case: the previous punch is before the period start, and the
                        ' current punch lies between Horario minus MaximoHoras and Horario. For
                        ' example, with end 18:00 and MaximoHoras 04:00, the range is 14:00 to
                        ' 18:00. Previous 12:00 and current 15:10 with start 14:00 qualify.
                        If (Hora2 > Nothing And (dtPontosB.Rows(iContador).Item("Hora") >= SomaHoras(dtPontosB.Rows(iContador).Item("Horario"), dtPontosB.Rows(iContador).Item("MaximoHoras"), -1)) And (Hora2 < FimAlmoco) And (dtPontosB.Rows(iContador).Item("Hora") <= dtPontosB.Rows(iContador).Item("Horario"))) Then
                            ' The point is MinimoHoras after the current punch, capped at the
                            ' period end. For example, 15:10 + 02:00 = 17:10 is kept, while +
                            ' 03:00 would give 18:10, which is lowered to 18:00.
                            InicioHorario = SomaHoras(dtPontosB.Rows(iContador).Item("Hora"), dtPontosB.Rows(iContador).Item("MinimoHoras"), 1)

                            If InicioHorario > dtPontosB.Rows(iContador).Item("Horario") Then InicioHorario = dtPontosB.Rows(iContador).Item("Horario")
                            If blnObras = True Then
                                ' With blnObras, the computed and capped value is replaced
                                ' entirely by the InicioObraAposAlmoco result, so that value alone
                                ' decides the insert.
                                InicioHorario = InicioObraAposAlmoco(dtPontosB.Rows(iContador).Item("NumeroEmpregado"), FimAlmoco, dtPontosB.Rows(iContador).Item("Horario"))
                                ' Not applies to the equality before And. A Nothing result from
                                ' InicioObraAposAlmoco therefore blocks the insert here.
                                If Not InicioHorario = Nothing And InicioHorario < Now() Then

                                    Dim strEmpregado As Long = CType(dtPontosB.Rows(iContador).Item("NumeroEmpregado"), Long)
                                    Dim dtInicio As DateTime = SomaHoras(InicioHorario, TimeSerial(0, 15, 0), -1)
                                    Dim dtFim As DateTime = SomaHoras(InicioHorario, TimeSerial(0, 15, 0), 1)
                                    Dim dtTemPontoEntre As DateTime = Nothing
                                    If Not TemPontoEntre(strEmpregado, dtInicio, dtFim, dtTemPontoEntre) Then
                                        InserirNovoPonto(dtPontosB.Rows(iContador).Item("NumeroEmpregado"), CDate(Format(dtPontosB.Rows(iContador).Item("Horario"), "yyyy-MM-dd")), InicioHorario, -2, 0, 0)
                                        blnInseriu = True
                                    End If
                                End If
                            ElseIf blnObras = False Then
                                ' Without blnObras, the capped point computed above is used
                                ' unchanged.
                                If InicioHorario < Now() Then

                                    Dim strEmpregado As Long = CType(dtPontosB.Rows(iContador).Item("NumeroEmpregado"), Long)
                                    Dim dtInicio As DateTime = SomaHoras(InicioHorario, TimeSerial(0, 15, 0), -1)
                                    Dim dtFim As DateTime = SomaHoras(InicioHorario, TimeSerial(0, 15, 0), 1)
                                    Dim dtTemPontoEntre As DateTime = Nothing
                                    If Not TemPontoEntre(strEmpregado, dtInicio, dtFim, dtTemPontoEntre) Then
                                        InserirNovoPonto(dtPontosB.Rows(iContador).Item("NumeroEmpregado"), CDate(Format(dtPontosB.Rows(iContador).Item("Horario"), "yyyy-MM-dd")), InicioHorario, -2, 0, 0)
                                        blnInseriu = True
                                    End If
                                End If
                            End If
                        ElseIf (Hora2 <> Nothing And (Hora2 <= SomaHoras(dtPontosB.Rows(iContador).Item("Horario"), dtPontosB.Rows(iContador).Item("MaximoHoras"), -1)) And (dtPontosB.Rows(iContador).Item("Hora") > dtPontosB.Rows(iContador).Item("Horario"))) Then
                            ' Counted from the previous punch rather than the current one, and
                            ' capped at the period end. For example, 13:30 + 03:00 = 16:30.
                            InicioHorario = SomaHoras(Hora2, dtPontosB.Rows(iContador).Item("MinimoHoras"), 1)
                            If InicioHorario > dtPontosB.Rows(iContador).Item("Horario") Then InicioHorario = dtPontosB.Rows(iContador).Item("Horario")
                            If blnObras = True Then
                                ' Unlike the first case, a Nothing result here keeps the computed
                                ' point instead of blocking the insert.
                                InicioObra = InicioObraAposAlmoco(dtPontosB.Rows(iContador).Item("NumeroEmpregado"), FimAlmoco, dtPontosB.Rows(iContador).Item("Horario"))
                                If InicioObra <> Nothing Then InicioHorario = InicioObra
                            End If
                            If InicioHorario < Now() Then

                                Dim strEmpregado As Long = CType(dtPontosB.Rows(iContador).Item("NumeroEmpregado"), Long)
                                Dim dtInicio As DateTime = SomaHoras(InicioHorario, TimeSerial(0, 15, 0), -1)
                                Dim dtFim As DateTime = SomaHoras(InicioHorario, TimeSerial(0, 15, 0), 1)
                                Dim dtTemPontoEntre As DateTime = Nothing
                                If Not TemPontoEntre(strEmpregado, dtInicio, dtFim, dtTemPontoEntre) Then
                                    InserirNovoPonto(dtPontosB.Rows(iContador).Item("NumeroEmpregado"), CDate(Format(dtPontosB.Rows(iContador).Item("Horario"), "yyyy-MM-dd")), InicioHorario, -2, 0, 0)
                                    blnInseriu = True
                                End If
                            End If
                        ElseIf Hora2 <> Nothing Then
                            ' Third case, taken when neither test matched: record this row, then
                            ' look at the next row to find out whether this is the last punch of
                            ' the group. The index is stepped back on every path.
                            Empregado = CType(dtPontosB.Rows(iContador).Item("NumeroEmpregado"), Long)
                            Hora2 = dtPontosB.Rows(iContador).Item("Hora")
                            iContador = iContador + 1

                            If iContador < dtPontosB.Rows.Count Then
                                If dtPontosB.Rows(iContador).Item("Data").day <> Hora2.Day Or Empregado <> dtPontosB.Rows(iContador).Item("NumeroEmpregado") Then
                                    'Se for a última picagem do dia
                                    iContador = iContador - 1
                                    ' The last punch of the day falls after the period end, so the
                                    ' period end itself is inserted.
                                    If dtPontosB.Rows(iContador).Item("Hora") > dtPontosB.Rows(iContador).Item("Horario") Then
                                        InicioHorario = dtPontosB.Rows(iContador).Item("Horario")
                                        If InicioHorario < Now() Then

                                            Dim strEmpregado As Long = CType(dtPontosB.Rows(iContador).Item("NumeroEmpregado"), Long)
                                            Dim dtInicio As DateTime = SomaHoras(InicioHorario, TimeSerial(0, 15, 0), -1)
                                            Dim dtFim As DateTime = SomaHoras(InicioHorario, TimeSerial(0, 15, 0), 1)
                                            Dim dtTemPontoEntre As DateTime = Nothing
                                            If Not TemPontoEntre(strEmpregado, dtInicio, dtFim, dtTemPontoEntre) Then
                                                InserirNovoPonto(dtPontosB.Rows(iContador).Item("NumeroEmpregado"), CDate(Format(dtPontosB.Rows(iContador).Item("Horario"), "yyyy-MM-dd")), InicioHorario, -2, 0, 0)
                                                blnInseriu = True
                                            End If
                                        End If
                                    End If
                                Else
                                    'Se não for a última picagem do dia
                                    iContador = iContador - 1
                                End If
                            Else
                                'Se for a última picagem do dia
                                iContador = iContador - 1
                                ' Same rule for the last row of the whole table.
                                If dtPontosB.Rows(iContador).Item("Hora") > dtPontosB.Rows(iContador).Item("Horario") Then
                                    InicioHorario = dtPontosB.Rows(iContador).Item("Horario")
                                    If InicioHorario < Now() Then

                                        Dim strEmpregado As Long = CType(dtPontosB.Rows(iContador).Item("NumeroEmpregado"), Long)
                                        Dim dtInicio As DateTime = SomaHoras(InicioHorario, TimeSerial(0, 15, 0), -1)
                                        Dim dtFim As DateTime = SomaHoras(InicioHorario, TimeSerial(0, 15, 0), 1)
                                        Dim dtTemPontoEntre As DateTime = Nothing
                                        If Not TemPontoEntre(strEmpregado, dtInicio, dtFim, dtTemPontoEntre) Then
                                            InserirNovoPonto(dtPontosB.Rows(iContador).Item("NumeroEmpregado"), CDate(Format(dtPontosB.Rows(iContador).Item("Horario"), "yyyy-MM-dd")), InicioHorario, -2, 0, 0)
                                            blnInseriu = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                ' Stage 7 is the shared advance. It records this row as the previous one for the
                ' next row's group test and checks.
                lastIndex = 7
                Empregado = CType(dtPontosB.Rows(iContador).Item("NumeroEmpregado"), Long)
                Hora2 = dtPontosB.Rows(iContador).Item("Hora")
                iContador += 1
            End While
        End If

        ' Reached only when no error occurred; it empties the table and returns True.
        dtPontosB.Clear()
        Return True

' Reached only through On Error, because Return True comes before this label. The result therefore
' stays False here.
TrataErro:

        ' With MsgOk at 0, GravaLinha receives ErrosWS.txt under DirectoriaAplicacao and a line
        ' built from Now, the method name, lastIndex and Err.Description. Otherwise the
        ' description is shown in a message box.
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " InserirFalhaPicagens(" & lastIndex & ") " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If


    End Function
End Module
