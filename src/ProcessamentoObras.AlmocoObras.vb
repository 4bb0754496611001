' Reworks the work-site time rows in PontoObras for a range of employees and days, and builds the
' SQL that merges schedule period bounds with those rows. AlmocoObras reads the rows once into a
' DataTable ordered by employee and start time. It walks them with an index that looks one row
' ahead and writes each change straight to the database through alteraRegistoObra,
' InserirNovoRegistoObra and a DELETE, so the in-memory table is never re-read. With partial
' rounding on it cuts rows at the lunch break and may insert the part after lunch; with it off it
' joins a row to the next matching one. UnionQueries returns one SELECT whose rows, sorted by
' employee, day and time, mix schedule entries and exits ('H') with punch entries and exits ('P').
Imports System.Windows.Forms
Imports System.Data
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports WelnoLia.LordaVex
Partial Module ProcessamentoObras


    ''' <summary>
    ''' Returns True only when the loop reaches its end; a runtime error jumps to TrataErro with the
    ''' result still False, but any writes made before the error stay in the database. blnRepetir is
    ''' only ever set to True here, never back to False, so the caller must reset it before the call
    ''' if it wants to know whether this pass changed rows.
    ''' </summary>
    Public Function AlmocoObras(ByVal lngNumeroEmpregadoIni As Long, ByVal lngNumeroEmpregadoFim As Long, ByVal UltimaDataLida As Date, ByVal DataFim As Date, ByVal IntervaloPontosRepetidos As Date, ByVal blnArredondamentoParcialObras As Boolean, ByRef blnRepetir As Boolean) As Boolean

        Dim tableAlmoco As New DataTable

        ' Start of the current row, compared by calendar day with the next row. The open-row
        ' branch below can overwrite it with the result of ProxEntradaPonto, and that value then
        ' feeds the group test at the top of the next pass.
        Dim DataPontoObra As Date
        Dim dtHoraAlmoco As Date
        ' End of the current row, or Nothing (the zero date) when the row is still open; the
        ' joining steps later replace it with the next row's start or end.
        Dim dtUltimaHoraNormalInc As Date
        Dim RegPontoObras As Integer

        Dim lngNumeroEmpregado As Long
        Dim DtExtra As Date
        Dim intCodigoExtra As Integer
        Dim intCodigoAlmoco As Integer

        Dim lngOrdemTrabalho As Long
        Dim intEmissor As Integer
        Dim strOficina As String
        Dim intFase As Integer
        Dim DataPonto As Date

        ' Lunch bounds for the current employee, day and extra code. They are reset only by the
        ' group test at the top of the loop, so they carry over between consecutive rows of the
        ' same group.
        Dim dtEntradaAlmoco As Date
        Dim dtSaidaAlmoco As Date

        ' End time stored on an inserted after-lunch row; falls back to the current end when
        ' DataHoraFimOriginal is null.
        Dim dtHoraAlmocoOriginal As Date
        Dim blnUltimoRegistoAlmoco As Boolean

        Dim sSQL As String = ""

        On Error GoTo TrataErro

        AlmocoObras = False

        ' The window runs from midnight of UltimaDataLida up to, but not including, midnight of
        ' the day after DataFim, both as yyyy-MM-dd text; if DataFim is day D, a row starting at D
        ' 23:59 is read and one at D+1 00:00 is not. The ORDER BY puts each employee's rows in
        ' time order, which the look-ahead steps rely on.
        sSQL = "SELECT PontoObras.NumeroEmpregado, PontoObras.Data, PontoObras.DataHoraInicio, PontoObras.Emissor, PontoObras.OrdemTrabalho, PontoObras.Oficina, PontoObras.Fase, PontoObras.DataHoraFim, PontoObras.NumeroHoras, PontoObras.CodigoExtra, PontoObras.DataHoraIniOriginal, PontoObras.DataHoraFimOriginal, PontoObras.NumHoras" & _
               " FROM PontoObras" & _
               " WHERE PontoObras.NumeroEmpregado >= " & lngNumeroEmpregadoIni & " AND PontoObras.NumeroEmpregado <= " & lngNumeroEmpregadoFim & " AND PontoObras.DataHoraInicio >= '" & Format(UltimaDataLida, "yyyy-MM-dd") & "' AND PontoObras.DataHoraInicio < '" & Format(DateAdd(DateInterval.Day, 1, DataFim), "yyyy-MM-dd") & "' ORDER BY PontoObras.NumeroEmpregado, PontoObras.DataHoraInicio, PontoObras.Emissor, PontoObras.OrdemTrabalho, PontoObras.Oficina, PontoObras.Fase, PontoObras.CodigoExtra;"

        tableAlmoco = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(sSQL)

        DtExtra = UltimaDataLida
        RegPontoObras = 0

        Do While RegPontoObras < tableAlmoco.Rows.Count

            ' A new group starts whenever the employee, the start's calendar day or the extra code
            ' differs from the previous row, and the lunch bounds are cleared. On the first pass
            ' the previous values are 0 and the zero date, so the bounds start empty.
            If lngNumeroEmpregado <> tableAlmoco.Rows(RegPontoObras).Item("NumeroEmpregado") Or Not Format(DataPontoObra, "yyyy-MM-dd") = Format(tableAlmoco.Rows(RegPontoObras).Item("DataHoraInicio"), "yyyy-MM-dd") Or intCodigoExtra <> tableAlmoco.Rows(RegPontoObras).Item("CodigoExtra") Then
                dtEntradaAlmoco = Nothing
                dtSaidaAlmoco = Nothing
            End If

            blnUltimoRegistoAlmoco = True
            lngNumeroEmpregado = tableAlmoco.Rows(RegPontoObras).Item("NumeroEmpregado")
            intEmissor = tableAlmoco.Rows(RegPontoObras).Item("Emissor")
            lngOrdemTrabalho = tableAlmoco.Rows(RegPontoObras).Item("OrdemTrabalho")
            ' Appending "" turns a null Oficina into an empty string.
            strOficina = tableAlmoco.Rows(RegPontoObras).Item("Oficina") & ""
            ' A null Fase leaves intFase with the previous row's value, or 0 on the first row.
            If Not IsDBNull(tableAlmoco.Rows(RegPontoObras).Item("Fase")) Then
                intFase = tableAlmoco.Rows(RegPontoObras).Item("Fase")
            End If
            DataPonto = tableAlmoco.Rows(RegPontoObras).Item("Data")
            DataPontoObra = tableAlmoco.Rows(RegPontoObras).Item("DataHoraInicio")

            If IsDBNull(tableAlmoco.Rows(RegPontoObras).Item("DataHoraIniOriginal")) Then
                dtHoraAlmoco = tableAlmoco.Rows(RegPontoObras).Item("DataHoraInicio")
            Else
                dtHoraAlmoco = tableAlmoco.Rows(RegPontoObras).Item("DataHoraIniOriginal")
            End If

            If IsDBNull(tableAlmoco.Rows(RegPontoObras).Item("DataHoraFim")) Then
                dtUltimaHoraNormalInc = Nothing
            Else
                dtUltimaHoraNormalInc = tableAlmoco.Rows(RegPontoObras).Item("DataHoraFim")
            End If

            If IsDBNull(tableAlmoco.Rows(RegPontoObras).Item("DataHoraFimOriginal")) Then
                dtHoraAlmocoOriginal = dtUltimaHoraNormalInc
            Else
                dtHoraAlmocoOriginal = tableAlmoco.Rows(RegPontoObras).Item("DataHoraFimOriginal")
            End If
            intCodigoExtra = tableAlmoco.Rows(RegPontoObras).Item("CodigoExtra")

            ' Only closed rows are cut for lunch, and only when partial rounding is on.
            If Not IsDBNull(tableAlmoco.Rows(RegPontoObras).Item("DataHoraFim")) And blnArredondamentoParcialObras Then
                'Pode acontecer que os arredondamentos selecionados levem horários iguais e por isso é preciso ter atenção ao caso
                If dtEntradaAlmoco = Nothing _
                    Or (dtEntradaAlmoco >= tableAlmoco.Rows(RegPontoObras).Item("DataHoraInicio") And dtEntradaAlmoco < tableAlmoco.Rows(RegPontoObras).Item("DataHoraFim")) _
                    Or (dtSaidaAlmoco >= tableAlmoco.Rows(RegPontoObras).Item("DataHoraInicio") And dtSaidaAlmoco <= tableAlmoco.Rows(RegPontoObras).Item("DataHoraFim")) Then
                    ' PeriodoInterrompido_Old is consulted only when no lunch is known yet for the
                    ' group, or the known lunch entry lies in [start, end) or its exit in [start,
                    ' end]. For example, a row 08:00–17:00 with lunch 12:00–13:00 qualifies, while
                    ' a row 14:00–17:00 with the same lunch does not.
                    If PeriodoInterrompido_Old(lngNumeroEmpregado, tableAlmoco.Rows(RegPontoObras).Item("DataHoraInicio"), tableAlmoco.Rows(RegPontoObras).Item("DataHoraFim"), dtEntradaAlmoco, dtSaidaAlmoco) Then
                        ' When the row starts exactly at the lunch entry nothing is cut, and the
                        ' row goes through the whole-row update below like any other.
                        If tableAlmoco.Rows(RegPontoObras).Item("DataHoraInicio") <> dtEntradaAlmoco Then

                            'Como a entrada laboral não coincide com a entrada do almoço, acertamos o Fim da Parcela
                            alteraRegistoObra(tableAlmoco, RegPontoObras, Nothing, dtEntradaAlmoco, 0, False)
                            ' Marks the row as already written, so the whole-row update below is
                            ' skipped for it.
                            blnUltimoRegistoAlmoco = False

                            ' The part after lunch is inserted only when the SomaHoras value for
                            ' the old end and the lunch exit is above IntervaloPontosRepetidos.
                            ' Otherwise the row simply ends at the lunch entry.
                            If SomaHoras(dtUltimaHoraNormalInc, dtSaidaAlmoco, -1) > IntervaloPontosRepetidos Then
                                'Como a parcela original já foi alterada para terminar onde o almoço inicia, inserimos a parcela a partir da saida almoco
                                If InserirNovoRegistoObra(intEmissor, lngOrdemTrabalho, strOficina, intFase, lngNumeroEmpregado, dtSaidaAlmoco, dtSaidaAlmoco, dtUltimaHoraNormalInc, intCodigoExtra, 0, dtSaidaAlmoco, dtHoraAlmocoOriginal) Then
                                    blnRepetir = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' Reached by every row that was not cut at lunch. Each row read therefore gets exactly
            ' one alteraRegistoObra call with 0 and False, either here or in the cut above.
            If blnUltimoRegistoAlmoco Then

                'Registo está na tabela provisória não são necessários delete insert, apenas colocar tipohora = 0

                alteraRegistoObra(tableAlmoco, RegPontoObras, Nothing, Nothing, 0, False)

                blnRepetir = True

            End If

            ' From here on, RegPontoObras points at the next row and RegPontoObras - 1 at the row
            ' just handled.
            RegPontoObras = RegPontoObras + 1

            If RegPontoObras < tableAlmoco.Rows.Count Then

                ' With partial rounding on and the next row belonging to another employee or day,
                ' a lunch exit later than this closed row's end gets an open row inserted from the
                ' lunch exit. An empty lunch exit is the zero date and never passes the
                ' comparison. Because the test sits inside the bound check, the last row in the
                ' table never triggers it.
                If blnArredondamentoParcialObras And Not dtUltimaHoraNormalInc = Nothing And ((lngNumeroEmpregado <> tableAlmoco.Rows(RegPontoObras).Item("NumeroEmpregado") Or Not Format(DataPontoObra, "yyyy-MM-dd") = Format(tableAlmoco.Rows(RegPontoObras).Item("DataHoraInicio"), "yyyy-MM-dd")) And dtSaidaAlmoco > dtUltimaHoraNormalInc) Then
                    If InserirNovoRegistoObra(intEmissor, lngOrdemTrabalho, strOficina, intFase, lngNumeroEmpregado, dtSaidaAlmoco, dtSaidaAlmoco, Nothing, intCodigoExtra, 0, dtSaidaAlmoco, Nothing) Then
                        blnRepetir = True
                    End If
                End If

            End If

            ' The joining steps run only with partial rounding off and only when a next row
            ' exists.
            If RegPontoObras < tableAlmoco.Rows.Count And Not blnArredondamentoParcialObras Then

                ' An open next row with the same employee, work order and extra code, starting on
                ' the day the current row ended, has its times rewritten. If the current row is
                ' open, its end is the zero date, whose yyyy-MM-dd text does not match a real
                ' start day, so an open row never rewrites the next one.
                If lngNumeroEmpregado = tableAlmoco.Rows(RegPontoObras).Item("NumeroEmpregado") And lngOrdemTrabalho = tableAlmoco.Rows(RegPontoObras).Item("OrdemTrabalho") And Format(tableAlmoco.Rows(RegPontoObras).Item("DataHoraInicio"), "yyyy-MM-dd") = Format(dtUltimaHoraNormalInc, "yyyy-MM-dd") And IsDBNull(tableAlmoco.Rows(RegPontoObras).Item("DataHoraFim")) And intCodigoExtra = tableAlmoco.Rows(RegPontoObras).Item("CodigoExtra") Then
                    'há linha aberta seguinte


                    'Como o novo período abre onde a UltimaHoraNornalInc, temos de rescrever a Hora Inicial do periodo seguinte
                    DataPontoObra = ProxEntradaPonto(lngNumeroEmpregado, dtUltimaHoraNormalInc)
                    ' ProxEntradaPonto above received the current row's end. Only afterwards is
                    ' dtUltimaHoraNormalInc replaced by the next row's old start, which becomes
                    ' the end value passed to alteraRegistoObra.
                    dtUltimaHoraNormalInc = tableAlmoco.Rows(RegPontoObras).Item("DataHoraInicio")

                    ' The next row is rewritten only when ProxEntradaPonto gave a time after the
                    ' zero date and before the next row's old start. For example, with a current
                    ' end of 12:00 and a next start of 13:00, a result of 12:30 rewrites the row,
                    ' while 13:15 or Nothing leaves it unchanged.
                    If DataPontoObra > Nothing And DataPontoObra < dtUltimaHoraNormalInc Then
                        alteraRegistoObra(tableAlmoco, RegPontoObras, DataPontoObra, dtUltimaHoraNormalInc, 0, False)
                        blnRepetir = True
                    End If
                End If

                ' Only a closed next row can be merged into the current one; when the open-row
                ' branch above applied, this test is false for that same next row.
                If Not IsDBNull(tableAlmoco.Rows(RegPontoObras).Item("DataHoraFim")) Then

                    ' Merging requires the same employee, work order, Data and extra code, an
                    ' equal non-null Fase, and a next start equal to the current end. It also
                    ' needs either a next end hour not after the current start hour or a span
                    ' under five hours. DateDiff "h" counts hour boundaries, so 09:00–13:59 gives
                    ' 4 and qualifies, while 08:59–13:01 gives 5. The hour test lets a row started
                    ' at 22:00 take a next row ending at 02:00 (2 <= 22).
                    If lngNumeroEmpregado = tableAlmoco.Rows(RegPontoObras).Item("NumeroEmpregado") And lngOrdemTrabalho = tableAlmoco.Rows(RegPontoObras).Item("OrdemTrabalho") And tableAlmoco.Rows(RegPontoObras).Item("Data") = DataPonto And tableAlmoco.Rows(RegPontoObras).Item("DataHoraInicio") = dtUltimaHoraNormalInc And (Hour(tableAlmoco.Rows(RegPontoObras).Item("DataHoraFim")) <= Hour(DataPontoObra) Or DateDiff("h", tableAlmoco.Rows(RegPontoObras).Item("DataHoraInicio"), tableAlmoco.Rows(RegPontoObras).Item("DataHoraFim")) < 5) And intCodigoExtra = tableAlmoco.Rows(RegPontoObras).Item("CodigoExtra") And Not IsDBNull(tableAlmoco.Rows(RegPontoObras).Item("Fase")) AndAlso intFase = tableAlmoco.Rows(RegPontoObras).Item("Fase") Then
                        'há linha fechada seguinte

                        'Como o periodo acaba onde a UltimaHoraNormalInc, temos de rescrever a Hora Final do periodo anterior
                        dtUltimaHoraNormalInc = tableAlmoco.Rows(RegPontoObras).Item("DataHoraFim")
                        ' RegPontoObras - 1 is the row just handled, so its end is stretched to
                        ' the next row's end before that next row is removed. The DELETE matches
                        ' only employee and start time, so every PontoObras row with both of those
                        ' values is removed.
                        alteraRegistoObra(tableAlmoco, RegPontoObras - 1, Nothing, dtUltimaHoraNormalInc, 0, False)

                        'Como o periodo está repetido eliminamos a outra linha
                        LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Delete From PontoObras Where PontoObras.NumeroEmpregado=" & tableAlmoco.Rows(RegPontoObras).Item("NumeroEmpregado") & " And PontoObras.DataHoraInicio='" & Format(tableAlmoco.Rows(RegPontoObras).Item("DataHoraInicio"), "yyyy-MM-dd HH:mm:ss") & "'")
                        ' tableAlmoco is read only once, so the deleted row is skipped here; the
                        ' row after it is not merged into this one in this call.
                        blnRepetir = True
                        RegPontoObras = RegPontoObras + 1
                    End If
                End If

            End If

        Loop

        ' Clearing only empties the snapshot; every change was already written row by row.
        tableAlmoco.Clear()

        AlmocoObras = True

        'Saida da funçao
        Exit Function

