' Turns punch-clock records into per-day absence (falta), worked-time (efectivo) and extra-time
' entries for a range of employees. One SQL query merges each employee-day's schedule boundaries
' (Tipo 'H': start rows with EntSaida 1, end rows with EntSaida 0) with that day's punches (Tipo
' 'P', marked entry or exit by parity). It sorts them by employee, date and time, so a single loop
' walks each day as a timeline. As the loop walks, it keeps the last exit time, the open schedule
' window, the break intervals and the active extra or subsidy, and passes spans to
' InserirArrFaltas, InserirArrDiaEfectivo and InserirArrExtras. Whenever the employee or date
' changes, and once more after the last row, inserirFaltasExtras receives the finished day's
' arrays and state before they are reset. Settings, escalão limits and the list of break functions
' are read once before the loop, and the DiasProcessamento call is made before the main query,
' which joins on the DiasProcessamento table.
Partial Module Processamento
    ''' <summary>
    ''' Takes an employee range (lngNumeroEmpregadoIni..lngNumeroEmpregadoFim) and a date range
    ''' (dtIniProcessamento..dtFimProcessamento). When lngEvento is nonzero and strFiltroEmpregados
    ''' begins with a nonzero number, that comma list replaces the employee range, and the outer SQL
    ''' then has no date bounds of its own. blnFeriados picks the variant query. The rounding
    ''' arguments and blnArredondamentoParcial are only passed on to inserirFaltasExtras. lngEvento
    ''' also tags each progress log entry.
    ''' </summary>
    Public Sub ProcessaEmpregados(ByVal blnTurnosValidosNosFeriados As Boolean, _
                                  ByVal varArredondarExtrasPara As Date, _
                                  ByVal varArredondarExtrasDepoisDe As Date, _
                                  ByVal blnArredondamentoParcial As Boolean, _
                                  ByVal lngNumeroEmpregadoIni As Long, _
                                  ByVal lngNumeroEmpregadoFim As Long, _
                                  ByVal dtIniProcessamento As Date, _
                                  ByVal dtFimProcessamento As Date, _
                                  ByVal lngEvento As Long, _
                                  ByVal blnFeriados As Boolean, _
                                  ByVal strFiltroEmpregados As String)

        ' Holds the exit time from one row further back. At the end of each row,
        ' dtHoraUltimoPontoSaida's old value moves here before it takes the current time. Steps
        ' that need the exit before the previous row read it: rest periods, extras after a period
        ' exit, and the second break-overrun rule.
        Dim dtHoraParaSair As Date
        Dim blnJaExisteSaida As Boolean
        Dim blnEntradaNormal As Boolean
        ' Copy of blnEntradaNormal from the break row before the latest one. When an open falta is
        ' extended, it decides between recomputing the span from the falta's start and adding the
        ' new gap to the stored duration.
        Dim blnEntradaNormalAnterior As Boolean
        Dim intEscalao As Integer
        Dim dblHorasSemanais As Double
        Dim intDescansoAnterior As Integer
        Dim blnTemPeriodoNormal As Boolean
        Dim dtFimHorarioAux As Date
        Dim dtHoraInicioSubTurno As Date
        Dim dtEntradaParaSairAlmoco As Date
        Dim dtTempoAlmocoDia As Date
        Dim dtToleranciaDia As Date
        Dim dtTolerancia As Date
        Dim dtSomaHorasDia As Date
        ' EntSaida of the previous row (1 for a start row or entry punch, 0 for an end row or exit
        ' punch). The sub-turn overrun rule and the paid-break rules read it.
        Dim intControlaInicioSubTurnoAnterior As Integer
        Dim blnActivo As Boolean
        Dim dtHoraUltimoPontoSaida As Date
        Dim dtPrevisaoSaidaAlmoco As Date
        Dim intTotalDiaTempoAlmoco As Integer
        Dim intCodigoFaltaHorario As Integer
        Dim intCodSubTurno As Integer
        Dim intFuncao As Integer
        Dim intFuncaoAux As Integer
        Dim intTemPeriodo As Integer
        Dim intTipoHorarioActual As Integer
        Dim lngHorario1Horario As Long
        Dim lngHorario2Horario As Long
        Dim lngHorario3Horario As Long
        Dim blnExisteSaidaNormal As Boolean
        Dim blnSaidaPeriodoNormal As Boolean
        ' Time of the latest entry punch. The next exit punch pairs with it to form one worked
        ' interval for the efectivo array.
        Dim dtDataHoraInicioHorarioAnterior As Date
        Dim blnServicoExternoAprovado As Boolean
        Dim blnJaExisteFaltasFalta As Boolean
        Dim blnPrimeiraEntrada As Boolean
        Dim intTipoHorarioDiaAnterior As Integer
        Dim dtTemp As Date
        Dim blnExisteEntSaida As Boolean
        Dim blnJornadaAnteriorSemSaida As Boolean
        Dim intPeriodoConsecutivo As Integer
        Dim dtDataAux As Date
        Dim dtMinimoAux As Date
        Dim strNumerosEscaloes As String
        Dim blnNaoExisteEFaltouHorario As Boolean
        Dim rsEmpregados As New DataTable
        Dim rsProcessamento As New DataTable
        Dim rsSubTurnos As New DataTable
        Dim dttEscaloes As New DataTable
        Dim dtFimAux As Date
        Dim dtHoraInicioExtra As Date
        Dim dtDuracaoEfectivo As Date
        Dim dtIniAux As Date
        Dim dtPrimeiraAdmissao As Date
        Dim dtUltimaDemissao As Date
        Dim dtDuracaoFaltaPausa As Date
        Dim dtFlexibilidade As Date
        Dim dtInicioFaltaAlmoco As Date
        Dim dtInicioFaltaPausa As Date
        Dim dtDuracaoFaltaAlmoco As Date
        Dim dtFimFaltaAlmoco As Date
        Dim dtTempoParaMarcacao As Date
        Dim dtEscalaoMaximo As Date
        Dim blnFaltaSoPlataformaFixa As Boolean
        Dim dtHoraAux As Date
        Dim intConta As Integer
        Dim dtPrimeiraHoraPreExistente As Date
        Dim intExtraFerias As Integer
        Dim intExtraPeriodoDescanso As Integer
        Dim intNumOnzeVezes As Integer
        Dim lngContadorEmpregados As Long
        Dim strCampoData2 As String
        Dim strNomeConsulta As String
        Dim strFiltro As String
        Dim strOficinaHorario As String
        Dim strOficina As String
        Dim strSqlConsulta As String
        Dim strSqlPonto As String
        Dim strSqlPontoFeriados As String
        Dim strDelimitadorData As String
        Dim strSql As String = ""
        Dim strTemp As String
        Dim dtDuracaoPausa As Date
        Dim dtInicioPausa As Date
        Dim dtArredondarFaltasPara As Date
        Dim dtArredondarFaltasDepoisDe As Date
        Dim dtLimiteInferiorTempoExtra As Date
        Dim dtLimiteSuperiorTempoFalta As Date
        ' Rows are indexed by indiceFaltas, one falta per index. Besides the columns named in the
        ' comment, column 7 receives the time covered by a justified absence. intTotaldiaFaltas
        ' carries flags for the same index in columns 5, 8 and 9, and arrNumOnzeVezes carries the
        ' oficina in column 0.
        Dim arrFaltas(20, 9) As Date 'Periodo(1-inicio;2-fim;3-duracao 
        ' Rows are indexed by indiceEfectivo and are filled only through InserirArrDiaEfectivo.
        ' When UnidadeTempo is "2", column 8 of intTotaldiaEfectivo for the same index is set to
        ' 2.
        Dim arrEfectivo(15, 8) As Date 'Periodo(1-inicio;2-fim;3-duracao 
        ' Rows are indexed by indiceExtras and are filled through InserirArrExtras. The extras
        ' step compares column 2 with dtHoraParaSair and column 6 with the extra's maximum, and
        ' clears column 3 when a break already covers the extra.
        Dim arrExtrasDia(20, 9) As Date 'Periodo(1-inicio;2-fim;3-duracao 
        ' As used here: (0,0)/(0,1) are the first break's start and length, (0,3)/(0,4) the second
        ' break's, and (1,0)/(1,1) the latest further break's. (0,2) holds the break minimum and
        ' (0,8) the allowed break length from the schedule's MaximoHoras.
        Dim arrTempoAlmoco(8, 9) As Date 'Periodo(1-inicio;2-fim;3-duracao 
        Dim strTipoHorarioDiaAnterior As String = ""
        Dim strCodigoPeriodo As String = ""
        ' Column 0 receives the OficinaHorario of the schedule row that produced the falta at the
        ' same indiceFaltas. InistrArr clears it at each new day.
        Dim arrNumOnzeVezes(20, 1) As String
        ' Built with Str, which puts a leading space before non-negative numbers. Functions 5 and
        ' 12 give "  5  12". Lookups append a space and search for Str(f) & " ", so " 5 " matches
        ' while a search for function 2 (" 2 ") does not match inside " 12 ".
        Dim strFuncoesLancheComHorario As String = ""
        Dim strUnidadeTempo As String = ""

        ' Any runtime error anywhere below jumps to ProcessaEmpregados_Error. That ends the run
        ' there, so no later rows and no final flush are processed.
        On Error GoTo ProcessaEmpregados_Error

        ' The variant used depends on whether BaseSqlCronos is set and DiasProcEmpregado has a
        ' Horario1 column. The two branches differ in matching HorariosPeriodos.Horario against
        ' Horario1 or against Horario, alongside Horario2 and Horario3.
        If Principal.BaseSqlCronos <> "" And Funcoes.TemCampo("DiasProcEmpregado", "Horario1") Then
            ' Three UNIONed parts. The first gives schedule starts, with Hora = day + DiaInicio
            ' days + HoraInicio's hour and minute. The second gives schedule ends from DiaFim and
            ' HoraFim, so a 22:00 start with DiaFim 1 and HoraFim 06:00 ends the next morning. The
            ' third gives punches, whose EntSaida is the count of that employee's non-annulled
            ' punches that day up to and including this one, modulo 2. Punches at 08:00, 12:00,
            ' 13:00 and 17:00 get 1, 0, 1, 0. Only schedule-start rows join Pessoal, so only they
            ' carry HoraInicioSubTurno, Admissao and Demissao.
            strSqlPonto = "SELECT DiasProcEmpregado.numeroempregado, DiasProcEmpregado.Inicio AS Data, DateAdd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraInicio) ,DateAdd( ""D"", HorariosPeriodos.DiaInicio, DiasProcEmpregado.Inicio))) AS Hora, 'H' AS Tipo, 1 AS EntSaida, ToleranciaInicio AS Tolerancia, FlexInicio AS Flexibilidade, MinimoHoras, MaximoHoras, HorariosTiposPeriodos.Descanso, HorariosTiposPeriodos.TipoHoras, Horarios.TipoHorario, Horarios.Horario, CodigoExtra, 0 AS Funcao, Horarios.ToleranciaDia, Horarios.HorasSemanais, Horarios.AnularTempDuranteRefeicao, HorariosPeriodos.Oficina AS OficinaHorario, '' AS OficinaEmpregado, HorariosPeriodos.CodigoFalta, Horarios.ToleranciaAnularTempos, Horarios.TipoCompensacao, Pessoal.HoraInicioSubTurno, Horarios.IntervaloActualizarHorario, Horarios.TipoActualizacaoHorario, Horarios.UnidadeTempo, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3, Pessoal.Admissao, Pessoal.Demissao From HorariosPeriodos, HorariosTiposPeriodos, Horarios, Pessoal, DiasProcEmpregado, DiasProcessamento, FixaDiasSemana WHERE DiasProcEmpregado.numeroempregado = Pessoal.numeroempregado And (DiasProcessamento.Dia = DiasProcEmpregado.Inicio) And Horarios.Horario = HorariosPeriodos.Horario and HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia  And  (DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer,FixaDiasSemana.Vfer,FixaDiasSemana.Des) OR HorariosPeriodos.DiadeSemana = 0)  and (HorariosPeriodos.Horario In (DiasProcEmpregado.Horario1, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3) or HorariosPeriodos.Horario = 0) and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo And DiasProcEmpregado.Inicio In (select dia from diasprocessamento)  Union " & _
                          "SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio AS Data, dateadd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraFim),dateadd(""HOUR"", Datepart(""Hour"",HorariosPeriodos.HoraFim) ,DATEADD( ""D"", HorariosPeriodos.DiaFim, DiasProcEmpregado.Inicio))) AS Hora, 'H' AS Tipo, 0 AS EntSaida, ToleranciaFim AS Tolerancia, FlexFim AS Flexibilidade, MinimoHoras, MaximoHoras, HorariosTiposPeriodos.Descanso, HorariosTiposPeriodos.TipoHoras, Horarios.TipoHorario, Horarios.Horario, CodigoExtra, 0 AS Funcao, Horarios.ToleranciaDia, Horarios.HorasSemanais, Horarios.AnularTempDuranteRefeicao, HorariosPeriodos.Oficina AS OficinaHorario, '' As OficinaEmpregado, HorariosPeriodos.CodigoFalta, Horarios.ToleranciaAnularTempos, Horarios.TipoCompensacao, Null AS HoraInicioSubTurno, Horarios.IntervaloActualizarHorario, Horarios.TipoActualizacaoHorario, Horarios.UnidadeTempo, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3, Null As Admissao, Null As Demissao From HorariosPeriodos, HorariosTiposPeriodos, Horarios, DiasProcEmpregado, DiasProcessamento, FixaDiasSemana WHERE (DiasProcessamento.Dia = DiasProcEmpregado.Inicio) And Horarios.Horario = HorariosPeriodos.Horario and HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia And  (DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer,FixaDiasSemana.Vfer,FixaDiasSemana.Des) OR HorariosPeriodos.DiadeSemana = 0)  AND (HorariosPeriodos.Horario In (DiasProcEmpregado.Horario1, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3) OR HorariosPeriodos.Horario = 0) and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo And DiasProcEmpregado.Inicio In (select dia from diasprocessamento)  Union " & _
                          "SELECT Ponto.NumeroEmpregado, Ponto.Data AS Data, Ponto.DataHoraHorario AS Hora, 'P' AS Tipo, (Count(p.NumeroEmpregado) % 2) AS EntSaida, 0 AS tolerancia, 0 AS Flexibilidade, '1899-12-30 12:00:00 AM' AS MinimoHoras, '1899-12-30 12:00:00 AM' AS MaximoHoras, 0 AS Descanso, 0 AS TipoHoras, 0 AS TipoHorario, 0 AS Horario, 0 AS CodigoExtra, Ponto.Funcao, 0 AS ToleranciaDia, 0 AS HorasSemanais, 0 AS AnularTempDuranteRefeicao, '' AS OficinaHorario, '' As  OficinaEmpregado, Null AS CodigoFalta,  '1899-12-30 12:00:00 AM' As ToleranciaAnularTempos, 0 AS TipoCompensacao, Null AS HoraInicioSubTurno, Null AS IntervaloActualizarHorario, Null AS TipoActualizacaoHorario, Null AS UnidadeTempo, Null As Horario2, Null As Horario3, Null As Admissao, Null As Demissao FROM DiasProcessamento, ponto, ponto AS p Where(Ponto.NumeroEmpregado >= 1 And (((DiasProcessamento.Dia) = [Ponto].[Data]) And ((p.DataHoraHorario) <= [Ponto].[DataHoraHorario]) And (([p].[Data]) = [Ponto].[Data]) And (P.Anulado = 0 And (p.NumeroEmpregado) = [Ponto].[NumeroEmpregado])) And Ponto.Anulado = 0) GROUP BY Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHoraHorario, Ponto.Funcao, ponto.Anulado"
            ' Holiday variant. Punch rows come from the day before each processing day. Their Data
            ' is forced to the first DiasProcessamento row, so they sort into that day, while
            ' Data2 keeps the real punch date. The schedule parts accept fewer FixaDiasSemana
            ' columns (no Vfer or Des).
            strSqlPontoFeriados = "SELECT DiasProcEmpregado.numeroempregado, DiasProcEmpregado.Inicio AS Data, DiasProcEmpregado.Inicio AS Data2, DateAdd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraInicio) ,DateAdd( ""D"", HorariosPeriodos.DiaInicio, DiasProcEmpregado.Inicio))) AS Hora, 'H' AS Tipo, 1 AS EntSaida, ToleranciaInicio AS Tolerancia, FlexInicio AS Flexibilidade, MinimoHoras, MaximoHoras, HorariosTiposPeriodos.Descanso, HorariosTiposPeriodos.TipoHoras, Horarios.TipoHorario, Horarios.Horario, CodigoExtra, 0 AS Funcao, Horarios.ToleranciaDia, Horarios.HorasSemanais, Horarios.AnularTempDuranteRefeicao, HorariosPeriodos.Oficina AS OficinaHorario, '' AS OficinaEmpregado, HorariosPeriodos.CodigoFalta,Horarios.ToleranciaAnularTempos, Horarios.TipoCompensacao, Pessoal.HoraInicioSubTurno, Horarios.UnidadeTempo, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3, Pessoal.Admissao, Pessoal.Demissao From HorariosPeriodos, HorariosTiposPeriodos, Horarios, Pessoal, DiasProcEmpregado, DiasProcessamento, FixaDiasSemana WHERE DiasProcEmpregado.numeroempregado = Pessoal.numeroempregado And (DiasProcessamento.Dia = DiasProcEmpregado.Inicio) And Horarios.Horario = HorariosPeriodos.Horario and HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia And  (DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer) OR HorariosPeriodos.DiadeSemana = 0)  and (HorariosPeriodos.Horario In (DiasProcEmpregado.Horario1, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3) or HorariosPeriodos.Horario = 0) and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo And DiasProcEmpregado.Inicio In (select dia from diasprocessamento)  Union " & _
                                  "SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio AS Data, DiasProcEmpregado.Inicio AS Data2, dateadd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraFim),dateadd(""HOUR"", Datepart(""Hour"",HorariosPeriodos.HoraFim) ,DATEADD( ""D"", HorariosPeriodos.DiaFim, DiasProcEmpregado.Inicio))) AS Hora, 'H' AS Tipo, 0 AS EntSaida, ToleranciaFim AS Tolerancia, FlexFim AS Flexibilidade, MinimoHoras, MaximoHoras, HorariosTiposPeriodos.Descanso, HorariosTiposPeriodos.TipoHoras, Horarios.TipoHorario, Horarios.Horario, CodigoExtra, 0 AS Funcao, Horarios.ToleranciaDia, Horarios.HorasSemanais, Horarios.AnularTempDuranteRefeicao, HorariosPeriodos.Oficina AS OficinaHorario, '' As OficinaEmpregado, HorariosPeriodos.CodigoFalta, Horarios.ToleranciaAnularTempos, Horarios.TipoCompensacao, Null AS HoraInicioSubTurno, Horarios.UnidadeTempo, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3, Null As Admissao, Null As Demissao From HorariosPeriodos, HorariosTiposPeriodos, Horarios, DiasProcEmpregado, DiasProcessamento, FixaDiasSemana WHERE (DiasProcessamento.Dia = DiasProcEmpregado.Inicio) And Horarios.Horario = HorariosPeriodos.Horario and HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia And  (DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer) OR HorariosPeriodos.DiadeSemana = 0) AND (HorariosPeriodos.Horario In (DiasProcEmpregado.Horario1, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3) OR HorariosPeriodos.Horario = 0) and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo And DiasProcEmpregado.Inicio In (select dia from diasprocessamento)  Union " & _
                                  "SELECT Ponto.NumeroEmpregado, (Select Top 1 DiasProcessamento.Dia From DiasProcessamento) AS Data, Ponto.Data AS Data2, Ponto.DataHoraHorario AS Hora, 'P' AS Tipo, (Count(p.NumeroEmpregado) % 2) AS EntSaida, 0 AS tolerancia, 0 AS Flexibilidade, '1899-12-30 12:00:00 AM' AS MinimoHoras, '1899-12-30 12:00:00 AM' AS MaximoHoras, 0 AS Descanso, 0 AS TipoHoras, 0 AS TipoHorario, 0 AS Horario, 0 AS CodigoExtra, Ponto.Funcao, 0 AS ToleranciaDia, 0 AS HorasSemanais, 0 AS AnularTempDuranteRefeicao, '' AS OficinaHorario, '' As  OficinaEmpregado, Null AS CodigoFalta,  '1899-12-30 12:00:00 AM' As ToleranciaAnularTempos, 0 AS TipoCompensacao, Null AS HoraInicioSubTurno, Null As UnidadeTempo, Null As Horario2, Null As Horario3, Null As Admissao, Null As Demissao FROM ponto, ponto AS p Where Ponto.NumeroEmpregado >= 1 And (((Ponto.Data) In (Select Dateadd(day,-1,DiasProcessamento.Dia) From DiasProcessamento)) And ((p.DataHoraHorario) <= [Ponto].[DataHoraHorario]) And (([p].[Data]) = [Ponto].[Data]) And (P.Anulado=0 And (p.NumeroEmpregado) = [Ponto].[NumeroEmpregado])) And Ponto.Anulado=0  GROUP BY Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHoraHorario, Ponto.Funcao, ponto.Anulado"
        Else
            ' Same three-part query as in the branch above, matched against
            ' DiasProcEmpregado.Horario instead of Horario1.
            strSqlPonto = "SELECT DiasProcEmpregado.numeroempregado, DiasProcEmpregado.Inicio AS Data, DateAdd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraInicio) ,DateAdd( ""D"", HorariosPeriodos.DiaInicio, DiasProcEmpregado.Inicio))) AS Hora, 'H' AS Tipo, 1 AS EntSaida, ToleranciaInicio AS Tolerancia, FlexInicio AS Flexibilidade, MinimoHoras, MaximoHoras, HorariosTiposPeriodos.Descanso, HorariosTiposPeriodos.TipoHoras, Horarios.TipoHorario, Horarios.Horario, CodigoExtra, 0 AS Funcao, Horarios.ToleranciaDia, Horarios.HorasSemanais, Horarios.AnularTempDuranteRefeicao, HorariosPeriodos.Oficina AS OficinaHorario, '' AS OficinaEmpregado, HorariosPeriodos.CodigoFalta,Horarios.ToleranciaAnularTempos, Horarios.TipoCompensacao, Pessoal.HoraInicioSubTurno, Horarios.IntervaloActualizarHorario, Horarios.TipoActualizacaoHorario, Horarios.UnidadeTempo, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3, Pessoal.Admissao, Pessoal.Demissao From HorariosPeriodos, HorariosTiposPeriodos, Horarios, Pessoal, DiasProcEmpregado, DiasProcessamento, FixaDiasSemana WHERE DiasProcEmpregado.numeroempregado = Pessoal.numeroempregado And (DiasProcessamento.Dia = DiasProcEmpregado.Inicio) And Horarios.Horario = HorariosPeriodos.Horario and HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia  And  (DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer,FixaDiasSemana.Vfer,FixaDiasSemana.Des) OR HorariosPeriodos.DiadeSemana = 0)  and (HorariosPeriodos.Horario In (DiasProcEmpregado.Horario, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3) or HorariosPeriodos.Horario = 0) and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo And DiasProcEmpregado.Inicio In (select dia from diasprocessamento)  Union " & _
                          "SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio AS Data, dateadd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraFim),dateadd(""HOUR"", Datepart(""Hour"",HorariosPeriodos.HoraFim) ,DATEADD( ""D"", HorariosPeriodos.DiaFim, DiasProcEmpregado.Inicio))) AS Hora, 'H' AS Tipo, 0 AS EntSaida, ToleranciaFim AS Tolerancia, FlexFim AS Flexibilidade, MinimoHoras, MaximoHoras, HorariosTiposPeriodos.Descanso, HorariosTiposPeriodos.TipoHoras, Horarios.TipoHorario, Horarios.Horario, CodigoExtra, 0 AS Funcao, Horarios.ToleranciaDia, Horarios.HorasSemanais, Horarios.AnularTempDuranteRefeicao, HorariosPeriodos.Oficina AS OficinaHorario, '' As OficinaEmpregado, HorariosPeriodos.CodigoFalta, Horarios.ToleranciaAnularTempos, Horarios.TipoCompensacao, Null AS HoraInicioSubTurno, Horarios.IntervaloActualizarHorario, Horarios.TipoActualizacaoHorario, Horarios.UnidadeTempo, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3, Null As Admissao, Null As Demissao From HorariosPeriodos, HorariosTiposPeriodos, Horarios, DiasProcEmpregado, DiasProcessamento, FixaDiasSemana WHERE (DiasProcessamento.Dia = DiasProcEmpregado.Inicio) And Horarios.Horario = HorariosPeriodos.Horario and HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia And  (DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer,FixaDiasSemana.Vfer,FixaDiasSemana.Des) OR HorariosPeriodos.DiadeSemana = 0)  AND (HorariosPeriodos.Horario In (DiasProcEmpregado.Horario, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3) OR HorariosPeriodos.Horario = 0) and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo And DiasProcEmpregado.Inicio In (select dia from diasprocessamento)  Union " & _
                          "SELECT Ponto.NumeroEmpregado, Ponto.Data AS Data, Ponto.DataHoraHorario AS Hora, 'P' AS Tipo, (Count(p.NumeroEmpregado) % 2) AS EntSaida, 0 AS tolerancia, 0 AS Flexibilidade, '1899-12-30 12:00:00 AM' AS MinimoHoras, '1899-12-30 12:00:00 AM' AS MaximoHoras, 0 AS Descanso, 0 AS TipoHoras, 0 AS TipoHorario, 0 AS Horario, 0 AS CodigoExtra, Ponto.Funcao, 0 AS ToleranciaDia, 0 AS HorasSemanais, 0 AS AnularTempDuranteRefeicao, '' AS OficinaHorario, '' As  OficinaEmpregado, Null AS CodigoFalta,  '1899-12-30 12:00:00 AM' As ToleranciaAnularTempos, 0 AS TipoCompensacao, Null AS HoraInicioSubTurno, Null AS IntervaloActualizarHorario, Null AS TipoActualizacaoHorario, Null AS UnidadeTempo, Null As Horario2, Null As Horario3, Null As Admissao, Null As Demissao FROM DiasProcessamento, ponto, ponto AS p Where(Ponto.NumeroEmpregado >= 1 And (((DiasProcessamento.Dia) = [Ponto].[Data]) And ((p.DataHoraHorario) <= [Ponto].[DataHoraHorario]) And (([p].[Data]) = [Ponto].[Data]) And (P.Anulado = 0 And (p.NumeroEmpregado) = [Ponto].[NumeroEmpregado])) And Ponto.Anulado = 0) GROUP BY Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHoraHorario, Ponto.Funcao, ponto.Anulado"
            strSqlPontoFeriados = "SELECT DiasProcEmpregado.numeroempregado, DiasProcEmpregado.Inicio AS Data, DiasProcEmpregado.Inicio AS Data2, DateAdd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraInicio) ,DateAdd( ""D"", HorariosPeriodos.DiaInicio, DiasProcEmpregado.Inicio))) AS Hora, 'H' AS Tipo, 1 AS EntSaida, ToleranciaInicio AS Tolerancia, FlexInicio AS Flexibilidade, MinimoHoras, MaximoHoras, HorariosTiposPeriodos.Descanso, HorariosTiposPeriodos.TipoHoras, Horarios.TipoHorario, Horarios.Horario, CodigoExtra, 0 AS Funcao, Horarios.ToleranciaDia, Horarios.HorasSemanais, Horarios.AnularTempDuranteRefeicao, HorariosPeriodos.Oficina AS OficinaHorario, '' AS OficinaEmpregado, HorariosPeriodos.CodigoFalta,Horarios.ToleranciaAnularTempos, Horarios.TipoCompensacao, Pessoal.HoraInicioSubTurno, Horarios.UnidadeTempo, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3, Pessoal.Admissao, Pessoal.Demissao From HorariosPeriodos, HorariosTiposPeriodos, Horarios, Pessoal, DiasProcEmpregado, DiasProcessamento, FixaDiasSemana WHERE DiasProcEmpregado.numeroempregado = Pessoal.numeroempregado And (DiasProcessamento.Dia = DiasProcEmpregado.Inicio) And Horarios.Horario = HorariosPeriodos.Horario and HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia And  (DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer) OR HorariosPeriodos.DiadeSemana = 0)  and (HorariosPeriodos.Horario In (DiasProcEmpregado.Horario, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3) or HorariosPeriodos.Horario = 0) and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo And DiasProcEmpregado.Inicio In (select dia from diasprocessamento)  Union " & _
                                  "SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio AS Data, DiasProcEmpregado.Inicio AS Data2, dateadd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraFim),dateadd(""HOUR"", Datepart(""Hour"",HorariosPeriodos.HoraFim) ,DATEADD( ""D"", HorariosPeriodos.DiaFim, DiasProcEmpregado.Inicio))) AS Hora, 'H' AS Tipo, 0 AS EntSaida, ToleranciaFim AS Tolerancia, FlexFim AS Flexibilidade, MinimoHoras, MaximoHoras, HorariosTiposPeriodos.Descanso, HorariosTiposPeriodos.TipoHoras, Horarios.TipoHorario, Horarios.Horario, CodigoExtra, 0 AS Funcao, Horarios.ToleranciaDia, Horarios.HorasSemanais, Horarios.AnularTempDuranteRefeicao, HorariosPeriodos.Oficina AS OficinaHorario, '' As OficinaEmpregado, HorariosPeriodos.CodigoFalta, Horarios.ToleranciaAnularTempos, Horarios.TipoCompensacao, Null AS HoraInicioSubTurno, Horarios.UnidadeTempo, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3, Null As Admissao, Null As Demissao From HorariosPeriodos, HorariosTiposPeriodos, Horarios, DiasProcEmpregado, DiasProcessamento, FixaDiasSemana WHERE (DiasProcessamento.Dia = DiasProcEmpregado.Inicio) And Horarios.Horario = HorariosPeriodos.Horario and HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia And  (DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer) OR HorariosPeriodos.DiadeSemana = 0) AND (HorariosPeriodos.Horario In (DiasProcEmpregado.Horario, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3) OR HorariosPeriodos.Horario = 0) and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo And DiasProcEmpregado.Inicio In (select dia from diasprocessamento)  Union " & _
                                  "SELECT Ponto.NumeroEmpregado, (Select Top 1 DiasProcessamento.Dia From DiasProcessamento) AS Data, Ponto.Data AS Data2, Ponto.DataHoraHorario AS Hora, 'P' AS Tipo, (Count(p.NumeroEmpregado) % 2) AS EntSaida, 0 AS tolerancia, 0 AS Flexibilidade, '1899-12-30 12:00:00 AM' AS MinimoHoras, '1899-12-30 12:00:00 AM' AS MaximoHoras, 0 AS Descanso, 0 AS TipoHoras, 0 AS TipoHorario, 0 AS Horario, 0 AS CodigoExtra, Ponto.Funcao, 0 AS ToleranciaDia, 0 AS HorasSemanais, 0 AS AnularTempDuranteRefeicao, '' AS OficinaHorario, '' As  OficinaEmpregado, Null AS CodigoFalta,  '1899-12-30 12:00:00 AM' As ToleranciaAnularTempos, 0 AS TipoCompensacao, Null AS HoraInicioSubTurno, Null As UnidadeTempo, Null As Horario2, Null As Horario3, Null As Admissao, Null As Demissao FROM ponto, ponto AS p Where Ponto.NumeroEmpregado >= 1 And (((Ponto.Data) In (Select Dateadd(day,-1,DiasProcessamento.Dia) From DiasProcessamento)) And ((p.DataHoraHorario) <= [Ponto].[DataHoraHorario]) And (([p].[Data]) = [Ponto].[Data]) And (P.Anulado=0 And (p.NumeroEmpregado) = [Ponto].[NumeroEmpregado])) And Ponto.Anulado=0  GROUP BY Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHoraHorario, Ponto.Funcao, ponto.Anulado"
        End If

        intNumOnzeVezes = 0

        ' Quotes delimit dates on the SQL server connection; # is the Jet/Access date delimiter.
        ' The choice also applies to the TurnoData lookups inside the loop.
        If Principal.BaseSqlCronos <> "" Then
            strDelimitadorData = "'"
        Else
            strDelimitadorData = "#"
        End If

        strNumerosEscaloes = ""

        ' Only escalões numbered 1 and up are loaded. SubTurno feeds the sub-turn list and
        ' LimiteInferiorTempoExtra the per-escalão limits.
        dttEscaloes = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT EspecialidadesEscaloes.Escalao, EspecialidadesEscaloes.SubTurno, EspecialidadesEscaloes.LimiteInferiorTempoExtra FROM EspecialidadesEscaloes Where EspecialidadesEscaloes.Escalao>=1")
        ' ReDim with the row count gives Rows.Count + 1 elements (indices 0 to Count). The loop
        ' fills 0 to Count-1, leaving the last element at default values. InserirArrExtras
        ' receives the whole array.
        ReDim ArrExtras2(dttEscaloes.Rows.Count)

        intConta = 0
        While intConta < dttEscaloes.Rows.Count
            If Not IsDBNull(dttEscaloes.Rows(intConta).Item("SubTurno")) Then
                If dttEscaloes.Rows(intConta).Item("SubTurno") = -1 Then
                    ' Collects the escalões whose SubTurno is -1 into a comma list: rows (3,-1),
                    ' (5,0), (8,-1) give "3,8". Checks later wrap both sides in commas, so code 3
                    ' matches ",3," in ",3,8," and code 38 does not.
                    strNumerosEscaloes = strNumerosEscaloes & IIf(strNumerosEscaloes <> "", ",", "") & dttEscaloes.Rows(intConta).Item("Escalao")
                End If
            End If
            ArrExtras2(intConta).CodigoExtra = dttEscaloes.Rows(intConta).Item("Escalao")
            ' A Null limit is stored as #12:00:00 AM#, which equals an unset Date.
            ArrExtras2(intConta).dtLimiteInferiorTempoExtra = IIf(IsDBNull(dttEscaloes.Rows(intConta).Item("LimiteInferiorTempoExtra")), #12:00:00 AM#, dttEscaloes.Rows(intConta).Item("LimiteInferiorTempoExtra"))
            intConta = intConta + 1
        End While

        ' The escalão table is emptied once its values have been copied into ArrExtras2 and
        ' strNumerosEscaloes.
        dttEscaloes.Clear()

        intNumOnzeVezes = 1

        ' The four time settings come from the SisConfiguracaoGeral row with Codigo=1. The
        ' rounding and falta-limit values are only handed to inserirFaltasExtras.
        ' dtLimiteInferiorTempoExtra is also the minimum for extras and subsidies inserted in the
        ' loop.
        dtArredondarFaltasPara = LordaVex.FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "ArredondarFaltasPara", "Codigo=1", #12:00:00 AM#)
        dtArredondarFaltasDepoisDe = LordaVex.FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "ArredondarFaltasDepoisDe", "Codigo=1", #12:00:00 AM#)
        dtLimiteSuperiorTempoFalta = LordaVex.FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "LimiteSuperiorTempoFalta", "Codigo=1", #12:00:00 AM#)
        dtLimiteInferiorTempoExtra = LordaVex.FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "LimiteInferiorTempoExtra", "Codigo=1", #12:00:00 AM#)
        ' When set, blnFaltaSoPlataformaFixa stops a function punch from opening a gap inside the
        ' flexibility window, and measures a gap past that window from the window's end instead of
        ' from the last exit.
        blnFaltaSoPlataformaFixa = LordaVex.FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "FaltaSoPlataformaFixa", "Codigo=1", False)
        FaltaPausaPaga = LordaVex.FuncoesWeb.LerCampoTabela("Faltas", "CodigoFalta", "TipoFalta=6", 0)
        ' Depends on the line above: it reads the Funcao of the falta code just found for
        ' TipoFalta 6. A positive result sets LancheSoComFuncao, after which break faltas under
        ' that code are inserted only when intFuncao or intFuncaoAux equals intFuncaoLanche.
        intFuncaoLanche = LordaVex.FuncoesWeb.LerCampoTabela("Faltas", "Funcao", "CodigoFalta=" & FaltaPausaPaga, 0)
        LancheSoComFuncao = intFuncaoLanche > 0
        FaltaPausaNaoPaga = LordaVex.FuncoesWeb.LerCampoTabela("Faltas", "CodigoFalta", "TipoFalta=7", 0)
        ' intExtraPeriodoDescanso = 1 lets the break-overlap rule clear an extra even when the
        ' first break is shorter than the extra's maximum. It is also passed on to
        ' inserirFaltasExtras.
        intExtraPeriodoDescanso = LordaVex.FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "ExtraPeriodoDescanso", "Codigo=1", 0)
        intExtraFerias = LordaVex.FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "ExtraFerias", "Codigo=1", 0)

        If Principal.BaseSqlCronos <> "" Then
            strNomeConsulta = IIf(blnFeriados, "qryProcessamentoPontoFeriados", "qryProcessamentoPonto")
            strSqlConsulta = IIf(blnFeriados, strSqlPontoFeriados, strSqlPonto)
            ' Both variants end up exposing a Data2 column: the holiday query has its own, the
            ' other aliases Data.
            strCampoData2 = IIf(blnFeriados, "Data2", "Data As Data2")
            ' Val reads only the leading number, so "5,7" gives 5 and takes the filter path, while
            ' "0,5" or an empty filter gives 0 and falls back to the number and date range.
            If lngEvento <> 0 And Val(strFiltroEmpregados) <> 0 Then
                'só números de empregado entram na lista do filtro
                strFiltro = ""
                ' Each piece becomes CLng(Val(piece)): " 12, x7 ,9" turns into "12,0,9", because
                ' Val skips blanks and stops at the first non-numeric character.
                For Each strParte As String In Split(strFiltroEmpregados, ",")
                    strFiltro = strFiltro & IIf(strFiltro <> "", ",", "") & CLng(Val(strParte))
                Next
                ' The filter path bounds only the employees. Dates are limited by the joins on
                ' DiasProcessamento inside the inner query. ORDER BY puts schedule rows ('H')
                ' before punches ('P') at the same time, and ends (EntSaida 0) before starts.
                strSql = "SELECT numeroempregado, Data, " & strCampoData2 & ", Hora, Tipo, EntSaida, Tolerancia, Flexibilidade, MinimoHoras, MaximoHoras, Descanso, TipoHoras, Tipohorario, Horario, CodigoExtra, Funcao, ToleranciaDia, HorasSemanais, AnularTempDuranteRefeicao, ToleranciaAnularTempos, OficinaHorario, CodigoFalta, HoraInicioSubTurno, UnidadeTempo, Horario2, Horario3, Admissao, Demissao From (" & _
                         strSqlConsulta & ") As " & strNomeConsulta & " Where " & strNomeConsulta & ".NumeroEmpregado In (" & strFiltro & ") ORDER BY Numeroempregado, Data, hora, Tipo, EntSaida"
                ' The count sets Principal.lngTotalEmpregados, the total shown in each progress
                ' log entry. rsProcessamento is only scratch space here and is cleared before the
                ' main query fills it.
                rsProcessamento = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Select Count(Pessoal.NumeroEmpregado) As TotalEmpregados From Pessoal Where Pessoal.NumeroEmpregado In (" & strFiltro & ")")
                If rsProcessamento.Rows.Count > 0 Then
                    Principal.lngTotalEmpregados = rsProcessamento.Rows(rsProcessamento.Rows.Count - 1).Item("TotalEmpregados")
                End If
                rsProcessamento.Clear()
            Else
                ' Range path: bounds on employee number and on Data. Both dates are written as
                ' yyyy-MM-dd text inside the chosen delimiter.
                strSql = "SELECT numeroempregado, Data, " & strCampoData2 & ", Hora, Tipo, EntSaida, Tolerancia, Flexibilidade, MinimoHoras, MaximoHoras, Descanso, TipoHoras, Tipohorario, Horario, CodigoExtra, Funcao, ToleranciaDia, HorasSemanais, AnularTempDuranteRefeicao, ToleranciaAnularTempos, OficinaHorario, CodigoFalta, HoraInicioSubTurno, UnidadeTempo, Horario2, Horario3, Admissao, Demissao From (" & _
                         strSqlConsulta & ") As " & strNomeConsulta & " Where " & strNomeConsulta & ".NumeroEmpregado >= " & lngNumeroEmpregadoIni & _
                         " And " & strNomeConsulta & ".NumeroEmpregado <= " & lngNumeroEmpregadoFim & _
                         " And " & strNomeConsulta & ".Data >= " & strDelimitadorData & Format(dtIniProcessamento, "yyyy-MM-dd") & strDelimitadorData & _
                         " And " & strNomeConsulta & ".Data <= " & strDelimitadorData & Format(dtFimProcessamento, "yyyy-MM-dd") & strDelimitadorData & _
                         " ORDER BY Numeroempregado, Data, hora, Tipo, EntSaida"
                rsProcessamento = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Select Count(Pessoal.NumeroEmpregado) As TotalEmpregados From Pessoal Where Pessoal.NumeroEmpregado >= " & lngNumeroEmpregadoIni & " And Pessoal.NumeroEmpregado <= " & lngNumeroEmpregadoFim)
                If rsProcessamento.Rows.Count > 0 Then
                    Principal.lngTotalEmpregados = rsProcessamento.Rows(rsProcessamento.Rows.Count - 1).Item("TotalEmpregados")
                End If
                rsProcessamento.Clear()
            End If
        End If

        ' Called after the SQL text is built and before FastExecReader runs it. The query only
        ' yields rows for days present in the DiasProcessamento table.
        DiasProcessamento(dtIniProcessamento, dtFimProcessamento, True, 0, "", True, True, 0, 0)

        intNumOnzeVezes = 2

        lngContadorEmpregados = 1

        intNumOnzeVezes = 3

        ' Functions of the faltas whose TipoFalta is 2. The resulting list decides whether a
        ' function punch opens a gap inside the flexibility window, and whether a second break is
        ' stored during a period exit.
        rsSubTurnos = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT Faltas.Funcao FROM Faltas WHERE Faltas.TipoFalta = 2")

        strFuncoesLancheComHorario = ""
        intConta = 0
        While intConta < rsSubTurnos.Rows.Count
            If Not IsDBNull(rsSubTurnos.Rows(intConta).Item("Funcao")) Then
                strFuncoesLancheComHorario = strFuncoesLancheComHorario & " " & Str(rsSubTurnos.Rows(intConta).Item("Funcao"))
            End If
            intConta = intConta + 1
        End While

        rsSubTurnos.Clear()

        intNumOnzeVezes = 4

        ' All rows for the run are loaded at once. The loop below reads them by index in the
        ' query's sort order: employee, date, time, type, EntSaida.
        rsProcessamento = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)

        '-------------------------------------------------------------------
        ' LAÇO PRINCIPAL
        'LAÇO A FIELD E PICAGENS DO PONTO
        '-------------------------------------------------------------------
        intConta = 0
        ' Each row is handled once. The day-change block at the top runs first, so a finished day
        ' is flushed with its own state. The gap and break logic then reads the previous row's
        ' values, and the end of the iteration moves the current row into those "previous"
        ' variables.
        While intConta < rsProcessamento.Rows.Count

            '--------------------------------------------------------------------------------------------------------
            'SE SAIMOS DE UM EMPREGADO OU MUDOU A DATA = trata faltas e extras
            '--------------------------------------------------------------------------------------------------------
            If varNumeroEmpregado <> rsProcessamento.Rows(intConta).Item("NumeroEmpregado") Or dtDataAux <> rsProcessamento.Rows(intConta).Item("Data") Then

                If varNumeroEmpregado <> rsProcessamento.Rows(intConta).Item("NumeroEmpregado") Then
                    ' Logs the employee being left, since varNumeroEmpregado still holds it, then
                    ' advances the counter that the log shows against lngTotalEmpregados.
                    LordaVex.FuncoesWeb.sisEventosLog(lngEvento, varNumeroEmpregado, Principal.lngTotalEmpregados, lngContadorEmpregados, dtIniProcessamento, "A processar")
                    lngContadorEmpregados = lngContadorEmpregados + 1
                End If

                ' Before the flush, dtToleranciaDia is reduced (SomaHoras with -1) by
                ' dtSomaHorasDia, the sum of gaps for which InserirArrFaltas returned False. The
                ' same step is repeated before the final flush after the loop.
                dtToleranciaDia = LordaVex.FuncoesWeb.SomaHoras(dtToleranciaDia, dtSomaHorasDia, -1)
                ' Flushes the finished day while its arrays and flags are still filled. The new
                ' row's employee goes first and the previous employee (varNumeroEmpregado) second.
                ' It has to run before the resets below, or an empty day would be handed over.
                inserirFaltasExtras(rsProcessamento.Rows(intConta).Item("NumeroEmpregado"), varNumeroEmpregado, dtDataAux, intTipoHorarioActual, lngHorario1Horario, blnActivo, dtMinimoAux, arrFaltas, arrTempoAlmoco, dtArredondarFaltasPara, dtArredondarFaltasDepoisDe, dtLimiteSuperiorTempoFalta, intFuncao, arrEfectivo, arrExtrasDia, intEscalao, varArredondarExtrasPara, varArredondarExtrasDepoisDe, dtLimiteInferiorTempoExtra, blnArredondamentoParcial, blnJaExisteSaida, dtPrevisaoSaidaAlmoco, dtToleranciaDia, dtTolerancia, intTemPeriodo, dblHorasSemanais, arrNumOnzeVezes, NumPicagensDia, blnTemPeriodoNormal, dtTempoAlmocoDia, intExtraPeriodoDescanso, blnFeriados, lngHorario2Horario, lngHorario3Horario)

                ' Set before the admission and dismissal skips, so their loops can see when the
                ' rows move on to another employee.
                varNumeroEmpregado = rsProcessamento.Rows(intConta).Item("NumeroEmpregado")

                ' Admissao and Demissao are non-Null only on schedule-start rows. They are read
                ' only when the employee's first row is one; if a punch sorts first, both stay
                ' unset and no rows are skipped.
                If Not IsDBNull(rsProcessamento.Rows(intConta).Item("Admissao")) Then
                    dtPrimeiraAdmissao = rsProcessamento.Rows(intConta).Item("Admissao")
                Else
                    dtPrimeiraAdmissao = Nothing
                End If
                If Not IsDBNull(rsProcessamento.Rows(intConta).Item("Demissao")) Then
                    dtUltimaDemissao = rsProcessamento.Rows(intConta).Item("Demissao")
                Else
                    dtUltimaDemissao = Nothing
                End If
                If dtPrimeiraAdmissao <> #12:00:00 AM# Then
                    ' VB's And evaluates every operand, so this While test alone would index one
                    ' row past the end. The check inside the loop exits as soon as intConta
                    ' reaches the row count, before the condition is tested again.
                    While intConta < rsProcessamento.Rows.Count And varNumeroEmpregado = rsProcessamento.Rows(intConta).Item("NumeroEmpregado") And rsProcessamento.Rows(intConta).Item("Data") < dtPrimeiraAdmissao
                        intConta = intConta + 1
                        If intConta >= rsProcessamento.Rows.Count Then
                            Exit While
                        End If
                    End While
                    If intConta >= rsProcessamento.Rows.Count Then
                        ' The day before was flushed above and the rest is skipped, so nothing is
                        ' left for the final flush after the loop.
                        Exit Sub
                    End If
                End If
                If dtUltimaDemissao <> #12:00:00 AM# Then
                    ' Dates ascend within an employee, so this only moves on when the first
                    ' remaining row is already after Demissao, which means every remaining row of
                    ' that employee is too.
                    While intConta < rsProcessamento.Rows.Count And varNumeroEmpregado = rsProcessamento.Rows(intConta).Item("NumeroEmpregado") And rsProcessamento.Rows(intConta).Item("Data") > dtUltimaDemissao
                        intConta = intConta + 1
                        If intConta >= rsProcessamento.Rows.Count Then
                            Exit While
                        End If
                    End While
                    If intConta >= rsProcessamento.Rows.Count Then
                        Exit Sub
                    End If
                End If

                ' The day's buffers are cleared only now, after the flush has read them and after
                ' any skipped rows.
                IniArr(arrFaltas, indiceFaltas, True)
                InistrArr(arrNumOnzeVezes, indiceFaltas)
                IniArr(arrEfectivo, indiceEfectivo, True)
                IniArr(arrExtrasDia, indiceExtras, True)
                IniArrTempoAlmoco(arrTempoAlmoco, intTotalDiaTempoAlmoco, True)

                ' Read again because the skips may have moved intConta to a later row, even one of
                ' another employee.
                varNumeroEmpregado = rsProcessamento.Rows(intConta).Item("NumeroEmpregado")
                dtDataAux = rsProcessamento.Rows(intConta).Item("Data")

                ' IniciarVariaveis receives the per-day flags, indices, previous-row markers,
                ' dtMinimoAux and intFuncao. The assignments that follow clear the rest of the day
                ' state one by one, so any new value carried between rows of a day needs resetting
                ' here as well.
                IniciarVariaveis(blnExisteEntSaida, blnJaExisteSaida, blnJaExisteFaltasFalta, blnPrimeiraEntrada, blnJornadaAnteriorSemSaida, intPeriodoConsecutivo, intCodSubTurno, blnActivo, dtHoraUltimoPontoSaida, indiceFaltas, indiceEfectivo, indiceExtras, intTipoHorarioDiaAnterior, strTipoHorarioDiaAnterior, intControlaInicioSubTurnoAnterior, dtMinimoAux, intFuncao)
                intEscalao = 0
                NumPicagensDia = 0
                dtDataHoraInicioHorario = Nothing
                dtDataHoraFimHorario = Nothing
                dtDataHoraInicioHorarioAnterior = Nothing
                dtFimHorarioAux = Nothing
                intTipoHorarioActual = 0
                lngHorario1Horario = 0 'Horario Entrada
                lngHorario2Horario = 0 'Horario Saida Almoço
                lngHorario3Horario = 0 'Horario Entrada Almoço
                blnTemPeriodoNormal = False
                strOficinaHorario = ""
                ' Only element 1 of ArrExtras is used in this loop. It holds the day's extra code
                ' and subsidy codes, whether each is active, the rest flag and the extra's
                ' maximum.
                ArrExtras(1).CodigoSubsidio = 0
                ArrExtras(1).CodigoSubsidio2 = 0
                ArrExtras(1).ExtraActivo = 0
                ArrExtras(1).SubsidioActivo = 0
                ArrExtras(1).Descanso = 0
                ArrExtras(1).dtMaximoHoras = Nothing
                UltimoPontoSaida = Nothing
                TipoCodigoFalta = 0
                dtToleranciaDia = Nothing
                blnExisteSaidaNormal = False
                dtTempoAlmocoDia = Nothing
                ' This value comes from the first row only when that row is a schedule start.
                ' Later rows with a nonzero HoraInicioSubTurno replace it at the end of their
                ' iteration.
                If Not IsDBNull(rsProcessamento.Rows(intConta).Item("HoraInicioSubTurno")) Then
                    dtHoraInicioSubTurno = rsProcessamento.Rows(intConta).Item("HoraInicioSubTurno")
                Else
                    dtHoraInicioSubTurno = Nothing
                End If

                ' "0" stays in force until a schedule row brings a UnidadeTempo. Punch rows select
                ' Null for it.
                strUnidadeTempo = "0"
                dtMinimoHorasDia = Nothing
                dtTolerancia = Nothing
                strCodigoPeriodo = ""

                ' The employee's own TurnoData rows are keyed by the negated employee number.
                ' Employee 42 is looked up as Turno=-42.
                strTemp = varNumeroEmpregado * -1

                ' Gets the ToleranciaDia of the Horario whose TurnoData range contains the day.
                ' The text is turned into dtTolerancia by CDate when schedule rows are read. A
                ' Nothing string compares equal to "" in VB, so a missing value leaves the
                ' tolerance unset.
                strCodigoPeriodo = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar("Select Horarios.ToleranciaDia From Horarios Where Horarios.Horario=(Select TurnoData.Horario From TurnoData Where TurnoData.Turno=" & strTemp & _
                                                                     " And " & strDelimitadorData & Format(dtDataAux, "yyyy-MM-dd") & strDelimitadorData & _
                                                                     " Between TurnoData.DataInicio And TurnoData.DataFim)")
                If Funcoes.TemCampo("Horarios", "Periodo") Then
                    ' Appending "" makes Val turn a Null result into 0. intTemPeriodo 1 applies
                    ' the TurnoData tolerance to gaps closed by start rows and entry punches, 2 to
                    ' gaps closed by end rows and exit punches, and 0 also makes it the day
                    ' tolerance. Without the column, the variable keeps its previous value.
                    intTemPeriodo = CInt(Val(LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar("Select Horarios.Periodo From Horarios Where Horarios.Horario=(Select TurnoData.Horario From TurnoData Where TurnoData.Turno=" & strTemp & _
                                                                            " And " & strDelimitadorData & Format(dtDataAux, "yyyy-MM-dd") & strDelimitadorData & _
                                                                            " Between TurnoData.DataInicio And TurnoData.DataFim)") & ""))
                End If

                intCodigoFaltaHorario = 0
                ' dtSomaHorasDia restarts each day. It collects gaps that InserirArrFaltas
                ' returned False for, and is taken off the day tolerance at the flush.
                dtSomaHorasDia = Nothing
            End If

            If Not IsDBNull(rsProcessamento.Rows(intConta).Item("UnidadeTempo")) Then
                strUnidadeTempo = rsProcessamento.Rows(intConta).Item("UnidadeTempo")
            End If

            dtHoraAux = rsProcessamento.Rows(intConta).Item("Hora")

            ' Schedule times ending in :59 or :29 move forward one minute, so 12:59 becomes 13:00
            ' and 08:29 becomes 08:30. Punch times keep their minute.
            If (Minute(dtHoraAux) = 59 Or Minute(dtHoraAux) = 29) And rsProcessamento.Rows(intConta).Item("Tipo") = "H" Then
                dtHoraAux = DateAdd(DateInterval.Minute, 1, dtHoraAux)
            End If

            ' Drops seconds by formatting to yyyy-MM-dd HH:mm and parsing back: 08:02:45 becomes
            ' 08:02. Only dtHoraAux is trimmed; comparisons that read Item("Hora") directly see
            ' the seconds.
            If Second(dtHoraAux) > 0 Then
                dtHoraAux = CDate(Format(dtHoraAux, "yyyy-MM-dd HH:mm"))
            End If

            ' For schedule rows this is the period's MaximoHoras, used below in HH:mm form as the
            ' allowed break length. Punch rows carry the base-time literal, which formats to 00:00
            ' and so fails every "greater than 00:00" break test.
            If Not IsDBNull(rsProcessamento.Rows(intConta).Item("MaximoHoras")) Then
                dtEscalaoMaximo = rsProcessamento.Rows(intConta).Item("MaximoHoras")
            Else
                dtEscalaoMaximo = Nothing
            End If

            ' A gap since the last exit is considered only while a schedule window is open or an
            ' external service was approved, and no later punch of the day is pending. The current
            ' row must also be after the last exit and be either an entry punch or a schedule row
            ' following a schedule or punch row.
            If ((blnExisteEntSaida Or blnServicoExternoAprovado) And Not blnJaExisteSaida) And ((rsProcessamento.Rows(intConta).Item("Tipo") = "P" And rsProcessamento.Rows(intConta).Item("EntSaida") = 1 And rsProcessamento.Rows(intConta).Item("Hora") > dtHoraUltimoPontoSaida) Or (rsProcessamento.Rows(intConta).Item("Tipo") = "H" And strTipoHorarioDiaAnterior = "H" And rsProcessamento.Rows(intConta).Item("Hora") > dtHoraUltimoPontoSaida) Or (rsProcessamento.Rows(intConta).Item("Tipo") = "H" And strTipoHorarioDiaAnterior = "P" And rsProcessamento.Rows(intConta).Item("Hora") > dtHoraUltimoPontoSaida)) Then
                blnServicoExternoAprovado = False
                dtEntradaParaSairAlmoco = Nothing
                ' dtFimHorarioAux is set only for TipoHorario 3 with flexibility, as the window
                ' start plus the flexibility. It is cleared once a row passes it.
                If dtFimHorarioAux > #12:00:00 AM# Then
                    If rsProcessamento.Rows(intConta).Item("Hora") > dtFimHorarioAux And dtHoraUltimoPontoSaida <= dtFimHorarioAux Then
                        ' Example: window start 08:00 with 01:00 flexibility gives a limit of
                        ' 09:00, and an entry punch follows at 09:20. With an active function, and
                        ' FaltaSoPlataformaFixa off, the gap is 08:00–09:20, 01:20. Otherwise it
                        ' is 09:00–09:20, 00:20, and the last exit is moved to 09:00 so the falta
                        ' starts there.
                        If intFuncao > 0 And Not blnFaltaSoPlataformaFixa Then
                            dtEntradaParaSairAlmoco = LordaVex.FuncoesWeb.DateTimeDif(dtHoraUltimoPontoSaida, dtHoraAux)
                        Else
                            dtEntradaParaSairAlmoco = LordaVex.FuncoesWeb.DateTimeDif(dtFimHorarioAux, dtHoraAux)
                            dtHoraUltimoPontoSaida = dtFimHorarioAux
                        End If
                        dtFimHorarioAux = Nothing
                    Else
                        ' Inside the flexibility window a gap opens only past dtFimHorarioAux, or
                        ' when the row's Funcao is in the TipoFalta 2 list and
                        ' FaltaSoPlataformaFixa is off. An entry at 08:40 with the limit at 09:00
                        ' gives no falta.
                        If rsProcessamento.Rows(intConta).Item("Hora") > dtFimHorarioAux Or (Not blnFaltaSoPlataformaFixa And (rsProcessamento.Rows(intConta).Item("Funcao") > 0 And InStr(strFuncoesLancheComHorario & " ", Str(rsProcessamento.Rows(intConta).Item("Funcao")) & " ") > 0)) Then
                            ' Makes the next row's gap count even after blnExisteEntSaida closes.
                            ' It is True only when a function is active and the current row is a
                            ' schedule row.
                            blnServicoExternoAprovado = intFuncao > 0 And rsProcessamento.Rows(intConta).Item("Tipo") <> "P"
                            dtEntradaParaSairAlmoco = LordaVex.FuncoesWeb.DateTimeDif(dtHoraUltimoPontoSaida, dtHoraAux)
                            dtFimHorarioAux = Nothing
                        End If
                    End If
                Else
                    ' Without a flexibility limit, TipoHorario 4 caps the gap at dtMinimoAux once
                    ' the gap is longer. A minimum of 04:00 and a gap of 05:30 give 04:00.
                    If rsProcessamento.Rows(intConta).Item("TipoHorario") = 4 And dtMinimoAux <> #12:00:00 AM# And LordaVex.FuncoesWeb.DateTimeDif(dtHoraUltimoPontoSaida, dtHoraAux) > dtMinimoAux Then
                        dtEntradaParaSairAlmoco = dtMinimoAux
                    Else
                        ' Both branches take the full gap. Only TipoHorario 3 or lower, for both
                        ' the row and the day, may approve an external service for the next row.
                        If rsProcessamento.Rows(intConta).Item("TipoHorario") <= 3 And intTipoHorarioActual <= 3 Then
                            dtEntradaParaSairAlmoco = LordaVex.FuncoesWeb.DateTimeDif(dtHoraUltimoPontoSaida, dtHoraAux)
                            blnServicoExternoAprovado = intFuncao > 0 And rsProcessamento.Rows(intConta).Item("Tipo") <> "P"
                        Else
                            dtEntradaParaSairAlmoco = LordaVex.FuncoesWeb.DateTimeDif(dtHoraUltimoPontoSaida, dtHoraAux)
                        End If
                    End If
                End If
                'colocar condição para dar a falta
                If dtEntradaParaSairAlmoco > #12:00:00 AM# Then
                    ' temFalta is asked about the employee, the gap's start and its length. Only
                    ' when it returns False does the gap become a falta. When it returns True,
                    ' blntemFaltaJustificada decides whether the gap is stored as justified time.
                    dtPrimeiraHoraPreExistente = dtHoraUltimoPontoSaida
                    If Not LordaVex.FuncoesWeb.temFalta(varNumeroEmpregado, dtPrimeiraHoraPreExistente, dtEntradaParaSairAlmoco, blntemFaltaJustificada, strUnidadeTempo) Then

                        ' For a normal schedule end, dtTemp takes that end's tolerance in HH:mm.
                        ' dtTemp carries over between rows and is passed to every InserirArrFaltas
                        ' call, so the latest value set is the one used.
                        If rsProcessamento.Rows(intConta).Item("Tipo") = "H" And rsProcessamento.Rows(intConta).Item("EntSaida") = 0 And rsProcessamento.Rows(intConta).Item("TipoHoras") = 0 Then
                            If Not IsDBNull(rsProcessamento.Rows(intConta).Item("Tolerancia")) Then
                                dtTemp = Format(rsProcessamento.Rows(intConta).Item("Tolerancia"), "HH:mm")
                            Else
                                dtTemp = Nothing
                            End If
                        End If
                        If Not IsDBNull(rsProcessamento.Rows(intConta).Item("OficinaHorario")) Then
                            strOficina = rsProcessamento.Rows(intConta).Item("OficinaHorario")
                        Else
                            strOficina = ""
                        End If
                        ' Extends the open falta at indiceFaltas instead of opening another. This
                        ' applies when the previous row was a schedule row, the slot is flagged in
                        ' intTotaldiaFaltas column 5 and already has an end, and there is no
                        ' oficina and UnidadeTempo is not "2". A falta 08:00–12:00 followed by
                        ' this row at 13:00 becomes 08:00–13:00: 05:00 after a normal entry,
                        ' otherwise the stored duration plus the gap.
                        If strTipoHorarioDiaAnterior = "H" And intTotaldiaFaltas(indiceFaltas, 5) = 1 And arrFaltas(indiceFaltas, 2) > #12:00:00 AM# And strOficina = "" And strUnidadeTempo <> "2" Then
                            arrFaltas(indiceFaltas, 2) = dtHoraAux
                            If blnEntradaNormalAnterior Then
                                arrFaltas(indiceFaltas, 3) = Format(LordaVex.FuncoesWeb.DateTimeDif(arrFaltas(indiceFaltas, 1), arrFaltas(indiceFaltas, 2)), "HH:mm")
                            Else
                                arrFaltas(indiceFaltas, 3) = LordaVex.FuncoesWeb.SomaHoras(arrFaltas(indiceFaltas, 3), dtEntradaParaSairAlmoco, 1)
                            End If
                        Else
                            If rsProcessamento.Rows(intConta).Item("TipoHorario") <= 3 And intTipoHorarioActual <= 3 Then
                                ' The TurnoData tolerance applies only on the side picked by
                                ' intTemPeriodo. With a 00:10 tolerance, a 00:25 gap becomes 00:15
                                ' starting ten minutes later, and a 00:05 gap drops to zero.
                                If dtTolerancia <> #12:00:00 AM# Then
                                    If (intTemPeriodo = 1 And rsProcessamento.Rows(intConta).Item("EntSaida") = 1) Or (intTemPeriodo = 2 And rsProcessamento.Rows(intConta).Item("EntSaida") = 0) Then
                                        If CDate(Format(dtEntradaParaSairAlmoco, "HH:mm")) < dtTolerancia Then
                                            dtEntradaParaSairAlmoco = Nothing
                                        Else
                                            dtEntradaParaSairAlmoco = LordaVex.FuncoesWeb.SomaHoras(dtEntradaParaSairAlmoco, dtTolerancia, -1)
                                            dtPrimeiraHoraPreExistente = LordaVex.FuncoesWeb.SomaHoras(dtPrimeiraHoraPreExistente, dtTolerancia, 1)
                                        End If
                                    End If
                                End If
                                ' With no active function, the function of the previous row
                                ' (intFuncaoAux) is passed instead. When InserirArrFaltas returns
                                ' False, the gap's HH:mm length is added to dtSomaHorasDia.
                                If Not InserirArrFaltas(arrFaltas, dtPrimeiraHoraPreExistente, dtHoraAux, dtEntradaParaSairAlmoco, IIf(intFuncao = 0, intFuncaoAux, intFuncao), rsProcessamento.Rows(intConta).Item("Funcao"), rsProcessamento.Rows(intConta).Item("Tipo"), indiceFaltas, dtTemp, 1, 0, True, False, intCodigoFaltaHorario, strUnidadeTempo, lngHorario1Horario, dtMinimoAux) Then
                                    dtSomaHorasDia = LordaVex.FuncoesWeb.SomaHoras(dtSomaHorasDia, CDate(Format(dtEntradaParaSairAlmoco, "HH:mm")), 1)
                                End If
                            End If
                        End If
                    Else
                        ' blntemFaltaJustificada keeps whatever temFalta last set it to. Here it
                        ' marks the gap as justified time in column 7, and records the current
                        ' schedule in intTotaldiaFaltas column 9.
                        If blntemFaltaJustificada Then
                            'se falta for justificada retiro o tempo antes exitente a falta
                            arrFaltas(indiceFaltas, 7) = dtEntradaParaSairAlmoco
                            intTotaldiaFaltas(indiceFaltas, 9) = lngHorario1Horario
                        End If
                    End If
                    ' UnidadeTempo "2" flags the current falta slot in column 8 of
                    ' intTotaldiaFaltas. The efectivo totals get the same flag.
                    If strUnidadeTempo = "2" Then
                        intTotaldiaFaltas(indiceFaltas, 8) = 2
                    End If
                End If
            Else
                ' No gap case: after a normal exit or a period exit, an entry punch later than the
                ' last exit records a break. The midnight-hour test skips an unset last exit. Exit
                ' 12:30 and entry 13:15 give (0,0)=12:30 and (0,1)=00:45, and dtTempoAlmocoDia
                ' grows by 00:45.
                If (blnExisteSaidaNormal Or blnSaidaPeriodoNormal) And (rsProcessamento.Rows(intConta).Item("Tipo") = "P" And rsProcessamento.Rows(intConta).Item("EntSaida") = 1 And dtHoraAux > dtHoraUltimoPontoSaida) And Hour(dtHoraUltimoPontoSaida) > 0 Then
                    If arrTempoAlmoco(0, 0) = #12:00:00 AM# Then
                        arrTempoAlmoco(0, 0) = dtHoraUltimoPontoSaida
                        arrTempoAlmoco(0, 1) = CDate(Format(LordaVex.FuncoesWeb.DateTimeDif(dtHoraUltimoPontoSaida, dtHoraAux), "HH:mm"))
                        ' When the break followed a period exit with no later punch pending, its
                        ' slot is flagged (intArrTempoAlmoco column 5) and the active function is
                        ' kept (column 6). The paid-break faltas later use that function.
                        If Not blnJaExisteSaida And blnSaidaPeriodoNormal Then
                            intArrTempoAlmoco(0, 5) = 1
                            intArrTempoAlmoco(0, 6) = intFuncao
                        End If
                        dtTempoAlmocoDia = CDate(Format(LordaVex.FuncoesWeb.SomaHoras(dtTempoAlmocoDia, arrTempoAlmoco(0, 1), 1), "HH:mm"))
                    Else
                        ' The second break fills (0,3)/(0,4). Any further break overwrites row 1,
                        ' so only the latest of those is kept.
                        If arrTempoAlmoco(0, 3) = #12:00:00 AM# Then
                            arrTempoAlmoco(0, 3) = dtHoraUltimoPontoSaida
                            arrTempoAlmoco(0, 4) = LordaVex.FuncoesWeb.DateTimeDif(dtHoraUltimoPontoSaida, dtHoraAux)
                            dtTempoAlmocoDia = CDate(Format(LordaVex.FuncoesWeb.SomaHoras(dtTempoAlmocoDia, arrTempoAlmoco(0, 4), 1), "HH:mm"))
                        Else
                            arrTempoAlmoco(1, 0) = dtHoraUltimoPontoSaida
                            arrTempoAlmoco(1, 1) = LordaVex.FuncoesWeb.DateTimeDif(dtHoraUltimoPontoSaida, dtHoraAux)
                            dtTempoAlmocoDia = CDate(Format(LordaVex.FuncoesWeb.SomaHoras(dtTempoAlmocoDia, arrTempoAlmoco(1, 1), 1), "HH:mm"))
                        End If
                        If Not blnJaExisteSaida And blnSaidaPeriodoNormal Then
                            intArrTempoAlmoco(0, 5) = 1
                            intArrTempoAlmoco(0, 6) = intFuncao
                        End If
                    End If
                Else
                    ' A normal schedule end after a normal exit closes the break at the end time
                    ' instead of at an entry punch.
                    If (blnExisteSaidaNormal And Not blnSaidaPeriodoNormal And Not blnJaExisteSaida) And (rsProcessamento.Rows(intConta).Item("Tipo") = "H" And rsProcessamento.Rows(intConta).Item("EntSaida") = 0 And dtHoraAux > dtHoraUltimoPontoSaida) And Hour(dtHoraUltimoPontoSaida) > 0 Then
                        If arrTempoAlmoco(0, 0) = #12:00:00 AM# Then
                            arrTempoAlmoco(0, 0) = dtHoraUltimoPontoSaida
                            arrTempoAlmoco(0, 1) = CDate(Format(LordaVex.FuncoesWeb.DateTimeDif(dtHoraUltimoPontoSaida, dtHoraAux), "HH:mm"))
                            dtTempoAlmocoDia = CDate(Format(LordaVex.FuncoesWeb.SomaHoras(dtTempoAlmocoDia, arrTempoAlmoco(0, 1), 1), "HH:mm"))
                        Else
                            If intTipoHorarioActual = 4 Then
                                ' For TipoHorario 4 the second break is stored only when
                                ' TemPontoMaior returns True for the last exit time.
                                If TemPontoMaior(varNumeroEmpregado, dtDataAux, dtHoraUltimoPontoSaida) Then
                                    arrTempoAlmoco(0, 3) = dtHoraUltimoPontoSaida
                                    arrTempoAlmoco(0, 4) = LordaVex.FuncoesWeb.DateTimeDif(dtHoraUltimoPontoSaida, dtHoraAux)
                                    dtTempoAlmocoDia = CDate(Format(LordaVex.FuncoesWeb.SomaHoras(dtTempoAlmocoDia, arrTempoAlmoco(0, 4), 1), "HH:mm"))
                                End If
                            Else
                                arrTempoAlmoco(0, 3) = dtHoraUltimoPontoSaida
                                arrTempoAlmoco(0, 4) = LordaVex.FuncoesWeb.DateTimeDif(dtHoraUltimoPontoSaida, dtHoraAux)
                                dtTempoAlmocoDia = CDate(Format(LordaVex.FuncoesWeb.SomaHoras(dtTempoAlmocoDia, arrTempoAlmoco(0, 4), 1), "HH:mm"))
                            End If
                        End If
                    Else
                        ' After a period exit, a schedule end row closes the first break. A
                        ' schedule-start before it flags the slot.
                        If (blnSaidaPeriodoNormal And Not blnJaExisteSaida) And (rsProcessamento.Rows(intConta).Item("Tipo") = "H" And rsProcessamento.Rows(intConta).Item("EntSaida") = 0 And dtHoraAux > dtHoraUltimoPontoSaida) Then
                            If arrTempoAlmoco(0, 0) = #12:00:00 AM# Then
                                arrTempoAlmoco(0, 0) = dtHoraUltimoPontoSaida
                                arrTempoAlmoco(0, 1) = CDate(Format(LordaVex.FuncoesWeb.DateTimeDif(dtHoraUltimoPontoSaida, dtHoraAux), "HH:mm"))
                                dtTempoAlmocoDia = CDate(Format(LordaVex.FuncoesWeb.SomaHoras(dtTempoAlmocoDia, arrTempoAlmoco(0, 1), 1), "HH:mm"))
                                If Not blnJaExisteSaida And strTipoHorarioDiaAnterior = "H" Then
                                    intArrTempoAlmoco(0, 5) = 1
                                End If
                            Else
                                'Verifica se o codigo da funcao já tem horas extra atribuidas
                                If InStr(strFuncoesLancheComHorario & " ", Str(intFuncao) & " ") = 0 Then
                                    ' A second break during a period exit is stored only when the
                                    ' active function is not in the TipoFalta 2 list. Unlike the
                                    ' other cases, it is not added to dtTempoAlmocoDia.
                                    arrTempoAlmoco(0, 3) = dtHoraUltimoPontoSaida
                                    arrTempoAlmoco(0, 4) = LordaVex.FuncoesWeb.DateTimeDif(dtHoraUltimoPontoSaida, dtHoraAux)
                                End If
                            End If
                        Else
                            ' Sub-turn overrun: a normal end row right after a break-type start
                            ' row (TipoHoras -1, EntSaida 1) whose span exceeds the break maximum.
                            ' Last row 12:00, this row 13:30 and a 01:00 maximum give 00:30. It is
                            ' added to the open falta, whose end moves to this row.
                            If Not blnJaExisteSaida And rsProcessamento.Rows(intConta).Item("Tipo") = "H" And strTipoHorarioDiaAnterior = "H" And rsProcessamento.Rows(intConta).Item("TipoHoras") = -1 And intTipoHorarioDiaAnterior = -1 And rsProcessamento.Rows(intConta).Item("EntSaida") = 0 And intControlaInicioSubTurnoAnterior = 1 And LordaVex.FuncoesWeb.SomaHoras(dtHoraAux, dtHoraUltimoPontoSaida, -1) > CDate(Format(dtEscalaoMaximo, "HH:mm")) Then
                                dtEntradaParaSairAlmoco = LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(dtHoraAux, dtHoraUltimoPontoSaida, -1), CDate(Format(dtEscalaoMaximo, "HH:mm")), -1)
                                If strTipoHorarioDiaAnterior = "H" And intTotaldiaFaltas(indiceFaltas, 5) = 1 And arrFaltas(indiceFaltas, 2) > #12:00:00 AM# Then
                                    arrFaltas(indiceFaltas, 2) = dtHoraAux
                                    arrFaltas(indiceFaltas, 3) = LordaVex.FuncoesWeb.SomaHoras(arrFaltas(indiceFaltas, 3), dtEntradaParaSairAlmoco, 1)
                                End If
                            Else
                                ' Same overrun after an extra-type row (TipoHoras 1 or more),
                                ' measured from dtHoraParaSair. It only grows an open falta whose
                                ' end is at or after this row's time.
                                If Not blnJaExisteSaida And rsProcessamento.Rows(intConta).Item("Tipo") = "H" And strTipoHorarioDiaAnterior = "H" And rsProcessamento.Rows(intConta).Item("TipoHoras") = -1 And intTipoHorarioDiaAnterior >= 1 And rsProcessamento.Rows(intConta).Item("EntSaida") = 0 And LordaVex.FuncoesWeb.SomaHoras(dtHoraAux, dtHoraParaSair, -1) > CDate(Format(dtEscalaoMaximo, "HH:mm")) Then
                                    dtEntradaParaSairAlmoco = LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(dtHoraAux, dtHoraParaSair, -1), CDate(Format(dtEscalaoMaximo, "HH:mm")), -1)
                                    If strTipoHorarioDiaAnterior = "H" And intTotaldiaFaltas(indiceFaltas, 5) = 1 And arrFaltas(indiceFaltas, 2) >= dtHoraAux Then
                                        arrFaltas(indiceFaltas, 3) = LordaVex.FuncoesWeb.SomaHoras(arrFaltas(indiceFaltas, 3), dtEntradaParaSairAlmoco, 1)
                                    End If
                                Else
                                    ' Fallback: with a normal exit on record and no later punch
                                    ' pending, the span from the last exit to this row is stored
                                    ' as the first break. It is not added to dtTempoAlmocoDia.
                                    If Not blnJaExisteSaida And dtHoraUltimoPontoSaida > #12:00:00 AM# And dtHoraAux <> dtHoraUltimoPontoSaida And Hour(dtHoraUltimoPontoSaida) > 0 And blnExisteSaidaNormal Then
                                        arrTempoAlmoco(0, 0) = dtHoraUltimoPontoSaida
                                        arrTempoAlmoco(0, 1) = CDate(Format(LordaVex.FuncoesWeb.DateTimeDif(dtHoraUltimoPontoSaida, dtHoraAux), "HH:mm"))
                                        If Not blnJaExisteSaida And strTipoHorarioDiaAnterior = "H" Then
                                            intArrTempoAlmoco(0, 5) = 1
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' Reached from both branches above, including the overrun amounts. The falta slot at
            ' indiceFaltas is tagged with this row's oficina.
            If dtEntradaParaSairAlmoco > #12:00:00 AM# And Not IsDBNull(rsProcessamento.Rows(intConta).Item("OficinaHorario")) Then
                arrNumOnzeVezes(indiceFaltas, 0) = rsProcessamento.Rows(intConta).Item("OficinaHorario")
            End If

            ' Cleared so the extras step below does not reuse the gap.
            dtEntradaParaSairAlmoco = Nothing

            ' Normal (TipoHoras 0), non-rest schedule starts and ends set the working window used
            ' by the window-open test and the TipoHorario 4 clipping. Not on Descanso works
            ' because a True boolean reads as -1 and Not -1 is 0.
            If rsProcessamento.Rows(intConta).Item("Tipo") = "H" And rsProcessamento.Rows(intConta).Item("TipoHoras") = 0 And Not rsProcessamento.Rows(intConta).Item("Descanso") And rsProcessamento.Rows(intConta).Item("EntSaida") = 1 Then
                dtDataHoraInicioHorario = dtHoraAux
            End If
            If rsProcessamento.Rows(intConta).Item("Tipo") = "H" And rsProcessamento.Rows(intConta).Item("TipoHoras") = 0 And Not rsProcessamento.Rows(intConta).Item("Descanso") And rsProcessamento.Rows(intConta).Item("EntSaida") = 0 Then
                dtDataHoraFimHorario = dtHoraAux
                If IsDBNull(rsProcessamento.Rows(intConta).Item("Horario2")) Then
                    lngHorario2Horario = 0
                Else
                    lngHorario2Horario = rsProcessamento.Rows(intConta).Item("Horario2")
                End If

                ' If no falta exists yet, no later punch is pending and the day has a Horario2,
                ' the window up to this end row is inserted with the period's MinimoHoras as its
                ' length. indiceFaltas then moves on, so later faltas use the next slot.
                If arrFaltas(indiceFaltas, 1) = #12:00:00 AM# And Not blnJaExisteSaida And lngHorario2Horario <> 0 Then
                    InserirArrFaltas(arrFaltas, dtDataHoraInicioHorario, dtDataHoraFimHorario, rsProcessamento.Rows(intConta).Item("MinimoHoras"), intFuncao, rsProcessamento.Rows(intConta).Item("Funcao"), rsProcessamento.Rows(intConta).Item("Tipo"), indiceFaltas, dtTemp, 1, TipoCodigoFalta, True, False, 0, strUnidadeTempo, lngHorario1Horario, dtMinimoAux)
                    indiceFaltas = indiceFaltas + 1
                End If

                ' Summed over the day's normal end rows: two periods of 04:00 minimum give 08:00
                ' in dtMinimoHorasDia.
                If Not IsDBNull(rsProcessamento.Rows(intConta).Item("MinimoHoras")) Then
                    dtMinimoHorasDia = LordaVex.FuncoesWeb.SomaHoras(dtMinimoHorasDia, rsProcessamento.Rows(intConta).Item("MinimoHoras"), 1)
                End If

                ' Clears the normal-exit state so a later entry punch is not taken as the end of a
                ' break that began before this end row.
                blnExisteSaidaNormal = False
            End If

            'FECHAR HORARIO
            'ULTIMO PONTO SAIDA
            If blnJornadaAnteriorSemSaida And (blnJaExisteSaida Or ArrExtras(1).Descanso Or blnSaidaPeriodoNormal) And dtHoraAux > dtHoraUltimoPontoSaida And (ArrExtras(1).ExtraActivo > 0 Or ArrExtras(1).SubsidioActivo > 0) And (Not (intTipoHorarioDiaAnterior = -1 And rsProcessamento.Rows(intConta).Item("TipoHoras") = -1) Or blnJornadaAnteriorSemSaida) Then

                ' After a punch in a rest period, the span starts from the exit before that punch
                ' (dtHoraParaSair).
                If strTipoHorarioDiaAnterior = "P" And (ArrExtras(1).Descanso Or intDescansoAnterior) Then
                    dtHoraUltimoPontoSaida = dtHoraParaSair
                End If

                ' In rest periods a one-second minimum lets any positive span count. Otherwise the
                ' configured minimum for extras applies.
                If ArrExtras(1).Descanso Then
                    dtTempoParaMarcacao = TimeSerial(0, 0, 1)
                Else
                    dtTempoParaMarcacao = dtLimiteInferiorTempoExtra
                End If

                If blnJornadaAnteriorSemSaida And intTipoHorarioDiaAnterior = -1 And rsProcessamento.Rows(intConta).Item("TipoHoras") = -1 Then
                    'descontar almoço
                    If LordaVex.FuncoesWeb.LerCampoTabela("EspecialidadesEscaloes", "DescontarAlmoco", "Escalao=" & ArrExtras(1).CodigoExtra, 0) <> 0 Then
                        dtEntradaParaSairAlmoco = LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(dtHoraAux, dtHoraUltimoPontoSaida, -1), CDate(Format(dtEscalaoMaximo, "HH:mm")), -1)
                    Else
                        dtTempoParaMarcacao = TimeSerial(0, 0, 1)
                        dtEntradaParaSairAlmoco = LordaVex.FuncoesWeb.DateTimeDif(dtHoraUltimoPontoSaida, dtHoraAux)
                    End If
                Else
                    dtEntradaParaSairAlmoco = LordaVex.FuncoesWeb.DateTimeDif(dtHoraUltimoPontoSaida, dtHoraAux)
                End If

                ' When the extra's maximum is set and below the break maximum, a span longer than
                ' the extra's maximum is dropped entirely.
                If ArrExtras(1).dtMaximoHoras > #12:00:00 AM# And ArrExtras(1).dtMaximoHoras < arrTempoAlmoco(0, 8) And dtEntradaParaSairAlmoco > ArrExtras(1).dtMaximoHoras Then
                    dtEntradaParaSairAlmoco = Nothing
                End If

                '-------------------------------
                ' verficar condiçoes de somar tempo
                '-------------------------------
                If dtEntradaParaSairAlmoco > #12:00:00 AM# And (rsProcessamento.Rows(intConta).Item("Tipo") = "P" Or dtDataHoraInicioHorario = #12:00:00 AM# Or NumPicagensDia Mod 2 = 0 Or (rsProcessamento.Rows(intConta).Item("Tipo") = "H" And dtDataHoraFimHorario > #12:00:00 AM#) Or (rsProcessamento.Rows(intConta).Item("Tipo") = "H" And rsProcessamento.Rows(intConta).Item("TipoHoras") <> 0) Or (rsProcessamento.Rows(intConta).Item("Tipo") = "H" And (ArrExtras(1).ExtraActivo = 1 Or ArrExtras(1).SubsidioActivo = 1))) Then
                    dtHoraInicioExtra = dtHoraUltimoPontoSaida
                    If ArrExtras(1).ExtraActivo = 1 Then
                        ' When the extra's maximum equals the break maximum and a first break is
                        ' recorded that reaches it (or ExtraPeriodoDescanso is 1), the break
                        ' already covers the extra. The current extra slot's length is cleared if
                        ' its column 6 matches, and nothing new is inserted.
                        If ArrExtras(1).dtMaximoHoras = arrTempoAlmoco(0, 8) And arrTempoAlmoco(0, 1) <> #12:00:00 AM# And (arrTempoAlmoco(0, 1) >= ArrExtras(1).dtMaximoHoras Or intExtraPeriodoDescanso = 1) Then
                            If arrExtrasDia(indiceExtras, 6) = ArrExtras(1).dtMaximoHoras Then
                                arrExtrasDia(indiceExtras, 3) = Nothing
                            End If
                        Else
                            ' For an escalão in the SubTurno list, with the last exit's time of
                            ' day at or after 12:00 and before HoraInicioSubTurno, the extra
                            ' starts at the last exit plus HoraInicioSubTurno, and the span is
                            ' measured from there.
                            If strNumerosEscaloes <> "" And InStr("," & strNumerosEscaloes & ",", "," & ArrExtras(1).CodigoExtra & ",") <> 0 And TimeSerial(Hour(dtHoraUltimoPontoSaida), Minute(dtHoraUltimoPontoSaida), 0) >= #12:00:00 PM# Then
                                If TimeSerial(Hour(dtHoraUltimoPontoSaida), Minute(dtHoraUltimoPontoSaida), 0) < LordaVex.FuncoesWeb.SomaHoras(dtHoraUltimoPontoSaida, dtHoraInicioSubTurno, 1) Then
                                    If TimeSerial(Hour(dtHoraUltimoPontoSaida), Minute(dtHoraUltimoPontoSaida), 0) < dtHoraInicioSubTurno Then
                                        dtHoraInicioExtra = LordaVex.FuncoesWeb.SomaHoras(dtHoraUltimoPontoSaida, dtHoraInicioSubTurno, 1)
                                        dtEntradaParaSairAlmoco = LordaVex.FuncoesWeb.SomaHoras(dtHoraAux, dtHoraInicioExtra, -1)
                                    End If
                                End If
                            End If

                            ' An extra is inserted only when its start is still before the current
                            ' row.
                            If dtHoraInicioExtra < dtHoraAux Then
                                blnNaoExisteEFaltouHorario = Not blnSaidaPeriodoNormal
                                ' After a period exit on a schedule row, if the current extra slot
                                ' already ends at or before dtHoraParaSair, the new extra starts
                                ' at dtHoraParaSair. Its length is then measured from there.
                                If (dtHoraInicioExtra = dtHoraUltimoPontoSaida And blnSaidaPeriodoNormal And dtHoraParaSair > #12:00:00 AM#) And rsProcessamento.Rows(intConta).Item("Tipo") = "H" Then
                                    If arrExtrasDia(indiceExtras, 2) > #12:00:00 AM# And arrExtrasDia(indiceExtras, 2) <= dtHoraParaSair Then
                                        dtHoraInicioExtra = dtHoraParaSair
                                        dtEntradaParaSairAlmoco = LordaVex.FuncoesWeb.SomaHoras(dtHoraAux, dtHoraInicioExtra, -1)
                                    End If
                                End If
                                ' Inserted as kind 2 with the extra's escalão code and the minimum
                                ' chosen above. blnNaoExisteEFaltouHorario is True unless the span
                                ' follows a period exit.
                                InserirArrExtras(arrExtrasDia, intTotaldiaextras, dtHoraInicioExtra, dtHoraAux, dtEntradaParaSairAlmoco, 0, rsProcessamento.Rows(intConta).Item("Funcao"), rsProcessamento.Rows(intConta).Item("Tipo"), indiceExtras, dtTempoParaMarcacao, 2, ArrExtras(1).CodigoExtra, blnNaoExisteEFaltouHorario, False, 0, ArrExtras2, strUnidadeTempo, lngHorario1Horario, dtMinimoAux)
                            End If
                        End If
                    End If
                    ' Subsidy time gets the same sub-turn shift as extras. If the shifted start is
                    ' not before the current row, it falls back to the last exit.
                    If ArrExtras(1).SubsidioActivo = 1 Then
                        If strNumerosEscaloes <> "" And InStr("," & strNumerosEscaloes & ",", "," & ArrExtras(1).CodigoSubsidio & ",") <> 0 And TimeSerial(Hour(dtHoraUltimoPontoSaida), Minute(dtHoraUltimoPontoSaida), 0) >= #12:00:00 PM# Then
                            If TimeSerial(Hour(dtHoraUltimoPontoSaida), Minute(dtHoraUltimoPontoSaida), 0) < LordaVex.FuncoesWeb.SomaHoras(dtHoraUltimoPontoSaida, dtHoraInicioSubTurno, 1) Then
                                If TimeSerial(Hour(dtHoraUltimoPontoSaida), Minute(dtHoraUltimoPontoSaida), 0) < dtHoraInicioSubTurno Then
                                    dtHoraInicioExtra = LordaVex.FuncoesWeb.SomaHoras(dtHoraUltimoPontoSaida, dtHoraInicioSubTurno, 1)
                                    If dtHoraInicioExtra < dtHoraAux Then
                                        dtEntradaParaSairAlmoco = LordaVex.FuncoesWeb.SomaHoras(dtHoraAux, dtHoraInicioExtra, -1)
                                    Else
                                        dtHoraInicioExtra = dtHoraUltimoPontoSaida
                                    End If
                                End If
                            End If
                        End If
                        ' Nothing is inserted when the subsidy's escalão is in the SubTurno list,
                        ' the start is at or after 12:00 and HoraInicioSubTurno is later than the
                        ' start's time of day. Otherwise the subsidy span is inserted.
                        If strNumerosEscaloes <> "" And InStr("," & strNumerosEscaloes & ",", "," & ArrExtras(1).CodigoSubsidio & ",") <> 0 And TimeSerial(Hour(dtHoraInicioExtra), Minute(dtHoraInicioExtra), 0) >= #12:00:00 PM# And dtHoraInicioSubTurno > TimeSerial(Hour(dtHoraInicioExtra), Minute(dtHoraInicioExtra), 0) Then
                        Else
                            blnNaoExisteEFaltouHorario = Not blnSaidaPeriodoNormal
                            If (dtHoraInicioExtra = dtHoraUltimoPontoSaida And blnSaidaPeriodoNormal And dtHoraParaSair > #12:00:00 AM#) And rsProcessamento.Rows(intConta).Item("Tipo") = "H" Then
                                If arrExtrasDia(indiceExtras, 2) > #12:00:00 AM# And arrExtrasDia(indiceExtras, 2) <= dtHoraParaSair Then
                                    dtHoraInicioExtra = dtHoraParaSair
                                    dtEntradaParaSairAlmoco = LordaVex.FuncoesWeb.SomaHoras(dtHoraAux, dtHoraInicioExtra, -1)
                                End If
                            End If
                            ' Inserted as kind 3 with the configured minimum for extras. The same
                            ' span is inserted again under CodigoSubsidio2 when a second subsidy
                            ' is open.
                            InserirArrExtras(arrExtrasDia, intTotaldiaextras, dtHoraInicioExtra, dtHoraAux, dtEntradaParaSairAlmoco, 0, rsProcessamento.Rows(intConta).Item("Funcao"), rsProcessamento.Rows(intConta).Item("Tipo"), indiceExtras, dtLimiteInferiorTempoExtra, 3, ArrExtras(1).CodigoSubsidio, True, False, 0, ArrExtras2, strUnidadeTempo, lngHorario1Horario, dtMinimoAux)
                            If ArrExtras(1).CodigoSubsidio2 <> 0 Then
                                InserirArrExtras(arrExtrasDia, intTotaldiaextras, dtHoraInicioExtra, dtHoraAux, dtEntradaParaSairAlmoco, 0, rsProcessamento.Rows(intConta).Item("Funcao"), rsProcessamento.Rows(intConta).Item("Tipo"), indiceExtras, dtLimiteInferiorTempoExtra, 3, ArrExtras(1).CodigoSubsidio2, True, False, 0, ArrExtras2, strUnidadeTempo, lngHorario1Horario, dtMinimoAux)
                            End If
                        End If
                    End If 'condição do if extra/subsidios
                End If
                ' Cleared so the later break rules start without a leftover span.
                dtEntradaParaSairAlmoco = Nothing
            End If

            ' A typed period start either opens the extra or, with an extra already active,
            ' becomes a subsidy. With extra 3 active, TipoHoras 5 becomes CodigoSubsidio.
            ' TipoHoras 7 then becomes CodigoSubsidio2, and a repeated 5 stays in CodigoSubsidio.
            If rsProcessamento.Rows(intConta).Item("TipoHoras") > 0 And rsProcessamento.Rows(intConta).Item("EntSaida") = 1 Then
                If ArrExtras(1).ExtraActivo = 1 Then
                    If ArrExtras(1).CodigoSubsidio <> 0 And ArrExtras(1).CodigoSubsidio <> rsProcessamento.Rows(intConta).Item("TipoHoras") Then
                        ArrExtras(1).CodigoSubsidio2 = rsProcessamento.Rows(intConta).Item("TipoHoras")
                    Else
                        ArrExtras(1).CodigoSubsidio = rsProcessamento.Rows(intConta).Item("TipoHoras")
                    End If
                    ' With UnidadeTempo "2" the subsidy's active flag is left as it was.
                    If strUnidadeTempo <> "2" Then ArrExtras(1).SubsidioActivo = rsProcessamento.Rows(intConta).Item("EntSaida")
                    ArrExtras(1).Descanso = rsProcessamento.Rows(intConta).Item("Descanso")
                    If Not IsDBNull(rsProcessamento.Rows(intConta).Item("MaximoHoras")) Then
                        ArrExtras(1).dtMaximoHoras = Format(rsProcessamento.Rows(intConta).Item("MaximoHoras"), "HH:mm")
                    End If
                Else
                    ArrExtras(1).CodigoExtra = rsProcessamento.Rows(intConta).Item("TipoHoras")
                    ArrExtras(1).ExtraActivo = rsProcessamento.Rows(intConta).Item("EntSaida")
                    ' The previous rest flag is saved before it is overwritten. A later span after
                    ' a punch in a rest period still starts from dtHoraParaSair.
                    intDescansoAnterior = ArrExtras(1).Descanso
                    ArrExtras(1).Descanso = rsProcessamento.Rows(intConta).Item("Descanso")
                    If Not IsDBNull(rsProcessamento.Rows(intConta).Item("MaximoHoras")) Then
                        ArrExtras(1).dtMaximoHoras = Format(rsProcessamento.Rows(intConta).Item("MaximoHoras"), "HH:mm")
                    End If
                End If
            End If

            ' Non-rest schedule starts and rest-period ends may open the schedule window. Only
            ' rows of TipoHoras 0 or below take part.
            If ((rsProcessamento.Rows(intConta).Item("Tipo") = "H" And Not rsProcessamento.Rows(intConta).Item("Descanso") And rsProcessamento.Rows(intConta).Item("EntSaida") = 1) Or (rsProcessamento.Rows(intConta).Item("Tipo") = "H" And rsProcessamento.Rows(intConta).Item("Descanso") And rsProcessamento.Rows(intConta).Item("EntSaida") = 0)) And rsProcessamento.Rows(intConta).Item("TipoHoras") <= 0 Then
                ' Only TipoHorario 3 with flexibility sets a limit: a start at 08:00 with 01:00
                ' gives dtFimHorarioAux 09:00. The week's hours are kept for the flush.
                If rsProcessamento.Rows(intConta).Item("TipoHorario") = 3 And rsProcessamento.Rows(intConta).Item("Flexibilidade") > #12:00:00 AM# Then
                    dtFlexibilidade = Format(rsProcessamento.Rows(intConta).Item("Flexibilidade"), "HH:mm")
                    dblHorasSemanais = rsProcessamento.Rows(intConta).Item("HorasSemanais")
                    dtFimHorarioAux = LordaVex.FuncoesWeb.SomaHoras(dtHoraAux, dtFlexibilidade, 1)
                End If
                ' The window opens, except under TipoHorario 4, when no end is known yet, this row
                ' is before the known end, or a new start follows an earlier end.
                blnExisteEntSaida = rsProcessamento.Rows(intConta).Item("TipoHorario") <> 4 And (dtDataHoraFimHorario = #12:00:00 AM# Or rsProcessamento.Rows(intConta).Item("Hora") < dtDataHoraFimHorario Or dtDataHoraInicioHorario > dtDataHoraFimHorario)
                If Not blnExisteEntSaida Then
                    ' Second chance: an end with a nonzero hour that equals the start also opens
                    ' the window.
                    blnExisteEntSaida = rsProcessamento.Rows(intConta).Item("TipoHorario") <> 4 And Hour(dtDataHoraFimHorario) <> 0 And dtDataHoraInicioHorario = dtDataHoraFimHorario
                End If
                ' Until a normal period has been seen, after any earlier row, only TipoHoras 0
                ' rows can open the window.
                If (strTipoHorarioDiaAnterior = "P" Or strTipoHorarioDiaAnterior = "H") And Not blnTemPeriodoNormal Then
                    blnExisteEntSaida = blnExisteEntSaida And rsProcessamento.Rows(intConta).Item("TipoHoras") = 0
                End If
                ' Latches once any normal period start passes. Several rules below need it before
                ' they insert a falta.
                blnTemPeriodoNormal = blnTemPeriodoNormal Or rsProcessamento.Rows(intConta).Item("TipoHoras") = 0
            Else
                ' A normal schedule end or a rest-period start closes the window, so later gaps no
                ' longer count as faltas.
                If (rsProcessamento.Rows(intConta).Item("Tipo") = "H" And Not rsProcessamento.Rows(intConta).Item("Descanso") And rsProcessamento.Rows(intConta).Item("EntSaida") = 0 And rsProcessamento.Rows(intConta).Item("TipoHoras") = 0) Or (rsProcessamento.Rows(intConta).Item("Tipo") = "H" And rsProcessamento.Rows(intConta).Item("Descanso") And rsProcessamento.Rows(intConta).Item("EntSaida") = 1) Then
                    blnExisteEntSaida = False
                End If
            End If

            If rsProcessamento.Rows(intConta).Item("Tipo") = "P" And rsProcessamento.Rows(intConta).Item("EntSaida") = 1 Then
                ' TemPontoMaior is asked about the employee, day and this time, and its answer is
                ' kept as blnJaExisteSaida. When it is False, this punch becomes UltimoPontoSaida,
                ' the point the break rules compare with.
                blnJaExisteSaida = TemPontoMaior(varNumeroEmpregado, dtDataAux, dtHoraAux)
                If Not blnJaExisteSaida Then
                    UltimoPontoSaida = dtHoraAux
                End If
                ' Not binds tighter than And, and And tighter than Or. This reads (Not
                ' blnJaExisteSaida And NumPicagensDia < 1) Or no window start known yet.
                blnActivo = Not blnJaExisteSaida And NumPicagensDia < 1 Or dtDataHoraInicioHorario = #12:00:00 AM#
                dtDataHoraInicioHorarioAnterior = dtHoraAux
                NumPicagensDia = NumPicagensDia + 1
            Else
                ' An exit punch closes the pair opened by the last entry punch. With TipoHorario
                ' 4, the pair is clipped to the schedule window. With a window of 08:00–17:00,
                ' punches 07:30–12:00 give 08:00–12:00 (04:00), and punches 13:00–18:00 give
                ' 13:00–17:00 (04:00), and punches 07:30–18:00 give the whole window. In any other
                ' case the duration stays zero, but the pair is still inserted.
                If rsProcessamento.Rows(intConta).Item("Tipo") = "P" And rsProcessamento.Rows(intConta).Item("EntSaida") = 0 Then
                    blnActivo = False
                    blnJaExisteSaida = False
                    dtIniAux = dtDataHoraInicioHorarioAnterior
                    dtFimAux = dtHoraAux
                    If intTipoHorarioActual = 4 Then
                        dtDuracaoEfectivo = Nothing
                        If dtDataHoraInicioHorarioAnterior >= dtDataHoraInicioHorario And (dtHoraAux <= dtDataHoraFimHorario Or dtDataHoraFimHorario = #12:00:00 AM#) Or dtDataHoraInicioHorario = dtDataHoraFimHorario Then
                            dtDuracaoEfectivo = LordaVex.FuncoesWeb.DateTimeDif(dtDataHoraInicioHorarioAnterior, dtHoraAux)
                        Else
                            If dtHoraAux > dtDataHoraInicioHorario And (dtHoraAux <= dtDataHoraFimHorario Or dtDataHoraFimHorario = #12:00:00 AM#) Then
                                dtDuracaoEfectivo = LordaVex.FuncoesWeb.DateTimeDif(dtDataHoraInicioHorario, dtHoraAux)
                                dtIniAux = dtDataHoraInicioHorario
                            Else
                                If dtDataHoraInicioHorarioAnterior > dtDataHoraInicioHorario And dtDataHoraInicioHorarioAnterior < dtDataHoraFimHorario And dtHoraAux > dtDataHoraFimHorario Then
                                    dtDuracaoEfectivo = LordaVex.FuncoesWeb.DateTimeDif(dtDataHoraInicioHorarioAnterior, dtDataHoraFimHorario)
                                    dtFimAux = dtDataHoraFimHorario
                                ElseIf dtDataHoraInicioHorarioAnterior <= dtDataHoraInicioHorario And dtHoraAux > dtDataHoraFimHorario And dtDataHoraFimHorario > #12:00:00 AM# Then
                                    dtDuracaoEfectivo = LordaVex.FuncoesWeb.DateTimeDif(dtDataHoraInicioHorario, dtDataHoraFimHorario)
                                    dtIniAux = dtDataHoraInicioHorario
                                    dtFimAux = dtDataHoraFimHorario
                                End If
                            End If
                        End If
                    Else
                        ' Types other than 4 keep the whole pair unclipped: punches at 07:30 and
                        ' 18:00 give 10:30.
                        dtDuracaoEfectivo = LordaVex.FuncoesWeb.DateTimeDif(dtDataHoraInicioHorarioAnterior, dtHoraAux)
                    End If
                    InserirArrDiaEfectivo(arrEfectivo, dtIniAux, dtFimAux, dtDuracaoEfectivo, rsProcessamento.Rows(intConta).Item("Funcao"), rsProcessamento.Rows(intConta).Item("Tipo"), indiceEfectivo, #12:00:00 AM#)
                    If strUnidadeTempo = "2" Then
                        intTotaldiaEfectivo(indiceEfectivo, 8) = 2
                    End If
                    ' Counts both entry and exit punches. An even count means no pair is open,
                    ' which the extras test above uses.
                    NumPicagensDia = NumPicagensDia + 1
                End If
            End If

            ' Typed schedule rows switch the matching extra or subsidy on at their start (EntSaida
            ' 1) and off at their end (EntSaida 0). A code that matches neither is ignored.
            If rsProcessamento.Rows(intConta).Item("Tipo") = "H" And rsProcessamento.Rows(intConta).Item("TipoHoras") >= 1 Then
                If ArrExtras(1).CodigoExtra = rsProcessamento.Rows(intConta).Item("TipoHoras") Then
                    ArrExtras(1).ExtraActivo = rsProcessamento.Rows(intConta).Item("EntSaida")
                    ArrExtras(1).Descanso = rsProcessamento.Rows(intConta).Item("Descanso")
                Else
                    If ArrExtras(1).CodigoSubsidio = rsProcessamento.Rows(intConta).Item("TipoHoras") Then
                        ArrExtras(1).SubsidioActivo = rsProcessamento.Rows(intConta).Item("EntSaida")
                        ArrExtras(1).Descanso = rsProcessamento.Rows(intConta).Item("Descanso")
                    End If
                End If
            End If

            ' Marks time left open during an extra: an entry punch, or a pending later punch,
            ' while the extra is active. The closing step at the top of the next rows needs this
            ' flag.
            If ArrExtras(1).ExtraActivo = 1 And ((rsProcessamento.Rows(intConta).Item("Tipo") = "P" And rsProcessamento.Rows(intConta).Item("EntSaida") = 1) Or blnJaExisteSaida) Then
                blnJornadaAnteriorSemSaida = True
            Else
                If ArrExtras(1).ExtraActivo = 1 And (rsProcessamento.Rows(intConta).Item("Tipo") = "P" And rsProcessamento.Rows(intConta).Item("EntSaida") = 0) Then
                    ' An exit punch ends the open state, unless it follows a period exit and
                    ' TemPontoMaior reports a later punch.
                    If Not (blnSaidaPeriodoNormal And TemPontoMaior(varNumeroEmpregado, dtDataAux, dtHoraAux)) Then
                        blnJornadaAnteriorSemSaida = False
                    End If
                Else
                    ' A rest-type typed schedule row during an extra also leaves time open, so the
                    ' rest span is closed on a later row.
                    If ArrExtras(1).ExtraActivo = 1 And (rsProcessamento.Rows(intConta).Item("Tipo") = "H" And rsProcessamento.Rows(intConta).Item("Descanso") = -1 And rsProcessamento.Rows(intConta).Item("TipoHoras") > 0) Then
                        blnJornadaAnteriorSemSaida = True
                    End If
                End If
            End If

            'FICHAR HORA LANCHE
            If rsProcessamento.Rows(intConta).Item("Tipo") = "H" And rsProcessamento.Rows(intConta).Item("Descanso") = -1 Then
                If Not blnExisteSaidaNormal Then
                    ' Latches a normal exit once a break-type start row (EntSaida 1, TipoHoras -1)
                    ' is met. It stays set until a normal schedule end clears it.
                    blnExisteSaidaNormal = rsProcessamento.Rows(intConta).Item("EntSaida") = 1 And rsProcessamento.Rows(intConta).Item("TipoHoras") = -1
                End If
                ' The allowed break length for this break row. The break rules compare break
                ' lengths with it as HH:mm.
                arrTempoAlmoco(0, 8) = CDate(Format(dtEscalaoMaximo, "HH:mm"))
                ' A closed break (no open punch pair) that ran longer than the allowed length
                ' produces faltas for the excess. Which shape they take depends on the cases that
                ' follow.
                If Not blnActivo And (blnExisteSaidaNormal Or blnSaidaPeriodoNormal) And CDate(Format(dtEscalaoMaximo, "HH:mm")) > #12:00:00 AM# And arrTempoAlmoco(0, 1) > CDate(Format(dtEscalaoMaximo, "HH:mm")) Then
                    ' Paid-break case: a normal row after a period exit whose previous row was
                    ' normal, either a start row or one reached after the break ended. It is
                    ' subject to the LancheSoComFuncao rule.
                    If rsProcessamento.Rows(intConta).Item("TipoHoras") = 0 And FaltaPausaPaga <> 0 And blnSaidaPeriodoNormal And intTipoHorarioDiaAnterior = 0 And (intControlaInicioSubTurnoAnterior = 1 Or LordaVex.FuncoesWeb.SomaHoras(arrTempoAlmoco(0, 0), arrTempoAlmoco(0, 1), 1) < rsProcessamento.Rows(intConta).Item("Hora")) Then
                        If LancheSoComFuncao And (intFuncao = intFuncaoLanche Or intFuncaoAux = intFuncaoLanche) Or Not LancheSoComFuncao Then
                            TipoCodigoFalta = 6
                            ' The paid part runs from the break start for the allowed length,
                            ' under code 6 and with the function saved for the break. Later
                            ' inserts for this row then use code 7 if FaltaPausaNaoPaga exists,
                            ' otherwise 0.
                            InserirArrFaltas(arrFaltas, arrTempoAlmoco(0, 0), LordaVex.FuncoesWeb.SomaHoras(arrTempoAlmoco(0, 0), CDate(Format(dtEscalaoMaximo, "HH:mm")), 1), dtEscalaoMaximo, intArrTempoAlmoco(0, 6), rsProcessamento.Rows(intConta).Item("Funcao"), rsProcessamento.Rows(intConta).Item("Tipo"), indiceFaltas, dtTemp, 1, TipoCodigoFalta, True, False, rsProcessamento.Rows(intConta).Item("CodigoFalta"), strUnidadeTempo, lngHorario1Horario, dtMinimoAux)
                            If FaltaPausaNaoPaga <> 0 Then
                                TipoCodigoFalta = 7
                            Else
                                TipoCodigoFalta = 0
                            End If
                        End If
                    End If
                    ' If the break began after UltimoPontoSaida, only the excess is a falta. A
                    ' break at 12:00 lasting 01:30 with a 01:00 maximum gives 13:00–13:30, 00:30.
                    If rsProcessamento.Rows(intConta).Item("TipoHoras") = 0 And UltimoPontoSaida <> #12:00:00 AM# And arrTempoAlmoco(0, 0) > UltimoPontoSaida Then
                        InserirArrFaltas(arrFaltas, DateAdd(DateInterval.Minute, Minute(dtEscalaoMaximo), DateAdd(DateInterval.Hour, Hour(dtEscalaoMaximo), arrTempoAlmoco(0, 0))), LordaVex.FuncoesWeb.SomaHoras(arrTempoAlmoco(0, 0), arrTempoAlmoco(0, 1), 1), LordaVex.FuncoesWeb.DateTimeDif(CDate(Format(dtEscalaoMaximo, "HH:mm")), arrTempoAlmoco(0, 1)), intFuncao, rsProcessamento.Rows(intConta).Item("Funcao"), rsProcessamento.Rows(intConta).Item("Tipo"), indiceFaltas, dtTemp, 1, TipoCodigoFalta, True, False, intCodigoFaltaHorario, strUnidadeTempo, lngHorario1Horario, dtMinimoAux)
                    Else
                        ' Excess of the first break plus the whole second break as one falta.
                        ' Break 12:00 for 01:30, maximum 01:00 and a second break of 00:15 give a
                        ' start at 13:00, an end at 13:45 and 00:45.
                        If rsProcessamento.Rows(intConta).Item("TipoHoras") = 0 And FaltaPausaPaga <> 0 And blnSaidaPeriodoNormal And intTipoHorarioDiaAnterior = 0 And (intControlaInicioSubTurnoAnterior = 1 Or LordaVex.FuncoesWeb.SomaHoras(arrTempoAlmoco(0, 0), arrTempoAlmoco(0, 1), 1) < rsProcessamento.Rows(intConta).Item("Hora")) And (LancheSoComFuncao And (intFuncao = intFuncaoLanche Or intFuncaoAux = intFuncaoLanche) Or Not LancheSoComFuncao) Then
                            InserirArrFaltas(arrFaltas, DateAdd(DateInterval.Minute, Minute(dtEscalaoMaximo), DateAdd(DateInterval.Hour, Hour(dtEscalaoMaximo), arrTempoAlmoco(0, 0))), LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(arrTempoAlmoco(0, 0), CDate(Format(dtEscalaoMaximo, "HH:mm")), 1), LordaVex.FuncoesWeb.DateTimeDif(CDate(Format(dtEscalaoMaximo, "HH:mm")), arrTempoAlmoco(0, 1)), 1), arrTempoAlmoco(0, 4), 1), LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.DateTimeDif(CDate(Format(dtEscalaoMaximo, "HH:mm")), arrTempoAlmoco(0, 1)), arrTempoAlmoco(0, 4), 1), intArrTempoAlmoco(0, 6), rsProcessamento.Rows(intConta).Item("Funcao"), rsProcessamento.Rows(intConta).Item("Tipo"), indiceFaltas, dtTemp, 1, TipoCodigoFalta, True, False, intCodigoFaltaHorario, strUnidadeTempo, lngHorario1Horario, dtMinimoAux)
                        Else
                            If rsProcessamento.Rows(intConta).Item("TipoHoras") = 0 Then
                                ' Start is the first break's start plus the maximum kept in (0,8).
                                ' The length is the first break's excess only, while the end still
                                ' includes the second break. The same figures give 13:00, 00:30,
                                ' end 13:45.
                                dtInicioFaltaPausa = LordaVex.FuncoesWeb.SomaHoras(arrTempoAlmoco(0, 0), arrTempoAlmoco(0, 8), 1)
                                dtDuracaoFaltaPausa = LordaVex.FuncoesWeb.SomaHoras(arrTempoAlmoco(0, 1), arrTempoAlmoco(0, 8), -1)
                                InserirArrFaltas(arrFaltas, dtInicioFaltaPausa, LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(arrTempoAlmoco(0, 0), CDate(Format(dtEscalaoMaximo, "HH:mm")), 1), LordaVex.FuncoesWeb.DateTimeDif(CDate(Format(dtEscalaoMaximo, "HH:mm")), arrTempoAlmoco(0, 1)), 1), arrTempoAlmoco(0, 4), 1), dtDuracaoFaltaPausa, intArrTempoAlmoco(0, 6), rsProcessamento.Rows(intConta).Item("Funcao"), rsProcessamento.Rows(intConta).Item("Tipo"), indiceFaltas, dtTemp, 1, TipoCodigoFalta, True, False, 0, strUnidadeTempo, lngHorario1Horario, dtMinimoAux)
                            Else
                                ' Typed break rows use the same start, end and length as the paid
                                ' case, with the current function instead of the saved one.
                                If intTipoHorarioActual = 1 Then
                                    InserirArrFaltas(arrFaltas, DateAdd(DateInterval.Minute, Minute(dtEscalaoMaximo), DateAdd(DateInterval.Hour, Hour(dtEscalaoMaximo), arrTempoAlmoco(0, 0))), LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(arrTempoAlmoco(0, 0), CDate(Format(dtEscalaoMaximo, "HH:mm")), 1), LordaVex.FuncoesWeb.DateTimeDif(CDate(Format(dtEscalaoMaximo, "HH:mm")), arrTempoAlmoco(0, 1)), 1), arrTempoAlmoco(0, 4), 1), LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.DateTimeDif(CDate(Format(dtEscalaoMaximo, "HH:mm")), arrTempoAlmoco(0, 1)), arrTempoAlmoco(0, 4), 1), intFuncao, rsProcessamento.Rows(intConta).Item("Funcao"), rsProcessamento.Rows(intConta).Item("Tipo"), indiceFaltas, dtTemp, 1, TipoCodigoFalta, True, False, 0, strUnidadeTempo, lngHorario1Horario, dtMinimoAux)
                                Else
                                    InserirArrFaltas(arrFaltas, DateAdd(DateInterval.Minute, Minute(dtEscalaoMaximo), DateAdd(DateInterval.Hour, Hour(dtEscalaoMaximo), arrTempoAlmoco(0, 0))), LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(arrTempoAlmoco(0, 0), CDate(Format(dtEscalaoMaximo, "HH:mm")), 1), LordaVex.FuncoesWeb.DateTimeDif(CDate(Format(dtEscalaoMaximo, "HH:mm")), arrTempoAlmoco(0, 1)), 1), arrTempoAlmoco(0, 4), 1), LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.DateTimeDif(CDate(Format(dtEscalaoMaximo, "HH:mm")), arrTempoAlmoco(0, 1)), arrTempoAlmoco(0, 4), 1), intFuncao, rsProcessamento.Rows(intConta).Item("Funcao"), rsProcessamento.Rows(intConta).Item("Tipo"), indiceFaltas, dtTemp, 1, TipoCodigoFalta, True, False, 0, strUnidadeTempo, lngHorario1Horario, dtMinimoAux)
                                End If
                            End If
                        End If
                    End If
                Else
                    ' Two breaks together exceed the maximum. The HH:mm text compare works because
                    ' both sides are zero-padded: "01:20" > "01:00". With 00:40 at 10:00 and 00:40
                    ' at 15:00 and a 01:00 maximum, the falta starts where the maximum ran out
                    ' (15:20) and lasts 00:20, ending with the second break.
                    If arrTempoAlmoco(0, 4) > #12:00:00 AM# And (rsProcessamento.Rows(intConta).Item("TipoHoras") = -1 Or rsProcessamento.Rows(intConta).Item("TipoHoras") = 0) And CDate(Format(dtEscalaoMaximo, "HH:mm")) > #12:00:00 AM# And Format(LordaVex.FuncoesWeb.SomaHoras(arrTempoAlmoco(0, 1), arrTempoAlmoco(0, 4), 1), "HH:mm") > Format(dtEscalaoMaximo, "HH:mm") Then
                        dtInicioFaltaAlmoco = LordaVex.FuncoesWeb.SomaHoras(arrTempoAlmoco(0, 3), LordaVex.FuncoesWeb.DateTimeDif(arrTempoAlmoco(0, 1), CDate(Format(dtEscalaoMaximo, "HH:mm"))), 1)
                        dtFimFaltaAlmoco = LordaVex.FuncoesWeb.SomaHoras(arrTempoAlmoco(0, 3), arrTempoAlmoco(0, 4), 1)
                        dtDuracaoFaltaAlmoco = LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.DateTimeDif(CDate(Format(dtEscalaoMaximo, "HH:mm")), arrTempoAlmoco(0, 4)), arrTempoAlmoco(0, 1), 1)
                        InserirArrFaltas(arrFaltas, dtInicioFaltaAlmoco, dtFimFaltaAlmoco, dtDuracaoFaltaAlmoco, intFuncao, rsProcessamento.Rows(intConta).Item("Funcao"), rsProcessamento.Rows(intConta).Item("Tipo"), indiceFaltas, dtTemp, 1, 0, True, False, 0, strUnidadeTempo, lngHorario1Horario, dtMinimoAux)
                        ' A further break stored in row 1 is added whole as its own falta.
                        If arrTempoAlmoco(1, 1) <> #12:00:00 AM# Then
                            InserirArrFaltas(arrFaltas, arrTempoAlmoco(1, 0), LordaVex.FuncoesWeb.SomaHoras(arrTempoAlmoco(1, 0), arrTempoAlmoco(1, 1), 1), arrTempoAlmoco(1, 1), intFuncao, rsProcessamento.Rows(intConta).Item("Funcao"), rsProcessamento.Rows(intConta).Item("Tipo"), indiceFaltas, dtTemp, 1, 0, True, False, 0, strUnidadeTempo, lngHorario1Horario, dtMinimoAux)
                        End If
                    Else
                        ' With a later punch pending, the excess of the first break becomes a
                        ' falta from the break's start, unless temFalta finds it justified. A
                        ' 01:20 break at 12:00 with a 01:00 maximum gives 12:00–12:20.
                        If CDate(Format(dtEscalaoMaximo, "HH:mm")) > #12:00:00 AM# And Format(LordaVex.FuncoesWeb.SomaHoras(arrTempoAlmoco(0, 1), arrTempoAlmoco(0, 4), 1), "HH:mm") > Format(dtEscalaoMaximo, "HH:mm") And rsProcessamento.Rows(intConta).Item("TipoHoras") = -1 And blnJaExisteSaida And Not blnActivo And arrFaltas(indiceFaltas, 2) <> dtHoraAux And rsProcessamento.Rows(intConta).Item("TipoHorario") < 3 And blnTemPeriodoNormal Then
                            If Not LordaVex.FuncoesWeb.temFalta(varNumeroEmpregado, arrTempoAlmoco(0, 0), LordaVex.FuncoesWeb.SomaHoras(arrTempoAlmoco(0, 1), CDate(Format(dtEscalaoMaximo, "HH:mm")), -1), blntemFaltaJustificada, strUnidadeTempo) Then
                                InserirArrFaltas(arrFaltas, arrTempoAlmoco(0, 0), LordaVex.FuncoesWeb.SomaHoras(arrTempoAlmoco(0, 0), LordaVex.FuncoesWeb.DateTimeDif(CDate(Format(dtEscalaoMaximo, "HH:mm")), arrTempoAlmoco(0, 1)), 1), LordaVex.FuncoesWeb.DateTimeDif(CDate(Format(dtEscalaoMaximo, "HH:mm")), arrTempoAlmoco(0, 1)), intFuncao, rsProcessamento.Rows(intConta).Item("Funcao"), rsProcessamento.Rows(intConta).Item("Tipo"), indiceFaltas, dtTemp, 1, 0, True, False, 0, strUnidadeTempo, lngHorario1Horario, dtMinimoAux)
                            Else
                                If blntemFaltaJustificada Then
                                    ' Justified excess is recorded in column 7 of the current slot
                                    ' instead of as a falta.
                                    arrFaltas(indiceFaltas, 7) = LordaVex.FuncoesWeb.SomaHoras(arrTempoAlmoco(0, 1), CDate(Format(dtEscalaoMaximo, "HH:mm")), -1)
                                End If
                            End If
                        Else
                            ' With no later punch pending, the excess of both breaks ends at this
                            ' row. 00:50 plus 00:30 with a 01:00 maximum, at a row time of 14:00,
                            ' gives 13:40–14:00.
                            If CDate(Format(dtEscalaoMaximo, "HH:mm")) > #12:00:00 AM# And Format(LordaVex.FuncoesWeb.SomaDataHora(arrTempoAlmoco(0, 1), arrTempoAlmoco(0, 4), 1), "HH:mm") > Format(dtEscalaoMaximo, "HH:mm") And rsProcessamento.Rows(intConta).Item("TipoHoras") = -1 And Not blnJaExisteSaida And Not blnActivo And arrFaltas(indiceFaltas, 2) <> dtHoraAux And rsProcessamento.Rows(intConta).Item("TipoHorario") < 3 And blnTemPeriodoNormal Then
                                If dtHoraUltimoPontoSaida = dtHoraAux Then
                                    ' If the last exit is this row's own time, it is set back to
                                    ' the earlier exit. At the end of the row, dtHoraParaSair then
                                    ' keeps that earlier time.
                                    dtHoraUltimoPontoSaida = dtHoraParaSair
                                End If
                                dtEntradaParaSairAlmoco = CDate(Format(LordaVex.FuncoesWeb.SomaDataHora(LordaVex.FuncoesWeb.SomaDataHora(arrTempoAlmoco(0, 1), arrTempoAlmoco(0, 4), 1), CDate(Format(dtEscalaoMaximo, "HH:mm")), -1), "HH:mm"))
                                InserirArrFaltas(arrFaltas, LordaVex.FuncoesWeb.SomaHoras(dtHoraAux, dtEntradaParaSairAlmoco, -1), dtHoraAux, dtEntradaParaSairAlmoco, intFuncao, rsProcessamento.Rows(intConta).Item("Funcao"), rsProcessamento.Rows(intConta).Item("Tipo"), indiceFaltas, dtTemp, 1, 0, True, False, 0, strUnidadeTempo, lngHorario1Horario, dtMinimoAux)
                            Else
                                If Not blnExisteSaidaNormal And rsProcessamento.Rows(intConta).Item("TipoHoras") = -1 And Not blnJaExisteSaida And Not blnActivo And arrFaltas(indiceFaltas, 2) <> dtHoraAux And rsProcessamento.Rows(intConta).Item("TipoHorario") < 3 Then
                                    ' Without a normal exit, the span from the last exit is a
                                    ' falta, minus the part of MinimoHoras not used by the first
                                    ' break. Last exit 12:00, row 14:00, MinimoHoras 01:00 and a
                                    ' first break of 00:30 give 01:30.
                                    InserirArrFaltas(arrFaltas, dtHoraUltimoPontoSaida, dtHoraAux, LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(dtHoraAux, dtHoraUltimoPontoSaida, -1), LordaVex.FuncoesWeb.SomaHoras(CDate(rsProcessamento.Rows(intConta).Item("MinimoHoras")), arrTempoAlmoco(0, 1), -1), -1), intFuncao, rsProcessamento.Rows(intConta).Item("Funcao"), rsProcessamento.Rows(intConta).Item("Tipo"), indiceFaltas, dtTemp, 1, 0, True, False, 0, strUnidadeTempo, lngHorario1Horario, dtMinimoAux)
                                Else
                                    ' Paid-break case for normal rows with a later punch pending.
                                    ' temFalta is checked at the break start with zero length.
                                    If (FaltaPausaPaga <> 0 And arrTempoAlmoco(0, 1) <> #12:00:00 AM# And blnJaExisteSaida) And rsProcessamento.Rows(intConta).Item("TipoHoras") = 0 And Not LordaVex.FuncoesWeb.temFalta(varNumeroEmpregado, arrTempoAlmoco(0, 0), #12:00:00 AM#, blntemFaltaJustificada, strUnidadeTempo) Then
                                        dtInicioPausa = arrTempoAlmoco(0, 0)
                                        dtDuracaoPausa = arrTempoAlmoco(0, 1)
                                        If blnSaidaPeriodoNormal And (LancheSoComFuncao And (intFuncao = intFuncaoLanche Or intFuncaoAux = intFuncaoLanche) Or Not LancheSoComFuncao) Then
                                            TipoCodigoFalta = 6
                                            ' A break longer than the maximum is split. 01:20 from
                                            ' 12:00 with a 01:00 maximum gives a paid part
                                            ' 12:00–13:00 under code 6, then a remainder from
                                            ' 13:00 of 00:20 under code 7 or 0.
                                            If dtDuracaoPausa > CDate(Format(dtEscalaoMaximo, "HH:mm")) Then
                                                InserirArrFaltas(arrFaltas, arrTempoAlmoco(0, 0), LordaVex.FuncoesWeb.SomaHoras(arrTempoAlmoco(0, 0), CDate(Format(dtEscalaoMaximo, "HH:mm")), 1), dtEscalaoMaximo, intArrTempoAlmoco(0, 6), rsProcessamento.Rows(intConta).Item("Funcao"), rsProcessamento.Rows(intConta).Item("Tipo"), indiceFaltas, dtTemp, 1, TipoCodigoFalta, True, False, intCodigoFaltaHorario, strUnidadeTempo, lngHorario1Horario, dtMinimoAux)
                                                dtInicioPausa = LordaVex.FuncoesWeb.SomaHoras(arrTempoAlmoco(0, 0), CDate(Format(dtEscalaoMaximo, "HH:mm")), 1)
                                                dtDuracaoPausa = LordaVex.FuncoesWeb.SomaHoras(dtDuracaoPausa, CDate(Format(dtEscalaoMaximo, "HH:mm")), -1)
                                                If FaltaPausaNaoPaga <> 0 Then
                                                    TipoCodigoFalta = 7
                                                Else
                                                    TipoCodigoFalta = 0
                                                End If
                                            End If
                                        End If
                                        ' Inserts the whole break, or the remainder after a split,
                                        ' ending at the last exit. At this point
                                        ' dtHoraUltimoPontoSaida is still the previous row's time.
                                        InserirArrFaltas(arrFaltas, dtInicioPausa, dtHoraUltimoPontoSaida, dtDuracaoPausa, IIf(intFuncao = 0, intFuncaoAux, intFuncao), rsProcessamento.Rows(intConta).Item("Funcao"), rsProcessamento.Rows(intConta).Item("Tipo"), indiceFaltas, dtTemp, 1, TipoCodigoFalta, True, False, 0, strUnidadeTempo, lngHorario1Horario, dtMinimoAux)
                                    Else
                                        If blnExisteSaidaNormal Then
                                            ' With a normal exit and no paid-break case, the break
                                            ' array is reset so the next break starts from row 0
                                            ' again.
                                            IniArrTempoAlmoco(arrTempoAlmoco, 0, False)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                ' blntemFaltaJustificada may still hold a value from an earlier temFalta call. Any
                ' remaining gap is then written to column 7 of the current slot.
                If blntemFaltaJustificada And dtEntradaParaSairAlmoco <> #12:00:00 AM# Then
                    arrFaltas(indiceFaltas, 7) = dtEntradaParaSairAlmoco
                End If
                ' A break-type row with no normal exit and TipoHorario below 3 stores the break
                ' minimum in (0,2). It also adds an efectivo entry dated to the day, built from
                ' MinimoHoras and a fixed 04:00.
                If Not blnExisteSaidaNormal And rsProcessamento.Rows(intConta).Item("TipoHorario") < 3 And rsProcessamento.Rows(intConta).Item("TipoHoras") = -1 Then
                    arrTempoAlmoco(0, 2) = rsProcessamento.Rows(intConta).Item("MinimoHoras")
                    InserirArrDiaEfectivo(arrEfectivo, dtDataAux, dtDataAux, LordaVex.FuncoesWeb.DateTimeDif(CDate(rsProcessamento.Rows(intConta).Item("MinimoHoras")), #12:00:00 AM#), rsProcessamento.Rows(intConta).Item("Funcao"), rsProcessamento.Rows(intConta).Item("Tipo"), indiceEfectivo, LordaVex.FuncoesWeb.DateTimeDif(TimeSerial(4, 0, 0), #12:00:00 AM#))
                    If strUnidadeTempo = "2" Then
                        intTotaldiaEfectivo(indiceEfectivo, 8) = 2
                    End If
                End If
                ' A normal break start with a later punch pending sets the period-exit state.
                ' Several break and extras rules on the following rows read it.
                blnSaidaPeriodoNormal = rsProcessamento.Rows(intConta).Item("EntSaida") = 1 And rsProcessamento.Rows(intConta).Item("TipoHoras") = 0 And blnJaExisteSaida
                blnEntradaNormalAnterior = blnEntradaNormal
                blnEntradaNormal = rsProcessamento.Rows(intConta).Item("EntSaida") = 1 And rsProcessamento.Rows(intConta).Item("TipoHoras") = 0
            End If

            ' Punch rows carry the base-time literal, which formats to 00:00. The nonzero check
            ' therefore keeps the last real MinimoHoras of a schedule row in dtMinimoAux.
            If rsProcessamento.Rows(intConta).Item("TipoHoras") = 0 And Not IsDBNull(rsProcessamento.Rows(intConta).Item("MinimoHoras")) Then
                If CDate(Format(rsProcessamento.Rows(intConta).Item("MinimoHoras"), "HH:mm")) <> #12:00:00 AM# Then
                    dtMinimoAux = Format(rsProcessamento.Rows(intConta).Item("MinimoHoras"), "HH:mm")
                End If
            End If

            ' Tolerance values come only from normal and break-type schedule rows. A TurnoData
            ' tolerance found for the day overrides the day tolerance when intTemPeriodo is 0.
            If rsProcessamento.Rows(intConta).Item("Tipo") = "H" And (rsProcessamento.Rows(intConta).Item("TipoHoras") = 0 Or rsProcessamento.Rows(intConta).Item("TipoHoras") = -1) Then
                If Not IsDBNull(rsProcessamento.Rows(intConta).Item("Tolerancia")) Then
                    dtTemp = Format(rsProcessamento.Rows(intConta).Item("Tolerancia"), "HH:mm")
                End If
                If Not IsDBNull(rsProcessamento.Rows(intConta).Item("ToleranciaDia")) Then
                    dtToleranciaDia = Format(rsProcessamento.Rows(intConta).Item("ToleranciaDia"), "HH:mm")
                End If
                If strCodigoPeriodo <> "" Then
                    dtTolerancia = CDate(strCodigoPeriodo)
                    If intTemPeriodo = 0 Then dtToleranciaDia = dtTolerancia
                End If
            End If

            ' The two exit times shift together: the old last exit moves to dtHoraParaSair, then
            ' the current time becomes the last exit. Both must run after every use in this
            ' iteration.
            dtHoraParaSair = dtHoraUltimoPontoSaida
            dtHoraUltimoPontoSaida = dtHoraAux

            ' Same :59/:29 bump as for dtHoraAux. Schedule rows were already adjusted, so it only
            ' repeats that rule.
            If (Minute(dtHoraUltimoPontoSaida) = 59 Or Minute(dtHoraUltimoPontoSaida) = 29) And rsProcessamento.Rows(intConta).Item("Tipo") = "H" Then
                dtHoraUltimoPontoSaida = DateAdd(DateInterval.Minute, 1, dtHoraUltimoPontoSaida)
            End If
            ' These three previous-row markers drive the gap, overrun and break tests on the next
            ' row.
            intTipoHorarioDiaAnterior = rsProcessamento.Rows(intConta).Item("TipoHoras")
            strTipoHorarioDiaAnterior = rsProcessamento.Rows(intConta).Item("Tipo")
            intControlaInicioSubTurnoAnterior = rsProcessamento.Rows(intConta).Item("EntSaida")

            ' Zeros and Nulls are skipped, so punch rows, which carry 0 or Null here, leave the
            ' latest schedule values (type, Horario, Horario2, Horario3, escalão) in place for the
            ' flush.
            If rsProcessamento.Rows(intConta).Item("TipoHorario") <> 0 Then
                intTipoHorarioActual = rsProcessamento.Rows(intConta).Item("TipoHorario")
            End If

            If rsProcessamento.Rows(intConta).Item("Horario") <> 0 Then
                lngHorario1Horario = rsProcessamento.Rows(intConta).Item("Horario")
            End If

            If Not IsDBNull(rsProcessamento.Rows(intConta).Item("Horario2")) Then
                If rsProcessamento.Rows(intConta).Item("Horario2") > 0 Then
                    lngHorario2Horario = rsProcessamento.Rows(intConta).Item("Horario2")
                End If
            End If

            If Not IsDBNull(rsProcessamento.Rows(intConta).Item("Horario3")) Then
                If rsProcessamento.Rows(intConta).Item("Horario3") > 0 Then
                    lngHorario3Horario = rsProcessamento.Rows(intConta).Item("Horario3")
                End If
            End If

            If Not IsDBNull(rsProcessamento.Rows(intConta).Item("CodigoExtra")) Then
                If rsProcessamento.Rows(intConta).Item("CodigoExtra") > 0 Then
                    intEscalao = rsProcessamento.Rows(intConta).Item("CodigoExtra")
                End If
            End If

            ' intFuncaoAux keeps the function in force before this row. Gaps with no current
            ' function fall back to it.
            intFuncaoAux = intFuncao
            If Not IsDBNull(rsProcessamento.Rows(intConta).Item("Funcao")) And intFuncao = 0 Then
                If rsProcessamento.Rows(intConta).Item("Funcao") > 0 Then
                    ' A punch's Funcao becomes the active function only when no function is active
                    ' and some falta has that Funcao. The -1 result marks "none found".
                    If LordaVex.FuncoesWeb.LerCampoTabela("Faltas", "CodigoFalta", "Faltas.Funcao = " & rsProcessamento.Rows(intConta).Item("Funcao"), -1) <> -1 Then
                        intFuncao = rsProcessamento.Rows(intConta).Item("Funcao")
                    End If
                End If
            ElseIf rsProcessamento.Rows(intConta).Item("EntSaida") = 1 And rsProcessamento.Rows(intConta).Item("Tipo") = "P" Then
                ' An entry punch that finds a function already active, or a Null Funcao, clears
                ' the function.
                intFuncao = 0
            End If

            ' Rewritten on every row. Punch rows supply 0 and the base-time literal, so after a
            ' punch these read False and 00:00.
            If Not IsDBNull(rsProcessamento.Rows(intConta).Item("AnularTempDuranteRefeicao")) Then
                blnAnularTempoDuranteRefeicao = rsProcessamento.Rows(intConta).Item("AnularTempDuranteRefeicao")
            Else
                blnAnularTempoDuranteRefeicao = False
            End If

            If Not IsDBNull(rsProcessamento.Rows(intConta).Item("ToleranciaAnularTempos")) Then
                dtToleranciaAnularTempos = Format(rsProcessamento.Rows(intConta).Item("ToleranciaAnularTempos"), "HH:mm")
            Else
                dtToleranciaAnularTempos = Nothing
            End If

            ' Only normal schedule rows change the oficina. Punch rows carry an empty string.
            If Not IsDBNull(rsProcessamento.Rows(intConta).Item("OficinaHorario")) And rsProcessamento.Rows(intConta).Item("TipoHoras") = 0 Then
                strOficinaHorario = rsProcessamento.Rows(intConta).Item("OficinaHorario")
            End If

            ' CodigoFalta is non-Null only on schedule rows. It is taken while blnActivo is set
            ' and no function is active.
            If blnActivo And intFuncao = 0 And Not IsDBNull(rsProcessamento.Rows(intConta).Item("CodigoFalta")) Then
                intCodigoFaltaHorario = rsProcessamento.Rows(intConta).Item("CodigoFalta")
            End If

            ' A nonzero HoraInicioSubTurno on a later row replaces the one read at the start of
            ' the day.
            If Not IsDBNull(rsProcessamento.Rows(intConta).Item("HoraInicioSubTurno")) Then
                If rsProcessamento.Rows(intConta).Item("HoraInicioSubTurno") <> #12:00:00 AM# Then
                    dtHoraInicioSubTurno = rsProcessamento.Rows(intConta).Item("HoraInicioSubTurno")
                End If
            End If

            intConta = intConta + 1
        End While

        intNumOnzeVezes = 5

        ' Same tolerance adjustment as at each day change, applied to the last day.
        dtToleranciaDia = LordaVex.FuncoesWeb.SomaHoras(dtToleranciaDia, dtSomaHorasDia, -1)

        ' Flushes the last day. 0 stands in the place of the next row's employee because no row
        ' follows.
        inserirFaltasExtras(0, varNumeroEmpregado, dtDataAux, intTipoHorarioActual, lngHorario1Horario, blnActivo, dtMinimoAux, arrFaltas, arrTempoAlmoco, dtArredondarFaltasPara, dtArredondarFaltasDepoisDe, dtLimiteSuperiorTempoFalta, intFuncao, arrEfectivo, arrExtrasDia, intEscalao, varArredondarExtrasPara, varArredondarExtrasDepoisDe, dtLimiteInferiorTempoExtra, blnArredondamentoParcial, blnJaExisteSaida, dtPrevisaoSaidaAlmoco, dtToleranciaDia, dtTolerancia, intTemPeriodo, dblHorasSemanais, arrNumOnzeVezes, NumPicagensDia, blnTemPeriodoNormal, dtTempoAlmocoDia, intExtraPeriodoDescanso, blnFeriados, lngHorario2Horario, lngHorario3Horario)

        ' Leaves before the handler label, so a normal finish does not run the error branch.
        Exit Sub

ProcessaEmpregados_Error:

        ' With MsgOk 0 the error goes, with the current time, to ErrosWS.txt in the application
        ' directory. Otherwise a message box names the employee being processed.
        If Principal.MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " ProcessaEmpregados() " & Err.Description)
        Else
            MsgBox("Erro imprevisto no Empregado: " & Str(varNumeroEmpregado) & "  " & Err.Description, 16, "Erro")
        End If

    End Sub

End Module
