' Offsets an employee's absence hours against pending overtime in the HorasEmpregado table, and
' runs the end-of-day (Periodo 3) absence rules from the Atrasos table. Date literals use quote
' delimiters with SQL Server-style DateDiff when BaseSqlCronos is set, and Access-style #
' delimiters otherwise. All reads and writes go through LigacaoFastOLEDB. CompensacaoMensalAnual
' first sums the overtime and returns early if it cannot cover the absence. Otherwise it uses the
' overtime records in order, splitting the last one. FaltaFimDia sends two rule queries to
' CalcFaltaFimDia: one for the follow-on absence code and one for every other code.
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.OLEDB

Partial Module Processamento

    ''' <summary>
    ''' Offsets absence hours (dtHorasFalta) against the employee's unvalidated, unjustified
    ''' overtime of one CodigoExtra. It returns the overtime total only when that total is short.
    ''' Otherwise it returns the default Date. An error is logged and passed on to the caller.
    ''' </summary>
    Public Function CompensacaoMensalAnual(ByVal lngNumeroEmpregado As Long _
                                     , ByVal dtInicioFalta As Date _
                                     , ByVal dtHorasFalta As Date _
                                     , ByVal intCodigoFalta As Integer _
                                     , ByVal dtdataInicioProc As Date _
                                     , ByVal dtDataFimProc As Date _
                                     , ByVal intJustificacaoExtra As Integer _
                                     , ByVal CodigoExtraCompensacao As Integer _
                                     , ByVal AlterarFalta As Boolean _
                                     , ByVal dblAtrasos As Boolean _
                                     , ByVal intHorariosTipoCompensacao As Integer _
                                     ) As Date
        On Error GoTo TrataErro
        Dim booOk As Boolean
        Dim dtExtra As Date
        Dim dtExtra1 As Date
        ' dtAcumula starts at the default Date (zero time) and adds up the absence hours covered
        ' so far. It later sets the new length of the absence record.
        Dim dtAcumula, dtAcumulaAux As Date
        Dim TabExtras As New DataTable
        Dim rsEmpregado As New DataTable
        Dim strSql As String
        Dim i As Integer
        Dim NReg As Integer
        ' Only the elements (1,1) and (1,2) are used: the split point and the original end of the
        ' record being split.
        Dim datas(1, 2) As DateTime
        Dim strVirgula As String

        Dim sSql As String
        Dim v_sqlPedido As String
        Dim strDataIniFalta As String

        If BaseSqlCronos <> "" Then
            strVirgula = "'"
        Else
            strVirgula = "#"
        End If

        Dim dFim As DateTime

        ' Mode 0 sums overtime over the whole processing period. Any other mode stops the sum at
        ' the absence's own date, so overtime after the absence does not count toward the total.
        If intHorariosTipoCompensacao = 0 Then
            strDataIniFalta = " HorasEmpregado.Data >= " & strVirgula & Format(dtdataInicioProc, "yyyy-MM-dd") & strVirgula & " And HorasEmpregado.Data <= " & strVirgula & Format(dtDataFimProc, "yyyy-MM-dd") & strVirgula
        Else
            strDataIniFalta = " HorasEmpregado.Data >= " & strVirgula & Format(dtdataInicioProc, "yyyy-MM-dd") & strVirgula & " And HorasEmpregado.Data <= " & strVirgula & Format(dtInicioFalta, "yyyy-MM-dd") & strVirgula
        End If

        If BaseSqlCronos <> "" Then
            ' SQL Server stores times as datetimes on the 1899-12-30 base, so each time becomes
            ' minutes from that base before summing. A time of 01:30 adds 90.
            v_sqlPedido = "SELECT Sum(Case When not HorasEmpregado.Horas Is Null Then abs(DateDiff(minute ,'1899-12-30',HorasEmpregado.Horas)) end) As TotalHoras FROM HorasEmpregado WHERE HorasEmpregado.TipoHora in(2,3) And HorasEmpregado.JustificacaoExtra Is Null And (HorasEmpregado.Validado = 0 Or HorasEmpregado.Validado Is Null) AND HorasEmpregado.NumeroEmpregado = " & Str(lngNumeroEmpregado) & " And " & strDataIniFalta & " And HorasEmpregado.CodigoExtra=" & CodigoExtraCompensacao
        Else
            ' Access date values are day fractions, so they can be summed directly.
            v_sqlPedido = "SELECT Sum(iif(not HorasEmpregado.Horas Is Null ,HorasEmpregado.Horas)) As TotalHoras FROM HorasEmpregado WHERE HorasEmpregado.TipoHora in(2,3) And HorasEmpregado.JustificacaoExtra Is Null And (HorasEmpregado.Validado = 0 Or HorasEmpregado.Validado Is Null) AND HorasEmpregado.NumeroEmpregado = " & Str(lngNumeroEmpregado) & " And " & strDataIniFalta & " And HorasEmpregado.CodigoExtra=" & CodigoExtraCompensacao
        End If

        rsEmpregado = LigacaoFastOLEDB.FastExecReader(v_sqlPedido)

        If rsEmpregado.Rows.Count > 0 Then
            If IsDBNull(rsEmpregado.Rows(0)("TotalHoras")) Then
                dtExtra = Nothing
            Else
                If rsEmpregado.Rows(0)("TotalHoras") > (0) Then
                    ' The SQL minute total goes back onto the 1899-12-30 base, so both back ends
                    ' give dtExtra as a time value. If the sum is null or not positive, dtExtra
                    ' stays the default Date.
                    dtExtra = CDate(IIf(BaseSqlCronos <> "", DateAdd(DateInterval.Minute, CDbl(rsEmpregado.Rows(0)("TotalHoras")), CDate("1899-12-30")), rsEmpregado.Rows(0)("TotalHoras")))
                End If
            End If
        End If
        rsEmpregado.Clear()

        ' With no usable overtime, dtExtra is the default Date, which is below any non-zero
        ' absence, so the default Date is returned here as well.
        If dtExtra < dtHorasFalta Then
            Return dtExtra
        End If

        ' This uses the full processing period in every mode. The join orders records by the
        ' grade's OrdemCompensacao first, then by date, with later starts first within a date.
        strSql = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, " & _
                 "HorasEmpregado.CodigoExtra, HorasEmpregado.TipoHora, HorasEmpregado.JustificacaoExtra, HorasEmpregado.CodigoFalta" & _
                 " FROM HorasEmpregado INNER JOIN EspecialidadesEscaloes ON HorasEmpregado.CodigoExtra = EspecialidadesEscaloes.Escalao" & _
                 " WHERE HorasEmpregado.TipoHora in(2,3) AND HorasEmpregado.JustificacaoExtra Is Null And (HorasEmpregado.Validado = 0 Or HorasEmpregado.Validado Is Null)" & _
                 " AND HorasEmpregado.NumeroEmpregado = " & Str(lngNumeroEmpregado) & _
                 " And HorasEmpregado.Data >= " & strVirgula & Format(dtdataInicioProc, "yyyy-MM-dd") & strVirgula & _
                 " And HorasEmpregado.Data <= " & strVirgula & Format(dtDataFimProc, "yyyy-MM-dd") & strVirgula & _
                 " And HorasEmpregado.CodigoExtra=" & CodigoExtraCompensacao & _
                 " ORDER BY EspecialidadesEscaloes.OrdemCompensacao, HorasEmpregado.Data, HorasEmpregado.DataInicio DESC"

        rsEmpregado = LigacaoFastOLEDB.FastExecReader(strSql)

        i = 1
        NReg = 0

        ' The loop stops when the records run out or the remaining absence reaches zero.
        While NReg < rsEmpregado.Rows.Count And dtHorasFalta > Date.MinValue

            ' When dblAtrasos is set, records are used only while the remaining overtime still
            ' covers the remaining absence. Otherwise every record is tried.
            If IIf(dblAtrasos, dtExtra >= dtHorasFalta, True) Then

                ' dtExtra1 is what would be left of this record after the absence, found by
                ' SomaHoras with -1. Format keeps only the absence's hours and minutes.
                dtExtra1 = FuncoesWeb.SomaHoras(CDate(rsEmpregado.Rows(NReg)("Horas")), CDate(Format(dtHorasFalta, "HH:mm")), -1)
                ' A record shorter than the absence is used whole. An equal or longer record goes
                ' to the split branch, so an exact match leaves a zero-length remainder.
                If rsEmpregado.Rows(NReg)("Horas") < dtHorasFalta Then

                    ' Setting JustificacaoExtra takes the record out of both queries above, which
                    ' only read rows where it is null. The row is matched by TipoHora, employee
                    ' and DataInicio.
                    sSql = "Update HorasEmpregado Set HorasEmpregado.CodigoFalta=" & CStr(intCodigoFalta) & "," _
                        & " HorasEmpregado.JustificacaoExtra=" & CStr(intJustificacaoExtra) _
                        & " Where HorasEmpregado.TipoHora=" & rsEmpregado.Rows(NReg)("TipoHora") & " And HorasEmpregado.NumeroEmpregado = " & rsEmpregado.Rows(NReg)("NumeroEmpregado") _
                        & " And HorasEmpregado.DataInicio = " & strVirgula & Format(rsEmpregado.Rows(NReg)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & strVirgula

                    Dim NRegistos As Long = LigacaoFastOLEDB.FastExecNonQuery(sSql)
                    ' All three running totals move by the whole record's hours.
                    dtExtra = FuncoesWeb.SomaHoras(dtExtra, CDate(rsEmpregado.Rows(NReg)("Horas")), -1)
                    dtHorasFalta = FuncoesWeb.SomaHoras(dtHorasFalta, CDate(rsEmpregado.Rows(NReg)("Horas")), -1)
                    dtAcumula = FuncoesWeb.SomaHoras(dtAcumula, CDate(rsEmpregado.Rows(NReg)("Horas")), 1)
                Else
                    ' The split point is DataInicio plus the remaining absence. A record from
                    ' 08:00 to 11:00 (03:00) against a 01:00 absence splits at 09:00, and dtExtra1
                    ' is 02:00.
                    datas(1, 1) = FuncoesWeb.SomaHoras(CDate(rsEmpregado.Rows(NReg)("DataInicio")), CDate(Format(dtHorasFalta, "HH:mm")), 1)
                    datas(1, 2) = rsEmpregado.Rows(NReg)("DataFim")

                    dFim = CDate(Format(datas(1, 1), "yyyy-MM-dd HH:mm:ss"))
                    ' This is the part of the record used for the absence: 03:00 less 02:00 gives
                    ' 01:00 in the example.
                    dtAcumulaAux = FuncoesWeb.SomaHoras(rsEmpregado.Rows(NReg)("Horas"), dtExtra1, -1)

                    Dim strHoras As String
                    strHoras = Format(dtAcumulaAux, "HH:mm")
                    ' SQL datetime columns need the base date in front of a bare time.
                    If Principal.BaseSqlCronos <> "" Then
                        strHoras = "1899-12-30 " & strHoras
                    End If

                    ' The original record shrinks to the used part (08:00–09:00, 01:00) and is
                    ' marked with the absence code and justification.
                    sSql = "Update HorasEmpregado Set HorasEmpregado.CodigoFalta=" & CStr(intCodigoFalta) & "," _
                        & " HorasEmpregado.JustificacaoExtra=" & CStr(intJustificacaoExtra) & "," _
                        & " HorasEmpregado.DataFim=" & strVirgula & Format(dFim, "yyyy-MM-dd HH:mm:ss") & strVirgula & "," _
                        & " HorasEmpregado.Horas=" & strVirgula & strHoras & strVirgula _
                        & " Where HorasEmpregado.TipoHora = " & rsEmpregado.Rows(NReg)("TipoHora") & " And HorasEmpregado.NumeroEmpregado = " & rsEmpregado.Rows(NReg)("NumeroEmpregado") _
                        & " And HorasEmpregado.DataInicio = " & strVirgula & Format(rsEmpregado.Rows(NReg)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & strVirgula

                    Dim NRegistos As Long = LigacaoFastOLEDB.FastExecNonQuery(sSql)
                    dtAcumula = FuncoesWeb.SomaHoras(dtAcumula, FuncoesWeb.SomaHoras(CDate(rsEmpregado.Rows(NReg)("Horas")), dtExtra1, -1), 1)
                    ' The unused remainder (09:00–11:00, 02:00) is added as a new record with 2 as
                    ' its type and the same CodigoExtra. No justification is passed, so it stays
                    ' available for later compensation.
                    booOk = InserirHorasEmpregado(rsEmpregado.Rows(NReg)("NumeroEmpregado"),
                                                 rsEmpregado.Rows(NReg)("Data"),
                                                  datas(1, 1),
                                                  datas(1, 2),
                                                  dtExtra1,
                                                  2,
                                                  rsEmpregado.Rows(NReg)("CodigoExtra"))

                    ' Clearing the absence ends the loop, because this record covered all of it.
                    dtHorasFalta = Nothing

                    ' *** Grava Codigo Falta ***
                    If AlterarFalta = True Then
                        ' When requested, the absence row itself (TipoHora 1 at dtInicioFalta) is
                        ' also given the absence code. The result is not used.
                        If AlteraCampoTabela("HorasEmpregado", "CodigoFalta", intCodigoFalta, "HorasEmpregado.TipoHora = 1 And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.DataInicio = " & strVirgula & Format(dtInicioFalta, "yyyy-MM-dd HH:mm:ss") & strVirgula) Then
                        End If

                    End If
                End If

            End If
            NReg = NReg + 1
            i = i + 1
        End While

        rsEmpregado.Clear()

        ' This runs only without dblAtrasos, when the records ran out before the absence was fully
        ' covered.
        If dblAtrasos = False And dtHorasFalta > Date.MinValue Then

            ' The delimiter is chosen again here from BaseAccessCronos instead of BaseSqlCronos.
            strVirgula = IIf(Principal.BaseAccessCronos <> "", "#", "'")
            ' The absence record is cut down to the covered part. It now ends at dtInicioFalta
            ' plus dtAcumula, with Horas set to dtAcumula.
            sSql = "Update HorasEmpregado Set DataFim=" & strVirgula & Format(FuncoesWeb.SomaHoras(dtInicioFalta, dtAcumula, 1), "yyyy-MM-dd HH:mm") & strVirgula & ", Horas='" & IIf(Principal.BaseSqlCronos <> "", "1899-12-30 ", "") & Format(dtAcumula, "HH:mm") & "' Where TipoHora=1 And NumeroEmpregado=" & lngNumeroEmpregado & " And DataInicio=" & strVirgula & Format(dtInicioFalta, "yyyy-MM-dd HH:mm") & strVirgula
            LigacaoFastOLEDB.FastExecNonQuery(sSql)
            ' The uncovered rest gets its own record, starting where the shortened absence ends
            ' and lasting dtHorasFalta. It passes 1, 0, intCodigoFalta and -1.
            InserirHorasEmpregado(lngNumeroEmpregado, dtInicioFalta.Date, FuncoesWeb.SomaHoras(dtInicioFalta, dtAcumula, 1), FuncoesWeb.SomaHoras(FuncoesWeb.SomaHoras(dtInicioFalta, dtAcumula, 1), dtHorasFalta, 1), dtHorasFalta, 1, 0, intCodigoFalta, -1)

        End If

' Reaching here returns the default Date, the result for an absence that passed the overtime-total
' check.
Fim:
        Exit Function

TrataErro:
        Dim Erro As Exception = Err.GetException()
        ' With MsgOk at 0, the error is only appended to ErrosWS.txt; otherwise it is shown in a
        ' message box.
        If (MsgOk = 0) Then
            GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " CompensacaoMensalAnual(). ")
        Else
            MsgBox(Err.Description)
        End If
        ' The error is passed on, so the caller does not read the default Date as a full
        ' compensation.
        Throw Erro

    End Function

    ''' <summary>
    ''' Applies the active Periodo 3 absence rules to an employee range and date range, in two
    ''' passes through CalcFaltaFimDia.
    ''' </summary>
    Public Function FaltaFimDia(ByVal NumeroEmpregadoIni As Long, ByVal NumeroEmpregadoFim As Long, ByVal dtDataInicio As DateTime, ByVal dtDataFim As DateTime) As Boolean
        Dim codigoFalta As Integer
        Dim rs As New DataTable
        On Error GoTo TrataErro

        Dim strQuery As String

        ' Nothing else assigns the result, so every path returns True.
        FaltaFimDia = True

        ' GROUP BY gives each follow-on absence code once, but only the first row returned is
        ' used.
        strQuery = "SELECT Atrasos.AposCodigoFalta" & _
                   " FROM Atrasos Where Atrasos.Activo<>0 And Atrasos.Periodo=3 AND Atrasos.AposCodigoFalta > 0 " & _
                   " GROUP BY Atrasos.AposCodigoFalta"

        rs = LigacaoFastOLEDB.FastExecReader(strQuery)

        If rs.Rows.Count > 0 Then
            codigoFalta = rs.Rows(0)("AposCodigoFalta")
            rs.Clear()

            ' If Atrasos has no Grupo column, a constant 0 takes its place, so the rows keep the
            ' same shape for CalcFaltaFimDia.
            If TemCampo("Atrasos", "Grupo") = True Then
                strQuery = "SELECT Atrasos.Grupo, Atrasos.CodigoFalta, Faltas.Descricao, Atrasos.AtrasoDe, Atrasos.AtrasoAte," & _
                           " Atrasos.CodigoExtra, Atrasos.CreditoMensal, Atrasos.Tipo, Atrasos.AposCodigoFalta," & _
                           " Atrasos.JustificacaoExtra, Atrasos.Periodo" & _
                           " FROM Atrasos, Faltas Where Atrasos.Activo<>0 And Atrasos.Periodo=3 And Atrasos.CodigoFalta = " & _
                           Str(codigoFalta) & " AND " & _
                           " Faltas.CodigoFalta = Atrasos.CodigoFalta ORDER BY Atrasos.Tipo, Atrasos.AtrasoDe, Atrasos.AtrasoAte"
            Else
                strQuery = "SELECT 0 As Grupo, Atrasos.CodigoFalta, Faltas.Descricao, Atrasos.AtrasoDe, Atrasos.AtrasoAte," & _
                           " Atrasos.CodigoExtra, Atrasos.CreditoMensal, Atrasos.Tipo, Atrasos.AposCodigoFalta," & _
                           " Atrasos.JustificacaoExtra, Atrasos.Periodo" & _
                           " FROM Atrasos, Faltas Where Atrasos.Activo<>0 And Atrasos.Periodo=3 And Atrasos.CodigoFalta = " & _
                           Str(codigoFalta) & " AND " & _
                           " Faltas.CodigoFalta = Atrasos.CodigoFalta ORDER BY Atrasos.Tipo, Atrasos.AtrasoDe, Atrasos.AtrasoAte"
            End If
            ' Rules whose own code is the follow-on code run first, before the other rules.
            CalcFaltaFimDia(strQuery, NumeroEmpregadoIni, NumeroEmpregadoFim, dtDataInicio, dtDataFim)
        End If

        rs.Clear()
        ' When no follow-on code was found, codigoFalta stays 0, so this pass takes every active
        ' Periodo 3 rule whose code is not 0. This query has no Grupo column.
        strQuery = "SELECT Atrasos.CodigoFalta, Faltas.Descricao, Atrasos.AtrasoDe, Atrasos.AtrasoAte," & _
                   " Atrasos.CodigoExtra, Atrasos.CreditoMensal, Atrasos.Tipo, Atrasos.AposCodigoFalta," & _
                   " Atrasos.JustificacaoExtra, Atrasos.Periodo" & _
                   " FROM Atrasos, Faltas Where Atrasos.Activo<>0 And Atrasos.Periodo=3 And Atrasos.CodigoFalta <> " & _
                   Str(codigoFalta) & " And " & _
                   " Faltas.CodigoFalta = Atrasos.CodigoFalta ORDER BY Atrasos.Tipo, Atrasos.AtrasoDe, Atrasos.AtrasoAte"

        CalcFaltaFimDia(strQuery, NumeroEmpregadoIni, NumeroEmpregadoFim, dtDataInicio, dtDataFim)

Fim:
        Exit Function

TrataErro:
        ' These two error numbers skip the failing statement and go on with the next one.
        If (Err.Number = 3022) Or Err.Number = 3146 Then
            Resume Next
        End If

        If (MsgOk = 0) Then
            GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " CalcAtrasos(). ")
        Else
            MsgBox(Err.Description)
        End If
        ' Other errors end the function after logging, and it still returns True.
        Resume Fim
    End Function


End Module
