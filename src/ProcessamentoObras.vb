' Runs the construction-site extra-hours processing for a range of employees over a window of
' days, mostly by working on the PontoObras table. ProcessamentoExtrasObras first works out the
' window: from explicit dates, from the closing month that contains the end date, or from the
' earliest DiasProcessamento day. It then moves both ends to dates that ValidaData accepts, flags
' the employees to process in Pessoal.Processar and loads settings into module-level fields. After
' that it calls a fixed sequence of steps: clearing codes, merging contiguous periods, inserting
' clock records, closing works, handling lunch, processing each employee (repeated while a
' month-close flag stays raised), compensations and rounding. JuntarPeriodosContinuos is one of
' those steps and merges back-to-back PontoObras rows in place. Both functions log errors to
' ErrosWS.txt or show them in a message box, depending on MsgOk.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.ComponentModel

Imports WelnoLia.CDP
Imports WelnoLia.LordaVex.FuncoesWeb
Imports WelnoLia.LordaVex.DAL.OLEDB

Partial Module ProcessamentoObras


    ''' <summary>
    ''' VB array bounds are inclusive, so (20, 8) gives indices 0 to 20 by 0 to 8; the trailing note
    ''' describes the second index.
    ''' </summary>
    Public intTotaldiaFaltas(20, 8) As Integer '1=Total de horas de falta 2=Numero de faltas a dedução 3=Número de faltas a descontar falta em atraso 4=Número de faltas a não descontar falta em atraso 5=Indice da falta no tipo de ausência da tabela Faltas 6=Código da falta 7=Tipo de ausência 8=0 não feriado; 1 feriado falta dom 2 feriado falta n 3 feriado com falta dom e n 
    Private indiceFaltas As Integer

    Public intTotaldiaextras(20, 8) As Integer '1=Horas de extras 2=Código de extras 3=Indice do campo do tipo de horas na tabela Extras 4=Indice do campo do total de horas na tabela Extras 5=Indice do campo do tipo de feriado na tabela Extras 6=Indice do campo de Dia útil na tabela Extras 7=Indica que foi impresso o dia do empregado na area de justificações (Livro e processamento) 8= tambem considerado feriado
    Public intTotaldiaEfectivo(20, 8) As Integer '1=Total de horas de efectivo 2=Número de horas a descontar falta em atraso 3=Número de horas a não descontar falta em atraso 4=Indice da falta no horário 
    Private indiceEfectivo As Integer
    Private indiceExtras As Integer

    Private dtInicioHorario As Date 'Guarda hora de inicio do horário deprocessamento
    Private dtfimHorario As Date 'Guarda hora de fim do horário
    Private NumPicagensDia As Integer 'Informa numero de pontos diarios
    Private CodNormalNoturno As Integer 'Código normal noturno
    Private blnArredondarExtrasObras As Boolean
    Private dtArredondarExtrasPara As Date
    Private dtArredondarExtrasDepoisDe As Date
    Private blnDescontarAlmocoMinimoObras As Boolean
    Private blnArredondamentoParcialObras As Boolean
    Private blnArredondarEntradaSaidaDia As Boolean
    Private blnAnularTempoDuranteRefeicao As Boolean

    ''' <summary>
    ''' ArrExtras has two elements (0 and 1); ArrExtras2 is declared without bounds, so it must be
    ''' ReDim'd before any element is used.
    ''' </summary>
    Public ArrExtras(1) As recArrExtras
    Public ArrExtras2() As recArrExtras2
    Public intArrTempoAlmoco(20, 8) As Integer '0=Tempo de almoço 1=Tempo de almoço já dado 2=Tempo de almoço a não considerar(Minimo de almoço) 3=0 se está autorizado a dar almoço 1=não está autorizado a dar almoço por ter uma falta 4=se a 1 esteve presente toda a manhã 5=se a 1 esteve toda a tarde e não falta toda a manhã 6=Indica que não é possível dar almoço pois não pode ser separado por escalão  7=Indica o horário normal diário 8=Indica se o horário dá hora de jantar

    ''' <summary>
    '''Função que processa as extras de obras de um empregado
    ''' </summary>
    Public Function ProcessamentoExtrasObras(lngNumeroEmpregadoIni As Long, lngNumeroEmpregadoFim As Long, dtData_Ini As Date, dtData_Fim As Date, ObraIni As Long, ObraFim As Long, OficinaIni As String, OficinaFim As String, lngEvento As Long) As Boolean
        ' Any runtime error jumps to TrataNewError, which reports the error and leaves the
        ' function, so the result stays False.
        On Error GoTo TrataNewError

        Dim blnFechoMesCorrente As Boolean
        Dim dtFimPeriodo As Date
        Dim strSqlTabela As String
        Dim dtDia As Date
        Dim strSQL As String
        Dim lngUltimoCadastrado As Long
        Dim lngPrimeiroCadastrado As Long
        Dim blnExportInicFimDiaPonto As Boolean
        Dim rsTemp As New DataTable
        Dim bytProcessamentoPonto As Byte
        Dim blnContinuacaoAuto As Boolean
        Dim EventoPessoal As String
        Dim dtIntervaloPontosRepetidos As Date
        Dim blnTurnosValidosNosFeriados As Boolean
        Dim blnAjustarInicioFimObra As Boolean
        Dim dtDiaAnt As Date
        Dim intTipoProcessamento As Integer
        Dim dtSql1 As Date

        ProcessamentoExtrasObras = False

        ' At least one database must be configured. BaseAccessCronos is checked first and
        ' BaseSqlCronos second; with neither set, the function returns False before doing
        ' anything.
        strSqlTabela = BaseAccessCronos

        If strSqlTabela <> "" Then
            strSqlTabela = "Access"
        Else
            strSqlTabela = BaseSqlCronos
            If strSqlTabela <> "" Then
                strSqlTabela = "Odbc"
            Else
                Exit Function
            End If
        End If

        ' The explicit start date is used only when it is non-zero and no more than 365 days
        ' before now. For example, a start 400 days ago falls through to the other branches even
        ' when dtData_Fim is set.
        If dtData_Ini > #12:00:00 AM# And DateDiff("d", dtData_Ini, Now) <= 365 Then
            dtDia = dtData_Ini
            dtFimPeriodo = dtData_Fim
        Else
            If dtData_Fim > #12:00:00 AM# Then
                intTipoProcessamento = 1
                ' The window becomes the MesesAberturaFecho period that contains the end date. A
                ' null bound falls back to dtData_Fim, and an end on or after now is pulled back
                ' to yesterday.
                rsTemp = FastExecReader("SELECT MesesAberturaFecho.DataInicio, MesesAberturaFecho.DataFim From MesesAberturaFecho WHERE '" & Format(dtData_Fim, "yyyy-MM-dd") & "' between MesesAberturaFecho.DataInicio And MesesAberturaFecho.DataFim")
                If rsTemp.Rows.Count <> 0 Then
                    If IsDBNull(rsTemp.Rows(0)("DataInicio")) = False Then
                        dtDia = CDate(rsTemp.Rows(0)("DataInicio"))
                    Else
                        dtDia = dtData_Fim
                    End If
                    If IsDBNull(rsTemp.Rows(0)("DataFim")) = False Then
                        dtFimPeriodo = CDate(rsTemp.Rows(0)("Datafim"))
                    Else
                        dtFimPeriodo = dtData_Fim
                    End If
                    If dtFimPeriodo >= Now() Then dtFimPeriodo = DateAdd(DateInterval.Day, -1, Now())
                Else
                    ' No closing month contains the end date. An end older than 30 days is
                    ' replaced by yesterday at both ends; for example, an end 45 days ago
                    ' processes only yesterday. Otherwise only that single end day is processed.
                    If dtData_Fim < DateAdd(DateInterval.Day, -30, Now()) Then
                        dtDia = DateAdd(DateInterval.Day, -1, Now())
                        dtFimPeriodo = DateAdd(DateInterval.Day, -1, Now())
                    Else
                        dtDia = dtData_Fim
                        dtFimPeriodo = dtData_Fim
                    End If
                End If
                rsTemp.Clear()
            Else
                intTipoProcessamento = 2
                ' With no dates given, the run starts at the earliest DiasProcessamento day and
                ' ends now. If that table is empty, both dates keep their default value.
                rsTemp = FastExecReader("SELECT DiasProcessamento.Dia From DiasProcessamento Order By DiasProcessamento.Dia")
                If rsTemp.Rows.Count <> 0 Then
                    dtDia = CDate(rsTemp.Rows(0)("Dia"))
                    dtFimPeriodo = Now()
                End If
                rsTemp.Clear()
            End If
        End If

        ' The start moves forward one day at a time until ValidaData accepts it. If it reaches the
        ' end of the period without finding such a day, the function returns False.
        Do Until ValidaData(dtDia, #12:00:00 AM#, "", True) = True
            If dtDia < dtFimPeriodo Then
                dtDia = DateAdd(DateInterval.Day, 1, dtDia)
            Else
                Exit Function
            End If
        Loop

        ' The end moves back one day at a time until it is valid. If it is not after the start,
        ' nothing is processed.
        Do Until ValidaData(dtFimPeriodo, #12:00:00 AM#, "", True) = True
            If dtFimPeriodo > dtDia Then
                dtFimPeriodo = DateAdd(DateInterval.Day, -1, dtFimPeriodo)
            Else
                Exit Function
            End If
        Loop

        ' EventoPessoal is placed unquoted inside the IN (...) lists below. Its Val being non-zero
        ' is the test that the event has an employee list.
        EventoPessoal = LersisEventosPessoal(lngEvento)

        ' An explicit first employee number defines the range directly. Otherwise the range is the
        ' lowest and highest number either from the event list (after flagging those employees) or
        ' from employees already flagged Processar and not dismissed by the start day. An empty
        ' result ends the function with False.
        If lngNumeroEmpregadoIni > 0 Then
            lngPrimeiroCadastrado = lngNumeroEmpregadoIni
            lngUltimoCadastrado = lngNumeroEmpregadoFim
        Else
            If lngEvento <> 0 And Val(EventoPessoal) <> 0 Then
                FastExecNonQuery("UPDATE Pessoal SET Pessoal.Processar = -1 Where Pessoal.Demissao Is Null And Pessoal.NumeroEmpregado In (" & EventoPessoal & ")")
                rsTemp = FastExecReader("SELECT Pessoal.NumeroEmpregado From Pessoal Where Pessoal.Demissao Is Null And Pessoal.NumeroEmpregado In (" & EventoPessoal & ") Order By Pessoal.NumeroEmpregado")
                If rsTemp.Rows.Count = 0 Then
                    Exit Function
                End If
                lngPrimeiroCadastrado = rsTemp.Rows(0)("NumeroEmpregado")
                lngUltimoCadastrado = rsTemp.Rows(rsTemp.Rows.Count - 1)("NumeroEmpregado")
                rsTemp.Clear()
            Else
                rsTemp = FastExecReader("SELECT Pessoal.NumeroEmpregado From Pessoal Where Pessoal.NumeroEmpregado >= 1 And Pessoal.Processar And (Pessoal.Demissao Is Null Or Pessoal.Demissao > '" & Format(dtDia, "yyyy-MM-dd") & "') Order By Pessoal.NumeroEmpregado")
                If rsTemp.Rows.Count = 0 Then
                    Exit Function
                End If
                lngPrimeiroCadastrado = rsTemp.Rows(0)("NumeroEmpregado")
                lngUltimoCadastrado = rsTemp.Rows(rsTemp.Rows.Count - 1)("NumeroEmpregado")
                rsTemp.Clear()
            End If
        End If

        If lngPrimeiroCadastrado > 0 Or EventoPessoal <> "" Then
            ' When the earlier steps left no employee flagged, the non-dismissed employees in the
            ' range are flagged here. The flagging is limited to the event list when there is one;
            ' this is the only flagging for an explicit employee range.
            If LerCampoTabela("Pessoal", "NumeroEmpregado", "Pessoal.Processar=-1", 0) = 0 Then
                If lngEvento <> 0 And Val(EventoPessoal) <> 0 Then
                    FastExecNonQuery("UPDATE Pessoal SET Pessoal.Processar = -1 Where Pessoal.Demissao Is Null And Pessoal.NumeroEmpregado In (" & EventoPessoal & ") And NumeroEmpregado >= " & lngPrimeiroCadastrado & " And NumeroEmpregado <= " & lngUltimoCadastrado)
                Else
                    If lngPrimeiroCadastrado > 0 Then
                        FastExecNonQuery("UPDATE Pessoal SET Pessoal.Processar = -1 Where Pessoal.Demissao Is Null And NumeroEmpregado >= " & lngPrimeiroCadastrado & " And NumeroEmpregado <= " & lngUltimoCadastrado)
                    End If
                End If
            End If
        End If

        ' dtSql1 is set again before the clock records are inserted, so the duration logged at the
        ' end excludes the setup and clearing steps.
        dtSql1 = Now()
        RegistaAccao("Cronos.Exe, Início processamento de Obras Efectuado por '" & lngUtilizadorActual & "' Local: '" & NomeComputador() & "' Filtro : Empregados entre " & lngPrimeiroCadastrado & " e " & lngUltimoCadastrado & " Período entre " & dtDia & " e " & dtFimPeriodo)
        ' Every setting except CodNormalNoturno is read from the SisConfiguracaoGeral row with
        ' Codigo=1. CodNormalNoturno is the Escalao of an EspecialidadesEscaloes row whose
        ' NumeroHorasNormais is non-zero.
        blnTurnosValidosNosFeriados = LerCampoTabela("SisConfiguracaoGeral", "TurnosValidosNosFeriados", "Codigo=1", False)
        blnContinuacaoAuto = LerCampoTabela("SisConfiguracaoGeral", "ContinuacaoAutomaticaObras", "Codigo=1", False)
        dtIntervaloPontosRepetidos = LerCampoTabela("SisConfiguracaoGeral", "IntervaloPontosRepetidos", "Codigo=1", #12:00:00 AM#)
        CodNormalNoturno = LerCampoTabela("EspecialidadesEscaloes", "Escalao", "NumeroHorasNormais <> 0", 0)
        blnExportInicFimDiaPonto = LerCampoTabela("SisConfiguracaoGeral", "ExportarInicioFimDiaPonto", "Codigo=1", False)
        blnAjustarInicioFimObra = LerCampoTabela("SisConfiguracaoGeral", "AjustarInicioFimObra", "Codigo=1", False)
        blnArredondarExtrasObras = LerCampoTabela("SisConfiguracaoGeral", "ArredondarExtrasObras", "Codigo=1", 0)
        dtArredondarExtrasPara = LerCampoTabela("SisConfiguracaoGeral", "ArredondarExtrasPara", "Codigo=1", #12:00:00 AM#)
        dtArredondarExtrasDepoisDe = LerCampoTabela("SisConfiguracaoGeral", "ArredondarExtrasDepoisDe", "Codigo=1", #12:00:00 AM#)
        blnDescontarAlmocoMinimoObras = LerCampoTabela("SisConfiguracaoGeral", "DescontarAlmocoMinimo", "Codigo=1", 0)
        blnArredondamentoParcialObras = LerCampoTabela("SisConfiguracaoGeral", "ArredondamentoParcialObras", "Codigo=1", 0)
        blnArredondarEntradaSaidaDia = LerCampoTabela("SisConfiguracaoGeral", "ArredondarEntradaSaidaDia", "Codigo=1", 0)
        bytProcessamentoPonto = LerCampoTabela("SisConfiguracaoGeral", "ProcessamentoPontoAposProcObras", "Codigo=1", 0)

        ' DiasProcessamento receives the caller's original dates, while
        ' ActualizarDataProcessamento receives the resolved window.
        DiasProcessamento(dtData_Ini, dtData_Fim, True, 0, "*", False, True, 0, 0)

        ActualizarDataProcessamento(lngPrimeiroCadastrado, lngUltimoCadastrado, dtDia, dtFimPeriodo)

        ' Employee days are built for dtDia only, since it is passed as both start and end, and
        ' with the caller's original employee bounds. The SQL variant is used when a SQL database
        ' is configured and DiasProcEmpregado has a Horario1 column.
        If BaseSqlCronos <> "" And TemCampo("DiasProcEmpregado", "Horario1") Then
            DiasProcessamentoEmpregadoSql(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, dtDia, dtDia, False, 13, lngEvento, 0)
        Else
            DiasProcessamentoEmpregado(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, dtDia, dtDia, False, 13, lngEvento, 0)
        End If

        ' Without partial rounding, every PontoObras row in the range and window gets CodigoExtra
        ' 0 and a null justification before merging. Because JuntarPeriodosContinuos only joins
        ' rows with equal CodigoExtra, this reset lets rows that differed only by code merge.
        If blnArredondamentoParcialObras = False Then
            strSQL = "UPDATE PontoObras SET PontoObras.CodigoExtra=0, PontoObras.JustificacaoExtra=Null  Where PontoObras.NumeroEmpregado >= " & lngPrimeiroCadastrado & " And PontoObras.NumeroEmpregado <= " & lngUltimoCadastrado & " And PontoObras.Data >= '" & Format(dtDia, "yyyy-MM-dd") & "' And PontoObras.Data <= '" & Format(dtFimPeriodo, "yyyy-MM-dd") & "'"
            FastExecNonQuery(strSQL) 'anula toda a informação
            Call JuntarPeriodosContinuos(lngPrimeiroCadastrado, lngUltimoCadastrado, dtDia, dtFimPeriodo)
        End If

        dtSql1 = Now()
        Call InserirPontoObraRelogio(lngPrimeiroCadastrado, lngUltimoCadastrado, dtDia, dtFimPeriodo)
        If blnExportInicFimDiaPonto Then Call ExportardadosparaPonto(lngPrimeiroCadastrado, lngUltimoCadastrado, dtDia, dtFimPeriodo)

        ' With automatic continuation, AlterarPontoObra runs in modes 1 and 2, then the last
        ' record of the working day before dtDia (found by DiaUtil) is inserted.
        If blnContinuacaoAuto = True Then
            Call AlterarPontoObra(lngPrimeiroCadastrado, lngUltimoCadastrado, dtDia, dtFimPeriodo, 1, blnFechoMesCorrente, False)  'Obras com fase mas sem continuação
            Call AlterarPontoObra(lngPrimeiroCadastrado, lngUltimoCadastrado, dtDia, dtFimPeriodo, 2, blnFechoMesCorrente, False)  'Obras com continuação e sem fase
            dtDiaAnt = DiaUtil(DateAdd("d", -1, dtDia), "*", -1)
            Call InserirPontoObraAnterior(lngPrimeiroCadastrado, lngUltimoCadastrado, dtDiaAnt, dtFimPeriodo, dtIntervaloPontosRepetidos)  'Insere último ponto do dia anterior
        End If

        ' The returned rows are only used to decide whether the rest of the processing runs;
        ' ProcessaEmpregadoObras receives the SQL text and not the table.
        strSQL = UnionQueries(lngPrimeiroCadastrado, lngUltimoCadastrado)
        rsTemp = FastExecReader(strSQL)
        If rsTemp.Rows.Count <> 0 Then
            Call EncerrarObras(lngPrimeiroCadastrado, lngUltimoCadastrado, dtDia, dtFimPeriodo, blnFechoMesCorrente, False)
            ' The work-order and workshop bounds are used only in this filter. Quotes in the
            ' workshop bounds are doubled so they stay inside the string literals.
            If blnAjustarInicioFimObra Then Call AjustarInicioFimObras("NumeroEmpregado >=" & lngPrimeiroCadastrado & " And NumeroEmpregado <=" & lngUltimoCadastrado & " And OrdemTrabalho >=" & ObraIni & " And OrdemTrabalho <=" & ObraFim & " And Oficina >= '" & Replace(OficinaIni, "'", "''") & "' And Oficina <= '" & Replace(OficinaFim, "'", "''") & "' And Data >= '" & Format(dtDia, "yyyy-MM-dd") & "' And Data <= '" & Format(dtFimPeriodo, "yyyy-MM-dd") & "'", dtArredondarExtrasPara, dtArredondarExtrasDepoisDe, blnFechoMesCorrente)

            Call AlmocoObras(lngPrimeiroCadastrado, lngUltimoCadastrado, dtDia, dtFimPeriodo, dtIntervaloPontosRepetidos, blnArredondamentoParcialObras, blnFechoMesCorrente)
            ' When blnFechoMesCorrente is True after the lunch step, the selection SQL is rebuilt
            ' before the first per-employee pass.
            If blnFechoMesCorrente = True Then
                rsTemp.Clear()
                blnFechoMesCorrente = False
                strSQL = UnionQueries(lngPrimeiroCadastrado, lngUltimoCadastrado)
            End If
            Call ProcessaEmpregadoObras(strSQL, blnTurnosValidosNosFeriados, blnFechoMesCorrente)
            ' The flag is cleared before each pass and the SQL rebuilt, so the loop stops after
            ' the first pass that leaves it False.
            Do Until blnFechoMesCorrente = False
                blnFechoMesCorrente = False
                strSQL = UnionQueries(lngPrimeiroCadastrado, lngUltimoCadastrado)
                Call ProcessaEmpregadoObras(strSQL, blnTurnosValidosNosFeriados, blnFechoMesCorrente)
            Loop
            ' Repeated records are removed starting at dtDia, using the configured repeat
            ' interval; no end date is passed.
            Call EliminarPontosRepetidosObras(lngPrimeiroCadastrado, lngUltimoCadastrado, dtDia, dtIntervaloPontosRepetidos)
        End If

        ' Compensations run only when some EspecialidadesEscaloes row has a non-null
        ' NumeroHorasNormais later than the zero date.
        If LerCampoTabela("EspecialidadesEscaloes", "NumeroHorasNormais", "NumeroHorasNormais Is Not Null", #12:00:00 AM#) > #12:00:00 AM# Then Call CompensacoesObras(lngPrimeiroCadastrado, lngUltimoCadastrado, dtDia, dtFimPeriodo)

        ' TimeSerial carries extra seconds into minutes and hours. For example, 3725 seconds is
        ' logged as 01:02:05.
        RegistaAccao("Cronos.Exe, Fim processamento de Obras efectuado por '" & lngUtilizadorActual & "'  Duração = " & TimeSerial(0, 0, CInt(DateDiff(DateInterval.Second, dtSql1, Now()))))

        ' Any non-zero byte value of the setting counts as True here.
        If bytProcessamentoPonto Then Call ProcessamentoPonto(True, lngPrimeiroCadastrado, lngUltimoCadastrado, dtDia, dtFimPeriodo, 0, "")

        Call ArredondaHorasObrasDia(lngPrimeiroCadastrado, lngUltimoCadastrado, dtDia, dtFimPeriodo)

        Call AlterarObraFaltasExtras(lngPrimeiroCadastrado, lngUltimoCadastrado, dtDia, dtFimPeriodo)
        ' Processar is cleared for every employee in Pessoal, not only those in the processed
        ' range.
        FastExecNonQuery("UPDATE Pessoal SET Pessoal.Processar = 0")

        ' True is reached only when every step above finished without raising an error.
        ProcessamentoExtrasObras = True

        Exit Function

TrataNewError:
        ' With MsgOk equal to 0, the error is appended to ErrosWS.txt in the application directory
        ' instead of being shown.
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now() & " ProcessamentoExtrasObras() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Walks the rows in order and, when the next row starts exactly at the current row's end with
    ''' the same keys and CodigoExtra, extends the first row of the run and deletes the next row.
    ''' Example: rows 08:00-10:00, 10:00-12:00 and 12:00-13:00 with equal keys leave one row
    ''' 08:00-13:00, because the deleted rows stay in the DataTable and keep feeding the comparison.
    ''' </summary>
    Public Function JuntarPeriodosContinuos(NumeroEmpregadoIni As Long, NumeroEmpregadoFim As Long, UltimaDataLida As Date, DataFim As Date) As Boolean
        'Junta os registos obras continuos
        On Error GoTo TrataNewError

        Dim datDataRegInicio As Date
        Dim datDataRegFim As Date
        Dim intTipoExtraLast As Integer
        Dim intFaseLast As Integer
        Dim intIndiceSkip As Integer
        Dim dtDataLast As Date
        Dim rs As New DataTable
        Dim intCodigoExtra As Integer
        Dim lngNumRegistos As Long
        Dim strSQL As String
        Dim lngNumRegistosProc As Long
        Dim strOficinaLast As String = ""
        Dim lngNumeroEmpregadoLast As Long
        Dim lngOrdemTrabalhoLast As Long

        ' The result is set to True before any work, and the error handler sets it back to
        ' False.
        JuntarPeriodosContinuos = True

        ' The filter covers the whole of DataFim by using a start before the following day. The
        ' ORDER BY puts rows that could merge next to each other.
        strSQL = "SELECT PontoObras.NumeroEmpregado, PontoObras.Data, PontoObras.DataHoraInicio, PontoObras.Emissor, PontoObras.OrdemTrabalho, PontoObras.Oficina, PontoObras.Fase, PontoObras.DataHoraFim, PontoObras.NumeroHoras, PontoObras.CodigoExtra, DataHoraIniOriginal, DataHoraFimOriginal FROM PontoObras WHERE PontoObras.NumeroEmpregado >= " & Str(NumeroEmpregadoIni) & " AND PontoObras.NumeroEmpregado <= " & Str(NumeroEmpregadoFim) & " AND PontoObras.DataHoraInicio >= '" & Format(UltimaDataLida, "yyyy-MM-dd") & "' AND PontoObras.DataHoraInicio < '" & Format(DateAdd(DateInterval.Day, 1, DataFim), "yyyy-MM-dd") & "' ORDER BY PontoObras.NumeroEmpregado, PontoObras.DataHoraInicio, PontoObras.Emissor, PontoObras.OrdemTrabalho, PontoObras.Oficina, PontoObras.Fase, PontoObras.CodigoExtra;"
        rs = FastExecReader(strSQL)
        lngNumRegistosProc = 0
        lngNumRegistos = rs.Rows.Count
        datDataRegFim = UltimaDataLida
        For i = 0 To rs.Rows.Count - 1
            ' A new run starts whenever employee, Emissor, work order, workshop, phase or day
            ' changes, or when the previous row did not join this one. intIndiceSkip keeps the
            ' first row of that run, and every later merge
            ' extends that row. CodigoExtra is not part of this check.
            If lngNumeroEmpregadoLast <> rs.Rows(i)("NumeroEmpregado") Or intTipoExtraLast <> rs.Rows(i)("Emissor") Or lngOrdemTrabalhoLast <> rs.Rows(i)("OrdemTrabalho") Or strOficinaLast <> rs.Rows(i)("Oficina") & "" Or (Not IsDBNull(rs.Rows(i)("Fase")) AndAlso intFaseLast <> rs.Rows(i)("Fase")) Or dtDataLast <> rs.Rows(i)("Data") Then
                intIndiceSkip = i
            End If
            lngNumeroEmpregadoLast = rs.Rows(i)("NumeroEmpregado")
            intTipoExtraLast = rs.Rows(i)("Emissor")
            lngOrdemTrabalhoLast = rs.Rows(i)("OrdemTrabalho")
            strOficinaLast = rs.Rows(i)("Oficina") & ""
            If IsDBNull(rs.Rows(i)("Fase")) = False Then intFaseLast = rs.Rows(i)("Fase")
            dtDataLast = rs.Rows(i)("Data")
            datDataRegInicio = rs.Rows(i)("DataHoraInicio")
            ' An open row gets the zero date as its end, so no following row can continue it
            ' unless that row starts at the zero date.
            If IsDBNull(rs.Rows(i)("DataHoraFim")) Then
                datDataRegFim = #12:00:00 AM#
            Else
                datDataRegFim = rs.Rows(i)("DataHoraFim")
            End If
            intCodigoExtra = rs.Rows(i)("CodigoExtra")
            If (i + 1) < rs.Rows.Count Then
                ' A next row with no end is never merged into the run.
                If IsDBNull(rs.Rows(i + 1)("DataHoraFim")) = False Then
                    ' A null phase on the next row matches any phase. A null phase on the current
                    ' row leaves intFaseLast holding the last non-null phase seen.
                    If lngNumeroEmpregadoLast = rs.Rows(i + 1)("NumeroEmpregado") And intTipoExtraLast = rs.Rows(i + 1)("Emissor") And lngOrdemTrabalhoLast = rs.Rows(i + 1)("OrdemTrabalho") And strOficinaLast = rs.Rows(i + 1)("Oficina") & "" And rs.Rows(i + 1)("Data") = dtDataLast And rs.Rows(i + 1)("DataHoraInicio") = datDataRegFim And intCodigoExtra = rs.Rows(i + 1)("CodigoExtra") And (IsDBNull(rs.Rows(i + 1)("Fase")) OrElse intFaseLast = rs.Rows(i + 1)("Fase")) Then
                        datDataRegFim = rs.Rows(i + 1)("DataHoraFim")
                        Call alteraRegistoObra(rs, intIndiceSkip, #12:00:00 AM#, datDataRegFim, 0, True)
                        ' The row is deleted by employee and start time only, to the second. The
                        ' in-memory row remains, so the next iteration still reads its values.
                        FastExecNonQuery("Delete From PontoObras Where PontoObras.NumeroEmpregado=" & rs.Rows(i + 1)("NumeroEmpregado") & " And PontoObras.DataHoraInicio='" & Format(rs.Rows(i + 1)("DataHoraInicio"), "yyyy-MM-dd HH:mm:ss") & "'")
                    Else
                        intIndiceSkip = i + 1
                    End If
                End If
            End If
            lngNumRegistosProc = lngNumRegistosProc + 1
        Next
        rs.Clear()

        Exit Function

TrataNewError:
        ' The result was set to True at the start, so only an error makes it False. Merges already
        ' written before the error are not undone.
        JuntarPeriodosContinuos = False
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now() & " JuntarPeriodosContinuos() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Exit Function
    End Function

End Module
