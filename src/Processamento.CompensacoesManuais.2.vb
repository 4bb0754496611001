' Builds compensation and time-split records in HorasEmpregado for a range of employee numbers and
' dates, sending string-built SQL through a shared OLE DB helper. CompensacoesManuaisExtras can
' widen the date range to the open/close month around an absence date. It then walks the escalão
' table and calls CompensacoesManuais for each compensated absence code, which hands each matching
' TipoHora 1 record to CompensacaoMensal. pausaPagaManual splits paid-break records that exceed a
' configured limit into a capped record and an overflow record. DescansoCompensatorio credits the
' shortfall when the gap between consecutive punches is below a rest limit. Errors go to
' ErrosWS.txt or to a message box, depending on MsgOk.
Partial Module Processamento


    ''' <summary>
    ''' When DataFalta is set, DataIniProc and DataFimProc are replaced by the MesesAberturaFecho
    ''' period that contains it. The escalão rows are then tried in CodigoFaltaCompensada,
    ''' OrdemCompensacao order, and the scan stops at the first CompensacoesManuais call that
    ''' returns True.
    ''' </summary>
    Public Sub CompensacoesManuaisExtras(ByVal NumeroEmpregadoIni As Long, _
                                   ByVal NumeroEmpregadoFim As Long, _
                                   ByVal DataFalta As Date, _
                                   ByVal DataIniProc As Date, _
                                   ByVal DataFimProc As Date)
        'CompensacaoManual:
        ' Processar Compensações para o periodo de data parametrizado nos processamentos.
        ' Estas compensações são do tipo manual e não estão parametrizadas em nenhum calculo periodico.
        Dim RsFaltas As New DataTable
        On Error GoTo Erro_CompensacoesManuais
        ' Date literals take single quotes when BaseSqlCronos is set (SQL Server) and the
        ' Access/Jet # delimiter otherwise; every routine below makes the same choice.
        Dim Separador As String = If(Principal.BaseSqlCronos <> "", "'", "#")
        ' CDate("00:00:00") equals the Date default, so an unset DataFalta skips the period lookup
        ' and keeps the caller's range.
        If DataFalta <> CDate("00:00:00") Then
            RsFaltas = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT MesesAberturaFecho.DataInicio, MesesAberturaFecho.DataFim From " _
                                           & "MesesAberturaFecho WHERE " & Separador & Format(DataFalta, "yyyy-MM-dd") & Separador _
                                                & " between MesesAberturaFecho.DataInicio And MesesAberturaFecho.DataFim")

            ' Only the first matching period is used, and a null bound collapses to DataFalta
            ' itself; a null DataFim, for example, ends the range on the absence day. With no
            ' matching period the caller's dates stay in force.
            If RsFaltas.Rows.Count <> 0 Then
                If Not IsDBNull(RsFaltas.Rows(0)("DataInicio")) Then
                    DataIniProc = RsFaltas.Rows(0)("DataInicio")
                Else
                    DataIniProc = DataFalta
                End If

                If Not IsDBNull(RsFaltas.Rows(0)("DataFim")) Then
                    DataFimProc = RsFaltas.Rows(0)("Datafim")
                Else
                    DataFimProc = DataFalta
                End If
            Else
                'As datas das compensações, serão os dias já imputados
            End If
            RsFaltas.Clear()
        End If

        ' Escalões with a null CodigoFaltaCompensada are left out, and the ordering decides which
        ' escalão is tried first for a given absence code.
        RsFaltas = _
           LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Select Escalao, CodigoFaltaCompensada From " & _
                   "EspecialidadesEscaloes Where Not CodigoFaltaCompensada Is Null Order By CodigoFaltaCompensada, OrdemCompensacao")
        Dim Contador As Integer = 0
        Dim Compensado As Boolean = False
        ' The loop continues only while Compensado is False, so one True result ends it even when
        ' later escalões remain; with no rows nothing is processed.
        While Contador < RsFaltas.Rows.Count And Compensado = False
            Compensado = CompensacoesManuais(NumeroEmpregadoIni, NumeroEmpregadoFim, DataIniProc, DataFimProc, RsFaltas.Rows(Contador)("CodigoFaltaCompensada"), RsFaltas.Rows(Contador)("Escalao"))

            Contador = Contador + 1
        End While
        RsFaltas.Clear()
        Exit Sub

