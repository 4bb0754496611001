' Two maintenance routines over the timekeeping tables, each building SQL text for the shared
' OLEDB helper. The first finds unconfirmed absence and overtime rows in HorasEmpregado for an
' employee and date range, then deletes them one key at a time. The second adds one row per
' calendar day to DiasProcessamento, skipping days already there and choosing which days to add
' from the holiday flags. Both read BaseSqlCronos to pick the date-literal delimiter: a quote when
' it is set, "#" otherwise. Both read MsgOk to choose between logging errors to ErrosWS.txt and
' showing a message box.
Partial Module Processamento
    Public Sub EliminarFaltasExtrasNaoConfirmadas(ByVal TipoBaseDados As String, ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, ByVal VarDataIni As Date, ByVal VarDataFim As Date)
        Dim dtAux As New DataTable
        Dim strSQL As String
        Dim intLinhas As Integer
        Dim strAux2 As String
        Dim delimitador As String
        On Error GoTo TrataErro

        If BaseSqlCronos <> "" Then delimitador = "'" Else delimitador = "#"

        If BaseSqlCronos <> "" Then
            strAux2 = ""
            ' Collects the absence codes whose type is in the listed set into one comma-separated
            ' string, e.g. codes 3 and 9 give "3, 9".
            strSQL = "SELECT Faltas.CodigoFalta FROM Faltas WHERE Faltas.TipoFalta in(4,6,7,8,11)"
            dtAux = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSQL)
            intLinhas = 0
            While (intLinhas < dtAux.Rows.Count)
                strAux2 = strAux2 & IIf(strAux2 <> "", ", ", "") & dtAux.Rows(intLinhas).Item("CodigoFalta")
                intLinhas += 1
            End While
            dtAux.Clear()
            ' With BaseSqlCronos set, only employees whose Pessoal.Processar is non-zero are
            ' selected, and the absence codes from the list above qualify only while RegistadoPor
            ' is null.
            strSQL = "Select HorasEmpregado.NumeroEmpregado, " _
                     & "HorasEmpregado.TipoHora, " _
                     & "HorasEmpregado.DataInicio " _
                     & "FROM HorasEmpregado " _
                     & "WHERE HorasEmpregado.NumeroEmpregado IN (SELECT Pessoal.NumeroEmpregado FROM Pessoal WHERE Pessoal.Processar <> 0) And HorasEmpregado.TipoHora In(0,1,2,3,4) AND (HorasEmpregado.CodigoFalta Is null " & _
                     IIf(strAux2 <> "", " OR (HorasEmpregado.CodigoFalta in(" & strAux2 & ") And HorasEmpregado.RegistadoPor Is Null))", ")") & _
                     " And ((HorasEmpregado.RegistadoPor Is Null And HorasEmpregado.Validado Is Null) Or (HorasEmpregado.CodigoFalta Is null And HorasEmpregado.CodigoExtra Is null ))" & _
                     " And HorasEmpregado.Importado Is Null" & _
                     " And (HorasEmpregado.JustificacaoExtra Is null OR (not HorasEmpregado.JustificacaoExtra Is Null And HorasEmpregado.RegistadoPor Is Null))" & _
                     " And HorasEmpregado.NumeroEmpregado >= " & EmpregadoIni & _
                     " And HorasEmpregado.NumeroEmpregado <= " & EmpregadoFim & _
                     " And HorasEmpregado.Data >= " & delimitador & Format(VarDataIni, "yyyy-MM-dd") & delimitador & " And HorasEmpregado.Data <= " & delimitador & Format(VarDataFim, "yyyy-MM-dd") & delimitador
        Else
            ' Without BaseSqlCronos, the filter works on a derived table joined to Faltas, so
            ' TipoFalta and Funcao can be tested directly: type 1 and Funcao > 0 qualify only when
            ' RegistadoPor is null.
            strSQL = "Select qryHorasEmpregado.NumeroEmpregado, " _
                     & "qryHorasEmpregado.TipoHora, " _
                     & "qryHorasEmpregado.DataInicio " _
                     & "FROM (SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.TipoHora, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, " _
                     & "HorasEmpregado.CodigoFalta, HorasEmpregado.CodigoExtra, " _
                     & "HorasEmpregado.JustificacaoExtra, HorasEmpregado.Data, " _
                     & "Faltas.TipoFalta, Faltas.Funcao, HorasEmpregado.RegistadoPor, HorasEmpregado.Validado " _
                     & "FROM Faltas RIGHT JOIN HorasEmpregado ON Faltas.CodigoFalta = HorasEmpregado.CodigoFalta " _
                     & "WHERE HorasEmpregado.TipoHora In(0,1,2,3,4) And HorasEmpregado.NumeroEmpregado>=1 " _
                     & "And ((HorasEmpregado.RegistadoPor Is Null And HorasEmpregado.Validado Is Null And HorasEmpregado.Importado Is Null) Or (HorasEmpregado.CodigoFalta Is null And HorasEmpregado.TipoHora = 1))" _
                     & ") As qryHorasEmpregado " _
                     & "Where (qryHorasEmpregado.CodigoFalta Is null OR qryHorasEmpregado.TipoFalta in(4,6,7,8,11) OR (qryHorasEmpregado.TipoFalta =1 And qryHorasEmpregado.RegistadoPor Is Null) OR (qryHorasEmpregado.Funcao > 0 And qryHorasEmpregado.RegistadoPor Is Null)) " _
                     & "And (qryHorasEmpregado.JustificacaoExtra Is null OR (not qryHorasEmpregado.JustificacaoExtra Is Null And qryHorasEmpregado.RegistadoPor Is Null)) " _
                     & "And qryHorasEmpregado.NumeroEmpregado >= " & EmpregadoIni & " And qryHorasEmpregado.NumeroEmpregado <= " & EmpregadoFim _
                     & " And qryHorasEmpregado.Data >= " & delimitador & Format(VarDataIni, "yyyy-MM-dd") & delimitador & " And qryHorasEmpregado.Data <= " & delimitador & Format(VarDataFim, "yyyy-MM-dd") & delimitador
        End If
        ' Each selected row is deleted by employee, hour type and start time, with the time
        ' formatted to the second. A delete can remove several rows that share those three values,
        ' and a repeated key later in the loop then matches nothing.
        dtAux = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSQL)
        intLinhas = 0
        While (intLinhas < dtAux.Rows.Count)
            Call LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Delete From HorasEmpregado Where HorasEmpregado.NumeroEmpregado=" & dtAux.Rows(intLinhas).Item("NumeroEmpregado") & " And TipoHora=" & dtAux.Rows(intLinhas).Item("TipoHora") & " And DataInicio=" & delimitador & Format(dtAux.Rows(intLinhas).Item("DataInicio"), "yyyy-MM-dd HH:mm:ss") & delimitador)
            intLinhas = intLinhas + 1
        End While
        dtAux.Clear()

        Exit Sub
