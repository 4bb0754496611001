' Removes redundant rows from the HorarioEmpregado history from a given date onward, either for
' one employee or, when the number is 0, for every employee. Rows are read in order of employee
' and effective date. The code then walks through them, remembering the last Horario and Turno it
' saw. A row that repeats the previous value, or that has neither value, is deleted unless
' RegistadoPor is filled. The function returns True when the loop finishes; on error it logs or
' shows the message and returns False.
Partial Module Processamento

    Public Function HorarioEmpregadoEliminarDuplicados(ByVal lngNumeroEmpregado As Long, ByVal dtDataIni As Date) As Boolean

        Dim TabelaHistorico As New DataTable
        On Error GoTo Erro_HorarioEmpregadoEliminarDuplicados
        Dim sSql As String
        Dim sSqlII As String
        Dim iIndex As Integer
        Dim iHorarioAnterior As Integer
        Dim iRotaçãoAnterior As Integer

        ' A number of 0 means all employees, so only the date filter is applied.
        If lngNumeroEmpregado = 0 Then
            sSqlII = "HorarioEmpregado.DataVigor >= '" & Format(dtDataIni, "yyyy-MM-dd") & "'"
        Else
            sSqlII = "HorarioEmpregado.NumeroEmpregado = " & Str$(lngNumeroEmpregado) & " And HorarioEmpregado.DataVigor >= '" & Format(dtDataIni, "yyyy-MM-dd") & "'"
        End If

        sSql = "SELECT * FROM HorarioEmpregado WHERE " & sSqlII & " ORDER BY HorarioEmpregado.NumeroEmpregado, HorarioEmpregado.DataVigor"
        TabelaHistorico = WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(sSql)

        ' The sort order matters because repeats are only found between consecutive rows of the
        ' same employee. For example, Horario values 5, 5, 7 delete the second row and keep the 7.
        For iIndex = 0 To TabelaHistorico.Rows.Count - 1
            ' The parameter is reused as the current employee. A new employee resets both
            ' trackers.
            If lngNumeroEmpregado <> TabelaHistorico.Rows(iIndex).Item("NumeroEmpregado") Then
                iHorarioAnterior = 0
                iRotaçãoAnterior = 0
            End If
            lngNumeroEmpregado = TabelaHistorico.Rows(iIndex).Item("NumeroEmpregado")
            ' A row with neither Horario nor Turno holds no schedule. A registered row is kept but
            ' resets the trackers, so the next row is never seen as a repeat.
            If IsDBNull(TabelaHistorico.Rows(iIndex).Item("Horario")) And IsDBNull(TabelaHistorico.Rows(iIndex).Item("Turno")) Then
                ' The delete matches on employee and the exact DataVigor timestamp.
                If IsDBNull(TabelaHistorico.Rows(iIndex).Item("RegistadoPor")) Then WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Delete From HorarioEmpregado Where NumeroEmpregado=" & CStr(lngNumeroEmpregado) & " And HorarioEmpregado.DataVigor='" & Format(TabelaHistorico.Rows(iIndex).Item("DataVigor"), "yyyy-MM-dd HH:mm:ss") & "'")
                If Not IsDBNull(TabelaHistorico.Rows(iIndex).Item("RegistadoPor")) Then iHorarioAnterior = 0 : iRotaçãoAnterior = 0
            Else
                If Not IsDBNull(TabelaHistorico.Rows(iIndex).Item("Horario")) Then
                    ' A repeating row with RegistadoPor filled is kept and leaves the trackers
                    ' unchanged.
                    If iHorarioAnterior = TabelaHistorico.Rows(iIndex).Item("Horario") Then
                        If IsDBNull(TabelaHistorico.Rows(iIndex).Item("RegistadoPor")) Then WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Delete From HorarioEmpregado Where NumeroEmpregado=" & CStr(lngNumeroEmpregado) & " And HorarioEmpregado.DataVigor='" & Format(TabelaHistorico.Rows(iIndex).Item("DataVigor"), "yyyy-MM-dd HH:mm:ss") & "'")
                    Else
                        ' Clearing the Turno tracker means a later Turno equal to one seen before
                        ' this Horario is kept.
                        iHorarioAnterior = TabelaHistorico.Rows(iIndex).Item("Horario")
                        iRotaçãoAnterior = 0
                    End If
                Else
                    If Not IsDBNull(TabelaHistorico.Rows(iIndex).Item("Turno")) Then
                        If iRotaçãoAnterior = TabelaHistorico.Rows(iIndex).Item("Turno") Then
                            If IsDBNull(TabelaHistorico.Rows(iIndex).Item("RegistadoPor")) Then WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Delete From HorarioEmpregado Where NumeroEmpregado=" & CStr(lngNumeroEmpregado) & " And HorarioEmpregado.DataVigor='" & Format(TabelaHistorico.Rows(iIndex).Item("DataVigor"), "yyyy-MM-dd HH:mm:ss") & "'")
                        Else
                            iRotaçãoAnterior = TabelaHistorico.Rows(iIndex).Item("Turno")
                            iHorarioAnterior = 0
                        End If
                    End If
                End If
            End If
        Next iIndex

        TabelaHistorico.Clear()
        HorarioEmpregadoEliminarDuplicados = True
        Exit Function

Erro_HorarioEmpregadoEliminarDuplicados:
        ' When MsgOk is 0, the error is appended to ErrosWS.txt in the application directory
        ' instead of being shown in a message box.
        If MsgOk = 0 Then
            WelnoLia.LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " HorarioEmpregadoEliminarDuplicados() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

    End Function

End Module
