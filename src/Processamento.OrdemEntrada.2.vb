' Recomputes the order in which each employee's clock records fall within each day, over a date
' range. OrdemEntrada first deletes the range's non-annulled rows that have no DataHoraHorario. It
' then reads the remaining non-annulled rows sorted by employee, date and time, and numbers each
' day's rows from 1. The employee list comes from the event when no filter is given; otherwise
' NormalizaListaEmpregados checks and rewrites the filter. Errors are logged or shown, and the
' function returns False.
Partial Module Processamento

    Public Function OrdemEntrada(ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, ByVal DataIni As Date, ByVal DataFim As Date, ByVal lngEvento As Long, ByVal strFiltroEmpregados As String) As Boolean
        Dim rstPonto As New DataTable
        Dim rstPontoUpd As New DataTable
        Dim iContRegistos As Integer, Reinicio As Integer
        Dim strSql As String, DataActual As Date, NumEmpActual As Long
        Dim Simb As String

        On Error GoTo TrataErro

        ' Dates are written into the SQL as literals, so the delimiter depends on whether
        ' BaseSqlCronos is set: a single quote if it is, # if not.
        If Principal.BaseSqlCronos <> "" Then
            Simb = "'"
        Else
            Simb = "#"
        End If

        OrdemEntrada = True

        If strFiltroEmpregados = "" Then
            strFiltroEmpregados = Funcoes.LersisEventosPessoal(lngEvento)
        ElseIf Not NormalizaListaEmpregados(strFiltroEmpregados, strFiltroEmpregados) Then
            OrdemEntrada = False
            Exit Function
        End If

        ' An unset Date equals Nothing, so both bounds must be given or nothing is deleted or
        ' renumbered, and the function still returns True.
        If Not DataIni = Nothing And Not DataFim = Nothing Then
            strSql = "Delete From Ponto Where (Ponto.Anulado = 0 And Ponto.DataHoraHorario Is Null)  And Ponto.NumeroEmpregado In (" & strFiltroEmpregados & ") And Ponto.Data >= " & Simb & Format(DataIni, "yyyy-MM-dd") & Simb & " And Ponto.Data <= " & Simb & Format(DataFim, "yyyy-MM-dd") & Simb
            LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strSql)
            ' The employee list is used for selection only with a nonzero event and a list whose
            ' leading number is nonzero; otherwise the EmpregadoIni..EmpregadoFim range is used,
            ' although the delete above always used the list.
            If (lngEvento <> 0) And (Val(strFiltroEmpregados) <> 0) Then
                strSql = "SELECT * FROM Ponto WHERE Ponto.Anulado=0 And Ponto.NumeroEmpregado In (" & strFiltroEmpregados & ")" & " And Ponto.Data >= " & Simb & Format(DataIni, "yyyy-MM-dd") & Simb & " And Ponto.Data <= " & Simb & Format(DataFim, "yyyy-MM-dd") & Simb & " ORDER BY Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHora"
            Else
                strSql = "SELECT * FROM Ponto WHERE Ponto.Anulado=0 And Ponto.NumeroEmpregado >= " & Str(EmpregadoIni) & " And Ponto.NumeroEmpregado <= " & Str(EmpregadoFim) & " And Ponto.Data >= " & Simb & Format(DataIni, "yyyy-MM-dd") & Simb & " And Ponto.Data <= " & Simb & Format(DataFim, "yyyy-MM-dd") & Simb & " ORDER BY Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHora"
            End If
            rstPonto = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)
            Reinicio = 1
            iContRegistos = 0
            Do While iContRegistos < rstPonto.Rows.Count
                ' The counter restarts whenever the employee or date changes. Example: employee 5
                ' on day D at 08:00, 12:00 and 13:00 gets 1, 2, 3, and the first record on D+1
                ' gets 1 again.
                If (DataActual <> rstPonto.Rows(iContRegistos)("Data")) Or (NumEmpActual <> rstPonto.Rows(iContRegistos)("NumeroEmpregado")) Then
                    Reinicio = 1
                End If
                ' A row is written only when its stored order differs, matched by employee and
                ' exact DataHora.
                If rstPonto.Rows(iContRegistos)("OrdemEntradaDia") <> Reinicio Then
                    strSql = "Update Ponto" & " Set OrdemEntradaDia=" & Reinicio & " WHERE Ponto.NumeroEmpregado = " & rstPonto.Rows(iContRegistos)("NumeroEmpregado") & " And Ponto.DataHora = " & Simb & Format(rstPonto.Rows(iContRegistos)("Datahora"), "yyyy-MM-dd HH:mm:ss") & Simb
                    rstPontoUpd = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)
                End If
                NumEmpActual = rstPonto.Rows(iContRegistos)("NumeroEmpregado")
                DataActual = rstPonto.Rows(iContRegistos)("Data")
                Reinicio = Reinicio + 1
                iContRegistos = iContRegistos + 1
            Loop
            rstPonto.Clear()
        End If

        Exit Function

TrataErro:
        If Principal.MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " OrdemEntrada() " & Err.Description)
        Else
            MsgBox("Erro imprevisto: " & Err.Description, vbCritical, "Erro")
        End If
        ' Execution stops after the error, and the function returns False.
        OrdemEntrada = False
        Exit Function

    End Function

    ''' <summary>
    ''' Each comma-separated part must parse as a signed Long in invariant culture, or the result is
    ''' False. For example, "1, 02 ,-3" becomes "1,2,-3", and an empty part fails.
    ''' </summary>
    Private Function NormalizaListaEmpregados(ByVal strLista As String, ByRef strNormalizada As String) As Boolean
        Dim valores As New System.Collections.Generic.List(Of String)
        For Each parte As String In strLista.Split(","c)
            Dim valor As Long
            If Not Long.TryParse(parte.Trim(), System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture, valor) Then
                Return False
            End If
            valores.Add(valor.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        strNormalizada = String.Join(",", valores.ToArray())
        Return True
    End Function

End Module
