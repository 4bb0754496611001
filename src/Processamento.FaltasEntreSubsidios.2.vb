' Writes punches into Ponto, checks HorasEmpregado for absences inside a time window, rounds entry
' and exit times while shifting the worked hours by the same amount, and rewrites extra-hour and
' meal-subsidy codes on HorasEmpregado for a range of employees and dates. Every routine builds
' its SQL as text and runs it through LigacaoFastOLEDB, either reading rows into a DataTable or
' running one update statement at a time. Most routines choose the date delimiter from
' BaseSqlCronos: a quote when it is non-empty, a hash otherwise. Errors are handled the same way
' throughout: when MsgOk is 0 a line is appended to ErrosWS.txt under DirectoriaAplicacao,
' otherwise a message box is shown. The three code-rewriting routines change only rows that
' already exist in HorasEmpregado for the given range.
Imports cronosDal = WelnoLia.LordaVex.DAL.OLEDB
Imports WelnoLia.LordaVex

Partial Module Processamento

    ' *********************************************************************************
    ' InserirNovoPonto
    ' *********************************************************************************
    Function InserirNovoPonto(ByVal lngNumeroEmpregado As Long, _
                     ByVal Data_Ponto As Date, ByVal DataHora_Ponto As Date, ByVal Manual As Integer, _
                     ByVal intStatusEntradaSaida As Integer, ByVal intFuncao As Integer) As Boolean
        ' Returns True when the punch was inserted. Returns False when the employee already has a
        ' punch at the same minute or when an error occurs. The quote delimiter is fixed here and
        ' does not follow BaseSqlCronos as the other routines do.
        Dim tabela As New DataTable
        On Error GoTo TrataErro
        Dim lngRetorno As Long
        Dim aspa As String
        aspa = "'"
        ' The result is set to True first, so only the duplicate branch and the handler turn it
        ' False. Both the check and the insert format DataHora to the minute, so a punch at
        ' 08:00:45 is looked up and stored as 08:00, in both DataHora and DataHoraHorario.
        InserirNovoPonto = True
        ' Vê se na data da prestação já "existe entrada" NA MESMA DATA E NO MESMO PERIODO
        If (cronosDal.LigacaoFastOLEDB.FastExecScalar("Select NumeroEmpregado From Ponto Where " & _
            "NumeroEmpregado=" & lngNumeroEmpregado & " And " & _
            "DataHora=" & aspa & Format(DataHora_Ponto, "yyyy-MM-dd HH:mm") & aspa) & "") = "" Then

            'inserir o ponto na base de dados
            lngRetorno = cronosDal.LigacaoFastOLEDB.FastExecNonQuery("Insert Into Ponto(NumeroEmpregado, Data, DataHora, DataHoraHorario, Funcao, StatusEntradaSaida, Manual) " & _
            "Values(" & lngNumeroEmpregado & ", " & aspa & Format(Data_Ponto, "yyyy-MM-dd") & aspa & ", " & aspa & Format(DataHora_Ponto, "yyyy-MM-dd HH:mm") & aspa & _
                       ", " & aspa & Format(DataHora_Ponto, "yyyy-MM-dd HH:mm") & aspa & _
                       ", " & intFuncao & _
                       ", " & intStatusEntradaSaida & _
                       ", " & Manual & ")")
        Else
            'Já existe uma entrada no intervalo em causa
            InserirNovoPonto = False
        End If
        ' Keeps normal completion out of the handler below.
        Exit Function
