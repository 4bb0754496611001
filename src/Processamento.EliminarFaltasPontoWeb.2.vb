' These routines clean up and adjust attendance data for a range of employees and dates. Each one
' builds SQL text and runs it through LigacaoFastOLEDB. One routine removes annulled punches from
' days that qualify. Another moves or removes subshift hour records that start before the
' employee's subshift start time. A third runs the late-arrival calculation in two ordered passes
' and then FaltaFimDia. Date literals are wrapped in '#' or a single quote depending on Principal
' settings, and each public routine sends errors to ErrosWS.txt or to a message box depending on
' Principal.MsgOk.
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.OLEDB


Partial Module Processamento
    ''' <summary>
    ''' Works per employee and day. It reads one aggregated row per group, then issues a separate
    ''' DELETE for each day that meets the rule below.
    ''' </summary>
    Public Sub EliminarFaltasPontoWeb(ByVal lngEmpregadoIni As Long, ByVal lngEmpregadoFim As Long, ByVal dtDataInicio As Date, ByVal dtDataFim As Date, ByVal strFiltroEmpregados As String, ByVal lngEvento As Long)

        'Verifica Se existe Batidas sobre a Falta

        Dim rsFaltas As New DataTable

        ' There is no Resume here, so the first failure logs and ends the sub: the remaining days
        ' are skipped and rsFaltas is not cleared.
        On Error GoTo TrataErro

        Dim Registos As Integer
        Dim strCondicao As String
        Dim strDelimitador As String
        Dim strSQL As String
        Dim strListaEmpregados As String = ""


        ' Dates are inserted as yyyy-MM-dd between '#' when BaseAccessCronos is set, and between
        ' single quotes otherwise.
        strDelimitador = IIf(Principal.BaseAccessCronos <> "", "#", "'")

        ' Val reads only the leading number, so a filter like "12,15" gives 12 and the list is
        ' parsed, while a filter starting with a non-digit gives 0 and the range bounds are used.
        If lngEvento <> 0 And Val(strFiltroEmpregados) <> 0 Then
            strListaEmpregados = ListaNumerosEmpregados(strFiltroEmpregados)
        End If

        ' An empty list, whether from no filter or from a rejected item, falls back to the
        ' lngEmpregadoIni..lngEmpregadoFim range.
        If strListaEmpregados <> "" Then
            strCondicao = " And Ponto.NumeroEmpregado In (" & strListaEmpregados & ")" & _
            " And Ponto.Data >= " & strDelimitador & Format(dtDataInicio, "yyyy-MM-dd") & strDelimitador & " And Ponto.Data <= " & strDelimitador & Format(dtDataFim, "yyyy-MM-dd") & strDelimitador
        Else
            strCondicao = " And Ponto.NumeroEmpregado >= " & lngEmpregadoIni & " And Ponto.NumeroEmpregado <= " & lngEmpregadoFim & _
            " And Ponto.Data >= " & strDelimitador & Format(dtDataInicio, "yyyy-MM-dd") & strDelimitador & " And Ponto.Data <= " & strDelimitador & Format(dtDataFim, "yyyy-MM-dd") & strDelimitador
        End If


        ' Only annulled rows with no Manual value and non-annulled rows are grouped. Because -1 is
        ' below 0, Min(Anulado) is -1 whenever the day holds at least one such annulled row.
        ' RegistosDia counts the non-null DataHora values in the group.
        strSQL = "SELECT " & _
        "Ponto.NumeroEmpregado, Ponto.Data, Min(Anulado) AS PontoAnulado, Count(Ponto.DataHora) AS RegistosDia, Min(Ponto.Situacao) As Situacao " & _
        "From Ponto Where ((Ponto.Anulado = -1 And Manual Is Null) Or (Ponto.Anulado = 0))" & _
        strCondicao & _
        " GROUP BY Ponto.NumeroEmpregado, Ponto.Data;"

        rsFaltas = LigacaoFastOLEDB.FastExecReader(strSQL)

        For Registos = 0 To rsFaltas.Rows.Count - 1

            ' A null Situacao minimum is treated as not qualifying, so that day is left untouched.
            If Not IsDBNull(rsFaltas.Rows(Registos).Item("PontoAnulado")) And Not IsDBNull(rsFaltas.Rows(Registos).Item("Situacao")) Then
                ' Example: a day with one annulled row and one normal row gives PontoAnulado -1
                ' and RegistosDia 2, so it is deleted. A day holding only one annulled row with
                ' Situacao 2 gives 1 and 2, so it is kept.
                If rsFaltas.Rows(Registos).Item("PontoAnulado") = -1 And (rsFaltas.Rows(Registos).Item("RegistosDia") > 1 Or rsFaltas.Rows(Registos).Item("Situacao") <> 2) Then

                    ' The delete removes every annulled row of that employee and day that lacks
                    ' either Manual or DataHoraHorario. It is a wider set than the SELECT grouped,
                    ' and rows with Anulado 0 are never touched.
                    strSQL = "Delete From Ponto " & _
                    "WHERE (Ponto.Manual Is Null Or Ponto.DataHoraHorario Is Null) And Ponto.Anulado<>0 " & _
                    "And Ponto.NumeroEmpregado = " & rsFaltas.Rows(Registos).Item("NumeroEmpregado") & _
                    " And Ponto.Data = " & strDelimitador & Format(rsFaltas.Rows(Registos).Item("Data"), "yyyy-MM-dd") & strDelimitador

                    LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                End If

            End If

        Next
        rsFaltas.Clear()

        Exit Sub

