' Builds one time-ordered row set that merges schedule period boundaries ('H' rows) with Ponto
' table rows ('P' rows) for each employee and day, then walks it once, keeping the day's state in
' local flags and arrays. Each row is compared with the previous row's time in dtLastEntrada. The
' intervals found are added to ArrFaltas, ArrEfectivo, ArrExtrasDia and ArrTempoAlmoco through
' InserirArrFaltas, InserirArrDiaEfectivo and InserirArrExtras. At each change of employee or
' date, the finished day goes to inserirFaltasExtras and the state is reset; one call after the
' loop closes the last day. Index counters, ArrExtras and varNumeroEmpregado live outside this
' method and are shared with those helpers.
Partial Module Processamento
    ''' <summary>
    ''' The rounding arguments and blnFeriados are passed unchanged to inserirFaltasExtras for every
    ''' day, and blnFeriados also chooses strSqlPONTOS2 over strSqlPONTOS on the SQL path. The
    ''' employee numbers and processing dates bound the run inclusively. The exception is when
    ''' lngEvento is nonzero and strFiltroEmpregados starts with a nonzero number: then the numbers
    ''' in that comma list replace the employee range and the outer date filter is dropped. Runtime
    ''' errors are not raised to the caller, because ERRO_PROC reports them and resumes.
    ''' </summary>
    Public Sub ProcessaEmpregados(ByVal blnTurnosValidosNosFeriados As Boolean, ByVal varArredondarExtrasPara As Date, ByVal varArredondarExtrasDepoisDe As Date, ByVal blnArredondamentoParcial As Boolean, ByVal lngNumeroEmpregadoIni As Long, ByVal lngNumeroEmpregadoFim As Long, ByVal dtIniProcessamento As Date, ByVal dtFimProcessamento As Date, ByVal lngEvento As Long, ByVal blnFeriados As Boolean, ByVal strFiltroEmpregados As String)
        Dim dtPontoAnterior As Date
        Dim blnTemPontoMaior As Boolean
        Dim intCodigoExtra As Integer
        Dim sngHorasSemanais As Double
        Dim intDescansoAnterior As Integer
        Dim blnTemHorario As Boolean
        Dim dtFimTurnoVeioDescanso As Date
        Dim dtInicioSubturno As Date
        Dim dtTempoCorrido As Date
        Dim dtAlmocoAuto As Date
        Dim dtToleranciaDiaDia As Date
        Dim dtToleranciaDia As Date
        Dim dtTotalFaltas As Date
        Dim intEntSaida As Integer
        Dim blnSemProgramacao As Boolean
        Dim dtLastEntrada As Date
        Dim dtHorasEfectivas As Date
        Dim intIndiceAlmoco As Integer
        Dim intOcorrencia As Integer
        Dim intFuncaoAlmoco As Integer
        Dim intFuncaoAlmocoAnt As Integer
        Dim intTipoHorario As Integer
        Dim lngHorarioAnt As Long
        Dim lngHorarioAnt2 As Long
        Dim lngHorarioAnt3 As Long
        Dim blnEmDescanso As Boolean
        Dim blnEntradaNormal As Boolean
        Dim dtUltimaEntrada As Date
        Dim blnDiaPosterior As Boolean
        Dim blnTemFaltasNestePonto As Boolean
        Dim blnMultiPonto As Boolean
        Dim intTipoHorasAnt As Integer
        Dim dtAuxTolerancia As Date
        Dim blnDentroHorario As Boolean
        Dim blnExtraActivo As Boolean
        Dim intFalAnt3 As Integer
        Dim intArredPrimeiraHora As Integer
        Dim dtDataAux As Date
        Dim dtMinimoHorasDiaAnt As Date
        Dim strInstrucEsc As String
        Dim blnArredondaExtra As Boolean
        ' Holds the count results first and then, from the main read onward, the merged row set.
        ' The loop indexes these rows directly through intLinha, so the query's ORDER BY alone
        ' decides the sequence in which a day's rows are handled.
        Dim dtDados As DataTable = New DataTable
        Dim dtFimEfectivo As Date
        Dim dtInicioExtra As Date
        Dim dtTempoEfectivo As Date
        Dim dtInicioEfectivo As Date
        Dim rsExtras3 As DataTable = New DataTable
        Dim dtDemissao As Date
        Dim lngEmpregadoDemissao As Long
        Dim dtFlexibilidade As Date
        Dim rsFaltas As DataTable = New DataTable
        Dim dtLimiteExtra As Date
        Dim dtMaximoHoras As Date
        Dim bytFaltaSoPlataformaFixa As Boolean
        Dim dtHora As Date
        Dim intLinha As Integer
        Dim dtInicioFalta As Date
        Dim intExtraEmFerias As Integer
        Dim intExtraPeriodoDescanso As Integer
        Dim intPasso As Integer
        Dim lngNumeroEmpregadoNovo As Long
        Dim strSQLData2 As String
        Dim strBDASQL As String
        Dim strCampoData As String
        Dim strCampoHora As String
        Dim strListaEmpregados As String
        Dim strListaFaltasTipo2 As String
        Dim strOficina As String
        Dim strOficinaHorario As String
        Dim strSQLHorariosData As String
        Dim strSqlPONTOS As String
        Dim strSqlPONTOS2 As String
        Dim strDelimitadorData As String
        Dim strInstrucaoSegundoPonto As String = ""
        Dim strToleranciaDiaCod As String
        Dim strNumEmpregado As String
        Dim strUnidadeTempo As String
        Dim strTipoTemPonto As String
        Dim dtTempoPausa As Date
        Dim dtInicioPausa As Date
        Dim dtArredondarFaltasPara As Date
        Dim dtArredondarFaltasDepois As Date
        Dim dtArredondarLimiteInferior As Date
        Dim dtLimiteInferiorTempoExtra As Date
        ' Per-day work arrays, reset at each day change and handed to inserirFaltasExtras.
        ' ArrFaltas rows are picked by indiceFaltas; here column 1 is tested for a start, 2 holds
        ' an end time, 3 a length that merges extend, and 7 a justified length. ArrTempoAlmoco
        ' holds pauses: row 0 columns 0/1 and 3/4 are the start and length of the first and second
        ' pause, row 1 columns 0/1 a third, column 2 a minimum, and column 8 the rest period's
        ' MaximoHoras. StrArrFaltas column 0 receives OficinaHorario.
        Dim ArrFaltas(20, 9) As Date
        Dim ArrEfectivo(15, 8) As Date
        Dim ArrExtrasDia(20, 9) As Date
        Dim ArrTempoAlmoco(8, 9) As Date
        Dim StrArrFaltas(20, 1) As String

        strTipoTemPonto = ""
        strToleranciaDiaCod = ""
        strListaFaltasTipo2 = ""
        strUnidadeTempo = ""
        ' Any runtime error jumps to ERRO_PROC, which reports it and uses Resume Next. Execution
        ' therefore carries on at the statement after the one that failed. Inside the loop, the
        ' rest of the current row is still processed with whatever state the failed statement left
        ' behind.
        On Error GoTo ERRO_PROC

        ' SQL-path source for ordinary runs, three parts joined by UNION. The first two emit one
        ' row per schedule period start (EntSaida 1) and end (EntSaida 0). Hora is the processing
        ' day plus DiaInicio or DiaFim days plus that hour and minute, so DiaInicio 1 with
        ' HoraInicio 06:30 gives the next day at 06:30. A period applies when the day's
        ' DiadeSemana is in a FixaDiasSemana column of its row or its DiadeSemana is 0, and when
        ' its Horario is one of the day's three or 0. Only start rows join Pessoal, so end rows
        ' carry a Null Demissao and HoraInicioSubTurno.
        strSqlPONTOS = "SELECT DiasProcEmpregado.numeroempregado, " & _
                            "DiasProcEmpregado.Inicio AS Data, " & _
                            "DateAdd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraInicio) ,DateAdd( ""D"", HorariosPeriodos.DiaInicio, DiasProcEmpregado.Inicio))) AS Hora, " & _
                            "'H' AS Tipo, " & _
                            "1 AS EntSaida, " & _
                            "ToleranciaInicio AS Tolerancia, " & _
                            "FlexInicio AS Flexibilidade, " & _
                            "MinimoHoras, " & _
                            "MaximoHoras, " & _
                            "HorariosTiposPeriodos.Descanso, " & _
                            "HorariosTiposPeriodos.TipoHoras, " & _
                            "Horarios.TipoHorario, " & _
                            "Horarios.Horario, " & _
                            "CodigoExtra, " & _
                            "0 AS Funcao, " & _
                            "Horarios.ToleranciaDia, " & _
                            "Horarios.HorasSemanais, " & _
                            "Horarios.AnularTempDuranteRefeicao, " & _
                            "HorariosPeriodos.Oficina AS OficinaHorario, " & _
                            "'' AS OficinaEmpregado, " & _
                            "HorariosPeriodos.CodigoFalta," & _
                            "Horarios.ToleranciaAnularTempos, " & _
                            "Horarios.TipoCompensacao, " & _
                            "Pessoal.HoraInicioSubTurno, " & _
                            "Horarios.IntervaloActualizarHorario, " & _
                            "Horarios.TipoActualizacaoHorario, " & _
                            "Horarios.UnidadeTempo, " & _
                            "DiasProcEmpregado.Horario2, " & _
                            "DiasProcEmpregado.Horario3, " & _
                            "Pessoal.Demissao " & _
                            "From HorariosPeriodos, " & _
                            "HorariosTiposPeriodos, " & _
                            "Horarios, " & _
                            "Pessoal, " & _
                            "DiasProcEmpregado, " & _
                            "DiasProcessamento, " & _
                            "FixaDiasSemana " & _
                            "WHERE DiasProcEmpregado.numeroempregado = Pessoal.numeroempregado " & _
                            "And (DiasProcessamento.Dia = DiasProcEmpregado.Inicio) And Horarios.Horario = HorariosPeriodos.Horario " & _
                            "and HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia  And  " & _
                            "(DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer,FixaDiasSemana.Vfer,FixaDiasSemana.Des) OR HorariosPeriodos.DiadeSemana = 0)  " & _
                            "and (HorariosPeriodos.Horario In (DiasProcEmpregado.Horario, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3) or HorariosPeriodos.Horario = 0) " & _
                            "and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo " & _
                            "And DiasProcEmpregado.Inicio In (select dia from diasprocessamento)  " & _
                            "Union " & _
                            "SELECT DiasProcEmpregado.NumeroEmpregado, " & _
                            "DiasProcEmpregado.Inicio AS Data, " & _
                            "dateadd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraFim),dateadd(""HOUR"", Datepart(""Hour"",HorariosPeriodos.HoraFim) ,DATEADD( ""D"", HorariosPeriodos.DiaFim, DiasProcEmpregado.Inicio))) AS Hora, " & _
                            "'H' AS Tipo, " & _
                            "0 AS EntSaida, " & _
                            "ToleranciaFim AS Tolerancia, " & _
                            "FlexFim AS Flexibilidade, " & _
                            "MinimoHoras, " & _
                            "MaximoHoras, " & _
                            "HorariosTiposPeriodos.Descanso, " & _
                            "HorariosTiposPeriodos.TipoHoras, " & _
                            "Horarios.TipoHorario, " & _
                            "Horarios.Horario, " & _
                            "CodigoExtra, " & _
                            "0 AS Funcao, " & _
                            "Horarios.ToleranciaDia, " & _
                            "Horarios.HorasSemanais, " & _
                            "Horarios.AnularTempDuranteRefeicao, " & _
                            "HorariosPeriodos.Oficina AS OficinaHorario, " & _
                            "'' As OficinaEmpregado, " & _
                            "HorariosPeriodos.CodigoFalta, " & _
                            "Horarios.ToleranciaAnularTempos, " & _
                            "Horarios.TipoCompensacao, " & _
                            "Null AS HoraInicioSubTurno, " & _
                            "Horarios.IntervaloActualizarHorario, " & _
                            "Horarios.TipoActualizacaoHorario, " & _
                            "Horarios.UnidadeTempo, " & _
                            "DiasProcEmpregado.Horario2, " & _
                            "DiasProcEmpregado.Horario3, " & _
                            "Null As Demissao " & _
                            "From HorariosPeriodos, " & _
                            "HorariosTiposPeriodos, " & _
                            "Horarios, " & _
                            "DiasProcEmpregado, " & _
                            "DiasProcessamento, " & _
                            "FixaDiasSemana " & _
                            "WHERE (DiasProcessamento.Dia = DiasProcEmpregado.Inicio) " & _
                            "And Horarios.Horario = HorariosPeriodos.Horario and HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia " & _
                            "And  (DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer,FixaDiasSemana.Vfer,FixaDiasSemana.Des) OR HorariosPeriodos.DiadeSemana = 0)  " & _
                            "AND (HorariosPeriodos.Horario In (DiasProcEmpregado.Horario, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3) OR HorariosPeriodos.Horario = 0) " & _
                            "and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo " & _
                            "And DiasProcEmpregado.Inicio In (select dia from diasprocessamento)  " & _
                            "Union " & _
                            "SELECT Ponto.NumeroEmpregado, " & _
                            "Ponto.Data AS Data, " & _
                            "Ponto.DataHoraHorario AS Hora, " & _
                            "'P' AS Tipo, " & _
                            "(Count(p.NumeroEmpregado) % 2) AS EntSaida, " & _
                            "0 AS tolerancia, " & _
                            "0 AS Flexibilidade, " & _
                            "'1899-12-30 12:00:00 AM' AS MinimoHoras, " & _
                            "'1899-12-30 12:00:00 AM' AS MaximoHoras, " & _
                            "0 AS Descanso, " & _
                            "0 AS TipoHoras, " & _
                            "0 AS TipoHorario, " & _
                            "0 AS Horario, " & _
                            "0 AS CodigoExtra, " & _
                            "Ponto.Funcao, " & _
                            "0 AS ToleranciaDia, " & _
                            "0 AS HorasSemanais, " & _
                            "0 AS AnularTempDuranteRefeicao, " & _
                            "'' AS OficinaHorario, " & _
                            "'' As  OficinaEmpregado, " & _
                            "Null AS CodigoFalta, " & _
                            " '1899-12-30 12:00:00 AM' As ToleranciaAnularTempos, " & _
                            "0 AS TipoCompensacao, " & _
                            "Null AS HoraInicioSubTurno, " & _
                            "Null AS IntervaloActualizarHorario, " & _
                            "Null AS TipoActualizacaoHorario, " & _
                            "Null AS UnidadeTempo, " & _
                            "Null As Horario2, " & _
                            "Null As Horario3, " & _
                            "Null As Demissao " & _
                            "FROM DiasProcessamento, ponto, ponto AS p " & _
                            "Where(Ponto.NumeroEmpregado >= 1 And " & _
                            "(((DiasProcessamento.Dia) = [Ponto].[Data]) And ((p.DataHoraHorario) <= [Ponto].[DataHoraHorario]) And (([p].[Data]) = [Ponto].[Data]) And " & _
                            "(P.Anulado = 0 And (p.NumeroEmpregado) = [Ponto].[NumeroEmpregado])) And " & _
                            "Ponto.Anulado = 0) " & _
                            "GROUP BY Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHoraHorario, Ponto.Funcao, ponto.Anulado"
        ' Variant used when blnFeriados is set. It adds a Data2 column and leaves Vfer and Des out
        ' of the day-of-week match. Its Ponto part reads rows dated the day before each
        ' DiasProcessamento day. Those rows keep their own date in Data2 but carry in Data the
        ' single day returned by Select Top 1 from DiasProcessamento, so they sort and group with
        ' that day rather than with their own.
        strSqlPONTOS2 = "SELECT DiasProcEmpregado.numeroempregado, " & _
                            "DiasProcEmpregado.Inicio AS Data, DiasProcEmpregado.Inicio AS Data2, " & _
                            "DateAdd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraInicio),dateadd(""Hour"", Datepart(""Hour"",HorariosPeriodos.HoraInicio) ,DateAdd( ""D"", HorariosPeriodos.DiaInicio, DiasProcEmpregado.Inicio))) AS Hora, " & _
                            "'H' AS Tipo, " & _
                            "1 AS EntSaida, " & _
                            "ToleranciaInicio AS Tolerancia, " & _
                            "FlexInicio AS Flexibilidade, " & _
                            "MinimoHoras, " & _
                            "MaximoHoras, " & _
                            "HorariosTiposPeriodos.Descanso, " & _
                            "HorariosTiposPeriodos.TipoHoras, " & _
                            "Horarios.TipoHorario, " & _
                            "Horarios.Horario, " & _
                            "CodigoExtra, " & _
                            "0 AS Funcao, " & _
                            "Horarios.ToleranciaDia, " & _
                            "Horarios.HorasSemanais, " & _
                            "Horarios.AnularTempDuranteRefeicao, " & _
                            "HorariosPeriodos.Oficina AS OficinaHorario, " & _
                            "'' AS OficinaEmpregado, " & _
                            "HorariosPeriodos.CodigoFalta," & _
                            "Horarios.ToleranciaAnularTempos, " & _
                            "Horarios.TipoCompensacao, " & _
                            "Pessoal.HoraInicioSubTurno, " & _
                            "Horarios.UnidadeTempo, " & _
                            "DiasProcEmpregado.Horario2, " & _
                            "DiasProcEmpregado.Horario3, " & _
                            "Pessoal.Demissao " & _
                            "From HorariosPeriodos, " & _
                            "HorariosTiposPeriodos, " & _
                            "Horarios, " & _
                            "Pessoal, " & _
                            "DiasProcEmpregado, " & _
                            "DiasProcessamento, " & _
                            "FixaDiasSemana " & _
                            "WHERE DiasProcEmpregado.numeroempregado = Pessoal.numeroempregado " & _
                            "And (DiasProcessamento.Dia = DiasProcEmpregado.Inicio) And Horarios.Horario = HorariosPeriodos.Horario " & _
                            "and HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia And  " & _
                            "(DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer) OR HorariosPeriodos.DiadeSemana = 0)  " & _
                            "and (HorariosPeriodos.Horario In (DiasProcEmpregado.Horario, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3) or HorariosPeriodos.Horario = 0) " & _
                            "and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo " & _
                            "And DiasProcEmpregado.Inicio In (select dia from diasprocessamento)  " & _
                            "Union " & _
                            "SELECT DiasProcEmpregado.NumeroEmpregado, " & _
                            "DiasProcEmpregado.Inicio AS Data, DiasProcEmpregado.Inicio AS Data2, " & _
                            "dateadd(""Minute"",Datepart(""Minute"",HorariosPeriodos.HoraFim),dateadd(""HOUR"", Datepart(""Hour"",HorariosPeriodos.HoraFim) ,DATEADD( ""D"", HorariosPeriodos.DiaFim, DiasProcEmpregado.Inicio))) AS Hora, " & _
                            "'H' AS Tipo, " & _
                            "0 AS EntSaida, " & _
                            "ToleranciaFim AS Tolerancia, " & _
                            "FlexFim AS Flexibilidade, " & _
                            "MinimoHoras, " & _
                            "MaximoHoras, " & _
                            "HorariosTiposPeriodos.Descanso, " & _
                            "HorariosTiposPeriodos.TipoHoras, " & _
                            "Horarios.TipoHorario, " & _
                            "Horarios.Horario, " & _
                            "CodigoExtra, " & _
                            "0 AS Funcao, " & _
                            "Horarios.ToleranciaDia, " & _
                            "Horarios.HorasSemanais, " & _
                            "Horarios.AnularTempDuranteRefeicao, " & _
                            "HorariosPeriodos.Oficina AS OficinaHorario, " & _
                            "'' As OficinaEmpregado, " & _
                            "HorariosPeriodos.CodigoFalta, " & _
                            "Horarios.ToleranciaAnularTempos, " & _
                            "Horarios.TipoCompensacao, " & _
                            "Null AS HoraInicioSubTurno, " & _
                            "Horarios.UnidadeTempo, " & _
                            "DiasProcEmpregado.Horario2, " & _
                            "DiasProcEmpregado.Horario3, " & _
                            "Null As Demissao " & _
                            "From HorariosPeriodos, " & _
                            "HorariosTiposPeriodos, " & _
                            "Horarios, " & _
                            "DiasProcEmpregado, " & _
                            "DiasProcessamento, " & _
                            "FixaDiasSemana " & _
                            "WHERE (DiasProcessamento.Dia = DiasProcEmpregado.Inicio) " & _
                            "And Horarios.Horario = HorariosPeriodos.Horario and HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia " & _
                            "And  (DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer) OR HorariosPeriodos.DiadeSemana = 0) " & _
                            "AND (HorariosPeriodos.Horario In (DiasProcEmpregado.Horario, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3) OR HorariosPeriodos.Horario = 0) " & _
                            "and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo " & _
                            "And DiasProcEmpregado.Inicio In (select dia from diasprocessamento)  " & _
                            "Union " & _
                            "SELECT Ponto.NumeroEmpregado, " & _
                            "(Select Top 1 DiasProcessamento.Dia From DiasProcessamento) AS Data, " & _
                            "Ponto.Data AS Data2, " & _
                            "Ponto.DataHoraHorario AS Hora, " & _
                            "'P' AS Tipo, " & _
                            "(Count(p.NumeroEmpregado) % 2) AS EntSaida, " & _
                            "0 AS tolerancia, " & _
                            "0 AS Flexibilidade, " & _
                            "'1899-12-30 12:00:00 AM' AS MinimoHoras, " & _
                            "'1899-12-30 12:00:00 AM' AS MaximoHoras, " & _
                            "0 AS Descanso, " & _
                            "0 AS TipoHoras, " & _
                            "0 AS TipoHorario, " & _
                            "0 AS Horario, " & _
                            "0 AS CodigoExtra, " & _
                            "Ponto.Funcao, " & _
                            "0 AS ToleranciaDia, " & _
                            "0 AS HorasSemanais, " & _
                            "0 AS AnularTempDuranteRefeicao, " & _
                            "'' AS OficinaHorario, " & _
                            "'' As  OficinaEmpregado, " & _
                            "Null AS CodigoFalta, " & _
                            " '1899-12-30 12:00:00 AM' As ToleranciaAnularTempos, " & _
                            "0 AS TipoCompensacao, " & _
                            "Null AS HoraInicioSubTurno, " & _
                            "Null As UnidadeTempo, " & _
                            "Null As Horario2, " & _
                            "Null As Horario3, " & _
                            "Null As Demissao " & _
                            "FROM ponto, ponto AS p " & _
                            "Where Ponto.NumeroEmpregado >= 1 And " & _
                            "(((Ponto.Data) In (Select Dateadd(day,-1,DiasProcessamento.Dia) From DiasProcessamento)) And " & _
                            "((p.DataHoraHorario) <= [Ponto].[DataHoraHorario]) And (([p].[Data]) = [Ponto].[Data]) And " & _
                            "(P.Anulado=0 And (p.NumeroEmpregado) = [Ponto].[NumeroEmpregado])) And Ponto.Anulado=0 " & _
                            " GROUP BY Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHoraHorario, Ponto.Funcao, ponto.Anulado"
        intPasso = 0
        If Principal.BaseSqlCronos <> "" Then
            ' Date literals in the generated SQL are wrapped in this delimiter: a single quote
            ' when Principal.BaseSqlCronos is set, # otherwise. The non-SQL branch below writes
            ' its own # literals directly.
            strDelimitadorData = "'"
        Else
            strDelimitadorData = "#"
        End If
        strInstrucEsc = ""

        ' Loads every EspecialidadesEscaloes row with an Escalao of 1 or more into ArrExtras2,
        ' which is later passed to InserirArrExtras; a null LimiteInferiorTempoExtra becomes
        ' Date.MinValue. ReDim to Rows.Count makes Count + 1 slots, so the last slot keeps its
        ' default values. strInstrucEsc collects, as a comma list such as "3,7", the Escalao codes
        ' whose SubTurno is -1. The checks below wrap both the list and the code in commas, so
        ' code 3 matches ",3,7," while 37 would not.
        rsExtras3 = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT EspecialidadesEscaloes.Escalao, EspecialidadesEscaloes.SubTurno, EspecialidadesEscaloes.LimiteInferiorTempoExtra FROM EspecialidadesEscaloes Where EspecialidadesEscaloes.Escalao>=1")
        ReDim ArrExtras2(rsExtras3.Rows.Count)
        intLinha = 0
        Do While intLinha < rsExtras3.Rows.Count
            If Not IsDBNull(rsExtras3.Rows(intLinha)("SubTurno")) Then
                If rsExtras3.Rows(intLinha)("SubTurno") = -1 Then
                    strInstrucEsc = strInstrucEsc & IIf(strInstrucEsc <> "", ",", "") & rsExtras3.Rows(intLinha)("Escalao")
                End If
            End If
            ArrExtras2(intLinha).CodigoExtra = rsExtras3.Rows(intLinha)("Escalao")
            ArrExtras2(intLinha).dtLimiteInferiorTempoExtra = IIf(IsDBNull(rsExtras3.Rows(intLinha)("LimiteInferiorTempoExtra")), _
                    Date.MinValue, rsExtras3.Rows(intLinha)("LimiteInferiorTempoExtra"))
            intLinha = intLinha + 1
        Loop
        rsExtras3.Clear()

        intPasso = 1
        ' Global settings come from the SisConfiguracaoGeral row with Codigo=1, and each
        ' LerCampoTabela call is given Date.MinValue, False or 0 as its last argument. These
        ' values are read once and passed unchanged to every day's inserirFaltasExtras and
        ' InserirArrExtras calls.
        dtArredondarFaltasPara = LordaVex.FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "ArredondarFaltasPara", "Codigo=1", Date.MinValue)
        dtArredondarFaltasDepois = LordaVex.FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "ArredondarFaltasDepoisDe", "Codigo=1", Date.MinValue)
        dtArredondarLimiteInferior = LordaVex.FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "LimiteSuperiorTempoFalta", "Codigo=1", Date.MinValue)
        dtLimiteInferiorTempoExtra = LordaVex.FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "LimiteInferiorTempoExtra", "Codigo=1", Date.MinValue)
        bytFaltaSoPlataformaFixa = LordaVex.FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "FaltaSoPlataformaFixa", "Codigo=1", False)
        ' FaltaPausaPaga and FaltaPausaNaoPaga are the Faltas codes with TipoFalta 6 and 7. A zero
        ' FaltaPausaPaga switches off the paid-pause branches below, and a zero FaltaPausaNaoPaga
        ' makes TipoCodigoFalta fall back to 0 instead of 7. intFuncaoLanche is the Funcao of the
        ' TipoFalta 6 code. LancheSoComFuncao is true only when that Funcao is positive, and then
        ' type 6 entries are written only when intFuncaoAlmoco or intFuncaoAlmocoAnt equals it.
        FaltaPausaPaga = LordaVex.FuncoesWeb.LerCampoTabela("Faltas", "CodigoFalta", "TipoFalta=6", 0)

        intFuncaoLanche = LordaVex.FuncoesWeb.LerCampoTabela("Faltas", "Funcao", "CodigoFalta=" & FaltaPausaPaga, 0)
        LancheSoComFuncao = intFuncaoLanche > 0
        FaltaPausaNaoPaga = LordaVex.FuncoesWeb.LerCampoTabela("Faltas", "CodigoFalta", "TipoFalta=7", 0)
        ' When ExtraPeriodoDescanso is 1, the extra branch below takes the pause-covered path
        ' whenever a first pause exists, regardless of that pause's length. The value is also
        ' passed to inserirFaltasExtras.
        intExtraPeriodoDescanso = LordaVex.FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "ExtraPeriodoDescanso", "Codigo=1", 0)
        intExtraEmFerias = LordaVex.FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "ExtraFerias", "Codigo=1", 0)

        ' On the SQL path, the chosen union is wrapped as a derived table named by strBDASQL, then
        ' filtered and sorted by an outer SELECT. The loop relies on the ORDER BY of employee,
        ' Data, hora, Tipo, EntSaida. At equal times 'H' sorts before 'P', and an end (EntSaida 0)
        ' sorts before a start (1), so a period ending at 12:00 closes before the next one opens
        ' at 12:00.
        If Principal.BaseSqlCronos <> "" Then
            strBDASQL = IIf(blnFeriados, "qryProcessamentoPontoFeriados", "qryProcessamentoPonto")
            strSQLHorariosData = IIf(blnFeriados, strSqlPONTOS2, strSqlPONTOS)
            ' The outer SELECT always asks for Data2. The holiday query already has that column,
            ' while the ordinary one only has Data, so Data is aliased here.
            strSQLData2 = IIf(blnFeriados, "Data2", "Data As Data2")
            ' Filter mode: each comma-separated token that IsNumeric accepts is added through
            ' CLng, so "12, x,30" becomes "12,30". The outer query then has no date bounds, so the
            ' days read are those present in DiasProcessamento at the time of the main read. The
            ' employee total used by the progress log counts the Pessoal rows in the same list.
            If lngEvento <> 0 And Val(strFiltroEmpregados) <> 0 Then
                strListaEmpregados = ""
                For Each strNumero As String In Split(strFiltroEmpregados, ",")
                    If IsNumeric(strNumero) Then
                        strListaEmpregados = strListaEmpregados & IIf(strListaEmpregados <> "", ",", "") & CLng(strNumero)
                    End If
                Next
                strInstrucaoSegundoPonto = "SELECT numeroempregado, Data, " & strSQLData2 & ", Hora, Tipo, EntSaida, Tolerancia, Flexibilidade, MinimoHoras, MaximoHoras, Descanso, TipoHoras, Tipohorario, Horario, CodigoExtra, Funcao, ToleranciaDia, HorasSemanais, AnularTempDuranteRefeicao, ToleranciaAnularTempos, OficinaHorario, CodigoFalta, HoraInicioSubTurno, UnidadeTempo, Horario2, Horario3, Demissao From (" & strSQLHorariosData & ") As " & strBDASQL & " Where " & strBDASQL & ".NumeroEmpregado In (" & strListaEmpregados & ") ORDER BY Numeroempregado, Data, hora, Tipo, EntSaida"
                dtDados = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Select Count(Pessoal.NumeroEmpregado) As TotalEmpregados From Pessoal Where Pessoal.NumeroEmpregado In (" & strListaEmpregados & ")")
                If dtDados.Rows.Count > 0 Then Principal.lngTotalEmpregados = dtDados.Rows(dtDados.Rows.Count - 1).Item("TotalEmpregados")
                dtDados.Clear()
            Else
                ' Range mode: employees from lngNumeroEmpregadoIni to lngNumeroEmpregadoFim and
                ' Data from dtIniProcessamento to dtFimProcessamento, both inclusive. Dates are
                ' written as yyyy-MM-dd between strDelimitadorData. The count query's last row
                ' sets Principal.lngTotalEmpregados, the total shown in the progress log.
                strInstrucaoSegundoPonto = "SELECT numeroempregado, Data, " & strSQLData2 & ", Hora, Tipo, EntSaida, Tolerancia, Flexibilidade, MinimoHoras, MaximoHoras, Descanso, TipoHoras, Tipohorario, Horario, CodigoExtra, Funcao, ToleranciaDia, HorasSemanais, AnularTempDuranteRefeicao, ToleranciaAnularTempos, OficinaHorario, CodigoFalta, HoraInicioSubTurno, UnidadeTempo, Horario2, Horario3, Demissao From (" & strSQLHorariosData & ") As " & strBDASQL & " Where " & strBDASQL & ".NumeroEmpregado >= " & lngNumeroEmpregadoIni & " And " & strBDASQL & ".NumeroEmpregado <= " & lngNumeroEmpregadoFim & " And " & strBDASQL & ".Data >= " & strDelimitadorData & Format(dtIniProcessamento, "yyyy-MM-dd") & strDelimitadorData & " And " & strBDASQL & ".Data <= " & strDelimitadorData & Format(dtFimProcessamento, "yyyy-MM-dd") & strDelimitadorData & " ORDER BY Numeroempregado, Data, hora, Tipo, EntSaida"
                dtDados = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Select Count(Pessoal.NumeroEmpregado) As TotalEmpregados From Pessoal Where Pessoal.NumeroEmpregado >= " & lngNumeroEmpregadoIni & " And Pessoal.NumeroEmpregado <= " & lngNumeroEmpregadoFim)
                If dtDados.Rows.Count > 0 Then Principal.lngTotalEmpregados = dtDados.Rows(dtDados.Rows.Count - 1).Item("TotalEmpregados")
                dtDados.Clear()
            End If
        Else
            ' The non-SQL path builds the three-part union inline in Access syntax. Hora is a
            ' DateAdd of DiaInicio plus the day's Inicio, taken as a day count, onto HoraInicio,
            ' and dates are #MM/dd/yyyy# literals. Unlike the SQL path, it drops days on or after
            ' Pessoal.Demissao in the WHERE clause. It also matches only DiasProcEmpregado.Horario
            ' rather than all three Horario values, and leaves Vfer and Des out of the day-of-week
            ' match.
            strCampoHora = "DateAdd(""d"",HorariosPeriodos.DiaInicio +  DiasProcEmpregado.Inicio, HorariosPeriodos.HoraInicio)"
            strCampoData = "DateAdd(""d"",HorariosPeriodos.DiaFim +  DiasProcEmpregado.Inicio, HorariosPeriodos.HoraFim)"
            strInstrucaoSegundoPonto = "SELECT Pessoal.numeroempregado, " & _
                           "DiasProcEmpregado.Inicio AS Data, " & _
                           "DiasProcEmpregado.Inicio AS Data2, " & _
                           strCampoHora & " AS Hora, " & _
                           "'H' AS Tipo, " & _
                           "1 AS EntSaida, " & _
                           "ToleranciaInicio AS Tolerancia, " & _
                           "FlexInicio AS Flexibilidade, " & _
                           "MinimoHoras, " & _
                           "MaximoHoras, " & _
                           "Descanso, " & _
                           "TipoHoras, " & _
                           "Tipohorario, " & _
                           "Horarios.Horario, " & _
                           "CodigoExtra, " & _
                           "0 AS Funcao, " & _
                           "Horarios.ToleranciaDia, " & _
                           "Horarios.HorasSemanais, " & _
                           "Horarios.AnularTempDuranteRefeicao, " & _
                           "Horarios.ToleranciaAnularTempos, " & _
                           "HorariosPeriodos.Oficina AS OficinaHorario, " & _
                           "HorariosPeriodos.CodigoFalta, " & _
                           "Pessoal.HoraInicioSubTurno, " & _
                           "Horarios.UnidadeTempo, " & _
                           "DiasProcEmpregado.Horario2, " & _
                           "DiasProcEmpregado.Horario3, " & _
                           "Pessoal.Demissao " & _
                           "From HorariosPeriodos, " & _
                           "HorariosTiposPeriodos, " & _
                           "Horarios, " & _
                           "Pessoal, " & _
                           "DiasProcEmpregado, " & _
                           "FixaDiasSemana " & _
                           "WHERE (Pessoal.Demissao Is Null Or Pessoal.Demissao > DiasProcEmpregado.Inicio) " & _
                           "And Pessoal.NumeroEmpregado >= " & lngNumeroEmpregadoIni & " And Pessoal.NumeroEmpregado <= " & lngNumeroEmpregadoFim & _
                           " AND Horarios.Horario = HorariosPeriodos.Horario " & _
                           "and HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia And  " & _
                           "(DiasProcEmpregado.NumeroEmpregado= Pessoal.numeroempregado " & _
                           "And DiasProcEmpregado.DiadeSemana In " & _
                           "(FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer) " & _
                           "OR HorariosPeriodos.DiadeSemana = 0) " & _
                           "and (DiasProcEmpregado.Horario=HorariosPeriodos.Horario " & _
                           "or HorariosPeriodos.Horario = 0) " & _
                           "and DiasProcEmpregado.NumeroEmpregado = " & _
                           " Pessoal.numeroempregado " & _
                           "and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo " & _
                           "And DiasProcEmpregado.Inicio >= #" & Format(dtIniProcessamento, "MM/dd/yyyy") & "# And DiasProcEmpregado.Inicio <= #" & Format(dtFimProcessamento, "MM/dd/yyyy") & "#"

            ' Second part: one row per period end, with EntSaida 0, ToleranciaFim and FlexFim. It
            ' repeats the filters of the start part, so each period contributes one start row and
            ' one end row for every day it applies to.
            strInstrucaoSegundoPonto = strInstrucaoSegundoPonto & _
                           " Union SELECT Pessoal.NumeroEmpregado, " & _
                           "DiasProcEmpregado.Inicio AS Data, " & _
                           "DiasProcEmpregado.Inicio AS Data2, " & _
                           strCampoData & " AS Hora, " & _
                           "'H' AS Tipo, " & _
                           "0 AS EntSaida, " & _
                           "ToleranciaFim AS Tolerancia, " & _
                           "FlexFim AS Flexibilidade, " & _
                           "MinimoHoras, " & _
                           "MaximoHoras, " & _
                           "Descanso, " & _
                           "TipoHoras, " & _
                           "Tipohorario, " & _
                           "Horarios.Horario, " & _
                           "CodigoExtra, " & _
                           "0 AS Funcao, " & _
                           "Horarios.ToleranciaDia, " & _
                           "Horarios.HorasSemanais, " & _
                           "Horarios.AnularTempDuranteRefeicao, " & _
                           "Horarios.ToleranciaAnularTempos, " & _
                           "HorariosPeriodos.Oficina AS OficinaHorario, " & _
                           "HorariosPeriodos.CodigoFalta, " & _
                           "#12:00:00 AM# As HoraInicioSubTurno, " & _
                           "Horarios.UnidadeTempo, " & _
                           "DiasProcEmpregado.Horario2, " & _
                           "DiasProcEmpregado.Horario3, " & _
                           "Null As Demissao " & _
                           "From HorariosPeriodos, " & _
                           "HorariosTiposPeriodos, " & _
                           "Horarios, " & _
                           "Pessoal, " & _
                           "DiasProcEmpregado, " & _
                           "FixaDiasSemana " & _
                           "WHERE (Pessoal.Demissao Is Null Or Pessoal.Demissao > DiasProcEmpregado.Inicio) " & _
                           "And Pessoal.NumeroEmpregado >= " & lngNumeroEmpregadoIni & " And Pessoal.NumeroEmpregado <= " & lngNumeroEmpregadoFim & _
                           " AND Horarios.Horario = HorariosPeriodos.Horario " & _
                           "and HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia And  " & _
                           "(DiasProcEmpregado.NumeroEmpregado= Pessoal.numeroempregado " & _
                           "And DiasProcEmpregado.DiadeSemana In " & _
                           "(FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer) " & _
                           "OR HorariosPeriodos.DiadeSemana = 0) " & _
                           "AND (DiasProcEmpregado.Horario = HorariosPeriodos.Horario " & _
                           "OR HorariosPeriodos.Horario = 0) " & _
                           "and  DiasProcEmpregado.NumeroEmpregado = " & _
                           "Pessoal.NumeroEmpregado " & _
                           "and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo " & _
                           "And DiasProcEmpregado.Inicio >= #" & Format(dtIniProcessamento, "MM/dd/yyyy") & "# And DiasProcEmpregado.Inicio <= #" & Format(dtFimProcessamento, "MM/dd/yyyy") & "#"

            ' Ponto part: each row is self-joined with the same employee's rows of the same date
            ' at or before its DataHoraHorario. Grouping by p.Anulado with HAVING p.Anulado=0
            ' counts only non-annulled earlier rows, and Mod 2 turns that count into EntSaida. The
            ' final ORDER BY applies to the whole union.
            strInstrucaoSegundoPonto = strInstrucaoSegundoPonto & _
                           " Union SELECT Pessoal.NumeroEmpregado, " & _
                           "Ponto.Data, " & _
                           "Ponto.Data As Data2, " & _
                           "Ponto.DataHoraHorario AS Hora, " & _
                           "'P' AS Tipo, " & _
                           "(Count(p.NumeroEmpregado) Mod 2) AS EntSaida, " & _
                           "#12:00:00 AM# AS tolerancia, " & _
                           "#12:00:00 AM# AS Flexibilidade, " & _
                           "#12:00:00 AM# AS MinimoHoras, " & _
                           "#12:00:00 AM# AS MaximoHoras, " & _
                           "0 AS Descanso, " & _
                           "0 AS TipoHoras, " & _
                           "0 AS Tipohorario, " & _
                           "0 AS Horario, " & _
                           " 0 AS CodigoExtra, " & _
                           "Ponto.Funcao, " & _
                           "#12:00:00 AM# AS ToleranciaDia, " & _
                           "0 AS HorasSemanais, " & _
                           "0 AS AnularTempDuranteRefeicao, " & _
                           "#12:00:00 AM# As ToleranciaAnularTempos, " & _
                           " Null AS OficinaHorario, " & _
                           "Null AS CodigoFalta, " & _
                           "#12:00:00 AM# As HoraInicioSubTurno, " & _
                           "Null As UnidadeTempo, " & _
                           "Null As Horario2, " & _
                           "Null As Horario3, " & _
                           "Null As Demissao " & _
                           "FROM (Pessoal INNER JOIN ponto AS p ON Pessoal.NumeroEmpregado = p.NumeroEmpregado) INNER JOIN Ponto ON Pessoal.NumeroEmpregado = Ponto.NumeroEmpregado " & _
                           "Where Pessoal.NumeroEmpregado >= " & lngNumeroEmpregadoIni & " And Pessoal.NumeroEmpregado <= " & lngNumeroEmpregadoFim & _
                           " And (Ponto.Data >= #" & Format(dtIniProcessamento, "MM/dd/yyyy") & "# And Ponto.Data <= #" & Format(dtFimProcessamento, "MM/dd/yyyy") & "# " & _
                           "And ((Pessoal.NumeroEmpregado) = [Ponto].[NumeroEmpregado]) And ((p.DataHoraHorario) <= [Ponto].[DataHoraHorario]) " & _
                           "And (([p].[Data]) = [Ponto].[Data]) And " & _
                           "((p.NumeroEmpregado) = [Ponto].[NumeroEmpregado])) And " & _
                           "Ponto.Anulado=0 " & _
                           "GROUP BY Pessoal.NumeroEmpregado, Pessoal.Oficina, Ponto.Data, Ponto.DataHoraHorario, Ponto.Funcao, p.Anulado " & _
                           "HAVING p.Anulado=0 " & _
                           "ORDER BY Numeroempregado, Data, hora, Tipo, EntSaida"
            ' On this path the total is the number of matching Pessoal rows minus one, taken from
            ' Rows.Count.
            dtDados = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Select Pessoal.NumeroEmpregado From Pessoal Where Pessoal.NumeroEmpregado >= " & lngNumeroEmpregadoIni & " And Pessoal.NumeroEmpregado <= " & lngNumeroEmpregadoFim)
            Principal.lngTotalEmpregados = dtDados.Rows.Count - 1
            dtDados.Clear()
        End If
        ' Runs after the query text is built but before the main read below. The SQL reads the
        ' DiasProcessamento and DiasProcEmpregado tables, so the read sees those tables as they
        ' stand after this call.
        DiasProcessamento(dtIniProcessamento, dtFimProcessamento, True, 0, "", True, True, 0, 0)

        intPasso = 2
        lngNumeroEmpregadoNovo = 1
        intPasso = 3
        ' strListaFaltasTipo2 is a space-separated list of the Funcao values of TipoFalta 2 rows.
        ' Str() puts a leading space before non-negative numbers, so Funcao 5 and 12 give "  5
        ' 12". Lookups search the list plus " " for Str(x) plus " ", which matches whole values
        ' only: Funcao 1 searches for " 1 " and does not hit " 12 ".
        rsFaltas = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT Faltas.Funcao FROM Faltas WHERE Faltas.TipoFalta = 2")
        intLinha = 0
        Do While intLinha < rsFaltas.Rows.Count
            If Not IsDBNull(rsFaltas.Rows(intLinha)("Funcao")) Then
                strListaFaltasTipo2 = strListaFaltasTipo2 & " " & Str(rsFaltas.Rows(intLinha)("Funcao"))
            End If
            intLinha = intLinha + 1
        Loop
        rsFaltas.Clear()
        intPasso = 4
        ' Main read. The blocks below run in order for every row, selected by its Tipo, EntSaida,
        ' TipoHoras, Descanso and TipoHorario. They all compare against dtLastEntrada and the
        ' other previous-row variables, which shift only at the end of the iteration.
        dtDados = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strInstrucaoSegundoPonto)
        intLinha = 0
        Do While intLinha < dtDados.Rows.Count
            ' A change of employee or Data closes the previous day. The first row also lands here,
            ' because dtDataAux starts as Date.MinValue, so inserirFaltasExtras is first called
            ' with the empty starting state.
            If varNumeroEmpregado <> dtDados.Rows(intLinha)("NumeroEmpregado") Or dtDataAux <> dtDados.Rows(intLinha)("Data") Then

                If varNumeroEmpregado <> dtDados.Rows(intLinha)("NumeroEmpregado") Then
                    ' Progress is logged once per employee change, with the outgoing employee
                    ' number and the running position lngNumeroEmpregadoNovo, which starts at 1,
                    ' against Principal.lngTotalEmpregados.
                    LordaVex.FuncoesWeb.sisEventosLog(lngEvento, varNumeroEmpregado, Principal.lngTotalEmpregados, lngNumeroEmpregadoNovo, dtIniProcessamento, "A processar")
                    lngNumeroEmpregadoNovo = lngNumeroEmpregadoNovo + 1
                End If
                ' Before the flush, dtToleranciaDiaDia is reduced by dtTotalFaltas, the gaps
                ' InserirArrFaltas declined. With 00:15 and 00:10 accumulated, 00:05 is handed on;
                ' this reads SomaHoras with -1 as a subtraction, as it is used throughout this
                ' method.
                dtToleranciaDiaDia = LordaVex.FuncoesWeb.SomaHoras(dtToleranciaDiaDia, dtTotalFaltas, -1)
                ' Flushes the finished day. The first argument is the incoming row's employee and
                ' the second is the employee whose data fill the arrays. It must run before the
                ' resets below, which overwrite the arrays and flags it reads.
                inserirFaltasExtras(dtDados.Rows(intLinha)("NumeroEmpregado"), varNumeroEmpregado, dtDataAux, intTipoHorario, lngHorarioAnt, blnSemProgramacao, dtMinimoHorasDiaAnt, ArrFaltas, ArrTempoAlmoco, dtArredondarFaltasPara, dtArredondarFaltasDepois, dtArredondarLimiteInferior, intFuncaoAlmoco, ArrEfectivo, ArrExtrasDia, intCodigoExtra, varArredondarExtrasPara, varArredondarExtrasDepoisDe, dtLimiteInferiorTempoExtra, blnArredondamentoParcial, blnTemPontoMaior, dtHorasEfectivas, dtToleranciaDiaDia, dtToleranciaDia, sngHorasSemanais, StrArrFaltas, NumPicagensDia, blnTemHorario, dtAlmocoAuto, intExtraPeriodoDescanso, blnFeriados, lngHorarioAnt2, lngHorarioAnt3)
                If varNumeroEmpregado = 0 Then varNumeroEmpregado = dtDados.Rows(intLinha)("NumeroEmpregado")
                ' Demissao is non-null only on period start rows, because end rows and Ponto rows
                ' select Null for it, so this check depends on which row type opens the day.
                ' Assigning Nothing leaves Date.MinValue, which the test below treats as no
                ' dismissal.
                If Not IsDBNull(dtDados.Rows(intLinha)("Demissao")) Then
                    dtDemissao = dtDados.Rows(intLinha)("Demissao")
                Else
                    dtDemissao = Nothing
                End If
                If dtDemissao <> Date.MinValue Then
                    ' Rows dated after the dismissal date are skipped while they belong to the
                    ' employee of the row that carried that date. If the skip reaches the end of the
                    ' data, nothing is left to hand over, so the routine ends there.
                    lngEmpregadoDemissao = dtDados.Rows(intLinha)("NumeroEmpregado")
                    Do While intLinha < dtDados.Rows.Count And lngEmpregadoDemissao = dtDados.Rows(intLinha)("NumeroEmpregado") And dtDados.Rows(intLinha)("Data") > dtDemissao
                        intLinha = intLinha + 1
                        If intLinha >= dtDados.Rows.Count Then
                            Exit Do
                        End If
                    Loop
                    If intLinha >= dtDados.Rows.Count Then
                        Exit Sub
                    End If
                End If
                ' The per-day arrays are reinitialised only after the flush above. The employee
                ' and date recorded next come from the row at intLinha, which after a dismissal
                ' skip may be a later employee's first row.
                IniArr(ArrFaltas, indiceFaltas, True)
                InistrArr(StrArrFaltas, indiceFaltas)
                IniArr(ArrEfectivo, indiceEfectivo, True)
                IniArr(ArrExtrasDia, indiceExtras, True)
                IniArrTempoAlmoco(ArrTempoAlmoco, intIndiceAlmoco, True)
                varNumeroEmpregado = dtDados.Rows(intLinha)("NumeroEmpregado")
                dtDataAux = dtDados.Rows(intLinha)("Data")

                IniciarVariaveis(blnDentroHorario, blnTemPontoMaior, blnTemFaltasNestePonto, blnMultiPonto, blnExtraActivo, intFalAnt3, intArredPrimeiraHora, blnSemProgramacao, dtLastEntrada, indiceFaltas, indiceEfectivo, indiceExtras, intTipoHorasAnt, strTipoTemPonto, intEntSaida, dtMinimoHorasDiaAnt, intFuncaoAlmoco)
                intCodigoExtra = 0
                NumPicagensDia = 0
                ' dtDataHoraInicioHorario and dtDataHoraFimHorario hold the current schedule
                ' window. They return to Date.MinValue each day, which the effective-time and
                ' inside-window tests read as no window seen yet.
                dtDataHoraInicioHorario = Nothing
                dtDataHoraFimHorario = Nothing
                dtUltimaEntrada = Nothing
                dtFimTurnoVeioDescanso = Nothing
                intTipoHorario = 0
                lngHorarioAnt = 0
                lngHorarioAnt2 = 0
                lngHorarioAnt3 = 0
                blnTemHorario = False
                strOficina = ""
                ' Only slot 1 of ArrExtras is used here, as the single active extra and subsidy
                ' record of the day. Its subsidy codes, active flags, Descanso and dtMaximoHoras
                ' are cleared so that nothing carries over from the previous day.
                ArrExtras(1).CodigoSubsidio = 0
                ArrExtras(1).CodigoSubsidio2 = 0
                ArrExtras(1).ExtraActivo = 0
                ArrExtras(1).SubsidioActivo = 0
                ArrExtras(1).Descanso = 0
                ArrExtras(1).dtMaximoHoras = Nothing
                UltimoPontoSaida = Nothing
                TipoCodigoFalta = 0
                ' dtToleranciaDiaDia restarts at Date.MinValue each day and is refilled from the
                ' day's ToleranciaDia values.
                dtToleranciaDiaDia = Nothing
                blnEmDescanso = False
                dtAlmocoAuto = Nothing
                ' Seeds dtInicioSubturno from the opening row. On the SQL path only start rows
                ' carry a non-null HoraInicioSubTurno, and the value is refreshed again near the
                ' end of each row.
                If Not IsDBNull(dtDados.Rows(intLinha)("HoraInicioSubTurno")) Then
                    dtInicioSubturno = dtDados.Rows(intLinha)("HoraInicioSubTurno")
                Else
                    dtInicioSubturno = Nothing
                End If
                ' strUnidadeTempo restarts at "0" and is then overwritten by any non-null
                ' UnidadeTempo. Ponto rows select Null, so they inherit the schedule rows' value.
                ' A value of "2" marks entries in column 8, blocks the gap merge, and stops a
                ' subsidy start from setting SubsidioActivo.
                strUnidadeTempo = "0"
                dtMinimoHorasDia = Nothing
                dtToleranciaDia = Nothing
                strToleranciaDiaCod = ""
                ' TurnoData is looked up with the negated employee number as Turno, so employee 42
                ' is queried as Turno -42 on dtDataAux. When the ToleranciaDia of that Horario is
                ' non-empty, it later replaces the ToleranciaDia read from the rows.
                strNumEmpregado = CStr(varNumeroEmpregado * -1)
                strToleranciaDiaCod = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar("Select Horarios.ToleranciaDia From Horarios Where Horarios.Horario=(Select TurnoData.Horario From TurnoData Where TurnoData.Turno=" & _
                                strNumEmpregado & " And " & strDelimitadorData & Format(dtDataAux, "yyyy-MM-dd") & strDelimitadorData & _
                                " Between TurnoData.DataInicio And TurnoData.DataFim)")
                ' intOcorrencia is passed to InserirArrFaltas by several calls and is set near the
                ' end of the loop from CodigoFalta. dtTotalFaltas collects the declined gaps of
                ' the new day.
                intOcorrencia = 0
                dtTotalFaltas = Nothing
            End If
            If Not IsDBNull(dtDados.Rows(intLinha)("UnidadeTempo")) Then
                strUnidadeTempo = dtDados.Rows(intLinha)("UnidadeTempo")
            End If
            ' Schedule times ending in :59 or :29 move one minute forward, so 12:59 becomes 13:00
            ' and 17:29 becomes 17:30; Ponto rows are not touched. The same shift is applied when
            ' dtLastEntrada takes this time, so both ends of an interval use the adjusted value.
            dtHora = dtDados.Rows(intLinha)("Hora")
            If (Minute(dtHora) = 59 Or Minute(dtHora) = 29) And dtDados.Rows(intLinha)("Tipo") = "H" Then
                dtHora = DateAdd(DateInterval.Minute, 1, dtHora)
            End If
            ' A null MaximoHoras becomes Date.MinValue, which formats as 00:00 in the TipoHoras -1
            ' excess tests below.
            If Not IsDBNull(dtDados.Rows(intLinha)("MaximoHoras")) Then
                dtMaximoHoras = dtDados.Rows(intLinha)("MaximoHoras")
            Else
                dtMaximoHoras = Nothing
            End If
            ' First case: while inside the schedule window (or carried over by blnDiaPosterior)
            ' and with no later Ponto row found, the time from the previous row is a candidate gap
            ' in dtTempoCorrido. The current row must be either a later 'P' start or any later 'H'
            ' row. With the window opening at 08:00 and the first Ponto row at 08:20, the gap is
            ' 00:20 from 08:00.
            If (blnDentroHorario Or blnDiaPosterior) And Not blnTemPontoMaior And ((dtDados.Rows(intLinha)("Tipo") = "P" And dtDados.Rows(intLinha)("EntSaida") = 1 And dtDados.Rows(intLinha)("Hora") > dtLastEntrada) Or (dtDados.Rows(intLinha)("Tipo") = "H" And strTipoTemPonto = "H" And dtDados.Rows(intLinha)("Hora") > dtLastEntrada) Or (dtDados.Rows(intLinha)("Tipo") = "H" And strTipoTemPonto = "P" And dtDados.Rows(intLinha)("Hora") > dtLastEntrada)) Then
                blnDiaPosterior = False
                dtTempoCorrido = Nothing

                ' The flexible limit is set for TipoHorario 3 as start plus Flexibilidade. A start
                ' at 08:00 with 01:00 of flexibility gives 09:00. A row at 09:30 after a last time
                ' of 08:00 then yields 00:30 counted from 09:00. A row at 08:45 yields nothing and
                ' keeps the limit. When a function is active and bytFaltaSoPlataformaFixa is off,
                ' the gap is measured from the last time instead.
                If dtFimTurnoVeioDescanso > Date.MinValue Then
                    If dtDados.Rows(intLinha)("Hora") > dtFimTurnoVeioDescanso And dtLastEntrada <= dtFimTurnoVeioDescanso Then
                        If intFuncaoAlmoco > 0 And Not bytFaltaSoPlataformaFixa Then
                            dtTempoCorrido = LordaVex.FuncoesWeb.DateTimeDif(dtLastEntrada, dtHora)
                        Else
                            dtTempoCorrido = LordaVex.FuncoesWeb.DateTimeDif(dtFimTurnoVeioDescanso, dtHora)
                            dtLastEntrada = dtFimTurnoVeioDescanso
                        End If
                        dtFimTurnoVeioDescanso = Nothing
                    ElseIf dtDados.Rows(intLinha)("Hora") > dtFimTurnoVeioDescanso Or (Not bytFaltaSoPlataformaFixa And (dtDados.Rows(intLinha)("Funcao") > 0 And InStr(strListaFaltasTipo2 & " ", Str(dtDados.Rows(intLinha)("Funcao")) & " ") > 0)) Then
                        ' Here the limit was passed without the previous row sitting before it, or
                        ' the row's Funcao is in the TipoFalta 2 list, so the full gap counts.
                        ' blnDiaPosterior keeps the next row in the first case when a function is
                        ' active and this row is 'H'.
                        blnDiaPosterior = intFuncaoAlmoco > 0 And dtDados.Rows(intLinha)("Tipo") <> "P"
                        dtTempoCorrido = LordaVex.FuncoesWeb.DateTimeDif(dtLastEntrada, dtHora)
                        dtFimTurnoVeioDescanso = Nothing
                    End If
                ElseIf dtDados.Rows(intLinha)("TipoHorario") = 4 And Not dtMinimoHorasDiaAnt = Date.MinValue And LordaVex.FuncoesWeb.DateTimeDif(dtLastEntrada, dtHora) > dtMinimoHorasDiaAnt Then
                    ' For TipoHorario 4, a gap longer than dtMinimoHorasDiaAnt is capped at it, so
                    ' a 05:00 gap with a 04:00 minimum records 04:00.
                    dtTempoCorrido = dtMinimoHorasDiaAnt
                ElseIf dtDados.Rows(intLinha)("TipoHorario") <= 3 And intTipoHorario <= 3 Then
                    dtTempoCorrido = LordaVex.FuncoesWeb.DateTimeDif(dtLastEntrada, dtHora)
                    ' blnDiaPosterior set here lets the next row re-enter the first case even
                    ' after a schedule end clears blnDentroHorario.
                    blnDiaPosterior = intFuncaoAlmoco > 0 And dtDados.Rows(intLinha)("Tipo") <> "P"
                Else
                    dtTempoCorrido = LordaVex.FuncoesWeb.DateTimeDif(dtLastEntrada, dtHora)
                End If

                ' A gap is recorded only when temFalta returns False for that employee, start and
                ' length. When it returns True and blntemFaltaJustificada is set, the length goes
                ' to column 7 of the current ArrFaltas row and lngHorarioAnt to intTotaldiaFaltas
                ' column 9 instead.
                If dtTempoCorrido > Date.MinValue Then
                    dtInicioFalta = dtLastEntrada
                    If Not LordaVex.FuncoesWeb.temFalta(varNumeroEmpregado, dtInicioFalta, dtTempoCorrido, blntemFaltaJustificada, strUnidadeTempo) Then
                        ' dtAuxTolerancia is refreshed from an ordinary period end, so
                        ' InserirArrFaltas receives the tolerance of the period that the gap
                        ' closes.
                        If dtDados.Rows(intLinha)("Tipo") = "H" And dtDados.Rows(intLinha)("EntSaida") = 0 And dtDados.Rows(intLinha)("TipoHoras") = 0 Then
                            If Not IsDBNull(dtDados.Rows(intLinha)("Tolerancia")) Then
                                dtAuxTolerancia = CDate(Format(dtDados.Rows(intLinha)("Tolerancia"), "HH:mm"))
                            Else
                                dtAuxTolerancia = Nothing
                            End If
                        End If
                        If Not IsDBNull(dtDados.Rows(intLinha)("OficinaHorario")) Then
                            strOficinaHorario = dtDados.Rows(intLinha)("OficinaHorario")
                        Else
                            strOficinaHorario = ""
                        End If
                        ' Merge rule: the previous row was 'H', the current entry is flagged 1 in
                        ' intTotaldiaFaltas column 5 and already has an end time, there is no
                        ' OficinaHorario, and unit "2" is not in use. Then the gap extends that
                        ' entry: its end moves to dtHora and the gap is added to its column 3
                        ' length. Otherwise, for TipoHorario 3 or less, a new entry is inserted.
                        If strTipoTemPonto = "H" And intTotaldiaFaltas(indiceFaltas, 5) = 1 And ArrFaltas(indiceFaltas, 2) > Date.MinValue And strOficinaHorario = "" And Not strUnidadeTempo = "2" Then
                            ArrFaltas(indiceFaltas, 2) = dtHora
                            ArrFaltas(indiceFaltas, 3) = LordaVex.FuncoesWeb.SomaHoras(ArrFaltas(indiceFaltas, 3), dtTempoCorrido, 1)
                        ElseIf dtDados.Rows(intLinha)("TipoHorario") <= 3 And intTipoHorario <= 3 Then
                            ' The function passed is intFuncaoAlmoco or, when that is 0, the
                            ' previous row's value. If InserirArrFaltas returns False, the gap cut
                            ' to HH:mm is added to dtTotalFaltas, which is subtracted from
                            ' dtToleranciaDiaDia when the day closes.
                            If Not InserirArrFaltas(ArrFaltas, dtInicioFalta, dtHora, dtTempoCorrido, IIf(intFuncaoAlmoco = 0, intFuncaoAlmocoAnt, intFuncaoAlmoco), dtDados.Rows(intLinha)("Funcao"), dtDados.Rows(intLinha)("Tipo"), indiceFaltas, dtAuxTolerancia, 1, 0, True, False, intOcorrencia, strUnidadeTempo, lngHorarioAnt, dtMinimoHorasDiaAnt) Then
                                dtTotalFaltas = LordaVex.FuncoesWeb.SomaHoras(dtTotalFaltas, CDate(Format(dtTempoCorrido, "HH:mm")), 1)
                            End If
                        End If
                    ElseIf blntemFaltaJustificada Then
                        ArrFaltas(indiceFaltas, 7) = dtTempoCorrido
                        intTotaldiaFaltas(indiceFaltas, 9) = lngHorarioAnt
                    End If

                    ' Unit "2" marks the current entry with 2 in intTotaldiaFaltas column 8.
                    If strUnidadeTempo = "2" Then
                        intTotaldiaFaltas(indiceFaltas, 8) = 2
                    End If
                End If
            ElseIf (blnEmDescanso Or blnEntradaNormal) And (dtDados.Rows(intLinha)("Tipo") = "P" And dtDados.Rows(intLinha)("EntSaida") = 1 And dtHora > dtLastEntrada) And Hour(dtLastEntrada) > 0 Then
                ' Pauses: after a rest start or a normal entry, a later 'P' start ends a pause
                ' that began at dtLastEntrada, provided that time's hour is not 0. Up to three
                ' pauses fill slots (0,0/1), (0,3/4) and (1,0/1), and each length is added to
                ' dtAlmocoAuto. A previous row at 12:00 and a 'P' start at 12:45 give (0,0)=12:00
                ' and (0,1)=00:45.
                If ArrTempoAlmoco(0, 0) = Date.MinValue Then
                    ArrTempoAlmoco(0, 0) = dtLastEntrada
                    ArrTempoAlmoco(0, 1) = CDate(Format(LordaVex.FuncoesWeb.DateTimeDif(dtLastEntrada, dtHora), "HH:mm"))
                    ' intArrTempoAlmoco row 0 column 5 flags the pause and column 6 keeps its
                    ' function when no later Ponto row exists after a normal entry. The type 6
                    ' inserts below pass column 6 as the function.
                    If Not blnTemPontoMaior And blnEntradaNormal Then
                        intArrTempoAlmoco(0, 5) = 1
                        intArrTempoAlmoco(0, 6) = intFuncaoAlmoco
                    End If
                    dtAlmocoAuto = CDate(Format(LordaVex.FuncoesWeb.SomaHoras(dtAlmocoAuto, ArrTempoAlmoco(0, 1), 1), "HH:mm"))
                Else
                    If ArrTempoAlmoco(0, 3) = Date.MinValue Then
                        ArrTempoAlmoco(0, 3) = dtLastEntrada
                        ArrTempoAlmoco(0, 4) = LordaVex.FuncoesWeb.DateTimeDif(dtLastEntrada, dtHora)
                        dtAlmocoAuto = CDate(Format(LordaVex.FuncoesWeb.SomaHoras(dtAlmocoAuto, ArrTempoAlmoco(0, 4), 1), "HH:mm"))
                    Else
                        ArrTempoAlmoco(1, 0) = dtLastEntrada
                        ArrTempoAlmoco(1, 1) = LordaVex.FuncoesWeb.DateTimeDif(dtLastEntrada, dtHora)
                        dtAlmocoAuto = CDate(Format(LordaVex.FuncoesWeb.SomaHoras(dtAlmocoAuto, ArrTempoAlmoco(1, 1), 1), "HH:mm"))
                    End If
                    If Not blnTemPontoMaior And blnEntradaNormal Then
                        intArrTempoAlmoco(0, 5) = 1
                        intArrTempoAlmoco(0, 6) = intFuncaoAlmoco
                    End If
                End If
            ElseIf (blnEmDescanso And Not blnEntradaNormal And Not blnTemPontoMaior) And (dtDados.Rows(intLinha)("Tipo") = "H" And dtDados.Rows(intLinha)("EntSaida") = 0 And dtHora > dtLastEntrada) And Hour(dtLastEntrada) > 0 Then
                ' The rest period's schedule end closes the pause at the schedule time when no
                ' Ponto row did. For TipoHorario 4, a second pause is recorded only when
                ' TemPontoMaior finds a row after dtLastEntrada.
                If ArrTempoAlmoco(0, 0) = Date.MinValue Then
                    ArrTempoAlmoco(0, 0) = dtLastEntrada
                    ArrTempoAlmoco(0, 1) = CDate(Format(LordaVex.FuncoesWeb.DateTimeDif(dtLastEntrada, dtHora), "HH:mm"))
                    dtAlmocoAuto = CDate(Format(LordaVex.FuncoesWeb.SomaHoras(dtAlmocoAuto, ArrTempoAlmoco(0, 1), 1), "HH:mm"))
                ElseIf intTipoHorario = 4 Then
                    If TemPontoMaior(varNumeroEmpregado, dtDataAux, dtLastEntrada) Then
                        ArrTempoAlmoco(0, 3) = dtLastEntrada
                        ArrTempoAlmoco(0, 4) = LordaVex.FuncoesWeb.DateTimeDif(dtLastEntrada, dtHora)
                        dtAlmocoAuto = CDate(Format(LordaVex.FuncoesWeb.SomaHoras(dtAlmocoAuto, ArrTempoAlmoco(0, 4), 1), "HH:mm"))
                    End If
                Else
                    ArrTempoAlmoco(0, 3) = dtLastEntrada
                    ArrTempoAlmoco(0, 4) = LordaVex.FuncoesWeb.DateTimeDif(dtLastEntrada, dtHora)
                    dtAlmocoAuto = CDate(Format(LordaVex.FuncoesWeb.SomaHoras(dtAlmocoAuto, ArrTempoAlmoco(0, 4), 1), "HH:mm"))
                End If
            ElseIf (blnEntradaNormal And Not blnTemPontoMaior) And (dtDados.Rows(intLinha)("Tipo") = "H" And dtDados.Rows(intLinha)("EntSaida") = 0 And dtHora > dtLastEntrada) Then
                ' After a normal entry, a schedule end fills the first slot. Otherwise it fills
                ' the second slot, but only when the active function is not in the TipoFalta 2
                ' list, and that second slot is not added to dtAlmocoAuto.
                If ArrTempoAlmoco(0, 0) = Date.MinValue Then
                    ArrTempoAlmoco(0, 0) = dtLastEntrada
                    ArrTempoAlmoco(0, 1) = CDate(Format(LordaVex.FuncoesWeb.DateTimeDif(dtLastEntrada, dtHora), "HH:mm"))
                    dtAlmocoAuto = CDate(Format(LordaVex.FuncoesWeb.SomaHoras(dtAlmocoAuto, ArrTempoAlmoco(0, 1), 1), "HH:mm"))
                    If Not blnTemPontoMaior And strTipoTemPonto = "H" Then
                        intArrTempoAlmoco(0, 5) = 1
                    End If
                ElseIf InStr(strListaFaltasTipo2 & " ", Str(intFuncaoAlmoco) & " ") = 0 Then
                    ArrTempoAlmoco(0, 3) = dtLastEntrada
                    ArrTempoAlmoco(0, 4) = LordaVex.FuncoesWeb.DateTimeDif(dtLastEntrada, dtHora)
                End If
            ElseIf Not blnTemPontoMaior And dtDados.Rows(intLinha)("Tipo") = "H" And strTipoTemPonto = "H" And dtDados.Rows(intLinha)("TipoHoras") = -1 And intTipoHorasAnt = -1 And dtDados.Rows(intLinha)("EntSaida") = 0 And intEntSaida = 1 And LordaVex.FuncoesWeb.SomaHoras(dtHora, dtLastEntrada, -1) > CDate(Format(dtMaximoHoras, "HH:mm")) Then
                ' Two consecutive TipoHoras -1 schedule rows, start then end, spanning more than
                ' MaximoHoras: the excess is added to the current ArrFaltas entry when it can be
                ' merged. A 12:00 to 13:30 span with a 01:00 maximum adds 00:30.
                dtTempoCorrido = LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(dtHora, dtLastEntrada, -1), CDate(Format(dtMaximoHoras, "HH:mm")), -1)
                If strTipoTemPonto = "H" And intTotaldiaFaltas(indiceFaltas, 5) = 1 And ArrFaltas(indiceFaltas, 2) > Date.MinValue Then
                    ArrFaltas(indiceFaltas, 2) = dtHora
                    ArrFaltas(indiceFaltas, 3) = LordaVex.FuncoesWeb.SomaHoras(ArrFaltas(indiceFaltas, 3), dtTempoCorrido, 1)
                End If
            ElseIf Not blnTemPontoMaior And dtDados.Rows(intLinha)("Tipo") = "H" And strTipoTemPonto = "H" And dtDados.Rows(intLinha)("TipoHoras") = -1 And intTipoHorasAnt >= 1 And dtDados.Rows(intLinha)("EntSaida") = 0 And LordaVex.FuncoesWeb.SomaHoras(dtHora, dtPontoAnterior, -1) > CDate(Format(dtMaximoHoras, "HH:mm")) Then
                ' The same excess applies when the row before had TipoHoras 1 or more, but it is
                ' measured from dtPontoAnterior, the row two back. It is added only when the
                ' current entry's end is at or after dtHora.
                dtTempoCorrido = LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(dtHora, dtPontoAnterior, -1), CDate(Format(dtMaximoHoras, "HH:mm")), -1)
                If strTipoTemPonto = "H" And intTotaldiaFaltas(indiceFaltas, 5) = 1 And ArrFaltas(indiceFaltas, 2) >= dtHora Then
                    ArrFaltas(indiceFaltas, 3) = LordaVex.FuncoesWeb.SomaHoras(ArrFaltas(indiceFaltas, 3), dtTempoCorrido, 1)
                End If
            ElseIf Not blnTemPontoMaior And dtLastEntrada > Date.MinValue And Not dtHora = dtLastEntrada And Hour(dtLastEntrada) > 0 And blnEmDescanso Then
                ' Fallback inside a rest period: the interval from the previous row overwrites
                ' slot (0,0)/(0,1) without touching dtAlmocoAuto.
                ArrTempoAlmoco(0, 0) = dtLastEntrada
                ArrTempoAlmoco(0, 1) = CDate(Format(LordaVex.FuncoesWeb.DateTimeDif(dtLastEntrada, dtHora), "HH:mm"))
                If Not blnTemPontoMaior And strTipoTemPonto = "H" Then
                    intArrTempoAlmoco(0, 5) = 1
                End If
            End If

            ' dtTempoCorrido still holds this row's gap here, so the current ArrFaltas row gets
            ' OficinaHorario only when a gap was found. Clearing it next stops the extra block
            ' below from reusing it.
            If dtTempoCorrido > Date.MinValue And Not IsDBNull(dtDados.Rows(intLinha)("OficinaHorario")) Then
                StrArrFaltas(indiceFaltas, 0) = dtDados.Rows(intLinha)("OficinaHorario")
            End If

            dtTempoCorrido = Nothing

            ' An ordinary schedule start (TipoHoras 0, not a rest) opens the window and its end
            ' closes it. At the end, the whole window is inserted with MinimoHoras as its length
            ' when three things hold: the day has a Horario2, the current ArrFaltas row has no
            ' start yet, and no later Ponto row exists. indiceFaltas then moves on, so the next
            ' gap opens a new row.
            If dtDados.Rows(intLinha)("Tipo") = "H" And dtDados.Rows(intLinha)("TipoHoras") = 0 And Not dtDados.Rows(intLinha)("Descanso") And dtDados.Rows(intLinha)("EntSaida") = 1 Then
                dtDataHoraInicioHorario = dtHora
            End If
            If dtDados.Rows(intLinha)("Tipo") = "H" And dtDados.Rows(intLinha)("TipoHoras") = 0 And Not dtDados.Rows(intLinha)("Descanso") And dtDados.Rows(intLinha)("EntSaida") = 0 Then
                dtDataHoraFimHorario = dtHora
                If IsDBNull(dtDados.Rows(intLinha)("Horario2")) Then
                    lngHorarioAnt2 = 0
                Else
                    lngHorarioAnt2 = dtDados.Rows(intLinha)("Horario2")
                End If
                If ArrFaltas(indiceFaltas, 1) = Date.MinValue And Not blnTemPontoMaior And Not lngHorarioAnt2 = 0 Then
                    InserirArrFaltas(ArrFaltas, dtDataHoraInicioHorario, dtDataHoraFimHorario, dtDados.Rows(intLinha)("MinimoHoras"), intFuncaoAlmoco, dtDados.Rows(intLinha)("Funcao"), dtDados.Rows(intLinha)("Tipo"), indiceFaltas, dtAuxTolerancia, 1, TipoCodigoFalta, True, False, 0, strUnidadeTempo, lngHorarioAnt, dtMinimoHorasDiaAnt)
                    indiceFaltas = indiceFaltas + 1
                End If
                ' dtMinimoHorasDia sums the MinimoHoras of each window ended during the day, so
                ' two windows of 04:00 make 08:00. blnEmDescanso is cleared at each window end.
                If Not IsDBNull(dtDados.Rows(intLinha)("MinimoHoras")) Then
                    dtMinimoHorasDia = LordaVex.FuncoesWeb.SomaHoras(dtMinimoHorasDia, dtDados.Rows(intLinha)("MinimoHoras"), 1)
                End If
                blnEmDescanso = False
            End If

            ' Extra and subsidy intervals: these run while an extra is active and this row comes
            ' after dtLastEntrada. One of three conditions must also hold: a later Ponto row
            ' exists, the active record is a rest period, or a normal entry was seen. The interval
            ' normally runs from dtLastEntrada to this row.
            If blnExtraActivo And (blnTemPontoMaior Or ArrExtras(1).Descanso Or blnEntradaNormal) And dtHora > dtLastEntrada And (ArrExtras(1).ExtraActivo > 0 Or ArrExtras(1).SubsidioActivo > 0) And (Not (intTipoHorasAnt = -1 And dtDados.Rows(intLinha)("TipoHoras") = -1) Or blnExtraActivo) Then
                ' When the previous row was 'P' inside a rest period, current or just replaced,
                ' the interval begins one row earlier, at dtPontoAnterior.
                If strTipoTemPonto = "P" And (ArrExtras(1).Descanso Or intDescansoAnterior) Then
                    dtLastEntrada = dtPontoAnterior
                End If
                ' dtLimiteExtra is the threshold handed to InserirArrExtras. Inside rest periods
                ' it is one second, so almost any length passes; otherwise it is the global
                ' LimiteInferiorTempoExtra.
                If ArrExtras(1).Descanso <> 0 Then
                    dtLimiteExtra = TimeSerial(0, 0, 1)
                Else
                    dtLimiteExtra = dtLimiteInferiorTempoExtra
                End If
                ' Between two TipoHoras -1 rows, the rest period's MaximoHoras is subtracted when
                ' the Escalao's DescontarAlmoco is nonzero, so 12:00 to 14:00 with a 01:00 maximum
                ' leaves 01:00. Otherwise the full span counts, with the one-second threshold.
                If (blnExtraActivo And intTipoHorasAnt = -1) And dtDados.Rows(intLinha)("TipoHoras") = -1 Then
                    If LordaVex.FuncoesWeb.LerCampoTabela("EspecialidadesEscaloes", "DescontarAlmoco", "Escalao=" & ArrExtras(1).CodigoExtra, 0) <> 0 Then
                        dtTempoCorrido = LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(dtHora, dtLastEntrada, -1), CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")), -1)
                    Else
                        dtLimiteExtra = TimeSerial(0, 0, 1)
                        dtTempoCorrido = LordaVex.FuncoesWeb.DateTimeDif(dtLastEntrada, dtHora)
                    End If
                Else
                    dtTempoCorrido = LordaVex.FuncoesWeb.DateTimeDif(dtLastEntrada, dtHora)
                End If
                ' The interval is dropped when the active record has a maximum below the rest
                ' maximum in ArrTempoAlmoco(0, 8) and the interval is longer than that maximum.
                If ArrExtras(1).dtMaximoHoras > Date.MinValue And ArrExtras(1).dtMaximoHoras < ArrTempoAlmoco(0, 8) And dtTempoCorrido > ArrExtras(1).dtMaximoHoras Then
                    dtTempoCorrido = Nothing
                End If
                ' Recording needs a positive length plus one of these: a 'P' row, no window start
                ' yet, an even NumPicagensDia, an already closed window, a non-ordinary 'H' row,
                ' or an extra or subsidy flag of 1.
                If dtTempoCorrido > Date.MinValue And (dtDados.Rows(intLinha)("Tipo") = "P" Or dtDataHoraInicioHorario = Date.MinValue Or NumPicagensDia Mod 2 = 0 Or (dtDados.Rows(intLinha)("Tipo") = "H" And dtDataHoraFimHorario > Date.MinValue) Or (dtDados.Rows(intLinha)("Tipo") = "H" And dtDados.Rows(intLinha)("TipoHoras") <> 0) Or (dtDados.Rows(intLinha)("Tipo") = "H" And (ArrExtras(1).ExtraActivo = 1 Or ArrExtras(1).SubsidioActivo = 1))) Then
                    dtInicioExtra = dtLastEntrada
                    If ArrExtras(1).ExtraActivo = 1 Then
                        ' Suppose the active maximum equals the rest maximum and a first pause
                        ' exists that reached it, or intExtraPeriodoDescanso is 1. Then no extra
                        ' is added, and a current ArrExtrasDia row holding that maximum in column
                        ' 6 has column 3 cleared.
                        If ArrExtras(1).dtMaximoHoras = ArrTempoAlmoco(0, 8) And Not ArrTempoAlmoco(0, 1) = Date.MinValue And (ArrTempoAlmoco(0, 1) >= ArrExtras(1).dtMaximoHoras Or intExtraPeriodoDescanso = 1) Then
                            If ArrExtrasDia(indiceExtras, 6) = ArrExtras(1).dtMaximoHoras Then
                                ArrExtrasDia(indiceExtras, 3) = Nothing
                            End If
                        Else
                            ' Subturn rule for codes listed in strInstrucEsc: when the last time
                            ' of day is 12:00 or later and earlier than dtInicioSubturno, the
                            ' start moves forward by dtInicioSubturno and the length is recomputed
                            ' up to dtHora. TimeSerial drops the date, so only clock times are
                            ' compared.
                            If Not strInstrucEsc = "" And Not InStr("," & strInstrucEsc & ",", "," & CStr(ArrExtras(1).CodigoExtra) & ",") = 0 And TimeSerial(Hour(dtLastEntrada), Minute(dtLastEntrada), 0) >= #12:00:00 PM# Then
                                If TimeSerial(Hour(dtLastEntrada), Minute(dtLastEntrada), 0) < LordaVex.FuncoesWeb.SomaHoras(dtLastEntrada, dtInicioSubturno, 1) Then
                                    If TimeSerial(Hour(dtLastEntrada), Minute(dtLastEntrada), 0) < dtInicioSubturno Then
                                        dtInicioExtra = LordaVex.FuncoesWeb.SomaHoras(dtLastEntrada, dtInicioSubturno, 1)
                                        dtTempoCorrido = LordaVex.FuncoesWeb.SomaHoras(dtHora, dtInicioExtra, -1)
                                    End If
                                End If
                            End If
                            ' Only forward intervals are recorded, and blnArredondaExtra asks for
                            ' rounding unless the day had a normal entry. After a normal entry on
                            ' an 'H' row, the start is pulled back to dtPontoAnterior when the
                            ' current extra row ends at or before that time. In the
                            ' InserirArrExtras calls, type 2 marks extras and type 3 marks
                            ' subsidies.
                            If dtInicioExtra < dtHora Then
                                blnArredondaExtra = Not blnEntradaNormal
                                If (dtInicioExtra = dtLastEntrada And blnEntradaNormal And dtPontoAnterior > Date.MinValue) And dtDados.Rows(intLinha)("Tipo") = "H" Then
                                    If ArrExtrasDia(indiceExtras, 2) > Date.MinValue And ArrExtrasDia(indiceExtras, 2) <= dtPontoAnterior Then
                                        dtInicioExtra = dtPontoAnterior
                                        dtTempoCorrido = LordaVex.FuncoesWeb.SomaHoras(dtHora, dtInicioExtra, -1)
                                    End If
                                End If
                                InserirArrExtras(ArrExtrasDia, intTotaldiaextras, dtInicioExtra, dtHora, dtTempoCorrido, 0, dtDados.Rows(intLinha)("Funcao"), dtDados.Rows(intLinha)("Tipo"), indiceExtras, dtLimiteExtra, 2, ArrExtras(1).CodigoExtra, blnArredondaExtra, False, 0, ArrExtras2, strUnidadeTempo, lngHorarioAnt, dtMinimoHorasDiaAnt)
                            End If
                        End If
                    End If
                    If ArrExtras(1).SubsidioActivo = 1 Then
                        If Not strInstrucEsc = "" And Not InStr("," & strInstrucEsc & ",", "," & CStr(ArrExtras(1).CodigoSubsidio) & ",") = 0 And TimeSerial(Hour(dtLastEntrada), Minute(dtLastEntrada), 0) >= #12:00:00 PM# Then
                            If TimeSerial(Hour(dtLastEntrada), Minute(dtLastEntrada), 0) < LordaVex.FuncoesWeb.SomaHoras(dtLastEntrada, dtInicioSubturno, 1) Then
                                If TimeSerial(Hour(dtLastEntrada), Minute(dtLastEntrada), 0) < dtInicioSubturno Then
                                    dtInicioExtra = LordaVex.FuncoesWeb.SomaHoras(dtLastEntrada, dtInicioSubturno, 1)
                                    If dtInicioExtra < dtHora Then
                                        dtTempoCorrido = LordaVex.FuncoesWeb.SomaHoras(dtHora, dtInicioExtra, -1)
                                    Else
                                        dtInicioExtra = dtLastEntrada
                                    End If
                                End If
                            End If
                        End If
                        ' The empty Then skips recording when the subsidy code is a subturn code
                        ' and its start, at 12:00 or later, is still before dtInicioSubturno.
                        ' Otherwise the subsidy is recorded with the global threshold, and a set
                        ' CodigoSubsidio2 receives the same interval.
                        If Not strInstrucEsc = "" And Not InStr("," & strInstrucEsc & ",", "," & CStr(ArrExtras(1).CodigoSubsidio) & ",") = 0 And TimeSerial(Hour(dtInicioExtra), Minute(dtInicioExtra), 0) >= #12:00:00 PM# And dtInicioSubturno > TimeSerial(Hour(dtInicioExtra), Minute(dtInicioExtra), 0) Then
                        Else
                            blnArredondaExtra = Not blnEntradaNormal
                            If (dtInicioExtra = dtLastEntrada And blnEntradaNormal And dtPontoAnterior > Date.MinValue) And dtDados.Rows(intLinha)("Tipo") = "H" Then
                                If ArrExtrasDia(indiceExtras, 2) > Date.MinValue And ArrExtrasDia(indiceExtras, 2) <= dtPontoAnterior Then
                                    dtInicioExtra = dtPontoAnterior
                                    dtTempoCorrido = LordaVex.FuncoesWeb.SomaHoras(dtHora, dtInicioExtra, -1)
                                End If
                            End If
                            InserirArrExtras(ArrExtrasDia, intTotaldiaextras, dtInicioExtra, dtHora, dtTempoCorrido, 0, dtDados.Rows(intLinha)("Funcao"), dtDados.Rows(intLinha)("Tipo"), indiceExtras, dtLimiteInferiorTempoExtra, 3, ArrExtras(1).CodigoSubsidio, True, False, 0, ArrExtras2, strUnidadeTempo, lngHorarioAnt, dtMinimoHorasDiaAnt)
                            If ArrExtras(1).CodigoSubsidio2 <> 0 Then
                                InserirArrExtras(ArrExtrasDia, intTotaldiaextras, dtInicioExtra, dtHora, dtTempoCorrido, 0, dtDados.Rows(intLinha)("Funcao"), dtDados.Rows(intLinha)("Tipo"), indiceExtras, dtLimiteInferiorTempoExtra, 3, ArrExtras(1).CodigoSubsidio2, True, False, 0, ArrExtras2, strUnidadeTempo, lngHorarioAnt, dtMinimoHorasDiaAnt)
                            End If
                        End If
                    End If
                End If
                dtTempoCorrido = Nothing
            End If

            ' A start row with TipoHoras 1 or more opens a record. With an extra already active it
            ' becomes a subsidy, and a code different from an existing subsidy goes to
            ' CodigoSubsidio2. So with extra 3 active, start rows 5 and then 7 give CodigoSubsidio
            ' 5 and CodigoSubsidio2 7. Otherwise it becomes the extra, and intDescansoAnterior
            ' keeps the previous Descanso for the check above.
            If dtDados.Rows(intLinha)("TipoHoras") > 0 And dtDados.Rows(intLinha)("EntSaida") = 1 Then
                If ArrExtras(1).ExtraActivo = 1 Then
                    If Not ArrExtras(1).CodigoSubsidio = 0 And ArrExtras(1).CodigoSubsidio <> dtDados.Rows(intLinha)("TipoHoras") Then
                        ArrExtras(1).CodigoSubsidio2 = dtDados.Rows(intLinha)("TipoHoras")
                    Else
                        ArrExtras(1).CodigoSubsidio = dtDados.Rows(intLinha)("TipoHoras")
                    End If
                    If strUnidadeTempo <> "2" Then
                        ArrExtras(1).SubsidioActivo = dtDados.Rows(intLinha)("EntSaida")
                    End If
                    ArrExtras(1).Descanso = dtDados.Rows(intLinha)("Descanso")
                    If Not IsDBNull(dtDados.Rows(intLinha)("MaximoHoras")) Then
                        ArrExtras(1).dtMaximoHoras = CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm"))
                    End If
                Else
                    ArrExtras(1).CodigoExtra = dtDados.Rows(intLinha)("TipoHoras")
                    ArrExtras(1).ExtraActivo = dtDados.Rows(intLinha)("EntSaida")
                    intDescansoAnterior = ArrExtras(1).Descanso
                    ArrExtras(1).Descanso = dtDados.Rows(intLinha)("Descanso")
                    If Not IsDBNull(dtDados.Rows(intLinha)("MaximoHoras")) Then
                        ArrExtras(1).dtMaximoHoras = CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm"))
                    End If
                End If
            End If

            ' Window membership is set by an ordinary start or a rest end, and cleared by an
            ' ordinary end or a rest start. TipoHorario 4 never counts as inside. Otherwise the
            ' row is inside when no end has been seen, when it lies before the end, or when the
            ' window start is later than the recorded end. An equal start and end also count when
            ' the end's hour is not 0.
            If ((dtDados.Rows(intLinha)("Tipo") = "H" And Not dtDados.Rows(intLinha)("Descanso") And dtDados.Rows(intLinha)("EntSaida") = 1) Or (dtDados.Rows(intLinha)("Tipo") = "H" And dtDados.Rows(intLinha)("Descanso") And dtDados.Rows(intLinha)("EntSaida") = 0)) And dtDados.Rows(intLinha)("TipoHoras") <= 0 Then
                ' TipoHorario 3 with a Flexibilidade sets the flexible limit
                ' dtFimTurnoVeioDescanso to this time plus the flexibility. HorasSemanais is kept
                ' for inserirFaltasExtras.
                If dtDados.Rows(intLinha)("TipoHorario") = 3 And dtDados.Rows(intLinha)("Flexibilidade") > Date.MinValue Then
                    dtFlexibilidade = CDate(Format(dtDados.Rows(intLinha)("Flexibilidade"), "HH:mm"))
                    sngHorasSemanais = dtDados.Rows(intLinha)("HorasSemanais")
                    dtFimTurnoVeioDescanso = LordaVex.FuncoesWeb.SomaHoras(dtHora, dtFlexibilidade, 1)
                End If
                blnDentroHorario = dtDados.Rows(intLinha)("TipoHorario") <> 4 And (dtDataHoraFimHorario = Date.MinValue Or dtDados.Rows(intLinha)("Hora") < dtDataHoraFimHorario Or dtDataHoraInicioHorario > dtDataHoraFimHorario)
                If Not blnDentroHorario Then
                    blnDentroHorario = dtDados.Rows(intLinha)("TipoHorario") <> 4 And Not Hour(dtDataHoraFimHorario) = 0 And dtDataHoraInicioHorario = dtDataHoraFimHorario
                End If
                ' Until an ordinary period has been seen that day, only TipoHoras 0 rows can open
                ' the window once a previous row exists; blnTemHorario then stays True for the
                ' day.
                If (strTipoTemPonto = "P" Or strTipoTemPonto = "H") And Not blnTemHorario Then
                    blnDentroHorario = blnDentroHorario And dtDados.Rows(intLinha)("TipoHoras") = 0
                End If
                blnTemHorario = blnTemHorario Or dtDados.Rows(intLinha)("TipoHoras") = 0
            ElseIf (dtDados.Rows(intLinha)("Tipo") = "H" And Not dtDados.Rows(intLinha)("Descanso") And dtDados.Rows(intLinha)("EntSaida") = 0 And dtDados.Rows(intLinha)("TipoHoras") = 0) Or (dtDados.Rows(intLinha)("Tipo") = "H" And dtDados.Rows(intLinha)("Descanso") And dtDados.Rows(intLinha)("EntSaida") = 1) Then
                blnDentroHorario = False
            End If

            ' For a 'P' start, a Ponto row's EntSaida is the count of that employee's non-annulled
            ' rows on the date at or before it, taken mod 2. The 1st and 3rd rows are therefore
            ' starts (1), and the 2nd and 4th are ends (0). TemPontoMaior is asked about rows
            ' after this one, and when none is found this time becomes UltimoPontoSaida.
            If dtDados.Rows(intLinha)("Tipo") = "P" And dtDados.Rows(intLinha)("EntSaida") = 1 Then
                blnTemPontoMaior = TemPontoMaior(varNumeroEmpregado, dtDataAux, dtHora)
                If Not blnTemPontoMaior Then
                    UltimoPontoSaida = dtHora
                End If
                ' And binds tighter than Or here. blnSemProgramacao is True for a first Ponto row
                ' with no later one, or whenever no window start has been seen that day.
                blnSemProgramacao = Not blnTemPontoMaior And NumPicagensDia < 1 Or dtDataHoraInicioHorario = Date.MinValue
                dtUltimaEntrada = dtHora
                NumPicagensDia = NumPicagensDia + 1
            ElseIf dtDados.Rows(intLinha)("Tipo") = "P" And dtDados.Rows(intLinha)("EntSaida") = 0 Then
                blnSemProgramacao = False
                blnTemPontoMaior = False
                ' A 'P' end pairs with the last start in dtUltimaEntrada to give effective time.
                dtInicioEfectivo = dtUltimaEntrada
                dtFimEfectivo = dtHora
                ' Schedule type 4 clips effective time to the schedule window. With 08:00 to
                ' 17:00, an entry at 07:30 and exit at 12:00 record 04:00 from 08:00. A pair
                ' that starts before and ends after the window records the whole window.
                If intTipoHorario = 4 Then
                    dtTempoEfectivo = Nothing
                    If dtUltimaEntrada >= dtDataHoraInicioHorario And (dtHora <= dtDataHoraFimHorario Or dtDataHoraFimHorario = Date.MinValue) Or dtDataHoraInicioHorario = dtDataHoraFimHorario Then
                        dtTempoEfectivo = LordaVex.FuncoesWeb.DateTimeDif(dtUltimaEntrada, dtHora)
                    ElseIf dtHora > dtDataHoraInicioHorario And (dtHora <= dtDataHoraFimHorario Or dtDataHoraFimHorario = Date.MinValue) Then
                        dtTempoEfectivo = LordaVex.FuncoesWeb.DateTimeDif(dtDataHoraInicioHorario, dtHora)
                        dtInicioEfectivo = dtDataHoraInicioHorario
                    ElseIf dtUltimaEntrada > dtDataHoraInicioHorario And dtUltimaEntrada < dtDataHoraFimHorario And dtHora > dtDataHoraFimHorario Then
                        dtTempoEfectivo = LordaVex.FuncoesWeb.DateTimeDif(dtUltimaEntrada, dtDataHoraFimHorario)
                        dtFimEfectivo = dtDataHoraFimHorario
                    ElseIf dtUltimaEntrada <= dtDataHoraInicioHorario And dtHora > dtDataHoraFimHorario And dtDataHoraFimHorario > Date.MinValue Then
                        dtTempoEfectivo = LordaVex.FuncoesWeb.DateTimeDif(dtDataHoraInicioHorario, dtDataHoraFimHorario)
                        dtInicioEfectivo = dtDataHoraInicioHorario
                        dtFimEfectivo = dtDataHoraFimHorario
                    End If
                Else
                    ' Outside TipoHorario 4, the raw pair is recorded, so 07:30 to 12:00 records
                    ' 04:30.
                    dtTempoEfectivo = LordaVex.FuncoesWeb.DateTimeDif(dtUltimaEntrada, dtHora)
                End If
                ' Unit "2" marks the effective entry with 2 in column 8. NumPicagensDia counts
                ' Ponto rows of both kinds.
                InserirArrDiaEfectivo(ArrEfectivo, dtInicioEfectivo, dtFimEfectivo, dtTempoEfectivo, dtDados.Rows(intLinha)("Funcao"), dtDados.Rows(intLinha)("Tipo"), indiceEfectivo, Date.MinValue)
                If strUnidadeTempo = "2" Then
                    intTotaldiaEfectivo(indiceEfectivo, 8) = 2
                End If
                NumPicagensDia = NumPicagensDia + 1
            End If

            ' 'H' rows with TipoHoras 1 or more toggle the matching record, together with its
            ' Descanso: a start (EntSaida 1) turns its flag on and an end turns it off.
            If dtDados.Rows(intLinha)("Tipo") = "H" And dtDados.Rows(intLinha)("TipoHoras") >= 1 Then
                If ArrExtras(1).CodigoExtra = dtDados.Rows(intLinha)("TipoHoras") Then
                    ArrExtras(1).ExtraActivo = dtDados.Rows(intLinha)("EntSaida")
                    ArrExtras(1).Descanso = dtDados.Rows(intLinha)("Descanso")
                ElseIf ArrExtras(1).CodigoSubsidio = dtDados.Rows(intLinha)("TipoHoras") Then
                    ArrExtras(1).SubsidioActivo = dtDados.Rows(intLinha)("EntSaida")
                    ArrExtras(1).Descanso = dtDados.Rows(intLinha)("Descanso")
                End If
            End If

            ' blnExtraActivo follows the active extra. It turns on at a 'P' start, when a later
            ' Ponto row exists, or at a rest row carrying an extra. It turns off at a 'P' end,
            ' unless a normal entry was seen and TemPontoMaior still finds a later row.
            If ArrExtras(1).ExtraActivo = 1 And ((dtDados.Rows(intLinha)("Tipo") = "P" And dtDados.Rows(intLinha)("EntSaida") = 1) Or blnTemPontoMaior) Then
                blnExtraActivo = True
            ElseIf ArrExtras(1).ExtraActivo = 1 And (dtDados.Rows(intLinha)("Tipo") = "P" And dtDados.Rows(intLinha)("EntSaida") = 0) Then
                If Not (blnEntradaNormal And TemPontoMaior(varNumeroEmpregado, dtDataAux, dtHora)) Then
                    blnExtraActivo = False
                End If
            ElseIf ArrExtras(1).ExtraActivo = 1 And (dtDados.Rows(intLinha)("Tipo") = "H" And dtDados.Rows(intLinha)("Descanso") = -1 And dtDados.Rows(intLinha)("TipoHoras") > 0) Then
                blnExtraActivo = True
            End If

            ' Rest rows: blnEmDescanso latches on at the rest start, and ArrTempoAlmoco(0, 8)
            ' keeps its MaximoHoras. When a first pause exceeds that maximum, the excess is
            ' recorded. With a paid pause code set, the covered part is inserted first as type 6,
            ' and the type then becomes 7, or 0 without a code 7. A 00:30 maximum and a 00:45
            ' pause from 12:00 give 12:00 to 12:30 as type 6 and 12:30 to 12:45 for the excess.
            If dtDados.Rows(intLinha)("Tipo") = "H" And dtDados.Rows(intLinha)("Descanso") = -1 Then
                If Not blnEmDescanso Then
                    blnEmDescanso = dtDados.Rows(intLinha)("EntSaida") = 1
                End If
                ArrTempoAlmoco(0, 8) = CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm"))
                If Not blnSemProgramacao And (blnEmDescanso Or blnEntradaNormal) And CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")) > Date.MinValue And ArrTempoAlmoco(0, 1) > CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")) Then
                    If dtDados.Rows(intLinha)("TipoHoras") = 0 And Not FaltaPausaPaga = 0 And blnEntradaNormal And intTipoHorasAnt = 0 And (intEntSaida = 1 Or LordaVex.FuncoesWeb.SomaHoras(ArrTempoAlmoco(0, 0), ArrTempoAlmoco(0, 1), 1) < dtDados.Rows(intLinha)("Hora")) Then
                        If LancheSoComFuncao And (intFuncaoAlmoco = intFuncaoLanche Or intFuncaoAlmocoAnt = intFuncaoLanche) Or Not LancheSoComFuncao Then
                            TipoCodigoFalta = 6
                            InserirArrFaltas(ArrFaltas, ArrTempoAlmoco(0, 0), LordaVex.FuncoesWeb.SomaHoras(ArrTempoAlmoco(0, 0), CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")), 1), dtDados.Rows(intLinha)("MaximoHoras"), intArrTempoAlmoco(0, 6), dtDados.Rows(intLinha)("Funcao"), dtDados.Rows(intLinha)("Tipo"), indiceFaltas, dtAuxTolerancia, 1, TipoCodigoFalta, True, False, dtDados.Rows(intLinha)("CodigoFalta"), strUnidadeTempo, lngHorarioAnt, dtMinimoHorasDiaAnt)
                            If FaltaPausaNaoPaga <> 0 Then
                                TipoCodigoFalta = 7
                            Else
                                TipoCodigoFalta = 0
                            End If
                        End If
                    End If
                    ' This If is separate from the one above, so the paid part can be followed by
                    ' the excess. When the first pause began after UltimoPontoSaida, only its
                    ' excess over the maximum is written, running from start plus maximum to start
                    ' plus length.
                    If dtDados.Rows(intLinha)("TipoHoras") = 0 And Not UltimoPontoSaida = Date.MinValue And ArrTempoAlmoco(0, 0) > UltimoPontoSaida Then
                        InserirArrFaltas(ArrFaltas, DateAdd(DateInterval.Minute, Minute(dtDados.Rows(intLinha)("MaximoHoras")), DateAdd(DateInterval.Hour, Hour(dtDados.Rows(intLinha)("MaximoHoras")), ArrTempoAlmoco(0, 0))), LordaVex.FuncoesWeb.SomaHoras(ArrTempoAlmoco(0, 0), ArrTempoAlmoco(0, 1), 1), LordaVex.FuncoesWeb.DateTimeDif(CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")), ArrTempoAlmoco(0, 1)), intFuncaoAlmoco, dtDados.Rows(intLinha)("Funcao"), dtDados.Rows(intLinha)("Tipo"), indiceFaltas, dtAuxTolerancia, 1, TipoCodigoFalta, True, False, intOcorrencia, strUnidadeTempo, lngHorarioAnt, dtMinimoHorasDiaAnt)
                    ElseIf dtDados.Rows(intLinha)("TipoHoras") = 0 And Not FaltaPausaPaga = 0 And blnEntradaNormal And intTipoHorasAnt = 0 And (intEntSaida = 1 Or LordaVex.FuncoesWeb.SomaHoras(ArrTempoAlmoco(0, 0), ArrTempoAlmoco(0, 1), 1) < dtDados.Rows(intLinha)("Hora")) And (LancheSoComFuncao And (intFuncaoAlmoco = intFuncaoLanche Or intFuncaoAlmocoAnt = intFuncaoLanche) Or Not LancheSoComFuncao) Then
                        ' With a paid pause code after a normal entry and the function rule met,
                        ' the first pause's excess plus the whole second pause is written from the
                        ' first start plus the maximum. The function is taken from
                        ' intArrTempoAlmoco(0, 6).
                        InserirArrFaltas(ArrFaltas, DateAdd(DateInterval.Minute, Minute(dtDados.Rows(intLinha)("MaximoHoras")), DateAdd(DateInterval.Hour, Hour(dtDados.Rows(intLinha)("MaximoHoras")), ArrTempoAlmoco(0, 0))), LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(ArrTempoAlmoco(0, 0), CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")), 1), LordaVex.FuncoesWeb.DateTimeDif(CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")), ArrTempoAlmoco(0, 1)), 1), ArrTempoAlmoco(0, 4), 1), LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.DateTimeDif(CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")), ArrTempoAlmoco(0, 1)), ArrTempoAlmoco(0, 4), 1), intArrTempoAlmoco(0, 6), dtDados.Rows(intLinha)("Funcao"), dtDados.Rows(intLinha)("Tipo"), indiceFaltas, dtAuxTolerancia, 1, TipoCodigoFalta, True, False, intOcorrencia, strUnidadeTempo, lngHorarioAnt, dtMinimoHorasDiaAnt)
                    ElseIf dtDados.Rows(intLinha)("TipoHoras") = 0 Then
                        ' In the remaining TipoHoras 0 case, both pauses are written whole from
                        ' the first pause's start, with length (0,1) plus (0,4).
                        InserirArrFaltas(ArrFaltas, ArrTempoAlmoco(0, 0), LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(ArrTempoAlmoco(0, 0), CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")), 1), LordaVex.FuncoesWeb.DateTimeDif(CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")), ArrTempoAlmoco(0, 1)), 1), ArrTempoAlmoco(0, 4), 1), LordaVex.FuncoesWeb.SomaHoras(ArrTempoAlmoco(0, 1), ArrTempoAlmoco(0, 4), 1), intArrTempoAlmoco(0, 6), dtDados.Rows(intLinha)("Funcao"), dtDados.Rows(intLinha)("Tipo"), indiceFaltas, dtAuxTolerancia, 1, TipoCodigoFalta, True, False, 0, strUnidadeTempo, lngHorarioAnt, dtMinimoHorasDiaAnt)
                    ElseIf intTipoHorario = 1 Then
                        ' For rest rows with TipoHoras other than 0, whatever the TipoHorario, the
                        ' first pause's excess plus the whole second pause is written from the
                        ' first start plus the maximum.
                        InserirArrFaltas(ArrFaltas, DateAdd(DateInterval.Minute, Minute(dtDados.Rows(intLinha)("MaximoHoras")), DateAdd(DateInterval.Hour, Hour(dtDados.Rows(intLinha)("MaximoHoras")), ArrTempoAlmoco(0, 0))), LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(ArrTempoAlmoco(0, 0), CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")), 1), LordaVex.FuncoesWeb.DateTimeDif(CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")), ArrTempoAlmoco(0, 1)), 1), ArrTempoAlmoco(0, 4), 1), LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.DateTimeDif(CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")), ArrTempoAlmoco(0, 1)), ArrTempoAlmoco(0, 4), 1), intFuncaoAlmoco, dtDados.Rows(intLinha)("Funcao"), dtDados.Rows(intLinha)("Tipo"), indiceFaltas, dtAuxTolerancia, 1, TipoCodigoFalta, True, False, 0, strUnidadeTempo, lngHorarioAnt, dtMinimoHorasDiaAnt)
                    Else
                        InserirArrFaltas(ArrFaltas, DateAdd(DateInterval.Minute, Minute(dtDados.Rows(intLinha)("MaximoHoras")), DateAdd(DateInterval.Hour, Hour(dtDados.Rows(intLinha)("MaximoHoras")), ArrTempoAlmoco(0, 0))), LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(ArrTempoAlmoco(0, 0), CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")), 1), LordaVex.FuncoesWeb.DateTimeDif(CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")), ArrTempoAlmoco(0, 1)), 1), ArrTempoAlmoco(0, 4), 1), LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.DateTimeDif(CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")), ArrTempoAlmoco(0, 1)), ArrTempoAlmoco(0, 4), 1), intFuncaoAlmoco, dtDados.Rows(intLinha)("Funcao"), dtDados.Rows(intLinha)("Tipo"), indiceFaltas, dtAuxTolerancia, 1, TipoCodigoFalta, True, False, 0, strUnidadeTempo, lngHorarioAnt, dtMinimoHorasDiaAnt)
                    End If
                ElseIf ArrTempoAlmoco(0, 4) > Date.MinValue And (dtDados.Rows(intLinha)("TipoHoras") = -1 Or dtDados.Rows(intLinha)("TipoHoras") = 0) And CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")) > Date.MinValue And Format(LordaVex.FuncoesWeb.SomaHoras(ArrTempoAlmoco(0, 1), ArrTempoAlmoco(0, 4), 1), "HH:mm") > Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm") Then
                    ' Two pauses whose total exceeds the maximum produce an entry near the end of
                    ' the second pause. The HH:mm strings are compared as text, which orders
                    ' correctly because both are zero-padded, so "01:20" is greater than "01:00".
                    InserirArrFaltas(ArrFaltas, LordaVex.FuncoesWeb.SomaHoras(ArrTempoAlmoco(0, 3), LordaVex.FuncoesWeb.DateTimeDif(ArrTempoAlmoco(0, 1), CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm"))), 1), LordaVex.FuncoesWeb.SomaHoras(ArrTempoAlmoco(0, 3), ArrTempoAlmoco(0, 4), 1), LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.DateTimeDif(CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")), ArrTempoAlmoco(0, 4)), ArrTempoAlmoco(0, 1), 1), intFuncaoAlmoco, dtDados.Rows(intLinha)("Funcao"), dtDados.Rows(intLinha)("Tipo"), indiceFaltas, dtAuxTolerancia, 1, 0, True, False, 0, strUnidadeTempo, lngHorarioAnt, dtMinimoHorasDiaAnt)
                    ' A third pause, when present, is written whole.
                    If ArrTempoAlmoco(1, 1) <> Date.MinValue Then
                        InserirArrFaltas(ArrFaltas, ArrTempoAlmoco(1, 0), LordaVex.FuncoesWeb.SomaHoras(ArrTempoAlmoco(1, 0), ArrTempoAlmoco(1, 1), 1), ArrTempoAlmoco(1, 1), intFuncaoAlmoco, dtDados.Rows(intLinha)("Funcao"), dtDados.Rows(intLinha)("Tipo"), indiceFaltas, dtAuxTolerancia, 1, 0, True, False, 0, strUnidadeTempo, lngHorarioAnt, dtMinimoHorasDiaAnt)
                    End If
                ElseIf CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")) > Date.MinValue And Format(LordaVex.FuncoesWeb.SomaHoras(ArrTempoAlmoco(0, 1), ArrTempoAlmoco(0, 4), 1), "HH:mm") > Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm") And dtDados.Rows(intLinha)("TipoHoras") = -1 And blnTemPontoMaior And Not blnSemProgramacao And Not ArrFaltas(indiceFaltas, 2) = dtHora And dtDados.Rows(intLinha)("TipoHorario") < 3 And blnTemHorario Then
                    ' With a later Ponto row, the first pause's excess over the maximum is written
                    ' from its start unless temFalta finds it; a justified one goes to column 7
                    ' instead.
                    If Not LordaVex.FuncoesWeb.temFalta(varNumeroEmpregado, ArrTempoAlmoco(0, 0), LordaVex.FuncoesWeb.SomaHoras(ArrTempoAlmoco(0, 1), CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")), -1), blntemFaltaJustificada, strUnidadeTempo) Then
                        InserirArrFaltas(ArrFaltas, ArrTempoAlmoco(0, 0), LordaVex.FuncoesWeb.SomaHoras(ArrTempoAlmoco(0, 0), LordaVex.FuncoesWeb.DateTimeDif(CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")), ArrTempoAlmoco(0, 1)), 1), LordaVex.FuncoesWeb.DateTimeDif(CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")), ArrTempoAlmoco(0, 1)), intFuncaoAlmoco, dtDados.Rows(intLinha)("Funcao"), dtDados.Rows(intLinha)("Tipo"), indiceFaltas, dtAuxTolerancia, 1, 0, True, False, 0, strUnidadeTempo, lngHorarioAnt, dtMinimoHorasDiaAnt)
                    ElseIf blntemFaltaJustificada Then
                        ArrFaltas(indiceFaltas, 7) = LordaVex.FuncoesWeb.SomaHoras(ArrTempoAlmoco(0, 1), CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")), -1)
                    End If
                ElseIf CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")) > Date.MinValue And Format(LordaVex.FuncoesWeb.SomaDataHora(ArrTempoAlmoco(0, 1), ArrTempoAlmoco(0, 4), 1), "HH:mm") > Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm") And dtDados.Rows(intLinha)("TipoHoras") = -1 And Not blnTemPontoMaior And Not blnSemProgramacao And Not ArrFaltas(indiceFaltas, 2) = dtHora And dtDados.Rows(intLinha)("TipoHorario") < 3 And blnTemHorario Then
                    ' Without a later Ponto row, the excess of both pauses is placed so that it
                    ' ends at dtHora: a 01:20 total, a 01:00 maximum and a dtHora of 14:00 give
                    ' 13:40 to 14:00. dtLastEntrada moves back one row when it equals dtHora.
                    If dtLastEntrada = dtHora Then
                        dtLastEntrada = dtPontoAnterior
                    End If
                    dtTempoCorrido = CDate(Format(LordaVex.FuncoesWeb.SomaDataHora(LordaVex.FuncoesWeb.SomaDataHora(ArrTempoAlmoco(0, 1), ArrTempoAlmoco(0, 4), 1), CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")), -1), "HH:mm"))
                    InserirArrFaltas(ArrFaltas, LordaVex.FuncoesWeb.SomaHoras(dtHora, dtTempoCorrido, -1), dtHora, dtTempoCorrido, intFuncaoAlmoco, dtDados.Rows(intLinha)("Funcao"), dtDados.Rows(intLinha)("Tipo"), indiceFaltas, dtAuxTolerancia, 1, 0, True, False, 0, strUnidadeTempo, lngHorarioAnt, dtMinimoHorasDiaAnt)
                ElseIf Not blnEmDescanso And dtDados.Rows(intLinha)("TipoHoras") = -1 And Not blnTemPontoMaior And Not blnSemProgramacao And Not ArrFaltas(indiceFaltas, 2) = dtHora And dtDados.Rows(intLinha)("TipoHorario") < 3 Then
                    ' Outside a pause, a TipoHoras -1 row writes an entry from dtLastEntrada to
                    ' dtHora. Its length is the span less the part of MinimoHoras that the first
                    ' pause did not cover.
                    InserirArrFaltas(ArrFaltas, dtLastEntrada, dtHora, LordaVex.FuncoesWeb.SomaHoras(LordaVex.FuncoesWeb.SomaHoras(dtHora, dtLastEntrada, -1), LordaVex.FuncoesWeb.SomaHoras(CDate(dtDados.Rows(intLinha)("MinimoHoras")), ArrTempoAlmoco(0, 1), -1), -1), intFuncaoAlmoco, dtDados.Rows(intLinha)("Funcao"), dtDados.Rows(intLinha)("Tipo"), indiceFaltas, dtAuxTolerancia, 1, 0, True, False, 0, strUnidadeTempo, lngHorarioAnt, dtMinimoHorasDiaAnt)
                ElseIf (Not FaltaPausaPaga = 0 And Not ArrTempoAlmoco(0, 1) = Date.MinValue And blnTemPontoMaior) And dtDados.Rows(intLinha)("TipoHoras") = 0 And Not LordaVex.FuncoesWeb.temFalta(varNumeroEmpregado, ArrTempoAlmoco(0, 0), Date.MinValue, blntemFaltaJustificada, strUnidadeTempo) Then
                    ' Paid pause with a later Ponto row and nothing already recorded at the pause
                    ' start: the part up to the maximum is written as type 6 when the function
                    ' rule allows. The remainder, from dtInicioPausa to dtLastEntrada, is written
                    ' with the current TipoCodigoFalta.
                    dtInicioPausa = ArrTempoAlmoco(0, 0)
                    dtTempoPausa = ArrTempoAlmoco(0, 1)
                    If blnEntradaNormal And (LancheSoComFuncao And (intFuncaoAlmoco = intFuncaoLanche Or intFuncaoAlmocoAnt = intFuncaoLanche) Or Not LancheSoComFuncao) Then
                        TipoCodigoFalta = 6
                        If dtTempoPausa > CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")) Then
                            InserirArrFaltas(ArrFaltas, ArrTempoAlmoco(0, 0), LordaVex.FuncoesWeb.SomaHoras(ArrTempoAlmoco(0, 0), CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")), 1), dtDados.Rows(intLinha)("MaximoHoras"), intArrTempoAlmoco(0, 6), dtDados.Rows(intLinha)("Funcao"), dtDados.Rows(intLinha)("Tipo"), indiceFaltas, dtAuxTolerancia, 1, TipoCodigoFalta, True, False, intOcorrencia, strUnidadeTempo, lngHorarioAnt, dtMinimoHorasDiaAnt)
                            dtInicioPausa = LordaVex.FuncoesWeb.SomaHoras(ArrTempoAlmoco(0, 0), CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")), 1)
                            dtTempoPausa = LordaVex.FuncoesWeb.SomaHoras(dtTempoPausa, CDate(Format(dtDados.Rows(intLinha)("MaximoHoras"), "HH:mm")), -1)
                            If FaltaPausaNaoPaga <> 0 Then
                                TipoCodigoFalta = 7
                            Else
                                TipoCodigoFalta = 0
                            End If
                        End If
                    End If
                    InserirArrFaltas(ArrFaltas, dtInicioPausa, dtLastEntrada, dtTempoPausa, IIf(intFuncaoAlmoco = 0, intFuncaoAlmocoAnt, intFuncaoAlmoco), dtDados.Rows(intLinha)("Funcao"), dtDados.Rows(intLinha)("Tipo"), indiceFaltas, dtAuxTolerancia, 1, TipoCodigoFalta, True, False, 0, strUnidadeTempo, lngHorarioAnt, dtMinimoHorasDiaAnt)
                ElseIf blnEmDescanso Then
                    ' In a rest period where none of the cases above applied, slot row 0 is
                    ' reinitialised.
                    IniArrTempoAlmoco(ArrTempoAlmoco, 0, False)
                End If
                ' Within this block dtTempoCorrido is set only by the excess-ending-at-dtHora
                ' case, having been cleared earlier in the row, so column 7 is only overwritten
                ' with that value.
                If blntemFaltaJustificada And Not dtTempoCorrido = Date.MinValue Then
                    ArrFaltas(indiceFaltas, 7) = dtTempoCorrido
                End If
                ' A TipoHoras -1 row outside a pause, with TipoHorario below 3, stores MinimoHoras
                ' in slot (0, 2) and adds an effective entry dated dtDataAux for that minimum.
                If Not blnEmDescanso And dtDados.Rows(intLinha)("TipoHorario") < 3 And dtDados.Rows(intLinha)("TipoHoras") = -1 Then
                    ArrTempoAlmoco(0, 2) = CDate(dtDados.Rows(intLinha)("MinimoHoras"))
                    InserirArrDiaEfectivo(ArrEfectivo, dtDataAux, dtDataAux, LordaVex.FuncoesWeb.DateTimeDif(CDate(dtDados.Rows(intLinha)("MinimoHoras")), Date.MinValue), dtDados.Rows(intLinha)("Funcao"), dtDados.Rows(intLinha)("Tipo"), indiceEfectivo, LordaVex.FuncoesWeb.DateTimeDif(TimeSerial(4, 0, 0), Date.MinValue))
                    If strUnidadeTempo = "2" Then
                        intTotaldiaEfectivo(indiceEfectivo, 8) = 2
                    End If
                End If
                ' blnEntradaNormal changes only here, at rest rows: a rest start with TipoHoras 0
                ' sets it and any other rest row clears it.
                blnEntradaNormal = dtDados.Rows(intLinha)("EntSaida") = 1 And dtDados.Rows(intLinha)("TipoHoras") = 0
            End If

            ' dtMinimoHorasDiaAnt keeps the last nonzero MinimoHoras from TipoHoras 0 rows. A
            ' value of 00:00 converts back to Date.MinValue and leaves it unchanged.
            If dtDados.Rows(intLinha)("TipoHoras") = 0 And Not IsDBNull(dtDados.Rows(intLinha)("MinimoHoras")) Then
                If CDate(Format(dtDados.Rows(intLinha)("MinimoHoras"), "HH:mm")) <> Date.MinValue Then
                    dtMinimoHorasDiaAnt = CDate(Format(dtDados.Rows(intLinha)("MinimoHoras"), "HH:mm"))
                End If
            End If

            ' Tolerances come from ordinary and TipoHoras -1 rows. A non-empty TurnoData value
            ' replaces both dtToleranciaDia and dtToleranciaDiaDia.
            If dtDados.Rows(intLinha)("Tipo") = "H" And (dtDados.Rows(intLinha)("TipoHoras") = 0 Or dtDados.Rows(intLinha)("TipoHoras") = -1) Then
                If Not IsDBNull(dtDados.Rows(intLinha)("Tolerancia")) Then
                    dtAuxTolerancia = CDate(Format(dtDados.Rows(intLinha)("Tolerancia"), "HH:mm"))
                End If
                If Not IsDBNull(dtDados.Rows(intLinha)("ToleranciaDia")) Then
                    dtToleranciaDiaDia = CDate(Format(dtDados.Rows(intLinha)("ToleranciaDia"), "HH:mm"))
                End If
                If strToleranciaDiaCod <> "" Then
                    dtToleranciaDia = CDate(strToleranciaDiaCod)
                    dtToleranciaDiaDia = dtToleranciaDia
                End If
            End If

            ' The previous-row variables shift only here, after every block above has compared
            ' against them. dtPontoAnterior takes the old dtLastEntrada, and dtLastEntrada takes
            ' this row's time, again with the :59/:29 shift for 'H' rows.
            dtPontoAnterior = dtLastEntrada
            dtLastEntrada = dtHora
            If (Minute(dtLastEntrada) = 59 Or Minute(dtLastEntrada) = 29) And dtDados.Rows(intLinha)("Tipo") = "H" Then
                dtLastEntrada = DateAdd(DateInterval.Minute, 1, dtLastEntrada)
            End If
            ' intTipoHorasAnt, strTipoTemPonto and intEntSaida always follow the last row.
            ' TipoHorario and Horario take only nonzero values, so Ponto rows, which select 0,
            ' keep the schedule's values.
            intTipoHorasAnt = dtDados.Rows(intLinha)("TipoHoras")
            strTipoTemPonto = dtDados.Rows(intLinha)("Tipo")
            intEntSaida = dtDados.Rows(intLinha)("EntSaida")
            If dtDados.Rows(intLinha)("TipoHorario") <> 0 Then
                intTipoHorario = dtDados.Rows(intLinha)("TipoHorario")
            End If

            If dtDados.Rows(intLinha)("Horario") <> 0 Then
                lngHorarioAnt = dtDados.Rows(intLinha)("Horario")
            End If

            ' Horario2, Horario3 and CodigoExtra are kept only when positive, and reach
            ' inserirFaltasExtras at the next day change.
            If Not IsDBNull(dtDados.Rows(intLinha)("Horario2")) Then
                If dtDados.Rows(intLinha)("Horario2") > 0 Then
                    lngHorarioAnt2 = dtDados.Rows(intLinha)("Horario2")
                End If
            End If
            If Not IsDBNull(dtDados.Rows(intLinha)("Horario3")) Then
                If dtDados.Rows(intLinha)("Horario3") > 0 Then
                    lngHorarioAnt3 = dtDados.Rows(intLinha)("Horario3")
                End If
            End If
            If Not IsDBNull(dtDados.Rows(intLinha)("CodigoExtra")) Then
                If dtDados.Rows(intLinha)("CodigoExtra") > 0 Then
                    intCodigoExtra = dtDados.Rows(intLinha)("CodigoExtra")
                End If
            End If

            ' intFuncaoAlmoco latches the first positive Funcao that has a Faltas row, and stays
            ' set until a 'P' start row clears it. intFuncaoAlmocoAnt keeps the value from before
            ' this row and is used in its place where intFuncaoAlmoco is 0.
            intFuncaoAlmocoAnt = intFuncaoAlmoco
            If Not IsDBNull(dtDados.Rows(intLinha)("Funcao")) And intFuncaoAlmoco = 0 Then
                If dtDados.Rows(intLinha)("Funcao") > 0 Then
                    If LordaVex.FuncoesWeb.LerCampoTabela("Faltas", "CodigoFalta", "Faltas.Funcao = " & dtDados.Rows(intLinha)("Funcao"), -1) <> -1 Then
                        intFuncaoAlmoco = dtDados.Rows(intLinha)("Funcao")
                    End If
                End If
            ElseIf dtDados.Rows(intLinha)("EntSaida") = 1 And dtDados.Rows(intLinha)("Tipo") = "P" Then
                intFuncaoAlmoco = 0
            End If

            ' blnAnularTempoDuranteRefeicao and dtToleranciaAnularTempos are declared outside this
            ' method and follow every row, including Ponto rows, which supply 0 and midnight.
            If Not IsDBNull(dtDados.Rows(intLinha)("AnularTempDuranteRefeicao")) Then
                blnAnularTempoDuranteRefeicao = dtDados.Rows(intLinha)("AnularTempDuranteRefeicao")
            Else
                blnAnularTempoDuranteRefeicao = False
            End If
            If Not IsDBNull(dtDados.Rows(intLinha)("ToleranciaAnularTempos")) Then
                dtToleranciaAnularTempos = CDate(Format(dtDados.Rows(intLinha)("ToleranciaAnularTempos"), "HH:mm"))
            Else
                dtToleranciaAnularTempos = Nothing
            End If
            If Not IsDBNull(dtDados.Rows(intLinha)("OficinaHorario")) And dtDados.Rows(intLinha)("TipoHoras") = 0 Then
                strOficina = dtDados.Rows(intLinha)("OficinaHorario")
            End If

            ' intOcorrencia takes the period's CodigoFalta while blnSemProgramacao is set and no
            ' function is active. Ponto rows supply Null and leave it unchanged.
            If blnSemProgramacao And intFuncaoAlmoco = 0 And Not IsDBNull(dtDados.Rows(intLinha)("CodigoFalta")) Then
                intOcorrencia = dtDados.Rows(intLinha)("CodigoFalta")
            End If

            ' A non-null HoraInicioSubTurno other than Date.MinValue replaces dtInicioSubturno for
            ' the rows that follow.
            If Not IsDBNull(dtDados.Rows(intLinha)("HoraInicioSubTurno")) Then
                If dtDados.Rows(intLinha)("HoraInicioSubTurno") <> Date.MinValue Then
                    dtInicioSubturno = dtDados.Rows(intLinha)("HoraInicioSubTurno")
                End If
            End If

            intLinha = intLinha + 1
        Loop

        intPasso = 5
        ' After the loop, the last day is closed the same way as at a day change; 0 as the first
        ' argument of inserirFaltasExtras marks that no employee follows.
        dtToleranciaDiaDia = LordaVex.FuncoesWeb.SomaHoras(dtToleranciaDiaDia, dtTotalFaltas, -1)

        inserirFaltasExtras(0, varNumeroEmpregado, dtDataAux, intTipoHorario, lngHorarioAnt, blnSemProgramacao, dtMinimoHorasDiaAnt, ArrFaltas, ArrTempoAlmoco, dtArredondarFaltasPara, dtArredondarFaltasDepois, dtArredondarLimiteInferior, intFuncaoAlmoco, ArrEfectivo, ArrExtrasDia, intCodigoExtra, varArredondarExtrasPara, varArredondarExtrasDepoisDe, dtLimiteInferiorTempoExtra, blnArredondamentoParcial, blnTemPontoMaior, dtHorasEfectivas, dtToleranciaDiaDia, dtToleranciaDia, sngHorasSemanais, StrArrFaltas, NumPicagensDia, blnTemHorario, dtAlmocoAuto, intExtraPeriodoDescanso, blnFeriados, lngHorarioAnt2, lngHorarioAnt3)
        ' Exit Sub keeps the normal path from running into the error handler.
        Exit Sub
ERRO_PROC:
        ' When Principal.MsgOk is 0, the timestamp and error text are appended to ErrosWS.txt in
        ' Principal.DirectoriaAplicacao. Otherwise a critical message box names the employee.
        ' Resume Next then continues with the statement after the one that failed.
        If Principal.MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " ProcessaEmpregados() " & Err.Description)
        Else
            MsgBox("Erro imprevisto no Empregado: " & Str(varNumeroEmpregado) & "  " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If
        Resume Next
    End Sub
End Module
