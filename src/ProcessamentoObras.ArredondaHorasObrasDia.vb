' Post-processes the work-site time records in PontoObras for a range of employees and dates.
' ActualizarDataProcessamento fills in missing Data values and merges back-to-back records of the
' same job into one record. ArredondaHorasObrasDia totals each employee's hours per Data and
' applies the difference from the rounded total to that day's last record. ExportardadosparaPonto
' rebuilds the -4 entries in Ponto from each day's start, long breaks and end. All three read rows
' ordered by employee and then start time, and use that order to find where an employee's day
' begins and ends. Each returns True on success; on a runtime error it logs to ErrosWS.txt when
' MsgOk is 0, otherwise shows a message box, and returns False.
Partial Module ProcessamentoObras
    Public Function ArredondaHorasObrasDia(ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, ByVal dtDataIni As Date, ByVal dtDataFim As Date) As Boolean
        Dim rsT2 As New DataTable
        Dim d3 As Date
        Dim EmpregadoAnterior As Long
        Dim DataAnterior As Date
        Dim cDados As String
        Dim [iF] As Integer = 0
        Dim z As Date
        Dim SQL As String

        On Error GoTo TrataErro


        ' Only rows that have hours and a rounding target for their escalão are read. Ordering by
        ' employee and then start time keeps each employee's days together and puts each day's
        ' latest record last in its group.
        cDados = "SELECT PontoObras.NumeroEmpregado, " & _
                 "PontoObras.Data, PontoObras.DataHoraInicio, " & _
                  "PontoObras.NumeroHoras, " & _
                 "EspecialidadesEscaloes.ArredondarDiaPara, " & _
                  "EspecialidadesEscaloes.ArredondarDiaDepoisDe " & _
                  "FROM PontoObras INNER JOIN EspecialidadesEscaloes ON PontoObras.CodigoExtra = EspecialidadesEscaloes.Escalao " & _
                  "WHERE NumeroEmpregado >= " & EmpregadoIni & _
                   " And NumeroEmpregado <= " & EmpregadoFim & _
                    " And PontoObras.Data >= '" & Format(dtDataIni, "yyyy-MM-dd") & _
                       "' And PontoObras.Data <= '" & Format(dtDataFim, "yyyy-MM-dd") & _
                       "' And not PontoObras.NumeroHoras Is Null" & _
                    " And Not EspecialidadesEscaloes.ArredondarDiaPara Is Null" & _
                     " Order By PontoObras.NumeroEmpregado, PontoObras.DataHoraInicio"

        rsT2 = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(cDados)

        If rsT2.Rows.Count <> 0 Then

            ' Seeding the previous key from the first row stops the group-change test from firing
            ' at row 0, where row iF-1 would not exist.
            EmpregadoAnterior = rsT2.Rows(0)("NumeroEmpregado")
            DataAnterior = rsT2.Rows(0)("Data")

        End If

        While [iF] < rsT2.Rows.Count

            ' A change of employee or Data closes the previous group. At this point d3 holds that
            ' group's summed hours, and row iF-1 is its last record, whose escalão settings decide
            ' the rounding.
            If EmpregadoAnterior <> rsT2.Rows([iF])("NumeroEmpregado") Or DataAnterior <> rsT2.Rows([iF])("Data") Then
                z = Arredonda(Format(d3, "HH:mm"), rsT2.Rows([iF] - 1)("ArredondarDiaPara"), rsT2.Rows([iF] - 1)("ArredondarDiaDepoisDe"))

                ' Nothing is written unless the rounding actually changes the day's total.
                If z <> d3 Then


                    ' DateDiff("s", z, d3) is the excess of the total over the rounded value. For
                    ' example, a total of 8:20 rounded to 8:00 gives 1200 seconds. A last record
                    ' of 2:00 (7200 seconds) can absorb that, so it is adjusted. A last record of
                    ' 0:15 (900 seconds) cannot, so it is zeroed. When z is above d3 the excess is
                    ' negative, so this branch is always taken.
                    If Not DateDiff("s", 0, rsT2.Rows([iF] - 1)("NumeroHoras")) < DateDiff("s", z, d3) Then

                        ' The correction SomaHoras(z, d3, -1) is applied to the last record's own
                        ' hours. The day's total then lands on z while the earlier records stay
                        ' untouched. The record is matched by employee and DataHoraInicio.
                        SQL = "Update PontoObras Set PontoObras.NumeroHoras='" & Format(LordaVex.FuncoesWeb.SomaHoras(rsT2.Rows([iF] - 1)("NumeroHoras"), LordaVex.FuncoesWeb.SomaHoras(z, d3, -1), 1), "yyyy-MM-dd HH:mm:ss") & "' Where PontoObras.NumeroEmpregado=" & rsT2.Rows([iF] - 1)("NumeroEmpregado") & " And PontoObras.DataHoraInicio='" & Format(rsT2.Rows([iF] - 1)("DataHoraInicio"), "yyyy-MM-dd HH:mm:ss") & "'"

                    Else

                        ' The last record cannot absorb the whole reduction, so its hours are
                        ' written as a bare zero time on 1899-12-30.
                        SQL = "Update PontoObras Set PontoObras.NumeroHoras='1899-12-30 " & Format(Date.MinValue, "HH:mm:ss") & "' Where PontoObras.NumeroEmpregado=" & rsT2.Rows([iF] - 1)("NumeroEmpregado") & " And PontoObras.DataHoraInicio='" & Format(rsT2.Rows([iF] - 1)("DataHoraInicio"), "yyyy-MM-dd HH:mm:ss") & "'"


                    End If
                    LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(SQL)
                End If
                ' Clears the accumulator before the current row, which opens the new group, is
                ' added to it.
                d3 = Nothing

            End If

            EmpregadoAnterior = rsT2.Rows([iF])("NumeroEmpregado")

            DataAnterior = rsT2.Rows([iF])("Data")
            ' Adds the current row's hours to the running total for its employee and Data.
            d3 = d3 + IIf(IsDBNull(rsT2.Rows([iF])("NumeroHoras")), Date.MinValue, rsT2.Rows([iF])("NumeroHoras"))

            [iF] = [iF] + 1
        End While

        ' The loop closes a group only when the next group starts, so the final group is rounded
        ' here by the same rules. After the loop iF equals the row count, which makes iF-1 the
        ' last row.
        If [iF] > 0 Then

            z = Arredonda(Format(d3, "HH:mm"), rsT2.Rows([iF] - 1)("ArredondarDiaPara"), rsT2.Rows([iF] - 1)("ArredondarDiaDepoisDe"))
            If z <> d3 Then

                If Not DateDiff("s", 0, rsT2.Rows([iF] - 1)("NumeroHoras")) < DateDiff("s", z, d3) Then

                    SQL = "Update PontoObras Set PontoObras.NumeroHoras='" & Format(LordaVex.FuncoesWeb.SomaHoras(rsT2.Rows([iF] - 1)("NumeroHoras"), LordaVex.FuncoesWeb.SomaHoras(z, d3, -1), 1), "yyyy-MM-dd HH:mm:ss") & "' Where PontoObras.NumeroEmpregado=" & rsT2.Rows([iF] - 1)("NumeroEmpregado") & " And PontoObras.DataHoraInicio='" & Format(rsT2.Rows([iF] - 1)("DataHoraInicio"), "yyyy-MM-dd HH:mm:ss") & "'"

                Else

                    SQL = "Update PontoObras Set PontoObras.NumeroHoras='1899-12-30 " & Format(Date.MinValue, "HH:mm:ss") & "' Where PontoObras.NumeroEmpregado=" & rsT2.Rows([iF] - 1)("NumeroEmpregado") & " And PontoObras.DataHoraInicio='" & Format(rsT2.Rows([iF] - 1)("DataHoraInicio"), "yyyy-MM-dd HH:mm:ss") & "'"


                End If
                LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(SQL)
            End If

        End If


        rsT2.Clear()

        ArredondaHorasObrasDia = True
        Exit Function


