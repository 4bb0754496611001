' Applies a monthly credit limit to employees' hour records. For each employee number from
' NumeroEmpregadoIni to NumeroEmpregadoFim, it takes the type-1 hour records with no absence code
' dated within the period. It totals the minutes already booked under the absence whose TipoFalta
' is 5 in the start month. It then compares that total plus the record's hours with the
' CreditoMensal of the schedule most recently in force. Records that fit are tagged with that
' absence code. Otherwise the original is updated and a remainder record is inserted. The total is
' queried again for every record, so updates made earlier in the loop count toward later records.
Imports WelnoLia.LordaVex

Partial Module Processamento

    Sub CreditoMensal(ByVal NumeroEmpregadoIni As Long, ByVal NumeroEmpregadoFim As Long, ByVal dtDataInicio As Date, ByVal dtDataFim As Date)
        Dim Sql As String
        Dim Sql4 As String
        Dim dtTabela1 As New DataTable
        Dim dtTabela3 As New DataTable
        Dim dataCredito As Date
        Dim dataFimOm As Date
        Dim dataDiferenca As Date
        Dim codigoFaltaCred As Integer
        Dim linha As Integer
        Dim NumeroLinha As Integer
        Dim NumeroEmpregado As Long
        Dim lgNumRegUp As Long
        Dim DataTabela1(1, 2) As Date
        Dim sFormat As String
        Dim descricaoHoras As String

        On Error GoTo ErrorHandler
        ' Date literals are wrapped in single quotes when a SQL base is configured, and in # for
        ' the OLE DB Access-style syntax otherwise.
        If Principal.BaseSqlCronos <> "" Then
            sFormat = "'"
        Else
            sFormat = "#"
        End If

        ' Nothing is processed unless an absence with TipoFalta = 5 exists and its code is above
        ' zero.
        codigoFaltaCred = FuncoesWeb.LerCampoTabela("Faltas", "CodigoFalta", "TipoFalta = 5", 0)
        If codigoFaltaCred > 0 Then
            ' NumeroLinha only marks progress, so the error log can show which step failed.
            NumeroLinha = 1
            Sql = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, " &
                    "HorasEmpregado.Horas, HorasEmpregado.CodigoFalta, HorasEmpregado.TipoHora " &
                    "FROM HorasEmpregado Where HorasEmpregado.CodigoFalta Is Null And HorasEmpregado.TipoHora = 1" &
                    " And HorasEmpregado.NumeroEmpregado >= " & NumeroEmpregadoIni & " And HorasEmpregado.NumeroEmpregado <= " & NumeroEmpregadoFim &
                    " And HorasEmpregado.Data >= " & sFormat & Format(dtDataInicio, "yyyy-MM-dd") & sFormat &
                    " And HorasEmpregado.Data <= " & sFormat & Format(dtDataFim, "yyyy-MM-dd") & sFormat
            NumeroLinha = 2
            dtTabela1 = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(Sql)
            linha = 0
            While linha < dtTabela1.Rows.Count
                NumeroLinha = 3
                NumeroEmpregado = dtTabela1.Rows(linha).Item("NumeroEmpregado")
                ' Each Horas value is a time stored on the base date 1899-12-30, so DateDiff in
                ' minutes from that date yields its duration. For example, 1899-12-30 02:30 gives
                ' 150. The sum covers the calendar month of dtDataInicio, not the whole period.
                Sql = "SELECT Sum(Case When Not HorasEmpregado.Horas Is Null Then abs(DateDiff(minute ,'1899-12-30',HorasEmpregado.Horas)) End) AS TotHorasFalta " &
                    "FROM HorasEmpregado " &
                    "WHERE CodigoFalta = " & Str(codigoFaltaCred) & " And NumeroEmpregado = " & dtTabela1.Rows(linha).Item("NumeroEmpregado") &
                    " And Year(HorasEmpregado.DataInicio) = " & Year(dtDataInicio) & " And Month(HorasEmpregado.DataInicio) = " & Month(dtDataInicio)
                dtTabela3 = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(Sql)
                NumeroLinha = 4
                ' A SUM over no rows still returns one row holding NULL, so Rows(0) exists and the
                ' credit falls back to 00:00.
                If Not IsDBNull(dtTabela3.Rows(0).Item("TotHorasFalta")) Then
                    descricaoHoras = dtTabela3.Rows(0).Item("TotHorasFalta")
                    dataCredito = FuncoesWeb.ConverteHorasData(descricaoHoras)
                Else
                    dataCredito = CDate("00:00")
                End If
                dtTabela3.Clear()
                '   Data de Credito
                Sql = "SELECT Top 1 Horarios.CreditoMensal"
                Sql += " FROM Horarios INNER JOIN HorarioEmpregado ON Horarios.Horario = HorarioEmpregado.Horario"
                Sql += " Where HorarioEmpregado.NumeroEmpregado=" & NumeroEmpregado & " ORDER By HorarioEmpregado.DataVigor Desc"
                ' Appending "" turns a missing result into an empty string; dataFimOm is then
                ' cleared.
                Sql4 = DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(Sql) & ""
                If Sql4 <> "" Then
                    ' The scalar text is converted implicitly to a Date; only its time of day is
                    ' used below.
                    dataFimOm = Sql4
                Else
                    ' A Date set to Nothing formats as "00:00", and no credit formats below that,
                    ' so the record is skipped.
                    dataFimOm = Nothing
                End If
                '   Agregar Horas somente se o credito for inferior a data de fim do Horario
                If Format(dataCredito, "HH:mm") < Format(dataFimOm, "HH:mm") Then
                    ' Zero-padded "HH:mm" strings sort like times, so "01:30" < "10:00" compares
                    ' correctly as text.
                    NumeroLinha = 5
                    ' The limit is compared with the credit already used plus this record's hours;
                    ' the result drives the split decision below.
                    dataDiferenca = FuncoesWeb.DateTimeDif(dataFimOm, FuncoesWeb.SomaHoras(dataCredito, dtTabela1.Rows(linha).Item("Horas"), 1))
                    ' The record is read again by employee and exact DataInicio, so it is handled
                    ' only while it is still type 1 with no absence code.
                    Sql = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, " &
                          "HorasEmpregado.Horas, HorasEmpregado.CodigoFalta, HorasEmpregado.TipoHora FROM HorasEmpregado " &
                          " WHERE HorasEmpregado.TipoHora = 1 AND HorasEmpregado.CodigoFalta Is Null AND HorasEmpregado.NumeroEmpregado = " & dtTabela1.Rows(linha).Item("NumeroEmpregado") &
                          " And HorasEmpregado.DataInicio = " & sFormat & Format((dtTabela1.Rows(linha).Item("DataInicio")), "yyyy-MM-dd HH:mm:ss") & sFormat &
                          " ORDER BY HorasEmpregado.DataInicio"
                    dtTabela3 = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(Sql)
                    If dtTabela3.Rows.Count <> 0 Then
                        NumeroLinha = 6
                        ' A difference above midnight leads to the split branch; otherwise the
                        ' whole record is tagged with the credit code.
                        If dataDiferenca > #12:00:00 AM# Then
                            NumeroLinha = 7
                            DataTabela1(1, 1) = FuncoesWeb.SomaHoras(dtTabela1.Rows(linha).Item("DataInicio"), FuncoesWeb.DateTimeDif(dataDiferenca, dtTabela1.Rows(linha).Item("Horas")), 1)
                            DataTabela1(1, 2) = dtTabela1.Rows(linha).Item("DataFim")
                            ' The new Horas is written on the base date 1899-12-30, the same form
                            ' the minute sum expects.
                            lgNumRegUp = DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Update HorasEmpregado Set DataFim=" & sFormat & Format(DataTabela1(1, 1), "yyyy-MM-dd HH:mm:ss") & sFormat & "," &
                                                                        " Horas=" & sFormat & "1899-12-30 " & FuncoesWeb.DateTimeDif(dataDiferenca, dtTabela1.Rows(linha).Item("Horas")) & sFormat & ", CodigoFalta=" & codigoFaltaCred &
                                                                        " Where HorasEmpregado.TipoHora = 1 And HorasEmpregado.NumeroEmpregado = " & dtTabela1.Rows(linha).Item("NumeroEmpregado") &
                                                                        " And HorasEmpregado.DataInicio = " & sFormat & Format(dtTabela1.Rows(linha).Item("DataInicio"), "yyyy-MM-dd HH:mm:ss") & sFormat)
                            NumeroLinha = 8
                            ' The inserted record runs from the computed end of the updated row to
                            ' the original DataFim, with dataDiferenca as its hours.
                            InserirHorasEmpregado(dtTabela1.Rows(linha).Item("NumeroEmpregado"), DataTabela1(1, 1), DataTabela1(1, 1), DataTabela1(1, 2), dataDiferenca, 1, 0, 0, 1, #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, False, 0, "", False, False, #12:00:00 AM#, 0, False, "0", 0, 0)
                        Else
                            ' The record is matched by type, employee and exact start, so every
                            ' type-1 row with that start gets the code.
                            lgNumRegUp = DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Update HorasEmpregado Set CodigoFalta=" & codigoFaltaCred & " Where HorasEmpregado.TipoHora = 1 And HorasEmpregado.NumeroEmpregado = " & dtTabela1.Rows(linha).Item("NumeroEmpregado") &
                                                                        " And HorasEmpregado.DataInicio = " & sFormat & Format(dtTabela1.Rows(linha).Item("DataInicio"), "yyyy-MM-dd HH:mm:ss") & sFormat)
                        End If
                    End If
                    ' The table is reused for the next employee's queries.
                    dtTabela3.Clear()
                End If
                linha = linha + 1
            End While
        End If

' Normal completion reaches this label and leaves.
Ende:
        Exit Sub

ErrorHandler:
        ' For these two error numbers, execution resumes at the statement after the failing one,
        ' and the loop carries on.
        If Err.Number = 3022 Or Err.Number = 3146 Then
            Resume Next
        End If
        ' Any other error is logged to ErrosWS.txt or shown in a message box, and the Sub then
        ' ends, leaving the remaining records unprocessed.
        If Principal.MsgOk = False Then
            FuncoesWeb.GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " CreditoMensal(), Linha: " & NumeroLinha & ", " & Format(dtDataInicio, "yyyy-MM-dd") & ", " & Format(dtDataFim, "yyyy-MM-dd") & ", " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Sub
End Module
