' Finds employee-days in a date range whose clock punches come in an odd number, and inserts
' inferred punches for them: a morning entry, a lunch exit, a return from lunch or an evening
' exit, as chosen by Periodo. InserirFalhaPicagensNew builds its SQL from nested strings and runs
' the one for the chosen Periodo through LigacaoFastOLEDB.FastExecReader. It then walks the rows
' in employee, date and time order, treating each employee and day as a group. For each group it
' reads a lunch boundary from a named query and compares each punch with the scheduled time. It
' calls InserirNovoPonto only for times already past that have no punch within 15 minutes. Any
' error goes to Erro_Trap, which logs or shows it and leaves the result False.
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.OLEDB
Imports System.Data.SqlClient
Imports WatchComm

Partial Module Processamento

    ''' <summary>
    ''' Returns True once the chosen query has run and its rows were walked, and False if any error
    ''' reaches Erro_Trap. Periodo picks the case: 1 entry, 2 lunch exit, 3 return from lunch, 4
    ''' exit. Any other value builds no query, so the empty table makes it return True without
    ''' changes. EmpregadoIni and EmpregadoFim bound NumeroEmpregado inclusively, and blnObras lets
    ''' ProcessamentoObras supply the return time in case 3.
    ''' </summary>
    Public Function InserirFalhaPicagensNew(ByVal Periodo As Byte, ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, ByVal DataInicio As Date, ByVal DataFim As Date, ByVal blnObras As Boolean) As Boolean
        'Inputs: Data_Inicio e Data_Fim dentro do dia de fevereiro e entradas e saídas emparelhadas.

        Dim i As Integer, IniAlmoco As Date
        ' Tabela starts as an empty table, so the row count test further down works even when no
        ' query is run.
        Dim Tabela As DataTable = New DataTable, HoraPonto As Date, FimAlmoco As Date
        ' DataPontoRelogio is the time of the punch about to be inserted; FimObraAlmoco holds the
        ' InicioObraAposAlmoco result before it is allowed to replace that time.
        Dim DataPontoRelogio As Date, FimObraAlmoco As Date
        Dim Empregado As Long, PontosEmParelho2 As String, DiasFevereiro As String, PontosEmParelho3 As String
        Dim PontosEmParelho1 As String, EntradasSemParelho As String
        Dim SaidasSemParelho As String, PontosEmParelho4 As String, PontosSemParelho4 As String, Situacao As String
        Dim PontosSemParelho1 As String, PontosSemParelho2 As String, PontosSemParelho3 As String, PontosEmParelhoCalculo As String
        ' ConsultaPontosEmParelho stays empty when Periodo is not 1 to 4, which is how the query
        ' run is skipped. InsertPonto marks that the current employee-day group already got an
        ' inserted punch, and it is reset at each group change.
        Dim ConsultaPontosEmParelho As String = "", InsertPonto As Boolean
        Dim RegistosDia As String, PontosEmParelhoFim As String, HorasAlmoco As Date
        Dim PessoalHorario As String, HorariosPeriodosRef As String

        Dim strSQL2 As String

        ' Any run-time error from here on, including one raised inside the SQL call or a helper,
        ' jumps to Erro_Trap.
        On Error GoTo Erro_Trap

        ' The result stays False unless execution reaches the Return True after the loop; the
        ' error path never changes it.
        InserirFalhaPicagensNew = False

        strSQL2 = "SELECT TurnoDataFiltrado.Turno, DiasProcessamento.Dia AS Data, TurnoDataFiltrado.Horario, DiasProcessamento.DiadeSemana FROM DiasProcessamento, TurnoDataFiltrado WHERE (DiasProcessamento.Dia Between TurnoDataFiltrado.DataInicio And TurnoDataFiltrado.DataFim)"

        ' PessoalHorario gives one row per employee, day and schedule period, with the period
        ' start time. That time is the day moved by DiaInicio days plus HoraInicio's hours and
        ' minutes, e.g. HoraInicio 22:00 with DiaInicio 1 on a Monday gives Tuesday 22:00. The
        ' first SELECT uses the HorarioEmpregado row with the latest DataVigor whose Data is not
        ' after the day. The UNION adds schedules reached through qryTurnoDataHorario shifts for
        ' employees with Processar<>0.
        PessoalHorario = "SELECT Pessoal.numeroempregado,  HorarioEmpregado.DataVigor, DiasProcessamento.dia AS Data,  DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodos_0.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodos_0.HoraInicio) ,DateAdd( ""D"", qryHorariosPeriodos_0.DiaInicio, DiasProcessamento.dia))) AS Hora,  Horarios.Tipohorario, Horarios.Horario, qryHorariosPeriodos_0.ToleranciaInicio As Tolerancia, qryHorariosPeriodos_0.MinimoHoras, Horarios.HoraInicioFimDia, Horarios.InserirPontoPrevisto, HorarioEmpregado.Emissor, HorarioEmpregado.OrdemTrabalho, HorarioEmpregado.Oficina, Horarios.ToleranciaPontoPrevisto" & _
                         " FROM qryHorariosPeriodos_0, Horarios, HorarioEmpregado, Pessoal, DiasProcessamento, FixadiasSemana" & _
                         " WHERE Pessoal.NumeroEmpregado > 0 And Horarios.Horario = qryHorariosPeriodos_0.Horario and qryHorariosPeriodos_0.DiadeSemana = FixaDiasSemana.Dia And (DiasProcessamento.DiadeSemana In (Seg, Ter, Qua, Qui, Sex, Sab, Dom, Fer) OR qryHorariosPeriodos_0.DiadeSemana = 0) and (HorarioEmpregado.Horario = qryHorariosPeriodos_0.Horario or HorarioEmpregado.Horario = 0) and HorarioEmpregado.NumeroEmpregado =  Pessoal.numeroempregado and HorarioEmpregado.datavigor = ( SELECT Max(HorarioEmpregado.DataVigor) AS MaxOfDataVigor  FROM HorarioEmpregado  where HorarioEmpregado.Data <= DiasProcessamento.Dia And HorarioEmpregado.NumeroEmpregado =  Pessoal.NumeroEmpregado)" & _
                         " Union SELECT Pessoal.NumeroEmpregado,  HorarioEmpregado.DataVigor, qryTurnoDataHorario.Data, DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodos_0.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodos_0.HoraInicio) ,DateAdd( ""D"", qryHorariosPeriodos_0.DiaInicio, qryTurnoDataHorario.Data))) As Hora,  Horarios.TipoHorario, Horarios.Horario, qryHorariosPeriodos_0.ToleranciaInicio AS Tolerancia, qryHorariosPeriodos_0.MinimoHoras,  Horarios.HoraInicioFimDia, Horarios.InserirPontoPrevisto, HorarioEmpregado.Emissor, HorarioEmpregado.OrdemTrabalho,  HorarioEmpregado.Oficina, Horarios.ToleranciaPontoPrevisto FROM (HorarioEmpregado INNER JOIN (HorariosTiposPeriodos INNER JOIN ((Horarios INNER JOIN qryTurnoDataHorario ON Horarios.Horario = qryTurnoDataHorario.Horario) INNER JOIN (FixaDiasSemana INNER JOIN qryHorariosPeriodos_0 ON FixaDiasSemana.Dia = qryHorariosPeriodos_0.DiaDeSemana) ON Horarios.Horario = qryHorariosPeriodos_0.Horario) ON HorariosTiposPeriodos.TipoPeriodo = qryHorariosPeriodos_0.TipoPeriodo) ON HorarioEmpregado.Turno = qryTurnoDataHorario.Turno) INNER JOIN Pessoal ON HorarioEmpregado.NumeroEmpregado = Pessoal.NumeroEmpregado" & _
                         " WHERE Pessoal.Processar<>0 AND ( (((Horarios.Horario)>0 And HorarioEmpregado.Data <= qryTurnoDataHorario.Data AND (Horarios.Horario)=qryHorariosPeriodos_0.Horario) AND ((qryTurnoDataHorario.DiadeSemana) In (Seg,Ter,Qua,Qui,Sex,Sab,Dom,Fer)) AND ((qryHorariosPeriodos_0.DiaDeSemana)=FixaDiasSemana.Dia) AND ((HorariosTiposPeriodos.TipoPeriodo)=qryHorariosPeriodos_0.TipoPeriodo)) OR (((Horarios.Horario)=qryHorariosPeriodos_0.Horario)  AND ((qryHorariosPeriodos_0.DiaDeSemana)=0 And (qryHorariosPeriodos_0.DiaDeSemana)=FixaDiasSemana.Dia) AND ((HorariosTiposPeriodos.TipoPeriodo)=qryHorariosPeriodos_0.TipoPeriodo)))"

        ' PontosEmParelhoCalculo is the punch set every later query draws from: all Ponto rows in
        ' the range on days whose stored DiasProcEmpregado.RegistosDia count is odd, so their
        ' punches cannot all form entry/exit pairs. Range bounds are written as 'yyyy-MM-dd' text
        ' literals.
        PontosEmParelhoCalculo = "(Select Ponto.* From Ponto Inner Join DiasProcEmpregado On Ponto.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado AND Ponto.Data = DiasProcEmpregado.Inicio Where DiasProcEmpregado.RegistosDia % 2 <> 0 And Ponto.Data>='" & Format$(DataInicio, "yyyy-MM-dd") & "' And Ponto.Data<='" & Format$(DataFim, "yyyy-MM-dd") & "')"
        ' PontosSemParelho1 pairs each scheduled start from PessoalHorario with the earliest
        ' DataHoraHorario punch of that employee and day. The LEFT JOIN keeps schedule rows that
        ' have no odd-day punches, leaving PontoEntrada Null. The Min aggregates fold the
        ' per-punch rows back to one row per schedule start.
        PontosSemParelho1 = "SELECT qryHorarioEntradaSub.NumeroEmpregado, qryHorarioEntradaSub.DataVigor, qryHorarioEntradaSub.Data, qryHorarioEntradaSub.Hora AS Horario, qryHorarioEntradaSub.TipoHorario, Min(Ponto.DataHoraHorario) AS PontoEntrada, Min(qryHorarioEntradaSub.Tolerancia) AS Tolerancia, Min(qryHorarioEntradaSub.MinimoHoras) AS MinimoHoras, Min(qryHorarioEntradaSub.HoraInicioFimDia) AS HoraInicioFimDia, Min(qryHorarioEntradaSub.InserirPontoPrevisto) AS InserirPontoPrevisto, qryHorarioEntradaSub.ToleranciaPontoPrevisto, Min(qryHorarioEntradaSub.Emissor) AS Emissor, Min(qryHorarioEntradaSub.OrdemTrabalho) AS OrdemTrabalho, Min(qryHorarioEntradaSub.Oficina) AS Oficina FROM (" & PessoalHorario & ") As qryHorarioEntradaSub LEFT JOIN (" & PontosEmParelhoCalculo & ") As Ponto ON (qryHorarioEntradaSub.Data = Ponto.Data) AND (qryHorarioEntradaSub.numeroempregado = Ponto.NumeroEmpregado) GROUP BY qryHorarioEntradaSub.NumeroEmpregado, qryHorarioEntradaSub.DataVigor, qryHorarioEntradaSub.Data, qryHorarioEntradaSub.Hora, qryHorarioEntradaSub.TipoHorario, qryHorarioEntradaSub.ToleranciaPontoPrevisto"

        ' RegistosDia recounts punches live from Ponto, skipping rows with Anulado<>0 and employee
        ' numbers below 1, giving one count per employee and day in the range.
        RegistosDia = "SELECT Ponto.NumeroEmpregado, Ponto.Data, Count(Ponto.DataHora) AS NumeroPicagens " & _
                      " FROM Ponto " & _
                      " Where (Ponto.Anulado = 0 And Ponto.NumeroEmpregado >= 1) And Ponto.Data>='" & Format$(DataInicio, "yyyy-MM-dd") & "' And Ponto.Data<='" & Format$(DataFim, "yyyy-MM-dd") & "'" & _
                      " Group By Ponto.NumeroEmpregado, Ponto.Data"

        ' PontosEmParelhoFim keeps only employee-days whose live count is odd. Queries that join
        ' it with PontosEmParelhoCalculo therefore need a day that is odd by both the stored and
        ' the live count.
        PontosEmParelhoFim = "SELECT qryPontoRegistosDia.NumeroEmpregado, qryPontoRegistosDia.Data, qryPontoRegistosDia.NumeroPicagens " & _
                              "FROM (" & RegistosDia & ") As qryPontoRegistosDia WHERE qryPontoRegistosDia.NumeroPicagens % 2 <> 0"

        ' DiasFevereiro is the set of DiasProcEmpregado rows in the range with an odd RegistosDia;
        ' it supplies the schedule (Horario) and weekday for each such day.
        DiasFevereiro = "(Select * From DiasProcEmpregado Where DiasProcEmpregado.RegistosDia % 2 <> 0 And DiasProcEmpregado.Inicio>='" & Format$(DataInicio, "yyyy-MM-dd") & "' And DiasProcEmpregado.Inicio<='" & Format$(DataFim, "yyyy-MM-dd") & " ')"

        ' PontosEmParelho1 lists each punch of an odd day with the day's schedule, TipoHorario and
        ' InserirPontosEmFalta flag, ordered by employee, date and schedule time. Because the
        ' joins are inner, a day missing from DiasProcEmpregado or Horarios drops out.
        PontosEmParelho1 = "SELECT Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHora, Ponto.DataHoraHorario, Ponto.Manual," & _
                            " DiasProcEmpregado.Horario, Horarios.TipoHorario, Horarios.InserirPontosEmFalta " & _
                            "FROM (Horarios INNER JOIN (" & DiasFevereiro & ") As DiasProcEmpregado ON Horarios.Horario = DiasProcEmpregado.Horario) INNER JOIN ((" & PontosEmParelhoCalculo & ") As Ponto INNER JOIN (" & PontosEmParelhoFim & ") As qryPontoRegistosImpares ON (Ponto.Data = qryPontoRegistosImpares.Data) AND (Ponto.NumeroEmpregado = qryPontoRegistosImpares.NumeroEmpregado) AND (Ponto.Data = qryPontoRegistosImpares.Data)) ON (DiasProcEmpregado.Inicio = qryPontoRegistosImpares.Data) AND (DiasProcEmpregado.NumeroEmpregado = qryPontoRegistosImpares.NumeroEmpregado) Order By Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHoraHorario"

        ' PontosEmParelho2 reduces those punches to the first DataHora per employee-day. Max of
        ' the flag is nonzero when any row of the day allows missing punches to be inserted.
        PontosEmParelho2 = "SELECT qryPontoRegistosImparesHorario.NumeroEmpregado, qryPontoRegistosImparesHorario.Data, Min(qryPontoRegistosImparesHorario.DataHora) AS Hora, Max(qryPontoRegistosImparesHorario.InserirPontosEmFalta) As InserirPontosEmFalta " & _
                           " FROM (" & PontosEmParelho1 & ") As qryPontoRegistosImparesHorario GROUP BY qryPontoRegistosImparesHorario.NumeroEmpregado, qryPontoRegistosImparesHorario.Data"

        ' HorariosPeriodosRef keeps only schedule periods whose type has TipoHoras=-1; the queries
        ' below alias these as the lunch start and lunch end.
        HorariosPeriodosRef = "SELECT HorariosPeriodos.Horario, HorariosPeriodos.TipoPeriodo, HorariosPeriodos.DiaDeSemana, HorariosPeriodos.HoraInicio, HorariosPeriodos.FlexInicio, HorariosPeriodos.ToleranciaInicio, HorariosPeriodos.HoraFim, HorariosPeriodos.FlexFim, HorariosPeriodos.ToleranciaFim, HorariosPeriodos.MinimoHoras, HorariosPeriodos.MaximoHoras, HorariosPeriodos.DiaInicio, HorariosPeriodos.DiaFim, HorariosPeriodos.Oficina " & _
                    "FROM HorariosTiposPeriodos INNER JOIN HorariosPeriodos ON HorariosTiposPeriodos.TipoPeriodo = HorariosPeriodos.TipoPeriodo " & _
                    "WHERE HorariosTiposPeriodos.TipoHoras=-1"

        ' TurnoData holds the shift rows whose DataInicio..DataFim span overlaps the requested
        ' range. It is used to find the schedule for employees whose HorarioEmpregado row has a
        ' Null Horario.
        Dim TurnoData As String

        'Período de Fevereiro com horário sem entrada.
        TurnoData = "(Select * From TurnoData Where TurnoData.DataInicio<='" & Format$(DataFim, "yyyy-MM-dd") & "' And TurnoData.DataFim>='" & Format$(DataInicio, "yyyy-MM-dd") & " ')"

        ' This first PontosSemParelho2 gives, for each odd day, the end of the TipoHoras=-1 period
        ' (HoraFim moved by DiaFim days) with its Minimo/MaximoHoras and ToleranciaFim. The first
        ' SELECT covers HorarioEmpregado rows whose Horario matches the period's schedule or is 0,
        ' taking the latest DataVigor not after the day. The UNION covers rows with a Null Horario
        ' through the TurnoData shift that covers the day. PontosEmParelho4 and SaidasSemParelho
        ' copy this text when concatenated, so its later reassignment must stay after them.
        PontosSemParelho2 = "SELECT DiasProcEmpregado.numeroempregado, DiasProcEmpregado.Inicio AS Data, " & _
                            " DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodosRef.HoraFim),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodosRef.HoraFim) ,DateAdd(""D"", qryHorariosPeriodosRef.DiaFim, DiasProcEmpregado.Inicio))) AS Horario," & _
                            " Horarios.Tipohorario, qryHorariosPeriodosRef.MinimoHoras, qryHorariosPeriodosRef.MaximoHoras, qryHorariosPeriodosRef.ToleranciaFim As Tolerancia, Horarios.HoraInicioFimDia, " & _
                            " Horarios.InserirPontoPrevisto, Horarios.AnularTempDuranteRefeicao, Horarios.InserirPontosEmFalta " & _
                            " FROM (" & HorariosPeriodosRef & ") As qryHorariosPeriodosRef, Horarios, horarioempregado, (" & DiasFevereiro & ") As DiasProcEmpregado " & _
                            "WHERE DiasProcEmpregado.NumeroEmpregado > 0 And Horarios.Horario = qryHorariosPeriodosRef.Horario and  qryHorariosPeriodosRef.DiadeSemana =  DiasProcEmpregado.DiadeSemana and (HorarioEmpregado.Horario = qryHorariosPeriodosRef.Horario or HorarioEmpregado.Horario = 0) and " & _
                            "HorarioEmpregado.NumeroEmpregado =  DiasProcEmpregado.numeroempregado and HorarioEmpregado.datavigor = ( SELECT Max(horarioempregado.DataVigor) AS MaxOfDataVigor" & _
                            " FROM horarioempregado  where horarioempregado.DataVigor <= DiasProcEmpregado.Inicio And horarioempregado.NumeroEmpregado =  DiasProcEmpregado.NumeroEmpregado )" & _
                            " UNION " & _
                            "SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio AS Data, " & _
                            " DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodosRef.HoraFim),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodosRef.HoraFim) ,DateAdd(""D"", qryHorariosPeriodosRef.DiaFim, DiasProcEmpregado.Inicio))) AS Horario," & _
                            " Horarios.TipoHorario, qryHorariosPeriodosRef.MinimoHoras, qryHorariosPeriodosRef.MaximoHoras, qryHorariosPeriodosRef.ToleranciaFim As Tolerancia, Horarios.HoraInicioFimDia, " & _
                            " Horarios.InserirPontoPrevisto, Horarios.AnularTempDuranteRefeicao, Horarios.InserirPontosEmFalta" & _
                            " FROM (" & HorariosPeriodosRef & ") As qryHorariosPeriodosRef, Horarios, horarioempregado, (" & DiasFevereiro & ") As DiasProcEmpregado" & _
                            " WHERE DiasProcEmpregado.NumeroEmpregado > 0 And (((Horarios.Horario)=qryHorariosPeriodosRef.[Horario]) AND ((qryHorariosPeriodosRef.Horario)=(select TurnoData.Horario From (" & TurnoData & ") As TurnoData where TurnoData.DataInicio <= DiasProcEmpregado.Inicio and TurnoData.DataFim >= DiasProcEmpregado.Inicio and TurnoData.Turno = HorarioEmpregado.Turno) Or (qryHorariosPeriodosRef.Horario)=0) AND ((qryHorariosPeriodosRef.DiaDeSemana) = DiasProcEmpregado.DiadeSemana) AND ((horarioempregado.NumeroEmpregado)=DiasProcEmpregado.numeroempregado) AND (horarioempregado.Horario) Is Null) AND ((horarioempregado.DataVigor)=(SELECT Max(horarioempregado.DataVigor) AS MaxOfDataVigor FROM horarioempregado where horarioempregado.DataVigor <= DiasProcEmpregado.Inicio And horarioempregado.NumeroEmpregado =  DiasProcEmpregado.NumeroEmpregado ))"

        ' EntradasSemParelho matches each day's first punch (Hora) with its scheduled start
        ' (Horario) and tolerance. FimAlmoco comes from qryHorarioSaidaAlmoco, which is referenced
        ' by name as a table or saved query rather than being one of the strings built here.
        EntradasSemParelho = "SELECT qryPontosImparesEntrada.NumeroEmpregado, qryPontosImparesEntrada.Data, qryPontosImparesEntrada.Hora, qryHorarioEntrada.Horario, qryHorarioEntrada.Tolerancia, qryHorarioEntrada.TipoHorario, (Select qryHorarioSaidaAlmoco.Horario From qryHorarioSaidaAlmoco Where qryHorarioSaidaAlmoco.Data = qryPontosImparesEntrada.Data AND qryHorarioSaidaAlmoco.numeroempregado = qryPontosImparesEntrada.NumeroEmpregado) AS FimAlmoco, qryPontosImparesEntrada.InserirPontosEmFalta " & _
                           "FROM (" & PontosSemParelho1 & ") As qryHorarioEntrada INNER JOIN (" & PontosEmParelho2 & ") As qryPontosImparesEntrada ON (qryHorarioEntrada.Data = qryPontosImparesEntrada.Data) AND (qryHorarioEntrada.NumeroEmpregado = qryPontosImparesEntrada.NumeroEmpregado)"

        ' PontosSemParelho3 mirrors the first PontosSemParelho2 but takes the period start
        ' (HoraInicio moved by DiaInicio days) and ToleranciaInicio. This gives the lunch start
        ' that is aliased qryHorarioEntradaAlmoco below.
        PontosSemParelho3 = "SELECT DiasProcEmpregado.numeroempregado, DiasProcEmpregado.Inicio AS Data, " & _
                            " DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodosRef.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodosRef.HoraInicio) ,DateAdd(""D"", qryHorariosPeriodosRef.DiaInicio, DiasProcEmpregado.Inicio))) AS Horario," & _
                            " Horarios.Tipohorario, qryHorariosPeriodosRef.MinimoHoras, qryHorariosPeriodosRef.MaximoHoras, qryHorariosPeriodosRef.ToleranciaInicio As Tolerancia, Horarios.HoraInicioFimDia, " & _
                            " Horarios.InserirPontoPrevisto, Horarios.ToleranciaPontoPrevisto, Horarios.AnularTempDuranteRefeicao, Horarios.InserirPontosEmFalta" & _
                            " FROM (" & HorariosPeriodosRef & ") As qryHorariosPeriodosRef, Horarios, horarioempregado, (" & DiasFevereiro & ") As DiasProcEmpregado" & _
                            " WHERE DiasProcEmpregado.NumeroEmpregado > 0 And Horarios.Horario = qryHorariosPeriodosRef.Horario and  qryHorariosPeriodosRef.DiadeSemana =  DiasProcEmpregado.DiadeSemana and (HorarioEmpregado.Horario = qryHorariosPeriodosRef.Horario or HorarioEmpregado.Horario = 0) and " & _
                            "HorarioEmpregado.NumeroEmpregado =  DiasProcEmpregado.numeroempregado and HorarioEmpregado.datavigor = ( SELECT Max(horarioempregado.DataVigor) AS MaxOfDataVigor" & _
                            " FROM horarioempregado  where horarioempregado.DataVigor <= DiasProcEmpregado.Inicio And horarioempregado.NumeroEmpregado =  DiasProcEmpregado.NumeroEmpregado)" & _
                            " UNION " & _
                            "SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio AS Data, " & _
                            " DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodosRef.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodosRef.HoraInicio) ,DateAdd(""D"", qryHorariosPeriodosRef.DiaInicio, DiasProcEmpregado.Inicio))) AS Horario," & _
                            " Horarios.TipoHorario, qryHorariosPeriodosRef.MinimoHoras, qryHorariosPeriodosRef.MaximoHoras, qryHorariosPeriodosRef.ToleranciaInicio As Tolerancia, Horarios.HoraInicioFimDia, " & _
                            " Horarios.InserirPontoPrevisto, Horarios.ToleranciaPontoPrevisto, Horarios.AnularTempDuranteRefeicao, Horarios.InserirPontosEmFalta" & _
                            " FROM (" & HorariosPeriodosRef & ") As qryHorariosPeriodosRef, Horarios, horarioempregado, (" & DiasFevereiro & ") As DiasProcEmpregado" & _
                            " WHERE DiasProcEmpregado.NumeroEmpregado > 0 And (((Horarios.Horario)=qryHorariosPeriodosRef.[Horario]) AND ((qryHorariosPeriodosRef.Horario)=(select TurnoData.Horario From (" & TurnoData & ") As TurnoData where TurnoData.DataInicio <= DiasProcEmpregado.Inicio and TurnoData.DataFim >= DiasProcEmpregado.Inicio and TurnoData.Turno = HorarioEmpregado.Turno) Or (qryHorariosPeriodosRef.Horario)=0) AND ((qryHorariosPeriodosRef.DiaDeSemana) = DiasProcEmpregado.DiadeSemana) AND ((horarioempregado.NumeroEmpregado)=DiasProcEmpregado.numeroempregado) AND (horarioempregado.Horario) Is Null) AND ((horarioempregado.DataVigor)=(SELECT Max(horarioempregado.DataVigor) AS MaxOfDataVigor FROM horarioempregado where horarioempregado.DataVigor <= DiasProcEmpregado.Inicio And horarioempregado.NumeroEmpregado =  DiasProcEmpregado.NumeroEmpregado ))"

        ' PontosEmParelho3 joins every odd-day punch with every PontosEmParelho1 row for the same
        ' employee and date, so a day with 3 punches yields 9 rows. The Group By added for Periodo
        ' 2 and 3 folds those repeats back together.
        PontosEmParelho3 = "SELECT Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHora, Ponto.DataHoraHorario, Ponto.Manual, qryPontoRegistosImparesHorario.Horario, qryPontoRegistosImparesHorario.TipoHorario, qryPontoRegistosImparesHorario.InserirPontosEmFalta " & _
                           "FROM (" & PontosEmParelhoCalculo & ") As Ponto INNER JOIN (" & PontosEmParelho1 & ") As qryPontoRegistosImparesHorario ON Ponto.Data = qryPontoRegistosImparesHorario.Data AND Ponto.NumeroEmpregado = qryPontoRegistosImparesHorario.NumeroEmpregado"

        ' PontosEmParelho4 feeds Periodo 2. It gives each punch (DataHoraHorario as Hora) with the
        ' lunch-period start as Horario, that row's MinimoHoras and MaximoHoras, and the
        ' lunch-period end as FimAlmoco.
        PontosEmParelho4 = "SELECT qryPontosImpares.NumeroEmpregado, qryPontosImpares.Data, qryPontosImpares.DataHoraHorario AS Hora, qryHorarioEntradaAlmoco.Horario, qryHorarioEntradaAlmoco.MinimoHoras, qryHorarioEntradaAlmoco.MaximoHoras, qryHorarioSaidaAlmoco.Horario AS FimAlmoco, qryPontosImpares.InserirPontosEmFalta " & _
                           "FROM (" & PontosSemParelho2 & ") As qryHorarioSaidaAlmoco INNER JOIN ((" & PontosSemParelho3 & ") As qryHorarioEntradaAlmoco INNER JOIN (" & PontosEmParelho3 & ") As qryPontosImpares ON (qryHorarioEntradaAlmoco.Data = qryPontosImpares.Data) AND (qryHorarioEntradaAlmoco.numeroempregado = qryPontosImpares.NumeroEmpregado)) ON (qryHorarioSaidaAlmoco.Data = qryPontosImpares.Data) AND (qryHorarioSaidaAlmoco.numeroempregado = qryPontosImpares.NumeroEmpregado)"

        ' SaidasSemParelho feeds Periodo 3. It gives the same punches with the lunch-period end as
        ' Horario and the lunch-period start as InicioAlmoco; MinimoHoras and MaximoHoras come
        ' from the end-side row.
        SaidasSemParelho = "SELECT qryPontosImpares.NumeroEmpregado, qryPontosImpares.Data, qryPontosImpares.DataHoraHorario AS Hora, qryHorarioSaidaAlmoco.Horario, qryHorarioSaidaAlmoco.MinimoHoras, qryHorarioSaidaAlmoco.MaximoHoras, qryHorarioEntradaAlmoco.Horario AS InicioAlmoco, qryPontosImpares.InserirPontosEmFalta " & _
               "FROM (" & PontosSemParelho3 & ") As qryHorarioEntradaAlmoco INNER JOIN ((" & PontosSemParelho2 & ") As qryHorarioSaidaAlmoco INNER JOIN (" & PontosEmParelho3 & ") As qryPontosImpares ON (qryHorarioSaidaAlmoco.Data = qryPontosImpares.Data) AND (qryHorarioSaidaAlmoco.numeroempregado = qryPontosImpares.NumeroEmpregado)) ON (qryHorarioEntradaAlmoco.Data = qryPontosImpares.Data) AND (qryHorarioEntradaAlmoco.numeroempregado = qryPontosImpares.NumeroEmpregado)"

        ' This first PontosSemParelho4 is the period-end twin of PessoalHorario: HoraFim moved by
        ' DiaFim days, with ToleranciaFim as Tolerancia. Only Situacao reads it before it is
        ' reassigned.
        PontosSemParelho4 = "SELECT Pessoal.numeroempregado,  HorarioEmpregado.DataVigor, DiasProcessamento.dia AS Data, " & _
                             " DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodos_0.HoraFim),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodos_0.HoraFim) ,DateAdd( ""D"", qryHorariosPeriodos_0.DiaFim, DiasProcessamento.dia))) AS Hora, " & _
                             " Horarios.Tipohorario, Horarios.Horario, qryHorariosPeriodos_0.ToleranciaFim As Tolerancia, Horarios.HoraInicioFimDia, " & _
                             " Horarios.InserirPontoPrevisto, HorarioEmpregado.Emissor, HorarioEmpregado.OrdemTrabalho, HorarioEmpregado.Oficina" & _
                             " FROM qryHorariosPeriodos_0, Horarios, HorarioEmpregado, Pessoal, DiasProcessamento, FixaDiasSemana" & _
                             " WHERE Pessoal.NumeroEmpregado > 0 And Horarios.Horario = qryHorariosPeriodos_0.Horario And qryHorariosPeriodos_0.DiadeSemana = FixaDiasSemana.Dia And (DiasProcessamento.DiadeSemana In (Seg, Ter, Qua, Qui, Sex, Sab, Dom, Fer) OR qryHorariosPeriodos_0.DiadeSemana = 0) and (HorarioEmpregado.Horario = qryHorariosPeriodos_0.Horario or HorarioEmpregado.Horario = 0) and" & _
                             " HorarioEmpregado.NumeroEmpregado =  Pessoal.numeroempregado  and HorarioEmpregado.datavigor = ( SELECT Max(HorarioEmpregado.DataVigor) AS MaxOfDataVigor" & _
                             " FROM HorarioEmpregado  where HorarioEmpregado.Data <= DiasProcessamento.Dia And HorarioEmpregado.NumeroEmpregado =  Pessoal.NumeroEmpregado" & _
                             " )" & _
                             " UNION " & _
                             "SELECT Pessoal.NumeroEmpregado,  HorarioEmpregado.DataVigor, qryTurnoDataHorario.Data, " & _
                             " DateAdd(""Minute"",Datepart(""Minute"",qryHorariosPeriodos_0.HoraFim),dateadd(""Hour"", Datepart(""Hour"",qryHorariosPeriodos_0.HoraFim) ,DateAdd( ""D"", qryHorariosPeriodos_0.DiaFim, qryTurnoDataHorario.Data))) As Hora, " & _
                             " Horarios.TipoHorario, Horarios.Horario, qryHorariosPeriodos_0.ToleranciaFim AS Tolerancia, Horarios.HoraInicioFimDia," & _
                             " Horarios.InserirPontoPrevisto, HorarioEmpregado.Emissor, HorarioEmpregado.OrdemTrabalho, HorarioEmpregado.Oficina" & _
                             " FROM (HorarioEmpregado INNER JOIN (HorariosTiposPeriodos INNER JOIN ((Horarios INNER JOIN qryTurnoDataHorario ON Horarios.Horario = qryTurnoDataHorario.Horario) INNER JOIN (FixaDiasSemana INNER JOIN qryHorariosPeriodos_0 ON FixaDiasSemana.Dia = qryHorariosPeriodos_0.DiaDeSemana) ON Horarios.Horario = qryHorariosPeriodos_0.Horario) ON HorariosTiposPeriodos.TipoPeriodo = qryHorariosPeriodos_0.TipoPeriodo) ON HorarioEmpregado.Turno = qryTurnoDataHorario.Turno) INNER JOIN Pessoal ON HorarioEmpregado.NumeroEmpregado = Pessoal.NumeroEmpregado" & _
                             " WHERE Pessoal.Processar<>0 AND (" & _
                             " (((Horarios.Horario)>0 And HorarioEmpregado.Data <= qryTurnoDataHorario.Data AND  (Horarios.Horario)=[qryHorariosPeriodos_0].[Horario]) AND ((qryTurnoDataHorario.DiadeSemana) In ([Seg],[Ter],[Qua],[Qui],[Sex],[Sab],[Dom],[Fer])) AND ((qryHorariosPeriodos_0.DiaDeSemana)=[FixaDiasSemana].[Dia]) AND ((HorariosTiposPeriodos.TipoPeriodo)=[qryHorariosPeriodos_0].[TipoPeriodo])) OR" & _
                             " (((Horarios.Horario)=[qryHorariosPeriodos_0].[Horario])  AND ((qryHorariosPeriodos_0.DiaDeSemana)=0 And (qryHorariosPeriodos_0.DiaDeSemana)=[FixaDiasSemana].[Dia]) AND ((HorariosTiposPeriodos.TipoPeriodo)=[qryHorariosPeriodos_0].[TipoPeriodo])))"

        ' Situacao pairs each scheduled end with the latest DataHoraHorario punch of that
        ' employee-day as PontoSaida. The LEFT JOIN keeps schedule ends that have no odd-day
        ' punches.
        Situacao = "SELECT qryHorarioSaidaSub.NumeroEmpregado, qryHorarioSaidaSub.DataVigor, qryHorarioSaidaSub.Data, " & _
                   " qryHorarioSaidaSub.Hora AS Horario, qryHorarioSaidaSub.TipoHorario, Max(Ponto.DataHoraHorario) AS PontoSaida, Max(qryHorarioSaidaSub.Tolerancia) AS Tolerancia, " & _
                   " Max(qryHorarioSaidaSub.HoraInicioFimDia) AS HoraInicioFimDia, Max(qryHorarioSaidaSub.InserirPontoPrevisto) AS InserirPontoPrevisto, Max(qryHorarioSaidaSub.Emissor) AS Emissor, " & _
                   " Max(qryHorarioSaidaSub.OrdemTrabalho) AS OrdemTrabalho, Max(qryHorarioSaidaSub.Oficina) AS Oficina" & _
                   " FROM (" & PontosSemParelho4 & ") As qryHorarioSaidaSub" & _
                   " LEFT JOIN (" & PontosEmParelhoCalculo & ") As Ponto ON (qryHorarioSaidaSub.numeroempregado = Ponto.NumeroEmpregado) AND (qryHorarioSaidaSub.Data = Ponto.Data)" & _
                   " GROUP BY qryHorarioSaidaSub.NumeroEmpregado, qryHorarioSaidaSub.DataVigor, qryHorarioSaidaSub.Data, qryHorarioSaidaSub.Hora, qryHorarioSaidaSub.TipoHorario"

        ' Reassigned: PontosSemParelho2 now gives the last punch (Max DataHora) of each odd day.
        ' The earlier lunch-end text is already embedded in PontosEmParelho4 and SaidasSemParelho,
        ' so they are unaffected.
        PontosSemParelho2 = "SELECT qryPontoRegistosImparesHorario.NumeroEmpregado, qryPontoRegistosImparesHorario.Data, Max(qryPontoRegistosImparesHorario.DataHora) AS Hora, Max(qryPontoRegistosImparesHorario.InserirPontosEmFalta) As InserirPontosEmFalta" & _
                            " FROM (" & PontosEmParelho1 & ") As qryPontoRegistosImparesHorario GROUP BY qryPontoRegistosImparesHorario.NumeroEmpregado, qryPontoRegistosImparesHorario.Data"

        ' Reassigned: PontosSemParelho4 now feeds Periodo 4, matching each day's last punch with
        ' the scheduled end from Situacao. InicioAlmoco comes from qryHorarioEntradaAlmoco by
        ' name, not from the PontosSemParelho3 text.
        PontosSemParelho4 = "SELECT qryPontosImparesSaida.NumeroEmpregado, qryPontosImparesSaida.Data, qryPontosImparesSaida.Hora, qryHorarioSaida.Horario, qryHorarioSaida.Tolerancia, qryHorarioSaida.TipoHorario, " & _
                        "(Select qryHorarioEntradaAlmoco.Horario From qryHorarioEntradaAlmoco Where qryHorarioEntradaAlmoco.Data = qryPontosImparesSaida.Data AND qryHorarioEntradaAlmoco.numeroempregado = qryPontosImparesSaida.NumeroEmpregado) AS InicioAlmoco, qryPontosImparesSaida.InserirPontosEmFalta" & _
                      " FROM (" & Situacao & ") As qryHorarioSaida INNER JOIN (" & PontosSemParelho2 & ") As qryPontosImparesSaida ON (qryHorarioSaida.Data = qryPontosImparesSaida.Data)" & " AND (qryHorarioSaida.NumeroEmpregado = qryPontosImparesSaida.NumeroEmpregado)"

        ' Every case wraps its source query with the same filters: InserirPontosEmFalta<>0,
        ' NumeroEmpregado within EmpregadoIni..EmpregadoFim inclusive, and Data within the range.
        ' Cases 1 and 4 also keep only TipoHorario 1 or 2.
        If Periodo = 1 Then     'Entradas
            ConsultaPontosEmParelho = "SELECT qryPontosImparesEntradaHorario.NumeroEmpregado, qryPontosImparesEntradaHorario.Data, qryPontosImparesEntradaHorario.Hora, qryPontosImparesEntradaHorario.Horario, qryPontosImparesEntradaHorario.FimAlmoco" & _
                                      " FROM (" & EntradasSemParelho & ") As qryPontosImparesEntradaHorario" & _
                                      " WHERE qryPontosImparesEntradaHorario.InserirPontosEmFalta<>0 And qryPontosImparesEntradaHorario.NumeroEmpregado >= " & EmpregadoIni & " And qryPontosImparesEntradaHorario.NumeroEmpregado <= " & EmpregadoFim & " And qryPontosImparesEntradaHorario.Data >= '" & Format$(DataInicio, "yyyy-MM-dd") & "' And qryPontosImparesEntradaHorario.Data <= '" & Format$(DataFim, "yyyy-MM-dd") & "' And (qryPontosImparesEntradaHorario.TipoHorario=1 OR qryPontosImparesEntradaHorario.TipoHorario=2)"
        Else
            If Periodo = 2 Then 'Horas da Saida de Almoço Calculadas Pelo Horario de Entrada de Almoço
                ConsultaPontosEmParelho = "SELECT qryPontosImparesSaidaInicioAlmoco.NumeroEmpregado, qryPontosImparesSaidaInicioAlmoco.Data, qryPontosImparesSaidaInicioAlmoco.Hora, qryPontosImparesSaidaInicioAlmoco.Horario, qryPontosImparesSaidaInicioAlmoco.MinimoHoras, qryPontosImparesSaidaInicioAlmoco.MaximoHoras, qryPontosImparesSaidaInicioAlmoco.FimAlmoco" & _
                                          " FROM (" & PontosEmParelho4 & ") As qryPontosImparesSaidaInicioAlmoco" & _
                                          " WHERE qryPontosImparesSaidaInicioAlmoco.InserirPontosEmFalta<>0 And qryPontosImparesSaidaInicioAlmoco.NumeroEmpregado >= " & EmpregadoIni & " And qryPontosImparesSaidaInicioAlmoco.NumeroEmpregado <= " & EmpregadoFim & " And qryPontosImparesSaidaInicioAlmoco.Data >= '" & Format$(DataInicio, "yyyy-MM-dd") & "' And qryPontosImparesSaidaInicioAlmoco.Data <= '" & Format$(DataFim, "yyyy-MM-dd") & "'"
                ' This Group By removes the repeated rows produced by the self-join inside
                ' PontosEmParelho3, so each distinct punch and lunch window appears once; case 3
                ' does the same.
                ConsultaPontosEmParelho = ConsultaPontosEmParelho & " Group By qryPontosImparesSaidaInicioAlmoco.NumeroEmpregado, qryPontosImparesSaidaInicioAlmoco.Data, qryPontosImparesSaidaInicioAlmoco.Hora, qryPontosImparesSaidaInicioAlmoco.Horario, qryPontosImparesSaidaInicioAlmoco.MinimoHoras, qryPontosImparesSaidaInicioAlmoco.MaximoHoras, qryPontosImparesSaidaInicioAlmoco.FimAlmoco "
            Else
                If Periodo = 3 Then  'Horas da Entrada Apos Almoço
                    ConsultaPontosEmParelho = "SELECT qryPontosImparesEntradaFimAlmoco.NumeroEmpregado, qryPontosImparesEntradaFimAlmoco.Data, qryPontosImparesEntradaFimAlmoco.Hora, qryPontosImparesEntradaFimAlmoco.Horario, qryPontosImparesEntradaFimAlmoco.MinimoHoras, qryPontosImparesEntradaFimAlmoco.MaximoHoras, qryPontosImparesEntradaFimAlmoco.InicioAlmoco" & _
                                              " FROM (" & SaidasSemParelho & ") As qryPontosImparesEntradaFimAlmoco" & _
                                              " WHERE qryPontosImparesEntradaFimAlmoco.InserirPontosEmFalta<>0 And qryPontosImparesEntradaFimAlmoco.NumeroEmpregado >= " & Str(EmpregadoIni) & " And qryPontosImparesEntradaFimAlmoco.NumeroEmpregado <= " & Str(EmpregadoFim) & " And qryPontosImparesEntradaFimAlmoco.Data >= '" & Format$(DataInicio, "yyyy-MM-dd") & "' And qryPontosImparesEntradaFimAlmoco.Data <= '" & Format$(DataFim, "yyyy-MM-dd") & "'"
                    ConsultaPontosEmParelho = ConsultaPontosEmParelho & " Group By qryPontosImparesEntradaFimAlmoco.NumeroEmpregado, qryPontosImparesEntradaFimAlmoco.Data, qryPontosImparesEntradaFimAlmoco.Hora, qryPontosImparesEntradaFimAlmoco.Horario, qryPontosImparesEntradaFimAlmoco.MinimoHoras, qryPontosImparesEntradaFimAlmoco.MaximoHoras, qryPontosImparesEntradaFimAlmoco.InicioAlmoco"
                Else 'Saidas
                    If Periodo = 4 Then
                        ConsultaPontosEmParelho = "SELECT qryPontosImparesSaidaHorario.NumeroEmpregado, qryPontosImparesSaidaHorario.Data, qryPontosImparesSaidaHorario.Hora, qryPontosImparesSaidaHorario.Horario, qryPontosImparesSaidaHorario.InicioAlmoco" & _
                                                  " FROM (" & PontosSemParelho4 & ") As qryPontosImparesSaidaHorario" & _
                                                  " WHERE qryPontosImparesSaidaHorario.InserirPontosEmFalta<>0 And qryPontosImparesSaidaHorario.NumeroEmpregado >= " & Str(EmpregadoIni) & " AND qryPontosImparesSaidaHorario.NumeroEmpregado <= " & Str(EmpregadoFim) & " AND qryPontosImparesSaidaHorario.Data >= '" & Format$(DataInicio, "yyyy-MM-dd") & "'" & " AND qryPontosImparesSaidaHorario.Data <= '" & Format$(DataFim, "yyyy-MM-dd") & "' And (qryPontosImparesSaidaHorario.TipoHorario=1 OR qryPontosImparesSaidaHorario.TipoHorario=2)"
                    End If
                End If
            End If
        End If

        ' The employee, date and time ordering is what the loop relies on, because it spots a new
        ' group only by comparing each row with the one before.
        If ConsultaPontosEmParelho <> "" Then
            ConsultaPontosEmParelho = ConsultaPontosEmParelho & " Order By NumeroEmpregado, Data, Hora"
            ' Every column the loop reads must be in the chosen SELECT: NumeroEmpregado, Data,
            ' Hora and Horario, plus MinimoHoras and MaximoHoras for cases 2 and 3.
            Tabela = LigacaoFastOLEDB.FastExecReader(ConsultaPontosEmParelho)
        End If

        ' With no rows there is nothing to insert, and the empty Then branch falls through to
        ' Return True.
        If Tabela.Rows.Count = 0 Then
        Else
            ' Nothing gives HoraPonto the zero date, the same value as the #12:00:00 AM# literal
            ' tested below, so that literal means no earlier punch in the current group.
            HoraPonto = Nothing

            ' Each iteration receives the previous row's time and employee in HoraPonto and
            ' Empregado. Cases 2 and 3 may step i forward to peek at the next row, but every such
            ' path steps it back before Next, so each row is visited once.
            For i = 0 To Tabela.Rows.Count - 1
                ' A new group starts when the employee changes, or when the day-of-month of Data
                ' differs from the day of the previous row's Hora. Every row has NumeroEmpregado
                ' of at least 1 through the joins while Empregado starts at 0, so the first row
                ' always opens a group.
                If Tabela.Rows(i)("Data").day <> HoraPonto.Day Or Empregado <> Tabela.Rows(i)("NumeroEmpregado") Then
                    HoraPonto = Nothing
                    InsertPonto = False
                    ' Only the lunch bound the current case uses is refreshed; the other variable
                    ' keeps whatever value it last had.
                    If Periodo = 1 Or Periodo = 2 Then
                        ' FimAlmoco is read per group from qryHorarioSaidaAlmoco, with 0 as the
                        ' default. It caps late entries in case 1 and lunch exits in case 2.
                        FimAlmoco = FuncoesWeb.LerCampoTabela("qryHorarioSaidaAlmoco", "Horario", "NumeroEmpregado=" & Tabela.Rows(i)("NumeroEmpregado") & " And Data='" & Format$(Tabela.Rows(i)("Data"), "yyyy-MM-dd") & "'", 0)
                    Else
                        If Periodo = 3 Or Periodo = 4 Then
                            ' IniAlmoco is read the same way from qryHorarioEntradaAlmoco. It is
                            ' the lower bound for case 4 exits and the reference the previous
                            ' punch is tested against in case 3.
                            IniAlmoco = FuncoesWeb.LerCampoTabela("qryHorarioEntradaAlmoco", "Horario", "NumeroEmpregado=" & Tabela.Rows(i)("NumeroEmpregado") & " And Data='" & Format$(Tabela.Rows(i)("Data"), "yyyy-MM-dd") & "'", 0)
                        End If
                    End If
                End If

                ' After a punch has been inserted for the group, the group's remaining rows are
                ' only recorded in HoraPonto and Empregado, not evaluated.
                If InsertPonto = False Then
                    ' Cases 1 and 4 compare hour components only. Case 1 fires when the punch hour
                    ' exceeds the scheduled hour plus one and the punch precedes FimAlmoco, or no
                    ' lunch end was found: schedule 08:59 with punch 10:00 gives 10 > 9 and fires,
                    ' while 08:00 with 09:59 gives 9 > 9 and does not. Case 4 mirrors this, e.g.
                    ' schedule 17:00 with punch 15:30 gives 15 < 16 and fires if the punch is
                    ' after IniAlmoco.
                    If (Periodo = 1 And Hour(CDate(Tabela.Rows(i)("Hora"))) > Hour(CDate(Tabela.Rows(i)("Horario"))) + 1 And (Tabela.Rows(i)("Hora") < FimAlmoco Or FimAlmoco = #12:00:00 AM#)) Or (Periodo = 4 And Hour(CDate(Tabela.Rows(i)("Hora"))) < Hour(CDate(Tabela.Rows(i)("Horario"))) - 1 And Tabela.Rows(i)("Hora") > IniAlmoco) Then

                        If Tabela.Rows(i)("Horario") < Now Then    '-- Insere o ponto previsto caso o horário de saída já tenha decorrido
                            ' The punch is placed at the scheduled time itself. It is inserted
                            ' only if TemPontoEntre returns False for the window from 15 minutes
                            ' before to 15 minutes after that time, so an existing nearby punch
                            ' blocks it.
                            If ProcessamentoObras.TemPontoEntre(Tabela.Rows(i)("NumeroEmpregado"), FuncoesWeb.SomaHoras(Tabela.Rows(i)("Horario"), TimeSerial(0, 15, 0), -1), FuncoesWeb.SomaHoras(Tabela.Rows(i)("Horario"), TimeSerial(0, 15, 0), 1), Nothing) = False Then
                                InserirNovoPonto(Tabela.Rows(i)("NumeroEmpregado"), Format$(Tabela.Rows(i)("Horario"), "yyyy-MM-dd"), Tabela.Rows(i)("Horario"), -2, 0, 0)
                                InsertPonto = True
                            End If
                        End If
                    Else
                        ' In case 2, Horario is the lunch start and FimAlmoco the lunch end.
                        If Periodo = 2 Then
                            ' This test applies only from the second row of a group onward, when
                            ' HoraPonto holds the previous punch of the same employee and day.
                            If HoraPonto > #12:00:00 AM# Then
                                If Not IsDBNull(Tabela.Rows(i)("MaximoHoras")) Then
                                    ' MaximoHoras is reduced to its HH:mm text and read back as a
                                    ' time. A Null maximum becomes the zero date, which makes the
                                    ' half-window below zero minutes.
                                    HorasAlmoco = Format$(Tabela.Rows(i)("MaximoHoras"), "HH:mm")
                                Else
                                    HorasAlmoco = Nothing
                                End If

                                ' Fires when the punch is at or after lunch start, more than half
                                ' of MaximoHoras past it, and not after FimAlmoco. With lunch
                                ' 12:00–13:00 and MaximoHoras 01:00 the threshold is 12:30, so a
                                ' punch at 12:40 qualifies and one at 12:20 does not.
                                If Tabela.Rows(i)("Hora") >= Tabela.Rows(i)("Horario") And Tabela.Rows(i)("Hora") > DateAdd(DateInterval.Minute, DateDiff(DateInterval.Minute, #12:00:00 AM#, HorasAlmoco) / 2, CDate(Tabela.Rows(i)("Horario"))) And Tabela.Rows(i)("Hora") <= FimAlmoco Then   'Saida antes do almoco.
                                    ' SomaHoras with sign -1 moves the punch back by MinimoHoras
                                    ' to give the inferred exit, e.g. 12:40 with MinimoHoras 00:30
                                    ' gives 12:10.
                                    DataPontoRelogio = FuncoesWeb.SomaHoras(CDate(Tabela.Rows(i)("Hora")), CDate(Tabela.Rows(i)("MinimoHoras")), -1)

                                    ' The exit is never earlier than lunch start: a punch at 12:40
                                    ' with MinimoHoras 00:50 gives 11:50, which is raised to
                                    ' 12:00.
                                    If DataPontoRelogio < Tabela.Rows(i)("Horario") Then DataPontoRelogio = Tabela.Rows(i)("Horario")

                                    If DataPontoRelogio < Now Then
                                        If ProcessamentoObras.TemPontoEntre(Tabela.Rows(i)("NumeroEmpregado"), FuncoesWeb.SomaHoras(DataPontoRelogio, TimeSerial(0, 15, 0), -1), FuncoesWeb.SomaHoras(DataPontoRelogio, TimeSerial(0, 15, 0), 1), Nothing) = False Then
                                            InserirNovoPonto(Tabela.Rows(i)("NumeroEmpregado"), Format$(Tabela.Rows(i)("Horario"), "yyyy-MM-dd"), DataPontoRelogio, -2, 0, 0)
                                            InsertPonto = True
                                        End If
                                    End If
                                End If
                            End If

                            ' The current row is recorded before the peek, so the group test on
                            ' the next row compares against this punch's employee and day.
                            Empregado = Tabela.Rows(i)("NumeroEmpregado")
                            HoraPonto = Tabela.Rows(i)("Hora")
                            ' Peek at the next row; each branch below steps i back, so the loop
                            ' counter ends where it started.
                            i = i + 1

                            If i < Tabela.Rows.Count Then
                                ' When the next row opens a new group, or when no next row exists
                                ' (the Else further down), the current punch is the last of its
                                ' group and gets the end-of-group check.
                                If Tabela.Rows(i)("Data").day <> HoraPonto.Day Or Empregado <> Tabela.Rows(i)("NumeroEmpregado") Then

                                    i = i - 1
                                    ' A last punch no later than lunch start plus MaximoHoras gets
                                    ' an exit inferred as above: lunch start 12:00, MaximoHoras
                                    ' 01:00, MinimoHoras 00:30 and punch 12:50 give 12:20. This
                                    ' check does not depend on HoraPonto, so it also runs when the
                                    ' punch is its group's only row.
                                    If Not IsDBNull(Tabela.Rows(i)("MaximoHoras")) AndAlso Tabela.Rows(i)("Hora") <= (FuncoesWeb.SomaHoras(CDate(Tabela.Rows(i)("Horario")), CDate(Tabela.Rows(i)("MaximoHoras")), 1)) Then
                                        DataPontoRelogio = FuncoesWeb.SomaHoras(CDate(Tabela.Rows(i)("Hora")), CDate(Tabela.Rows(i)("MinimoHoras")), -1)
                                        If DataPontoRelogio < Tabela.Rows(i)("Horario") Then DataPontoRelogio = Tabela.Rows(i)("Horario")

                                        If DataPontoRelogio < Now Then
                                            If ProcessamentoObras.TemPontoEntre(Tabela.Rows(i)("NumeroEmpregado"), FuncoesWeb.SomaHoras(DataPontoRelogio, TimeSerial(0, 15, 0), -1), FuncoesWeb.SomaHoras(DataPontoRelogio, TimeSerial(0, 15, 0), 1), Nothing) = False Then
                                                InserirNovoPonto(Tabela.Rows(i)("NumeroEmpregado"), Format$(Tabela.Rows(i)("Horario"), "yyyy-MM-dd"), DataPontoRelogio, -2, 0, 0)
                                                InsertPonto = True
                                            End If
                                        End If
                                    End If
                                Else
                                    i = i - 1
                                End If
                            Else
                                ' With no row after this one, the current punch is the table's
                                ' last and gets the same end-of-group check.
                                i = i - 1
                                If Not IsDBNull(Tabela.Rows(i)("MaximoHoras")) AndAlso Tabela.Rows(i)("Hora") <= (FuncoesWeb.SomaHoras(CDate(Tabela.Rows(i)("Horario")), CDate(Tabela.Rows(i)("MaximoHoras")), 1)) Then
                                    DataPontoRelogio = FuncoesWeb.SomaHoras(CDate(Tabela.Rows(i)("Hora")), CDate(Tabela.Rows(i)("MinimoHoras")), -1)
                                    If DataPontoRelogio < Tabela.Rows(i)("Horario") Then DataPontoRelogio = Tabela.Rows(i)("Horario")

                                    If DataPontoRelogio < Now Then
                                        If ProcessamentoObras.TemPontoEntre(Tabela.Rows(i)("NumeroEmpregado"), FuncoesWeb.SomaHoras(DataPontoRelogio, TimeSerial(0, 15, 0), -1), FuncoesWeb.SomaHoras(DataPontoRelogio, TimeSerial(0, 15, 0), 1), Nothing) = False Then
                                            InserirNovoPonto(Tabela.Rows(i)("NumeroEmpregado"), Format$(Tabela.Rows(i)("Horario"), "yyyy-MM-dd"), DataPontoRelogio, -2, 0, 0)
                                            InsertPonto = True
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            If Periodo = 3 Then
                                ' In case 3, Horario is the lunch end. The test fires when the
                                ' group's previous punch came before IniAlmoco and the current
                                ' punch lies between lunch end minus MaximoHoras and lunch end;
                                ' the current punch is then taken as the exit whose return is
                                ' missing.
                                If HoraPonto > #12:00:00 AM# And Tabela.Rows(i)("Hora") >= FuncoesWeb.SomaHoras(CDate(Tabela.Rows(i)("Horario")), CDate(Tabela.Rows(i)("MaximoHoras")), -1) And HoraPonto < IniAlmoco And Tabela.Rows(i)("Hora") <= Tabela.Rows(i)("Horario") Then
                                    ' The return is the punch plus MinimoHoras, capped at lunch
                                    ' end: lunch end 14:00, MaximoHoras 01:00, MinimoHoras 00:30
                                    ' and punch 13:10 give 13:40. A punch at 13:45 would give
                                    ' 14:15, which is capped to 14:00.
                                    DataPontoRelogio = FuncoesWeb.SomaHoras(CDate(Tabela.Rows(i)("Hora")), CDate(Tabela.Rows(i)("MinimoHoras")), 1)
                                    If DataPontoRelogio > Tabela.Rows(i)("Horario") Then DataPontoRelogio = Tabela.Rows(i)("Horario")

                                    If blnObras Then
                                        ' With blnObras, the computed time is replaced by
                                        ' ProcessamentoObras.InicioObraAposAlmoco, and a zero-date
                                        ' result means nothing is inserted in this branch.
                                        DataPontoRelogio = ProcessamentoObras.InicioObraAposAlmoco(Tabela.Rows(i)("NumeroEmpregado"), IniAlmoco, Tabela.Rows(i)("Horario"))
                                        If DataPontoRelogio <> #12:00:00 AM# And DataPontoRelogio < Now Then
                                            If ProcessamentoObras.TemPontoEntre(Tabela.Rows(i)("NumeroEmpregado"), FuncoesWeb.SomaHoras(DataPontoRelogio, TimeSerial(0, 15, 0), -1), FuncoesWeb.SomaHoras(DataPontoRelogio, TimeSerial(0, 15, 0), 1), Nothing) = False Then
                                                InserirNovoPonto(Tabela.Rows(i)("NumeroEmpregado"), Format$(Tabela.Rows(i)("Horario"), "yyyy-MM-dd"), DataPontoRelogio, -2, 0, 0)
                                                InsertPonto = True
                                            End If
                                        End If
                                    Else
                                        If blnObras = False Then
                                            '-- Insere o ponto previsto caso o horário de saída já tenha decorrido
                                            If DataPontoRelogio < Now Then
                                                If ProcessamentoObras.TemPontoEntre(Tabela.Rows(i)("NumeroEmpregado"), FuncoesWeb.SomaHoras(DataPontoRelogio, TimeSerial(0, 15, 0), -1), FuncoesWeb.SomaHoras(DataPontoRelogio, TimeSerial(0, 15, 0), 1), Nothing) = False Then
                                                    InserirNovoPonto(Tabela.Rows(i)("NumeroEmpregado"), Format$(Tabela.Rows(i)("Horario"), "yyyy-MM-dd"), DataPontoRelogio, -2, 0, 0)
                                                    InsertPonto = True
                                                End If
                                            End If
                                        End If
                                    End If
                                Else
                                    ' Otherwise, when the previous punch was at or before lunch
                                    ' end minus MaximoHoras and the current punch is after lunch
                                    ' end, the return is inferred from the previous punch.
                                    ' Previous punch 12:30, lunch end 14:00, MaximoHoras 01:00,
                                    ' MinimoHoras 00:30 and current punch 17:00 give 13:00.
                                    If HoraPonto <> #12:00:00 AM# And HoraPonto <= FuncoesWeb.SomaHoras(CDate(Tabela.Rows(i)("Horario")), CDate(Tabela.Rows(i)("MaximoHoras")), -1) And Tabela.Rows(i)("Hora") > Tabela.Rows(i)("Horario") Then

                                        DataPontoRelogio = FuncoesWeb.SomaHoras(HoraPonto, CDate(Tabela.Rows(i)("MinimoHoras")), 1)
                                        If DataPontoRelogio > Tabela.Rows(i)("Horario") Then DataPontoRelogio = Tabela.Rows(i)("Horario")

                                        If blnObras Then
                                            ' Here a zero-date result from InicioObraAposAlmoco
                                            ' keeps the computed time instead of cancelling the
                                            ' insert.
                                            FimObraAlmoco = ProcessamentoObras.InicioObraAposAlmoco(Tabela.Rows(i)("NumeroEmpregado"), IniAlmoco, Tabela.Rows(i)("Horario"))
                                            If FimObraAlmoco <> #12:00:00 AM# Then DataPontoRelogio = FimObraAlmoco
                                        End If

                                        If DataPontoRelogio < Now Then
                                            If ProcessamentoObras.TemPontoEntre(Tabela.Rows(i)("NumeroEmpregado"), FuncoesWeb.SomaHoras(DataPontoRelogio, TimeSerial(0, 15, 0), -1), FuncoesWeb.SomaHoras(DataPontoRelogio, TimeSerial(0, 15, 0), 1), Nothing) = False Then
                                                InserirNovoPonto(Tabela.Rows(i)("NumeroEmpregado"), Format$(Tabela.Rows(i)("Horario"), "yyyy-MM-dd"), DataPontoRelogio, -2, 0, 0)
                                                InsertPonto = True
                                            End If
                                        End If
                                    Else
                                        ' When neither pattern matched but a previous punch
                                        ' exists, the code peeks at the next row as in case 2. If
                                        ' the current punch is its group's last and falls after
                                        ' lunch end, a return is inserted at the lunch end itself.
                                        If HoraPonto <> #12:00:00 AM# Then
                                            Empregado = Tabela.Rows(i)("NumeroEmpregado")
                                            HoraPonto = Tabela.Rows(i)("Hora")
                                            i = i + 1
                                            If i < Tabela.Rows.Count Then
                                                If Tabela.Rows(i)("Data").day <> HoraPonto.Day Or Empregado <> Tabela.Rows(i)("NumeroEmpregado") Then
                                                    i = i - 1
                                                    If Tabela.Rows(i)("Hora") > Tabela.Rows(i)("Horario") Then
                                                        DataPontoRelogio = Tabela.Rows(i)("Horario")

                                                        If DataPontoRelogio < Now Then
                                                            If ProcessamentoObras.TemPontoEntre(Tabela.Rows(i)("NumeroEmpregado"), FuncoesWeb.SomaHoras(DataPontoRelogio, TimeSerial(0, 15, 0), -1), FuncoesWeb.SomaHoras(DataPontoRelogio, TimeSerial(0, 15, 0), 1), Nothing) = False Then
                                                                InserirNovoPonto(Tabela.Rows(i)("NumeroEmpregado"), Format$(Tabela.Rows(i)("Horario"), "yyyy-MM-dd"), DataPontoRelogio, -2, 0, 0)
                                                                InsertPonto = True
                                                            End If
                                                        End If
                                                    End If
                                                Else
                                                    i = i - 1
                                                End If
                                            Else
                                                ' With no row after this one, the current punch is
                                                ' the table's last and gets the same lunch-end
                                                ' check.
                                                i = i - 1
                                                If Tabela.Rows(i)("Hora") > Tabela.Rows(i)("Horario") Then
                                                    DataPontoRelogio = Tabela.Rows(i)("Horario")

                                                    If DataPontoRelogio < Now Then
                                                        If ProcessamentoObras.TemPontoEntre(Tabela.Rows(i)("NumeroEmpregado"), FuncoesWeb.SomaHoras(DataPontoRelogio, TimeSerial(0, 15, 0), -1), FuncoesWeb.SomaHoras(DataPontoRelogio, TimeSerial(0, 15, 0), 1), Nothing) = False Then
                                                            InserirNovoPonto(Tabela.Rows(i)("NumeroEmpregado"), Format$(Tabela.Rows(i)("Horario"), "yyyy-MM-dd"), DataPontoRelogio, -2, 0, 0)
                                                            InsertPonto = True
                                                        End If
                                                    End If
                                                End If
                                            End If

                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' Every row, inserted or not, becomes the previous punch for the next iteration's
                ' group test and for the case 2 and 3 tests.
                Empregado = Tabela.Rows(i)("NumeroEmpregado")
                HoraPonto = Tabela.Rows(i)("Hora")
            Next
        End If

        ' Clear removes the rows once the walk is done.
        Tabela.Clear()

        ' Return True exits before Erro_Trap, so the handler runs only when On Error jumps to it.
        Return True
Erro_Trap:
        ' MsgOk selects where the error goes: 0 appends a timestamped line with the error text to
        ' ErrosWS.txt under DirectoriaAplicacao, and any other value shows a message box. Either
        ' way the function ends with its initial False.
        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " InserirFalhaPicagens() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Function

End Module