' An error stops the loop where it happened, and rows already deleted stay deleted. The caller
' gets no status, because the Sub returns normally after the log line or message box.
TrataErro:
        If MsgOk = False Then
            Call LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " EliminarFaltasExtrasNaoConfirmadas() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Sub

    ''' <summary>
    ''' Returns True unless the error handler reaches its final branch. Error numbers 3022, 3146 and
    ''' 5 only resume at the next statement, so they do not change the result.
    ''' </summary>
    Public Function DiasProcessamento(ByVal dtDataIni As Date, ByVal dtDataFim As Date, ByVal TodosOsDias As Boolean, ByVal intlock As Integer, ByVal strZonaTerritorial As String, ByVal Feriados As Boolean, ByVal EliminarRegistosAlteriores As Boolean, ByVal intAno As Integer, ByVal intMes As Integer) As Boolean
        Dim dtAux As New DataTable
        Dim dtDia As Date
        Dim bolFeriado As Boolean
        Dim intDSemana As Integer
        Dim dtHora As Date
        Dim DtAux1 As New DataTable

        On Error GoTo TrataErro

        ' Set here; only the error path below turns it to False after the error is logged.
        DiasProcessamento = True

        ' CDate(Nothing) is the minimum Date value, so an unset start date ends the function at
        ' once with the result still True.
        If dtDataIni = CDate(Nothing) Then Exit Function

        Dim delimitador As String
        If BaseSqlCronos <> "" Then delimitador = "'" Else delimitador = "#"

        ' Reads the day-boundary time from configuration row Codigo=1, passing a noon literal as
        ' the fourth argument. It is stored below as "HH:mm", e.g. "12:00".
        dtHora = CDate(LordaVex.FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "FronteiraInicioFimDia", "Codigo=1", "#12:00:00 PM#"))

        ' When set, every existing day row is removed first, so the loop below rebuilds the table
        ' for the whole range.
        If EliminarRegistosAlteriores = True Then
            dtAux = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Delete from DiasProcessamento")
        End If

        Dim strSql As String = "SELECT DiasProcessamento.Dia, DiasProcessamento.FronteiraInicioFimDia, DiasProcessamento.DiadeSemana, DiasProcessamento.Ano, DiasProcessamento.Mes " _
            & "FROM DiasProcessamento"
        dtAux = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)

        If dtDataIni > CDate(Nothing) Then
            dtDia = dtDataIni
        Else
            dtDia = CDate(DateSerial(Year(Now), 1, 1))
        End If
        ' Walks one day at a time up to and including dtDataFim. A start date after the end date
        ' inserts nothing.
        While dtDia <= dtDataFim
            bolFeriado = False
            ' Concatenating "" turns a missing result into an empty string, so only days not yet
            ' stored go on to the insert logic.
            If LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar("Select DiasProcessamento.Dia From DiasProcessamento Where DiasProcessamento.Dia=" & delimitador & Format(dtDia, "yyyy-MM-dd") & delimitador) & "" = "" Then
                If TodosOsDias = True Then
                    If DiaFeriado(dtDia, strZonaTerritorial) = True Then
                        intDSemana = -1
                    Else
                        intDSemana = Weekday(dtDia)
                    End If
                    DtAux1 = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Insert Into DiasProcessamento(Dia, FronteiraInicioFimDia, DiadeSemana, Ano, Mes) Values('" & Format(dtDia, "yyyy-MM-dd") & "', '" & Format(dtHora, "HH:mm") & "', " & intDSemana & ", " & intAno & ", " & intMes & ")")
                Else
                    If Feriados = True Then
                        bolFeriado = DiaFeriado(dtDia, strZonaTerritorial)
                    End If
                    If bolFeriado = True And Feriados = True Then
                        DtAux1 = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Insert Into DiasProcessamento(Dia, FronteiraInicioFimDia, DiadeSemana, Ano, Mes) Values('" & Format(dtDia, "yyyy-MM-dd") & "', '" & Format(dtHora, "HH:mm") & "', -1, 0, 0)")
                    Else
                        If bolFeriado = False And Feriados = False Then
                            DtAux1 = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Insert Into DiasProcessamento(Dia, FronteiraInicioFimDia, DiadeSemana, Ano, Mes) Values('" & Format(dtDia, "yyyy-MM-dd") & "', '" & Format(dtHora, "HH:mm") & "', " & Weekday(dtDia) & ", 0, 0)")
                        End If
                    End If
                End If
            End If
            dtDia = DateAdd(DateInterval.Day, 1, dtDia)
        End While
        dtAux.Clear()
        Exit Function
TrataErro:
        ' Resume Next continues after the failing statement, so one rejected insert does not stop
        ' the remaining days.
        If Err.Number = 3022 Or Err.Number = 3146 Or Err.Number = 5 Then
            Resume Next
        End If
        If MsgOk = False Then
            Call LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " DiasProcessamento() Erro nº " & Err.Number & " " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        ' Reached only for errors not resumed above. The function returns False after the error
        ' has been logged or shown.
        DiasProcessamento = False
        Exit Function
    End Function

End Module