TrataErro:
        InserirNovoPonto = False
        ' For errors 3022 and 3146, execution resumes at the statement after the failing one with
        ' the result already False. The function then exits returning False and nothing is logged.
        If Err.Number = 3022 Or Err.Number = 3146 Then Resume Next
        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now() & " InserirNovoPonto() " & Err.Description)
        Else
            MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If
    End Function

    '************************************************************************************************
    ' TEM F.S.   ENTRE
    '************************************************************************************************
    Public Function TemFaltaServicoEntre(ByVal lngNumeroEmpregado As Long, ByVal DataHoraIni As Date, ByVal DataHoraFim As Date, _
                                        ByVal HorasFaltaServico As Date) As Boolean
        ' Returns True when at least one absence row (TipoHora 1) with a ServicoExterno absence
        ' code lies entirely inside the window, starting at or after DataHoraIni and ending at or
        ' before DataHoraFim. A row that only overlaps an edge of the window does not count.
        Dim tabela As New DataTable
        Dim TabFalta As New DataTable
        Dim StrSql As String
        Dim aspa As String

        On Error GoTo TrataErro

        ' Date literals are quote-delimited when BaseSqlCronos is non-empty and hash-delimited
        ' otherwise, as Access SQL expects.
        If BaseSqlCronos <> "" Then
            aspa = "'"
        Else
            aspa = "#"
        End If

        ' The result is set before the query, so a failed read leaves it False.
        TemFaltaServicoEntre = False
        StrSql = "SELECT HorasEmpregado.NumeroEmpregado, " & _
                        "HorasEmpregado.DataInicio, " & _
                        "HorasEmpregado.Horas " & _
                "FROM Faltas INNER JOIN HorasEmpregado ON Faltas.CodigoFalta = HorasEmpregado.CodigoFalta " & _
                "WHERE HorasEmpregado.TipoHora=1 AND Faltas.ServicoExterno <> 0 And " & _
                      "HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " And " & _
                      "HorasEmpregado.DataInicio >= " & aspa & Format(DataHoraIni, "yyyy-MM-dd HH:mm:ss") & aspa & " And " & _
                        "HorasEmpregado.DataFim <= " & aspa & Format(DataHoraFim, "yyyy-MM-dd HH:mm:ss") & aspa
        tabela = cronosDal.LigacaoFastOLEDB.FastExecReader(StrSql)

        ' Rows.Count converts to Boolean, so any non-zero count means True; only the first row is
        ' read.
        If tabela.Rows.Count Then
            HorasFaltaServico = tabela.Rows(0)("Horas")
            TemFaltaServicoEntre = True
        End If
        tabela.Clear()
        Exit Function
TrataErro:
        ' The handler has no Resume, so on error the function ends with the result already set,
        ' which is False if the query failed.
        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now() & " TemFaltaServicoEntre() " & Err.Description)
        Else
            MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If
    End Function
    '************************************************************************************************
    ' TEM  FALTA ENTRE
    '************************************************************************************************
    Public Function TemFaltaEntre(ByVal lngNumeroEmpregado As Long, ByVal DataHoraIni As Date, ByVal DataHoraFim As Date, _
                                        ByVal HorasFalta As Date) As Boolean
        ' Looks for the employee's absence rows (TipoHora 1) in any of three shapes. A row may lie
        ' inside the window, cover the whole window, or have DataInicio and DataFim equal to the
        ' start and end dates with no time part.
        Dim tabela As New DataTable
        Dim TabFalta As New DataTable
        Dim StrSql As String
        Dim HorasFaltaVerifica As Date
        Dim aspa As String

        On Error GoTo TrataErro

        If BaseSqlCronos <> "" Then
            aspa = "'"
        Else
            aspa = "#"
        End If

        ' The result stays False unless rows are found and the window is a single instant.
        TemFaltaEntre = False
        StrSql = "SELECT HorasEmpregado.NumeroEmpregado, " & _
                        "HorasEmpregado.DataInicio, " & _
                        "HorasEmpregado.Horas " & _
                "FROM HorasEmpregado " & _
                "WHERE HorasEmpregado.TipoHora=1  And " & _
                      "HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " And " & _
                      " ( (HorasEmpregado.DataInicio >= " & aspa & Format(DataHoraIni, "yyyy-MM-dd HH:mm:ss") & aspa & " And " & _
                        "HorasEmpregado.DataFim <= " & aspa & Format(DataHoraFim, "yyyy-MM-dd HH:mm:ss") & aspa & ") Or " & _
                        "(HorasEmpregado.DataInicio <= " & aspa & Format(DataHoraIni, "yyyy-MM-dd HH:mm:ss") & aspa & " And " & _
                        "HorasEmpregado.DataFim >= " & aspa & Format(DataHoraFim, "yyyy-MM-dd HH:mm:ss") & aspa & ")  Or " & _
                       "(HorasEmpregado.DataInicio = " & aspa & Format(DataHoraIni, "yyyy-MM-dd") & aspa & " And " & _
                        "HorasEmpregado.DataFim = " & aspa & Format(DataHoraFim, "yyyy-MM-dd") & aspa & ") )"
        tabela = cronosDal.LigacaoFastOLEDB.FastExecReader(StrSql)

        If tabela.Rows.Count > 0 Then
            HorasFaltaVerifica = CDate(Format(tabela.Rows(0)("Horas"), "HH:mm"))
            ' Even when rows match, the result is True only if DataHoraIni equals DataHoraFim. A
            ' 09:00 to 13:00 window returns False whatever is found. A 09:00 to 09:00 window
            ' returns True when a row covers 09:00 or when the date-only row for that day matches.
            If DataHoraIni = DataHoraFim Then
                HorasFalta = tabela.Rows(0)("Horas")
                TemFaltaEntre = True
            End If
        End If
        tabela.Clear()
        Exit Function
