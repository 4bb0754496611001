' Splits and recodes an employee's daily extra-hour records across consecutive tiers, and totals
' the absence hours booked under external-service absence codes. escaloes walks the tier
' definitions in group and threshold order. For each tier it reads that day's HorasEmpregado rows
' of types 2 and 3 carrying the tier's code. It then either cuts the first row at the tier's band
' width and inserts the remainder under the next tier's code, or moves whole rows to the next
' tier. Because the next pass queries by the next tier's code, remainders cascade through a group.
' Both routines build SQL text whose date delimiter follows BaseSqlCronos, and both send errors to
' ErrosWS.txt or a message box, depending on MsgOk.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.OLEDB
Partial Module Processamento

    ''' <summary>
    ''' Several locals carry state from one tier to the next: HoraInicio, novoInicio, IncMin and
    ''' GrupoEscaloes. Time values are stored through Format(..., "HH:mm"), so only the time of day
    ''' survives, and a time of 00:00 compares equal to Nothing.
    ''' </summary>
    Public Sub escaloes(ByVal lngNumeroEmpregado As Long, ByVal dtData As Date, ByVal intTipoHorario As Integer, ByVal lngHorario As Long, ByVal totaldiaEfectivo As Object)

        Dim rsEscaloes As New DataTable
        Dim rsHoras As New DataTable
        Dim LimiteEscalao As Date
        Dim HoraInicio As Date
        Dim nHora As Date
        Dim saldoExpirado As Date
        Dim nHoraNormais As Date
        Dim indicador As Integer
        Dim i As Integer
        Dim dtsaldo As Date
        Dim varContador As Integer
        Dim IncMin As Date
        Dim limpaHora As Boolean
        Dim GrupoHoras As Integer
        Dim lngRecordsAffected As Long
        Dim varContador1 As Integer
        Dim GrupoEscaloes As Integer
        Dim rsAuxEsc As New DataTable
        Dim novoInicio As Date
        Dim novoFim As Date
        Dim StrSql As String
        Dim DataFim As Date
        Dim carEsp As String
        Dim StrSqlEscaloes As String
        Dim GrupoActual As Integer
        Dim GrupoLinha As Integer
        Dim DataLimite As Date
        Dim saldoDia As Date
        Dim difEscalao As Date

        On Error GoTo TrataErros

        ' A zero employee number or an unset date leaves the records untouched.
        If lngNumeroEmpregado = 0 Or dtData = Nothing Then Exit Sub

        ' Quotes date literals with ' when BaseSqlCronos is set and with # otherwise; every
        ' literal built below goes through carEsp.
        If BaseSqlCronos <> "" Then
            carEsp = "'"
        Else
            carEsp = "#"
        End If

        ' Only tiers with a positive threshold are read. When CodNormalNoturno is 0,
        ' NumeroHorasNormais is the constant 1899-12-30, which formats to 00:00 and so disables
        ' the normal-hours branch further down.
        If CodNormalNoturno <> 0 Then
            StrSqlEscaloes = "SELECT EspecialidadesEscaloes.Escalao, " & _
                  "EspecialidadesEscaloes.NumeroHorasEscalao, " & _
                  "EspecialidadesEscaloes.Grupo, " & _
                  "EspecialidadesEscaloes.NumeroHorasNormais " & _
                  "FROM EspecialidadesEscaloes " & _
                  "WHERE EspecialidadesEscaloes.NumeroHorasEscalao > " & carEsp & "1899-12-30 12:00:00 AM" & carEsp & " " & _
                  "ORDER BY EspecialidadesEscaloes.Grupo, EspecialidadesEscaloes.NumeroHorasEscalao, EspecialidadesEscaloes.Escalao"
        Else
            StrSqlEscaloes = "SELECT EspecialidadesEscaloes.Escalao, " & _
                  "EspecialidadesEscaloes.NumeroHorasEscalao, " & _
                  "EspecialidadesEscaloes.Grupo, " & _
                  If(BaseSqlCronos <> "", "Cast('1899-12-30 12:00:00 AM' As DateTime)", "#1899-12-30#") & " As NumeroHorasNormais " & _
                  "FROM EspecialidadesEscaloes " & _
                  "WHERE EspecialidadesEscaloes.NumeroHorasEscalao > " & carEsp & "1899-12-30 12:00:00 AM" & carEsp & " " & _
                  "ORDER BY EspecialidadesEscaloes.Grupo, EspecialidadesEscaloes.NumeroHorasEscalao, EspecialidadesEscaloes.Escalao"
        End If

        ' Ordering by Grupo then NumeroHorasEscalao means consecutive rows of the same group
        ' describe growing thresholds, which the band arithmetic relies on.
        rsEscaloes = LigacaoFastOLEDB.FastExecReader(StrSqlEscaloes)

        varContador = 0

        Do While varContador < rsEscaloes.Rows.Count

            ' Reads the rows of this tier only, by start time, so i = 0 in the inner loop is the
            ' earliest row.
            StrSql = "SELECT HorasEmpregado.NumeroEmpregado, " & _
            "HorasEmpregado.Data, " & _
            "HorasEmpregado.DataInicio, " & _
            "HorasEmpregado.DataFim, " & _
            "HorasEmpregado.Horas, " & _
            "HorasEmpregado.CodigoExtra, " & _
            "HorasEmpregado.TipoHora " & _
            "FROM HorasEmpregado  " & _
            "WHERE HorasEmpregado.TipoHora In (2,3) AND HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " AND HorasEmpregado.CodigoExtra = " & _
            rsEscaloes.Rows(varContador)("Escalao") & " AND HorasEmpregado.Data = " & _
          carEsp & Format(dtData, "yyyy-MM-dd") & carEsp & _
            " ORDER BY HorasEmpregado.DataInicio"

            rsHoras = LigacaoFastOLEDB.FastExecReader(StrSql)

            ' Looks ahead at the next tier to get the code (GrupoEscaloes) and group (GrupoHoras)
            ' that overflow goes to, then steps varContador back.
            varContador = varContador + 1
            If varContador < rsEscaloes.Rows.Count Then
                If Not IsDBNull(rsEscaloes.Rows(varContador)("Escalao")) Then
                    GrupoEscaloes = CInt(rsEscaloes.Rows(varContador)("Escalao"))
                Else
                    GrupoEscaloes = 0
                End If
                If Not IsDBNull(rsEscaloes.Rows(varContador)("Grupo")) Then
                    GrupoHoras = CInt(rsEscaloes.Rows(varContador)("Grupo"))
                Else
                    GrupoHoras = 0
                End If
            Else
                ' On the last tier GrupoEscaloes keeps the value set on the previous pass while
                ' GrupoHoras becomes 0.
                GrupoHoras = 0
            End If
            varContador = varContador - 1

            LimiteEscalao = IIf(IsDBNull(rsEscaloes.Rows(varContador)("NumeroHorasEscalao")), Nothing, Format(rsEscaloes.Rows(varContador)("NumeroHorasEscalao"), "HH:mm"))
            ' HoraInicio here still holds the threshold set in the previous tier's inner loop, so
            ' limpaHora compares the current threshold with the previous one.
            limpaHora = (LimiteEscalao = Nothing) Or (HoraInicio = CDate(Format(rsEscaloes.Rows(varContador)("NumeroHorasEscalao"), "HH:mm")))

            If Not IsDBNull(rsEscaloes.Rows(varContador)("Grupo")) Then
                GrupoActual = rsEscaloes.Rows(varContador)("Grupo")
            End If

            i = 0
            varContador1 = 0
            Do While varContador1 < rsHoras.Rows.Count
                If Not IsDBNull(rsEscaloes.Rows(varContador)("NumeroHorasEscalao")) Then
                    ' A threshold of exactly whole days, such as 24:00, formats to 00:00 and
                    ' therefore equals Nothing.
                    HoraInicio = Format(rsEscaloes.Rows(varContador)("NumeroHorasEscalao"), "HH:mm")
                Else
                    HoraInicio = Nothing
                End If
                ' dtsaldo is the row's hours combined, through SomaHoras with -1, with the band
                ' width (this threshold against novoInicio, the previous threshold in the group).
                ' It is the part of the row that lies beyond this tier.
                dtsaldo = SomaHoras(CDate(rsHoras.Rows(varContador1)("Horas")), SomaHoras(HoraInicio, novoInicio, -1), -1)

                If Not IsDBNull(rsEscaloes.Rows(varContador)("NumeroHorasNormais")) Then
                    nHoraNormais = Format(rsEscaloes.Rows(varContador)("NumeroHorasNormais"), "HH:mm")
                Else
                    nHoraNormais = Nothing
                End If

                ' Reached only when the threshold's time of day is 00:00 and the normal hours are
                ' not 00:00.
                If HoraInicio = Nothing And nHoraNormais > Nothing Then

                    DataFim = dtData

                    ' Resets totaldiaEfectivo so the two calls below start from an empty day
                    ' total.
                    Call IniArr(totaldiaEfectivo, indiceEfectivo, False)

                    saldoExpirado = ProcessamentoObras.somaHorasNormaisObras(lngNumeroEmpregado, DataFim, totaldiaEfectivo, DataLimite, False, Nothing, Nothing)

                    saldoDia = saldos(lngNumeroEmpregado, intTipoHorario, _
                    lngHorario, _
                   Format(DataFim, "yyyy-MM-dd"), saldoExpirado, totaldiaEfectivo, False, Nothing, 0, 0, indicador, Nothing)
                    ' Recomputes HoraInicio from NumeroHorasNormais plus saldoDia minus
                    ' NumeroHorasNormais. When it comes out as 00:00, the update below can move
                    ' the row to the next tier.
                    HoraInicio = SomaHoras(SomaHoras(CDate(rsEscaloes.Rows(varContador)("NumeroHorasNormais")), saldoDia, 1), CDate(rsEscaloes.Rows(varContador)("NumeroHorasNormais")), -1)

                    ' The DataLimite test compares DataLimite with the row's own start-to-end
                    ' span.
                    If HoraInicio = Nothing And (DataLimite = Nothing Or Not (DataLimite = DateTimeDif(CDate(rsHoras.Rows(varContador1)("DataInicio")), CDate(rsHoras.Rows(varContador1)("DataFim"))))) Then
                        rsAuxEsc = LigacaoFastOLEDB.FastExecReader("Update HorasEmpregado Set CodigoExtra=" & GrupoEscaloes & _
                            " Where HorasEmpregado.TipoHora = " & rsHoras.Rows(varContador1)("TipoHora") & _
                           " And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.DataInicio = " & _
                            carEsp & Format(rsHoras.Rows(varContador1)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & carEsp)
                    End If
                End If

                If Not IsDBNull(rsHoras.Rows(varContador1)("Horas")) Then
                    nHora = Format(rsHoras.Rows(varContador1)("Horas"), "HH:mm")
                Else
                    nHora = Nothing
                End If

                If Not IsDBNull(rsEscaloes.Rows(varContador)("Grupo")) Then
                    GrupoLinha = rsEscaloes.Rows(varContador)("Grupo")
                Else
                    GrupoLinha = 0
                End If

                ' The band width of this tier. The split below keeps exactly this much in the
                ' current row.
                difEscalao = SomaHoras(HoraInicio, novoInicio, -1)
                'Insere registo de extras(efectivo)
                If i = 0 And HoraInicio > novoInicio And nHora > difEscalao And GrupoLinha = GrupoHoras And GrupoEscaloes > 0 Then

                    ' The split runs only on the first row, when the band has positive width, the
                    ' row exceeds it, and the next tier is in the same group with a code above 0.
                    ' Example, reading SomaHoras with 1/-1 as add/subtract: threshold 02:00, no
                    ' previous threshold, row 18:00–21:00 with 03:00. The row becomes 18:00–20:00
                    ' with 02:00, and a 20:00–21:00 row with 01:00 is inserted under the next
                    ' tier's code.
                    IncMin = SomaHoras(rsHoras.Rows(varContador1)("DataInicio"), DateTimeDif(novoInicio, CDate(rsEscaloes.Rows(varContador)("NumeroHorasEscalao"))), 1)

                    novoFim = rsHoras.Rows(varContador1)("DataFim")

                    StrSql = "Update HorasEmpregado Set DataFim=" & carEsp & _
                        Format(IncMin, "yyyy-MM-dd HH:mm") & carEsp & "," & _
                        " Horas=" & carEsp & "1899-12-30 " & Format(difEscalao, "HH:mm") & carEsp & _
                            " Where HorasEmpregado.TipoHora = " & rsHoras.Rows(varContador1)("TipoHora") & _
                            " And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.DataInicio = " & _
                            carEsp & Format(rsHoras.Rows(varContador1)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & carEsp

                    lngRecordsAffected = LigacaoFastOLEDB.FastExecNonQuery(StrSql)

                    ' If another type-2 row under a different code already starts at the split
                    ' point, the new row starts one second later. Rows are matched by DataInicio
                    ' to the second in the updates.
                    StrSql = "Select HorasEmpregado.NumeroEmpregado From HorasEmpregado Where HorasEmpregado.TipoHora=2 And HorasEmpregado.CodigoExtra<>" & _
                        GrupoEscaloes & " And HorasEmpregado.NumeroEmpregado=" & lngNumeroEmpregado & _
                        " And HorasEmpregado.DataInicio=" & carEsp & Format(IncMin, "yyyy-MM-dd HH:mm") & carEsp

                    If LigacaoFastOLEDB.FastExecScalar(StrSql) & "" <> "" Then
                        IncMin = DateAdd(DateInterval.Second, 1, IncMin)
                    End If
                    ' When the split point lies past the original end, the end is rebuilt as split
                    ' point plus remainder.
                    If IncMin > novoFim Then
                        novoFim = SomaHoras(IncMin, dtsaldo, 1)
                    End If

                    StrSql = "Insert Into HorasEmpregado(NumeroEmpregado, TipoHora, Ano, Data, DataInicio, DataFim, Horas, CodigoExtra)" & _
                        " Values(" & lngNumeroEmpregado & ", 2, " & Year(dtData) & _
                            ", " & carEsp & Format(dtData, "yyyy-MM-dd") & carEsp & ", " & _
                           carEsp & Format(IncMin, "yyyy-MM-dd HH:mm:ss") & carEsp & "," & _
                           carEsp & Format(novoFim, "yyyy-MM-dd HH:mm") & carEsp & ", " & _
                           carEsp & "1899-12-30 " & Format(dtsaldo, "HH:mm") & carEsp & ", " & _
                            GrupoEscaloes & ")"

                    ' The insert is skipped when a type-2 row already starts at that exact second,
                    ' so running the routine twice for a day does not duplicate the remainder.
                    If LigacaoFastOLEDB.FastExecScalar("Select HorasEmpregado.NumeroEmpregado From HorasEmpregado Where HorasEmpregado.NumeroEmpregado=" & _
                        lngNumeroEmpregado & " And HorasEmpregado.TipoHora=2 And HorasEmpregado.DataInicio=" & _
                        carEsp & Format(IncMin, "yyyy-MM-dd HH:mm:ss") & carEsp) & "" = "" Then
                        LigacaoFastOLEDB.FastExecNonQuery(StrSql)
                    End If

                ElseIf limpaHora And IncMin <> Nothing And Hour(IncMin) <> Hour(CDate(rsHoras.Rows(varContador1)("DataInicio"))) And DataLimite = Nothing _
                    And rsHoras.Rows(varContador1)("CodigoExtra") <> GrupoEscaloes Then

                    ' Moves a whole row to the next tier. This applies when the threshold is unset
                    ' or unchanged from the previous tier, a split has happened earlier (IncMin
                    ' set), the row starts in a different hour from that split, and DataLimite is
                    ' unset.
                    StrSql = "Update HorasEmpregado Set CodigoExtra=" & GrupoEscaloes & _
                    " Where HorasEmpregado.TipoHora = " & rsHoras.Rows(varContador1)("TipoHora") & _
                     " And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.DataInicio = " & _
                    carEsp & Format(rsHoras.Rows(varContador1)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & carEsp

                    LigacaoFastOLEDB.FastExecNonQuery(StrSql)
                Else
                    ' For later rows, the row moves to the next tier only when its overflow equals
                    ' the threshold in HH:mm and the other conditions match those of the branch
                    ' above.
                    If (Not limpaHora) And i > 0 And CStr(Format(HoraInicio, "HH:mm")) = CStr(Format(dtsaldo, "HH:mm")) _
                      And Hour(IncMin) <> Hour(CDate(rsHoras.Rows(varContador1)("DataInicio"))) And DataLimite = Nothing And rsHoras.Rows(varContador1)("CodigoExtra") <> GrupoEscaloes Then

                        StrSql = "Update HorasEmpregado Set CodigoExtra=" & GrupoEscaloes & _
                               " Where HorasEmpregado.TipoHora = " & rsHoras.Rows(varContador1)("TipoHora") & _
                                " And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.DataInicio = " & _
                               carEsp & Format(rsHoras.Rows(varContador1)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & carEsp

                        LigacaoFastOLEDB.FastExecNonQuery(StrSql)
                    End If

                End If
                i = i + 1
                varContador1 = varContador1 + 1
            Loop

            rsHoras.Clear()

            ' The current threshold becomes the lower edge of the next tier's band.
            If varContador < rsEscaloes.Rows.Count Then
                If Not IsDBNull(rsEscaloes.Rows(varContador)("NumeroHorasEscalao")) Then
                    novoInicio = Format(rsEscaloes.Rows(varContador)("NumeroHorasEscalao"), "HH:mm")
                Else
                    novoInicio = Nothing
                End If
                varContador = varContador + 1

                If varContador < rsEscaloes.Rows.Count Then
                    If Not IsDBNull(rsEscaloes.Rows(varContador)("Grupo")) Then
                        ' When the next tier starts a new group, its band is measured from 00:00
                        ' again.
                        If GrupoActual <> rsEscaloes.Rows(varContador)("Grupo") Then
                            novoInicio = Nothing
                        End If
                    End If
                End If
            End If
        Loop

        rsEscaloes.Clear()

        Exit Sub

TrataErros:
        ' After reporting, execution reaches End Sub, so an error stops all remaining tiers.
        ' Updates already sent stay applied.
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " Escaloes() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

    End Sub

    ''' <summary>
    ''' Returns the day's total absence time, as a time of day, for absences whose code has a
    ''' nonzero ServicoExterno. It returns Nothing when there are none.
    ''' </summary>
    Public Function FaltasServico(ByVal lngNumeroEmpregado As Long, ByVal dtData As Date) As Date

        Dim rss As New DataTable
        Dim rsMotivos As New DataTable
        Dim SQL As String
        Dim carEsp As String

        On Error GoTo TrataErros
        ' Stays Nothing when no rows match or when an error occurs before a value is assigned.
        FaltasServico = Nothing

        If BaseSqlCronos <> "" Then
            carEsp = "'"
        Else
            carEsp = "#"
        End If

        If BaseSqlCronos <> "" Then
            ' On SQL Server each entry becomes the absolute number of minutes from the 1899-12-30
            ' base, and those minutes are summed. For example, 01:30 and 02:00 give 210.
            SQL = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, " & _
                                 "Sum(Case When not HorasEmpregado.Horas Is Null Then " & _
                                 "abs(DateDiff(minute ,'1899-12-30',HorasEmpregado.Horas)) " & _
                                 "end) AS HorasFalta"
            SQL = SQL & " FROM Faltas, HorasEmpregado"
            SQL = SQL & " Where Faltas.CodigoFalta = HorasEmpregado.CodigoFalta And " & _
                         "HorasEmpregado.TipoHora=1 And Faltas.ServicoExterno<> 0"
            SQL = SQL & " And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado
            SQL = SQL & " And HorasEmpregado.Data = " & carEsp & Format(dtData, "yyyy-MM-dd") & carEsp
            SQL = SQL & " GROUP BY HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data"
        Else
            SQL = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, Sum(HorasEmpregado.Horas) AS HorasFalta"
            SQL = SQL & " FROM Faltas, HorasEmpregado"
            SQL = SQL & " Where Faltas.CodigoFalta = HorasEmpregado.CodigoFalta And HorasEmpregado.TipoHora=1 And Faltas.ServicoExterno<> 0"
            SQL = SQL & " And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado
            SQL = SQL & " And HorasEmpregado.Data = " & carEsp & Format(dtData, "yyyy-MM-dd") & carEsp
            SQL = SQL & " GROUP BY HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data"
        End If

        rss = LigacaoFastOLEDB.FastExecReader(SQL)

        If rss.Rows.Count <> 0 Then
            If BaseSqlCronos <> "" Then
                ' Adds the summed minutes back to the base date: 210 minutes gives 03:30. A NULL
                ' sum raises an error here.
                FaltasServico = DateAdd(DateInterval.Minute, CDbl(rss.Rows(0)("HorasFalta")), CDate("1899-12-30"))
            ElseIf TypeOf rss.Rows(0)("HorasFalta") Is Date Then
                FaltasServico = CDate(rss.Rows(0)("HorasFalta"))
            Else
                FaltasServico = Date.FromOADate(CDbl(rss.Rows(0)("HorasFalta")))
            End If
        End If
        rss.Clear()

        ' Keeps only the time of day, so totals of 24 hours or more wrap around: 25 hours returns
        ' 01:00.
        FaltasServico = TimeValue(FaltasServico)

Sair:

        Exit Function

TrataErros:
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " FaltasServico() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

        ' Returns through Sair, so callers get whatever value was assigned before the error.
        Resume Sair

    End Function

End Module
