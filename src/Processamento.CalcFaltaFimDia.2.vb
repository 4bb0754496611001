' Applies end-of-day lateness/absence rules to worked-hours records. Each row returned by the
' caller's rules query is tested against the employee's TipoHora 1 events on the days listed in
' diasprocessamento, which must end exactly at the scheduled exit time. An event passes when its
' Horas falls in the rule's AtrasoDe–AtrasoAte window; depending on the rule Tipo, it may also
' need to fit under a monthly credit or be matched by an extra record found by temExtra. A passing
' event stamps the rule's CodigoFalta on uncoded rows at the same start time. It can then trigger
' CompensacaoDiaria, or, for Tipo 5 rules, CompensacaoMensalAnual.
Option Strict Off
Option Explicit On

Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.OLEDB

Partial Module Processamento


    ''' <summary>
    ''' Returns True when every rule and event is processed, and False after any runtime error.
    ''' Updates already sent to the database before the error are left in place, since nothing here
    ''' undoes them. The employee range bounds the events query. dtDataInicio selects the month for
    ''' the monthly totals and is passed on to CompensacaoMensalAnual together with dtDataFim.
    ''' </summary>
    Public Function CalcFaltaFimDia(ByVal strQryAtrasos As String, ByVal NumeroEmpregadoIni As Long, ByVal NumeroEmpregadoFim As Long, ByVal dtDataInicio As Date, ByVal dtDataFim As Date) As Boolean
        Dim Tabela As New DataTable
        Dim TabelaEventos As New DataTable
        Dim TabelaHisto As New DataTable
        Dim i As Integer, k As Integer
        Dim bVerifExtras As Boolean, bCompensaHoras As Boolean
        Dim strQryEventos As String
        Dim dtHorasFaltaMes As Date
        Dim dtMaxFaltaMensal As Date
        Dim rsExtras As DataTable = New DataTable
        Dim intJustificacao(1, 2) As Date
        Dim dtHorarioSaida As Date
        Dim intCodigoFalta As Integer, intTipoCompensacao As Integer, intCodigoExtra As Integer
        Dim intCodigoFaltaMensal As Integer
        Dim bCumprido As Boolean
        Dim dataSeparador As String
        Dim dtHoraExtra As Date

        ' Any failure jumps to TrataErro, which stops the whole loop rather than skipping just the
        ' current rule or event.
        On Error GoTo TrataErro
        CalcFaltaFimDia = True

        ' A non-empty BaseSqlCronos selects the dialect for the whole function: quoted date
        ' literals plus the DateAdd/DateDiff and Case forms below; otherwise #-delimited literals
        ' and iif are used.
        If Principal.BaseSqlCronos <> "" Then
            dataSeparador = "'"
        Else
            dataSeparador = "#"
        End If

        ' Each rule row must carry Tipo, CodigoFalta, AosCodigoFalta, CreditoMensal, AtrasoDe,
        ' AtrasoAte, CodigoExtra and JustificacaoExtra, because the loop below reads all of them
        ' by name.
        Tabela = LigacaoFastOLEDB.FastExecReader(strQryAtrasos)
        ' The events query built inside this loop uses none of the rule's fields, so every rule is
        ' tested against the same set of events.
        For i = 0 To Tabela.Rows.Count - 1
            'Atraso com Justificação ou Abono Apos Informação
            If Principal.BaseSqlCronos <> "" Then
                'eventos
                strQryEventos = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, " &
                    "HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, HorasEmpregado.CodigoFalta, " &
                    "DateAdd(""Minute"", DatePart(""Minute"", HorariosPeriodos.HoraFim), DateAdd(""Hour"", " &
                    "DatePart(""Hour"", HorariosPeriodos.HoraFim), DateAdd(""D"", HorariosPeriodos.DiaFim, " &
                    "DiasProcEmpregado.Inicio))) AS " &
                    "HorarioSaida, FlexFim AS Flexibilidade, Descanso, TipoHoras, " &
                    "Horarios.TipoCompensacao From HorasEmpregado, HorariosPeriodos, HorariosTiposPeriodos, Horarios, " &
                    "DiasProcEmpregado, FixadiasSemana " &
                    "WHERE HorasEmpregado.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado And  " &
                    "HorasEmpregado.Data = DiasProcEmpregado.Inicio And DiasProcEmpregado.Inicio In (select dia from diasprocessamento) AND " &
                    "Horarios.Horario = HorariosPeriodos.Horario And HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia And " &
                    "(DiasProcEmpregado.NumeroEmpregado= HorasEmpregado.numeroempregado And " &
                    "DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui," &
                    "FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer) OR HorariosPeriodos.DiadeSemana = 0) " &
                    "And (DiasProcEmpregado.Horario = HorariosPeriodos.Horario OR HorariosPeriodos.Horario = 0) And " &
                    "HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo And HorariosTiposPeriodos.TipoHoras=0 And " &
                    "Descanso=0 And HorasEmpregado.TipoHora = 1 And HorasEmpregado.NumeroEmpregado >= " & CStr(NumeroEmpregadoIni) & " And HorasEmpregado.NumeroEmpregado <= " & CStr(NumeroEmpregadoFim)

            Else
                'eventos
                strQryEventos = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, HorasEmpregado.CodigoFalta," & _
                               " DateAdd(""d"",HorariosPeriodos.DiaFim + DiasProcEmpregado.Inicio, HorariosPeriodos.Horafim) AS " & _
                                "HorarioSaida, FlexFim AS Flexibilidade, Descanso, TipoHoras, " & _
                                "Horarios.TipoCompensacao From HorasEmpregado, HorariosPeriodos, HorariosTiposPeriodos, Horarios, " & _
                                "DiasProcEmpregado, FixadiasSemana " & _
                                "WHERE HorasEmpregado.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado And  " & _
                                "HorasEmpregado.Data = DiasProcEmpregado.Inicio And DiasProcEmpregado.Inicio In (select dia from diasprocessamento) AND " & _
                                "Horarios.Horario = HorariosPeriodos.Horario And HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia And " & _
                                "(DiasProcEmpregado.NumeroEmpregado= HorasEmpregado.numeroempregado And " & _
                                "DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui," & _
                                "FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer) OR HorariosPeriodos.DiadeSemana = 0) " & _
                                "And (DiasProcEmpregado.Horario = HorariosPeriodos.Horario OR HorariosPeriodos.Horario = 0) And " & _
                                "HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo And HorariosTiposPeriodos.TipoHoras=0 And " & _
                                "Descanso=0 And HorasEmpregado.TipoHora = 1 And HorasEmpregado.NumeroEmpregado >= " & CStr(NumeroEmpregadoIni) & " And HorasEmpregado.NumeroEmpregado <= " & CStr(NumeroEmpregadoFim)
            End If

            ' HorarioSaida is the processing day's start plus the period's DiaFim days plus its
            ' HoraFim time. For example, a start of 2024-03-04 00:00 with DiaFim 1 and HoraFim
            ' 06:00 gives 2024-03-05 06:00.
            TabelaEventos = LigacaoFastOLEDB.FastExecReader(strQryEventos)

            For k = 0 To TabelaEventos.Rows.Count - 1

                ' Per-event state is reset here so that a code, flag or monthly total from the
                ' previous event or rule cannot leak into this one.
                intCodigoFalta = 0
                bCompensaHoras = False
                bVerifExtras = False
                intCodigoFaltaMensal = 0
                dtHorasFaltaMes = CDate("00:00")
                dtMaxFaltaMensal = CDate("00:00")

                ' A Tipo 2 or 3 rule with AposCodigoFalta tracks that code monthly. A Tipo 1 rule
                ' tracks its own CodigoFalta, but only when its CreditoMensal is above zero. Any
                ' other case leaves the code at 0, which skips the monthly lookup.
                If (Tabela.Rows(i).Item("Tipo") = 2 Or Tabela.Rows(i).Item("Tipo") = 3) And Not (IsDBNull(Tabela.Rows(i).Item("AposCodigoFalta"))) Then
                    intCodigoFaltaMensal = Tabela.Rows(i).Item("AposCodigoFalta")
                Else
                    If Tabela.Rows(i).Item("Tipo") = 1 And Not IsDBNull(Tabela.Rows(i).Item("CreditoMensal")) Then
                        If Tabela.Rows(i).Item("CreditoMensal") > TimeSerial(0, 0, 0) Then
                            intCodigoFaltaMensal = Tabela.Rows(i).Item("CodigoFalta")
                        End If
                    End If
                End If

                If intCodigoFaltaMensal > 0 Then

                    If Principal.BaseSqlCronos <> "" Then
                        ' Each Horas value is turned into minutes since the 1899-12-30 base date.
                        ' A time-only value of 01:15 stored on that base gives 75, so the sum is a
                        ' total in minutes.
                        strQryEventos = "SELECT Sum(Case When not HorasEmpregado.Horas Is Null Then abs(DateDiff(minute ,'1899-12-30',HorasEmpregado.Horas)) end) AS TotHorasFalta FROM HorasEmpregado WHERE CodigoFalta = " & Str$(intCodigoFaltaMensal) & " And NumeroEmpregado = " & Str$(TabelaEventos.Rows(k).Item("NumeroEmpregado")) & " And Year(HorasEmpregado.DataInicio) = " & Str$(Year(dtDataInicio)) & " And Month(HorasEmpregado.DataInicio) = " & Str$(Month(dtDataInicio))
                    Else
                        ' Here the Horas values themselves are summed as date numbers, so the
                        ' result is already a date/time value.
                        strQryEventos = "SELECT Sum(iif(not HorasEmpregado.Horas Is Null ,HorasEmpregado.Horas)) AS TotHorasFalta FROM HorasEmpregado WHERE CodigoFalta = " & Str$(intCodigoFaltaMensal) & " And NumeroEmpregado = " & Str$(TabelaEventos.Rows(k).Item("NumeroEmpregado")) & " And Year(HorasEmpregado.DataInicio) = " & Str$(Year(dtDataInicio)) & " And Month(HorasEmpregado.DataInicio) = " & Str$(Month(dtDataInicio))
                    End If

                    TabelaHisto = LigacaoFastOLEDB.FastExecReader(strQryEventos)

                    ' An aggregate with no matching rows still returns one row with a NULL sum, so
                    ' reading Rows(0) is always valid and NULL is treated as no hours.
                    If Not IsDBNull(TabelaHisto.Rows(0).Item("TotHorasFalta")) Then
                        If Principal.BaseSqlCronos <> "" Then
                            ' Converts the summed minutes back into a time. For example, 95
                            ' minutes added to 00:00 gives 01:35.
                            dtHorasFaltaMes = DateAdd(DateInterval.Minute, CDbl(TabelaHisto.Rows(0).Item("TotHorasFalta")), CDate("00:00"))
                        Else
                            dtHorasFaltaMes = TabelaHisto.Rows(0).Item("TotHorasFalta")
                        End If
                    Else
                        dtHorasFaltaMes = CDate("00:00")
                    End If
                    TabelaHisto.Clear()

                    ' The monthly ceiling comes from the Atrasos row for the same code. It stays
                    ' at 00:00 for rules without a monthly code, and that value makes the credit
                    ' branch below unreachable.
                    dtMaxFaltaMensal = CDate(FuncoesWeb.LerCampoTabela("Atrasos", "CreditoMensal", "CodigoFalta=" & Str(intCodigoFaltaMensal), CDate("00:00")))

                End If
                ' When there is no exit time, dtHorarioSaida falls back to 00:00, so bCumprido can
                ' only be true if DataFim equals that value.
                If Not IsDBNull(TabelaEventos.Rows(k).Item("HorarioSaida")) And TabelaEventos.Rows(k).Item("TipoHoras") = 0 Then
                    dtHorarioSaida = FuncoesWeb.SomaHoras(TabelaEventos.Rows(k).Item("HorarioSaida"), TabelaEventos.Rows(k).Item("Flexibilidade"), 1)
                Else
                    dtHorarioSaida = CDate("00:00")
                End If

                ' Only events whose DataFim equals the computed exit time exactly are processed;
                ' an event ending even a minute earlier or later is ignored by all the rules.
                bCumprido = (TabelaEventos.Rows(k).Item("DataFim") = dtHorarioSaida)

                If bCumprido Then

                    If bCumprido Or Tabela.Rows(i).Item("Tipo") = 2 Or Tabela.Rows(i).Item("Tipo") = 5 Then
                        ' The bounds are compared as zero-padded HH:mm strings, which sort the
                        ' same way as times within a day. For example, Horas 00:20 with AtrasoDe
                        ' 00:10 and AtrasoAte 00:30 gives "00:10" <= "00:20" <= "00:30", so the
                        ' test is True.
                        If (Tabela.Rows(i).Item("Tipo") = 2 Or Tabela.Rows(i).Item("Tipo") = 3) And Not (IsDBNull(Tabela.Rows(i).Item("AposCodigoFalta"))) Then
                            'Se a Falta foi Apos Informação
                            bVerifExtras = (Format$(TabelaEventos.Rows(k).Item("Horas"), "HH:mm") >= Format$(Tabela.Rows(i).Item("AtrasoDe"), "HH:mm")) And (Format$(TabelaEventos.Rows(k).Item("Horas"), "HH:mm") <= Format(Tabela.Rows(i).Item("AtrasoAte"), "HH:mm"))
                            bCompensaHoras = bVerifExtras
                        Else
                            ' This branch is reached only by Tipo 1 rules with a positive monthly
                            ' credit. The event must fit the window, and the HH:mm text of
                            ' SomaHoras applied to the month total and this event's Horas must not
                            ' exceed the credit.
                            If dtMaxFaltaMensal > CDate("00:00") Then

                                'Total de Horas de Falta (mês)
                                bVerifExtras = (Format$(TabelaEventos.Rows(k).Item("Horas"), "HH:mm") >= Format(Tabela.Rows(i).Item("AtrasoDe"), "HH:mm")) And (Format(TabelaEventos.Rows(k).Item("Horas"), "HH:mm") <= Format(Tabela.Rows(i).Item("AtrasoAte"), "HH:mm")) And Format(FuncoesWeb.SomaHoras(dtHorasFaltaMes, (TabelaEventos.Rows(k).Item("Horas")), 1), "HH:mm") <= CStr(Format(dtMaxFaltaMensal, "HH:mm"))
                                bCompensaHoras = bVerifExtras
                            Else
                                ' Tipo 2 without AposCodigoFalta also requires temExtra to find an
                                ' unjustified extra record that day that is at least as long as
                                ' this event.
                                If Tabela.Rows(i).Item("Tipo") = 2 Then
                                    'Se a Falta foi Apos informação
                                    bVerifExtras = (Format(TabelaEventos.Rows(k).Item("Horas"), "HH:mm") >= Format(Tabela.Rows(i).Item("AtrasoDe"), "HH:mm")) And (Format(TabelaEventos.Rows(k).Item("Horas"), "HH:mm") <= Format(Tabela.Rows(i).Item("AtrasoAte"), "HH:mm")) And (temExtra(TabelaEventos.Rows(k).Item("NumeroEmpregado"), TabelaEventos.Rows(k).Item("DataInicio"), TabelaEventos.Rows(k).Item("Horas")))
                                    bCompensaHoras = bVerifExtras
                                Else
                                    ' Tipo 5 sets only bCompensaHoras. bVerifExtras stays False,
                                    ' so Tipo 5 always goes to the Else branch at the end instead
                                    ' of the stamping step.
                                    If Tabela.Rows(i).Item("Tipo") = 5 Then
                                        'Se é Abono Apos Informação
                                        bCompensaHoras = (Format(TabelaEventos.Rows(k).Item("Horas"), "HH:mm") >= Format(Tabela.Rows(i).Item("AtrasoDe"), "HH:mm")) And (Format(TabelaEventos.Rows(k).Item("Horas"), "HH:mm") <= Format(Tabela.Rows(i).Item("AtrasoAte"), "HH:mm"))
                                    Else
                                        ' Tipo 0 sets bVerifExtras without bCompensaHoras, so it
                                        ' can stamp codes but never reaches CompensacaoDiaria.
                                        ' Rule types not matched above leave both flags False.
                                        If Tabela.Rows(i).Item("Tipo") = 0 Then
                                            bVerifExtras = (Format(TabelaEventos.Rows(k).Item("Horas"), "HH:mm") >= Format(Tabela.Rows(i).Item("AtrasoDe"), "HH:mm")) And (Format(TabelaEventos.Rows(k).Item("Horas"), "HH:mm") <= Format(Tabela.Rows(i).Item("AtrasoAte"), "HH:mm"))
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        If bVerifExtras Then
                            'Verifica se Existem Extras na Alteração de Horas e na Mesma Data e se no mesmo momento,
                            'Existir Falta, nos casos de Abono/Justificação Com/Após Informação com decota de Horas Diárias
                            strQryEventos = "SELECT HorasEmpregado.Horas, HorasEmpregado.CodigoFalta " &
                                "FROM HorasEmpregado  WHERE HorasEmpregado.TipoHora = 1 AND HorasEmpregado.CodigoFalta Is Null AND HorasEmpregado.NumeroEmpregado = " & Str(TabelaEventos.Rows(k).Item("NumeroEmpregado")) & " And HorasEmpregado.DataInicio = " & dataSeparador & Format$(TabelaEventos.Rows(k).Item("DataInicio"), "yyyy-MM-dd HH:mm:ss") & dataSeparador & " ORDER BY HorasEmpregado.DataInicio"
                            ' The rows looked up are the uncoded TipoHora 1 records that start at
                            ' exactly the same moment as this event, which may include the event
                            ' itself.
                            rsExtras = LigacaoFastOLEDB.FastExecReader(strQryEventos)

                            If rsExtras.Rows.Count > 0 Then
                                If Tabela.Rows(i).Item("Tipo") = 3 Then
                                    ' For Tipo 3 the stored hours come from the first unstamped
                                    ' row's Horas and AtrasoAte via Arredonda; other types keep
                                    ' the first unstamped row's Horas.
                                    dtHoraExtra = Arredonda(CDate(rsExtras.AsEnumerable.ElementAtOrDefault(0).Item("Horas")), Tabela.Rows(i).Item("AtrasoAte"), Nothing)
                                Else
                                    dtHoraExtra = CDate(rsExtras.AsEnumerable.ElementAtOrDefault(0).Item("Horas"))
                                End If
                                ' intCodigoFalta becomes non-zero only when matching rows exist,
                                ' and it therefore also gates the daily compensation below.
                                intCodigoFalta = Tabela.Rows(i).Item("CodigoFalta")
                                ' Rewrites Horas and CodigoFalta on every TipoHora 1 row at this
                                ' employee's DataInicio that has no code yet.
                                strQryEventos = "Update HorasEmpregado Set HorasEmpregado.Horas=" & dataSeparador & IIf(Principal.BaseSqlCronos <> "", "1899-12-30 ", "") & Format(dtHoraExtra, "HH:mm") & dataSeparador & "," &
                                    " HorasEmpregado.CodigoFalta=" & CStr(intCodigoFalta) & " Where HorasEmpregado.TipoHora = 1" &
                                    " And HorasEmpregado.NumeroEmpregado = " & TabelaEventos.Rows(k).Item("NumeroEmpregado") &
                                    " And HorasEmpregado.DataInicio = " & dataSeparador & Format$(TabelaEventos.Rows(k).Item("DataInicio"), "yyyy-MM-dd HH:mm:ss") & dataSeparador &
                                    " And HorasEmpregado.CodigoFalta Is Null"

                                ' The update matches on CodigoFalta Is Null, so running it twice
                                ' for the same moment changes nothing the second time, because the
                                ' rows already carry a code.
                                LigacaoFastOLEDB.FastExecNonQuery(strQryEventos)
                            End If

                            ' The next event reuses rsExtras, so the table is cleared here.
                            rsExtras.Clear()
                            ' Daily compensation needs both the window pass from a compensating
                            ' rule type and a successful stamp in this pass.
                            If (bCompensaHoras And (intCodigoFalta > 0)) And TabelaEventos.Rows(k).Item("TipoHoras") = 0 Then
                                'Compensa horas diárias

                                intCodigoExtra = IIf(Not IsDBNull(Tabela.Rows(i).Item("CodigoExtra")), Tabela.Rows(i).Item("CodigoExtra"), 0)
                                ' A missing CodigoExtra is passed as 0 and a missing
                                ' JustificacaoExtra as 2.
                                CompensacaoDiaria(TabelaEventos.Rows(k).Item("NumeroEmpregado"), TabelaEventos.Rows(k).Item("Horas"), intCodigoFalta, TabelaEventos.Rows(k).Item("Data"), IIf(Not IsDBNull(Tabela.Rows(i).Item("JustificacaoExtra")), Tabela.Rows(i).Item("JustificacaoExtra"), 2), intCodigoExtra)
                            End If
                        Else
                            'Se a Justificação No Mesmo Momento, compensa as Horas de Trabalho
                            If Tabela.Rows(i).Item("Tipo") = 5 Then
                                ' For Tipo 5, the code is taken from the rule even though no rows
                                ' were stamped.
                                intCodigoFalta = Tabela.Rows(i).Item("CodigoFalta")

                                If bCompensaHoras And (intCodigoFalta > 0) And TabelaEventos.Rows(k).Item("TipoHoras") = 0 Then
                                    intCodigoExtra = IIf(Not IsDBNull(Tabela.Rows(i).Item("CodigoExtra")), Tabela.Rows(i).Item("CodigoExtra"), 0)
                                    ' Monthly/annual compensation runs only when the rule has a
                                    ' positive CodigoExtra and the event itself has no absence
                                    ' code yet.
                                    If Tabela.Rows(i).Item("Tipo") = 5 And intCodigoExtra > 0 And IsDBNull(TabelaEventos.Rows(k).Item("CodigoFalta")) Then
                                        'Compensa horas mensal/anual
                                        intTipoCompensacao = IIf(IsDBNull(TabelaEventos.Rows(k).Item("TipoCompensacao")), 0, TabelaEventos.Rows(k).Item("TipoCompensacao"))
                                        ' A NULL schedule TipoCompensacao is passed as 0. The
                                        ' processing period dtDataInicio–dtDataFim is forwarded
                                        ' unchanged.
                                        CompensacaoMensalAnual(TabelaEventos.Rows(k).Item("NumeroEmpregado"), TabelaEventos.Rows(k).Item("DataInicio"), TabelaEventos.Rows(k).Item("Horas"), intCodigoFalta, dtDataInicio, dtDataFim, IIf(Not IsDBNull(Tabela.Rows(i).Item("JustificacaoExtra")), Tabela.Rows(i).Item("JustificacaoExtra"), 2), intCodigoExtra, True, True, intTipoCompensacao)
                                    End If

                                End If
                            End If
                        End If
                    End If
                End If
            Next k
        Next
        ' Skips the error handler so that the True set at the start is the result.
        Exit Function