TrataErro:
        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now() & " TemFaltaEntre() " & Err.Description)
        Else
            MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If
    End Function
    '*****************************************************************************************************
    ' 'ArredondaEntradaEntreHoras
    '*****************************************************************************************************
    Public Sub ArredondaHoraEntrada(ByRef dtDatahora As Date, ByRef dtHoras As Date, _
                            ByVal dtArredondarExtrasPara As Date, ByVal dtArredondarExtrasDepoisDe As Date, _
                            ByVal blnArredondarEntradaSaida As Boolean, ByVal CondicaoArredondamento As Integer)
        ' Moves the entry time (dtDatahora) to a rounded target and shifts the worked hours
        ' (dtHoras) by the same amount; both are passed by reference. When
        ' blnArredondarEntradaSaida is False nothing changes. CondicaoArredondamento 0 allows the
        ' move in either direction. A value of 1 allows it only when the entry is before the
        ' target and the computed gap is below dtArredondarExtrasDepoisDe. Any other value leaves
        ' both untouched.
        Dim blnArredondaAntes As Boolean
        Dim dtHorasAntesDepoisEntradaSaida As Date
        Dim dtDiferencaEntreArredondadoEIntervalo As Date
        On Error GoTo TrataErro
        ' Arredondar a Entrada ?
        If Not blnArredondarEntradaSaida Then Exit Sub

        ' Calcula a HORA da entrada arrendondada
        dtHorasAntesDepoisEntradaSaida = _
            FuncoesWeb.SomaHoras(CDate(Format(dtDatahora, "yyyy-MM-dd")), TimeSerial(Hour(dtDatahora) + 1, 0, 0), 1)

        ' The target is the next whole hour on the entry's date minus the rounded rest of that
        ' hour. For an entry at 08:50 the hour is built as 09:00 and Arredonda receives the 10
        ' minutes left (60 − 50). The target is then 09:00 less what Arredonda returns, cut to
        ' whole minutes.
        dtHorasAntesDepoisEntradaSaida = _
            CDate(Format(FuncoesWeb.SomaHoras(dtHorasAntesDepoisEntradaSaida, _
                            Arredonda(TimeSerial(0, 60 - Minute(dtDatahora), 0), dtArredondarExtrasPara, _
                             dtArredondarExtrasDepoisDe), -1), _
                     "yyyy-MM-dd HH:mm"))

        blnArredondaAntes = (CondicaoArredondamento = 0)
        ' This gap between the entry and the target, kept as a time of day, is used only by the
        ' condition-1 test.
        dtDiferencaEntreArredondadoEIntervalo = _
                            CDate(Format(FuncoesWeb.SomaHoras(dtDatahora, dtHorasAntesDepoisEntradaSaida, -1), "HH:mm"))
        'Se estiver limitado pelo intervalo
        If CondicaoArredondamento = 1 And _
            dtDiferencaEntreArredondadoEIntervalo < dtArredondarExtrasDepoisDe And dtDatahora < dtHorasAntesDepoisEntradaSaida Then _
            blnArredondaAntes = True

        ' The worked hours grow by the minutes between entry and target when the entry moves
        ' earlier, and shrink by the same kind of amount when it moves later. An entry already
        ' equal to the target changes nothing.
        If dtDatahora > dtHorasAntesDepoisEntradaSaida And blnArredondaAntes Then
            'Se for para arredondar para a frente e depois do periodo
            dtHoras = FuncoesWeb.SomaHoras(dtHoras, _
                                           CDate(Format(FuncoesWeb.SomaHoras(dtDatahora, dtHorasAntesDepoisEntradaSaida, -1), "HH:mm")), 1)
            dtDatahora = dtHorasAntesDepoisEntradaSaida
        ElseIf dtDatahora < dtHorasAntesDepoisEntradaSaida And blnArredondaAntes Then
            'Se for para arredondar para trás e depois do periodo

            dtHoras = FuncoesWeb.SomaHoras(dtHoras, _
                                      CDate(Format(FuncoesWeb.SomaHoras(dtHorasAntesDepoisEntradaSaida, dtDatahora, -1), "HH:mm")), -1)
            dtDatahora = dtHorasAntesDepoisEntradaSaida
        End If
        Exit Sub
