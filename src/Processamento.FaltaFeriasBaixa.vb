' Computes daily time figures for attendance processing. Two functions return the minutes an
' employee's absences of one type add up to on a day, as a time of day. One rounds a time to a
' configured unit, and one returns the working time a schedule sets for the employee's processed
' weekday. FaltaFerias and FaltaBaixa build the same SQL over Faltas and HorasEmpregado, differing
' only in TipoFalta, and run it through LigacaoFastOLEDB. HorasHorario also stores rule flags and
' overtime limits in variables declared outside it, and hands break periods to TempoAlmoco. On any
' error, each function logs to ErrosWS.txt when MsgOk is 0, or shows a message box otherwise, then
' returns whatever it had already set.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data
Imports Microsoft.Win32
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.OLEDB

Partial Module Processamento

    ''' <summary>
    ''' Returns the summed time of the employee's TipoFalta 3 absence hours (TipoHora 1) on dtData,
    ''' as a time of day.
    ''' </summary>
    Public Function FaltaFerias(ByVal lngNumeroEmpregado As Long, ByVal dtData As Date) As Date

        Dim rsHoras, rsHorarios As New DataTable
        Dim dtHoraEntrada, dtHoraSaida As Date

        On Error GoTo TrataErro

        ' CDate(Nothing) is the zero Date (midnight of 1/1/0001), so when no rows match, or an
        ' error hits before assignment, the caller gets 00:00.
        FaltaFerias = CDate(Nothing)

        Dim stringConformacaoData As String
        ' A non-empty BaseSqlCronos selects single-quote date literals for SQL Server; otherwise
        ' the Access-style # delimiter is used.
        If BaseSqlCronos <> "" Then
            stringConformacaoData = "'"
        Else
            stringConformacaoData = "#"
        End If

        Dim strSql As String
        ' Each Horas value is a duration stored as a time on the 1899-12-30 base date, so DateDiff
        ' against that base yields its minutes. Null Horas rows are left out of the Sum, so rows
        ' of 01:30 and 00:45 give 90 + 45 = 135.
        strSql = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, Sum(Case When not HorasEmpregado.Horas Is Null Then abs(DateDiff(minute ,'1899-12-30',HorasEmpregado.Horas)) end) AS HorasFalta"
        strSql = strSql & " FROM Faltas, HorasEmpregado"
        strSql = strSql & " Where Faltas.CodigoFalta = HorasEmpregado.CodigoFalta And HorasEmpregado.TipoHora=1 And Faltas.TipoFalta=3"
        strSql = strSql & " And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado
        strSql = strSql & " And HorasEmpregado.Data = " & stringConformacaoData & Format(dtData, "yyyy-MM-dd") & stringConformacaoData
        strSql = strSql & " GROUP BY HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data"
        rsHoras = LigacaoFastOLEDB.FastExecReader(strSql)

        ' Grouping by the single filtered employee and date yields at most one row.
        If rsHoras.Rows.Count <> 0 Then
            ' In SQL Server mode the minute total is laid back onto the base date, so 135 becomes
            ' 1899-12-30 02:15. Otherwise the column value is used as it comes back.
            FaltaFerias = IIf(BaseSqlCronos <> "", DateAdd(DateInterval.Minute, CDbl(rsHoras.Rows(0).Item("HorasFalta")), CDate("1899-12-30")), rsHoras.Rows(0).Item("HorasFalta"))
        End If
        rsHoras.Clear()
        ' TimeValue keeps only the time of day, giving 02:15. A total of a day or more wraps, so
        ' 1500 minutes (1899-12-31 01:00) comes out as 01:00.
        FaltaFerias = TimeValue(FaltaFerias)

Fim:
        Exit Function