TrataErro:
        ' Errors are written to ErrosWS.txt in the application directory when MsgOk is 0, and
        ' shown in a message box otherwise.
        CalcFaltaFimDia = False
        If Principal.MsgOk = 0 Then
            FuncoesWeb.GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " CalcFaltaFimDia() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

        Exit Function


    End Function


    ''' <summary>
    ''' Reports whether the employee has a TipoHora 2 record without JustificacaoExtra on the
    ''' calendar day of dtDataHoraIni whose Horas is not shorter than dtHoras. Returns False when
    ''' there is no such record and after an error, because the function value is never set on that
    ''' path.
    ''' </summary>
    Public Function temExtra(ByVal lngNumeroEmpregado As Long, ByVal dtDataHoraIni As Date, ByVal dtHoras As Date) As Boolean

        Dim Tabela As New DataTable
        Dim dataSeparador As String
        Dim StrSQL As String


        On Error GoTo TrataErro

        ' Uses the same dialect switch as CalcFaltaFimDia, so date literals match the connected
        ' database.
        If Principal.BaseSqlCronos <> "" Then
            dataSeparador = "'"
        Else
            dataSeparador = "#"
        End If

        ' Only the date part of dtDataHoraIni is used, so an event that starts on one day never
        ' matches extras recorded on the next.
        StrSQL = "SELECT HorasEmpregado.Numeroempregado, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, " &
            "HorasEmpregado.Horas, HorasEmpregado.TipoHora " &
            " FROM HorasEmpregado " &
            " WHERE HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " AND HorasEmpregado.Data = " & dataSeparador & Format$(dtDataHoraIni, "yyyy-MM-dd") & dataSeparador &
            " And HorasEmpregado.TipoHora = 2 And HorasEmpregado.JustificacaoExtra Is Null"

        Tabela = LigacaoFastOLEDB.FastExecReader(StrSQL)
        ' Only the first returned row is checked; further extra records on the same day are
        ' ignored.
        If Tabela.Rows.Count <> 0 Then
            ' The HH:mm strings are compared as text. For example, an extra of 00:45 against a
            ' 00:30 event gives "00:45" not less than "00:30", so the result is True.
            If Not (Format$(Tabela.Rows(0).Item("Horas"), "HH:mm") < Format$(dtHoras, "HH:mm")) Then
                temExtra = True
            Else
                temExtra = False
            End If
        Else
            temExtra = False
        End If
        Tabela.Clear()
        Exit Function
TrataErro:
        ' The error is logged or displayed in the same way as in CalcFaltaFimDia, tagged
        ' TemExtra().
        If Principal.MsgOk = 0 Then
            FuncoesWeb.GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " TemExtra() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

        Exit Function

    End Function


End Module
