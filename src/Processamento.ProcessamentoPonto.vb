' Runs time-attendance processing for a range of employees over a date window and builds their
' HorasEmpregado results. It first settles the window from the arguments, MesesAberturaFecho or
' DiasProcessamento, and uses the Pessoal.Processar flag (set to -1) to mark which employees take
' part. Next it reads settings from SisConfiguracaoGeral into locals and module-level fields, and
' then calls a fixed chain of routines. That chain builds processing days, cleans and completes
' punches, runs the per-employee calculation, and then adjusts overtime, absences, allowances and
' rounding, each over the same employee range and datas–datae window. The order matters because
' each routine works on the rows the earlier ones left. It returns True only if it reaches the
' end; any runtime error jumps to TrataErro and returns False.
Imports WelnoLia.LordaVex.FuncoesWeb
Imports WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB

Partial Module Processamento

    ''' <summary>
    ''' Processamento do ponto, cria tabela HorasEMpregado
    ''' </summary>
    ''' <param name="blnObras">true: processamento de obras</param>
    ''' <param name="lngNumeroEmpregadoIni">Número do empregado inicial</param>
    ''' <param name="lngNumeroEmpregadoFim">Número do empregado final</param>
    ''' <param name="dtDataIni">Data inicial</param>
    ''' <param name="dtDataFim">Data final</param>
    ''' <param name="lngEvento">lngEvento para processar (global)</param>
    ''' <returns>true se o processamento ocorreu com sucesso, false caso contrário</returns>
    Function ProcessamentoPonto(ByVal blnObras As Boolean, ByVal lngNumeroEmpregadoIni As Long, ByVal lngNumeroEmpregadoFim As Long, ByVal dtDataIni As Date, ByVal dtDataFim As Date, ByVal lngEvento As Long, ByVal strParametros As String) As Boolean
        Dim rs As New DataTable
        Dim rsobra As New DataTable
        Dim dtGlobalArredondarExtrasPara As Date
        Dim dtGlobalArredondarExtrasDepoisDe As Date
        Dim blnArredondamentoParcial As Boolean

        ' From here on any runtime error skips the remaining steps and goes to TrataErro, so a
        ' half-finished run can leave Processar flags and partly updated rows behind.
        On Error GoTo TrataErro
        Dim LimiteInferiorTempoExtra As Date
        Dim dtInicio As Date
        Dim blnTurnosValidosNosFeriados As Boolean
        Dim blnContinuarCiclo As Boolean
        Dim dtDataGlobal As Date
        Dim blnExportarInicioFimDiaPonto As Boolean
        Dim datas As DateTime
        Dim datae As DateTime
        Dim lngTotalRecordsAfetados As Long
        Dim strNEmp As String
        Dim blnzero As Boolean
        Dim blnProcessarGlobal As Boolean
        Dim strSQL As String
        Dim AcessoAplicacao As String
        Dim sp As String
        Dim strCampo As String
        Dim ExtraPeriodoDescanso As Integer

        ' Set False first so every early Exit Function and the error handler return False; only
        ' the final step sets True.
        ProcessamentoPonto = False
        ' AcessoAplicacao names the backend for EliminarFaltasExtrasNaoConfirmadas. With neither
        ' database configured, nothing is processed.
        If BaseAccessCronos <> "" Then
            AcessoAplicacao = "Access"
        Else
            If BaseSqlCronos <> "" Then
                AcessoAplicacao = "Odbc"
            Else
                Exit Function
            End If
        End If
        ' sp wraps date literals in SQL text: quotes for the SQL backend, hashes for Access. A
        ' date formatted yyyy-MM-dd therefore becomes 'yyyy-MM-dd' or #yyyy-MM-dd#.
        If BaseSqlCronos <> "" Then
            sp = "'"
        Else
            sp = "#"
        End If

        ' DateDiff by year counts calendar-year boundaries, so a start in year N and an end in N+2
        ' gives 2 and the window is replaced. A start in N and an end in N+1 gives 1 and is kept.
        If dtDataIni <> #12:00:00 AM# And DateDiff(DateInterval.Year, dtDataIni, dtDataFim) > 1 Then
            ' Builds a yyyy-M-01 string for the first day of the current month, which is converted
            ' implicitly to Date.
            dtDataIni = Year(Now) & "-" & Month(Now) & "-01"
            dtDataFim = Now
        End If

        ' Three ways to get the window: an explicit start; only an end, which is widened back to
        ' the start of its open/close month period; or neither, which runs from the earliest
        ' processing day up to now.
        If dtDataIni > #12:00:00 AM# Then
            datas = dtDataIni
            datae = dtDataFim
        Else
            If dtDataFim > #12:00:00 AM# Then
                ' Looks up the MesesAberturaFecho period containing dtDataFim. If none is found,
                ' or its start is null, the window collapses to that single day.
                rs = FastExecReader("SELECT MesesAberturaFecho.DataInicio, MesesAberturaFecho.DataFim From MesesAberturaFecho " &
                   "WHERE " & sp & Format(dtDataFim, "yyyy-MM-dd") & sp &
                         " between MesesAberturaFecho.DataInicio And MesesAberturaFecho.DataFim")
                If rs.Rows.Count <> 0 Then
                    If Not IsDBNull(rs.Rows(0).Item("DataInicio")) Then
                        datas = rs.Rows(0).Item("DataInicio")
                    Else
                        datas = dtDataFim
                    End If
                    datae = dtDataFim
                Else
                    datas = dtDataFim
                    datae = dtDataFim
                End If
                rs.Clear()

                ' The "& """ turns a missing or null result into an empty string. So when no
                ' employee is flagged, every employee without a dismissal date and with number 1
                ' or above is flagged.
                If FastExecScalar("Select Pessoal.NumeroEmpregado From Pessoal Where Pessoal.Processar<>0") & "" = "" Then
                    lngTotalRecordsAfetados = FastExecNonQuery("UPDATE Pessoal SET Pessoal.Processar = -1 Where Pessoal.Demissao Is Null And Pessoal.NumeroEmpregado>=1")
                End If
                ' Writes the settled window back into the parameters, because dtDataIni and
                ' dtDataFim are read again further down.
                dtDataIni = datas
                dtDataFim = datae
            Else
                ' If DiasProcessamento is empty, datas and datae keep the Date default of midnight
                ' of day zero.
                rs = FastExecReader("SELECT DiasProcessamento.Dia From DiasProcessamento Order By DiasProcessamento.Dia")
                If rs.Rows.Count <> 0 Then
                    datas = rs.Rows(0).Item("Dia")
                    datae = Now
                End If
                rs.Clear()
            End If
        End If

        ' Moves the start forward one day at a time until ValidaData accepts it. If it reaches the
        ' end first, the run stops and returns False.
        While Not ValidaData(datas, #12:00:00 AM#, "", True)
            If datas < datae Then
                datas = DateAdd(DateInterval.Day, 1, datas)
            Else
                Exit Function
            End If
        End While

        ' Same for the end, moving backward. Together the two loops can only narrow the window,
        ' never widen it.
        While Not ValidaData(datae, #12:00:00 AM#, "", True)
            If datae > datas Then
                datae = DateAdd(DateInterval.Day, -1, datae)
            Else
                Exit Function
            End If
        End While
        ' strNEmp is a list of employee numbers linked to the event and is placed straight into IN
        ' (...) clauses. Val(strNEmp) <> 0 means the list begins with a non-zero number.
        strNEmp = LersisEventosPessoal(lngEvento)
        ' With no start employee given, the range comes from the event's employees or from the
        ' lowest and highest flagged employees still employed on datas. If no employee is flagged,
        ' the run stops.
        If lngNumeroEmpregadoIni <= 0 Then
            blnzero = True

            If lngEvento <> 0 And Val(strNEmp) <> 0 Then ' esta a ser seleccionado pelo lngEvento ? 
                FastExecNonQuery("UPDATE Pessoal SET Pessoal.Processar = -1 " &
               "Where Pessoal.Demissao Is Null And Pessoal.NumeroEmpregado In (" & strNEmp & ")")
            Else
                rs = FastExecReader("SELECT Pessoal.NumeroEmpregado From Pessoal Where Pessoal.NumeroEmpregado >= 1 And " &
                    "Pessoal.Processar<>0 And (Pessoal.Demissao Is Null Or Pessoal.Demissao > " & sp & Format(datas, "yyyy-MM-dd") & sp & ") " &
                    "Order By Pessoal.NumeroEmpregado")
                If rs.Rows.Count = 0 Then
                    Exit Function
                Else
                    lngNumeroEmpregadoIni = rs.Rows(0).Item("NumeroEmpregado")
                    lngNumeroEmpregadoFim = (rs.Rows(rs.Rows.Count - 1).Item("NumeroEmpregado"))
                    blnzero = False
                End If

                rs.Clear()
            End If
        End If


        'blnExportarInicioFimDiaPonto Then processamento: se entrada depois de saída, entrada dia X fica saída dia X+1
        blnExportarInicioFimDiaPonto = LerCampoTabela("SisConfiguracaoGeral", "ExportarInicioFimDiaPonto", "Codigo=1", False)
        ' Only when configured and a window start exists. It re-dates punches so Data equals the
        ' calendar day of DataHoraHorario, inside the employee range. Rows with Manual -1 or -6,
        ' or with RegistadoPor set, are left untouched.
        If blnExportarInicioFimDiaPonto And datas <> #12:00:00 AM# Then ' exportación por turnos: se entren por la tarde pasar a dia X+1
            strCampo = "UPDATE Ponto SET Ponto.Data = Cast(Ponto.DataHoraHorario As Date)"
            strCampo = strCampo & " Where Ponto.Data <> Cast(Ponto.DataHoraHorario As Date)"
            strCampo = strCampo & " And Ponto.NumeroEmpregado >= " & lngNumeroEmpregadoIni & " And Ponto.NumeroEmpregado <= " & lngNumeroEmpregadoFim
            strCampo = strCampo & " AND Ponto.Data >= " & sp & Format(datas, "yyyy-MM-dd") & sp
            ' The upper bound is the day after datae, exclusive, so every punch dated on datae is
            ' included.
            strCampo = strCampo & " AND Ponto.Data < " & sp & Format(DateAdd(DateInterval.Day, 1, datae), "yyyy-MM-dd") & sp
            strCampo = strCampo & " And Ponto.Manual <> -1 And Ponto.Manual <> -6 And Ponto.RegistadoPor Is Null"
            lngTotalRecordsAfetados = FastExecNonQuery(strCampo)
            ' After re-dating, work-site data is exported to Ponto and entry order is rebuilt, so
            ' both see the corrected dates.
            ProcessamentoObras.ExportardadosparaPonto(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae)
            OrdemEntrada(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae, lngEvento, strNEmp)
        End If

        ' dtIntervaloPontosRepetidos is a field, not a local, and it is set here before
        ' InserirPontoObraAnterior and EliminarPontosRepetidos receive it.
        dtIntervaloPontosRepetidos = LerCampoTabela("SisConfiguracaoGeral", "IntervaloPontosRepetidos", "Codigo=1", #12:00:00 AM#)

        If LerCampoTabela("SisConfiguracaoGeral", "ContinuacaoAutomaticaObras", "Codigo=1", False) Then
            ' Starts from the value DiaUtil returns for the day before dtDataIni, so this step
            ' reaches back before the window start.
            dtInicio = DiaUtil(DateAdd("d", -1, dtDataIni), "*", -1)
            ProcessamentoObras.InserirPontoObraAnterior(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, dtInicio, dtDataFim, dtIntervaloPontosRepetidos)
        End If

        ' A missing settings row or a null ArredondamentoParcialObras ends the run here, returning
        ' False before any processing step.
        If FastExecScalar("Select SisConfiguracaoGeral.ArredondamentoParcialObras From SisConfiguracaoGeral " &
                          "Where Codigo=1") & "" = "" Then
            Exit Function
        End If
        ' These rounding settings are stored in fields declared outside this function, and they
        ' are set before the processing chain below runs.
        dtArredondarExtrasPara = LerCampoTabela("SisConfiguracaoGeral", "ArredondarExtrasPara", "Codigo=1", #12:00:00 AM#)
        dtArredondarExtrasDepoisDe = LerCampoTabela("SisConfiguracaoGeral", "ArredondarExtrasDepoisDe", "Codigo=1", #12:00:00 AM#)
        blnArredondarEntradaSaidaDia = LerCampoTabela("SisConfiguracaoGeral", "ArredondarEntradaSaidaDia", "Codigo=1", False)


        ' True when any grade has ArredondarInicioPara set, otherwise when any has
        ' ArredondarFimPara set. The lookup returns the grade's Escalao, or 0 when nothing
        ' matches.
        blnArredondarInicioFimExtras = LerCampoTabela("Especialidadesescaloes", "Escalao", "Not ArredondarInicioPara Is Null", 0) <> 0
        If blnArredondarInicioFimExtras = False Then
            blnArredondarInicioFimExtras = LerCampoTabela("Especialidadesescaloes", "Escalao", "Not ArredondarFimPara Is Null", 0) <> 0
        End If

        dtGlobalArredondarExtrasPara = LerCampoTabela("SisConfiguracaoGeral", "ArredondarExtrasPara", "Codigo=1", "#12:00:00 AM#")
        dtGlobalArredondarExtrasDepoisDe = LerCampoTabela("SisConfiguracaoGeral", "ArredondarExtrasDepoisDe", "Codigo=1", "#12:00:00 AM#")
        blnArredondamentoParcial = LerCampoTabela("SisConfiguracaoGeral", "ArredondamentoParcial", "Codigo=1", False)
        ExtraPeriodoDescanso = LerCampoTabela("SisConfiguracaoGeral", "ExtraPeriodoDescanso", "Codigo=1", 0)

        ' Flags the range again. With an event list, only the listed employees inside the range
        ' are flagged.
        If lngEvento <> 0 And Val(strNEmp) <> 0 Then ' esta a ser seleccionado pelo lngEvento ? 
            lngTotalRecordsAfetados = FastExecNonQuery("UPDATE Pessoal SET Pessoal.Processar = -1 " &
                "Where Pessoal.Demissao Is Null And Pessoal.NumeroEmpregado In (" & strNEmp & ")" &
                " And NumeroEmpregado >= " & lngNumeroEmpregadoIni & " And NumeroEmpregado <= " & lngNumeroEmpregadoFim)
        Else
            lngTotalRecordsAfetados = FastExecNonQuery("UPDATE Pessoal SET Pessoal.Processar = -1 " &
                   "Where Pessoal.Demissao Is Null And NumeroEmpregado >= " & lngNumeroEmpregadoIni & " And NumeroEmpregado <= " & lngNumeroEmpregadoFim)
        End If

        'registar erro caso empregado demitido
        Dim dt As Date
        ' dt stays at the Date default unless nothing was flagged. In that case the start
        ' employee's dismissal date is read and, if present, logged as an error.
        If lngTotalRecordsAfetados = 0 Then
            dt = LerCampoTabela("Pessoal", "Demissao", "Pessoal.NumeroEmpregado = " & lngNumeroEmpregadoIni, #12:00:00 AM#)
        End If
        If dt <> #12:00:00 AM# Then 'verificar demissao e emfalta
            RegistaErro(0, "Empregado nº " & lngNumeroEmpregadoIni & " demitido em: " & Format(dt, "dd-MM-yyyy"), "-")
        Else
            ' If no employee is flagged at all, a general error is logged, but processing still
            ' continues.
            If LerCampoTabela("Pessoal", "NumeroEmpregado", "Pessoal.Processar<>0", 0) = 0 Then
                RegistaErro(0, "Verificar Horários dos empregados / Data Demissão, ou abertura / fecho de meses", "-")
            End If
        End If

        ' The loop ends only when ActualizarHorarioEmpregados3 leaves blnContinuarCiclo False;
        ' nothing else here changes it.
        If LerCampoTabela("SisConfiguracaoGeral", "ActualizarHorarioEmpregados", "Codigo=1", 0) And Not blnProcessarGlobal Then
            blnContinuarCiclo = True
            While blnContinuarCiclo
                ActualizarHorarioEmpregados3(blnContinuarCiclo, 2, lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae)
            End While
        End If

        ' Start time for the duration written to the log at the end.
        dtDataGlobal = Now

        If Not blnObras Then
            RegistaAccao("WelnoLia, Início processamento de Ponto Efectuado por (" & lngUtilizadorActual & ") Local: " & NomeComputador() & " Filtro: Emp. " & lngNumeroEmpregadoIni & " a " & lngNumeroEmpregadoFim & " entre " & datas & " e " & datae)
        End If


        ' Forced False before the day-building calls, whatever the employee selection above set.
        blnzero = False


        ' Processing days are built first, then per-employee days. The SQL variant is used only on
        ' the SQL backend when DiasProcEmpregado has a Horario1 column.
        DiasProcessamento(datas, datae, True, 0, "", True, True, 0, 0)
        If BaseSqlCronos <> "" And TemCampo("DiasProcEmpregado", "Horario1") Then
            DiasProcessamentoEmpregadoSql(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae, blnzero, 12, lngEvento, 0)
        Else
            DiasProcessamentoEmpregado(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae, blnzero, 12, lngEvento, 0)
        End If


        ' Duplicate punches are removed before day start/end detection, which begins one day
        ' before datas so punches spanning midnight into the first day are seen.
        EliminarPontosRepetidos(datas, dtIntervaloPontosRepetidos)


        RecolhaDados.VerHoraInicioFimDia(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, DateAdd(DateInterval.Day, -1, datas), datae, lngEvento)

        ' The mode comes from the first Horarios row with a non-zero InserirPontosEmFalta. Mode 1
        ' fills kinds 1 and 4, mode 2 fills kinds 1 to 4, and mode 3 inserts predicted punches and
        ' lunch. Any non-zero mode then applies the missing-punch penalty.
        If LerCampoTabela("Horarios", "InserirPontosEmFalta", "Horarios.InserirPontosEmFalta<>0", 0) <> 0 Then
            strModulo = LerCampoTabela("SisConfiguracaoGeral", "Aplicacao", "Codigo=1", "Cronos")
            If LerCampoTabela("Horarios", "InserirPontosEmFalta", "Horarios.InserirPontosEmFalta<>0", 0) = 1 Then
                InserirFalhaPicagens(1, lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae, strModulo = "Obras")
                InserirFalhaPicagens(4, lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae, strModulo = "Obras")
            ElseIf LerCampoTabela("Horarios", "InserirPontosEmFalta", "Horarios.InserirPontosEmFalta<>0", 0) = 2 Then
                InserirFalhaPicagens(1, lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae, strModulo = "Obras")
                InserirFalhaPicagens(2, lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae, strModulo = "Obras")
                InserirFalhaPicagens(3, lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae, strModulo = "Obras")
                InserirFalhaPicagens(4, lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae, strModulo = "Obras")
            ElseIf LerCampoTabela("Horarios", "InserirPontosEmFalta", "Horarios.InserirPontosEmFalta<>0", 0) = 3 Then
                LimiteInferiorTempoExtra = LerCampoTabela("SisConfiguracaoGeral", "LimiteInferiorTempoExtra", "Codigo=1", #12:00:00 AM#)
                RecolhaDados.InserirPontoPrevisto(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae, False, True, True)
                RecolhaDados.InserirPontoPrevistoAlmoco(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae, False, LimiteInferiorTempoExtra, False, True, False, True)
            End If
            InserirPenalizacaoFalhaPonto(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae, 0)
        End If

        ' Predicted punches are inserted separately whenever any schedule enables
        ' InserirPontoPrevisto, in addition to the mode-3 insertion above.
        If Val(FastExecScalar("Select Horarios.InserirPontoPrevisto From Horarios Where InserirPontoPrevisto<>0") & "") <> 0 Then
            LimiteInferiorTempoExtra = LerCampoTabela("SisConfiguracaoGeral", "LimiteInferiorTempoExtra", "Codigo=1", #12:00:00 AM#)
            RecolhaDados.InserirPontoPrevisto(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae, True, True, False)
            RecolhaDados.InserirPontoPrevistoAlmoco(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae, True, LimiteInferiorTempoExtra, True, True, False, False)
        End If

        InterromperPeriodoTrabalho(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae, 0)

        ' Entry order is rebuilt after all insertions and interruptions, so inserted punches are
        ' ordered too.
        OrdemEntrada(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae, lngEvento, strNEmp)

        ' Rows with a null DiaInicio get both DiaInicio and DiaFim set to 0 before per-employee
        ' processing.
        FastExecNonQuery("UPDATE HorariosPeriodos SET DiaInicio = 0, DiaFim = 0 Where HorariosPeriodos.DiaInicio Is Null")
        blnTurnosValidosNosFeriados = LerCampoTabela("SisConfiguracaoGeral", "TurnosValidosNosFeriados", "Codigo=1", 0)

        ' CodNormalNoturno is a field: the first grade with non-zero NumeroHorasNormais, or 0 if
        ' there is none.
        CodNormalNoturno = LerCampoTabela("EspecialidadesEscaloes", "Escalao", "NumeroHorasNormais <> 0", 0)

        ' Unconfirmed absences and overtime are removed before ProcessaEmpregados recalculates the
        ' window.
        EliminarFaltasExtrasNaoConfirmadas(AcessoAplicacao, lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae)

        ' Main per-employee calculation. The calls after it adjust the rows it produces, so they
        ' must stay after it.
        ProcessaEmpregados(blnTurnosValidosNosFeriados, dtGlobalArredondarExtrasPara, dtGlobalArredondarExtrasDepoisDe, blnArredondamentoParcial, lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae, lngEvento, False, strNEmp)
        ValidarHoraInicioSubturno(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae)
        escaloesBancoHoras(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae)

        escaloesMaximoAno(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datae)
        DescansoCompensatorio(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae, ExtraPeriodoDescanso)
        CriarExtraaPartirServicoExterno(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae)
        CompensacoesManuaisExtras(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, #12:00:00 AM#, datas, datae)


        atrasos(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae, lngEvento, strNEmp, ExtraPeriodoDescanso)
        CreditoMensal(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae)

        FaltaSemanalMensal(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae)

        inserirFaltasPontoWeb(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae, lngEvento, strNEmp)

        arredondarextras2("2,3", lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae, dtGlobalArredondarExtrasPara, dtGlobalArredondarExtrasDepoisDe, blnArredondamentoParcial, False, lngEvento)

        ' A WHERE condition without the keyword, limiting HorasEmpregado to the employee range and
        ' the datas–datae window, for arredondarFaltas.
        strSQL = " HorasEmpregado.NumeroEmpregado >= " & lngNumeroEmpregadoIni & " And HorasEmpregado.NumeroEmpregado <= " & lngNumeroEmpregadoFim &
        " And HorasEmpregado.Data >= " & sp & Format(datas, "yyyy-MM-dd") & sp &
        " And HorasEmpregado.Data <= " & sp & Format(datae, "yyyy-MM-dd") & sp
        arredondarFaltas(strSQL)

        escaloesMaximoMes(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae)

        ConverterExtrasAjudasCusto(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae)
        SubsidioAlimentacaoNormal(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae)
        SubsidioAlimentacaoSuplementar(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae)
        FaltaporOmissao(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae)
        pausaPagaManual(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae)
        JustificacaoExtraMaximoBHMensal(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae)
        ' The accumulated time-bank balance is computed after all the adjustments above have
        ' changed the hours.
        SaldoAcumuladoBH(lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, datas, datae)

        ' SQL backend only. It sets Ano and Mes from the MesesAberturaFecho period containing each
        ' row's Data, or null if no period matches. It uses dtDataIni–dtDataFim, which can be
        ' wider than datas–datae after the ValidaData loops.
        If BaseSqlCronos <> "" And dtDataIni <> #12:00:00 AM# And dtDataFim <> #12:00:00 AM# Then
            strCampo = "Update HorasEmpregado Set HorasEmpregado.Ano=(Select top 1 MesesAberturaFecho.Ano From MesesAberturaFecho " &
                               "Where HorasEmpregado.Data >= MesesAberturaFecho.DataInicio And " &
                               "HorasEmpregado.Data <= MesesAberturaFecho.DataFim), HorasEmpregado.Mes=(Select top 1 MesesAberturaFecho.Mes " &
                               "From MesesAberturaFecho Where HorasEmpregado.Data >= MesesAberturaFecho.DataInicio And " &
                               "HorasEmpregado.Data <= MesesAberturaFecho.DataFim) Where HorasEmpregado.NumeroEmpregado>=" & lngNumeroEmpregadoIni & " And " &
                               "HorasEmpregado.NumeroEmpregado<=" & lngNumeroEmpregadoFim & " And " &
                               "HorasEmpregado.Data>=" & sp & Format(dtDataIni, "yyyy-MM-dd") & sp & " And " &
                               "HorasEmpregado.Data<=" & sp & Format(dtDataFim, "yyyy-MM-dd") & sp
            lngTotalRecordsAfetados = FastExecNonQuery(strCampo)
        End If


        If blnProcessarGlobal = True And blnObras = False Then
            ' TimeSerial turns elapsed seconds into a time, e.g. 3725 seconds gives 1:02:05.
            RegistaAccao("WelnoLia, Processamento Interrompido por (" & lngUtilizadorActual & ")  Tempo processamento = " & TimeSerial(0, 0, DateDiff(DateInterval.Second, dtDataGlobal, Now)))
        Else
            If Not blnObras Then
                RegistaAccao("WelnoLia, Fim processamento de Ponto efectuado por (" & lngUtilizadorActual & ")  Duração = " & TimeSerial(0, 0, DateDiff(DateInterval.Second, dtDataGlobal, Now)))
            End If
        End If

        If Not blnObras Then
            ' Clears the flag for every employee, not just the range. In work-site mode the flags
            ' are kept for the caller.
            FastExecNonQuery("UPDATE Pessoal SET Pessoal.Processar = 0")
        End If
        ProcessamentoPonto = True
        Exit Function

TrataErro:
        ' With MsgOk 0 the error is appended to ErrosWS.txt in the application directory;
        ' otherwise it is shown in a message box. The result stays False.
        If (MsgOk = 0) Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " ProcessamentoPonto() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Exit Function
    End Function

End Module
