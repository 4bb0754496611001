' Rounds the overtime durations stored in HorasEmpregado, either in bulk for an employee range or
' event over a date span, or for one employee, day and hour type. Both rounding functions select
' rows joined to their EspecialidadesEscaloes entry through CodigoExtra and compute a rounded
' duration with Arredonda. They then delete rows that round to zero and update rows whose value
' changed. Date literals are wrapped with a delimiter chosen from BaseSqlCronos, and errors are
' either skipped row by row or reported through MsgOk. ListaTiposHoraNumerica normalises the
' hour-type list before the bulk query uses it.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports WelnoLia.LordaVex.DAL.OLEDB
Imports WelnoLia.LordaVex.FuncoesWeb
Partial Module Processamento
    ''' <summary>
    ''' Returns True once every matching row has been processed; when any error other than the two
    ''' skipped numbers reaches TrataErro, the result is left at its default False.
    ''' </summary>
    Public Function arredondarextras2(ByVal strTipoHora As String, _
                         ByVal lngNumeroEmpregadoIni As Long, _
                         ByVal lngNumeroEmpregadoFim As Long, _
                         ByVal VarDataIni As Date, _
                         ByVal VarDataFim As Date, _
                         ByVal varArredondarExtrasPara As Date, _
                         ByVal varArredondarExtrasDepoisDe As Date, _
                         ByVal blnArredondamentoParcial As Boolean, _
                         ByVal blnConfirmadas As Boolean, _
                         ByVal lngEvento As Long) As Boolean

        Dim RsHrEmp2 As New DataTable
        Dim MsgResp As MsgBoxResult
        Dim tmpHoras As Date
        Dim RsHrEmp As New DataTable
        Dim i As Integer
        Dim SSQLJust As String
        Dim marca As String

        On Error GoTo TrataErro
        ' Unless confirmed rows are wanted, only rows without an extra justification are rounded;
        ' the fragment carries its own trailing And so it can be prefixed directly to the
        ' remaining conditions.
        If blnConfirmadas = True Then
            SSQLJust = ""
        Else
            SSQLJust = "HorasEmpregado.JustificacaoExtra Is Null And"
        End If

        ' A non-empty BaseSqlCronos selects quoted date literals, otherwise the Access-style #
        ' delimiter is used; the same marca wraps every date in the select and in the later delete
        ' and update.
        If BaseSqlCronos <> "" Then ''selecionar marca
            marca = "'"
        Else
            marca = "#"
        End If

        ' Rebuilds the comma-separated list from parsed integers before it goes into the IN
        ' clause, so a part that is not a whole number raises an error and sends control to
        ' TrataErro before any row is touched.
        strTipoHora = ListaTiposHoraNumerica(strTipoHora)

        Dim strsql As String
        ' A non-zero event takes the employees from sisEventosPessoal for that event and ignores
        ' the number range; zero uses the inclusive range lngNumeroEmpregadoIni to
        ' lngNumeroEmpregadoFim. Both dates are inclusive in either case.
        If lngEvento <> 0 Then
            strsql = "SELECT HorasEmpregado.*, EspecialidadesEscaloes.ArredondarPara, " & _
                     "EspecialidadesEscaloes.ArredondarDepoisDe, EspecialidadesEscaloes.ArredondarDiaPara, " & _
                     "EspecialidadesEscaloes.ArredondarDiaDepoisDe " & _
                     "FROM HorasEmpregado INNER JOIN EspecialidadesEscaloes " & _
                     "ON HorasEmpregado.CodigoExtra = EspecialidadesEscaloes.Escalao " & _
                     "WHERE " & SSQLJust & _
                     " HorasEmpregado.NumeroEmpregado In (Select sisEventosPessoal.NumeroEmpregado From sisEventosPessoal Where sisEventosPessoal.Evento = " & lngEvento & ")" & _
                     " And HorasEmpregado.Data>=" & marca & Format(VarDataIni, "yyyy-MM-dd") & marca & _
                     " And HorasEmpregado.Data<=" & marca & Format(VarDataFim, "yyyy-MM-dd") & marca & _
                     " And TipoHora In (" & strTipoHora & ")"
        Else
            strsql = "SELECT HorasEmpregado.*, EspecialidadesEscaloes.ArredondarPara, " & _
                     "EspecialidadesEscaloes.ArredondarDepoisDe, EspecialidadesEscaloes.ArredondarDiaPara, " & _
                     "EspecialidadesEscaloes.ArredondarDiaDepoisDe " & _
                     "FROM HorasEmpregado INNER JOIN EspecialidadesEscaloes " & _
                     "ON HorasEmpregado.CodigoExtra = EspecialidadesEscaloes.Escalao " & _
                     "WHERE " & SSQLJust & _
                     " NumeroEmpregado >= " & lngNumeroEmpregadoIni & _
                     " And NumeroEmpregado <= " & lngNumeroEmpregadoFim & _
                     " And HorasEmpregado.Data>=" & marca & Format(VarDataIni, "yyyy-MM-dd") & marca & _
                     " And HorasEmpregado.Data<=" & marca & Format(VarDataFim, "yyyy-MM-dd") & marca & _
                     " And TipoHora In (" & strTipoHora & ")"
        End If

        RsHrEmp = LigacaoFastOLEDB.FastExecReader(strsql)
        i = 0


        While i < RsHrEmp.Rows.Count
            tmpHoras = RsHrEmp.Rows(i).Item("Horas")

            ' The escalao's rounding values are used only when both are present, otherwise the
            ' caller's defaults apply. Horas holds a time of day passed as HH:mm, so a stored
            ' 02:37 goes in as "02:37".
            If Not IsDBNull(RsHrEmp.Rows(i).Item("ArredondarPara")) And Not IsDBNull(RsHrEmp.Rows(i).Item("ArredondarDepoisDe")) Then
                tmpHoras = Arredonda(Format(RsHrEmp.Rows(i).Item("Horas"), "HH:mm"), Format(RsHrEmp.Rows(i).Item("ArredondarPara"), "HH:mm"), Format(RsHrEmp.Rows(i).Item("ArredondarDepoisDe"), "HH:mm"))
            Else
                tmpHoras = Arredonda(Format(RsHrEmp.Rows(i).Item("Horas"), "HH:mm"), varArredondarExtrasPara, varArredondarExtrasDepoisDe)
            End If
            ' When both day-level values are present they replace the previous result entirely,
            ' because this call also starts from the stored Horas and not from tmpHoras.
            If Not IsDBNull(RsHrEmp.Rows(i).Item("ArredondarDiaPara")) And Not IsDBNull(RsHrEmp.Rows(i).Item("ArredondarDiaDepoisDe")) Then
                tmpHoras = Arredonda(Format(RsHrEmp.Rows(i).Item("Horas"), "HH:mm"), Format(RsHrEmp.Rows(i).Item("ArredondarDiaPara"), "HH:mm"), Format(RsHrEmp.Rows(i).Item("ArredondarDiaDepoisDe"), "HH:mm"))
            End If

            ' A result of midnight means a zero duration, so the row is deleted. It is matched by
            ' employee, DataInicio to the second and TipoHora, so every row sharing those three
            ' values is deleted with it.
            If tmpHoras = #12:00:00 AM# Then
                RsHrEmp2 = LigacaoFastOLEDB.FastExecReader("Delete From HorasEmpregado Where NumeroEmpregado = " & RsHrEmp.Rows(i).Item("NumeroEmpregado") & " And HorasEmpregado.DataInicio = " & marca & Format(RsHrEmp.Rows(i).Item("DataInicio"), "yyyy-MM-dd HH:mm:ss") & marca & " And TipoHora = " & RsHrEmp.Rows(i).Item("TipoHora"))
            ElseIf (tmpHoras > #12:00:00 AM#) And RsHrEmp.Rows(i).Item("Horas") <> tmpHoras Then
                RsHrEmp2 = LigacaoFastOLEDB.FastExecReader("Update HorasEmpregado Set Horas=" & marca & "1899-12-30 " & Format(tmpHoras, "HH:mm") & marca & " Where NumeroEmpregado = " & RsHrEmp.Rows(i).Item("NumeroEmpregado") & " And HorasEmpregado.DataInicio = " & marca & Format(RsHrEmp.Rows(i).Item("DataInicio"), "yyyy-MM-dd HH:mm:ss") & marca & " And TipoHora = " & RsHrEmp.Rows(i).Item("TipoHora"))
            End If
            i = i + 1
        End While
        RsHrEmp.Clear()

        arredondarextras2 = True
        Exit Function
TrataErro:

        ' These two error numbers resume at the statement after the failing one, so the loop
        ' carries on with the remaining rows; any other error ends the function after it is logged
        ' or shown.
        If Err.Number = 3022 Or Err.Number = 3146 Then
            Resume Next
        End If
        RsHrEmp.Clear()
        ' With MsgOk set to TextToLog the error is appended to ErrosWS.txt in the application
        ' directory instead of being shown in a dialog.
        If MsgOk = EnumMsgOk.TextToLog Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " ArredondaExtras2() " & Err.Description)
        Else
            MsgBox("Erro imprevisto: " & Err.Description, vbCritical, "Erro")
        End If
    End Function

    ''' <summary>
    ''' Applies the same rounding as arredondarextras2 but is limited to one employee, one day and a
    ''' single numeric hour type, so no list parsing is done. Returns True on completion and False
    ''' when an unskipped error occurs.
    ''' </summary>
    Function ArredondaHorasEmpregado( _
                            ByVal IntNumeroEmpregado As Long, _
                            ByVal varData As Date, _
                            ByVal varTipoHora As Integer, _
                            ByVal ArredondarPara As Date, _
                            ByVal ArredondarDepoisDe As Date, _
                            ByVal blnArredondamentoParcial As Boolean, _
                            ByVal blnConfirmadas As Boolean) As Boolean

        Dim RsHrEmp2 As New DataTable
        Dim MsgResp As MsgBoxResult
        Dim tmpHoras As Date
        Dim RsHrEmp As New DataTable
        Dim i As Integer
        Dim SSQLJust As String
        Dim marca As String

        On Error GoTo TrataErro
        If BaseSqlCronos <> "" Then ''selecionar marca
            marca = "'"
        Else
            marca = "#"
        End If

        If blnConfirmadas = True Then
            SSQLJust = ""
        Else
            SSQLJust = "HorasEmpregado.JustificacaoExtra Is Null And"
        End If

        Dim strsql As String
        strsql = "SELECT HorasEmpregado.*, EspecialidadesEscaloes.ArredondarPara, " & _
                 "EspecialidadesEscaloes.ArredondarDepoisDe, EspecialidadesEscaloes.ArredondarDiaPara, " & _
                 "EspecialidadesEscaloes.ArredondarDiaDepoisDe " & _
                 "FROM HorasEmpregado INNER JOIN EspecialidadesEscaloes " & _
                 "ON HorasEmpregado.CodigoExtra = EspecialidadesEscaloes.Escalao " & _
                 "WHERE " & SSQLJust & _
                 " NumeroEmpregado = " & IntNumeroEmpregado & _
                 " And HorasEmpregado.Data = " & marca & Format(varData, "yyyy-MM-dd") & marca & _
                 " And TipoHora = " & varTipoHora

        RsHrEmp = LigacaoFastOLEDB.FastExecReader(strsql)

        i = 0
        While i < RsHrEmp.Rows.Count
            tmpHoras = RsHrEmp.Rows(i).Item("Horas")

            ' The caller's ArredondarPara and ArredondarDepoisDe are the fallback whenever the
            ' escalao lacks either value.
            If Not IsDBNull(RsHrEmp.Rows(i).Item("ArredondarPara")) And Not IsDBNull(RsHrEmp.Rows(i).Item("ArredondarDepoisDe")) Then
                tmpHoras = Arredonda(Format(RsHrEmp.Rows(i).Item("Horas"), "HH:mm"), Format(RsHrEmp.Rows(i).Item("ArredondarPara"), "HH:mm"), Format(RsHrEmp.Rows(i).Item("ArredondarDepoisDe"), "HH:mm"))
            Else
                tmpHoras = Arredonda(Format(RsHrEmp.Rows(i).Item("Horas"), "HH:mm"), ArredondarPara, ArredondarDepoisDe)
            End If

            ' As in the bulk version, day-level values override the result above when both are
            ' set, again starting from the stored Horas.
            If Not IsDBNull(RsHrEmp.Rows(i).Item("ArredondarDiaPara")) And Not IsDBNull(RsHrEmp.Rows(i).Item("ArredondarDiaDepoisDe")) Then
                tmpHoras = Arredonda(Format(RsHrEmp.Rows(i).Item("Horas"), "HH:mm"), Format(RsHrEmp.Rows(i).Item("ArredondarDiaPara"), "HH:mm"), Format(RsHrEmp.Rows(i).Item("ArredondarDiaDepoisDe"), "HH:mm"))
            End If

            If tmpHoras = #12:00:00 AM# Then
                RsHrEmp2 = LigacaoFastOLEDB.FastExecReader("Delete From HorasEmpregado Where NumeroEmpregado = " & RsHrEmp.Rows(i).Item("NumeroEmpregado") & " And HorasEmpregado.DataInicio = " & marca & Format(RsHrEmp.Rows(i).Item("DataInicio"), "yyyy-MM-dd HH:mm:ss") & marca & " And TipoHora = " & RsHrEmp.Rows(i).Item("TipoHora"))
            ElseIf (tmpHoras > #12:00:00 AM#) And RsHrEmp.Rows(i).Item("Horas") <> tmpHoras Then
                RsHrEmp2 = LigacaoFastOLEDB.FastExecReader("Update HorasEmpregado Set Horas=" & marca & "1899-12-30 " & Format(tmpHoras, "HH:mm") & marca & " Where NumeroEmpregado = " & RsHrEmp.Rows(i).Item("NumeroEmpregado") & " And HorasEmpregado.DataInicio = " & marca & Format(RsHrEmp.Rows(i).Item("DataInicio"), "yyyy-MM-dd HH:mm:ss") & marca & " And TipoHora = " & RsHrEmp.Rows(i).Item("TipoHora"))
            End If

            i = i + 1
        End While
        RsHrEmp.Clear()

        ArredondaHorasEmpregado = True
        Exit Function
TrataErro:

        ' Skipped errors resume the loop; for the others, this handler reports without clearing
        ' RsHrEmp first.
        If Err.Number = 3022 Or Err.Number = 3146 Then
            Resume Next
        End If
        If MsgOk = EnumMsgOk.TextToLog Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " ArredondaHorasEmpregado() " & Err.Description)
        Else
            MsgBox("Erro imprevisto: " & Err.Description, vbCritical, "Erro")
        End If

    End Function

    ''' <summary>
    ''' Splits on commas, trims each part, parses it as an invariant-culture integer and joins the
    ''' parts back without spaces, so " 1, 02 ,3" becomes "1,2,3". An empty part, such as one left
    ''' by a trailing comma, or a non-numeric part throws, and a Nothing input fails on Split.
    ''' </summary>
    Private Function ListaTiposHoraNumerica(ByVal strTipoHora As String) As String
        Dim partes() As String = strTipoHora.Split(","c)
        For j As Integer = 0 To partes.Length - 1
            partes(j) = Long.Parse(partes(j).Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
        Next
        Return String.Join(",", partes)
    End Function

End Module