' Only the routine name is logged, not Err.Description.
TrataErro:
        If Principal.MsgOk = False Then
            LordaVex.FuncoesWeb.GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " EliminarFaltasPontoWeb(). ")
        Else
            MsgBox(Err.Description)
        End If

    End Sub

    ''' <summary>
    ''' Turns a comma-separated filter into a normalised integer list that holds only digits, signs
    ''' and commas. If any item fails to parse, the result is "".
    ''' </summary>
    Private Function ListaNumerosEmpregados(ByVal strLista As String) As String
        Dim strResultado As String = ""
        Dim lngNumero As Long
        For Each strItem As String In strLista.Split(","c)
            ' Trim is needed because AllowLeadingSign alone rejects surrounding spaces. Example: "
            ' 12, 15" gives "12,15", while "12,,15" or "12, x" returns "" at once.
            If Not Long.TryParse(strItem.Trim(), Globalization.NumberStyles.AllowLeadingSign, Globalization.CultureInfo.InvariantCulture, lngNumero) Then Return ""
            ' Re-emitting the parsed value drops leading zeros and a plus sign, for example "+007"
            ' becomes "7".
            strResultado = strResultado & If(strResultado = "", "", ",") & lngNumero.ToString(Globalization.CultureInfo.InvariantCulture)
        Next
        Return strResultado
    End Function


    ''' <summary>
    ''' For every escalão flagged as a subshift, it checks the matching HorasEmpregado rows in the
    ''' employee and date range. Rows that start before the employee's HoraInicioSubTurno are
    ''' deleted when they end too early, and otherwise are moved to that start time.
    ''' </summary>
    Public Sub ValidarHoraInicioSubturno(ByVal lngNumeroEmpregadoIni As Long, ByVal lngNumeroEmpregadoFim As Long, ByVal DataIni As Date, ByVal DataFim As Date)

        Dim rsHorasEmpregadoEspecialidade As New DataTable
        Dim rsEspecialidadesEscaloes As New DataTable
        Dim HoraInicio As Date
        Dim HorasSubturno As Date
        Dim HorasADescontar As Date
        Dim rsSubturnoData As New DataTable

        On Error GoTo TrataErro

        Dim lngIndiceEspecialidadesEscaloes As Integer
        Dim lngIndiceHorasEmpregadoEspecialidade As Integer
        Dim strDelimitador As String
        Dim strSQL As String

        ' The test here uses BaseSqlCronos, not the BaseAccessCronos test used by
        ' EliminarFaltasPontoWeb: single quotes for SQL and '#' otherwise.
        If Principal.BaseSqlCronos <> "" Then
            strDelimitador = "'"
        Else
            strDelimitador = "#"
        End If

        'Obter definições
        'Todas as Especialidades que funcionam subturnos
        strSQL = "SELECT EspecialidadesEscaloes.Escalao " & _
        "FROM EspecialidadesEscaloes Where EspecialidadesEscaloes.SubTurno = -1 ORDER BY EspecialidadesEscaloes.Escalao"
        ' The escalões are processed in ascending order. If none are flagged, the outer loop never
        ' runs and nothing changes.
        rsEspecialidadesEscaloes = LigacaoFastOLEDB.FastExecReader(strSQL)
        'Todas as HorasEmpregado Que tenham um subturno associado
        lngIndiceEspecialidadesEscaloes = 0
        While lngIndiceEspecialidadesEscaloes < rsEspecialidadesEscaloes.Rows.Count
            ' CodigoExtra is matched against the escalão value. The join drops hour records of
            ' employees with no PessoalVencimentos row.
            strSQL = "SELECT HorasEmpregado.TipoHora, HorasEmpregado.NumeroEmpregado, " & _
                        "HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, HorasEmpregado.CodigoExtra, " & _
                        "PessoalVencimentos.HoraInicioSubTurno " & _
                        "FROM HorasEmpregado INNER JOIN PessoalVencimentos ON HorasEmpregado.NumeroEmpregado = PessoalVencimentos.NumeroEmpregado " & _
                        "Where HorasEmpregado.CodigoExtra = " & rsEspecialidadesEscaloes.Rows(lngIndiceEspecialidadesEscaloes).Item("Escalao") & _
                        " And HorasEmpregado.NumeroEmpregado >= " & lngNumeroEmpregadoIni & _
                        " And HorasEmpregado.NumeroEmpregado <= " & lngNumeroEmpregadoFim & _
                        " And HorasEmpregado.Data >= " & strDelimitador & Format(DataIni, "yyyy-MM-dd") & strDelimitador & _
                        " And HorasEmpregado.Data <= " & strDelimitador & Format(DataFim, "yyyy-MM-dd") & strDelimitador & _
                        " ORDER BY HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data"
            rsHorasEmpregadoEspecialidade = LigacaoFastOLEDB.FastExecReader(strSQL)

            'Validar a Hora de inicio do subturno
            lngIndiceHorasEmpregadoEspecialidade = 0
            While lngIndiceHorasEmpregadoEspecialidade < rsHorasEmpregadoEspecialidade.Rows.Count

                ' A missing subshift start becomes midnight, and no time of day is earlier than
                ' midnight, so such rows are skipped.
                HoraInicio = IIf(IsDBNull(rsHorasEmpregadoEspecialidade.Rows(lngIndiceHorasEmpregadoEspecialidade).Item("HoraInicioSubTurno")), #12:00:00 AM#, rsHorasEmpregadoEspecialidade.Rows(lngIndiceHorasEmpregadoEspecialidade).Item("HoraInicioSubTurno"))
                ' The time of day is compared including minutes, so a record starting at 07:15
                ' with a subshift start of 07:30 is moved.
                If CDate(rsHorasEmpregadoEspecialidade.Rows(lngIndiceHorasEmpregadoEspecialidade).Item("DataInicio")).TimeOfDay < HoraInicio.TimeOfDay Then
                    ' When DataFim is at or before the point SomaHoras gives for DataInicio and
                    ' the subshift start in mode 1, no hours remain after the start, so the record
                    ' is deleted. The record is located by employee, TipoHora and DataInicio to
                    ' the minute.
                    If rsHorasEmpregadoEspecialidade.Rows(lngIndiceHorasEmpregadoEspecialidade).Item("DataFim") <= LordaVex.FuncoesWeb.SomaHoras(CDate(rsHorasEmpregadoEspecialidade.Rows(lngIndiceHorasEmpregadoEspecialidade).Item("DataInicio")), HoraInicio, 1) Then
                        'Eliminar
                        rsSubturnoData = LigacaoFastOLEDB.FastExecReader("Delete From HorasEmpregado " & _
                                        "Where HorasEmpregado.NumeroEmpregado=" & rsHorasEmpregadoEspecialidade.Rows(lngIndiceHorasEmpregadoEspecialidade).Item("NumeroEmpregado") & _
                                        " And TipoHora=" & rsHorasEmpregadoEspecialidade.Rows(lngIndiceHorasEmpregadoEspecialidade).Item("TipoHora") & _
                                        " And DataInicio=" & strDelimitador & Format(rsHorasEmpregadoEspecialidade.Rows(lngIndiceHorasEmpregadoEspecialidade).Item("DataInicio"), "yyyy-MM-dd HH:mm") & strDelimitador)

                    Else
                        ' HoraInicioSubTurno is read directly here, which works because a null
                        ' value never passes the time test above.
                        HorasADescontar = LordaVex.FuncoesWeb.SomaHoras(CDate(rsHorasEmpregadoEspecialidade.Rows(lngIndiceHorasEmpregadoEspecialidade).Item("DataInicio")), LordaVex.FuncoesWeb.SomaHoras(CDate(rsHorasEmpregadoEspecialidade.Rows(lngIndiceHorasEmpregadoEspecialidade).Item("DataInicio")), CDate(rsHorasEmpregadoEspecialidade.Rows(lngIndiceHorasEmpregadoEspecialidade).Item("HoraInicioSubTurno")), 1), -1)
                        ' If the stored Horas exceed the amount to discount, the new length is the
                        ' DateTimeDif between them; otherwise it is the DataInicio to DataFim
                        ' span. The row is then rewritten with DataInicio set to the record's date
                        ' at the subshift start time, and Horas stored as a time on 1899-12-30 in
                        ' HH:mm.
                        If rsHorasEmpregadoEspecialidade.Rows(lngIndiceHorasEmpregadoEspecialidade).Item("Horas") > HorasADescontar Then
                            HorasSubturno = LordaVex.FuncoesWeb.DateTimeDif(HorasADescontar, CDate(rsHorasEmpregadoEspecialidade.Rows(lngIndiceHorasEmpregadoEspecialidade).Item("Horas")))
                        Else
                            HorasSubturno = LordaVex.FuncoesWeb.DateTimeDif(CDate(rsHorasEmpregadoEspecialidade.Rows(lngIndiceHorasEmpregadoEspecialidade).Item("DataInicio")), CDate(rsHorasEmpregadoEspecialidade.Rows(lngIndiceHorasEmpregadoEspecialidade).Item("DataFim")))
                        End If

                        'Actualizar
                        rsSubturnoData = LigacaoFastOLEDB.FastExecReader("Update HorasEmpregado " & _
                                        "Set DataInicio='" & Format(LordaVex.FuncoesWeb.SomaHoras(CDate(Format(rsHorasEmpregadoEspecialidade.Rows(lngIndiceHorasEmpregadoEspecialidade).Item("DataInicio"), "yyyy-MM-dd ")), CDate(rsHorasEmpregadoEspecialidade.Rows(lngIndiceHorasEmpregadoEspecialidade).Item("HoraInicioSubTurno")), 1), "yyyy-MM-dd HH:mm") & "', " & _
                                        " Horas='1899-12-30 " & Format(HorasSubturno, "HH:mm") & "'" & _
                                        " Where HorasEmpregado.NumeroEmpregado=" & rsHorasEmpregadoEspecialidade.Rows(lngIndiceHorasEmpregadoEspecialidade).Item("NumeroEmpregado") & _
                                        " And TipoHora=" & rsHorasEmpregadoEspecialidade.Rows(lngIndiceHorasEmpregadoEspecialidade).Item("TipoHora") & _
                                        " And DataInicio=" & strDelimitador & Format(rsHorasEmpregadoEspecialidade.Rows(lngIndiceHorasEmpregadoEspecialidade).Item("DataInicio"), "yyyy-MM-dd HH:mm") & strDelimitador)

                    End If
                End If

                lngIndiceHorasEmpregadoEspecialidade = lngIndiceHorasEmpregadoEspecialidade + 1
            End While

            lngIndiceEspecialidadesEscaloes = lngIndiceEspecialidadesEscaloes + 1
        End While
        rsEspecialidadesEscaloes.Clear()
        Exit Sub

' Resume Next continues with the statement after the failing one. A bad row therefore skips its
' delete or update, and the loops carry on.
TrataErro:
        If Principal.MsgOk = False Then
            LordaVex.FuncoesWeb.GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " ValidarHoraInicioSubturno(). ")
        Else
            MsgBox(Err.Description)
        End If
        Resume Next

    End Sub

    ''' <summary>
    ''' Returns True unless an unhandled error occurs. It runs CalcAtrasos first for the rules that
    ''' other rules reference through AposCodigoFalta, then for all remaining rules, and finally
    ''' calls FaltaFimDia.
    ''' </summary>
    Public Function atrasos(ByVal NumeroEmpregadoIni As Long, ByVal NumeroEmpregadoFim As Long, ByVal DataInicio As Date, ByVal DataFim As Date, ByVal lngEvento As Long, ByVal strFiltroEmpregados As String, ByVal intExtraPeriodoDescanso As Integer) As Boolean

        Dim rsAposCodigoFaltas As New DataTable
        Dim rsOutrosAposCodigoFaltas As New DataTable
        Dim lngIndiceAtrasos As Integer
        Dim AposCodigoFalta As String = ""
        Dim strSQL As String

        On Error GoTo TrataErro
        ' The result is True unless an error other than 3022 or 3146 ends the function.
        atrasos = True

        'Os que estão definidos e que foram usados em situação de Atraso
        strSQL = "SELECT Atrasos.AposCodigoFalta FROM Atrasos " & _
        "Where Atrasos.Activo<>0 And Atrasos.Periodo In(0,1,2,4) And Atrasos.AposCodigoFalta > 0 " & _
        " GROUP BY Atrasos.AposCodigoFalta Order By Atrasos.AposCodigoFalta"
        ' Gets the distinct positive AposCodigoFalta values of active rules with Periodo 0, 1, 2
        ' or 4, in ascending order. Each value then drives its own pass.
        rsAposCodigoFaltas = LigacaoFastOLEDB.FastExecReader(strSQL)
        lngIndiceAtrasos = 0

        While lngIndiceAtrasos < rsAposCodigoFaltas.Rows.Count

            strSQL = "SELECT Atrasos.CodigoFalta, Faltas.Descricao, Faltas.TipoFalta, Atrasos.AtrasoDe, Atrasos.AtrasoAte, Atrasos.CodigoExtra, Atrasos.CreditoMensal, Atrasos.Tipo, Atrasos.AposCodigoFalta, Atrasos.JustificacaoExtra, Atrasos.Periodo " & _
            "FROM Atrasos, Faltas " & _
            "Where Atrasos.Activo<>0 And Atrasos.Periodo In(0,1,2,4) And Atrasos.CodigoFalta = " & rsAposCodigoFaltas.Rows(lngIndiceAtrasos).Item("AposCodigoFalta") & " AND " & _
            " Faltas.CodigoFalta = Atrasos.CodigoFalta" & _
            " ORDER BY Atrasos.Tipo, Atrasos.AtrasoDe, Atrasos.AtrasoAte"
            ' This pass covers only the rules whose own CodigoFalta equals the referenced code,
            ' ordered by Tipo and delay range.
            CalcAtrasos(strSQL, NumeroEmpregadoIni, NumeroEmpregadoFim, DataInicio, DataFim, lngEvento, strFiltroEmpregados, intExtraPeriodoDescanso)
            ' Records each processed code so that the final pass can exclude it. For example,
            ' codes 5 and 9 give "5,9".
            AposCodigoFalta = AposCodigoFalta & IIf(AposCodigoFalta = "", "", ",") & rsAposCodigoFaltas.Rows(lngIndiceAtrasos).Item("AposCodigoFalta")

            lngIndiceAtrasos = lngIndiceAtrasos + 1
        End While
        rsAposCodigoFaltas.Clear()
        ' "0" keeps the IN list valid when no code was referenced. Since only positive codes are
        ' collected, a CodigoFalta of 0 is then excluded too.
        If AposCodigoFalta = "" Then AposCodigoFalta = "0"

        ' Selects every active rule with the same Periodo filter whose CodigoFalta was not handled
        ' by an earlier pass.
        strSQL = "SELECT Atrasos.CodigoFalta, Faltas.Descricao, Faltas.TipoFalta, Atrasos.AtrasoDe, Atrasos.AtrasoAte, Atrasos.CodigoExtra, Atrasos.CreditoMensal, Atrasos.Tipo, Atrasos.AposCodigoFalta, Atrasos.JustificacaoExtra, Atrasos.Periodo " & _
        "FROM Atrasos, Faltas " & _
        "Where Atrasos.Activo<>0 And Atrasos.Periodo In(0,1,2,4) And Not Atrasos.CodigoFalta In(" & AposCodigoFalta & ") And " & _
        " Faltas.CodigoFalta = Atrasos.CodigoFalta" & _
        " ORDER BY Atrasos.Tipo, Atrasos.AtrasoDe, Atrasos.AtrasoAte"
        CalcAtrasos(strSQL, NumeroEmpregadoIni, NumeroEmpregadoFim, DataInicio, DataFim, lngEvento, strFiltroEmpregados, intExtraPeriodoDescanso)


        'Faltas indevidas quando não existe Horas de Entrada numa Escala
        FaltaFimDia(NumeroEmpregadoIni, NumeroEmpregadoFim, DataInicio, DataFim)

        Exit Function

TrataErro:

        ' Errors 3022 and 3146 do not clear the result. Execution resumes at the next statement,
        ' so the remaining passes still run.
        If Err.Number = 3022 Or Err.Number = 3146 Then
            Resume Next
        End If

        ' Any other error sets the result to False and ends the function after logging, so the
        ' later passes and FaltaFimDia are skipped.
        atrasos = False
        If Principal.MsgOk = False Then
            LordaVex.FuncoesWeb.GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " Atrasos(). " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

    End Function

End Module