TrataErro:
        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now() & " ArredondaHoraEntrada(). ")
        Else
            MsgBox(Err.Description)
        End If
        ' The error is logged without its text and execution resumes at the next statement. A
        ' failed step therefore leaves its values as they were, and the rest of the rounding still
        ' runs.
        Resume Next
    End Sub
    ''' <summary>
    ''' Rounds an exit time downwards only. The target comes straight from Arredonda applied to the
    ''' exit. When the exit's time of day is later than the target and the rule allows it, the
    ''' excess is taken off both the exit and the worked hours through DateTimeDif.
    ''' CondicaoArredondamento 0 always allows this. A value of 2 allows it only when the exit is
    ''' after the target and the computed difference is below dtArredondarExtrasDepoisDe. Other
    ''' values leave both unchanged.
    ''' </summary>
    Public Sub ArredondaHoraSaida(ByRef dtDatahora As Date, ByRef dtHoras As Date, _
                                ByVal dtArredondarExtrasPara As Date, ByVal dtArredondarExtrasDepoisDe As Date, _
                                ByVal blnArredondarEntradaSaida As Boolean, ByVal CondicaoArredondamento As Integer)
        Dim blnArredondaAntes As Boolean
        Dim dtHorasAntesDepoisEntradaSaida As Date
        Dim dtDiferencaEntreArredondadoEIntervalo As Date
        On Error GoTo TrataErro
        ' Arredondar a Saida ?
        If Not blnArredondarEntradaSaida Then Exit Sub

        ' The whole exit goes to Arredonda here, not the minutes left in the hour as in the entry
        ' rounding.
        dtHorasAntesDepoisEntradaSaida = Arredonda(dtDatahora, dtArredondarExtrasPara, dtArredondarExtrasDepoisDe)

        blnArredondaAntes = (CondicaoArredondamento = 0)
        dtDiferencaEntreArredondadoEIntervalo = _
                                CDate(Format(FuncoesWeb.SomaHoras(dtHorasAntesDepoisEntradaSaida, dtDatahora, -1), "HH:mm"))
        If CondicaoArredondamento = 2 And _
            dtDiferencaEntreArredondadoEIntervalo < dtArredondarExtrasDepoisDe And dtDatahora > dtHorasAntesDepoisEntradaSaida Then _
            blnArredondaAntes = True

        ' Only the exit's time of day to the minute is compared. If Arredonda returns 17:00 for an
        ' exit at 17:20, the 00:20 excess is removed: the exit becomes 17:00 and dtHoras drops by
        ' 20 minutes.
        If CDate(Format(dtDatahora, "HH:mm")) > dtHorasAntesDepoisEntradaSaida And blnArredondaAntes Then
            dtDiferencaEntreArredondadoEIntervalo = FuncoesWeb.DateTimeDif(dtHorasAntesDepoisEntradaSaida, CDate(Format(dtDatahora, "HH:mm")))
            dtDatahora = FuncoesWeb.DateTimeDif(dtDiferencaEntreArredondadoEIntervalo, dtDatahora)
            dtHoras = FuncoesWeb.DateTimeDif(dtDiferencaEntreArredondadoEIntervalo, dtHoras)
        End If
        Exit Sub
