' Moves an employee's overtime for one day between tiers, and totals absence time flagged as
' external service. escaloes walks the tier table in group and threshold order and reads the
' overtime rows tagged with each tier's code. When the first such row runs past the tier's width,
' it shortens that row and inserts the rest under the next tier's code, so the next pass reads the
' new row and can split it again; other rows can only be retagged. FaltasServico sums the TipoHora
' 1 hours whose absence code has ServicoExterno set and returns the total as a time of day. Both
' methods pick the SQL date delimiter by whether BaseSqlCronos is set, and both either log errors
' to ErrosWS.txt or show them, depending on MsgOk.
Imports WelnoLia.LordaVex.DAL.OLEDB
Imports WelnoLia.LordaVex.FuncoesWeb

Partial Module Processamento

    ''' <summary>
    ''' Works only on the HorasEmpregado rows of one employee and date, changing them in place.
    ''' totaldiaEfectivo is passed on to the normal-hours helpers.
    ''' </summary>
    Public Sub escaloes(ByVal lngNumeroEmpregado As Long, ByVal dtData As Date, ByVal intTipoHorario As Integer, ByVal lngHorario As Long, ByVal totaldiaEfectivo As Object)
        Dim rsDadosEscaloes As New DataTable
        Dim rsDadosHE As New DataTable
        Dim sql As String
        Dim i As Integer
        Dim y As Integer
        Dim intEscalao As Integer
        Dim dtEscalao As Date
        Dim dtTotal As Date
        Dim dtNormal As Date
        Dim fimTroca As Date
        Dim inicioTroca As Date
        Dim dtFoneFimEfectivo As Date
        Dim dtInevitavel As Date
        Dim intGrpUtilizador As Integer
        Dim intGrupo As Integer
        Dim TabelaNormais As New DataTable
        Dim y2 As Integer
        Dim dtTotalHoras As Date
        Dim dataMarcacao As Date
        Dim lngResultado As Long
        Dim sqlExtra As String
        Dim chavedata As String
        Dim resultadoHorasNormais As Date
        Dim dtRegistoExiste As Date
        Dim horasNormais As Date
        Dim intGrupoExtra As Integer
        Dim ctc As Boolean
        Dim intIndiceUnico As Integer
        ' With Resume Next at the handler, a failing statement is logged and the method carries on
        ' at the next statement, so later steps use whatever values were last assigned.
        On Error GoTo TrataErro
        Dim auxBreakEfectivo As Date
        ' A zero employee or the default Date value means there is nothing to process.
        If lngNumeroEmpregado = 0 Or dtData = #12:00:00 AM# Then Exit Sub
        ' A non-empty BaseSqlCronos selects quoted date literals, otherwise Access-style #
        ' delimiters are used.
        If BaseSqlCronos <> "" Then
            chavedata = "'"
        Else
            chavedata = "#"
        End If
        ' Only when CodNormalNoturno is nonzero are the tiers' real normal hours read; otherwise a
        ' zero time is put in their place, so the normal-hours branch below is never taken.
        If CodNormalNoturno <> 0 Then
            sql = "SELECT EspecialidadesEscaloes.Escalao, EspecialidadesEscaloes.NumeroHorasEscalao, EspecialidadesEscaloes.Grupo, EspecialidadesEscaloes.NumeroHorasNormais" & _
            " FROM EspecialidadesEscaloes" & _
            " WHERE EspecialidadesEscaloes.NumeroHorasEscalao > " & chavedata & "1899-12-30 12:00:00 AM" & chavedata & _
            " ORDER BY EspecialidadesEscaloes.Grupo, EspecialidadesEscaloes.NumeroHorasEscalao, EspecialidadesEscaloes.Escalao"
        Else
            sql = "SELECT EspecialidadesEscaloes.Escalao, EspecialidadesEscaloes.NumeroHorasEscalao, EspecialidadesEscaloes.Grupo, " & If(BaseSqlCronos <> "", "Cast('1899-12-30 12:00:00 AM' As DateTime)", "#1899-12-30 12:00:00 AM#") & " As NumeroHorasNormais" & _
            " FROM EspecialidadesEscaloes" & _
            " WHERE EspecialidadesEscaloes.NumeroHorasEscalao > " & chavedata & "1899-12-30 12:00:00 AM" & chavedata & _
            " ORDER BY EspecialidadesEscaloes.Grupo, EspecialidadesEscaloes.NumeroHorasEscalao, EspecialidadesEscaloes.Escalao"
        End If

        rsDadosEscaloes = LigacaoFastOLEDB.FastExecReader(sql)
        ' i indexes tiers, but it is advanced at the bottom of the loop body, together with the
        ' group-change check, not here.
        i = 0
        While i < rsDadosEscaloes.Rows.Count
            sqlExtra = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, HorasEmpregado.CodigoExtra, HorasEmpregado.TipoHora" & _
            " FROM HorasEmpregado " & _
            " WHERE HorasEmpregado.TipoHora In (2,3) AND HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & _
            " AND HorasEmpregado.CodigoExtra = " & rsDadosEscaloes.Rows(i).Item("Escalao") & _
            " AND HorasEmpregado.Data = " & chavedata & Format(dtData, "yyyy-MM-dd") & chavedata & " ORDER BY HorasEmpregado.DataInicio"

            ' These are overtime rows (TipoHora 2 or 3) still carrying the current tier's code.
            ' They include rows inserted by the previous pass, which is how the excess moves up
            ' through the tiers.
            rsDadosHE = LigacaoFastOLEDB.FastExecReader(sqlExtra)

            ' The next tier's code and group are read by stepping i forward and back. intEscalao
            ' is the code that excess hours and retags receive. intGrupoExtra is 0 when no tier
            ' follows, which blocks any split on the last tier.
            i += 1
            If i < rsDadosEscaloes.Rows.Count Then
                If Not IsDBNull(rsDadosEscaloes.Rows(i).Item("Escalao")) Then
                    intEscalao = CInt(rsDadosEscaloes.Rows(i).Item("Escalao"))
                Else
                    intEscalao = 0
                End If
                If Not IsDBNull(rsDadosEscaloes.Rows(i).Item("Grupo")) Then
                    intGrupoExtra = CInt(rsDadosEscaloes.Rows(i).Item("Grupo"))
                Else
                    intGrupoExtra = 0
                End If
            Else
                intGrupoExtra = 0
            End If
            i -= 1

            dtEscalao = IIf(IsDBNull(rsDadosEscaloes.Rows(i).Item("NumeroHorasEscalao")), #12:00:00 AM#, Format(rsDadosEscaloes.Rows(i).Item("NumeroHorasEscalao"), "HH:mm"))
            ' ctc compares against dtFoneFimEfectivo as the previous tier's rows left it (the
            ' default zero on the first tier). It is also true when this tier's threshold formats
            ' to 00:00.
            ctc = ((dtEscalao = #12:00:00 AM#) Or ((dtFoneFimEfectivo) = Format(rsDadosEscaloes.Rows(i).Item("NumeroHorasEscalao"), "HH:mm")))
            If Not IsDBNull(rsDadosEscaloes.Rows(i).Item("Grupo")) Then
                intGrpUtilizador = CInt(rsDadosEscaloes.Rows(i).Item("Grupo"))
            End If
            y = 0
            y2 = 0
            While y2 < rsDadosHE.Rows.Count
                If Not IsDBNull(rsDadosEscaloes.Rows(i).Item("NumeroHorasEscalao")) Then
                    dtFoneFimEfectivo = Format(rsDadosEscaloes.Rows(i).Item("NumeroHorasEscalao"), "HH:mm")
                Else
                    dtFoneFimEfectivo = #12:00:00 AM#
                End If

                ' dtInevitavel is the excess: the row's hours minus the tier width (threshold
                ' minus auxBreakEfectivo, the previous threshold in the same group), taking
                ' SomaHoras with -1 as subtraction.
                dtInevitavel = SomaHoras(CDate(rsDadosHE.Rows(y2).Item("Horas")), SomaHoras(dtFoneFimEfectivo, auxBreakEfectivo, -1), -1)

                If Not IsDBNull(rsDadosEscaloes.Rows(i).Item("NumeroHorasNormais")) Then
                    dtNormal = Format(rsDadosEscaloes.Rows(i).Item("NumeroHorasNormais"), "HH:mm")
                Else
                    dtNormal = #12:00:00 AM#
                End If

                ' Only reachable when normal hours are loaded. It recomputes the day's normal
                ' balance through somaHorasNormaisObras and saldos, then retags the row to the
                ' next tier if the balance comes out at zero and no existing record matches the
                ' row's duration.
                If dtFoneFimEfectivo = #12:00:00 AM# And dtNormal > #12:00:00 AM# Then
                    dataMarcacao = dtData
                    IniArr(totaldiaEfectivo, indiceEfectivo, False)
                    resultadoHorasNormais = ProcessamentoObras.somaHorasNormaisObras(lngNumeroEmpregado, dataMarcacao, totaldiaEfectivo, dtRegistoExiste, False, #12:00:00 AM#, #12:00:00 AM#)
                    horasNormais = saldos(lngNumeroEmpregado, intTipoHorario, lngHorario, CDate(Format(dataMarcacao, "yyyy-MM-dd")), resultadoHorasNormais, totaldiaEfectivo, False, Nothing, 0, 0, intIndiceUnico, #12:00:00 AM#)
                    dtFoneFimEfectivo = SomaHoras(SomaHoras(rsDadosEscaloes.Rows(i).Item("NumeroHorasNormais"), horasNormais, 1), rsDadosEscaloes.Rows(i).Item("NumeroHorasNormais"), -1)
                    If dtFoneFimEfectivo = #12:00:00 AM# And (dtRegistoExiste = #12:00:00 AM# Or dtRegistoExiste <> DateTimeDif(rsDadosHE.Rows(y2).Item("DataInicio"), rsDadosHE.Rows(y2).Item("DataFim"))) Then
                        TabelaNormais = LigacaoFastOLEDB.FastExecReader("Update HorasEmpregado Set CodigoExtra=" & intEscalao & " Where HorasEmpregado.TipoHora = " & rsDadosHE.Rows(y2).Item("TipoHora") & " And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.DataInicio = " & chavedata & Format(rsDadosHE.Rows(y2).Item("DataInicio"), "yyyy-MM-dd HH:mm:ss") & chavedata)
                    End If
                End If

                If Not IsDBNull(rsDadosHE.Rows(y2).Item("Horas")) Then
                    dtTotalHoras = Format(rsDadosHE.Rows(y2).Item("Horas"), "HH:mm")
                Else
                    dtTotalHoras = #12:00:00 AM#
                End If

                If Not IsDBNull(rsDadosEscaloes.Rows(i).Item("Grupo")) Then
                    intGrupo = CInt(rsDadosEscaloes.Rows(i).Item("Grupo"))
                Else
                    intGrupo = 0
                End If

                ' dtTotal is the tier width, the most hours a row may keep under this code.
                dtTotal = SomaHoras(dtFoneFimEfectivo, auxBreakEfectivo, -1)
                ' A split happens only for the first row of the tier, only when the row exceeds
                ' the width, and only when the next tier is in the same group with a nonzero code.
                ' Example, reading SomaHoras and DateTimeDif as add/subtract and span: thresholds
                ' 02:00 and 04:00 with codes 10 and 11. A code 10 row from 18:00 to 21:00 holding
                ' 03:00 is cut to 18:00–20:00 with 02:00, and a code 11 row from 20:00 to 21:00
                ' with 01:00 is added.
                If y = 0 And dtFoneFimEfectivo > auxBreakEfectivo And dtTotalHoras > dtTotal And intGrupo = intGrupoExtra And intEscalao > 0 Then

                    inicioTroca = SomaHoras(rsDadosHE.Rows(y2).Item("DataInicio"), DateTimeDif(auxBreakEfectivo, (rsDadosEscaloes.Rows(i).Item("NumeroHorasEscalao"))), 1)

                    fimTroca = rsDadosHE.Rows(y2).Item("DataFim")

                    ' DataInicio is matched to the second, so the update hits only this record.
                    ' The new DataFim is written to the minute.
                    sql = "Update HorasEmpregado Set DataFim=" & chavedata & Format(inicioTroca, "yyyy-MM-dd HH:mm") & chavedata & "," & " Horas=" & chavedata & "1899-12-30 " & Format(dtTotal, "HH:mm") & chavedata & " Where HorasEmpregado.TipoHora = " & rsDadosHE.Rows(y2).Item("TipoHora") & " And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.DataInicio = " & chavedata & Format(rsDadosHE.Rows(y2).Item("DataInicio"), "yyyy-MM-dd HH:mm:ss") & chavedata

                    lngResultado = LigacaoFastOLEDB.FastExecNonQuery(sql)

                    ' If a TipoHora 2 row with another code already starts at the split point, the
                    ' new row starts one second later. The insert keeps seconds, as do the
                    ' statements that match a record's own start, so the offset survives.
                    sqlExtra = "Select HorasEmpregado.NumeroEmpregado From HorasEmpregado Where HorasEmpregado.TipoHora=2 And HorasEmpregado.CodigoExtra<>" & intEscalao & " And HorasEmpregado.NumeroEmpregado=" & lngNumeroEmpregado & " And HorasEmpregado.DataInicio=" & chavedata & Format(inicioTroca, "yyyy-MM-dd HH:mm") & chavedata

                    If LigacaoFastOLEDB.FastExecScalar(sqlExtra) & "" <> "" Then
                        inicioTroca = DateAdd(DateInterval.Second, 1, inicioTroca)
                    End If

                    ' If the one-second shift, or an end at or before the split point, leaves the
                    ' start after the end, the end is rebuilt as start plus excess.
                    If inicioTroca > fimTroca Then fimTroca = SomaHoras(inicioTroca, dtInevitavel, 1)

                    sql = "Insert Into HorasEmpregado(NumeroEmpregado, TipoHora, Ano, Data, DataInicio, DataFim, Horas, CodigoExtra) Values(" & lngNumeroEmpregado & ", 2, " & Year(dtData) & ", " & chavedata & Format(dtData, "yyyy-MM-dd") & chavedata & ", " & chavedata & Format(inicioTroca, "yyyy-MM-dd HH:mm:ss") & chavedata & "," & chavedata & Format(fimTroca, "yyyy-MM-dd HH:mm") & chavedata & ", " & chavedata & "1899-12-30 " & Format(dtInevitavel, "HH:mm") & chavedata & ", " & intEscalao & ")"
                    sqlExtra = "Select HorasEmpregado.NumeroEmpregado From HorasEmpregado Where HorasEmpregado.NumeroEmpregado=" & lngNumeroEmpregado & " And HorasEmpregado.TipoHora=2 And HorasEmpregado.DataInicio=" & chavedata & Format(inicioTroca, "yyyy-MM-dd HH:mm:ss") & chavedata

                    ' The insert is skipped when a TipoHora 2 row already starts at that exact
                    ' second, so running the day again does not add duplicates. The inserted row
                    ' is always TipoHora 2, even when the split row was TipoHora 3.
                    If LigacaoFastOLEDB.FastExecScalar(sqlExtra) & "" = "" Then
                        LigacaoFastOLEDB.FastExecNonQuery(sql)
                    End If
                Else
                    ' inicioTroca keeps the last split point across rows and tiers. A row is
                    ' retagged only once a split has happened somewhere, when the row starts in a
                    ' different hour from that point, when no normal-hours record exists, and when
                    ' the row does not already carry the target code.
                    If ctc And inicioTroca <> #12:00:00 AM# And Hour(inicioTroca) <> Hour(CDate(rsDadosHE.Rows(y2).Item("DataInicio"))) And dtRegistoExiste = #12:00:00 AM# And rsDadosHE.Rows(y2).Item("CodigoExtra") <> intEscalao Then

                        sql = "Update HorasEmpregado Set CodigoExtra=" & intEscalao & " Where HorasEmpregado.TipoHora = " & rsDadosHE.Rows(y2).Item("TipoHora") & " And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.DataInicio = " & chavedata & Format(rsDadosHE.Rows(y2).Item("DataInicio"), "yyyy-MM-dd HH:mm:ss") & chavedata
                        LigacaoFastOLEDB.FastExecNonQuery(sql)
                    Else

                        ' When ctc is false, a later row of the tier is retagged only if its
                        ' excess equals the threshold to the minute, under the same hour, record
                        ' and code checks.
                        If ctc = False And y > 0 And Format(dtFoneFimEfectivo, "HH:mm") = Format(dtInevitavel, "HH:mm") And Hour(inicioTroca) <> Hour(CDate(rsDadosHE.Rows(y2).Item("DataInicio"))) And dtRegistoExiste = #12:00:00 AM# And rsDadosHE.Rows(y2).Item("CodigoExtra") <> intEscalao Then

                            sql = "Update HorasEmpregado Set CodigoExtra=" & intEscalao & " Where HorasEmpregado.TipoHora = " & rsDadosHE.Rows(y2).Item("TipoHora") & " And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.DataInicio = " & chavedata & Format(rsDadosHE.Rows(y2).Item("DataInicio"), "yyyy-MM-dd HH:mm:ss") & chavedata
                            LigacaoFastOLEDB.FastExecNonQuery(sql)
                        End If

                    End If
                End If
                y += 1
                y2 += 1
            End While
            rsDadosHE.Clear()
            ' The current threshold becomes the lower bound for the next tier's width. This i += 1
            ' is the outer loop's advance.
            If i < rsDadosEscaloes.Rows.Count Then
                If Not IsDBNull(rsDadosEscaloes.Rows(i).Item("NumeroHorasEscalao")) Then
                    auxBreakEfectivo = CDate(Format(rsDadosEscaloes.Rows(i).Item("NumeroHorasEscalao"), "HH:mm"))
                Else
                    auxBreakEfectivo = #12:00:00 AM#
                End If
                i += 1
                If i < rsDadosEscaloes.Rows.Count Then
                    If Not IsDBNull(rsDadosEscaloes.Rows(i).Item("Grupo")) Then
                        ' The carried bound is dropped when the next tier starts another group. A
                        ' null Grupo on the next tier keeps it.
                        If intGrpUtilizador <> rsDadosEscaloes.Rows(i).Item("Grupo") Then
                            auxBreakEfectivo = #12:00:00 AM#
                        End If
                    End If
                End If
            End If
        End While

        rsDadosEscaloes.Clear()

        Exit Sub
TrataErro:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " Escaloes() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        ' Execution goes back to the statement after the failing one, so processing continues
        ' rather than stopping.
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns 00:00 when no matching absence exists or when an error occurs, because the result is
    ''' set to midnight before anything can fail.
    ''' </summary>
    Function FaltasServico(ByVal lngNumeroEmpregado As Long, ByVal dtData As Date) As Date

        Dim rsFaltas As New DataTable
        Dim rsResultado As New DataTable
        Dim sql As String
        Dim chavedata As String
        On Error GoTo TrataErro

        FaltasServico = CDate("0:0:0")

        If BaseSqlCronos <> "" Then
            chavedata = "'"
        Else
            chavedata = "#"
        End If

        ' The SQL Server variant sums each row's hours as absolute minutes since 1899-12-30,
        ' giving a plain number.
        If BaseSqlCronos <> "" Then
            sql = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, Sum(Case When not HorasEmpregado.Horas Is Null Then abs(DateDiff(minute ,'1899-12-30',HorasEmpregado.Horas)) end) AS HorasFalta FROM Faltas, HorasEmpregado Where Faltas.CodigoFalta = HorasEmpregado.CodigoFalta And HorasEmpregado.TipoHora=1 And Faltas.ServicoExterno<> 0 And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.Data = " & chavedata & Format(dtData, "yyyy-MM-dd") & chavedata & " GROUP BY HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data"
        Else
            ' The Access variant sums the time values directly. The sum may come back typed as a
            ' date or as an OLE Automation number, which is why both are handled below.
            sql = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, Sum(HorasEmpregado.Horas) AS HorasFalta FROM Faltas, HorasEmpregado Where Faltas.CodigoFalta = HorasEmpregado.CodigoFalta And HorasEmpregado.TipoHora=1 And Faltas.ServicoExterno<> 0 And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.Data = " & chavedata & Format(dtData, "yyyy-MM-dd") & chavedata & " GROUP BY HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data"
        End If

        rsFaltas = LigacaoFastOLEDB.FastExecReader(sql)
        ' Any nonzero row count counts as true. The query groups by employee and date, so at most
        ' one row is expected.
        If rsFaltas.Rows.Count Then

            If BaseSqlCronos <> "" Then
                ' Example: rows of 01:30 and 00:45 sum to 135 minutes, which becomes 1899-12-30
                ' 02:15.
                FaltasServico = DateAdd(DateInterval.Minute, CDbl(rsFaltas.Rows(0).Item("HorasFalta")), CDate("1899-12-30"))
            ElseIf TypeOf rsFaltas.Rows(0).Item("HorasFalta") Is Date Then
                FaltasServico = CDate(rsFaltas.Rows(0).Item("HorasFalta"))
            Else
                ' An OLE Automation number counts days from 1899-12-30, so 0.5 means 12:00.
                FaltasServico = Date.FromOADate(CDbl(rsFaltas.Rows(0).Item("HorasFalta")))
            End If

        End If
        rsFaltas.Clear()

        ' TimeValue keeps only the time of day, so totals of 24 hours or more wrap. For example,
        ' 25:00 returns 01:00.
        FaltasServico = TimeValue(FaltasServico)

Sair:
        Exit Function
TrataErro:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " FaltasServico() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        ' Leaves the function with the last value assigned to FaltasServico, which is midnight
        ' when the failure came before the result was read.
        Resume Sair
    End Function

End Module