' Errors go to ErrosWS.txt in the application directory when MsgOk is 0, otherwise to a message
' box. Resume Fim then exits with the value set so far.
TrataErro:
        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " FaltasFerias() " & Err().Description)
        Else
            MsgBox(Err().Description)
        End If
        Resume Fim

    End Function

    ''' <summary>
    ''' Same steps as FaltaFerias, but sums absences whose type has TipoFalta 14; the base-date
    ''' conversion and wrapping traced there apply here too.
    ''' </summary>
    Public Function FaltaBaixa(ByVal lngNumeroEmpregado As Long, ByVal dtData As Date) As Date

        Dim rsHoras, rsHorarios As New DataTable
        Dim dtHoraEntrada, dtHoraSaida As Date

        On Error GoTo TrataErro

        FaltaBaixa = CDate(Nothing)

        Dim stringConformacaoData As String
        If BaseSqlCronos <> "" Then
            stringConformacaoData = "'"
        Else
            stringConformacaoData = "#"
        End If

        Dim strSql As String
        strSql = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, Sum(Case When not HorasEmpregado.Horas Is Null Then abs(DateDiff(minute ,'1899-12-30',HorasEmpregado.Horas)) end) AS HorasFalta"
        strSql = strSql & " FROM Faltas, HorasEmpregado"
        strSql = strSql & " Where Faltas.CodigoFalta = HorasEmpregado.CodigoFalta And HorasEmpregado.TipoHora=1 And Faltas.TipoFalta=14"
        strSql = strSql & " And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado
        strSql = strSql & " And HorasEmpregado.Data = " & stringConformacaoData & Format(dtData, "yyyy-MM-dd") & stringConformacaoData
        strSql = strSql & " GROUP BY HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data"
        rsHoras = LigacaoFastOLEDB.FastExecReader(strSql)

        If rsHoras.Rows.Count <> 0 Then
            FaltaBaixa = IIf(BaseSqlCronos <> "", DateAdd(DateInterval.Minute, CDbl(rsHoras.Rows(0).Item("HorasFalta")), CDate("1899-12-30")), rsHoras.Rows(0).Item("HorasFalta"))
        End If
        rsHoras.Clear()
        FaltaBaixa = TimeValue(FaltaBaixa)

Fim:
        Exit Function

TrataErro:
        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " FaltasBaixa() " & Err().Description)
        Else
            MsgBox(Err().Description)
        End If
        Resume Fim

    End Function

    ''' <summary>
    ''' Rounds dtHoras to a multiple of the unit given in dtUnidade. The remainder is dropped unless
    ''' it exceeds the minute part of DepoisDe, in which case the time goes up to the next multiple.
    ''' </summary>
    Public Function Arredonda(ByVal dtHoras As Date, ByVal dtUnidade As Date, ByVal DepoisDe As Date) As Date

        On Error GoTo TrataErro

        Dim iRec As Integer
        Dim iUnidade As Integer

        Arredonda = dtHoras

        ' All three branches amount to hours * 60 + minutes of dtUnidade, e.g. 01:30 gives 90.
        If Minute(dtUnidade) = 0 And Hour(dtUnidade) > 0 Then
            iUnidade = Hour(dtUnidade) * 60
        ElseIf Minute(dtUnidade) > 0 And Hour(dtUnidade) > 0 Then
            iUnidade = Hour(dtUnidade) * 60 + Minute(dtUnidade)
        Else
            iUnidade = Minute(dtUnidade)
        End If

        If iUnidade > 0 Then
            ' Only the hours and minutes of dtHoras take part; seconds and the date part are
            ' ignored.
            iRec = Hour(dtHoras) * 60 + Minute(dtHoras)
            Dim troco As Integer
            ' Int floors to the unit below. For 07:52 with a 15-minute unit: iRec = 472, troco =
            ' 31 * 15 = 465.
            troco = Int(iRec / iUnidade) * iUnidade
            ' Only Minute(DepoisDe) is the tolerance; its hours are ignored. With tolerance 5, the
            ' remainder 7 rounds 472 up to 480 (08:00); 07:47 leaves 2 and stays at 465 (07:45).
            If iRec - troco > Minute(DepoisDe) Then troco = troco + iUnidade
            Arredonda = TimeSerial(Int(troco / 60), troco Mod 60, 0)
        ElseIf dtUnidade = CDate(Nothing) And DepoisDe > CDate(Nothing) And dtHoras > DepoisDe Then 'parametrização devidentemente incoerente
            Arredonda = CDate(Nothing)
        Else
            ' With a zero unit and no such case, dtHoras is returned unchanged.
            Exit Function
        End If