TrataErro:
        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now() & " ArredondaHoraSaida(). ")
        Else
            MsgBox(Err.Description)
        End If
        ' As in the entry rounding, the error is logged without its text and execution resumes at
        ' the next statement.
        Resume Next

    End Sub

    '************************************************************************************************
    '               CONVERTER EXTRAS -> AJUDAS DE CUSTO
    ' converte, a partir do escalão, as extras em ajudas de custo. 
    '************************************************************************************************
    Public Sub ConverterExtrasAjudasCusto(ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, _
                                          ByVal dtDataIni As Date, ByVal dtDataFim As Date)
        ' Handles each escalão that has both an AjudasCusto code and an AjudasCustoDias count.
        ' Unjustified extra-hour rows (TipoHora 2 or 3) in the employee range that still carry
        ' that escalão as CodigoExtra are recoded to its AjudasCusto code. This happens only
        ' within the last AjudasCustoDias days of the period.
        Dim dtData As Date
        Dim tabela As New DataTable
        Dim TabEscaloes As New DataTable
        Dim StrSql As String
        Dim aspa As String
        Dim i As Integer

        On Error GoTo TrataErro
        If BaseSqlCronos <> "" Then
            aspa = "'"
        Else
            aspa = "#"
        End If
        StrSql = "SELECT EspecialidadesEscaloes.Escalao, " & _
                    "EspecialidadesEscaloes.AjudasCusto, " & _
                    "EspecialidadesEscaloes.AjudasCustoDias " & _
        "FROM EspecialidadesEscaloes " & _
        "WHERE EspecialidadesEscaloes.AjudasCusto > 0 and " & _
              "EspecialidadesEscaloes.AjudasCustoDias > 0  " & _
        "ORDER BY EspecialidadesEscaloes.Escalao"

        tabela = cronosDal.LigacaoFastOLEDB.FastExecReader(StrSql)


        For i = 0 To tabela.Rows.Count - 1
            ' The window counts back AjudasCustoDias days, including dtDataFim. With 3 days and a
            ' period ending on the 31st, it starts on the 29th. The next line clamps the start to
            ' dtDataIni, so a period starting on the 30th gives the 30th to the 31st.
            dtData = DateAdd(DateInterval.Day, -tabela.Rows(i)("AjudasCustoDias") + 1, dtDataFim)
            If dtData < dtDataIni Then dtData = dtDataIni
            ' Each pass filters on CodigoExtra equal to its escalão and then rewrites CodigoExtra,
            ' so a recoded row is no longer matched by that escalão. Passes run in ascending
            ' escalão order.
            StrSql = "Update HorasEmpregado Set CodigoExtra=" & tabela.Rows(i)("AjudasCusto") & " WHERE HorasEmpregado.JustificacaoExtra Is Null And HorasEmpregado.TipoHora In (2,3)" & _
                " AND HorasEmpregado.NumeroEmpregado >= " & EmpregadoIni & " AND HorasEmpregado.NumeroEmpregado <= " & EmpregadoFim & _
                " AND HorasEmpregado.CodigoExtra = " & tabela.Rows(i)("Escalao") & _
                 " AND HorasEmpregado.Data >= " & aspa & Format(dtData, "yyyy-MM-dd") & _
                            aspa & " AND HorasEmpregado.Data <= " & aspa & Format(dtDataFim, "yyyy-MM-dd") & _
                            aspa
            cronosDal.LigacaoFastOLEDB.FastExecNonQuery(StrSql)
        Next

        tabela.Clear()
        Exit Sub