TrataErro:
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " ArredondaHorasObrasDia() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If


    End Function


    Public Function ActualizarDataProcessamento(ByVal lngNumeroEmpregadoIni As Long, ByVal lngNumeroEmpregadoFim As Long, ByVal DataIni As Date, ByVal DataFim As Date) As Boolean

        Dim rs As New DataTable
        Dim Hora1 As Date
        Dim Hora2 As Date
        Dim SQL As String

        On Error GoTo TrataErro

        ActualizarDataProcessamento = False


        ' Gives every record with no Data the calendar day of its DataHoraInicio, because the
        ' merge below compares Data between rows.
        SQL = "UPDATE PontoObras SET PontoObras.Data = Cast(PontoObras.DataHoraInicio As Date) WHERE PontoObras.Data Is Null"
        LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(SQL)


        Dim Dt As Date
        Dim Emiss As Integer
        Dim Of1 As Long
        Dim OfCod As String
        Dim Fase As Integer
        Dim Nemp As Long
        Dim Ext1 As Integer
        Dim y As Integer = 0

        ' The upper bound is two days past DataFim, so records that start on the day after DataFim
        ' are also read. Ordering by employee and start time lets each row be compared with the
        ' row right after it.
        SQL = " SELECT PontoObras.NumeroEmpregado, PontoObras.Data, PontoObras.DataHoraInicio, PontoObras.Emissor, " & _
            "PontoObras.OrdemTrabalho, PontoObras.Oficina, PontoObras.Fase, PontoObras.DataHoraFim, PontoObras.NumeroHoras, PontoObras.CodigoExtra, " & _
              "PontoObras.DataHoraIniOriginal, PontoObras.DataHoraFimOriginal, PontoObras.NumHoras" & _
            " FROM PontoObras" & _
            " WHERE PontoObras.NumeroEmpregado >= " & lngNumeroEmpregadoIni & " AND PontoObras.NumeroEmpregado <= " & lngNumeroEmpregadoFim & _
            " AND PontoObras.DataHoraInicio >= '" & Format(DataIni, "yyyy-MM-dd") & "' AND PontoObras.DataHoraInicio < '" & Format(DateAdd(DateInterval.Day, 2, DataFim), "yyyy-MM-dd") & _
            "' ORDER BY PontoObras.NumeroEmpregado, PontoObras.DataHoraInicio"

        rs = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(SQL)
        While y < rs.Rows.Count

            Nemp = rs.Rows(y)("NumeroEmpregado")
            Emiss = rs.Rows(y)("Emissor")
            Of1 = rs.Rows(y)("OrdemTrabalho")
            OfCod = rs.Rows(y)("Oficina") & ""
            ' When Fase is null, the value carried over from the previous row stays in place.
            If Not IsDBNull(rs.Rows(y)("Fase")) Then Fase = rs.Rows(y)("Fase")
            Dt = rs.Rows(y)("Data")

            Hora1 = rs.Rows(y)("DataHorainicio")
            If IsDBNull(rs.Rows(y)("DataHoraFim")) Then

                ' An open record gets Nothing as its end, which a real following start will not
                ' match, so it takes part in no merge.
                Hora2 = Nothing
            Else
                Hora2 = rs.Rows(y)("DataHoraFim")
            End If


            Ext1 = rs.Rows(y)("CodigoExtra")


            ' y now points at the following row, so the pair (y-1, y) is tested below.
            y = y + 1
            If y < rs.Rows.Count Then


                If Not IsDBNull(rs.Rows(y)("DataHoraFim")) Then


                    ' The merge needs the same employee, work order, Data and CodigoExtra, and an
                    ' equal non-null Fase. The next record must start exactly at this one's end,
                    ' and it must either end at an hour not later than this one's start hour or
                    ' last under 5 hours. For example, 22:00–00:00 followed by 00:00–06:00 merges
                    ' because 6 <= 22. By contrast, 08:00–12:00 followed by 12:00–18:00 does not,
                    ' because 18 > 8 and it lasts 6 hours.
                    If Nemp = rs.Rows(y)("NumeroEmpregado") And Of1 = rs.Rows(y)("OrdemTrabalho") And rs.Rows(y)("Data") = Dt _
                       And rs.Rows(y)("DataHoraInicio") = Hora2 And (Hour(rs.Rows(y)("DataHoraFim")) <= Hour(Hora1) Or DateDiff("h", rs.Rows(y)("DataHoraInicio"), rs.Rows(y)("DataHoraFim")) < 5) _
                       And Not IsDBNull(rs.Rows(y)("DataHoraFim")) And Ext1 = rs.Rows(y)("CodigoExtra") _
                       And Not IsDBNull(rs.Rows(y)("Fase")) AndAlso Fase = rs.Rows(y)("Fase") Then

                        Hora2 = rs.Rows(y)("DataHoraFim")

                        ' Writes the extended end onto the earlier record. The later record is
                        ' then deleted from the table and removed from rs.
                        alteraRegistoObra(rs, y - 1, Nothing, Hora2, 0, False)

                        LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Delete From PontoObras Where PontoObras.NumeroEmpregado=" & rs.Rows(y)("NumeroEmpregado") & " And PontoObras.DataHoraInicio='" & Format(rs.Rows(y)("DataHoraInicio"), "yyyy-MM-dd HH:mm:ss") & "'")
                        rs.Rows(y - 1)("DataHoraFim") = Hora2
                        rs.Rows.RemoveAt(y)
                        ' Stepping back makes the merged row be tested again against its new
                        ' successor, so a chain of contiguous pieces collapses into a single
                        ' record.
                        y = y - 1

                    Else
                        ' This handles a contiguous successor that was not merged, whose end-hour
                        ' test holds and whose Data differs from this record's day. Its Data is
                        ' written as the calendar date of its own start.
                        If Hora2 = rs.Rows(y)("DataHorainicio") And Hour(rs.Rows(y)("DataHoraFim")) <= Hour(Hora1) And rs.Rows(y)("Data") = Format(rs.Rows(y)("DataHorainicio"), "yyyy-MM-dd") And rs.Rows(y)("Data") <> Format(Dt, "yyyy-MM-dd") Then
                            LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Update PontoObras Set Data='" & Format(rs.Rows(y)("DataHorainicio"), "yyyy-MM-dd") & "' Where PontoObras.NumeroEmpregado=" & rs.Rows(y)("NumeroEmpregado") & " And PontoObras.DataHoraInicio='" & Format(rs.Rows(y)("DataHoraInicio"), "yyyy-MM-dd HH:mm:ss") & "'")
                        End If
                    End If
                End If
            End If

        End While
        rs.Clear()

        ActualizarDataProcessamento = True
        Exit Function

