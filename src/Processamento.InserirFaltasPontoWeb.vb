' Builds placeholder attendance rows in the Ponto table for employee days that have no clock
' records, within an employee range or list and a date range. The job first removes what an
' earlier run inserted. It then works in up to three passes: days from HorasEmpregado with hour
' types 0 and 1 (only when the DiasPonto setting is non-zero), days with hour type 2, and, when
' that setting is 2, scheduled days from DiasProcEmpregado that still lack a valid Ponto row. Each
' inserted row is marked annulled, carries a time one second after the day's date, and is skipped
' when a matching row already exists, so a rerun does not duplicate rows. ListaNumerosEmpregado
' reduces the employee list to plain numbers before it is pasted into the SQL In (...) clauses.
Imports System.Data.OleDb
Imports WelnoLia.Excepcoes
Imports WelnoLia.SubRotinasGlobal
Imports System.Math
Imports WelnoLia.DadosTabelas
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.Constantes
Imports WelnoLia.Declaracoes

Partial Module Processamento


#Region "JOB"

    ''' <summary>
    ''' Insere faltas
    ''' </summary>
    Public Sub inserirFaltasPontoWeb(ByVal lngEmpregadoIni As Long, ByVal lngEmpregadoFim As Long, ByVal dtDataInicio As Date, ByVal dtDataFim As Date, ByVal lngEvento As Long, ByVal strFiltroEmpregados As String)
        ' Error 5 (invalid procedure call or argument) resumes at the next statement. Any other
        ' error jumps to the handler at the end, which reports once and leaves the sub.
        On Error GoTo TrataErro
        Dim strSql As String
        Dim strSqlSelect As String
        Dim strSqlDelete As String
        Dim rsHoras As New DataTable
        ' Holds the current employee's dismissal date. It is set to Nothing, which for a Date is
        ' Date.MinValue, when Pessoal has none.
        Dim rsDemissao As Date
        Dim rsParam As New DataTable

        ' Pairs of field name (column 0) and ready-to-paste SQL literal (column 1), one row per
        ' Ponto column.
        Dim ValoresPonto(,) As String
        Dim SqlFields As String
        Dim I As Integer
        ' Row index into whichever DataTable the current loop walks.
        Dim intNewRecord As Integer
        ' Stage marker written into the error log, so a logged failure shows how far the job had
        ' got.
        Dim intContador As Integer
        ' The DiasPonto setting. 0 skips the first pass, and 2 also enables the scheduled-days
        ' pass.
        Dim intAtrasoDois As Integer
        Dim lngValor, lngValor2 As Long
        Dim strFiltroNumeroEmp As String
        Dim strFiltroSituacoes As String
        Dim strFiltroDiasProc As String
        Dim strFiltroDatas As String
        Dim strFiltroProcessados As String
        Dim Apostrofe As String = "'"

        ' Only rows 0 to 6 and columns 0 and 1 of this 8x8 array are filled.
        ReDim ValoresPonto(7, 7)
        SqlFields = ""

        ' With no explicit list, the employees linked to the event are used.
        If strFiltroEmpregados = "" Then
            strFiltroEmpregados = LersisEventosPessoal(lngEvento)
        End If
        ' After this the list holds only comma-separated integers, or "" when none parse.
        strFiltroEmpregados = ListaNumerosEmpregado(strFiltroEmpregados)

        intContador = 1

        'Elimina os que já tinham sido beneficiados com o processo
        EliminarFaltasPontoWeb(lngEmpregadoIni, lngEmpregadoFim, dtDataInicio, dtDataFim, strFiltroEmpregados, lngEvento)

        intContador = 2

        'Log de execução
        sisEventosLog(lngEvento, 0, 0, 0, dtDataInicio, "Dias de Falta")

        ' Reads DiasPonto from the SisConfiguracaoGeral row with Codigo=1.
        intAtrasoDois = LerCampoTabela("SisConfiguracaoGeral", "DiasPonto", "Codigo=1", 0)

        ' Date literals in the WHERE clauses use ' when BaseSqlCronos is set and # (Access/Jet
        ' date syntax) otherwise. The inserted values and the DataHora lookups always use '.
        If BaseSqlCronos <> "" Then
            Apostrofe = "'"
        Else
            Apostrofe = "#"
        End If

        If intAtrasoDois <> 0 Then
            ' Hour types taken by the first pass. The second pass takes type 2 only.
            strFiltroProcessados = "0,1"
            ' Val reads only the leading number of the list, so "12,15" gives 12 and the In (...)
            ' filter is used. An empty list, or one starting with 0, falls back to the
            ' lngEmpregadoIni..lngEmpregadoFim range.
            If lngEvento <> 0 And Val(strFiltroEmpregados) <> 0 Then
                ' The LEFT JOIN with the Is Null test keeps only HorasEmpregado days that have no
                ' row in qryPontoRegistosDia for the same employee and date. The query itself
                ' supplies the fixed insert values OrdemEntradaDia 1 and Anulado -1.
                strSqlSelect = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data AS DataHora, HorasEmpregado.Data, Null AS Manual, 1 AS OrdemEntradaDia, -1 AS Anulado" & _
                                            " FROM HorasEmpregado LEFT JOIN qryPontoRegistosDia ON (HorasEmpregado.NumeroEmpregado = qryPontoRegistosDia.NumeroEmpregado) AND (HorasEmpregado.Data = qryPontoRegistosDia.Data)" & _
                                            " WHERE (qryPontoRegistosDia.NumeroEmpregado Is Null) And HorasEmpregado.TipoHora In (" & strFiltroProcessados & ") And " & _
                                            "(qryPontoRegistosDia.NumeroEmpregado) Is Null And HorasEmpregado.NumeroEmpregado In (" & strFiltroEmpregados & ")" & _
                                             " And HorasEmpregado.Data >= " & Apostrofe & Format(dtDataInicio, "yyyy-MM-dd") & Apostrofe & " And HorasEmpregado.Data <= " & Apostrofe & Format(dtDataFim, "yyyy-MM-dd") & Apostrofe
            Else
                strSqlSelect = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data AS DataHora, HorasEmpregado.Data, Null AS Manual, 1 AS OrdemEntradaDia, -1 AS Anulado" & _
                                            " FROM HorasEmpregado LEFT JOIN qryPontoRegistosDia ON (HorasEmpregado.NumeroEmpregado = qryPontoRegistosDia.NumeroEmpregado) AND (HorasEmpregado.Data = qryPontoRegistosDia.Data)" & _
                                            " WHERE (qryPontoRegistosDia.NumeroEmpregado Is Null) And HorasEmpregado.TipoHora In (" & strFiltroProcessados & ") And " & _
                                            "(qryPontoRegistosDia.NumeroEmpregado) Is Null And HorasEmpregado.NumeroEmpregado >= " & lngEmpregadoIni & _
                                            " And HorasEmpregado.NumeroEmpregado <= " & lngEmpregadoFim & _
                                             " And HorasEmpregado.Data >= " & Apostrofe & Format(dtDataInicio, "yyyy-MM-dd") & Apostrofe & " And HorasEmpregado.Data <= " & Apostrofe & Format(dtDataFim, "yyyy-MM-dd") & Apostrofe
            End If
            ' Sorting by employee and date makes the inserts run in that order.
            strSqlSelect = strSqlSelect & " Order By HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data"
            intContador = 3

            rsHoras = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSqlSelect)
            intContador = 4
            ' The insert text is appended to strSql, so it starts from the bare prefix for every
            ' row.
            strSql = "Insert Into Ponto"
            intNewRecord = 0
            Do While intNewRecord < rsHoras.Rows.Count

                intContador = 5
                ValoresPonto(0, 0) = "NumeroEmpregado"
                ValoresPonto(0, 1) = rsHoras.Rows(intNewRecord)("NumeroEmpregado")
                SqlFields = ValoresPonto(0, 0) & "," & ValoresPonto(0, 1)
                ValoresPonto(1, 0) = "DataHora"
                ' DataHora is set one second after the day's Data. A day stored at midnight gets
                ' 00:00:01 of that day, and the lookup before the insert searches for this same
                ' value.
                ValoresPonto(1, 1) = "'" & Format(DateAdd(DateInterval.Second, 1, rsHoras.Rows(intNewRecord)("DataHora")), "yyyy-MM-dd HH:mm:ss") & "'"
                SqlFields = SqlFields & ";" & ValoresPonto(1, 0) & "," & ValoresPonto(1, 1)
                ValoresPonto(2, 0) = "Data"
                ValoresPonto(2, 1) = "'" & Format(rsHoras.Rows(intNewRecord)("Data"), "yyyy-MM-dd") & "'"
                SqlFields = SqlFields & ";" & ValoresPonto(2, 0) & "," & ValoresPonto(2, 1)
                ValoresPonto(3, 0) = "OrdemEntradaDia"
                ValoresPonto(3, 1) = rsHoras.Rows(intNewRecord)("OrdemEntradaDia")
                SqlFields = SqlFields & ";" & ValoresPonto(3, 0) & "," & ValoresPonto(3, 1)
                ValoresPonto(4, 0) = "Anulado"
                ValoresPonto(4, 1) = rsHoras.Rows(intNewRecord)("Anulado")
                SqlFields = SqlFields & ";" & ValoresPonto(4, 0) & "," & ValoresPonto(4, 1)

                ValoresPonto(5, 0) = "Manual"
                ValoresPonto(5, 1) = "Null"
                SqlFields = SqlFields & ";" & ValoresPonto(5, 0) & "," & ValoresPonto(5, 1)

                ValoresPonto(6, 0) = "Situacao"
                ValoresPonto(6, 1) = 2
                SqlFields = SqlFields & ";" & ValoresPonto(6, 0) & "," & ValoresPonto(6, 1)

                ' Produces Insert Into
                ' Ponto(NumeroEmpregado,DataHora,Data,OrdemEntradaDia,Anulado,Manual,Situacao)
                ' Values(n,'...','...',1,-1,Null,2), with names and values in the same row order 0
                ' to 6.
                strSql = strSql & "(" & ValoresPonto(0, 0) & "," & ValoresPonto(1, 0) & "," & ValoresPonto(2, 0) & "," & ValoresPonto(3, 0) & "," & ValoresPonto(4, 0) & "," & ValoresPonto(5, 0) & "," & ValoresPonto(6, 0) & ")"
                strSql = strSql & " Values(" & ValoresPonto(0, 1) & "," & ValoresPonto(1, 1) & "," & ValoresPonto(2, 1) & "," & ValoresPonto(3, 1) & "," & ValoresPonto(4, 1) & "," & ValoresPonto(5, 1) & "," & ValoresPonto(6, 1) & ")"

                'Só executa o script se o registo não ex...
                strSqlSelect = "Select Ponto.Anulado From Ponto Where NumeroEmpregado=" & rsHoras.Rows(intNewRecord)("NumeroEmpregado") & " And Data=" & Apostrofe & Format(rsHoras.Rows(intNewRecord)("Data"), "yyyy-MM-dd") & Apostrofe
                intContador = 6
                ' The scalar is the Anulado value of the first matching row, and & "" turns a null
                ' result into "". Only a "-1" answer triggers the delete. Rows with
                ' DataHoraHorario filled are kept either way.
                If (DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(strSqlSelect) & "") = "-1" Then
                    'Se essa data/funcionario só tinha pontos anulados e não tem nenhum justificado então podemos apagar o anulado para poder processar
                    strSqlDelete = "Delete From Ponto Where Ponto.Anulado<>0 And Ponto.DataHoraHorario Is Null And NumeroEmpregado=" & rsHoras.Rows(intNewRecord)("NumeroEmpregado") & " And Data=" & Apostrofe & Format(rsHoras.Rows(intNewRecord)("Data"), "yyyy-MM-dd") & Apostrofe
                    intContador = 7
                    DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strSqlDelete)
                End If

                intContador = 8
                strSqlSelect = "Select NumeroEmpregado From Ponto Where NumeroEmpregado=" & rsHoras.Rows(intNewRecord)("NumeroEmpregado") & " And DataHora=" & "'" & Format(DateAdd(DateInterval.Second, 1, rsHoras.Rows(intNewRecord)("DataHora")), "yyyy-MM-dd HH:mm:ss") & "'"
                ' Val of an empty result is 0. The insert therefore runs only when the employee
                ' has no Ponto row at exactly this DataHora, which keeps a rerun from adding a
                ' second copy.
                lngValor = Val(DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(strSqlSelect) & "")
                If lngValor = 0 Then
                    intContador = 9
                    lngValor2 = DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strSql)
                End If

                intContador = 10
                ' Resets the text before the next row appends its own insert.
                strSql = "Insert Into Ponto"

                intNewRecord = intNewRecord + 1
            Loop
            ' Empties the table before rsHoras is refilled by the next query.
            rsHoras.Clear()

        End If

        'Log de execução
        sisEventosLog(lngEvento, 0, 0, 0, dtDataInicio, "Dias s/ Ponto")


        'registos de ponto que já existem mas que deveriam corresponder a um evento just. de DS
        intContador = 11

        ' Second pass: the same day selection restricted to TipoHora 2. It runs whatever value
        ' DiasPonto holds, with the same list-or-range choice as above.
        If lngEvento <> 0 And Val(strFiltroEmpregados) <> 0 Then
            strSqlSelect = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data AS DataHora, HorasEmpregado.Data, Null AS Manual, 1 AS OrdemEntradaDia, -1 AS Anulado" & _
                                        " FROM HorasEmpregado LEFT JOIN qryPontoRegistosDia ON (HorasEmpregado.NumeroEmpregado = qryPontoRegistosDia.NumeroEmpregado) AND (HorasEmpregado.Data = qryPontoRegistosDia.Data)" & _
                                        " WHERE (qryPontoRegistosDia.NumeroEmpregado Is Null) And HorasEmpregado.TipoHora=2 And (qryPontoRegistosDia.NumeroEmpregado) Is Null And HorasEmpregado.NumeroEmpregado In (" & strFiltroEmpregados & ")" & _
                                         " And HorasEmpregado.Data >= " & Apostrofe & Format(dtDataInicio, "yyyy-MM-dd") & Apostrofe & " And HorasEmpregado.Data <= " & Apostrofe & Format(dtDataFim, "yyyy-MM-dd") & Apostrofe
        Else
            strSqlSelect = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data AS DataHora, HorasEmpregado.Data, Null AS Manual, 1 AS OrdemEntradaDia, -1 AS Anulado" & _
                                        " FROM HorasEmpregado LEFT JOIN qryPontoRegistosDia ON (HorasEmpregado.NumeroEmpregado = qryPontoRegistosDia.NumeroEmpregado) AND (HorasEmpregado.Data = qryPontoRegistosDia.Data)" & _
                                        " WHERE (qryPontoRegistosDia.NumeroEmpregado Is Null) And HorasEmpregado.TipoHora=2 And (qryPontoRegistosDia.NumeroEmpregado) Is Null And HorasEmpregado.NumeroEmpregado >= " & lngEmpregadoIni & _
                                        " And HorasEmpregado.NumeroEmpregado <= " & lngEmpregadoFim & _
                                         " And HorasEmpregado.Data >= " & Apostrofe & Format(dtDataInicio, "yyyy-MM-dd") & Apostrofe & " And HorasEmpregado.Data <= " & Apostrofe & Format(dtDataFim, "yyyy-MM-dd") & Apostrofe
        End If
        intContador = 12
        rsHoras = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSqlSelect)
        intNewRecord = 0
        Do While intNewRecord < rsHoras.Rows.Count
            intContador = 13
            ValoresPonto(0, 0) = "NumeroEmpregado"
            ValoresPonto(0, 1) = rsHoras.Rows(intNewRecord)("NumeroEmpregado")
            ValoresPonto(1, 0) = "DataHora"
            ValoresPonto(1, 1) = "'" & Format(DateAdd(DateInterval.Second, 1, rsHoras.Rows(intNewRecord)("DataHora")), "yyyy-MM-dd HH:mm:ss") & "'"
            ValoresPonto(2, 0) = "Data"
            ValoresPonto(2, 1) = "'" & Format(rsHoras.Rows(intNewRecord)("Data"), "yyyy-MM-dd") & "'"
            ValoresPonto(3, 0) = "OrdemEntradaDia"
            ValoresPonto(3, 1) = rsHoras.Rows(intNewRecord)("OrdemEntradaDia")
            ValoresPonto(4, 0) = "Anulado"
            ValoresPonto(4, 1) = rsHoras.Rows(intNewRecord)("Anulado")
            ValoresPonto(5, 0) = "Manual"
            ValoresPonto(5, 1) = "Null"
            ValoresPonto(6, 0) = "Situacao"
            ValoresPonto(6, 1) = 2

            intContador = 14
            ' Any Ponto row for this employee and date blocks the insert here. This is broader
            ' than the exact-DataHora test of the first pass, so a day with real clock rows is
            ' never touched.
            If DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar("Select NumeroEmpregado From Ponto Where NumeroEmpregado=" & rsHoras.Rows(intNewRecord)("NumeroEmpregado") & " And Data=" & Apostrofe & Format(rsHoras.Rows(intNewRecord)("Data"), "yyyy-MM-dd") & Apostrofe) & "" = "" Then
                intContador = 15
                ' Writes the same seven name/value pairs through InserirNovoRegisto instead of a
                ' hand-built Insert string.
                lngValor2 = InserirNovoRegisto("Ponto", ValoresPonto, False, False)
            End If

            intNewRecord = intNewRecord + 1
        Loop
        rsHoras.Clear()

        ' Third pass, only when DiasPonto is 2.
        If intAtrasoDois = 2 Then
            ' When the range ends before the current moment, the end is moved to Now and
            ' DiasProcessamento recomputes the processed days from dtDataInicio onward. The
            ' widened end date also applies to the DiasProcEmpregado and Ponto date filters below.
            If dtDataFim < Now() Then
                dtDataFim = Now  'força para o calculo de TODOS os dias
                intContador = 16
                DiasProcessamento(dtDataInicio, dtDataFim, True, 0, "", True, True, 0, 0)

                intContador = 17
            End If

            ' Both bounds must be positive to filter by range; otherwise the event's employee list
            ' is used, and without one every employee numbered 1 or more is read.
            If lngEmpregadoIni > 0 And lngEmpregadoFim > 0 Then
                strFiltroNumeroEmp = "Pessoal.NumeroEmpregado >= " & lngEmpregadoIni & " And Pessoal.NumeroEmpregado <= " & lngEmpregadoFim
            ElseIf lngEvento <> 0 And Val(strFiltroEmpregados) <> 0 Then
                strFiltroNumeroEmp = "Pessoal.NumeroEmpregado In (" & strFiltroEmpregados & ")"
            Else
                strFiltroNumeroEmp = " Pessoal.NumeroEmpregado >= 1" 'filtro apenas para inserir e obter o parametro data de demissao
            End If
            intContador = 18

            ' One row per employee in the filter. Demissao bounds the days that may receive a row.
            rsParam = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Select Pessoal.NumeroEmpregado, Pessoal.Demissao From Pessoal Where " & strFiltroNumeroEmp)

            intNewRecord = 0
            Do While intNewRecord < rsParam.Rows.Count
                ' lngValor now holds the employee number, which narrows every filter built for
                ' this employee.
                lngValor = rsParam.Rows(intNewRecord)("NumeroEmpregado")
                If Not IsDBNull(rsParam.Rows(intNewRecord)("Demissao")) Then
                    rsDemissao = rsParam.Rows(intNewRecord)("Demissao")
                Else
                    rsDemissao = Nothing
                End If

                ' This filter is never empty here, so the IIf below always adds " And ".
                strFiltroSituacoes = "DiasProcEmpregado.NumeroEmpregado = " & lngValor

                'Filtros
                '-------------------------
                'Filtro por NumeroEmpregado
                strFiltroNumeroEmp = "Ponto.NumeroEmpregado = " & lngValor

                'Filtro por datas
                If dtDataInicio > Date.MinValue And dtDataFim > Date.MinValue Then
                    strFiltroDiasProc = "DiasProcEmpregado.Inicio >= " & Apostrofe & Format(dtDataInicio, "yyyy-MM-dd") & Apostrofe & " And DiasProcEmpregado.Inicio <= " & Apostrofe & Format(dtDataFim, "yyyy-MM-dd") & Apostrofe
                Else
                    strFiltroDiasProc = ""
                End If
                '-----------------------

                'Filtro por datas
                If dtDataInicio > Date.MinValue And dtDataFim > Date.MinValue Then
                    strFiltroDatas = "Ponto.Data >= " & Apostrofe & Format(dtDataInicio, "yyyy-MM-dd") & Apostrofe & " And Ponto.Data <= " & Apostrofe & Format(dtDataFim, "yyyy-MM-dd") & Apostrofe
                Else
                    strFiltroDatas = ""
                End If
                '-----------------------


                strSqlSelect = "Select DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio From DiasProcEmpregado "

                strSqlSelect = strSqlSelect & " Where " & strFiltroSituacoes & IIf(strFiltroSituacoes = "", "", " And ")
                ' Keeps only scheduled days whose Horario has rows in HorariosPeriodos.
                strSqlSelect = strSqlSelect & " DiasProcEmpregado.Horario In (Select HorariosPeriodos.Horario From HorariosPeriodos Where HorariosPeriodos.Horario=DiasProcEmpregado.Horario)"

                ' With an empty date filter this appends just " And ", and the Not clause follows
                ' directly.
                strSqlSelect = strSqlSelect & " And " & strFiltroDiasProc & IIf(strFiltroDiasProc <> "", " And ", "")

                ' A day qualifies when the employee has no valid Ponto row (Anulado 0 or Manual
                ' null) in the range, or when the day's Inicio is not among that employee's valid
                ' Ponto dates. Example: with valid rows on days A and B and a schedule covering A,
                ' B and C, only C is returned.
                strSqlSelect = strSqlSelect & " (Not DiasProcEmpregado.NumeroEmpregado In (Select Ponto.NumeroEmpregado From Ponto" & _
                                 " Where (Ponto.Anulado = 0 Or Ponto.Manual Is Null)" & _
                                 IIf(strFiltroNumeroEmp <> "" Or strFiltroDatas <> "", " And ", "") & strFiltroNumeroEmp & _
                                             IIf(strFiltroNumeroEmp <> "" And strFiltroDatas <> "", " And ", "") & strFiltroDatas & ")"


                strSqlSelect = strSqlSelect & " Or Not DiasProcEmpregado.Inicio In (Select Ponto.Data From Ponto" & _
                                 " Where (Ponto.Anulado = 0 Or Ponto.Manual Is Null)" & _
                                 IIf(strFiltroNumeroEmp <> "" Or strFiltroDatas <> "", " And ", "") & strFiltroNumeroEmp & _
                                             IIf(strFiltroNumeroEmp <> "" And strFiltroDatas <> "", " And ", "") & strFiltroDatas & "))"


                ' Grouping collapses repeated Inicio values for the employee into one row per day.
                strSqlSelect = strSqlSelect & " Group By DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio"

                intContador = 19
                rsHoras = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSqlSelect)

                I = 0
                Do While I < rsHoras.Rows.Count
                    intContador = 20
                    ' A Date set to Nothing compares equal to Nothing, so an employee without a
                    ' dismissal gets every day. With a dismissal on day D, day D-1 is inserted but
                    ' D and later days are not.
                    If ((rsDemissao = Nothing) Or (rsHoras.Rows(I)("Inicio") < rsDemissao)) Then
                        strSql = "Insert Into Ponto"
                        ValoresPonto(0, 0) = "NumeroEmpregado"
                        ValoresPonto(0, 1) = rsHoras.Rows(I)("NumeroEmpregado")
                        ValoresPonto(1, 0) = "DataHora"
                        ValoresPonto(1, 1) = "'" & Format(DateAdd(DateInterval.Second, 1, rsHoras.Rows(I)("Inicio")), "yyyy-MM-dd HH:mm:ss") & "'"
                        ValoresPonto(2, 0) = "Data"
                        ValoresPonto(2, 1) = "'" & Format(rsHoras.Rows(I)("Inicio"), "yyyy-MM-dd") & "'"
                        ValoresPonto(3, 0) = "OrdemEntradaDia"
                        ValoresPonto(3, 1) = 1
                        ValoresPonto(4, 0) = "Anulado"
                        ValoresPonto(4, 1) = -1
                        ValoresPonto(5, 0) = "Manual"
                        ValoresPonto(5, 1) = "Null"
                        ValoresPonto(6, 0) = "Situacao"
                        ' Situacao 3 sets rows from this pass apart from the value 2 used by the
                        ' first two passes. Anulado -1 and OrdemEntradaDia 1 match them.
                        ValoresPonto(6, 1) = 3

                        strSql = strSql & "(" & ValoresPonto(0, 0) & "," & ValoresPonto(1, 0) & "," & ValoresPonto(2, 0) & "," & ValoresPonto(3, 0) & "," & ValoresPonto(4, 0) & "," & ValoresPonto(5, 0) & "," & ValoresPonto(6, 0) & ")"
                        strSql = strSql & " Values(" & ValoresPonto(0, 1) & "," & ValoresPonto(1, 1) & "," & ValoresPonto(2, 1) & "," & ValoresPonto(3, 1) & "," & ValoresPonto(4, 1) & "," & ValoresPonto(5, 1) & "," & ValoresPonto(6, 1) & ")"


                        strSqlSelect = "Select NumeroEmpregado From Ponto Where NumeroEmpregado=" & rsHoras.Rows(I)("NumeroEmpregado") & " And DataHora=" & "'" & Format(DateAdd(DateInterval.Second, 1, rsHoras.Rows(I)("Inicio")), "yyyy-MM-dd HH:mm:ss") & "'"
                        ' Same exact-DataHora existence test as the first pass. A null scalar
                        ' becomes "" and allows the insert.
                        If DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(strSqlSelect) & "" = "" Then
                            intContador = 21
                            lngValor2 = DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strSql)
                        End If

                        strSql = "Insert Into Ponto"
                    End If

                    I = I + 1
                Loop
                ' Cleared before the next employee's query refills it.
                rsHoras.Clear()

                intNewRecord = intNewRecord + 1
            Loop
        End If
        'Log de execução
        sisEventosLog(lngEvento, 0, 0, 0, dtDataInicio, "Fim de dias s/ Ponto")
        Exit Sub

TrataErro:
        ' Resume Next skips only the failing statement and the job continues from the next one.
        If Err.Number = 5 Then
            Resume Next
        Else
            ' With MsgOk at 0 the error goes to ErrosWS.txt in the application directory together
            ' with the stage marker. Otherwise it is shown in a message box. In both cases the sub
            ' ends without raising the error to the caller.
            If MsgOk = 0 Then
                ' strSql starts as Nothing, which compares equal to "", so the select text is
                ' logged. Once the first pass has begun, strSql always holds insert text, and that
                ' is what is logged.
                If strSql <> "" Then
                    GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " InserirFaltasPontoWeb(" & intContador & ") Erro nº " & Err.Number & " " & Err.Description & " Sql:" & strSql)
                Else
                    GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " InserirFaltasPontoWeb(" & intContador & ") Erro nº " & Err.Number & " " & Err.Description & " Sql: " & strSqlSelect)
                End If
            Else
                MsgBox(Err.Description)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Devolve a lista de números de empregado separados por vírgula
    ''' </summary>
    Private Function ListaNumerosEmpregado(ByVal strLista As String) As String
        ' Splits on commas, trims each part and keeps only parts that parse as a Long, rewritten
        ' in invariant format. For example, " 12, x ,7" gives "12,7". Nothing, or a list with no
        ' numbers, gives "", for which Val in the caller returns 0.
        Dim lstNumeros As New System.Collections.Generic.List(Of String)
        If strLista Is Nothing Then Return ""
        For Each strParte As String In strLista.Split(","c)
            Dim lngNumero As Long
            If Long.TryParse(strParte.Trim(), lngNumero) Then
                lstNumeros.Add(lngNumero.ToString(System.Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        Return String.Join(",", lstNumeros)
    End Function
#End Region

End Module