' The handler has no Resume, so a failure ends the loop and later escalões are left unconverted.
TrataErro:
        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now() & " ConverterExtrasAjudasCusto(). ")
        Else
            MsgBox(Err.Description)
        End If
    End Sub
    '************************************************************************************************
    '               SUBSIDIO ALIMENTAÇÃO SUPLEMENTAR
    ' coloca o subsidio alimentação suplementar através do código do escalão nas extras e no período de
    ' almoço plana.
    '************************************************************************************************
    Public Sub SubsidioAlimentacaoSuplementar(ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, _
                                          ByVal dtDataIni As Date, ByVal dtDataFim As Date)
        ' Sets CodigoSubsidio to the escalão's SubAlimentacao code on unjustified extra-hour rows
        ' of that escalão whose Horas reach the MinimoHoras of the active FixaSubsidios row for
        ' that subsidy type. The inner join drops escalões whose subsidy type has no matching
        ' FixaSubsidios row.
        Dim tabela As New DataTable
        Dim TabEscaloes As New DataTable
        Dim StrSql As String
        Dim lngRetorno As Long
        Dim aspa As String
        Dim i As Integer

        On Error GoTo TrataErro
        If BaseSqlCronos <> "" Then
            aspa = "'"
        Else
            aspa = "#"
        End If
        StrSql = "SELECT EspecialidadesEscaloes.Escalao, " & _
                      "EspecialidadesEscaloes.SubAlimentacao, " & _
                      "FixaSubsidios.MinimoHoras " & _
                    "FROM EspecialidadesEscaloes INNER JOIN FixaSubsidios ON EspecialidadesEscaloes.SubAlimentacao = FixaSubsidios.TipoSubsidio " & _
                    "WHERE (((EspecialidadesEscaloes.SubAlimentacao) > 0)) And FixaSubsidios.Activo<>0 " & _
                    "ORDER BY EspecialidadesEscaloes.Escalao"

        tabela = cronosDal.LigacaoFastOLEDB.FastExecReader(StrSql)

        For i = 0 To tabela.Rows.Count - 1
            ' Only time of day is compared: Horas is cast to Time and MinimoHoras is formatted as
            ' HH:mm. With a 02:00 minimum, a row of 02:00 qualifies and 01:59 does not. Rows are
            ' matched on their current CodigoExtra, so the outcome depends on whether
            ' ConverterExtrasAjudasCusto has already recoded them.
            StrSql = "Update HorasEmpregado Set CodigoSubsidio=" & tabela.Rows(i)("SubAlimentacao") & " FROM HorasEmpregado" & _
                " WHERE HorasEmpregado.JustificacaoExtra Is Null And HorasEmpregado.TipoHora In (2,3)" & _
                " AND HorasEmpregado.CodigoExtra = " & tabela.Rows(i)("Escalao") & _
                 " AND Cast(HorasEmpregado.Horas As Time) >= " & aspa & _
                        Format(tabela.Rows(i)("MinimoHoras"), "HH:mm") & aspa & _
                            " AND HorasEmpregado.NumeroEmpregado >= " & EmpregadoIni & " AND HorasEmpregado.NumeroEmpregado <= " & EmpregadoFim & _
                            " AND HorasEmpregado.Data >= " & aspa & Format(dtDataIni, "yyyy-MM-dd") & _
                            aspa & " AND HorasEmpregado.Data <= " & aspa & Format(dtDataFim, "yyyy-MM-dd") & _
                            aspa
            lngRetorno = cronosDal.LigacaoFastOLEDB.FastExecNonQuery(StrSql)
        Next

        tabela.Clear()
        Exit Sub
