' Applies manual adjustments to HorasEmpregado rows for a range of employee numbers and dates,
' building SQL text whose date literals suit either a SQL Server base (when BaseSqlCronos is set)
' or an OLE DB one. CompensacoesManuaisExtras first narrows the range to the open/close month
' period of a given absence date. It then tries each escalão's compensated absence code through
' CompensacoesManuais, which hands every matching absence row to CompensacaoMensal.
' pausaPagaManual splits pauses longer than the paid limit, and DescansoCompensatorio records
' hours for rests between punched days that fall short of a limit. Each routine logs errors to
' ErrosWS.txt when MsgOk is 0 and shows a message box otherwise.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.SQL
Imports WelnoLia.LordaVex.DAL.OLEDB
Partial Module Processamento

    ''' <summary>
    ''' Runs the compensation for one escalão after another until one reports that its absences were
    ''' fully compensated. DataIniProc and DataFimProc are ByVal, so replacing them below changes
    ''' only the range passed on.
    ''' </summary>
    Public Sub CompensacoesManuaisExtras(ByVal NumeroEmpregadoIni As Long, ByVal NumeroEmpregadoFim As Long, ByVal DataFalta As Date, ByVal DataIniProc As Date, ByVal DataFimProc As Date)

        Dim Rst As New DataTable
        On Error GoTo TrataErro
        Dim i As Integer
        Dim Cont As Boolean
        Dim CommandText As String
        Dim Texto As String

        ' Date literals are wrapped in ' when BaseSqlCronos names a SQL Server base and in #
        ' otherwise, the Access/Jet form. Every routine here makes the same choice.
        If BaseSqlCronos <> "" Then
            Texto = "'"
        Else
            Texto = "#"
        End If

        ' A DataFalta left at the Date default means no absence date was given, and the caller's
        ' range is kept as is.
        If DataFalta <> #12:00:00 AM# Then

            Rst = FastExecReader("SELECT MesesAberturaFecho.DataInicio, MesesAberturaFecho.DataFim From MesesAberturaFecho " & _
                                 "WHERE " & Texto & Format(DataFalta, "yyyy-MM-dd") & Texto & " between MesesAberturaFecho.DataInicio And MesesAberturaFecho.DataFim")

            ' Only the first matching period is used. A null bound falls back to DataFalta itself,
            ' so a period open on one side shrinks to that day on that side. If no period contains
            ' the date, the caller's range stays.
            If Rst.Rows.Count <> 0 Then
                If Not IsDBNull(Rst.Rows(0)("DataInicio")) Then
                    DataIniProc = Rst.Rows(0)("DataInicio")
                Else
                    DataIniProc = DataFalta
                End If

                If Not IsDBNull(Rst.Rows(0)("DataFim")) Then
                    DataFimProc = Rst.Rows(0)("Datafim")
                Else
                    DataFimProc = DataFalta
                End If
            End If

            Rst.Clear()

        End If

        ' Ordering by code and then OrdemCompensacao makes escalões that share a compensated
        ' absence code get tried in their configured order.
        Rst = FastExecReader("Select Escalao, CodigoFaltaCompensada From EspecialidadesEscaloes Where Not CodigoFaltaCompensada Is Null Order By CodigoFaltaCompensada, OrdemCompensacao")

        i = 0
        Cont = False
        ' Stops at the first escalão for which CompensacoesManuais returns True. A handled error
        ' there returns False, so the loop goes on.
        Do While (i < Rst.Rows.Count) And Not Cont
            Cont = CompensacoesManuais(NumeroEmpregadoIni, _
                                     NumeroEmpregadoFim, _
                                     DataIniProc, _
                                     DataFimProc, _
                                     Rst.Rows(i)("CodigoFaltaCompensada"), _
                                     Rst.Rows(i)("Escalao")
                                    )
            i = i + 1
        Loop

        Rst.Clear()
        Exit Sub

' Any error ends the routine here without resuming, so the remaining escalões are not tried.
TrataErro:
        If MsgOk = 0 Then
            Call FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\" & "ErrosWS.txt", Now & " CompensacaoMensal(). ")
        Else
            MsgBox(Err.Description)
        End If
    End Sub


    ''' <summary>
    ''' Returns True only when absence rows were found and Faltas, the hours value of the last row
    ''' processed, equals the zero date after the loop. It returns False when the code is 0, when
    ''' nothing matches, or when an error is handled.
    ''' </summary>
    Public Function CompensacoesManuais(ByVal NumeroEmpregadoIni As Long, _
                               ByVal NumeroEmpregadoFim As Long, _
                               ByVal DataInicio As Date, _
                               ByVal DataFim As Date, _
                               ByVal intCodigoFaltaCompensacao As Integer, _
                               ByVal CodigoExtraCompensacao As Integer) As Boolean

        Dim Resultado As Boolean
        Dim Faltas As Date
        Dim Rst As New DataTable
        Dim i As Integer
        Dim ParaCompesar(1, 2) As Date
        Dim Contador As Integer
        Dim Dif As Integer
        On Error GoTo TrataErro
        Resultado = False

        ' Code 0 means the escalão has no compensated absence, and the function returns the
        ' default False.
        If intCodigoFaltaCompensacao = 0 Then Exit Function

        Dim CommandText As String
        Dim Texto As String

        If BaseSqlCronos <> "" Then
            Texto = "'"
        Else
            Texto = "#"
        End If

        ' Selects rows with TipoHora 1 that carry the given absence code, within the employee
        ' range and the date range. The dates are compared in yyyy-MM-dd form.
        CommandText = "SELECT " & _
                         "HorasEmpregado.NumeroEmpregado, " & _
                         " HorasEmpregado.Data, " & _
                         "HorasEmpregado.DataInicio, " & _
                         "HorasEmpregado.DataFim, " & _
                         "HorasEmpregado.Horas, " & _
                         "HorasEmpregado.CodigoFalta, " & _
                         "HorasEmpregado.TipoHora " & _
                         "FROM HorasEmpregado " & _
                         "WHERE " & _
                         "HorasEmpregado.TipoHora = 1 " & _
                         " And HorasEmpregado.CodigoFalta = " & intCodigoFaltaCompensacao & _
                         " And HorasEmpregado.NumeroEmpregado >= " & NumeroEmpregadoIni & _
                         " And HorasEmpregado.NumeroEmpregado <= " & NumeroEmpregadoFim & _
                         " And HorasEmpregado.Data >= " & Texto & Format(DataInicio, "yyyy-MM-dd") & Texto & _
                         " And HorasEmpregado.Data <= " & Texto & Format(DataFim, "yyyy-MM-dd") & Texto
        Rst = FastExecReader(CommandText)


        i = 0
        Do While i < Rst.Rows.Count
            Faltas = Rst.Rows(i)("Horas")
            ' Each row is passed to CompensacaoMensal with its own DataInicio and hours and with
            ' the full processing range. The escalão goes in as the extra compensation code,
            ' followed by the fixed arguments 2, True, False and 0.
            Call CompensacaoMensal(Rst.Rows(i)("NumeroEmpregado"), _
                                         Rst.Rows(i)("DataInicio"), _
                                         Faltas, _
                                         intCodigoFaltaCompensacao, _
                                         DataInicio, _
                                         DataFim, _
                                         2, _
                                         CodigoExtraCompensacao, _
                                         True, _
                                         False, _
                                         0)

            i = i + 1
        Loop

        ' With no matching rows, Faltas keeps the Date default, which equals #12:00:00 AM#. The
        ' result is then False, so the caller goes on to further escalões.
        Resultado = Rst.Rows.Count <> 0 AndAlso Faltas = #12:00:00 AM#