' Reached on any runtime error. The loop stops where it was and the function keeps its False
' result.
TrataErro:

        ' With MsgOk at 0, the current time, the method name and the error text are appended to
        ' ErrosWS.txt in DirectoriaAplicacao instead of being shown in a message box.
        If MsgOk = 0 Then

            GravaLinha(DirectoriaAplicacao & "\" & "ErrosWS.txt", Now & " AlmocoObras() " & Err.Description)

        Else

            MsgBox(Err.Description)

        End If

    End Function

    ''' <summary>
    ''' Every branch selects the same 21 columns in the same order, as UNION requires. EntSaida is 1
    ''' for entries and 0 for exits, and Tipo is 'H' for schedule bounds and 'P' for PontoObras
    ''' times. The employee range is concatenated into the text as numbers.
    ''' </summary>
    Public Function UnionQueries(ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long) As String

        Dim sSQLHorarios As String
        Dim sSQLHorariosAcorrencias As String
        Dim sSQLSaidaAcrHorarios As String
        Dim sSQLSaidaPvHorarios As String
        Dim sSQLPontoObra As String
        Dim sSQLSaidaPontoObra As String

        ' Schedule period starts for employees whose HorarioEmpregado row names a schedule, plus
        ' the periods of schedule 0, which join any employee. The HorarioEmpregado row in force is
        ' the one with the latest DataVigor not after PontoObras.Data. Hora adds DiaInicio plus
        ' the day to HoraInicio, so a period with DiaInicio 1 starts on the following day. Only
        ' days in DiasProcessamento count, and GROUP BY folds the copies produced by several
        ' PontoObras rows on one day.
        sSQLHorarios = "SELECT PontoObras.numeroempregado, PontoObras.Data, DateAdd(""d"",HorariosPeriodos.DiaInicio + PontoObras.Data,HorariosPeriodos.HoraInicio) AS Hora, 'H' AS Tipo, 1 AS EntSaida, ToleranciaInicio AS Tolerancia, FlexInicio AS Flexibilidade, MinimoHoras, MaximoHoras, Descanso, HorariosTiposPeriodos.TipoHoras, Tipohorario, Horarios.Horario, Horarios.CodigoExtra, 0 AS Funcao, Horarios.AnularTemposExtras, Horarios.TemposExtrasAnterioresA, Horarios.TemposExtrasPosterioresA, Horarios.AnularTempDuranteRefeicao, Null As CodigoFalta, 0 As UnidadeTempo From HorariosPeriodos, HorariosTiposPeriodos, Horarios, HorarioEmpregado, PontoObras, DiasProcEmpregado WHERE Horarios.Horario=HorariosPeriodos.Horario and  HorariosPeriodos.DiadeSemana =  DiasProcEmpregado.DiadeSemana and (HorarioEmpregado.Horario=HorariosPeriodos.Horario or HorariosPeriodos.Horario = 0) and HorarioEmpregado.NumeroEmpregado =  PontoObras.numeroempregado and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo and HorarioEmpregado.datavigor = ( SELECT Max(horarioempregado.DataVigor) AS MaxOfDataVigor  FROM horarioempregado  where horarioempregado.DataVigor <= PontoObras.Data And horarioempregado.NumeroEmpregado =  PontoObras.NumeroEmpregado ) AND HorariosTiposPeriodos.TipoHoras>=0 And PontoObras.numeroempregado = DiasProcEmpregado.numeroempregado And PontoObras.Data = DiasProcEmpregado.Inicio And DiasProcEmpregado.Inicio In (SELECT DiasProcessamento.Dia From DiasProcessamento) And PontoObras.NumeroEmpregado >= " & EmpregadoIni & " And PontoObras.NumeroEmpregado <= " & EmpregadoFim & " GROUP BY PontoObras.numeroempregado, PontoObras.Data, DateAdd(""d"",HorariosPeriodos.DiaInicio + PontoObras.Data,HorariosPeriodos.HoraInicio), ToleranciaInicio, FlexInicio, MinimoHoras, MaximoHoras, Descanso, HorariosTiposPeriodos.TipoHoras, Tipohorario, Horarios.Horario, Horarios.CodigoExtra, Horarios.AnularTemposExtras, Horarios.TemposExtrasAnterioresA, Horarios.TemposExtrasPosterioresA, Horarios.AnularTempDuranteRefeicao"
        ' Start bounds for employees whose HorarioEmpregado row in force has a null Horario. The
        ' schedule comes from the TurnoData entry for the employee's Turno whose DataInicio to
        ' DataFim range holds the day.
        sSQLHorariosAcorrencias = "SELECT PontoObras.NumeroEmpregado, PontoObras.Data, DateAdd(""d"",HorariosPeriodos.DiaInicio+PontoObras.Data,HorariosPeriodos.HoraInicio) AS Hora, 'H' AS Tipo, 1 AS EntSaida, HorariosPeriodos.ToleranciaInicio AS Tolerancia, HorariosPeriodos.FlexInicio AS Flexibilidade, HorariosPeriodos.MinimoHoras, HorariosPeriodos.MaximoHoras, HorariosTiposPeriodos.Descanso, HorariosTiposPeriodos.TipoHoras, Horarios.TipoHorario, Horarios.Horario, Horarios.CodigoExtra, 0 AS Funcao, Horarios.AnularTemposExtras, Horarios.TemposExtrasAnterioresA, Horarios.TemposExtrasPosterioresA, Horarios.AnularTempDuranteRefeicao, Null As CodigoFalta, 0 As UnidadeTempo From HorariosPeriodos, HorariosTiposPeriodos, Horarios, horarioempregado, PontoObras, DiasProcEmpregado WHERE (((Horarios.Horario)=[HorariosPeriodos].[Horario]) AND ((HorariosPeriodos.Horario)=" & _
                      "(SELECT  TurnoData.Horario FROM TurnoData WHERE TurnoData.DataInicio<=PontoObras.Data And TurnoData.DataFim>=PontoObras.Data and TurnoData.Turno = horarioempregado.Turno) Or (HorariosPeriodos.Horario)=0) AND" & _
                      " ((HorariosPeriodos.DiaDeSemana) = DiasProcEmpregado.DiadeSemana) AND ((horarioempregado.NumeroEmpregado)=[PontoObras].[numeroempregado]) AND ((HorariosTiposPeriodos.TipoPeriodo)=HorariosPeriodos.TipoPeriodo) AND ((horarioempregado.Horario) Is Null) AND ((horarioempregado.DataVigor)=(SELECT Max(horarioempregado.DataVigor) AS MaxOfDataVigor  FROM horarioempregado  where horarioempregado.DataVigor <= PontoObras.Data And horarioempregado.NumeroEmpregado =  PontoObras.NumeroEmpregado ))) AND HorariosTiposPeriodos.TipoHoras>=0 And PontoObras.numeroempregado = DiasProcEmpregado.numeroempregado And PontoObras.Data = DiasProcEmpregado.Inicio And PontoObras.NumeroEmpregado >= " & EmpregadoIni & " And " & _
                      "PontoObras.NumeroEmpregado <= " & EmpregadoFim

        ' Mirror of the first query for period ends: Hora is built from DiaFim and HoraFim,
        ' EntSaida is 0, and the tolerance is ToleranciaFim.
        sSQLSaidaAcrHorarios = "SELECT PontoObras.numeroempregado, PontoObras.Data, DateAdd(""d"",HorariosPeriodos.DiaFim + PontoObras.Data,HorariosPeriodos.HoraFim) AS Hora, 'H' AS Tipo, 0 AS EntSaida, ToleranciaFim AS Tolerancia, FlexInicio AS Flexibilidade, MinimoHoras, MaximoHoras, Descanso, HorariosTiposPeriodos.TipoHoras, Tipohorario, Horarios.Horario, Horarios.CodigoExtra, 0 AS Funcao, Horarios.AnularTemposExtras, Horarios.TemposExtrasAnterioresA, Horarios.TemposExtrasPosterioresA, Horarios.AnularTempDuranteRefeicao, Null As CodigoFalta, 0 As UnidadeTempo From HorariosPeriodos, HorariosTiposPeriodos, Horarios, HorarioEmpregado, PontoObras, DiasProcEmpregado WHERE Horarios.Horario=HorariosPeriodos.Horario and  HorariosPeriodos.DiadeSemana =  DiasProcEmpregado.DiadeSemana and (HorarioEmpregado.Horario=HorariosPeriodos.Horario or HorariosPeriodos.Horario = 0) and HorarioEmpregado.NumeroEmpregado =  PontoObras.numeroempregado and HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo and HorarioEmpregado.datavigor = ( SELECT Max(horarioempregado.DataVigor) AS MaxOfDataVigor  FROM horarioempregado  where horarioempregado.DataVigor <= PontoObras.Data And horarioempregado.NumeroEmpregado =  PontoObras.NumeroEmpregado ) AND HorariosTiposPeriodos.TipoHoras>=0 And PontoObras.numeroempregado = DiasProcEmpregado.numeroem" & _
                         "pregado And PontoObras.Data = DiasProcEmpregado.Inicio And DiasProcEmpregado.Inicio In (SELECT DiasProcessamento.Dia From DiasProcessamento) And PontoObras.NumeroEmpregado >= " & EmpregadoIni & " And PontoObras.NumeroEmpregado <= " & EmpregadoFim & " GROUP BY PontoObras.numeroempregado, PontoObras.Data, DateAdd(""d"",HorariosPeriodos.DiaFim + PontoObras.Data,HorariosPeriodos.HoraFim), ToleranciaFim, FlexInicio, MinimoHoras, MaximoHoras, Descanso, HorariosTiposPeriodos.TipoHoras, Tipohorario, Horarios.Horario, Horarios.CodigoExtra, Horarios.AnularTemposExtras, Horarios.TemposExtrasAnterioresA, Horarios.TemposExtrasPosterioresA, Horarios.AnularTempDuranteRefeicao"
        ' Period ends for schedules found through TurnoData, matching the second query.
        sSQLSaidaPvHorarios = "SELECT PontoObras.NumeroEmpregado, PontoObras.Data, DateAdd(""d"",HorariosPeriodos.DiaFim+PontoObras.Data,HorariosPeriodos.HoraFim) AS Hora, 'H' AS Tipo, 0 AS EntSaida, HorariosPeriodos.ToleranciaFim AS Tolerancia, HorariosPeriodos.FlexInicio AS Flexibilidade, HorariosPeriodos.MinimoHoras, HorariosPeriodos.MaximoHoras, HorariosTiposPeriodos.Descanso, HorariosTiposPeriodos.TipoHoras, Horarios.TipoHorario, Horarios.Horario, Horarios.CodigoExtra, 0 AS Funcao, Horarios.AnularTemposExtras, Horarios.TemposExtrasAnterioresA, Horarios.TemposExtrasPosterioresA, Horarios.AnularTempDuranteRefeicao, Null As CodigoFalta, 0 As UnidadeTempo From HorariosPeriodos, HorariosTiposPeriodos, Horarios, horarioempregado, PontoObras, DiasProcEmpregado WHERE (((Horarios.Horario)=[HorariosPeriodos].[Horario]) AND ((HorariosPeriodos.Horario)=" & _
                      "(SELECT  TurnoData.Horario FROM TurnoData WHERE TurnoData.DataInicio<=PontoObras.Data And TurnoData.DataFim>=PontoObras.Data and TurnoData.Turno = horarioempregado.Turno) Or (HorariosPeriodos.Horario)=0) AND ((HorariosPeriodos.DiaDeSemana) = DiasProcEmpregado.DiadeSemana) AND ((horarioempregado.NumeroEmpregado)=[PontoObras].[numeroempregado]) AND ((HorariosTiposPeriodos.TipoPeriodo)=HorariosPeriodos.TipoPeriodo) AND ((horarioempregado.Horario) Is Null) AND ((horarioempregado.DataVigor)=(SELECT Max(horarioempregado.DataVigor) AS MaxOfDataVigor  FROM horarioempregado  where horarioempregado.DataVigor <= PontoObras.Data And horarioempregado.NumeroEmpregado =  PontoObras.NumeroEmpregado ))) AND HorariosTiposPeriodos.TipoHoras>=0 And PontoObras.numeroempregado = DiasProcEmpregado.numeroempregado And PontoObras.Data = " & _
                      "DiasProcEmpregado.Inicio And PontoObras.NumeroEmpregado >= " & EmpregadoIni & " And PontoObras.NumeroEmpregado <= " & EmpregadoFim

        ' Punch entries from PontoObras rows with CodigoExtra 0 on processing days. The schedule
        ' columns are filled with zeros and midnight literals so that the row shape matches the
        ' 'H' branches.
        sSQLPontoObra = "SELECT PontoObras.NumeroEmpregado, PontoObras.Data, PontoObras.DataHoraInicio AS Hora, 'P' AS Tipo, 1 AS EntSaida, 0 AS tolerancia, 0 AS Flexibilidade, #12:00:00 AM# AS MinimoHoras, #12:00:00 AM# AS MaximoHoras, 0 AS Descanso, 0 AS TipoHoras, 0 AS Tipohorario, 0 AS Horario, 0 AS CodigoExtra, PontoObras.Funcao, 0 AS AnularTemposExtras, 0 AS TemposExtrasAnterioresA, 0 AS TemposExtrasPosterioresA, 0 AS AnularTempDuranteRefeicao, Null As CodigoFalta, 0 As UnidadeTempo " & _
                  "From PontoObras Where PontoObras.CodigoExtra = 0 And PontoObras.NumeroEmpregado >= " & EmpregadoIni & " And PontoObras.NumeroEmpregado <= " & EmpregadoFim & " And PontoObras.Data In (SELECT DiasProcessamento.Dia From DiasProcessamento) GROUP BY PontoObras.NumeroEmpregado, PontoObras.Data, PontoObras.DataHoraInicio, PontoObras.Funcao"
        ' Punch exits taken from DataHoraFim; an open PontoObras row yields a null Hora here.
        sSQLSaidaPontoObra = "SELECT PontoObras.NumeroEmpregado, PontoObras.Data, PontoObras.DataHoraFim AS Hora, 'P' AS Tipo, 0 AS EntSaida, 0 AS tolerancia, 0 AS Flexibilidade, #12:00:00 AM# AS MinimoHoras, #12:00:00 AM# AS MaximoHoras, 0 AS Descanso, 0 AS TipoHoras, 0 AS Tipohorario, 0 AS Horario, 0 AS CodigoExtra, PontoObras.Funcao, 0 AS AnularTemposExtras, 0 AS TemposExtrasAnterioresA, 0 AS TemposExtrasPosterioresA, 0 AS AnularTempDuranteRefeicao, Null As CodigoFalta, 0 As UnidadeTempo " & _
                  "From PontoObras Where PontoObras.CodigoExtra = 0 And PontoObras.NumeroEmpregado >= " & EmpregadoIni & " And PontoObras.NumeroEmpregado <= " & EmpregadoFim & " And PontoObras.Data In (SELECT DiasProcessamento.Dia From DiasProcessamento) GROUP BY PontoObras.NumeroEmpregado, PontoObras.Data, PontoObras.DataHoraFim, PontoObras.Funcao"

        ' With BaseAccessCronos non-empty, the six SELECTs are joined inline in Jet SQL syntax
        ' (DateAdd with "d", #...# literals), and UNION without ALL also drops rows that are
        ' identical across branches. Otherwise the rows come from the stored query
        ' qryProcessamentoObras, and AnularTemposExtras is returned as 0.
        If Not BaseAccessCronos = "" Then
            UnionQueries = sSQLHorarios & " UNION " & sSQLHorariosAcorrencias & " UNION " & sSQLSaidaAcrHorarios & " UNION " & sSQLSaidaPvHorarios & " UNION " & sSQLPontoObra & " UNION " & sSQLSaidaPontoObra & " Order By NumeroEmpregado, Data, Hora"
        Else
            UnionQueries = "SELECT NumeroEmpregado, Data, Hora, Tipo, EntSaida, tolerancia, Flexibilidade, MinimoHoras, MaximoHoras, Descanso, TipoHoras, Tipohorario, Horario, CodigoExtra, Funcao, 0 AS AnularTemposExtras, TemposExtrasAnterioresA, TemposExtrasPosterioresA, AnularTempDuranteRefeicao, Null As CodigoFalta, 0 As UnidadeTempo From qryProcessamentoObras Where NumeroEmpregado >= " & EmpregadoIni & " And NumeroEmpregado <= " & EmpregadoFim & " Order By NumeroEmpregado, Data, Hora"
        End If

    End Function

End Module
