' Moves the recorded start and end times of job entries in PontoObras so that they line up with
' attendance punches and with neighbouring jobs. AlterarPontoObra reads day-start or day-end rows
' from a query, finds the job entry whose start or end equals the query's job time, and rewrites
' that time to the punch. AjustarInicioFimObras walks job entries in employee and start order,
' carrying the previous row's key and times forward. Where one job hands over to a different job
' at a time that is not on the hour, it rounds that shared boundary. Both report through a ByRef
' flag whether anything changed, and both return False after an error, which is logged or shown.
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.OLEDB

Partial Module ProcessamentoObras

    ''' <summary>
    ''' Tipo 1 pulls a job's start back to an earlier punch, and Tipo 2 pushes its end out to a
    ''' later punch. blnRecolha replaces the employee number range with the employees listed in
    ''' sisEventos under TipoEvento 16. blnAlterado is only ever set to True here, so callers must
    ''' reset it themselves. An error jumps to TrataErro and the function returns False, leaving any
    ''' updates already made in place.
    ''' </summary>
    Public Function AlterarPontoObra(ByVal lngNumeroEmpregadoIni As Long, ByVal lngNumeroEmpregadoFim As Long, ByVal dtDataIni As Date, ByVal dtDataFim As Date, ByVal Tipo As Byte, ByRef blnAlterado As Boolean, ByVal blnRecolha As Boolean) As Boolean
        On Error GoTo TrataErro
        Dim lngNumeroEmpregado As Long
        Dim dtRecDataHora As Date
        Dim lngOrdemTrabalho As Long
        Dim intEmissor As Integer
        Dim intFase As Integer
        Dim strSQL As String = ""
        Dim rsPonto As New DataTable
        Dim rsObras As New DataTable
        Dim rs As New DataTable
        Dim i As Integer
        Dim dtAgora As Date
        Dim strWhere As String
        Dim strOficina As String = ""

        dtAgora = Now

        ' Only punches that fall outside the job are selected. For Tipo 1, a punch at 07:52
        ' against a job starting at 08:00 qualifies, while a punch at 08:05 does not. Dates are
        ' compared as yyyy-MM-dd text, so both ends of the range are inclusive.
        If Tipo = 1 Then
            If blnRecolha Then
                strWhere = "qryProcessarPontoObrasIniDia.NumeroEmpregado in(Select EmpregadoIni From sisEventos Where TipoEvento=16)"
            Else
                strWhere = "qryProcessarPontoObrasIniDia.NumeroEmpregado >= " & lngNumeroEmpregadoIni & " And qryProcessarPontoObrasIniDia.NumeroEmpregado <= " & lngNumeroEmpregadoFim
            End If
            strSQL = "SELECT qryProcessarPontoObrasIniDia.NumeroEmpregado, qryProcessarPontoObrasIniDia.DataHoraPonto, qryProcessarPontoObrasIniDia.ObraInicio As ObraDataHora " & _
                "FROM qryProcessarPontoObrasIniDia Where qryProcessarPontoObrasIniDia.ExportarInicioFimDiaPonto<>0  And qryProcessarPontoObrasIniDia.Data>='" & Format(dtDataIni, "yyyy-MM-dd") & "' And qryProcessarPontoObrasIniDia.Data<='" & Format(dtDataFim, "yyyy-MM-dd") & "' And qryProcessarPontoObrasIniDia.DataHoraPonto < qryProcessarPontoObrasIniDia.ObraInicio " & _
                " And " & strWhere & _
                " ORDER BY qryProcessarPontoObrasIniDia.NumeroEmpregado, qryProcessarPontoObrasIniDia.DataHoraPonto"
        ElseIf Tipo = 2 Then
            If blnRecolha Then
                strWhere = "qryProcessarPontoObrasFimDia.NumeroEmpregado in(Select EmpregadoIni From sisEventos Where TipoEvento=16)"
            Else
                strWhere = "qryProcessarPontoObrasFimDia.NumeroEmpregado >= " & lngNumeroEmpregadoIni & " And qryProcessarPontoObrasFimDia.NumeroEmpregado <= " & lngNumeroEmpregadoFim
            End If
            strSQL = "SELECT qryProcessarPontoObrasFimDia.NumeroEmpregado, qryProcessarPontoObrasFimDia.DataHoraPonto, qryProcessarPontoObrasFimDia.ObraFim As ObraDataHora " & _
                "FROM qryProcessarPontoObrasFimDia Where qryProcessarPontoObrasFimDia.ExportarInicioFimDiaPonto<>0  And qryProcessarPontoObrasFimDia.Data>='" & Format(dtDataIni, "yyyy-MM-dd") & "' And qryProcessarPontoObrasFimDia.Data<='" & Format(dtDataFim, "yyyy-MM-dd") & "' And qryProcessarPontoObrasFimDia.DataHoraPonto > qryProcessarPontoObrasFimDia.ObraFim " & _
                " And " & strWhere & _
                " ORDER BY qryProcessarPontoObrasFimDia.NumeroEmpregado, qryProcessarPontoObrasFimDia.DataHoraPonto"
        End If
        ' Rows come back sorted by employee and then by punch time.
        rsPonto = LigacaoFastOLEDB.FastExecReader(strSQL)

        For i = 0 To rsPonto.Rows.Count - 1
            ' Rows with no job time are skipped by both the lookup below and the update that
            ' follows it.
            If IsDBNull(rsPonto.Rows(i).Item("ObraDataHora")) = False Then
                lngNumeroEmpregado = CLng(rsPonto.Rows(i).Item("NumeroEmpregado"))
                dtRecDataHora = CDate(rsPonto.Rows(i).Item("ObraDataHora"))
                ' Times are compared as minute-precision text, and the job is found by its start
                ' for Tipo 1 and by its end for Tipo 2, the field the update below matches. Only the
                ' first match is used.
                strSQL = "SELECT PontoObras.Emissor, PontoObras.OrdemTrabalho, PontoObras.Oficina, PontoObras.Fase FROM PontoObras WHERE PontoObras.NumeroEmpregado = " & _
                    Str(lngNumeroEmpregado) & " And PontoObras." & IIf(Tipo = 1, "DataHoraInicio", "DataHoraFim") & " = '" & Format(dtRecDataHora, "yyyy-MM-dd HH:mm") & "'"
                rsObras = LigacaoFastOLEDB.FastExecReader(strSQL)
                ' Emissor, OrdemTrabalho, Oficina and Fase together form the key that the update
                ' uses to pick out the job entry.
                If rsObras.Rows.Count <> 0 Then
                    intEmissor = CInt(rsObras.Rows(0).Item("Emissor"))
                    lngOrdemTrabalho = CLng(rsObras.Rows(0).Item("OrdemTrabalho"))
                    strOficina = rsObras.Rows(0).Item("Oficina") & ""
                    intFase = CInt(rsObras.Rows(0).Item("Fase"))
                Else
                    lngOrdemTrabalho = 0
                End If
                rsObras.Clear()
            End If
            If IsDBNull(rsPonto.Rows(i).Item("ObraDataHora")) = False Then
                ' The full key plus the old time, formatted to the minute, selects the entry to
                ' change, and the punch time becomes the new value. In the 07:52 example,
                ' DataHoraInicio becomes 07:52. Quotes in Oficina are doubled because the value is
                ' embedded in SQL text.
                If Tipo = 1 And rsPonto.Rows(i).Item("DataHoraPonto") < rsPonto.Rows(i).Item("ObraDataHora") Then
                    FuncoesWeb.AlteraCampoTabela("PontoObras", "DataHoraInicio", "'" & Format(rsPonto.Rows(i).Item("DataHoraPonto"), "yyyy-MM-dd HH:mm") & "'", "PontoObras.NumeroEmpregado =" & Str(rsPonto.Rows(i).Item("NumeroEmpregado")) & " And PontoObras.Emissor =" & Str(intEmissor) & " And PontoObras.OrdemTrabalho = " & Str(lngOrdemTrabalho) & " And PontoObras.Oficina = '" & Replace(strOficina, "'", "''") & "' And PontoObras.Fase = " & Str(intFase) & " And PontoObras.DataHoraInicio = '" & Format(rsPonto.Rows(i).Item("ObraDataHora"), "yyyy-MM-dd HH:mm") & "'")
                    blnAlterado = True
                ElseIf Tipo = 2 And rsPonto.Rows(i).Item("DataHoraPonto") > rsPonto.Rows(i).Item("ObraDataHora") Then
                    FuncoesWeb.AlteraCampoTabela("PontoObras", "DataHoraFim", "'" & Format(rsPonto.Rows(i).Item("DataHoraPonto"), "yyyy-MM-dd HH:mm") & "'", "PontoObras.NumeroEmpregado =" & Str(rsPonto.Rows(i).Item("NumeroEmpregado")) & " And PontoObras.Emissor =" & Str(intEmissor) & " And PontoObras.OrdemTrabalho = " & Str(lngOrdemTrabalho) & " And PontoObras.Oficina = '" & Replace(strOficina, "'", "''") & "' And PontoObras.Fase = " & Str(intFase) & " And PontoObras.DataHoraFim = '" & Format(rsPonto.Rows(i).Item("ObraDataHora"), "yyyy-MM-dd HH:mm") & "'")
                    blnAlterado = True
                End If
            End If
        Next i

        Return True
TrataErro:
        ' When MsgOk is 0, the error is appended with a timestamp to ErrosWS.txt in the
        ' application directory; otherwise it is shown in a message box.
        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " AlterarPontoObra() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Function

    ''' <summary>
    ''' Condicao is inserted as raw WHERE text. The return value is True only when the loop
    ''' finishes. blnAlterado is only ever set to True, as in AlterarPontoObra.
    ''' </summary>
    Public Function AjustarInicioFimObras(ByVal Condicao As String, ByVal ArredondarExtrasPara As Date, ByVal ArredondarExtrasDepoisDe As Date, ByRef blnAlterado As Boolean) As Boolean
        On Error GoTo TrataErro
        Dim lngNumeroEmpregado As Long
        Dim dtRecDataHoraFim As Date
        Dim dtRecDataHoraFimOrig As Date
        Dim dtRecDataHoraIni As Date
        Dim lngOrdemTrabalho As Long
        Dim intEmissor As Integer
        Dim intTipoExtra As Integer
        Dim intFase As Integer
        Dim strSQL As String = ""
        Dim rsPonto As New DataTable
        Dim i As Integer
        Dim intMinutos As Integer
        Dim strOficina As String = ""

        AjustarInicioFimObras = False

        ' A rounding target of zero time disables the adjustment, and the function returns False
        ' without reading anything.
        If ArredondarExtrasPara = #12:00:00 AM# Then Exit Function

        strSQL = "SELECT PontoObras.NumeroEmpregado, PontoObras.DataHoraInicio, " & _
                           "PontoObras.DataHoraIniOriginal, PontoObras.Emissor, " & _
                            "PontoObras.OrdemTrabalho, PontoObras.Oficina, PontoObras.Fase, " & _
                            "PontoObras.DataHoraFim, PontoObras.DataHoraFimOriginal, PontoObras.NumeroHoras, PontoObras.NumHoras, PontoObras.CodigoExtra " & _
                            "FROM PontoObras WHERE " & Condicao & _
                            " ORDER BY PontoObras.NumeroEmpregado, PontoObras.DataHoraInicio"
        rsPonto = LigacaoFastOLEDB.FastExecReader(strSQL)

        ' Each row is compared with the row before it, whose values are stored at the bottom of
        ' the loop. The first row is compared against the initial values of those variables.
        For i = 0 To rsPonto.Rows.Count - 1
            ' A boundary is adjusted only when the same employee starts a different job exactly
            ' when the previous entry ended, going by either its current or its original end time.
            ' A different job means at least one of Emissor, OrdemTrabalho, Oficina or Fase
            ' differs.
            If lngNumeroEmpregado = rsPonto.Rows(i).Item("NumeroEmpregado") And (rsPonto.Rows(i).Item("DataHoraInicio") = dtRecDataHoraFim Or rsPonto.Rows(i).Item("DataHoraInicio") = dtRecDataHoraFimOrig) And (intEmissor <> rsPonto.Rows(i).Item("Emissor") Or lngOrdemTrabalho <> rsPonto.Rows(i).Item("OrdemTrabalho") Or strOficina <> rsPonto.Rows(i).Item("Oficina") & "" Or intFase <> rsPonto.Rows(i).Item("Fase")) Then
                intMinutos = Minute(dtRecDataHoraFim)
                ' Ends that fall on the hour are left unchanged. For example, with job A from
                ' 08:00 to 12:17 followed by job B from 12:17, minute 17 is non-zero. The 12:17
                ' end is therefore passed to Arredonda with the rounding settings, and the result
                ' is combined with the date of that end.
                If intMinutos <> 0 Then
                    Dim dtNovaHora As Date
                    dtNovaHora = FuncoesWeb.SomaHoras(Format(dtRecDataHoraFim, "yyyy-MM-dd"), Arredonda(dtRecDataHoraFim, ArredondarExtrasPara, ArredondarExtrasDepoisDe), 1)
                    ' The new time must fall after the previous entry's start, so that the entry
                    ' keeps a positive length. When it does, the previous row's end and the
                    ' current row's start are both set to that time, keeping the two jobs back to
                    ' back.
                    If dtNovaHora > dtRecDataHoraIni Then
                        alteraRegistoObra(rsPonto, i - 1, #12:00:00 AM#, dtNovaHora, 0, False)
                        alteraRegistoObra(rsPonto, i, dtNovaHora, #12:00:00 AM#, 0, False)
                        blnAlterado = True
                    End If
                End If
            End If
            ' These values become the previous-row context for the next iteration, so they must be
            ' stored after the comparison above.
            lngNumeroEmpregado = rsPonto.Rows(i).Item("NumeroEmpregado")
            intEmissor = rsPonto.Rows(i).Item("Emissor")
            lngOrdemTrabalho = rsPonto.Rows(i).Item("OrdemTrabalho")
            strOficina = rsPonto.Rows(i).Item("Oficina") & ""
            intFase = rsPonto.Rows(i).Item("Fase")
            dtRecDataHoraIni = CDate(rsPonto.Rows(i).Item("DataHoraInicio"))
            ' A missing end is held as the zero date. The same applies to the original end below.
            If IsDBNull(rsPonto.Rows(i).Item("DataHoraFim")) Then
                dtRecDataHoraFim = #12:00:00 AM#
            Else
                dtRecDataHoraFim = CDate(rsPonto.Rows(i).Item("DataHoraFim"))
            End If
            If IsDBNull(rsPonto.Rows(i).Item("DataHoraFimOriginal")) Then
                dtRecDataHoraFimOrig = #12:00:00 AM#
            Else
                dtRecDataHoraFimOrig = CDate(rsPonto.Rows(i).Item("DataHoraFimOriginal"))
            End If
            intTipoExtra = CInt(rsPonto.Rows(i).Item("CodigoExtra"))
        Next i
        ' The table is cleared only on the normal path; after an error, control goes straight to
        ' TrataErro.
        rsPonto.Clear()
        Return True
TrataErro:
        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " AjustarInicioFimObras() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Function

End Module
