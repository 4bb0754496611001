' Reconciles PontoObras records with daily hour minimums and edits single PontoObras rows, running
' every query as a SQL string through LigacaoFastOLEDB. CompensacoesObras first deletes
' HorasEmpregado rows of TipoFalta 4 that start at the same instant as a PontoObras record. It
' then walks qryProcessamentoObras one employee/day at a time, totals that day's closed
' normal-hour records and passes days with a short balance to AnularExtrasObras. alteraRegistoObra
' rewrites one PontoObras row taken from a DataTable, recalculates its hours with CalcHorasObras
' and spreads them evenly over its PontoObrasLinhas. The four TemPonto functions check whether a
' non-cancelled Ponto punch exists relative to a given instant. Each function logs errors to
' ErrosWS.txt when MsgOk is 0 and otherwise shows a message box.
Imports System.Data.OleDb
Imports System.Windows.Forms

Partial Module ProcessamentoObras

    ''' <summary>
    ''' Returns True only after both passes finish. The employee range filters only the second pass,
    ''' because the deletion pass has no employee condition. An lngNumeroEmpregadoIni of 0 removes
    ''' the range filter altogether.
    ''' </summary>
    Public Function CompensacoesObras(ByVal lngNumeroEmpregadoIni As Long, ByVal lngNumeroEmpregadoFim As Long, ByVal DataIni As Date, ByVal DataFim As Date) As Boolean
        Dim rsConsulta As New DataTable
        Dim rsLock As New DataTable
        Dim lngNumEmpregadoAnterior As Long
        Dim dtIntervaloInteiro As Date
        Dim sSql As String
        Dim i As Integer
        Dim j As Long
        Dim k As Long
        Dim m As Integer
        Dim rsPresencas As New DataTable
        Dim dtIniPeriodoLaboral As Date
        Dim dtFimPeriodoLaboral As Date
        Dim dtAux As Date
        Dim dFaltaCompensar As Date
        ' ------------------------------------------------------------
        ' ATENÇÃO!!!
        ' ESTA FUNÇÃO É CHAMADA A PARTIR DA FUNÇÃO CalculaObras DO OBJECTO ProcessamentoObras EXACTAMENTE NA SITUAÇÃO
        ' EM QUE ELA DEVE SER CHAMADA E, PORTANTO, NÃO DEVE SER FEITA AQUI A VERIFICAÇÃO DO PARAMETRO INSTALAÇÃO
        ' ------------------------------------------------------------
        On Error GoTo TrataErro
        ' The function returns False in two cases: the early exit when the TipoFalta 4 lookup
        ' yields 0, and any error caught by TrataErro.
        CompensacoesObras = False
        ' se é para compensar com o crédito de horas
        If LordaVex.FuncoesWeb.LerCampoTabela("Faltas", "CodigoFalta", "TipoFalta = 4", 0) = 0 Then Exit Function
        ' retira as faltas que possam estar nas obras
        sSql = "SELECT qryHorasEmpregado.NumeroEmpregado, qryHorasEmpregado.TipoHora, qryHorasEmpregado.DataInicio FROM qryHorasEmpregado, PontoObras"
        ' The join pairs each TipoFalta 4 row with a PontoObras record of the same employee that
        ' starts at the same instant. Records with CodigoExtra -2 are excluded from the match.
        sSql = sSql & " WHERE (((qryHorasEmpregado.NumeroEmpregado)=[PontoObras].[NumeroEmpregado])"
        sSql = sSql & " AND ((qryHorasEmpregado.DataInicio)=[PontoObras].[DataHoraInicio]) AND ((PontoObras.CodigoExtra)<>-2) AND ((qryHorasEmpregado.TipoFalta)=4))"
        rsConsulta = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(sSql)
        i = 0
        Do While i < rsConsulta.Rows.Count
            ' Rows are deleted by employee, TipoHora and start time formatted to the second, so
            ' every HorasEmpregado row that shares all three values is removed.
            LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Delete from HorasEmpregado Where HorasEmpregado.NumeroEmpregado = " & rsConsulta.Rows(i)("NumeroEmpregado") & " And HorasEmpregado.TipoHora = " & rsConsulta.Rows(i)("TipoHora") & " And HorasEmpregado.DataInicio = '" & Format(rsConsulta.Rows(i)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & "'")
            i = i + 1
        Loop
        rsConsulta.Clear()
        ' Seeding the previous employee with lngNumeroEmpregadoIni and dtAux with the zero date
        ' makes the first row open a new group, unless its Data equals that zero date.
        lngNumEmpregadoAnterior = lngNumeroEmpregadoIni
        If lngNumEmpregadoAnterior = 0 Then
            ' Ordering by employee and then date keeps all rows of one employee/day adjacent, and
            ' the change test inside the loop depends on that.
            sSql = "SELECT qryProcessamentoObras.numeroempregado, qryProcessamentoObras.Data, qryProcessamentoObras.MinimoHoras FROM qryProcessamentoObras WHERE qryProcessamentoObras.TipoHoras=0 And qryProcessamentoObras.Tipo='H' And qryProcessamentoObras.EntSaida=1 ORDER BY qryProcessamentoObras.numeroempregado, qryProcessamentoObras.Data"
        Else
            sSql = "SELECT qryProcessamentoObras.numeroempregado, qryProcessamentoObras.Data, qryProcessamentoObras.MinimoHoras FROM qryProcessamentoObras WHERE qryProcessamentoObras.TipoHoras=0 And qryProcessamentoObras.Tipo='H' And qryProcessamentoObras.EntSaida=1" & " AND qryProcessamentoObras.NumeroEmpregado>=" & lngNumeroEmpregadoIni & " AND qryProcessamentoObras.NumeroEmpregado<=" & lngNumeroEmpregadoFim & " ORDER BY qryProcessamentoObras.numeroempregado, qryProcessamentoObras.Data"
        End If
        rsLock = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(sSql)
        dtAux = #12:00:00 AM#
        j = 0
        k = rsLock.Rows.Count
        dtIniPeriodoLaboral = #12:00:00 AM#
        i = 0
        Do While i < rsLock.Rows.Count
            ' MinimoHoras is read on every row, but only the value on the first row of each
            ' employee/day group is used.
            dtFimPeriodoLaboral = rsLock.Rows(i)("MinimoHoras")
            ' Only the first row of each employee/day pair does the work. Later rows with the same
            ' pair only reset the accumulators and advance.
            If lngNumEmpregadoAnterior <> rsLock.Rows(i)("NumeroEmpregado") Or dtAux <> rsLock.Rows(i)("Data") Then
                ' Records without DataHoraFim are excluded, so only closed periods count toward
                ' the day's total.
                sSql = "SELECT PontoObras.NumeroEmpregado, PontoObras.Data, PontoObras.DataHoraInicio, PontoObras.DataHoraFim, PontoObras.NumeroHoras, PontoObras.CodigoExtra FROM PontoObras WHERE PontoObras.NumeroEmpregado = " & rsLock.Rows(i)("NumeroEmpregado") & " And PontoObras.Data = '" & Format(rsLock.Rows(i)("Data"), "yyyy-MM-dd") & "'" & " And Not PontoObras.DataHoraFim Is Null" & " ORDER BY PontoObras.DataHoraInicio, PontoObras.CodigoExtra;"
                rsPresencas = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(sSql)
                For m = 0 To rsPresencas.Rows.Count - 1
                    ' Only CodigoExtra 0 and CodNormalNoturno add to the total compared with the
                    ' minimum; records with any other code are ignored.
                    If rsPresencas.Rows(m)("CodigoExtra") = 0 Or rsPresencas.Rows(m)("CodigoExtra") = CodNormalNoturno Then
                        dtIntervaloInteiro = LordaVex.FuncoesWeb.SomaHoras(dtIntervaloInteiro, rsPresencas.Rows(m)("NumeroHoras"), 1)
                    End If
                Next
                rsPresencas.Clear()
                ' só pode retirar o crédito qd se trata dos períodos posteriores ao início da integração
                If rsLock.Rows(i)("Data") >= DataIni Then
                    ' SomaHoras with sign -1 combines the day's total with MinimoHoras. For dates
                    ' before DataIni this step is skipped, and the balance keeps the zero value
                    ' set by the reset below.
                    dtIniPeriodoLaboral = LordaVex.FuncoesWeb.SomaHoras(dtIntervaloInteiro, dtFimPeriodoLaboral, -1)
                End If
                ' A balance under two minutes first absorbs the day's FaltasCodificadas.
                ' AnularExtrasObras is called only if the balance is still under two minutes, and
                ' it receives that balance together with the DataIni–DataFim range.
                If dtIniPeriodoLaboral < TimeSerial(0, 2, 0) Then
                    dFaltaCompensar = Processamento.FaltasCodificadas(rsLock.Rows(i)("NumeroEmpregado"), rsLock.Rows(i)("Data"))
                    dtIniPeriodoLaboral = LordaVex.FuncoesWeb.SomaHoras(dtIniPeriodoLaboral, dFaltaCompensar, 1)
                    If dtIniPeriodoLaboral < TimeSerial(0, 2, 0) Then
                        AnularExtrasObras(rsLock.Rows(i)("NumeroEmpregado"), DataIni, DataFim, rsLock.Rows(i)("Data"), dtIniPeriodoLaboral)
                    End If
                End If
            End If
            ' Both accumulators are reset after every row, so each new group starts its sum from
            ' zero.
            dtIntervaloInteiro = #12:00:00 AM#
            dtIniPeriodoLaboral = #12:00:00 AM#

            lngNumEmpregadoAnterior = rsLock.Rows(i)("NumeroEmpregado")
            dtAux = rsLock.Rows(i)("Data")
            i = i + 1
        Loop
        rsLock.Clear()
        Return True
TrataErro:
        ' MsgOk = 0 writes a timestamped line naming this function to ErrosWS.txt; any other value
        ' shows the error in a message box.
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", CStr(Now) & " CompensacoesObras() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Return CompensacoesObras
    End Function
    ''' <summary>
    ''' Updates row i of dt in PontoObras. dt must carry DataHoraInicio, DataHoraFim,
    ''' DataHoraIniOriginal, DataHoraFimOriginal, NumeroEmpregado and CodigoExtra. A Nothing date or
    ''' a CodigoExtra of 0 means that value is left unchanged. The function returns True when it
    ''' runs to the end and False after an error.
    ''' </summary>
    Public Function alteraRegistoObra(ByVal dt As DataTable, ByVal i As Integer, ByVal dtDataHoraInicio As Date, ByVal dtDataHoraFim As Date, ByVal CodigoExtra As Integer, ByVal alterarHoraOriginal As Boolean) As Boolean
        Dim blnAltera As Boolean
        Dim Registo As Integer
        Dim lngHoras As Date
        Dim dtDataHoraInicioLinha As Date
        Dim dtFimObraAux As Date
        Dim dtIniObraAux As Date
        Dim j As Integer
        Dim dtIniObraMovAux As Date

        Dim SQLUpdatePontoObrasLinhas As String
        Dim vOrigem As Object
        Dim vResposta As Object
        Dim SQLPontoObrasLinhas As String

        Dim LigaPontoObras As String
        Dim Virgula As String
        Dim SQLUpdPontoObras As String
        Dim rsHorasObra As New DataTable
        Dim lngNumeroEmpregado As Long
        Dim dtNumeroHorasLinhas As Date
        Dim dtNumeroHorasObrasLinhas As String
        Dim dtSquare As Date
        Dim lngDuracaoHoraLinhas As Long

        Virgula = ""
        SQLUpdatePontoObrasLinhas = ""
        dtDataHoraInicioLinha = #12:00:00 AM#

        ' obs retira-se o tratamento do anterior da definição do intervalo, para não dar problemas
        ' quando digitam um intervalo com hora inicio superior à hora fim,
        On Error GoTo Erro_alteraRegistoObra

        ' para perceber se tem de lançar as faltas como créditos
        blnAltera = dtDataHoraInicio = Nothing And dtDataHoraFim = Nothing And CodigoExtra = 0
        ' blnAltera starts True only when no start, end or code is supplied, so a bare call still
        ' recalculates the hours of a closed record. In that case Virgula stays empty, so the
        ' NumeroHoras item added later gets no leading comma.
        SQLUpdPontoObras = "Update PontoObras Set "
        'Se altera hora de início
        If dtDataHoraInicio <> Nothing Then
            dtDataHoraInicioLinha = dtDataHoraInicio
            SQLUpdPontoObras = SQLUpdPontoObras & " DataHoraInicio='" & Format(dtDataHoraInicio, "yyyy-MM-dd HH:mm") & "'"
            If alterarHoraOriginal Then
                SQLUpdPontoObras = SQLUpdPontoObras & ", DataHoraIniOriginal='" & Format(dtDataHoraInicio, "yyyy-MM-dd HH:mm") & "'"
            End If
            ' altera o está duplicado porque se altera o fim da obra no caso da hora de fim da obra
            ' ser inferior à hora inicio, quando é dado no tempo presente
            If IsDBNull(dt.Rows(i)("DataHoraFim")) Then
                ' A change to the start alone, on a record with no end, does not trigger a
                ' recalculation.
                blnAltera = False
            Else
                blnAltera = True
            End If
            Virgula = ","
        End If

        If dtDataHoraFim <> Nothing Then
            ' DataHoraFimOriginal keeps the row's current end. It takes the new end only when the
            ' row had no end or alterarHoraOriginal is set.
            SQLUpdPontoObras = SQLUpdPontoObras & Virgula & " DataHoraFimOriginal='" & Format(IIf(IsDBNull(dt.Rows(i)("DataHoraFim")) Or alterarHoraOriginal, dtDataHoraFim, dt.Rows(i)("DataHoraFim")), "yyyy-MM-dd HH:mm") & "'"
            SQLUpdPontoObras = SQLUpdPontoObras & ", DataHoraFim='" & Format(dtDataHoraFim, "yyyy-MM-dd HH:mm") & "'"
            ' PontoObrasLinhas is touched only when a new end is supplied.
            SQLUpdatePontoObrasLinhas = "Update PontoObrasLinhas Set PontoObrasLinhas.DataHoraFim='" & Format(dtDataHoraFim, "yyyy-MM-dd HH:mm") & "'"
            blnAltera = True
            Virgula = ","
        Else
            If Not IsDBNull(dt.Rows(i)("DataHoraFim")) Then
                ' Without a new end, the stored end feeds the hour calculation, so a closed record
                ' is still recalculated.
                dtDataHoraFim = dt.Rows(i)("DataHoraFim")
            End If
        End If
        If CodigoExtra <> 0 Then
            SQLUpdPontoObras = SQLUpdPontoObras & Virgula & " CodigoExtra=" & CodigoExtra
            blnAltera = True
            Virgula = ","
        End If
        ' Nothing is written unless an end is known, either passed in or stored. A record with no
        ' end is never updated by this function.
        If (blnAltera = True) And Not (dtDataHoraFim = Nothing) Then
            ' The original times fall back when missing: the original start uses the current
            ' start, and the original end uses the end chosen for this calculation.
            If IsDBNull(dt.Rows(i)("DataHoraIniOriginal")) Then
                dtIniObraAux = dt.Rows(i)("DataHoraInicio")
            Else
                dtIniObraAux = dt.Rows(i)("DataHoraIniOriginal")
            End If
            If IsDBNull(dt.Rows(i)("DataHoraFimOriginal")) Then
                dtFimObraAux = dtDataHoraFim
            Else
                dtFimObraAux = dt.Rows(i)("DataHoraFimOriginal")
            End If

            ' CalcHorasObras receives the new start if one was supplied, otherwise the stored
            ' start, plus the global rounding settings. The value dtSquare holds after the call is
            ' written to NumHoras.
            lngHoras = CalcHorasObras(dt.Rows(i)("NumeroEmpregado"), IIf(dtDataHoraInicio <> Nothing, dtDataHoraInicio, dt.Rows(i)("DataHoraInicio")), dtDataHoraFim, dt.Rows(i)("CodigoExtra"), dtArredondarExtrasPara, dtArredondarExtrasDepoisDe, dtIniObraAux, dtFimObraAux, dtSquare, blnArredondarEntradaSaidaDia)
            ' Durations are stored as a time on the 1899-12-30 base date and cut to whole minutes
            ' by the HH:mm format.
            SQLUpdPontoObras = SQLUpdPontoObras & Virgula & " NumeroHoras='1899-12-30 " & Format(lngHoras, "HH:mm") & "'"
            SQLUpdPontoObras = SQLUpdPontoObras & ", NumHoras='1899-12-30 " & Format(dtSquare, "HH:mm") & "'"
            lngNumeroEmpregado = dt.Rows(i)("NumeroEmpregado")
            ' The WHERE clause matches the stored start rather than the new one, because this same
            ' statement may change DataHoraInicio.
            SQLUpdPontoObras = SQLUpdPontoObras & " Where NumeroEmpregado=" & lngNumeroEmpregado & " And DataHoraInicio='" & Format(dt.Rows(i)("DataHoraInicio"), "yyyy-MM-dd HH:mm") & "'"
            If SQLUpdatePontoObrasLinhas <> "" Then
                SQLUpdatePontoObrasLinhas = SQLUpdatePontoObrasLinhas & " Where PontoObrasLinhas.NumeroEmpregado=" & lngNumeroEmpregado & " And PontoObrasLinhas.DataHoraInicio='" & Format(dt.Rows(i)("DataHoraInicio"), "yyyy-MM-dd HH:mm") & "'"
            End If
            If dtDataHoraInicioLinha <> Nothing Then
                ' When the start changes, the update runs only if no PontoObras row of this
                ' employee already starts at the new instant, the row itself included. So this
                ' path never writes a second record with an existing start.
                LigaPontoObras = "Select PontoObras.NumeroEmpregado From PontoObras Where PontoObras.NumeroEmpregado=" & lngNumeroEmpregado & " And PontoObras.DataHoraInicio='" & Format(dtDataHoraInicioLinha, "yyyy-MM-dd HH:mm") & "'"
                vOrigem = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(LigaPontoObras)
                If vOrigem & "" = "" Then
                    LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(SQLUpdPontoObras)
                End If
            Else
                LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(SQLUpdPontoObras)
            End If

            ' Lines are redistributed only when a new end was supplied and the computed hours are
            ' above zero.
            If SQLUpdatePontoObrasLinhas <> "" And lngHoras > Nothing Then
                ' começa por acertar os registos que contém horas
                SQLPontoObrasLinhas = "Select Count(PontoObrasLinhas.OrdemTrabalho) As NumeroObrasLinhas From PontoObrasLinhas Where PontoObrasLinhas.NumeroEmpregado=" & lngNumeroEmpregado & " And PontoObrasLinhas.DataHoraInicio='" & Format(dt.Rows(i)("DataHoraInicio"), "yyyy-MM-dd HH:mm") & "'"
                vResposta = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(SQLPontoObrasLinhas)
                Registo = Val(vResposta & "")
                ' Each line gets the total minutes divided by the line count, truncated. For
                ' example, 07:30 over 3 lines gives 150 minutes each; over 4 lines it gives 112
                ' minutes each and leaves 2 minutes unassigned. A count of 0 makes the conversion
                ' to Long fail, which sends control to the error handler.
                lngDuracaoHoraLinhas = Int(((Hour(lngHoras) * 60) + Minute(lngHoras)) / Registo)
                dtNumeroHorasLinhas = Nothing

                SQLPontoObrasLinhas = "Select PontoObrasLinhas.Contador From PontoObrasLinhas Where PontoObrasLinhas.NumeroEmpregado=" & lngNumeroEmpregado & " And PontoObrasLinhas.DataHoraInicio='" & Format(dt.Rows(i)("DataHoraInicio"), "yyyy-MM-dd HH:mm") & "'"
                rsHorasObra = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(SQLPontoObrasLinhas)

                ' The chain of lines starts at the record's stored start, not any new one. Lines
                ' are laid end to end in the order the reader returns them, since the query has no
                ' ORDER BY. Starting at 08:00 with 150 minutes each, the lines become 08:00–10:30,
                ' 10:30–13:00 and 13:00–15:30.
                dtIniObraMovAux = dt.Rows(i)("DataHoraInicio")
                For j = 0 To rsHorasObra.Rows.Count - 1
                    dtFimObraAux = DateAdd(DateInterval.Minute, lngDuracaoHoraLinhas, dtIniObraMovAux)
                    dtNumeroHorasLinhas = DateAdd(DateInterval.Minute, lngDuracaoHoraLinhas, #12:00:00 AM#)
                    dtNumeroHorasObrasLinhas = "1899-12-30 " & Format(dtNumeroHorasLinhas, "HH:mm")
                    ' Contador selects one line among those that share the same employee and
                    ' start.
                    vOrigem = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Update PontoObrasLinhas Set" & " PontoObrasLinhas.DataHoraIni='" & Format(dtIniObraMovAux, "yyyy-MM-dd HH:mm") & "'" & ", PontoObrasLinhas.DataHoraFim='" & Format(dtFimObraAux, "yyyy-MM-dd HH:mm") & "'" & ", PontoObrasLinhas.NumeroHoras='" & dtNumeroHorasObrasLinhas & "'" & " Where PontoObrasLinhas.NumeroEmpregado=" & lngNumeroEmpregado & " And PontoObrasLinhas.DataHoraInicio='" & Format(dt.Rows(i)("DataHoraInicio"), "yyyy-MM-dd HH:mm") & "'" & " And PontoObrasLinhas.Contador=" & rsHorasObra.Rows(j)("Contador"))
                    dtIniObraMovAux = dtFimObraAux
                Next
                rsHorasObra.Clear()
            End If
        End If
        alteraRegistoObra = True
        Exit Function
Erro_alteraRegistoObra:
        ' On error the function exits with its default False, after logging or showing the message
        ' according to MsgOk.
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", CStr(Now) & " alteraRegistoObra() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Exit Function
    End Function
    ''' <summary>
    ''' Returns True when the employee has a non-cancelled Ponto punch on DataHora's date whose
    ''' DataHoraHorario is strictly earlier than DataHora. It returns False when there is no such
    ''' punch or on error.
    ''' </summary>
    Public Function TemPontoMenor(ByVal lngNumeroEmpregado As Long, ByVal DataHora As Date) As Boolean
        Dim RsTemp As New DataTable
        Dim SQLTemp As String

        On Error GoTo Erro_TemPontoMenor

        TemPontoMenor = False
        SQLTemp = " SELECT Ponto.NumeroEmpregado, Ponto.DataHoraHorario FROM Ponto WHERE " & _
                        "Ponto.Anulado=0 And Ponto.NumeroEmpregado = " & Str(lngNumeroEmpregado) & " And " & _
                        "((Ponto.Data = '" & Format(DataHora, "yyyy-MM-dd") & "' And Ponto.DataHoraHorario < '" & Format(DataHora, "yyyy-MM-dd HH:mm:ss") & "') Or " & _
                        "(Ponto.Data = '" & Format(DataHora, "yyyy-MM-dd") & "' And Ponto.Data < '" & Format(DataHora, "yyyy-MM-dd") & "'))"
        RsTemp = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(SQLTemp)
        ' Any returned row is enough to give True; the number of rows and their contents are not
        ' inspected.
        If RsTemp.Rows.Count <> 0 Then TemPontoMenor = True
        RsTemp.Clear()
        Exit Function
