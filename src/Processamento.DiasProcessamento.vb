' Prepares the tables for a processing run over a date range. EliminarFaltasExtrasNaoConfirmadas
' first selects unconfirmed absence and extra-hour rows in HorasEmpregado for a range of employees
' and dates, then deletes each one by employee, hour type and start time. DiasProcessamento adds
' one DiasProcessamento row per day in a range and skips days already stored, so a rerun only
' fills gaps. Both routines build date literals with a quote delimiter when BaseSqlCronos is set
' and a hash delimiter otherwise. Errors go to ErrosWS.txt when MsgOk is 0 and to a message box
' otherwise.
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.OLEDB

Partial Module Processamento

    ''' <summary>
    ''' Has no return value; any error jumps to the handler and ends the deletion loop, and rows
    ''' already deleted by then stay deleted.
    ''' </summary>
    Public Sub EliminarFaltasExtrasNaoConfirmadas(ByVal TipoBaseDados As String, ByVal EmpregadoIni As Long, EmpregadoFim As Long, _
                                                ByVal VarDataIni As Date, ByVal VarDataFim As Date)

        Dim RsHoras As New DataTable
        Dim i As Integer
        Dim StrFaltas As String
        Dim MySQl As String
        Dim Aspas As String

        On Error GoTo EliminarFaltasExtrasNaoConfirmadas_Error

        ' With BaseSqlCronos set, a day is written between single quotes in yyyy-MM-dd form;
        ' otherwise the same text is written between hash signs.
        If BaseSqlCronos <> "" Then
            Aspas = "'"
        Else
            Aspas = "#"
        End If

        'Efectua-se uma correcção para eliminar todas as faltas e extras não confirmados no processamento anterior
        'De forma a que não sejam processados

        If BaseSqlCronos <> "" Then
            ' Collects the absence codes whose TipoFalta is in the listed set as a comma list. For
            ' example, codes 3 and 7 give "3, 7".
            StrFaltas = ""
            MySQl = "SELECT Faltas.CodigoFalta"
            MySQl = MySQl & " FROM Faltas"
            MySQl = MySQl & " WHERE Faltas.TipoFalta in(4, 6, 7, 8, 9, 11)"
            RsHoras = LigacaoFastOLEDB.FastExecReader(MySQl)

            For i = 0 To RsHoras.Rows.Count - 1
                ' The IIf adds a separator only once the list already holds a code, so the list
                ' never begins with a comma.
                StrFaltas = StrFaltas & IIf(StrFaltas = "", "", ", ") & RsHoras.Rows(i).Item("CodigoFalta")
            Next
            RsHoras.Clear()

            ' When StrFaltas is empty, the IIf below only closes the parenthesis, so the code test
            ' becomes just CodigoFalta Is null. On this path only employees with Processar <> 0
            ' are included.
            MySQl = "Select HorasEmpregado.NumeroEmpregado, HorasEmpregado.TipoHora, HorasEmpregado.DataInicio" & _
            " FROM HorasEmpregado" & _
            " WHERE HorasEmpregado.NumeroEmpregado IN (SELECT Pessoal.NumeroEmpregado" & _
            " FROM Pessoal" & _
            " WHERE Pessoal.Processar <> 0)" & _
            " And HorasEmpregado.TipoHora In(0,1,2,3,4)" & _
            " AND (HorasEmpregado.CodigoFalta Is null " & _
            IIf(StrFaltas <> "", " OR (HorasEmpregado.CodigoFalta in(" & StrFaltas & ")" & " And HorasEmpregado.RegistadoPor Is Null))", ")") & _
            " And ((HorasEmpregado.RegistadoPor Is Null And HorasEmpregado.Validado Is Null)" & _
            " Or (HorasEmpregado.CodigoFalta Is null And HorasEmpregado.CodigoExtra Is null And HorasEmpregado.kmViaturaPropria Is null ))" & _
            " And HorasEmpregado.Importado Is Null" & _
            " And (HorasEmpregado.JustificacaoExtra Is null OR (not HorasEmpregado.JustificacaoExtra Is Null And HorasEmpregado.RegistadoPor Is Null))" & _
            " And HorasEmpregado.NumeroEmpregado >= " & EmpregadoIni & _
            " And HorasEmpregado.NumeroEmpregado <= " & EmpregadoFim & _
            " And HorasEmpregado.Data >= " & Aspas & Format(VarDataIni, "yyyy-MM-dd") & Aspas & _
            " And HorasEmpregado.Data <= " & Aspas & Format(VarDataFim, "yyyy-MM-dd") & Aspas
        Else
            ' The RIGHT JOIN keeps HorasEmpregado rows that have no matching absence code, so they
            ' arrive with a null TipoFalta. The set of types here is 4, 6, 7, 8 and 11. Rows with
            ' TipoFalta 1 or Funcao > 0 also match, but only while RegistadoPor is null.
            MySQl = "Select qryHorasEmpregado.NumeroEmpregado, qryHorasEmpregado.TipoHora, qryHorasEmpregado.DataInicio" & _
            " FROM (SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.TipoHora, HorasEmpregado.DataInicio, HorasEmpregado.DataFim," & _
            " HorasEmpregado.CodigoFalta, HorasEmpregado.CodigoExtra, HorasEmpregado.JustificacaoExtra, HorasEmpregado.Data," & _
            " Faltas.TipoFalta, Faltas.Funcao, HorasEmpregado.RegistadoPor, HorasEmpregado.Validado" & _
            " FROM Faltas RIGHT JOIN HorasEmpregado ON Faltas.CodigoFalta = HorasEmpregado.CodigoFalta" & _
            " WHERE HorasEmpregado.TipoHora In(0,1,2,3,4)" & _
            " And HorasEmpregado.NumeroEmpregado>=1" & _
            " And ((HorasEmpregado.RegistadoPor Is Null And HorasEmpregado.Validado Is Null" & _
            " And HorasEmpregado.Importado Is Null)" & _
            " Or (HorasEmpregado.CodigoFalta Is null And HorasEmpregado.TipoHora = 1))) As qryHorasEmpregado" & _
            " Where (qryHorasEmpregado.CodigoFalta Is null OR qryHorasEmpregado.TipoFalta in(4,6,7,8,11)" & _
            " OR (qryHorasEmpregado.TipoFalta =1" & _
            " And qryHorasEmpregado.RegistadoPor Is Null)" & _
            " OR (qryHorasEmpregado.Funcao > 0" & _
            " And qryHorasEmpregado.RegistadoPor Is Null))" & _
            " And (qryHorasEmpregado.JustificacaoExtra Is null OR (not qryHorasEmpregado.JustificacaoExtra Is Null" & _
            " And qryHorasEmpregado.RegistadoPor Is Null))" & _
            " And qryHorasEmpregado.NumeroEmpregado >= " & EmpregadoIni & _
            " And qryHorasEmpregado.NumeroEmpregado <= " & EmpregadoFim & _
            " And qryHorasEmpregado.Data >= " & Aspas & Format(VarDataIni, "yyyy-MM-dd") & Aspas & _
            " And qryHorasEmpregado.Data <= " & Aspas & Format(VarDataFim, "yyyy-MM-dd") & Aspas
        End If

        ' All candidates are read before any deletion, so the loop walks a fixed list that its own
        ' deletes cannot change.
        RsHoras = LigacaoFastOLEDB.FastExecReader(MySQl)

        For i = 0 To RsHoras.Rows.Count - 1

            ' The key is employee, hour type and DataInicio to the second. Any other row that
            ' shares those three values is removed too.
            MySQl = "Delete From HorasEmpregado" & _
            " Where HorasEmpregado.NumeroEmpregado=" & RsHoras.Rows(i).Item("NumeroEmpregado") & _
            " And TipoHora=" & RsHoras.Rows(i).Item("TipoHora") & _
            " And DataInicio=" & Aspas & Format(RsHoras.Rows(i).Item("DataInicio"), "yyyy-MM-dd HH:mm:ss") & Aspas
            LigacaoFastOLEDB.FastExecNonQuery(MySQl)

        Next
        RsHoras.Clear()

        Exit Sub

