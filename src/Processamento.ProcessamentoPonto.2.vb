' Runs one full time-and-attendance processing pass over a range of employees and dates, for
' either an Access or an ODBC/SQL backend. It first reads the rounding and tolerance settings from
' the general configuration row. It then settles the date window and the employee-number range,
' and marks those employees for processing in Pessoal.Processar. Next it builds the day tables,
' inserts missing or expected punches and cleans the punches. It then calls ProcessaEmpregados and
' a fixed chain of later steps (delays, compensations, meal allowances, extras rounding), logs the
' run and clears the processing flags. Any runtime error jumps to a single handler that returns
' False.
Imports WelnoLia.LordaVex.FuncoesWeb
Imports WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB

Partial Module Processamento

    ''' <summary>
    ''' Public array with indices 0 and 1 of recArrExtras, visible to the other parts of the
    ''' Processamento module.
    ''' </summary>
    Public ArrExtras(1) As recArrExtras

    '--------------------Tempos a arredudar Obras-----------------------------------------------
    Private blnArredondarExtrasObras As Boolean
    ''' <summary>
    ''' These three flags, together with the module-level rounding values set inside
    ''' ProcessamentoPonto, are reloaded from configuration at the start of every run, so routines
    ''' called later in the same run read current settings.
    ''' </summary>
    Private blnDescontarAlmocoMinimoObras As Boolean
    Private blnArredondamentoParcialObras As Boolean
    'em configuração geral. sendo que a entrada é arredondada sempre para a hora anterior
    'e a saida é arredondada sempre para a hora seguinte. Caso já esteja em intervalo minimo
    'não é arredondado.
    'arredondadas

    '------------------------End Tempos a arredudar Obras ------------------------------------

    Public Function ProcessamentoPonto(ByVal blnObras As Boolean, ByVal lngNumeroEmpregadoIni As Long, ByVal lngNumeroEmpregadoFim As Long, ByVal dtDataIni As Date, ByVal dtDataFim As Date, ByVal lngEvento As Long, ByVal strParametros As String) As Boolean
        Dim rsDatas As New DataTable
        Dim rsProcuraPicagens As New DataTable
        ' Every runtime error from here on, including errors inside the called steps, jumps to
        ' ErrorHand, which returns False and skips the remaining steps.
        On Error GoTo ErrorHand
        Dim blnCancelar As Boolean
        Dim BlnProcessarTodos As Boolean
        Dim blnMudaDiaHorario As Boolean

        Dim blnFeriadoTolerante As Boolean
        Dim blnArredondarFeriadoTolerante As Boolean
        Dim intExtraPeriodoDescanso As Integer
        Dim datInicio As Date
        Dim datFim As Date
        ' Despite the str prefix these hold Date values, read with a "#00:00#" default, and are
        ' passed unchanged to ProcessaEmpregados and arredondarextras2.
        Dim strArredXtrasDepoisDe As Date
        Dim strArredXtrasPara As Date
        Dim strAcessoSql As String

        Dim strTimeStampSql As String
        'Processamento Por Janela----------------
        'NumEmpregado
        Dim varNumeroEmpregadoIni As Long
        Dim varNumeroEmpregadoFim As Long
        Dim strSql As String
        Dim strEventosPessoal As String

        Dim dtDataHoraInicioTurno As Date
        Dim dtHorainicioDia As Date

        ' The function stays False on every early exit; only the end of the full run returns True.
        ProcessamentoPonto = False
        ' Access takes priority when both backends are configured; with neither configured nothing
        ' is processed.
        If BaseAccessCronos <> "" Then
            strAcessoSql = "Access"
        ElseIf BaseSqlCronos <> "" Then
            strAcessoSql = "Odbc"
        Else
            Exit Function
        End If

        ' Date literals are wrapped in single quotes for the SQL backend and in # for Access, so
        ' every SQL string below concatenates strTimeStampSql on both sides of a yyyy-MM-dd date.
        If BaseSqlCronos <> "" Then
            strTimeStampSql = "'"
        Else
            strTimeStampSql = "#"
        End If

        blnArredondamentoParcialObras = LerCampoTabela("SisConfiguracaoGeral", "ArredondamentoParcialObras", "Codigo=1", False)
        blnDescontarAlmocoMinimoObras = LerCampoTabela("SisConfiguracaoGeral", "DescontarAlmocoMinimo", "Codigo=1", False)
        blnArredondarExtrasObras = LerCampoTabela("SisConfiguracaoGeral", "ArredondarExtrasObras", "Codigo=1", False)
        dtArredondarExtrasPara = LerCampoTabela("SisConfiguracaoGeral", "ArredondarExtrasPara", "Codigo=1", Nothing)
        dtArredondarExtrasDepoisDe = LerCampoTabela("SisConfiguracaoGeral", "ArredondarExtrasDepoisDe", "Codigo=1", Nothing)
        blnArredondarEntradaSaidaDia = LerCampoTabela("SisConfiguracaoGeral", "ArredondarEntradaSaidaDia", "Codigo=1", False)
        ' The flag becomes True when a lookup on Especialidadesescaloes with a non-null
        ' ArredondarInicioPara returns a nonzero Escalao; the same lookup on ArredondarFimPara is
        ' tried only if the first gives 0.
        blnArredondarInicioFimExtras = (LerCampoTabela("Especialidadesescaloes", "Escalao", "Not ArredondarInicioPara Is Null", 0) <> 0)
        If Not blnArredondarInicioFimExtras Then
            blnArredondarInicioFimExtras = (LerCampoTabela("Especialidadesescaloes", "Escalao", "Not ArredondarFimPara Is Null", 0) <> 0)
        End If

        strArredXtrasPara = LerCampoTabela("SisConfiguracaoGeral", "ArredondarExtrasPara", "Codigo=1", "#00:00#")
        strArredXtrasDepoisDe = LerCampoTabela("SisConfiguracaoGeral", "ArredondarExtrasDepoisDe", "Codigo=1", "#00:00#")
        blnArredondarFeriadoTolerante = LerCampoTabela("SisConfiguracaoGeral", "ArredondamentoParcial", "Codigo=1", False)
        intExtraPeriodoDescanso = LerCampoTabela("SisConfiguracaoGeral", "ExtraPeriodoDescanso", "Codigo=1", 0)

        ' DateDiff by year counts calendar-year boundaries, so a start and an end two calendar
        ' years apart give 2 and the window is replaced by the first day of the current month up
        ' to now.
        If dtDataIni <> Nothing And DateDiff(DateInterval.Year, dtDataIni, dtDataFim) > 1 Then
            dtDataIni = Year(Now) & "-" & Month(Now) & "-01"
            dtDataFim = Now
        End If
        If dtDataIni > Nothing Then
            datInicio = dtDataIni
            datFim = dtDataFim
        Else
            ' With only an end date, the start becomes the start of the MesesAberturaFecho period
            ' that contains that end date; if no period matches, or its start is null, the window
            ' shrinks to the single end day.
            If dtDataFim > Nothing Then
                rsDatas = FastExecReader("SELECT MesesAberturaFecho.DataInicio, MesesAberturaFecho.DataFim From MesesAberturaFecho WHERE " & strTimeStampSql & Format(dtDataFim, "yyyy-MM-dd") & strTimeStampSql & " between MesesAberturaFecho.DataInicio And MesesAberturaFecho.DataFim")
                If rsDatas.Rows.Count <> 0 Then
                    If Not IsDBNull(rsDatas.Rows(0)("DataInicio")) Then
                        datInicio = rsDatas.Rows(0)("DataInicio")
                    Else
                        datInicio = dtDataFim
                    End If
                    datFim = dtDataFim
                Else
                    datInicio = dtDataFim
                    datFim = dtDataFim
                End If
                rsDatas.Clear()
                ' Concatenating "" turns a missing row into an empty string, so when no employee
                ' is flagged, all active employees numbered 1 or higher are flagged.
                If FastExecScalar("Select Pessoal.NumeroEmpregado From Pessoal Where Pessoal.Processar<>0") & "" = "" Then
                    Dim Resultado As Long
                    Resultado = FastExecNonQuery("UPDATE Pessoal SET Pessoal.Processar = -1 Where Pessoal.Demissao Is Null And Pessoal.NumeroEmpregado>=1")
                End If
            Else 'apenas num empregado escolhido com tolerancia = -1 na App empregados
                ' With neither date given, processing runs from the earliest day stored in
                ' DiasProcessamento up to now, and stops if that table is empty.
                rsDatas = FastExecReader("SELECT DiasProcessamento.Dia From DiasProcessamento Order By DiasProcessamento.Dia")
                If rsDatas.Rows.Count = 0 Then
                    Exit Function
                Else
                    datInicio = rsDatas.Rows(0)("Dia")
                    datFim = Now
                End If
                rsDatas.Clear()
            End If
        End If


        ' The start moves forward one day at a time until ValidaData accepts it, and the end then
        ' moves backward the same way; if the two meet before a valid day is found, the function
        ' exits.
        Do While Not ValidaData(datInicio, Nothing, "", True)
            If datInicio < datFim Then
                datInicio = DateAdd(DateInterval.Day, 1, datInicio)
            Else
                Exit Function
            End If
        Loop

        Do While Not ValidaData(datFim, Nothing, "", True)
            If datFim > datInicio Then
                datFim = DateAdd(DateInterval.Day, -1, datFim)
            Else
                Exit Function
            End If
        Loop

        ' The returned text is placed inside an SQL IN (...) list, so it is expected to be a
        ' comma-separated list of employee numbers.
        strEventosPessoal = LersisEventosPessoal(lngEvento)

        If lngNumeroEmpregadoIni > 0 Then
            BlnProcessarTodos = False
            varNumeroEmpregadoIni = lngNumeroEmpregadoIni
            varNumeroEmpregadoFim = lngNumeroEmpregadoFim
        Else
            BlnProcessarTodos = True
            ' Val on the list gives a nonzero value when its first number is nonzero, which is
            ' taken to mean that the event has employees attached.
            If lngEvento <> 0 And Val(strEventosPessoal) <> 0 Then ' Update de Eventos
                strSql = "UPDATE Pessoal SET Pessoal.Processar = -1 Where Pessoal.Demissao Is Null And Pessoal.NumeroEmpregado In (" & strEventosPessoal & ")"
                FastExecNonQuery(strSql)
            Else
                ' Only flagged employees numbered 1 or higher who are still employed, or were
                ' dismissed after the window start, are used, and the first and last of the
                ' ordered result become the processing range.
                strSql = "SELECT Pessoal.NumeroEmpregado From Pessoal Where " _
                & "Pessoal.NumeroEmpregado >= 1 And " _
                & "Pessoal.Processar<>0 And " _
                & "(Pessoal.Demissao Is Null Or " _
                & "Pessoal.Demissao > " & strTimeStampSql & Format(datInicio, "yyyy-MM-dd") & strTimeStampSql & ") Order By Pessoal.NumeroEmpregado"

                rsDatas = FastExecReader(strSql)
                If rsDatas.Rows.Count = 0 Then
                    Exit Function
                Else
                    varNumeroEmpregadoIni = rsDatas.Rows(0)("NumeroEmpregado")
                    varNumeroEmpregadoFim = rsDatas.Rows(rsDatas.Rows.Count - 1)("NumeroEmpregado")
                    BlnProcessarTodos = False
                    rsDatas.Clear()
                    rsDatas = Nothing
                End If
            End If
        End If
        ' Flags every active employee in the chosen range for processing, restricted to the
        ' event's employees when an event list applies.
        If lngEvento <> 0 And Val(strEventosPessoal) <> 0 Then ' Update de Eventos
            strSql = "UPDATE Pessoal SET Pessoal.Processar = -1 Where Pessoal.Demissao Is Null And Pessoal.NumeroEmpregado In (" & strEventosPessoal & ") And NumeroEmpregado >= " & varNumeroEmpregadoIni & " And NumeroEmpregado <= " & varNumeroEmpregadoFim
        Else
            strSql = "UPDATE Pessoal SET Pessoal.Processar = -1 Where Pessoal.Demissao Is Null And NumeroEmpregado >= " & varNumeroEmpregadoIni & " And NumeroEmpregado <= " & varNumeroEmpregadoFim
        End If
        Dim Resultado2 As Long
        Resultado2 = FastExecNonQuery(strSql)

        'Actualiza Horarios dos Empregados--------------------------------------------
        If LerCampoTabela("SisConfiguracaoGeral", "ActualizarHorarioEmpregados", "Codigo=1", 0) And Not blnCancelar Then
            blnMudaDiaHorario = True
            ' The loop ends only when ActualizarHorarioEmpregados leaves blnMudaDiaHorario False.
            Do While blnMudaDiaHorario
                ActualizarHorarioEmpregados(blnMudaDiaHorario, 2, varNumeroEmpregadoIni, varNumeroEmpregadoFim, datInicio, datFim)
            Loop
        End If

        ' Kept so that the end-of-run log can report the elapsed time.
        dtDataHoraInicioTurno = Now
        If blnObras = False Then
            RegistaAccao("WelnoLia, Início processamento de Ponto Efectuado por (" & lngUtilizadorActual & ") Local: " & NomeComputador() & " Filtro: Emp. " & varNumeroEmpregadoIni & " a " & varNumeroEmpregadoFim & " entre " & datInicio & " e " & datFim)
        End If
        BlnProcessarTodos = False

        'Cria uma tabela temporária DiasProcessamento com datas a processar
        DiasProcessamento(datInicio, datFim, True, 0, "", True, True, 0, 0)
        If BaseSqlCronos <> "" And TemCampo("DiasProcEmpregado", "Horario1") Then
            DiasProcessamentoEmpregadoSql(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datInicio, datFim, BlnProcessarTodos, 12, lngEvento, 0)
        Else
            DiasProcessamentoEmpregado(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datInicio, datFim, BlnProcessarTodos, 12, lngEvento, 0)
        End If

        ' LerCampoTabela returns the value from the first schedule with InserirPontosEmFalta set;
        ' any nonzero value inserts missing punches, and a value of 2 also inserts expected lunch
        ' punches.
        If LerCampoTabela("Horarios", "InserirPontosEmFalta", "Horarios.InserirPontosEmFalta<>0", 0) <> 0 Then
            strModulo = LerCampoTabela("SisConfiguracaoGeral", "Aplicacao", "Codigo=1", "Cronos")
            InserirFalhaPicagens(1, varNumeroEmpregadoIni, varNumeroEmpregadoFim, datInicio, datFim, strModulo = "Obras")
            InserirFalhaPicagens(4, varNumeroEmpregadoIni, varNumeroEmpregadoFim, datInicio, datFim, strModulo = "Obras")
            If LerCampoTabela("Horarios", "InserirPontosEmFalta", "Horarios.InserirPontosEmFalta<>0", 0) = 2 Then
                dtHorainicioDia = LerCampoTabela("SisConfiguracaoGeral", "LimiteInferiorTempoExtra", "Codigo=1", Nothing)
                RecolhaDados.InserirPontoPrevistoAlmoco(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datInicio, datFim, False, dtHorainicioDia, False, True, False, True)
            End If
        End If
        ' Expected punches and expected lunch punches are inserted when any schedule has
        ' InserirPontoPrevisto set.
        If Val(FastExecScalar("Select Horarios.InserirPontoPrevisto From Horarios Where InserirPontoPrevisto<>0") & "") <> 0 Then
            dtHorainicioDia = LerCampoTabela("SisConfiguracaoGeral", "LimiteInferiorTempoExtra", "Codigo=1", Nothing)

            RecolhaDados.InserirPontoPrevisto(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datInicio, datFim, True, True)
            RecolhaDados.InserirPontoPrevistoAlmoco(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datInicio, datFim, True, dtHorainicioDia, True, True, False, False)
        End If
        'Verifica se tem que eliminar os pontos repetidos
        dtIntervaloPontosRepetidos = LerCampoTabela("SisConfiguracaoGeral", "IntervaloPontosRepetidos", "Codigo=1", Nothing)
        ' Punch cleaning runs in this order: removal of repeated punches, day start and end
        ' detection, interrupted periods and entry ordering. Day detection starts one day before
        ' datInicio.
        Call EliminarPontosRepetidos(datInicio, dtIntervaloPontosRepetidos)
        Call VerHoraInicioFimDia(varNumeroEmpregadoIni, varNumeroEmpregadoFim, DateAdd(DateInterval.Day, -1, datInicio), datFim, lngEvento)
        Call InterromperPeriodoTrabalho(varNumeroEmpregadoIni, varNumeroEmpregadoFim, datInicio, datFim, 0)
        Call OrdemEntrada(varNumeroEmpregadoIni, varNumeroEmpregadoFim, datInicio, datFim, lngEvento, strEventosPessoal)

        ' Periods with a null DiaInicio get 0 for both DiaInicio and DiaFim, so later steps read
        ' numbers instead of nulls.
        strSql = "UPDATE HorariosPeriodos SET DiaInicio = 0, DiaFim = 0 Where HorariosPeriodos.DiaInicio Is Null"
        Dim Resultado1 As Long = FastExecNonQuery(strSql)

        blnFeriadoTolerante = LerCampoTabela("SisConfiguracaoGeral", "TurnosValidosNosFeriados", "Codigo=1", 0)
        ' Module-level code of the first Escalao with NumeroHorasNormais set, or 0 when none has
        ' it.
        CodNormalNoturno = LerCampoTabela("EspecialidadesEscaloes", "Escalao", "NumeroHorasNormais <> 0", 0)

        ' Unconfirmed absences and extras in the window are removed before ProcessaEmpregados
        ' computes them again.
        EliminarFaltasExtrasNaoConfirmadas(strAcessoSql, varNumeroEmpregadoIni, varNumeroEmpregadoFim, datInicio, datFim)

        ' Main per-employee calculation; all steps below run after it over the same employee range
        ' and window and work on its results.
        ProcessaEmpregados(blnFeriadoTolerante, strArredXtrasPara, strArredXtrasDepoisDe, blnArredondarFeriadoTolerante, varNumeroEmpregadoIni, varNumeroEmpregadoFim, datInicio, datFim, lngEvento, False, strEventosPessoal)
        'Inserido processamento importado Faltas Ponto Web.................................................
        Call inserirFaltasPontoWeb(varNumeroEmpregadoIni, varNumeroEmpregadoFim, datInicio, datFim, lngEvento, strEventosPessoal)

        'Rotina para processar tolerância de entrada dos subturnos
        ValidarHoraInicioSubturno(varNumeroEmpregadoIni, varNumeroEmpregadoFim, datInicio, datFim)
        escaloesBancoHoras(varNumeroEmpregadoIni, varNumeroEmpregadoFim, datInicio, datFim)
        escaloesMaximoAno(varNumeroEmpregadoIni, varNumeroEmpregadoFim, datFim)

        DescansoCompensatorio(varNumeroEmpregadoIni, varNumeroEmpregadoFim, datInicio, datFim, intExtraPeriodoDescanso)

        CriarExtraaPartirServicoExterno(varNumeroEmpregadoIni, varNumeroEmpregadoFim, datInicio, datFim)

        CompensacoesManuaisExtras(varNumeroEmpregadoIni, varNumeroEmpregadoFim, Nothing, datInicio, datFim)

        atrasos(varNumeroEmpregadoIni, varNumeroEmpregadoFim, datInicio, datFim, lngEvento, strEventosPessoal, intExtraPeriodoDescanso)
        CreditoMensal(varNumeroEmpregadoIni, varNumeroEmpregadoFim, datInicio, datFim)
        FaltaSemanalMensal(varNumeroEmpregadoIni, varNumeroEmpregadoFim, datInicio, datFim)

        ' Extras rounding runs only after delays, monthly credit and weekly or monthly absences
        ' have been calculated, and before the monthly maximum and the expense-allowance
        ' conversion.
        arredondarextras2("2,3", varNumeroEmpregadoIni, varNumeroEmpregadoFim, datInicio, datFim, strArredXtrasPara, strArredXtrasDepoisDe, blnArredondarFeriadoTolerante, False, lngEvento)
        escaloesMaximoMes(varNumeroEmpregadoIni, varNumeroEmpregadoFim, datInicio, datFim)
        ConverterExtrasAjudasCusto(varNumeroEmpregadoIni, varNumeroEmpregadoFim, datInicio, datFim)

        SubsidioAlimentacaoNormal(varNumeroEmpregadoIni, varNumeroEmpregadoFim, datInicio, datFim)
        SubsidioAlimentacaoSuplementar(varNumeroEmpregadoIni, varNumeroEmpregadoFim, datInicio, datFim)

        FaltaporOmissao(varNumeroEmpregadoIni, varNumeroEmpregadoFim, datInicio, datFim)

        pausaPagaManual(varNumeroEmpregadoIni, varNumeroEmpregadoFim, datInicio, datFim) 'pausas pagas manualmente ---------------------------

        JustificacaoExtraMaximoBHMensal(varNumeroEmpregadoIni, varNumeroEmpregadoFim, datInicio, datFim)

        ' Runs only for the SQL backend when both dates were passed in. Each HorasEmpregado row's
        ' Ano and Mes are set from the MesesAberturaFecho period containing its Data, using
        ' dtDataIni and dtDataFim rather than the adjusted datInicio and datFim.
        If BaseSqlCronos <> "" And dtDataIni <> Nothing And dtDataFim <> Nothing Then
            strSql = "Update HorasEmpregado Set HorasEmpregado.Ano=(Select top 1 MesesAberturaFecho.Ano From MesesAberturaFecho Where HorasEmpregado.Data >= MesesAberturaFecho.DataInicio And HorasEmpregado.Data <= MesesAberturaFecho.DataFim), HorasEmpregado.Mes=(Select top 1 MesesAberturaFecho.Mes From MesesAberturaFecho Where HorasEmpregado.Data >= MesesAberturaFecho.DataInicio And HorasEmpregado.Data <= MesesAberturaFecho.DataFim) Where HorasEmpregado.NumeroEmpregado>=" & varNumeroEmpregadoIni & " And HorasEmpregado.NumeroEmpregado<=" & varNumeroEmpregadoFim & " And HorasEmpregado.Data>=" & strTimeStampSql & Format(dtDataIni, "yyyy-MM-dd") & strTimeStampSql & " And HorasEmpregado.Data<=" & strTimeStampSql & Format(dtDataFim, "yyyy-MM-dd") & strTimeStampSql
            Resultado2 = FastExecNonQuery(strSql)
        End If
        If blnCancelar And Not blnObras Then
            ' TimeSerial turns the elapsed seconds into a time, so 3725 seconds is shown as
            ' 1:02:05.
            RegistaAccao("WelnoLia, Processamento Interrompido por (" & lngUtilizadorActual & ")  Tempo processamento = " & TimeSerial(0, 0, DateDiff(DateInterval.Second, dtDataHoraInicioTurno, Now)))
        Else
            If blnObras = False Then
                RegistaAccao("WelnoLia, Fim processamento de Ponto efectuado por (" & lngUtilizadorActual & ")  Duração = " & TimeSerial(0, 0, DateDiff(DateInterval.Second, dtDataHoraInicioTurno, Now)))
            End If
        End If
        If blnObras = False Then
            ' Processing flags are cleared for every employee, not only the processed range, and
            ' only when blnObras is False.
            Resultado2 = FastExecNonQuery("UPDATE Pessoal SET Pessoal.Processar = 0")
        End If
        Return True
ErrorHand:
        ' When MsgOk is 0 the error is appended to ErrosWS.txt in the application directory
        ' instead of being shown in a message box; in either case the later steps are skipped and
        ' the Processar flags set earlier stay as they are.
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " ProcessamentoPonto() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

        ProcessamentoPonto = False
        Exit Function

    End Function


End Module