Erro_TemPontoMenor:
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", CStr(Now) & " TemPontoMenor() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Exit Function
    End Function
    ''' <summary>
    ''' Same test as TemPontoMenor, except that a punch exactly at DataHora also counts.
    ''' </summary>
    Public Function TemPontoMenorouIgual(ByVal lngNumeroEmpregado As Long, ByVal DataHora As Date) As Boolean
        Dim RsTemp As New DataTable
        Dim SQLTemp As String

        On Error GoTo Erro_TemPontoMenorouIgual

        TemPontoMenorouIgual = False
        SQLTemp = " SELECT Ponto.NumeroEmpregado, Ponto.DataHoraHorario FROM Ponto WHERE " & _
                        "Ponto.Anulado=0 And Ponto.NumeroEmpregado = " & Str(lngNumeroEmpregado) & " And " & _
                        "((Ponto.Data = '" & Format(DataHora, "yyyy-MM-dd") & "' And Ponto.DataHoraHorario <= '" & Format(DataHora, "yyyy-MM-dd HH:mm:ss") & "') Or (Ponto.Data = '" & Format(DataHora, "yyyy-MM-dd") & "' And Ponto.Data < '" & Format(DataHora, "yyyy-MM-dd") & "' And Ponto.DataHoraHorario > '" & Format(DataHora, "yyyy-MM-dd HH:mm:ss") & "'))"
        RsTemp = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(SQLTemp)
        If RsTemp.Rows.Count <> 0 Then TemPontoMenorouIgual = True
        RsTemp.Clear()
        Exit Function
Erro_TemPontoMenorouIgual:
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", CStr(Now) & " TemPontoMenorouIgual() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Exit Function
    End Function
    ''' <summary>
    ''' The day filter uses Data and the time bound uses DataHora, independently of each other. A
    ''' Nothing DataHora returns False without running a query.
    ''' </summary>
    Public Function TemPontoMaiorouIgual(ByVal lngNumeroEmpregado As Long, ByVal Data As Date, ByVal DataHora As Date) As Boolean
        Dim RsTemp As New DataTable
        Dim SQLTemp As String
        On Error GoTo Erro_TemPontoMaiorouIgual
        TemPontoMaiorouIgual = False
        If DataHora = Nothing Then Exit Function
        SQLTemp = " SELECT Ponto.NumeroEmpregado, Ponto.DataHoraHorario FROM Ponto WHERE " & _
                        "Ponto.Anulado=0 And Ponto.NumeroEmpregado = " & Str(lngNumeroEmpregado) & " And Ponto.data = '" & Format(Data, "yyyy-MM-dd") & "'" & " And Ponto.DataHoraHorario >= '" & Format(DataHora, "yyyy-MM-dd HH:mm:ss") & "'"
        RsTemp = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(SQLTemp)
        If RsTemp.Rows.Count <> 0 Then TemPontoMaiorouIgual = True
        RsTemp.Clear()
        Exit Function
Erro_TemPontoMaiorouIgual:
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", CStr(Now) & " TemPontoMaiorouIgual() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Exit Function
    End Function
    ''' <summary>
    ''' Returns True only for an exact match to the second on DataHoraHorario, with the given
    ''' StatusEntradaSaida, among the employee's non-cancelled punches. Any date is searched, not
    ''' only one day.
    ''' </summary>
    Public Function TemPontoDatahora(ByVal lngNumeroEmpregado As Long, ByVal DataHora As Date, ByVal intStatusEntradaSaida As Integer) As Boolean
        Dim RsTemp As New DataTable
        Dim SQLTemp As String
        On Error GoTo Erro_TemPontoDatahora
        TemPontoDatahora = False
        SQLTemp = " SELECT Ponto.NumeroEmpregado, Ponto.DataHoraHorario FROM Ponto WHERE " & _
                        "Ponto.Anulado=0 And Ponto.NumeroEmpregado = " & Str(lngNumeroEmpregado) & " And Ponto.DataHoraHorario = '" & Format(DataHora, "yyyy-MM-dd HH:mm:ss") & "'" & " And Ponto.StatusEntradaSaida = " & intStatusEntradaSaida
        RsTemp = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(SQLTemp)
        If RsTemp.Rows.Count <> 0 Then TemPontoDatahora = True
        RsTemp.Clear()
        Exit Function
Erro_TemPontoDatahora:
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", CStr(Now) & " TemPontoDatahora() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Exit Function
    End Function
End Module
