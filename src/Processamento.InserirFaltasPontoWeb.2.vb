' Inserts absence rows into Ponto for a date range and a set of employees, in up to three passes
' controlled by the DiasPonto setting. inserirFaltasPontoWeb cleans the employee list with
' ListaNumerosEmpregados and calls EliminarFaltasPontoWeb before any inserts. It then adds one row
' per day that has no punch records: days of HorasEmpregado type 1 when DiasPonto is non-zero,
' days of type 2 in every run, and DiasProcEmpregado days when DiasPonto is 2. Every row it
' inserts is stamped one second after the day's start and carries Anulado -1, and it is skipped
' when a matching Ponto row already exists. A shared error handler writes the step counter i and
' the current SQL to a log file, then resumes.
Imports WelnoLia.LordaVex.FuncoesWeb
Imports WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB
Imports System.Collections.Generic

Partial Module Processamento
    ''' <summary>
    ''' Employees are chosen by the event's number list when lngEvento is non-zero and the list's
    ''' first number is non-zero; otherwise lngEmpregadoIni..lngEmpregadoFim is used. Both date
    ''' bounds are inclusive.
    ''' </summary>
    Sub inserirFaltasPontoWeb(ByVal lngEmpregadoIni As Long, ByVal lngEmpregadoFim As Long, ByVal dtDataInicio As Date, ByVal dtDataFim As Date, ByVal lngEvento As Long, ByVal strFiltroEmpregados As String)
        ' Any error jumps to TrataErro, which normally logs it and resumes at the next statement,
        ' so a failing row does not end the loop it is in.
        On Error GoTo TrataErro
        ' i is a step marker written into the error log line, so a logged failure can be traced to
        ' the stage that raised it.
        Dim i As Integer
        Dim strCP(,) As String
        Dim rsEventoEmp As New DataTable
        Dim rsDados As New DataTable
        Dim intJ As Integer
        Dim intI As Integer
        Dim lngReg As Long
        Dim lngTotal As Long
        Dim strSql As String
        Dim strSqlInsert As String
        Dim strFiltroEmp As String
        Dim strFiltroData As String
        Dim strFiltroData1 As String
        Dim bytRegsCriados As Byte
        Dim str As String
        Dim str1 As String
        Dim strFiltroEmp1 As String
        Dim lngResultado As Long
        Dim str2 As String
        Dim bytScriptGen As Integer

        str = "'"
        ' Row k of strCP holds a Ponto column name in column 0 and its ready-to-use SQL literal in
        ' column 1. Only rows 0 to 6 and columns 0 and 1 are filled.
        ReDim strCP(7, 7) : strFiltroEmp = ""

        ' With no explicit list, the event's list is used. Either way it is cleaned, so only
        ' integers reach the In (...) clauses.
        If strFiltroEmpregados = "" Then
            strFiltroEmpregados = LersisEventosPessoal(lngEvento)
        End If
        strFiltroEmpregados = ListaNumerosEmpregados(strFiltroEmpregados)

        i = 1

        Call EliminarFaltasPontoWeb(lngEmpregadoIni, lngEmpregadoFim, dtDataInicio, dtDataFim, strFiltroEmpregados, lngEvento)

        i = 2
        Call sisEventosLog(lngEvento, 0, 0, 0, dtDataInicio, "Dias de Falta")

        ' 0 skips the type-1 pass, any non-zero value runs it, and 2 also runs the
        ' DiasProcEmpregado pass at the end.
        bytScriptGen = LerCampoTabela("SisConfiguracaoGeral", "DiasPonto", "Codigo=1", 0)
        ' The date delimiter is a quote when BaseSqlCronos is set and # otherwise. It is used in
        ' SELECT and DELETE filters, while INSERT values below are always quoted.
        If BaseSqlCronos <> "" Then
            str = "'"
        Else
            str = "#"
        End If
        If bytScriptGen <> 0 Then
            ' Val reads only the leading number, so a list of "12,7" gives 12 and is used, while
            ' "0,5" gives 0 and the employee range is used instead.
            If lngEvento <> 0 And Val(strFiltroEmpregados) <> 0 Then
                ' The left join with the Is Null test keeps only HorasEmpregado days of type 1 for
                ' which qryPontoRegistosDia has no row for that employee and date.
                strSql = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data AS DataHora, HorasEmpregado.Data, Null AS Manual, 1 AS OrdemEntradaDia, -1 AS Anulado " & _
                "FROM HorasEmpregado LEFT JOIN qryPontoRegistosDia ON (HorasEmpregado.NumeroEmpregado = qryPontoRegistosDia.NumeroEmpregado) AND (HorasEmpregado.Data = qryPontoRegistosDia.Data) " & _
                "WHERE (qryPontoRegistosDia.NumeroEmpregado Is Null) And HorasEmpregado.TipoHora=1 And (qryPontoRegistosDia.NumeroEmpregado) Is Null And HorasEmpregado.NumeroEmpregado In (" & strFiltroEmpregados & ") And HorasEmpregado.Data >= " & _
                str & Format(dtDataInicio, "yyyy-MM-dd") & str & " And HorasEmpregado.Data <= " & str & Format(dtDataFim, "yyyy-MM-dd") & str
            Else
                strSql = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data AS DataHora, HorasEmpregado.Data, Null AS Manual, 1 AS OrdemEntradaDia, -1 AS Anulado " & _
                "FROM HorasEmpregado LEFT JOIN qryPontoRegistosDia ON (HorasEmpregado.NumeroEmpregado = qryPontoRegistosDia.NumeroEmpregado) AND (HorasEmpregado.Data = qryPontoRegistosDia.Data) " & _
                "WHERE (qryPontoRegistosDia.NumeroEmpregado Is Null) And HorasEmpregado.TipoHora=1 And (qryPontoRegistosDia.NumeroEmpregado) Is Null And HorasEmpregado.NumeroEmpregado >= " & lngEmpregadoIni & " And HorasEmpregado.NumeroEmpregado <= " & lngEmpregadoFim & _
                " And HorasEmpregado.Data >= " & str & Format(dtDataInicio, "yyyy-MM-dd") & str & " And HorasEmpregado.Data <= " & str & Format(dtDataFim, "yyyy-MM-dd") & str
            End If

            i = 3

            rsEventoEmp = FastExecReader(strSql)

            i = 4
            ' The INSERT is built by appending to this prefix, so it must be reset after every
            ' row, or the next row's text would be added to the previous statement.
            strSqlInsert = "Insert Into Ponto"
            intI = 0
            While intI < rsEventoEmp.Rows.Count
                i = 5

                strCP(0, 0) = "NumeroEmpregado" : strCP(0, 1) = rsEventoEmp.Rows(intI)("NumeroEmpregado")
                strFiltroEmp = strCP(0, 0) & "," & strCP(0, 1)

                ' One second is added to the day's timestamp, so a day read as midnight becomes
                ' 00:00:01 of that day. The existence check further down looks for that exact
                ' timestamp.
                strCP(1, 0) = "DataHora" : strCP(1, 1) = "'" & Format(DateAdd(DateInterval.Second, 1, rsEventoEmp.Rows(intI)("DataHora")), "yyyy-MM-dd HH:mm:ss") & "'"
                strFiltroEmp = strFiltroEmp & ";" & strCP(1, 0) & "," & strCP(1, 1)

                strCP(2, 0) = "Data" : strCP(2, 1) = "'" & Format(rsEventoEmp.Rows(intI)("Data"), "yyyy-MM-dd") & "'"
                strFiltroEmp = strFiltroEmp & ";" & strCP(2, 0) & "," & strCP(2, 1)

                strCP(3, 0) = "OrdemEntradaDia" : strCP(3, 1) = rsEventoEmp.Rows(intI)("OrdemEntradaDia")
                strFiltroEmp = strFiltroEmp & ";" & strCP(3, 0) & "," & strCP(3, 1)

                strCP(4, 0) = "Anulado" : strCP(4, 1) = rsEventoEmp.Rows(intI)("Anulado")
                strFiltroEmp = strFiltroEmp & ";" & strCP(4, 0) & "," & strCP(4, 1)

                strCP(5, 0) = "Manual" : strCP(5, 1) = "Null"
                strFiltroEmp = strFiltroEmp & ";" & strCP(5, 0) & "," & strCP(5, 1)

                strCP(6, 0) = "Situacao" : strCP(6, 1) = 2
                strFiltroEmp = strFiltroEmp & ";" & strCP(6, 0) & "," & strCP(6, 1)

                strSqlInsert = strSqlInsert & "(" & strCP(0, 0) & "," & strCP(1, 0) & "," & strCP(2, 0) & "," & strCP(3, 0) & "," & strCP(4, 0) & "," & strCP(5, 0) & "," & strCP(6, 0) & ")"
                strSqlInsert = strSqlInsert & " Values(" & strCP(0, 1) & "," & strCP(1, 1) & "," & strCP(2, 1) & "," & strCP(3, 1) & "," & strCP(4, 1) & "," & strCP(5, 1) & "," & strCP(6, 1) & ")"

                str1 = "Select Ponto.Anulado From Ponto Where NumeroEmpregado=" & rsEventoEmp.Rows(intI)("NumeroEmpregado") & " And Data=" & str & Format(rsEventoEmp.Rows(intI)("Data"), "yyyy-MM-dd") & str
                i = 6

                ' If the day's first Ponto row found has Anulado -1, all annulled rows for that
                ' employee and day are deleted before the new row is considered. FastExecScalar's
                ' result is appended to "" so the comparison is always made on a string.
                If (FastExecScalar(str1) & "") = "-1" Then
                    strSql = "Delete From Ponto Where Ponto.Anulado<>0 And NumeroEmpregado=" & rsEventoEmp.Rows(intI)("NumeroEmpregado") & " And Data=" & str & Format(rsEventoEmp.Rows(intI)("Data"), "yyyy-MM-dd") & str
                    i = 7
                    FastExecNonQuery(strSql)
                End If
                i = 8
                str1 = "Select NumeroEmpregado From Ponto Where NumeroEmpregado=" & rsEventoEmp.Rows(intI)("NumeroEmpregado") & " And DataHora=" & "'" & Format(DateAdd(DateInterval.Second, 1, rsEventoEmp.Rows(intI)("DataHora")), "yyyy-MM-dd HH:mm:ss") & "'"
                ' Val of an empty result is 0, so the INSERT runs only when no row with this
                ' employee and exact timestamp exists.
                lngReg = Val(FastExecScalar(str1) & "")

                If lngReg = 0 Then
                    i = 9
                    lngResultado = FastExecNonQuery(strSqlInsert)
                End If
                i = 10
                ' The prefix is reset for the next row, as the statement is built by
                ' concatenation.
                strSqlInsert = "Insert Into Ponto"

                intI = intI + 1
            End While

            rsEventoEmp.Clear()
        End If
        Call sisEventosLog(lngEvento, 0, 0, 0, dtDataInicio, "Dias s/ Ponto")

        i = 11
        ' This type-2 pass runs whatever DiasPonto holds. It uses the same query and employee
        ' choice as the first pass, with TipoHora=2.
        If lngEvento <> 0 And Val(strFiltroEmpregados) <> 0 Then
            strSql = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data AS DataHora, HorasEmpregado.Data, Null AS Manual, 1 AS OrdemEntradaDia, -1 AS Anulado " & _
            "FROM HorasEmpregado LEFT JOIN qryPontoRegistosDia ON (HorasEmpregado.NumeroEmpregado = qryPontoRegistosDia.NumeroEmpregado) AND (HorasEmpregado.Data = qryPontoRegistosDia.Data) " & _
            "WHERE (qryPontoRegistosDia.NumeroEmpregado Is Null) And HorasEmpregado.TipoHora=2 And (qryPontoRegistosDia.NumeroEmpregado) Is Null And HorasEmpregado.NumeroEmpregado In (" & strFiltroEmpregados & ") And HorasEmpregado.Data >= " & _
            str & Format(dtDataInicio, "yyyy-MM-dd") & str & " And HorasEmpregado.Data <= " & str & Format(dtDataFim, "yyyy-MM-dd") & str
        Else
            strSql = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data AS DataHora, HorasEmpregado.Data, Null AS Manual, 1 AS OrdemEntradaDia, -1 AS Anulado " & _
            "FROM HorasEmpregado LEFT JOIN qryPontoRegistosDia ON (HorasEmpregado.NumeroEmpregado = qryPontoRegistosDia.NumeroEmpregado) AND (HorasEmpregado.Data = qryPontoRegistosDia.Data) " & _
            "WHERE (qryPontoRegistosDia.NumeroEmpregado Is Null) And HorasEmpregado.TipoHora=2 And (qryPontoRegistosDia.NumeroEmpregado) Is Null And HorasEmpregado.NumeroEmpregado >= " & lngEmpregadoIni & " And HorasEmpregado.NumeroEmpregado <= " & lngEmpregadoFim & _
            " And HorasEmpregado.Data >= " & str & Format(dtDataInicio, "yyyy-MM-dd") & str & " And HorasEmpregado.Data <= " & str & Format(dtDataFim, "yyyy-MM-dd") & str
        End If
        i = 12
        rsEventoEmp = FastExecReader(strSql)
        intI = 0
        While intI < rsEventoEmp.Rows.Count
            i = 13

            strCP(0, 0) = "NumeroEmpregado" : strCP(0, 1) = rsEventoEmp.Rows(intI)("NumeroEmpregado")
            strCP(1, 0) = "DataHora" : strCP(1, 1) = "'" & Format(DateAdd(DateInterval.Second, 1, rsEventoEmp.Rows(intI)("DataHora")), "yyyy-MM-dd HH:mm:ss") & "'"
            strCP(2, 0) = "Data" : strCP(2, 1) = "'" & Format(rsEventoEmp.Rows(intI)("Data"), "yyyy-MM-dd") & "'"
            strCP(3, 0) = "OrdemEntradaDia" : strCP(3, 1) = rsEventoEmp.Rows(intI)("OrdemEntradaDia")
            strCP(4, 0) = "Anulado" : strCP(4, 1) = rsEventoEmp.Rows(intI)("Anulado")
            strCP(5, 0) = "Manual" : strCP(5, 1) = "Null"
            strCP(6, 0) = "Situacao" : strCP(6, 1) = 2

            i = 14

            ' Unlike the first pass, any existing Ponto row for that employee and date blocks the
            ' insert, whatever its timestamp or Anulado value.
            If (FastExecScalar("Select NumeroEmpregado From Ponto Where NumeroEmpregado=" & rsEventoEmp.Rows(intI)("NumeroEmpregado") & " And Data=" & str & Format(rsEventoEmp.Rows(intI)("Data"), "yyyy-MM-dd") & str) & "") = "" Then
                i = 15
                ' This pass hands the name and value pairs in strCP to InserirNovoRegisto instead
                ' of building the INSERT text itself.
                lngResultado = InserirNovoRegisto("Ponto", strCP, False, False)
            End If
            intI = intI + 1
        End While

        rsEventoEmp.Clear()

        If bytScriptGen = 2 Then
            ' When the range ends before now, dtDataFim is moved to now before DiasProcessamento
            ' is called. Every date filter after this point therefore runs up to the current
            ' moment.
            If dtDataFim < Now Then
                dtDataFim = Now
                i = 16
                DiasProcessamento(dtDataInicio, dtDataFim, True, 0, "", True, True, 0, 0)
                i = 17
            End If

            ' Both bounds must be positive to filter by range. Otherwise the event's employee list
            ' is used, and without one every employee numbered 1 or higher is processed.
            If lngEmpregadoIni > 0 And lngEmpregadoFim > 0 Then
                strFiltroEmp = "Pessoal.NumeroEmpregado >= " & lngEmpregadoIni & " And Pessoal.NumeroEmpregado <= " & lngEmpregadoFim
            ElseIf lngEvento <> 0 And Val(strFiltroEmpregados) <> 0 Then
                strFiltroEmp = "Pessoal.NumeroEmpregado In (" & strFiltroEmpregados & ")"
            Else
                strFiltroEmp = " Pessoal.NumeroEmpregado >= 1"
            End If
            i = 18

            ' The employee list is read from Pessoal, and each employee is then queried
            ' separately, one query per employee.
            rsDados = FastExecReader("Select NumeroEmpregado From Pessoal Where " & strFiltroEmp)
            intI = 0
            While intI < rsDados.Rows.Count
                lngTotal = rsDados.Rows(intI)("NumeroEmpregado")
                strFiltroEmp = "DiasProcEmpregado.NumeroEmpregado = " & lngTotal
                strFiltroEmp1 = "Ponto.NumeroEmpregado = " & lngTotal

                ' If either date is Date.MinValue, the date filters are left empty and the
                ' employee's DiasProcEmpregado days are not limited by date.
                If dtDataInicio > Date.MinValue And dtDataFim > Date.MinValue Then
                    strFiltroData = "DiasProcEmpregado.Inicio >= " & str & Format(dtDataInicio, "yyyy-MM-dd") & str & " And DiasProcEmpregado.Inicio <= " & str & Format(dtDataFim, "yyyy-MM-dd") & str
                Else
                    strFiltroData = ""
                End If

                If dtDataInicio > Date.MinValue And dtDataFim > Date.MinValue Then
                    strFiltroData1 = "Ponto.Data >= " & str & Format(dtDataInicio, "yyyy-MM-dd") & str & " And Ponto.Data <= " & str & Format(dtDataFim, "yyyy-MM-dd") & str
                Else
                    strFiltroData1 = ""
                End If

                ' apenas meter que existe falta em dias onde não existem registos de ponto
                strSql = "Select DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio From DiasProcEmpregado  Where " & strFiltroEmp & _
                IIf(strFiltroEmp = "", "", " And ") & strFiltroData & IIf(strFiltroData <> "", " And ", "") & _
                " (Not DiasProcEmpregado.NumeroEmpregado In (Select Ponto.NumeroEmpregado From Ponto" & _
                " Where (Ponto.Anulado = 0 Or Ponto.Manual Is Null)" & _
                IIf(strFiltroEmp1 <> "" Or strFiltroData1 <> "", " And ", "") & strFiltroEmp1 & _
                IIf(strFiltroEmp1 <> "" And strFiltroData1 <> "", " And ", "") & strFiltroData1 & ")" & _
                " Or Not DiasProcEmpregado.Inicio In (Select Ponto.Data From Ponto" & _
                " Where (Ponto.Anulado = 0 Or Ponto.Manual Is Null)" & _
                IIf(strFiltroEmp1 <> "" Or strFiltroData1 <> "", " And ", "") & strFiltroEmp1 & _
                IIf(strFiltroEmp1 <> "" And strFiltroData1 <> "", " And ", "") & strFiltroData1 & ")) Group By DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio"
                i = 19

                ' A day is returned when the employee has no Ponto row in range with Anulado = 0
                ' or Manual null, or when the day's date is not among that employee's Ponto dates
                ' for that filter. Group By returns each day only once.
                rsEventoEmp = FastExecReader(strSql)
                intJ = 0
                While intJ < rsEventoEmp.Rows.Count
                    i = 20
                    strSqlInsert = "Insert Into Ponto"

                    strCP(0, 0) = "NumeroEmpregado" : strCP(0, 1) = rsEventoEmp.Rows(intJ)("NumeroEmpregado")
                    strCP(1, 0) = "DataHora" : strCP(1, 1) = "'" & Format(DateAdd(DateInterval.Second, 1, rsEventoEmp.Rows(intJ)("Inicio")), "yyyy-MM-dd HH:mm:ss") & "'"
                    strCP(2, 0) = "Data" : strCP(2, 1) = "'" & Format(rsEventoEmp.Rows(intJ)("Inicio"), "yyyy-MM-dd") & "'"
                    ' OrdemEntradaDia and Anulado are fixed here, matching the constants the first
                    ' two queries select. Situacao 3 marks rows made by this pass, where the first
                    ' two passes use 2.
                    strCP(3, 0) = "OrdemEntradaDia" : strCP(3, 1) = 1
                    strCP(4, 0) = "Anulado" : strCP(4, 1) = -1
                    strCP(5, 0) = "Manual" : strCP(5, 1) = "Null"
                    strCP(6, 0) = "Situacao" : strCP(6, 1) = 3

                    strSqlInsert = strSqlInsert & "(" & strCP(0, 0) & "," & strCP(1, 0) & "," & strCP(2, 0) & "," & strCP(3, 0) & "," & strCP(4, 0) & "," & strCP(5, 0) & "," & strCP(6, 0) & ")"
                    strSqlInsert = strSqlInsert & " Values(" & strCP(0, 1) & "," & strCP(1, 1) & "," & strCP(2, 1) & "," & strCP(3, 1) & "," & strCP(4, 1) & "," & strCP(5, 1) & "," & strCP(6, 1) & ")"

                    str1 = "Select NumeroEmpregado From Ponto Where NumeroEmpregado=" & rsEventoEmp.Rows(intJ)("NumeroEmpregado") & " And DataHora=" & "'" & Format(DateAdd(DateInterval.Second, 1, rsEventoEmp.Rows(intJ)("Inicio")), "yyyy-MM-dd HH:mm:ss") & "'"
                    ' As in the first pass, a row already at the same employee and exact timestamp
                    ' prevents the insert.
                    If (FastExecScalar(str1) & "") = "" Then
                        i = 21
                        lngResultado = FastExecNonQuery(strSqlInsert)
                    End If
                    ' The prefix is reset here, and again at the top of the loop, so no statement
                    ' carries over into the next one.
                    strSqlInsert = "Insert Into Ponto"

                    intJ = intJ + 1
                End While

                rsEventoEmp.Clear()

                intI = intI + 1
            End While
        End If

        Call sisEventosLog(lngEvento, 0, 0, 0, dtDataInicio, "Fim de dias s/ Ponto")

        Exit Sub

TrataErro:
        ' Error 5 is ignored without logging, and execution continues with the next statement.
        If Err.Number = 5 Then
            Resume Next
        End If

        ' When MsgOk is 0, errors are appended to ErrosWS.txt in the application directory and
        ' execution resumes, so the run is never interrupted.
        If MsgOk = 0 Then
            ' Once any INSERT prefix has been set, that text is logged even if a later SELECT
            ' failed. Before that, strSql is logged.
            If strSqlInsert <> "" Then
                str2 = DirectoriaAplicacao & "\ErrosWS.txt"

                Call GravaLinha(str2, Now & " InserirFaltasPontoWeb(" & i & ") Erro nº " & Err.Number & " " & Err.Description & " Sql:" & strSqlInsert)
            Else
                str2 = DirectoriaAplicacao & "\ErrosWS.txt"

                Call GravaLinha(str2, Now & " InserirFaltasPontoWeb(" & i & ") Erro nº " & Err.Number & " " & Err.Description & " Sql: " & strSql)
            End If

            Resume Next
        End If

        ' In every other mode the error is shown in a message box, and the procedure ends without
        ' running the remaining stages.
        MsgBox(Err.Description, MsgBoxStyle.OkOnly)
    End Sub

    ''' <summary>
    ''' Keeps only the comma-separated items that parse as Long, written without culture formatting,
    ''' so " 12, x ,7" becomes "12,7".
    ''' </summary>
    Private Function ListaNumerosEmpregados(ByVal strLista As String) As String
        ' Blank input is returned unchanged, and the callers' Val test then sees 0.
        If Trim(strLista & "") = "" Then Return strLista
        Dim lstNumeros As New List(Of String)
        Dim lngNumero As Long
        For Each strItem As String In strLista.Split(","c)
            If Long.TryParse(Trim(strItem), lngNumero) Then
                lstNumeros.Add(lngNumero.ToString(System.Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        ' When nothing parses, "0" is returned, so Val yields 0 and the employee-range branch is
        ' chosen instead of an empty In list.
        If lstNumeros.Count = 0 Then Return "0"
        Return String.Join(",", lstNumeros.ToArray())
    End Function

End Module