TrataErro:
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " ActualizarDataProcessamento() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

    End Function



    Public Function ExportardadosparaPonto(ByVal lngNumeroEmpregadoIni As Long, ByVal lngNumeroEmpregadoFim As Long, ByVal UltimaDataLida As Date, ByVal DataFim As Date) As Boolean
        Dim rs As New DataTable
        Dim Dtprocessar As Date
        Dim Dt As Date
        Dim DtIn As Date
        Dim DtFi As Date
        Dim Nemp As Long
        Dim y As Integer = 0
        Dim SQL As String
        Dim InserirPArentese As Boolean = False
        Dim InserirPArentese2 As Boolean = False
        Dim DtFiAnt As Date
        Dim DtProcSistem As Date
        Dim numeroregistos As Long


        On Error GoTo TrataErro

        ExportardadosparaPonto = False

        DtProcSistem = Now()

        ' Removes the Ponto rows with Manual = -4 in the employee and date range. That is the same
        ' -4 value passed to every InserirNovoPonto call below.
        SQL = "Delete from Ponto Where Ponto.Manual = -4 And Ponto.Data >= '" & Format(UltimaDataLida, "yyyy-MM-dd") & "' And Ponto.Data <= '" & Format(DataFim, "yyyy-MM-dd") & "' AND Ponto.NumeroEmpregado >= " & lngNumeroEmpregadoIni & " AND Ponto.NumeroEmpregado <= " & lngNumeroEmpregadoFim

        numeroregistos = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(SQL)

        ' Reads the PontoObras records in range together with Horarios.ExportarInicioFimDiaPonto.
        ' The schedule for each record is picked from HorarioEmpregado by DataVigor: the latest
        ' one on or before the record's Data, or the earliest one when none precedes it.
        SQL = "SELECT Pessoal.NumeroEmpregado, PontoObras.Data, PontoObras.DataHoraInicio, " & _
              "PontoObras.DataHoraFim, PontoObras.NumeroHoras, PontoObras.CodigoExtra, Horarios.ExportarInicioFimDiaPonto " & _
              "FROM ((HorarioEmpregado LEFT JOIN Horarios ON HorarioEmpregado.Horario = Horarios.Horario) RIGHT JOIN " & _
              "Pessoal ON HorarioEmpregado.NumeroEmpregado = Pessoal.NumeroEmpregado) INNER JOIN PontoObras ON Pessoal.NumeroEmpregado = PontoObras.NumeroEmpregado " & _
                "WHERE (Pessoal.NumeroEmpregado >= 1 AND Horarios.ExportarInicioFimDiaPonto<>0 AND (((HorarioEmpregado.DataVigor)=" & _
                "(SELECT Max(HE.DataVigor) AS MaxOfDataVigor FROM HorarioEmpregado as HE   WHERE HE.DataVigor <= PontoObras.data And HE.NumeroEmpregado =  Pessoal.NumeroEmpregado ) " & _
                "Or HorarioEmpregado.DataVigor Is Null)) OR (((HorarioEmpregado.DataVigor)=(SELECT Min(HE.DataVigor) AS MinOfDataVigor FROM HorarioEmpregado as HE WHERE HE.NumeroEmpregado =  Pessoal.NumeroEmpregado)) " & _
                "And (((SELECT Max(HE.DataVigor) AS MaxOfDataVigor FROM HorarioEmpregado as HE  WHERE HE.DataVigor <= PontoObras.data And HE.NumeroEmpregado =  Pessoal.NumeroEmpregado )) Is Null)) )" & _
                " AND PontoObras.Data >= '" & Format(UltimaDataLida, "yyyy-MM-dd") & "' AND PontoObras.Data <= '" & Format(DataFim, "yyyy-MM-dd") & "' AND PontoObras.NumeroEmpregado >= " & lngNumeroEmpregadoIni & " AND PontoObras.NumeroEmpregado <= " & lngNumeroEmpregadoFim & " ORDER BY PontoObras.NumeroEmpregado, PontoObras.DataHoraInicio"


        rs = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(SQL)
        While y < rs.Rows.Count

            Dim Incluir As Boolean = False
            Dim InserirParenteseInicial As Boolean = False
            ' Incluir marks the first record of an employee's Data, which is where the day's
            ' opening entry belongs.
            If Nemp <> rs.Rows(y)("NumeroEmpregado") Or Dt <> rs.Rows(y)("Data") Then

                Incluir = True

            Else

                If Not DtFiAnt = Nothing Then

                    ' A start more than 4 hours after the previous record's end, such as 17:00
                    ' after an end at 12:00, flags a break that is written when the day closes.
                    If rs.Rows(y)("DataHoraInicio") > DateAdd(DateInterval.Hour, 4, DtFiAnt) Then

                        InserirParenteseInicial = True
                        DtIn = DtFiAnt

                    End If

                End If

            End If

            Nemp = rs.Rows(y)("NumeroEmpregado")

            Dt = rs.Rows(y)("Data")

            Dtprocessar = Dt

            DtIn = rs.Rows(y)("DataHoraInicio")

            If Not IsDBNull(rs.Rows(y)("DataHoraFim")) Then
                DtFi = rs.Rows(y)("DataHoraFim")
            Else
                DtFi = Nothing
            End If

            If Incluir Then


                ' The opening stamp at the first start is inserted only when TemPontoMenorouIgual
                ' returns False. InserirPArentese then stays True until a closing is written.
                If Not TemPontoMenorouIgual(Nemp, rs.Rows(y)("DataHoraInicio")) Then

                    Call InserirNovoPonto(Nemp, Dtprocessar, DtIn, -4, -1, 0)
                    InserirParenteseInicial = False
                    InserirPArentese = True

                End If

            End If

            ' An open record whose start is later than DtFi on the same calendar day is treated as
            ' ending at its own start, and both the opening and the closing are requested.
            If IsDBNull(rs.Rows(y)("DataHoraFim")) And DtIn > DtFi And Format(DtIn, "yyyy-MM-dd") = Format(DtFi, "yyyy-MM-dd") Then

                InserirPArentese = True
                InserirPArentese2 = True
                DtFi = DtIn

            End If

            y = y + 1

            ' InserirPArentese2 requests the closing stamp when this row is the last of its
            ' employee's Data, or the last in rs, and its end is after its start.
            If y >= rs.Rows.Count Then
                If DtIn < DtFi Then

                    InserirPArentese2 = True

                End If
            Else
                If DtIn < DtFi And (Nemp <> rs.Rows(y)("NumeroEmpregado") Or Dt <> rs.Rows(y)("Data")) Then


                    InserirPArentese2 = True

                End If
            End If

            ' Applies when an opening is pending, a closing is due and TemPontoMaiorouIgual finds
            ' no entry. If a break was flagged, it writes the previous end, this start and this
            ' end, for example 12:00, 17:00 and 18:00. Otherwise it writes only the end.
            If InserirPArentese And InserirPArentese2 And Not DtFi = Nothing And Not TemPontoMaiorouIgual(Nemp, DtIn, DtFi) Then


                If InserirParenteseInicial Then


                    InserirNovoPonto(Nemp, Dtprocessar, DtFiAnt, -4, 0, 0)
                    InserirNovoPonto(Nemp, Dtprocessar, DtIn, -4, 0, 0)


                    InserirNovoPonto(Nemp, Dtprocessar, DtFi, -4, 0, 0)


                Else

                    InserirNovoPonto(Nemp, Dtprocessar, DtFi, -4, 0, 0)

                End If

                InserirPArentese = False

            Else

                ' When the opening was not written here, a due closing is still written at DtFi
                ' unless TemPontoMaiorouIgual finds an entry from Dtprocessar onward.
                If InserirPArentese2 Then

                    If Not TemPontoMaiorouIgual(Nemp, Dtprocessar, DtFi) Then

                        InserirNovoPonto(Nemp, Dtprocessar, DtFi, -4, 0, 0)

                    End If

                End If

            End If

            InserirPArentese2 = False
            ' Keeps this end for the break test on the next row.
            DtFiAnt = DtFi

        End While

        rs.Clear()

        ' Missing punches are filled in by InserirFalhaPicagens only when the InserirPontosEmFalta
        ' setting in the SisConfiguracaoGeral row with Codigo=1 is true.
        If LordaVex.FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "InserirPontosEmFalta", "Codigo=1", False) Then

            InserirFalhaPicagens(3, lngNumeroEmpregadoIni, lngNumeroEmpregadoFim, UltimaDataLida, DataFim, True)

        End If

        ExportardadosparaPonto = True
        Exit Function

TrataErro:
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " ExportarDadosparaPonto() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

    End Function

End Module