Erro_CompensacoesManuais:
        ' MsgOk = 0 selects silent, timestamped logging to ErrosWS.txt in DirectoriaAplicacao; any
        ' other value shows the error interactively. Either way the Sub then ends without
        ' retrying.
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " CompensacaoMensal(). ")
        Else
            MsgBox(Err.Description)
        End If
    End Sub


    ''' <summary>
    ''' Takes absence records (TipoHora 1) of one absence code within the employee and date range.
    ''' Each record's Horas goes to CompensacaoMensal as the amount to compensate, together with
    ''' CodigoExtraCompensacao.
    ''' </summary>
    Public Function CompensacoesManuais(ByVal NumeroEmpregadoIni As Long, _
                                   ByVal NumeroEmpregadoFim As Long, _
                                   ByVal DataInicio As Date, _
                                   ByVal DataFim As Date, _
                                   ByVal intCodigoFaltaCompensacao As Integer, _
                                   ByVal CodigoExtraCompensacao As Integer) As Boolean

        Dim dataFaltaParaProc As DateTime
        Dim RsFaltasSemMarcacao As New DataTable
        Dim horasEmpregado(1, 2) As DateTime

        On Error GoTo Erro_CompensacoesManuais

        ' Set first, so the early exit for code 0, and any error raised before the final
        ' assignment, both return False.
        CompensacoesManuais = False

        If intCodigoFaltaCompensacao = 0 Then Exit Function

        Dim Separador As String = If(Principal.BaseSqlCronos <> "", "'", "#")

        RsFaltasSemMarcacao = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT HorasEmpregado.NumeroEmpregado, " _
                                 & " HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, " _
                                 & "HorasEmpregado.Horas, HorasEmpregado.CodigoFalta, HorasEmpregado.TipoHora " _
                                 & "FROM HorasEmpregado WHERE HorasEmpregado.TipoHora = 1 " _
                                 & " And HorasEmpregado.CodigoFalta = " & intCodigoFaltaCompensacao _
                                 & " And HorasEmpregado.NumeroEmpregado >= " & NumeroEmpregadoIni _
                                 & " And HorasEmpregado.NumeroEmpregado <= " & NumeroEmpregadoFim _
                                 & " And HorasEmpregado.Data >= " & Separador & Format(DataInicio, "yyyy-MM-dd") & Separador _
                                 & " And HorasEmpregado.Data <= " & Separador & Format(DataFim, "yyyy-MM-dd") & Separador)
        Dim Contador As Integer = 0
        While Contador < RsFaltasSemMarcacao.Rows.Count
            ' Horas holds the absence length as a time value. The variable outlives the loop,
            ' because the return value is computed from the last row's Horas.
            dataFaltaParaProc = RsFaltasSemMarcacao.Rows(Contador)("Horas")

            ' Each record is compensated on its own, using the record's DataInicio while the whole
            ' processing range is passed as the window. A duplicate-key error that reaches this
            ' routine's handler resumes after this call, so the loop carries on.
            CompensacaoMensal(RsFaltasSemMarcacao.Rows(Contador)("NumeroEmpregado"), RsFaltasSemMarcacao.Rows(Contador)("DataInicio"), _
                              dataFaltaParaProc, _
                              intCodigoFaltaCompensacao, DataInicio, DataFim, 2, CodigoExtraCompensacao, True, False, 0)

            Contador = Contador + 1
        End While


        ' dataFaltaParaProc starts at the Date default, which equals DateTime.MinValue. The result
        ' is therefore True when no record matched (or the last Horas was MinValue), and False
        ' once records were handed on. Zero rows thus returns True, which stops the escalão scan
        ' in CompensacoesManuaisExtras.
        CompensacoesManuais = (dataFaltaParaProc = DateTime.MinValue)

        Exit Function

Erro_CompensacoesManuais:

        ' Errors 3022 and 3146 are treated as duplicate keys: Resume Next skips only the failing
        ' statement and continues, so one duplicate does not abort the remaining records.
        If Err.Number = 3022 Or Err.Number = 3146 Then
            'Chave duplicada na tabela. (Provavelmente gerado por marcações eliminadas.)
            Resume Next
        End If

        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " CompensacoesManuais() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

    End Function

    'A pausa paga é referida em ponto fraccionado, mas no cronos é considerada como 30 minutos corridos
    Sub pausaPagaManual(ByVal lngNumeroEmpregadoIni As Long, ByVal lngNumeroEmpregadoFim As Long, ByVal dtdataInicio As DateTime, ByVal dtDataFim As DateTime)

        Dim rsHorasEmpregado As DataTable = New DataTable
        Dim pausaPaga As Date
        Dim limiteSuperior As DateTime
        Dim rsTemp As DataTable = New DataTable

        On Error GoTo Erro_PausaPagaManual

        Dim sqlUpdateHorasEmpregado As String
        Dim Separador As String = If(Principal.BaseSqlCronos <> "", "'", "#")

        Dim intPausaPaga As Integer
        ' The paid-break absence code is the Faltas row with TipoFalta 6; -1 means none was found,
        ' and nothing is done.
        intPausaPaga = LordaVex.FuncoesWeb.LerCampoTabela("Faltas", "CodigoFalta", "TipoFalta=6", -1)
        If intPausaPaga = -1 Then Exit Sub

        'Pode ter valor == 0 -> não ir buscar
        limiteSuperior = LordaVex.FuncoesWeb.LerCampoTabela("FixaTiposFaltas", "LimiteSuperiorTempoFalta", "TipoFalta=6", DateTime.MinValue)
        ' A missing limit comes back as DateTime.MinValue and ends the routine before any record
        ' is touched.
        If limiteSuperior = DateTime.MinValue Then Exit Sub


        ' Selects in-range paid-break records whose Horas exceed the limit. Horas is compared as a
        ' time of day on the 1899-12-30 base date, to the minute.
        rsHorasEmpregado = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas " & _
                                                                              "FROM HorasEmpregado WHERE HorasEmpregado.TipoHora = 1 And HorasEmpregado.CodigoFalta = " & intPausaPaga & " " & _
                                                                              "AND HorasEmpregado.NumeroEmpregado >= " & lngNumeroEmpregadoIni & _
                                                                              " AND HorasEmpregado.NumeroEmpregado <= " & lngNumeroEmpregadoFim & _
                                                                              " AND HorasEmpregado.Data >= " & Separador & Format(dtdataInicio, "yyyy-MM-dd") & Separador & _
                                                                              " AND HorasEmpregado.Data <= " & Separador & Format(dtDataFim, "yyyy-MM-dd") & Separador & _
                                                                              " And Horas > " & Separador & "1899-12-30 " & Format(limiteSuperior, "HH:mm") & Separador)


        For i As Integer = 0 To rsHorasEmpregado.Rows.Count - 1

            ' pausaPaga is the part beyond the limit; a 00:45 break with a 00:30 limit gives
            ' 00:15.
            pausaPaga = LordaVex.FuncoesWeb.DateTimeDif(limiteSuperior, rsHorasEmpregado.Rows(i)("Horas"))

            ' Re-reads the employee's TipoHora 1 record with that start time (matched to the
            ' minute), and the split only happens if such a record is found.
            sqlUpdateHorasEmpregado = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas FROM HorasEmpregado WHERE HorasEmpregado.TipoHora = 1 AND HorasEmpregado.NumeroEmpregado = " & rsHorasEmpregado.Rows(i)("NumeroEmpregado") & " AND HorasEmpregado.DataInicio = " & Separador & Format(rsHorasEmpregado.Rows(i)("DataInicio"), "yyyy-MM-dd HH:mm") & Separador

            rsTemp = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(sqlUpdateHorasEmpregado)
            ' The insert runs first, and its new record starts at DataInicio plus the limit. The
            ' update below matches on the original DataInicio, so it reaches only the original
            ' record. Example: 12:00–12:45 with a 00:30 limit becomes 12:00–12:30 holding 00:30,
            ' plus a new 12:30–12:45 record holding 00:15.
            If rsTemp.Rows.Count Then
                'Inserir as horas que excedem o limite da pausa paga
                Call InserirHorasEmpregado(rsTemp.Rows(0)("NumeroEmpregado"), _
                                            rsTemp.Rows(0)("DataInicio"), _
                                            LordaVex.FuncoesWeb.SomaHoras(rsTemp.Rows(0)("DataInicio"), limiteSuperior, 1), _
                                            rsTemp.Rows(0)("DataFim"), _
                                            pausaPaga, 1, 0, 0, -1, Nothing, Nothing, Nothing, _
                                            False, 0, "", False, False, Nothing, 0, False, "0", 0, 0)

                'Atualizar o registo inicial, "cortando" as horas que excedem o limite à folga
                rsTemp.Clear()
                ' Caps the original record: DataFim becomes DataInicio plus the limit, and Horas
                ' becomes exactly the limit on the base date.
                sqlUpdateHorasEmpregado = "Update HorasEmpregado Set DataFim=" & Separador & Format(LordaVex.FuncoesWeb.SomaHoras(rsHorasEmpregado.Rows(i)("DataInicio"), limiteSuperior, 1), "yyyy-MM-dd HH:mm") & Separador & _
                    ", Horas=" & Separador & "1899-12-30 " & Format(limiteSuperior, "HH:mm") & Separador & _
                    " WHERE HorasEmpregado.TipoHora = 1 AND HorasEmpregado.NumeroEmpregado = " & rsHorasEmpregado.Rows(i)("NumeroEmpregado") & " AND HorasEmpregado.DataInicio = " & Separador & Format(rsHorasEmpregado.Rows(i)("DataInicio"), "yyyy-MM-dd HH:mm") & Separador

                ' The UPDATE is sent through the same reader helper, and the returned table is not
                ' used.
                rsTemp = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(sqlUpdateHorasEmpregado)
            End If
        Next
        rsHorasEmpregado.Clear()

        Exit Sub

Erro_PausaPagaManual:

        ' Unlike the other two handlers, this one has no duplicate-key resume, so any error ends
        ' the split loop at that record.
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " PausaPagaManual() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If


    End Sub

    ''' <summary>
    ''' Credits, as TipoHora 2 hours, the part of a minimum rest not reached between one punch and
    ''' the next punch of the same employee. intExtraPeriodoDescanso is passed through to
    ''' InserirHorasEmpregado.
    ''' </summary>
    Public Sub DescansoCompensatorio(ByVal lngEmpregadoIni As Long, ByVal lngEmpregadoFim As Long, ByVal dtDataIni As DateTime, ByVal dtDataFim As DateTime, ByVal intExtraPeriodoDescanso As Integer)

        Dim dtTempoDescansoCompensatorio As DateTime
        Dim rsPonto As DataTable = New DataTable

        On Error GoTo Erro_PausaPagaManual

        Dim dtHoraSaida As DateTime
        Dim dtHoraEntrada As DateTime
        Dim dtLimiteFolga As DateTime
        Dim dtTempoFolga As DateTime

        Dim intDescansoCompensatorio As Integer
        ' Reads a Horarios CodigoExtraCompensacao of 1 or more; 0 means none is configured, and
        ' nothing is done. The same number then serves as the Escalao key for the rest limit and
        ' as the code on the inserted hours.
        intDescansoCompensatorio = LordaVex.FuncoesWeb.LerCampoTabela("Horarios", "CodigoExtraCompensacao", "CodigoExtraCompensacao >= 1", 0)

        If intDescansoCompensatorio = 0 Then Exit Sub

        ' LimiteFolgaHoras is the minimum rest; 11:00 is used when none is read.
        dtLimiteFolga = LordaVex.FuncoesWeb.LerCampoTabela("EspecialidadesEscaloes", "LimiteFolgaHoras", "Escalao = " & intDescansoCompensatorio, #11:00:00 AM#)

        Dim cmdText As String
        Dim Separador As String = If(Principal.BaseSqlCronos <> "", "'", "#")

        ' Both branches return NumeroEmpregado, Data, DataHoraHorario, Horario and EntradaSaida in
        ' the same order. In the Access query, EntradaSaida 1 marks a day's latest unannulled
        ' punch and 0 its earliest. The 1 rows start one day before dtDataIni, so the first day in
        ' range can pair with the previous day's last punch.
        If Principal.BaseSqlCronos <> "" Then
            Separador = "'"
            cmdText = "SELECT NumeroEmpregado, Data, DataHoraHorario, Horario, EntradaSaida FROM qryDescansoCompensatorio" & " WHERE qryDescansoCompensatorio.NumeroEmpregado >= " & lngEmpregadoIni & " And " & "qryDescansoCompensatorio.NumeroEmpregado <= " & lngEmpregadoFim & " AND qryDescansoCompensatorio.Data >= " & Separador & Format(DateAdd(DateInterval.Day, -1, dtDataIni), "yyyy-MM-dd") & Separador & " AND qryDescansoCompensatorio.Data <= " & Separador & Format(dtDataFim, "yyyy-MM-dd") & Separador & " ORDER BY NumeroEmpregado, Data, DataHoraHorario, EntradaSaida"
        Else
            Separador = "#"
            cmdText = "SELECT Ponto.NumeroEmpregado, Ponto.Data, Max(Ponto.DataHoraHorario) AS DataHoraHorario, DiasProcEmpregado.Horario, 1 As EntradaSaida FROM Ponto INNER JOIN DiasProcEmpregado ON (Ponto.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado) AND (Ponto.Data = DiasProcEmpregado.Inicio) WHERE Ponto.Anulado=0 And Ponto.NumeroEmpregado >= " & lngEmpregadoIni & " And Ponto.NumeroEmpregado <= " & lngEmpregadoFim & " AND Ponto.Data >= " & Separador & Format(DateAdd(DateInterval.Day, -1, dtDataIni), "yyyy-MM-dd") & Separador & " AND Ponto.Data <= " & Separador & Format(dtDataFim, "yyyy-MM-dd") & Separador & " GROUP BY Ponto.NumeroEmpregado, Ponto.Data, DiasProcEmpregado.Horario" & " UNION SELECT Ponto.NumeroEmpregado, Ponto.Data, Min(Ponto.DataHoraHorario) AS DataHoraHorario, DiasProcEmpregado.Horario, 0 As EntradaSaida FROM Ponto INNER JOIN DiasProcEmpregado ON (Ponto.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado) AND (Ponto.Data = DiasProcEmpregado.Inicio) WHERE Ponto.Anulado=0 And Ponto.NumeroEmpregado >= " & lngEmpregadoIni & " And Ponto.NumeroEmpregado <= " & lngEmpregadoFim & " AND Ponto.Data >= " & Separador & Format(dtDataIni, "yyyy-MM-dd") & Separador & " AND Ponto.Data <= " & Separador & Format(dtDataFim, "yyyy-MM-dd") & Separador & " GROUP BY Ponto.NumeroEmpregado, Ponto.Data, DiasProcEmpregado.Horario ORDER BY NumeroEmpregado, Data, DataHoraHorario, EntradaSaida"
        End If

        rsPonto = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(cmdText)

        Dim Cont As Integer = 0

        While Cont < rsPonto.Rows.Count

            ' Only a row with EntradaSaida 1 opens a gap; otherwise dtHoraEntrada is reset to the
            ' Date default, so no earlier value carries over.
            If rsPonto.Rows(Cont)("EntradaSaida") = 1 Then
                dtHoraEntrada = rsPonto.Rows(Cont)("DataHoraHorario")
            Else
                dtHoraEntrada = Nothing
            End If

            ' Cont advances by one only, so each row serves both as the end of one pair and the
            ' start of the next.
            Cont = Cont + 1

            ' A pair forms only with the next row of the same employee, so no gap is measured
            ' across employees or past the last row.
            If Cont < rsPonto.Rows.Count AndAlso CLng(rsPonto.Rows(Cont)("NumeroEmpregado")) = CLng(rsPonto.Rows(Cont - 1)("NumeroEmpregado")) Then
                If (rsPonto.Rows(Cont)("EntradaSaida") = 0) Then
                    dtHoraSaida = rsPonto.Rows(Cont)("DataHoraHorario")
                Else
                    dtHoraSaida = Nothing
                End If

                ' The gap is stored as minutes after DateTime.MinValue, and a negative gap becomes
                ' zero and is skipped. Example: a 22:00 last punch and a 07:00 next punch give 540
                ' minutes, i.e. 09:00. With the 11:00 default limit, 02:00 is inserted as TipoHora
                ' 2 on the second row's Data.
                dtTempoFolga = DateAdd(DateInterval.Minute, Math.Max(0, DateDiff(DateInterval.Minute, dtHoraEntrada, dtHoraSaida)), DateTime.MinValue)

                'Se a pessoa fez folga de ValTime entradas, então não usou o Descanso Compensatório
                If dtTempoFolga > DateTime.MinValue And dtTempoFolga < dtLimiteFolga Then
                    'Horas que sobram do tempo de descanso.
                    dtTempoDescansoCompensatorio = LordaVex.FuncoesWeb.SomaHoras(dtLimiteFolga, dtTempoFolga, -1)

                    'HorasEmpregado.TipoHora = 2
                    'Campanha acrécimo
                    InserirHorasEmpregado(rsPonto.Rows(Cont)("NumeroEmpregado"), rsPonto.Rows(Cont)("Data"), rsPonto.Rows(Cont)("Data"), rsPonto.Rows(Cont)("Data"), dtTempoDescansoCompensatorio, 2, intDescansoCompensatorio, 0, -1, Nothing, Nothing, Nothing, False, 0, "", False, False, Nothing, intExtraPeriodoDescanso, False, "0", 0, 0)

                End If
            End If
        End While
        rsPonto.Clear()

        Exit Sub

Erro_PausaPagaManual:

        ' As in CompensacoesManuais, a duplicate-key error skips only the failing insert, so the
        ' remaining pairs are still processed.
        If Err.Number = 3022 Or Err.Number = 3146 Then
            'Chave duplicada na tabela. (Provavelmente gerado por marcações eliminadas.)
            Resume Next
        End If

        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " CompensacoesManuais() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

    End Sub


End Module