Fim:
        Exit Function

TrataErro:
        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " Arredonda() " & Err().Description)
        Else
            MsgBox(Err().Description)
        End If
        Resume Fim

    End Function

    ''' <summary>
    ''' Returns the daily working time of the employee's schedules (lngHorario, lngHorario2,
    ''' lngHorario3) for the weekday processed on dtData. Along the way it sets the meal and
    ''' overtime rule variables and passes break periods to TempoAlmoco.
    ''' </summary>
    Public Function HorasHorario(ByVal lngNumeroEmpregado As Long, ByVal lngHorario As Long, ByVal lngHorario2 As Long, ByVal lngHorario3 As Long, ByVal TipoHorario As Integer, ByVal dtData As Date, ByVal totaldiaEfectivo As Object, ByVal dtMaximoHoras As Date, ByVal dtFaltasEmServicoAlmoco As Date) As Date

        Dim consultaSql, nomeDiaSemana As String
        Dim rs, rsAux As New DataTable
        Dim iDiaSemana, i As Integer

        On Error GoTo TrataErro

        HorasHorario = CDate(Nothing)
        nomeDiaSemana = ""

        'desc: cálculo do dia da semana
        consultaSql = "Select DiasProcEmpregado.DiadeSemana From DiasProcEmpregado Where DiasProcEmpregado.NumeroEmpregado=" & lngNumeroEmpregado & " And DiasProcEmpregado.Inicio='" & Format(dtData, "yyyy-MM-dd") & "'"
        ' The weekday code comes from the DiasProcEmpregado row whose Inicio equals dtData. Here
        ' the date literal is always quoted with single quotes, regardless of BaseSqlCronos.
        iDiaSemana = LigacaoFastOLEDB.FastExecScalar(consultaSql)

        ' Takes periods of any of the three schedules for that weekday that have both times set
        ' and TipoHoras 0 or below. The TipoPeriodo order decides whether break rows are met
        ' before or after work rows in the loop.
        consultaSql = "SELECT HorariosPeriodos.DiaInicio, HorariosPeriodos.HoraInicio, HorariosPeriodos.DiaFim, HorariosPeriodos.HoraFim, HorariosPeriodos.MinimoHoras, HorariosPeriodos.MaximoHoras, HorariosTiposPeriodos.TipoHoras, HorariosTiposPeriodos.Descanso, Horarios.AnularTempDuranteRefeicao, Horarios.AnularTemposExtras, Horarios.TemposExtrasAnterioresA, Horarios.TemposExtrasPosterioresA, Horarios.Descricao, Horarios.AnularTemposExtrasSaldo FROM Horarios INNER JOIN (HorariosTiposPeriodos INNER JOIN HorariosPeriodos ON HorariosTiposPeriodos.TipoPeriodo = HorariosPeriodos.TipoPeriodo) ON Horarios.Horario = HorariosPeriodos.Horario WHERE Not HorariosPeriodos.HoraInicio Is Null And Not HorariosPeriodos.HoraFim Is Null And (HorariosPeriodos.Horario = " & lngHorario & " Or HorariosPeriodos.Horario = " & lngHorario2 & " Or HorariosPeriodos.Horario = " & lngHorario3 & ") And HorariosPeriodos.DiaDeSemana = " & iDiaSemana & " And HorariosTiposPeriodos.Tipohoras <= 0 Order By HorariosPeriodos.TipoPeriodo"
        rs = LigacaoFastOLEDB.FastExecReader(consultaSql)

        If rs.Rows.Count <> 0 Then
            ' i is still 0, so the first row alone supplies these settings. When no row is
            ' returned, the outside variables keep their previous values.
            If Not IsDBNull(rs.Rows(i).Item("AnularTempDuranteRefeicao")) Then blnAnularTempoDuranteRefeicao = CBool(rs.Rows(i).Item("AnularTempDuranteRefeicao"))
            If Not IsDBNull(rs.Rows(i).Item("AnularTemposExtras")) Then blnAnularTemposExtras = CBool(rs.Rows(i).Item("AnularTemposExtras"))
            If IsDBNull(rs.Rows(i).Item("TemposExtrasAnterioresA")) Then
                ' 00:01 serves as the "not set" marker for the overtime limits.
                dtTemposExtrasAnterioresA = CDate(#12:01:00 AM#)
            Else
                dtTemposExtrasAnterioresA = Format(rs.Rows(i).Item("TemposExtrasAnterioresA"), "HH:mm")
            End If
            ' Any limit whose minute is 1, e.g. 07:01, is treated as unset and replaced by the
            ' first period's HoraInicio; the same holds for HoraFim below.
            If Minute(dtTemposExtrasAnterioresA) = 1 Or dtTemposExtrasAnterioresA = CDate(#12:01:00 AM#) Then dtTemposExtrasAnterioresA = Format(rs.Rows(i).Item("HoraInicio"), "HH:mm")
            If IsDBNull(rs.Rows(i).Item("TemposExtrasPosterioresA")) Then
                dtTemposExtrasPosterioresA = CDate(#12:01:00 AM#)
            Else
                dtTemposExtrasPosterioresA = Format(rs.Rows(i).Item("TemposExtrasPosterioresA"), "HH:mm")
            End If
            If Minute(dtTemposExtrasPosterioresA) = 1 Or dtTemposExtrasPosterioresA = CDate(#12:01:00 AM#) Then dtTemposExtrasPosterioresA = Format(rs.Rows(i).Item("HoraFim"), "HH:mm")
            If Not IsDBNull(rs.Rows(i).Item("AnularTemposExtrasSaldo")) Then blnAnularTemposExtrasSaldo = CBool(rs.Rows(i).Item("AnularTemposExtrasSaldo"))
        End If

        Dim dtDiaSuperiorMediaJornada As Date = CDate(Nothing)
        i = 0
        While i < rs.Rows.Count
            ' Pushes the later-overtime limit out to the latest HoraFim among TipoHoras 0 rows. A
            ' first period ending 13:00 and another ending 18:00 leave it at 18:00.
            If dtTemposExtrasPosterioresA <> CDate(#12:01:00 AM#) Then
                If dtTemposExtrasPosterioresA < Format(rs.Rows(i).Item("HoraFim"), "HH:mm") And rs.Rows(i).Item("TipoHoras") = 0 Then
                    dtTemposExtrasPosterioresA = Format(rs.Rows(i).Item("HoraFim"), "HH:mm")
                End If
            End If
            ' Rows lacking MinimoHoras or MaximoHoras are only reported through RegistaErro and
            ' contribute nothing.
            If Not IsDBNull(rs.Rows(i).Item("MinimoHoras")) And Not IsDBNull(rs.Rows(i).Item("MaximoHoras")) Then
                ' A break row (TipoHoras -1, or 0 flagged Descanso) takes this path only once
                ' working time has accumulated. For TipoHorario up to 2 with TipoHoras -1, its
                ' MaximoHoras is passed to SomaHoras with -1 against the total before TempoAlmoco
                ' gets the period.
                If (rs.Rows(i).Item("TipoHoras") = -1 Or (rs.Rows(i).Item("TipoHoras") = 0 And rs.Rows(i).Item("Descanso"))) And dtDiaSuperiorMediaJornada > CDate(Nothing) Then
                    If TipoHorario <= 2 And rs.Rows(i).Item("TipoHoras") = -1 Then
                        dtDiaSuperiorMediaJornada = Format(FuncoesWeb.SomaHoras(dtDiaSuperiorMediaJornada, Format(rs.Rows(i).Item("MaximoHoras"), "HH:mm"), -1), "HH:mm")
                    End If
                    TempoAlmoco(lngNumeroEmpregado, totaldiaEfectivo, dtData, CInt(rs.Rows(i).Item("DiaInicio")), CDate(rs.Rows(i).Item("HoraInicio")), CInt(rs.Rows(i).Item("DiaFim")), CDate(rs.Rows(i).Item("HoraFim")), CDate(rs.Rows(i).Item("MinimoHoras")), CDate(rs.Rows(i).Item("MaximoHoras")), CInt(rs.Rows(i).Item("TipoHoras")), dtFaltasEmServicoAlmoco)
                ElseIf (TipoHorario = 4 And (rs.Rows(i).Item("TipoHoras") = -1 Or (rs.Rows(i).Item("TipoHoras") = 0 And rs.Rows(i).Item("Descanso")))) Then
                    TempoAlmoco(lngNumeroEmpregado, totaldiaEfectivo, dtData, CInt(rs.Rows(i).Item("DiaInicio")), CDate(rs.Rows(i).Item("HoraInicio")), CInt(rs.Rows(i).Item("DiaFim")), CDate(rs.Rows(i).Item("HoraFim")), CDate(rs.Rows(i).Item("MinimoHoras")), CDate(rs.Rows(i).Item("MaximoHoras")), CInt(rs.Rows(i).Item("TipoHoras")), dtFaltasEmServicoAlmoco)
                ElseIf (TipoHorario = 3 Or (TipoHorario = 4 And Not rs.Rows(i).Item("Descanso"))) Then
                    dtDiaSuperiorMediaJornada = Format(FuncoesWeb.SomaHoras(dtDiaSuperiorMediaJornada, CDate(rs.Rows(i).Item("MinimoHoras")), 1), "HH:mm")
                ElseIf rs.Rows(i).Item("TipoHoras") = 0 And Not rs.Rows(i).Item("Descanso") Then
                    ' An end earlier than the start crosses midnight, so HoraFim is moved to the
                    ' next day, e.g. 22:00–06:00.
                    If rs.Rows(i).Item("HoraFim") < rs.Rows(i).Item("HoraInicio") Then
                        dtDiaSuperiorMediaJornada = Format(FuncoesWeb.SomaHoras(dtDiaSuperiorMediaJornada, FuncoesWeb.SomaHoras(DateAdd(DateInterval.Day, 1, CDate(rs.Rows(i).Item("HoraFim"))), CDate(rs.Rows(i).Item("HoraInicio")), -1), 1), "HH:mm")
                    ElseIf rs.Rows(i).Item("HoraFim") = rs.Rows(i).Item("HoraInicio") Then
                        ' Equal start and end are taken as a full day: 23:59 plus one minute,
                        ' which is midnight of the following day.
                        dtDiaSuperiorMediaJornada = DateAdd(DateInterval.Minute, 1, CDate(#23:59:00#))
                    Else
                        dtDiaSuperiorMediaJornada = Format(FuncoesWeb.SomaHoras(dtDiaSuperiorMediaJornada, FuncoesWeb.SomaHoras(CDate(rs.Rows(i).Item("HoraFim")), CDate(rs.Rows(i).Item("HoraInicio")), -1), 1), "HH:mm")
                    End If
                End If
                ' dtMaximoHoras is overwritten by each work row, so the last such row in
                ' TipoPeriodo order wins.
                If rs.Rows(i).Item("TipoHoras") = 0 And Not rs.Rows(i).Item("Descanso") Then
                    If Not IsDBNull(rs.Rows(i).Item("MaximoHoras")) Then
                        dtMaximoHoras = Format(rs.Rows(i).Item("MaximoHoras"), "HH:mm")
                    Else
                        Call RegistaErro(0, "Horário mal definido.", Str(lngHorario) & " - " & rs.Rows(i).Item("Descricao"))
                    End If
                End If
            Else
                Call RegistaErro(0, "Horário mal definido.", Str(lngHorario) & " - " & rs.Rows(i).Item("Descricao"))
            End If
            i = i + 1
        End While

        ' The result is the accumulated working time, or the zero Date when no period applied.
        HorasHorario = dtDiaSuperiorMediaJornada
        rs.Clear()

Fim:
        Exit Function

TrataErro:
        If MsgOk = 0 Then
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " HorasHorario() " & Err().Description)
        Else
            MsgBox(Err().Description)
        End If
        Resume Fim

    End Function

End Module