' Errors end the loop without Resume, so later escalões are left untouched.
TrataErro:
        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now() & " SubsidioAlimentacaoSuplementar(). ")
        Else
            MsgBox(Err.Description)
        End If
    End Sub
    '************************************************************************************************
    '               SUBSIDIO ALIMENTAÇÃO NORMAL
    ' Retira o subsidio de alimentação nas Horas normais nos dias em que tem menos de X minutos 
    '************************************************************************************************
    Public Sub SubsidioAlimentacaoNormal(ByVal EmpregadoIni As Long, _
                                            ByVal EmpregadoFim As Long, _
                                            ByVal dtDataIni As Date, ByVal dtDataFim As Date)
        ' Sums the minutes per employee and weekday, counting normal hours plus absences whose
        ' code has SubAlimentacao=1. On days that reach the active type-0 FixaSubsidios minimum,
        ' it sets CodigoSubsidio to 0 on that day's normal-hour rows.
        Dim TabLocal As New DataTable
        Dim TabFaltas As New DataTable()
        Dim StrSql As String
        Dim StrFaltas As String = ""
        Dim StrUpdate As String
        Dim aspa As String
        Dim StrMinimoHoras As String
        Dim intMinimoHoras As Integer
        Dim minMinimoHoras As Date
        Dim i As Integer
        Dim lngRetorno As Long

        On Error GoTo TrataErro

        StrSql = "Select Faltas.CodigoFalta From Faltas Where Faltas.SubAlimentacao=1"
        TabFaltas = cronosDal.LigacaoFastOLEDB.FastExecReader(StrSql)
        i = 0

        ' Builds a comma list of the qualifying absence codes; codes 4 and 7 give "4,7". With no
        ' such code, only normal hours (TipoHora 0) are counted.
        Do While i <= TabFaltas.Rows.Count - 1
            StrFaltas = StrFaltas & IIf(StrFaltas = "", "", ",") & TabFaltas.Rows(i)("CodigoFalta")
            i = i + 1
        Loop

        If StrFaltas = "" Then
            StrMinimoHoras = " HorasEmpregado.TipoHora=0 "
        Else
            StrMinimoHoras = "(HorasEmpregado.TipoHora=0 " & _
                                "Or (HorasEmpregado.TipoHora=1 " & _
                                    "And CodigoFalta In (" & StrFaltas & ")))"
        End If

        TabFaltas.Clear()

        If BaseSqlCronos <> "" Then
            aspa = "'"
        Else
            aspa = "#"
        End If
        ' LerCampoTabela gets Date.MinValue as its default. When no active type-0 row exists, the
        ' check below then skips all updates.
        minMinimoHoras = CDate(FuncoesWeb.LerCampoTabela("FixaSubsidios", "MinimoHoras", "Activo<>0 And TipoSubsidio=0", _
                                                         Date.MinValue))
        ' Only the time of day of the minimum counts. A minimum of 04:30 becomes 270 minutes,
        ' measured from Date.MinValue, which is the date a time-only CDate carries.
        intMinimoHoras = DateDiff(DateInterval.Minute, Date.MinValue, CDate(Format(minMinimoHoras, "HH:mm")))

        If minMinimoHoras > Date.MinValue Then
            ' DatePart WeekDay values 2 to 6 select Monday to Friday under the default
            ' Sunday-first numbering, so weekend days never qualify.
            StrSql = "Select NumeroEmpregado, Data, Sum(HorasEmpregado.Minutos) As TotMinutos From HorasEmpregado" & _
                    " WHERE DatePart(""WeekDay"", HorasEmpregado.Data) In(2,3,4,5,6) And " & StrMinimoHoras & _
                    " AND HorasEmpregado.NumeroEmpregado >= " & EmpregadoIni & " AND HorasEmpregado.NumeroEmpregado <= " & EmpregadoFim & _
                        " AND HorasEmpregado.Data >= " & aspa & Format(dtDataIni, "yyyy-MM-dd") & _
                        aspa & " AND HorasEmpregado.Data <= " & aspa & Format(dtDataFim, "yyyy-MM-dd") & _
                        aspa & _
                    " Group By NumeroEmpregado, Data"
            TabFaltas = cronosDal.LigacaoFastOLEDB.FastExecReader(StrSql)
            i = 0

            Do While i <= TabFaltas.Rows.Count - 1
                ' With a 270-minute minimum, 240 minutes of normal hours plus a 60-minute
                ' qualifying absence total 300, so the day qualifies. The update then touches only
                ' that employee's TipoHora 0 rows for that date, never the absence rows counted in
                ' the sum.
                If TabFaltas.Rows(i)("TotMinutos") >= intMinimoHoras Then

                    StrUpdate = "Update HorasEmpregado Set CodigoSubsidio=0" & _
                    " WHERE HorasEmpregado.TipoHora = 0" & _
                        " AND NumeroEmpregado=" & TabFaltas.Rows(i)("NumeroEmpregado") & _
                              " AND HorasEmpregado.Data = " & aspa & Format(TabFaltas.Rows(i)("Data"), "yyyy-MM-dd") & _
                              aspa
                    lngRetorno = cronosDal.LigacaoFastOLEDB.FastExecNonQuery(StrUpdate)
                End If
                i = i + 1
            Loop
            TabFaltas.Clear()
        End If

        Exit Sub
TrataErro:
        ' Errors end the scan without Resume, so days not yet processed keep their codes.
        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now() & " SubsidioAlimentacaoNormal(). ")
        Else
            MsgBox(Err.Description)
        End If
    End Sub
End Module