Sair:
        CompensacoesManuais = Resultado
        Exit Function

TrataErro:
        ' These two error numbers are ignored. Resume Next continues at the statement after the
        ' one that failed, so a failing CompensacaoMensal call does not stop the remaining rows.
        If Err.Number = 3022 Or Err.Number = 3146 Then Resume Next


        If MsgOk = 0 Then
            Call FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\" & "ErrosWS.txt", Now & " CompensacoesManuais() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        ' Any other error forces False and leaves through Sair, so the caller moves on to the next
        ' escalão.
        Resultado = False
        Resume Sair

    End Function


    ''' <summary>
    ''' Caps each row of the TipoFalta 6 absence at LimiteSuperiorTempoFalta and records the time
    ''' beyond that limit as a separate row. Nothing happens if no such absence code exists or if
    ''' the limit is the zero date.
    ''' </summary>
    Public Sub pausaPagaManual(ByVal lngNumeroEmpregadoIni As Long, ByVal lngNumeroEmpregadoFim As Long, ByVal dtdataInicio As Date, ByVal dtDataFim As Date)
        Dim Rst As New DataTable
        On Error GoTo TrataErro
        Dim i As Integer
        Dim commandText As String
        Dim Espaco As String
        Dim intCodigoFaltaPausaNaoPagada As Integer
        Dim dtTempoPausaPaga As Date
        Dim dteDif As Date
        Dim RstUpd As New DataTable

        If BaseSqlCronos <> "" Then
            Espaco = "'"
        Else
            Espaco = "#"
        End If

        ' -1 is the not-found default and is checked below.
        intCodigoFaltaPausaNaoPagada = FuncoesWeb.LerCampoTabela("Faltas", "CodigoFalta", "TipoFalta=6", -1)

        'Esta em  branco estão marcadas todas como paga

        If intCodigoFaltaPausaNaoPagada <> -1 Then
            dtTempoPausaPaga = FuncoesWeb.LerCampoTabela("FixaTiposFaltas", "LimiteSuperiorTempoFalta", "TipoFalta=6", #12:00:00 AM#)
            If dtTempoPausaPaga <> #12:00:00 AM# Then

                ' Horas holds a duration as a time on 1899-12-30, so the limit is written as that
                ' date plus HH:mm. Only pauses strictly longer than the limit are read. For a
                ' 00:30 limit the filter on SQL Server is Horas > '1899-12-30 00:30'.
                commandText = "SELECT HorasEmpregado.NumeroEmpregado, " & _
                "HorasEmpregado.DataInicio, " & _
                "HorasEmpregado.DataFim, " & _
                "HorasEmpregado.Horas " & _
                "FROM HorasEmpregado " & _
                "WHERE " & _
                "HorasEmpregado.TipoHora = 1 " & _
                "And HorasEmpregado.CodigoFalta = " & intCodigoFaltaPausaNaoPagada & _
                " AND HorasEmpregado.NumeroEmpregado >= " & lngNumeroEmpregadoIni & _
                " AND HorasEmpregado.NumeroEmpregado <= " & lngNumeroEmpregadoFim & _
                " AND HorasEmpregado.Data >= " & Espaco & Format(dtdataInicio, "yyyy-MM-dd") & Espaco & _
                " AND HorasEmpregado.Data <= " & Espaco & Format(dtDataFim, "yyyy-MM-dd") & Espaco & _
                " And Horas > " & Espaco & "1899-12-30 " & Format(dtTempoPausaPaga, "HH:mm") & Espaco

                Rst = FastExecReader(commandText)
                i = 0
                Do While (i < Rst.Rows.Count)

                    ' dteDif comes from FuncoesWeb.DateTimeDif of the limit and the row's Horas,
                    ' and it becomes the hours value of the inserted row.
                    dteDif = FuncoesWeb.DateTimeDif(dtTempoPausaPaga, Rst.Rows(i)("Horas"))

                    ' The row is read again by employee and DataInicio at minute precision, the
                    ' same key the update below uses.
                    commandText = "SELECT HorasEmpregado.NumeroEmpregado, " & _
                    "HorasEmpregado.DataInicio, " & _
                    "HorasEmpregado.DataFim, " & _
                    "HorasEmpregado.Horas " & _
                    "FROM HorasEmpregado " & _
                    "WHERE " & _
                    "HorasEmpregado.TipoHora = 1 " & _
                    "AND HorasEmpregado.NumeroEmpregado = " & Rst.Rows(i)("NumeroEmpregado") & _
                    " AND HorasEmpregado.DataInicio = " & Espaco & Format(Rst.Rows(i)("DataInicio"), "yyyy-MM-dd HH:mm") & Espaco

                    RstUpd = FastExecReader(commandText)


                    ' When the re-read finds nothing, the row is left unchanged and no split
                    ' happens.
                    If RstUpd.Rows.Count <> 0 Then
                        ' The new row spans from the time SomaHoras yields for DataInicio and the
                        ' limit to the original DataFim, with dteDif as its hours. It is inserted
                        ' before the original row is shortened.
                        InserirHorasEmpregado(RstUpd.Rows(0)("NumeroEmpregado"), _
                        RstUpd.Rows(0)("DataInicio"), _
                        FuncoesWeb.SomaHoras(RstUpd.Rows(0)("DataInicio"), _
                                             dtTempoPausaPaga, 1), _
                                             RstUpd.Rows(0)("DataFim"), _
                                             dteDif, 1, 0, 0, -1, #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, False, 0, "", False, False, #12:00:00 AM#, 0, False, "0", 0, 0)

                        RstUpd.Clear()

                        ' The original row is cut to end at the time SomaHoras yields from
                        ' DataInicio and the limit, and its Horas is set to exactly the limit.
                        commandText = "Update HorasEmpregado Set " & _
                        "DataFim=" & Espaco & Format(FuncoesWeb.SomaHoras(Rst.Rows(i)("DataInicio"), _
                                             dtTempoPausaPaga, 1), "yyyy-MM-dd HH:mm") & Espaco & "," & _
                        " Horas=" & Espaco & "1899-12-30 " & Format(dtTempoPausaPaga, "HH:mm") & Espaco & _
                        " WHERE HorasEmpregado.TipoHora = 1" & _
                        " AND HorasEmpregado.NumeroEmpregado = " & Rst.Rows(i)("NumeroEmpregado") & _
                        " AND HorasEmpregado.DataInicio = " & Espaco & Format(Rst.Rows(i)("DataInicio"), "yyyy-MM-dd HH:mm") & Espaco

                        ' FastExecReader also runs the UPDATE, and its result table is not read.
                        RstUpd = FastExecReader(commandText)

                    End If

                    i = i + 1
                Loop

                Rst.Clear()

            End If
        End If
Sair:
        Exit Sub
' This handler has no Resume, so after logging the sub ends and any remaining rows are not
' processed.
TrataErro:
        If MsgOk = 0 Then
            Call FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\" & "ErrosWS.txt", Now & " PausaPagaManual() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

    End Sub


    ''' <summary>
    ''' Records compensatory hours when the rest between one punched day's last punch and the next
    ''' punched day's first punch is shorter than LimiteDescanso.
    ''' </summary>
    Public Sub DescansoCompensatorio(ByVal lngEmpregadoIni As Long, ByVal lngEmpregadoFim As Long, ByVal dtDataIni As Date, ByVal dtDataFim As Date, ByVal intExtraPeriodoDescanso As Integer)

        Dim Rst As New DataTable
        Dim dteEntrada As Date
        Dim dteSaida As Date
        Dim dtDescansoCompensatorio As Date
        Dim dteDif As Date
        On Error GoTo TrataErro
        Dim i As Integer
        Dim commandText As String
        Dim Espaco As String
        Dim intCodigoHora As Integer
        Dim LimiteDescanso As Date


        ' Uses the first Horarios row with a CodigoExtraCompensacao of 1 or more, and exits when
        ' there is none. That code also picks the escalão whose LimiteFolgaHoras is the rest
        ' limit, which defaults to 11:00.
        intCodigoHora = FuncoesWeb.LerCampoTabela("Horarios", "CodigoExtraCompensacao", "CodigoExtraCompensacao >= 1", 0)
        If intCodigoHora = 0 Then Exit Sub


        LimiteDescanso = FuncoesWeb.LerCampoTabela("EspecialidadesEscaloes", "LimiteFolgaHoras", "Escalao = " & intCodigoHora, #11:00:00 AM#)


        If BaseSqlCronos <> "" Then
            Espaco = "'"
        Else
            Espaco = "#"
        End If

        ' Espaco was already set just above, and each branch sets it again before building its own
        ' query.
        If BaseSqlCronos <> "" Then
            Espaco = "'"
            ' On SQL Server the punches come from qryDescansoCompensatorio, starting one day
            ' before dtDataIni so that the rest leading into the first day is measured.
            commandText = "SELECT " & _
                          "NumeroEmpregado, " & _
                          "Data, " & _
                          "DataHoraHorario, " & _
                          "Horario, " & _
                          "EntradaSaida " & _
                "FROM qryDescansoCompensatorio " & _
                "WHERE qryDescansoCompensatorio.NumeroEmpregado >= " & lngEmpregadoIni & _
                 " And qryDescansoCompensatorio.NumeroEmpregado <= " & lngEmpregadoFim & _
                 " AND qryDescansoCompensatorio.Data >= " & Espaco & Format(DateAdd(DateInterval.Day, -1, dtDataIni), "yyyy-MM-dd") & Espaco & _
                 " AND qryDescansoCompensatorio.Data <= " & Espaco & Format(dtDataFim, "yyyy-MM-dd") & Espaco & _
                 " ORDER BY NumeroEmpregado, Data, DataHoraHorario, EntradaSaida"
        Else
            Espaco = "#"
            ' The OLE DB query builds the same shape itself. Each employee day's latest punch with
            ' Anulado=0 is tagged EntradaSaida 1 (from the day before dtDataIni) and its earliest
            ' one 0 (from dtDataIni). Sorted by employee, date, time and flag, each day's 0 row
            ' precedes its 1 row, so a day's 1 row is followed by the next punched day's 0 row.
            commandText = "SELECT " & _
            "Ponto.NumeroEmpregado, " & _
            "Ponto.Data, " & _
                        "Max(Ponto.DataHoraHorario) AS DataHoraHorario, " & _
                        "DiasProcEmpregado.Horario, " & _
                        "1 As EntradaSaida " & _
           "FROM Ponto INNER JOIN DiasProcEmpregado ON (Ponto.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado) AND (Ponto.Data = DiasProcEmpregado.Inicio) " & _
            "WHERE Ponto.Anulado=0 And Ponto.NumeroEmpregado >= " & lngEmpregadoIni & _
            " And Ponto.NumeroEmpregado <= " & lngEmpregadoFim & _
            " AND Ponto.Data >= " & Espaco & Format(DateAdd(DateInterval.Day, -1, dtDataIni), "yyyy-MM-dd") & Espaco & _
             " AND Ponto.Data <= " & Espaco & Format(dtDataFim, "yyyy-MM-dd") & Espaco & _
            " GROUP BY Ponto.NumeroEmpregado, " & _
            "Ponto.Data, " & _
            "DiasProcEmpregado.Horario" & _
            " UNION " & _
            "SELECT Ponto.NumeroEmpregado, " & _
            "Ponto.Data, " & _
            "Min(Ponto.DataHoraHorario) AS DataHoraHorario, " & _
            "DiasProcEmpregado.Horario, " & _
            "0 As EntradaSaida " & _
        "FROM Ponto INNER JOIN DiasProcEmpregado ON (Ponto.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado) AND (Ponto.Data = DiasProcEmpregado.Inicio) " & _
        "WHERE Ponto.Anulado=0 And Ponto.NumeroEmpregado >= " & lngEmpregadoIni & _
        " And Ponto.NumeroEmpregado <= " & lngEmpregadoFim & _
        " AND Ponto.Data >= " & Espaco & Format(dtDataIni, "yyyy-MM-dd") & Espaco & _
         " AND Ponto.Data <= " & Espaco & Format(dtDataFim, "yyyy-MM-dd") & Espaco & _
        " GROUP BY Ponto.NumeroEmpregado, " & _
            "Ponto.Data, " & _
            "DiasProcEmpregado.Horario" & _
        " ORDER BY NumeroEmpregado, Data, DataHoraHorario, EntradaSaida"
        End If
        Rst = FastExecReader(commandText)

        i = 0
        ' i advances by one per pass, so each row is tried as the start of a pair with the row
        ' after it.
        Do While i < Rst.Rows.Count
            ' Only a 1 row followed by a 0 row gives a real gap. A 0-then-1 pair sets both ends to
            ' the zero date, and a 1-then-1 pair gives a negative difference. Math.Max turns both
            ' of these into 0, which the > test below skips.
            If Rst.Rows(i)("EntradaSaida") = 1 Then
                dteEntrada = Rst.Rows(i)("DataHoraHorario")
            Else
                dteEntrada = #12:00:00 AM#
            End If
            i = i + 1
            ' Pairs are formed only within one employee, and the last row of the set has no
            ' partner.
            If i < Rst.Rows.Count AndAlso CLng(Rst.Rows(i)("NumeroEmpregado")) = CLng(Rst.Rows(i - 1)("NumeroEmpregado")) Then
                If Rst.Rows(i)("EntradaSaida") = 0 Then
                    dteSaida = Rst.Rows(i)("DataHoraHorario")
                Else
                    dteSaida = #12:00:00 AM#
                End If

                ' The gap in minutes becomes a time of day. For example, a last punch at 22:00 and
                ' a first punch at 06:00 the next day give 480 minutes, so dtDescansoCompensatorio
                ' is 08:00, below the default 11:00 limit.
                dtDescansoCompensatorio = DateAdd(DateInterval.Minute, Math.Max(0, DateDiff(DateInterval.Minute, dteEntrada, dteSaida)), #12:00:00 AM#)

                If dtDescansoCompensatorio > #12:00:00 AM# And dtDescansoCompensatorio < LimiteDescanso Then

                    ' The shortfall between LimiteDescanso and the actual rest comes from
                    ' SomaHoras with factor -1.
                    dteDif = FuncoesWeb.SomaHoras(LimiteDescanso, dtDescansoCompensatorio, -1)

                    ' The hours are booked on the Data of the second punch, the day the short rest
                    ' ends, with 2, intCodigoHora and intExtraPeriodoDescanso.
                    Call InserirHorasEmpregado(Rst.Rows(i)("NumeroEmpregado"), _
                       Rst.Rows(i)("Data"), _
                       Rst.Rows(i)("Data"), _
                        Rst.Rows(i)("Data"), _
                       dteDif, _
                        2, _
                        intCodigoHora, 0, -1, _
                       #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, False, 0, "", False, False, #12:00:00 AM#, intExtraPeriodoDescanso, False, "0", 0, 0)

                End If
            End If
        Loop
        Rst.Clear()

Sair:
        Exit Sub
TrataErro:
        ' As in CompensacoesManuais, these two error numbers resume at the next statement, so one
        ' failing insert does not stop the loop.
        If Err.Number = 3022 Or Err.Number = 3146 Then Resume Next

        If MsgOk = 0 Then
            Call FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\" & "ErrosWS.txt", Now & " CompensacoesManuais() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Resume Sair
    End Sub

End Module