' Reports the error and leaves the routine; nothing is retried.
EliminarFaltasExtrasNaoConfirmadas_Error:
        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " EliminarFaltasExtrasNaoConfirmadas() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Sub

    Public Function DiasProcessamento(ByVal dtDataIni As Date, dtDataFim As Date, _
        ByVal TodosOsDias As Boolean, ByVal intlock As Integer, ByVal strZonaTerritorial As String, _
        ByVal Feriados As Boolean, ByVal EliminarRegistosAlteriores As Boolean, intAno As Integer, intMes As Integer) As Boolean
        Dim bDiaFeriado, bReturn As Boolean
        Dim Rs As New DataTable
        Dim intDiadaSemana As Integer
        Dim dtDia, dtFronteiraInicioFimDia As Date
        Dim rR As New DataTable
        Dim i As Integer
        Dim str As String

        On Error GoTo DiasProcessamento_Error

        bReturn = True

        ' A date equal to the Date default means no range was given, so nothing is written and the
        ' result is True.
        If dtDataIni = #12:00:00 AM# Then
            Return bReturn
        End If

        If BaseSqlCronos <> "" Then
            str = "'"
        Else
            str = "#"
        End If

        ' The day boundary comes from the configuration table, with a noon default, and is stored
        ' as HH:mm text. For example, 12:00 PM is stored as "12:00".
        dtFronteiraInicioFimDia = FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "FronteiraInicioFimDia", "Codigo=1", "#12:00:00 PM#")

        ' Clears every stored day, not only those in the range, before the range is rebuilt.
        If EliminarRegistosAlteriores = True Then
            Rs = LigacaoFastOLEDB.FastExecReader("Delete from DiasProcessamento")
        End If

        'Testa se os dias já estão gravados
        Dim MySql As String = "SELECT DiasProcessamento.Dia, DiasProcessamento.FronteiraInicioFimDia, DiasProcessamento.DiadeSemana, DiasProcessamento.Ano, DiasProcessamento.Mes" & _
        " FROM DiasProcessamento"
        Rs = LigacaoFastOLEDB.FastExecReader(MySql)

        If dtDataIni > #12:00:00 AM# Then
            dtDia = dtDataIni
        Else
            dtDia = DateSerial(Year(Now), 1, 1)
        End If

        i = 0

        ' The range includes dtDataFim. If dtDataFim is before the start date, nothing is
        ' inserted.
        While (dtDia <= dtDataFim)

            bDiaFeriado = False

            ' Concatenating with "" turns a null or missing result into an empty string, so only
            ' days not yet stored are inserted.
            If LigacaoFastOLEDB.FastExecScalar("Select DiasProcessamento.Dia From DiasProcessamento Where DiasProcessamento.Dia=" & str & Format(dtDia, "yyyy-MM-dd") & str) & "" = "" Then

                ' Every day is inserted. Holidays get DiadeSemana -1, other days get Weekday,
                ' which returns 1 for Sunday through 7 for Saturday. The given year and month are
                ' stored with each day.
                If TodosOsDias = True Then

                    If Funcoes.DiaFeriado(dtDia, strZonaTerritorial) Then
                        intDiadaSemana = -1
                    Else
                        intDiadaSemana = Weekday(dtDia)
                    End If

                    ' This insert always quotes the date with single quotes, whatever the value of
                    ' str.
                    rR = LigacaoFastOLEDB.FastExecReader("Insert Into DiasProcessamento(Dia, FronteiraInicioFimDia, DiadeSemana, Ano, Mes) Values('" & Format(dtDia, "yyyy-MM-dd") & "', '" & Format(dtFronteiraInicioFimDia, "HH:mm") & "', " & intDiadaSemana & ", " & intAno & ", " & intMes & ")")

                Else
                    ' With Feriados True, only holidays are inserted, marked -1. With Feriados
                    ' False, only days that were not checked for holidays are inserted, each with
                    ' its weekday. Ano and Mes are stored as 0 in both cases. A non-holiday with
                    ' Feriados True matches neither branch and is skipped.
                    If Feriados = True Then
                        bDiaFeriado = Funcoes.DiaFeriado(dtDia, strZonaTerritorial)
                    End If

                    If bDiaFeriado = True And Feriados = True Then

                        rR = LigacaoFastOLEDB.FastExecReader("Insert Into DiasProcessamento(Dia, FronteiraInicioFimDia, DiadeSemana, Ano, Mes) Values('" & Format(dtDia, "yyyy-MM-dd") & "', '" & Format(dtFronteiraInicioFimDia, "HH:mm") & "', -1, 0, 0" & ")")

                    ElseIf bDiaFeriado = False And Feriados = False Then
                        rR = LigacaoFastOLEDB.FastExecReader("Insert Into DiasProcessamento(Dia, FronteiraInicioFimDia, DiadeSemana, Ano, Mes) Values('" & Format(dtDia, "yyyy-MM-dd") & "', '" & Format(dtFronteiraInicioFimDia, "HH:mm") & "', " & Weekday(dtDia) & ", 0, 0" & ")")
                    End If

                End If

            End If

            ' Advances one day; the time of day of dtDia is kept.
            dtDia = DateAdd(DateInterval.Day, 1, dtDia)

        End While

        Rs.Clear()

        Return bReturn

DiasProcessamento_Error:

        ' For these three error numbers, execution resumes at the statement after the one that
        ' failed, so the day loop goes on.
        If Err.Number = 3022 Or Err.Number = 3146 Or Err.Number = 5 Then
            Resume Next
        End If
        ' Every other error is reported with its number and ends the function.
        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " DiasProcessamento() Erro nº " & Err.Number & " " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

        ' bReturn is set to False, so this path returns False after the error is
        ' reported.
        bReturn = False
        Return bReturn

    End Function

End Module
