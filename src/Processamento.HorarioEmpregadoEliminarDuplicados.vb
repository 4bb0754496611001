' Removes redundant rows from HorarioEmpregado dated on or after a start date, for one employee
' or, when the number is zero, for all employees. Rows come back ordered by employee and date, so
' each row is compared with the last schedule (Horario) or shift (Turno) seen for the same
' employee. A row is deleted when it sets neither value or repeats the value already in force, but
' only if RegistadoPor is null. Deletes run one at a time while the loaded table is walked.
Imports System.Math

Imports WelnoLia.FuncoesDeclaracoes
Imports WelnoLia.LordaVex.BaseDados

Imports WelnoLia.Acessos
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.FuncoesGlobais
Imports WelnoLia.Enumerados

Partial Module Processamento

#Region "INTERVENCAO MANUAL"

    ''' <summary>
    ''' Returns True after a full pass; on error it reports and falls through with the Boolean
    ''' default False, and deletions already made stay.
    ''' </summary>
    Public Function HorarioEmpregadoEliminarDuplicados(ByVal lngNumeroEmpregado As Long, ByVal dtDataIni As DateTime) As Boolean
        Dim _dtsHorarios As New DataTable

        Dim _iHorario As Integer
        Dim _iTurno As Integer

        Dim i As Integer
        Dim strSql As String
        Dim strAux As String
        Dim NovoNumeroEmpregado As Boolean

        On Error GoTo ErrorHandler

        If lngNumeroEmpregado = 0 Then
            strAux = "HorarioEmpregado.DataVigor >= '" & Format(dtDataIni, "yyyy-MM-dd") & "'"
        Else
            strAux = "HorarioEmpregado.NumeroEmpregado = " & Str(lngNumeroEmpregado) & " And HorarioEmpregado.DataVigor >= '" & Format(dtDataIni, "yyyy-MM-dd") & "'"
        End If

        strSql = "SELECT * FROM HorarioEmpregado " _
                 & "WHERE " & strAux & " " _
                 & "ORDER BY HorarioEmpregado.NumeroEmpregado, HorarioEmpregado.DataVigor"

        ' Ordering by employee then DataVigor puts consecutive entries for an employee next to
        ' each other, which the single-pass repeat check needs.
        _dtsHorarios = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)

        For i = 0 To _dtsHorarios.Rows.Count - 1
            ' The parameter is reused as the last seen employee, so both trackers reset at each
            ' change of employee.
            NovoNumeroEmpregado = lngNumeroEmpregado <> _dtsHorarios.Rows(i)("NumeroEmpregado")
            If NovoNumeroEmpregado Then
                _iHorario = 0
                _iTurno = 0
            End If
            lngNumeroEmpregado = _dtsHorarios.Rows(i)("NumeroEmpregado")
            If IsDBNull(_dtsHorarios.Rows(i)("Horario")) And IsDBNull(_dtsHorarios.Rows(i)("Turno")) Then
                If IsDBNull(_dtsHorarios.Rows(i)("RegistadoPor")) Then
                    ' Deletes match on employee and exact DataVigor only, so every row sharing
                    ' that timestamp goes.
                    DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Delete From HorarioEmpregado Where NumeroEmpregado=" & lngNumeroEmpregado & " And HorarioEmpregado.DataVigor='" & Format(_dtsHorarios.Rows(i)("DataVigor"), "yyyy-MM-dd HH:mm:ss") & "'")
                Else
                    ' A registered row with neither value stays, so the next row is a change.
                    _iHorario = 0
                    _iTurno = 0
                End If
            Else
                If Not IsDBNull(_dtsHorarios.Rows(i)("Horario")) Then
                    ' Example: Horario 5, 5, 7 deletes the second 5 if unregistered, then 7
                    ' becomes the value in force.
                    If _iHorario = _dtsHorarios.Rows(i)("Horario") Then
                        If IsDBNull(_dtsHorarios.Rows(i)("RegistadoPor")) Then
                            DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Delete From HorarioEmpregado Where NumeroEmpregado=" & lngNumeroEmpregado & " And HorarioEmpregado.DataVigor='" & Format(_dtsHorarios.Rows(i)("DataVigor"), "yyyy-MM-dd HH:mm:ss") & "'")
                        End If
                    Else
                        ' Clearing the shift tracker means a later shift equal to an earlier one
                        ' is not taken as a repeat.
                        _iHorario = _dtsHorarios.Rows(i)("Horario")
                        _iTurno = 0
                    End If
                Else
                    If Not IsDBNull(_dtsHorarios.Rows(i)("Turno")) Then
                        If _iTurno = _dtsHorarios.Rows(i)("Turno") Then
                            If IsDBNull(_dtsHorarios.Rows(i)("RegistadoPor")) Then
                                DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Delete From HorarioEmpregado Where NumeroEmpregado=" & lngNumeroEmpregado & " And HorarioEmpregado.DataVigor='" & Format(_dtsHorarios.Rows(i)("DataVigor"), "yyyy-MM-dd HH:mm:ss") & "'")
                            End If
                        Else
                            _iTurno = _dtsHorarios.Rows(i)("Turno")
                            _iHorario = 0
                        End If
                    End If
                End If
            End If
        Next
        _dtsHorarios.Clear()
        Return True

ErrorHandler:
        ' With MsgOk zero, errors are appended to ErrosWS.txt with a timestamp instead of shown.
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now() & " HorarioEmpregadoEliminarDuplicados() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Function
#End Region

End Module
