' Renumbers each employee's punch records in the Ponto table so that OrdemEntradaDia holds the
' row's 1-based position within that employee's day, in DataHora order. Within the date range it
' first deletes rows that are not annulled and have no DataHoraHorario. It then reads the
' remaining non-annulled rows, selected either by an employee list or by an employee number range,
' and writes the new position only where the stored one differs. Any error returns False and is
' either logged to a file or shown in a message box.
Partial Module Processamento

    Function OrdemEntrada(ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, ByVal DataIni As Date, ByVal DataFim As Date, ByVal lngEvento As Long, ByVal strFiltroEmpregados As String) As Boolean

        Dim rsMarcacoes As New DataTable
        Dim dtMsgs As New DataTable
        Dim iContador As Integer
        Dim lngNumEmpregado As Long
        Dim i As Integer
        Dim dataAux As Date
        Dim dataBase As String
        Dim ComandoSql As String

        On Error GoTo TrataErro

        ' The date literal delimiter is an apostrophe when a SQL database name is configured, and
        ' a hash otherwise.
        If Principal.BaseSqlCronos <> "" Then
            dataBase = "'"
        Else
            dataBase = "#"
        End If


        OrdemEntrada = True

        ' An empty filter falls back to the employees linked to the event.
        If strFiltroEmpregados = "" Then
            strFiltroEmpregados = Funcoes.LersisEventosPessoal(lngEvento)
        End If

        ' Nothing is processed unless both dates are set. In that case the function still returns
        ' True.
        If Not DataIni = #12:00:00 AM# And Not DataFim = #12:00:00 AM# Then

            strFiltroEmpregados = ListaNumerosEmpregado(strFiltroEmpregados)

            ' The delete runs before reading, so removed rows never take a position in the
            ' numbering.
            ComandoSql = "Delete From Ponto Where (Ponto.Anulado = 0 And " & _
                               "Ponto.DataHoraHorario Is Null)  And " & _
                               "Ponto.NumeroEmpregado In (" & strFiltroEmpregados & ") And " & _
                               "Ponto.Data >= " & dataBase & Format(DataIni, "yyyy-MM-dd") & dataBase & " And " & _
                               "Ponto.Data <= " & dataBase & Format(DataFim, "yyyy-MM-dd") & dataBase

            LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(ComandoSql)

            ' Val reads only the leading number of the list. With no event, or a list that starts
            ' with zero or is empty, the EmpregadoIni to EmpregadoFim range is used instead.
            If Not lngEvento = 0 And Not Val(strFiltroEmpregados) = 0 Then
                ComandoSql = "SELECT * FROM Ponto WHERE Ponto.Anulado=0 And " & _
                        "Ponto.NumeroEmpregado In (" & strFiltroEmpregados & ") And " & _
                        "Ponto.Data >= " & dataBase & Format(DataIni, "yyyy-MM-dd") & dataBase & " And " & _
                        "Ponto.Data <= " & dataBase & Format(DataFim, "yyyy-MM-dd") & dataBase & " " & _
                        "ORDER BY Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHora"
            Else
                ComandoSql = "SELECT * FROM Ponto WHERE Ponto.Anulado=0 And " & _
                        "Ponto.NumeroEmpregado >= " & Str(EmpregadoIni) & " And Ponto.NumeroEmpregado <= " & Str(EmpregadoFim) & " And " & _
                        "Ponto.Data >= " & dataBase & Format(DataIni, "yyyy-MM-dd") & dataBase & " And " & _
                        "Ponto.Data <= " & dataBase & Format(DataFim, "yyyy-MM-dd") & dataBase & " " & _
                        "ORDER BY Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHora"
            End If

            rsMarcacoes = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(ComandoSql)

            i = 1

            ' The counting relies on the ORDER BY. For example, employee 5 with punches at 08:00
            ' and 12:00 on one day and 09:00 the next day gets 1, 2, 1.
            For iContador = 0 To rsMarcacoes.Rows.Count - 1

                If dataAux <> rsMarcacoes.Rows.Item(iContador).Item("Data") Or lngNumEmpregado <> rsMarcacoes.Rows.Item(iContador).Item("NumeroEmpregado") Then
                    i = 1
                End If

                ' Rows already holding the right position are skipped, so no update is issued for
                ' them.
                If rsMarcacoes.Rows.Item(iContador).Item("OrdemEntradaDia") <> i Then

                    ' The row is matched by employee and DataHora to the second.
                    ComandoSql = "Update Ponto Set " & _
                                    "OrdemEntradaDia" & "=" & i & _
                                    " WHERE Ponto.NumeroEmpregado = " & _
                                    rsMarcacoes.Rows.Item(iContador).Item("NumeroEmpregado") & _
                                    " And Ponto.DataHora = " & dataBase & Format(rsMarcacoes.Rows.Item(iContador).Item("Datahora"), "yyyy-MM-dd HH:mm:ss") & dataBase

                    dtMsgs = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(ComandoSql)

                End If


                ' These values are kept for the comparison on the next row.
                lngNumEmpregado = rsMarcacoes.Rows.Item(iContador).Item("NumeroEmpregado")
                dataAux = rsMarcacoes.Rows.Item(iContador).Item("Data")
                i = i + 1
            Next

            rsMarcacoes.Clear()

        End If

        Exit Function

TrataErro:
        OrdemEntrada = False
        ' When MsgOk is zero, the error is appended with a timestamp to ErrosWS.txt in the
        ' application directory.
        If Principal.MsgOk = 0 Then

            LordaVex.FuncoesWeb.GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " OrdemEntrada() " & Err.Description)

        Else
            MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If

    End Function

End Module
