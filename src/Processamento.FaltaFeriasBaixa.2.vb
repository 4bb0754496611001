' Computes time-of-day quantities for hours processing from schedule and absence tables, each
' function querying through FastExecReader or FastExecScalar with SQL built by string
' concatenation. FaltaFerias totals the minutes an employee recorded on one date against absences
' of type 3. Arredonda snaps a time to a rounding unit with a tolerance. HorasHorario sums the
' planned hours of up to three schedules for the weekday stored for that date, and also sets
' module-level flags and extra-time bounds from its first period row, so code reading those values
' depends on it having run for the same day. All three functions leave through the same error
' handler, which logs to ErrosWS.txt or shows a message box depending on MsgOk.
Imports System.Math
Imports System.Data.OleDb
Imports WelnoLia.LordaVex.FuncoesWeb
Imports WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB

Partial Module Processamento

    ''' <summary>
    ''' Returns the summed absence minutes as a time of day. With no matching rows the result stays
    ''' Nothing, and TimeValue then turns that into 00:00.
    ''' </summary>
    Public Function FaltaFerias(ByVal lngNumeroEmpregado As Long, ByVal dtData As Date) As Date
        Dim CmdFerias As String
        Dim TmpRegistos As New DataTable
        Dim RsFerias As New DataTable
        'ERRO 3F4 - 07.10.2010
        On Error GoTo TrataErro
        FaltaFerias = Nothing
        Dim aspa As String
        ' Chooses the date delimiter: apostrophes when BaseSqlCronos is set, otherwise the #
        ' delimiter that Access-style date literals use.
        If BaseSqlCronos <> "" Then
            aspa = "'"
        Else
            aspa = "#"
        End If
        ' Grouping by employee and date means at most one row comes back. Each Horas value becomes
        ' minutes by its distance from 1899-12-30, the base date of stored time values.
        CmdFerias = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, " & _
                    "Sum(Case When not HorasEmpregado.Horas Is Null Then abs(DateDiff(minute ,'1899-12-30',HorasEmpregado.Horas)) end) AS HorasFalta " & _
                    "FROM Faltas, HorasEmpregado Where Faltas.CodigoFalta = HorasEmpregado.CodigoFalta " & _
                    "And HorasEmpregado.TipoHora=1 " & _
                    "And Faltas.TipoFalta=3 " & _
                    "And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " And HorasEmpregado.Data = " & aspa & Format(dtData, "yyyy-MM-dd") & aspa & _
                    " GROUP BY HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data"

        RsFerias = FastExecReader(CmdFerias)

        If RsFerias.Rows.Count <> 0 Then
            ' On the BaseSqlCronos path the minute total is added back onto 1899-12-30, so 450
            ' minutes becomes 07:30 on that date. Otherwise the column value is used as returned.
            FaltaFerias = IIf(BaseSqlCronos <> "", DateAdd(DateInterval.Minute, RsFerias.Rows(0)("HorasFalta"), CDate("1899-12-30")), RsFerias.Rows(0)("HorasFalta"))
        End If
        'Fecha o conjunrto de registos
        RsFerias.Clear()
        ' Keeps only the time part. A total of 24 hours or more therefore wraps: 1500 minutes
        ' gives 01:00.
        FaltaFerias = TimeValue(FaltaFerias)
fim:
        Exit Function
' When MsgOk is 0 the error text is appended with a timestamp to ErrosWS.txt in the application
' folder; otherwise it is shown in a message box. Resume fim then returns whatever value had
' already been assigned.
TrataErro:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " FaltasServico() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Resume fim
    End Function

    Public Function Arredonda(ByVal dtHoras As Date, ByVal dtUnidade As Date, ByVal DepoisDe As Date) As Date
        Dim intMinutos As Integer
        Dim intHoras As Integer
        'ERRO 3F4 - 07.10.2010
        On Error GoTo TrataErro
        Arredonda = dtHoras
        ' A whole-hour unit is converted to minutes, so 01:00 gives 60. Otherwise only the minute
        ' part counts, so 01:30 is treated as 30.
        If Minute(dtUnidade) = 0 And Hour(dtUnidade) > 0 Then
            intMinutos = Hour(dtUnidade) * 60
        Else
            intMinutos = Minute(dtUnidade)
        End If
        If intMinutos > 0 Then
            Dim Original As Integer = (Hour(dtHoras) * 60) + Minute(dtHoras)
            ' Floors to the previous multiple of the unit. It rounds up only when the remainder
            ' exceeds DepoisDe's minutes. With a unit of 00:15 and DepoisDe of 00:05, 08:22 gives
            ' 502, floors to 495, and since the remainder 7 is more than 5 it becomes 510, that is
            ' 08:30. 08:17 leaves a remainder of 2 and stays 08:15.
            Dim Arredondado As Integer = Int(Original / intMinutos) * intMinutos
            If Original - Arredondado > Minute(DepoisDe) Then
                Arredondado = Arredondado + intMinutos
            End If
            ' Rounding 23:55 up reaches 1440 minutes, and TimeSerial(24, 0, 0) rolls that into
            ' midnight of the following day.
            Arredonda = TimeSerial(Int(Arredondado / 60), Arredondado Mod 60, 0)
        Else
            ' With a zero unit, a time later than a non-zero DepoisDe collapses to 00:00. Every
            ' other case keeps the dtHoras value assigned at the start.
            If dtUnidade = Nothing And DepoisDe > Nothing And dtHoras > DepoisDe Then
                Arredonda = CDate("00:00")
            Else
                Exit Function
            End If
        End If
fim:
        Exit Function
TrataErro:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " Arredonda() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Resume fim
    End Function

    ''' <summary>
    ''' Returns the planned time for the date as a time value, or 00:00 when no period rows match.
    ''' </summary>
    Public Function HorasHorario(ByVal lngNumeroEmpregado As Long, ByVal lngHorario As Long, ByVal lngHorario2 As Long, ByVal lngHorario3 As Long, ByVal TipoHorario As Integer, ByVal dtData As Date, ByVal totaldiaEfectivo As Date, ByVal dtMaximoHoras As Date, ByVal dtFaltasEmServicoAlmoco As Date) As Date
        Dim TmpRegistos As New DataTable
        Dim strSQL As String
        Dim TmpTempo As New DataTable
        Dim dtTempo As Date
        Dim Descanso As String = ""
        Dim i As Integer
        Dim DiaSemana As Integer
        Dim varAux As String
        'ERRO 3F4 - 07.10.2010
        On Error GoTo TrataErro
        'Obter o dia da semana
        varAux = "Select DiasProcEmpregado.DiadeSemana From DiasProcEmpregado Where DiasProcEmpregado.NumeroEmpregado=" & lngNumeroEmpregado & _
                        " And DiasProcEmpregado.Inicio='" & Format(dtData, "yyyy-MM-dd") & "'"
        ' The weekday number comes from the DiasProcEmpregado row whose Inicio equals the date,
        ' not from the calendar. This number picks the HorariosPeriodos rows.
        DiaSemana = FastExecScalar(varAux)
        'Criar instrução SQL
        strSQL = "SELECT HorariosPeriodos.DiaInicio, HorariosPeriodos.HoraInicio, " & _
        "HorariosPeriodos.DiaFim, HorariosPeriodos.HoraFim, HorariosPeriodos.MinimoHoras, " & _
        "HorariosPeriodos.MaximoHoras, HorariosTiposPeriodos.TipoHoras, " & _
        "HorariosTiposPeriodos.Descanso, Horarios.AnularTempDuranteRefeicao, " & _
        "Horarios.AnularTemposExtras, Horarios.TemposExtrasAnterioresA, " & _
        "Horarios.TemposExtrasPosterioresA, Horarios.Descricao, Horarios.AnularTemposExtrasSaldo " & _
        "FROM Horarios INNER JOIN (HorariosTiposPeriodos INNER JOIN HorariosPeriodos ON " & _
        "HorariosTiposPeriodos.TipoPeriodo = HorariosPeriodos.TipoPeriodo) ON " & _
        "Horarios.Horario = HorariosPeriodos.Horario WHERE Not HorariosPeriodos.HoraInicio Is Null And Not HorariosPeriodos.HoraFim Is Null " & _
        "And (HorariosPeriodos.Horario = " & lngHorario & " Or HorariosPeriodos.Horario = " & lngHorario2 & _
        " Or HorariosPeriodos.Horario = " & lngHorario3 & ")" & _
        " And HorariosPeriodos.DiaDeSemana = " & DiaSemana & _
        " And HorariosTiposPeriodos.Tipohoras <= 0 " & _
        "Order By HorariosPeriodos.TipoPeriodo"

        ' Only periods with both a start and an end set and a TipoHoras of zero or below are read.
        ' Ordering by TipoPeriodo fixes the order in which the loop accumulates them.
        TmpRegistos = FastExecReader(strSQL)

        ' The settings are read from the first row only, since i is still 0 here. These are
        ' module-level values used elsewhere, and when no rows are found they keep what an earlier
        ' call left.
        If TmpRegistos.Rows.Count <> 0 Then
            If Not IsDBNull(TmpRegistos.Rows(i)("AnularTempDuranteRefeicao")) Then
                blnAnularTempoDuranteRefeicao = TmpRegistos.Rows(i)("AnularTempDuranteRefeicao")
            End If
            If Not IsDBNull(TmpRegistos.Rows(i)("AnularTemposExtras")) Then
                blnAnularTemposExtras = TmpRegistos.Rows(i)("AnularTemposExtras")
            End If
            ' 00:01 serves as "not set". A null bound becomes 00:01 and is then replaced by the
            ' first period's HoraInicio, as is any bound whose minute is 1. The later bound gets
            ' HoraFim the same way.
            If IsDBNull(TmpRegistos.Rows(i)("TemposExtrasAnterioresA")) Then
                dtTemposExtrasAnterioresA = #12:01:00 AM#
            Else
                dtTemposExtrasAnterioresA = Format(TmpRegistos.Rows(i)("TemposExtrasAnterioresA"), "HH:mm")
            End If
            If Minute(dtTemposExtrasAnterioresA) = 1 Or dtTemposExtrasAnterioresA = #12:01:00 AM# Then
                dtTemposExtrasAnterioresA = Format(TmpRegistos.Rows(i)("HoraInicio"), "HH:mm")
            End If
            If IsDBNull(TmpRegistos.Rows(i)("TemposExtrasPosterioresA")) Then
                dtTemposExtrasPosterioresA = #12:01:00 AM#
            Else
                dtTemposExtrasPosterioresA = Format(TmpRegistos.Rows(i)("TemposExtrasPosterioresA"), "HH:mm")
            End If
            If Minute(dtTemposExtrasPosterioresA) = 1 Or dtTemposExtrasPosterioresA = #12:01:00 AM# Then
                dtTemposExtrasPosterioresA = Format(TmpRegistos.Rows(i)("HoraFim"), "HH:mm")
            End If
            If Not IsDBNull(TmpRegistos.Rows(i)("AnularTemposExtrasSaldo")) Then
                blnAnularTemposExtrasSaldo = TmpRegistos.Rows(i)("AnularTemposExtrasSaldo")
            End If
        End If

        'Pré-definição do tempo - 0 h.
        dtTempo = #12:00:00 AM#

        'Percorrer conjunto de registos
        '--------------------------------
        i = 0
        ' Rows without MinimoHoras add nothing to the total and are reported through RegistaErro
        ' as a badly defined schedule.
        While i < TmpRegistos.Rows.Count

            'Começar a trabalhar as horas directas:
            '-------------------------------------
            '««««««««««««««««««««««««««««««««««««
            'Registar o período FIXO de inícia mais tarde do que a entrada normal
            If dtTemposExtrasPosterioresA <> #12:01:00 AM# Then
                ' Across the rows, the later bound is pushed out to the latest HoraFim of any
                ' TipoHoras 0 period. Periods ending at 12:00 and 17:00 leave it at 17:00.
                If dtTemposExtrasPosterioresA < Format(TmpRegistos.Rows(i)("HoraFim"), "HH:mm") And TmpRegistos.Rows(i)("TipoHoras") = 0 Then
                    dtTemposExtrasPosterioresA = Format(TmpRegistos.Rows(i)("HoraFim"), "HH:mm")
                End If
            End If
            '««««««««««««««««««««««««««««««««««««
            '-------------------------------------
            'Fim de registar o período FIXO de inícia mais tarde do que a entrada normal

            If Not IsDBNull(TmpRegistos.Rows(i)("MinimoHoras")) Then
                'Se este registo é dia de trabalho, Flexível Anterior ou 
                'se é tempo de descanso (período de descanso que é o 1º período do horário) 
                'e já foi iniciada a contabilização de horas
                'anular a última contabilização
                If (TmpRegistos.Rows(i)("TipoHoras") = -1 Or (TmpRegistos.Rows(i)("TipoHoras") = 0 And TmpRegistos.Rows(i)("Descanso"))) And _
                dtTempo > CDate("00:00") Then
                    'Acumular apenas para a soma total dessa contabilização
                    If TipoHorario <= 2 And TmpRegistos.Rows(i)("TipoHoras") = -1 Then
                        ' For schedule types 2 or below, a TipoHoras -1 row reached after hours
                        ' have accumulated combines its MaximoHoras with the total through
                        ' SomaHoras with sign -1. TempoAlmoco is then called with that period's
                        ' data.
                        dtTempo = Format(SomaHoras(dtTempo, Format(TmpRegistos.Rows(i)("MaximoHoras"), "HH:mm"), -1), "HH:mm")
                    End If
                    'Verifica se é Horário com Almoço
                    TempoAlmoco(lngNumeroEmpregado, totaldiaEfectivo, dtData, TmpRegistos.Rows(i)("DiaInicio"), TmpRegistos.Rows(i)("HoraInicio"), TmpRegistos.Rows(i)("DiaFim"), TmpRegistos.Rows(i)("HoraFim"), TmpRegistos.Rows(i)("MinimoHoras"), TmpRegistos.Rows(i)("MaximoHoras"), TmpRegistos.Rows(i)("TipoHoras"), dtFaltasEmServicoAlmoco)
                Else
                    'Se não for dia de trabalho ou não é flefível e não é descanso acumula horas até ao máximo de horas
                    If TipoHorario = 3 Or (TipoHorario = 4 And Not TmpRegistos.Rows(i)("Descanso")) Then
                        ' Schedule type 3, and type 4 on non-rest rows, accumulate MinimoHoras
                        ' rather than the clock span of the period.
                        dtTempo = Format(SomaHoras(dtTempo, TmpRegistos.Rows(i)("MinimoHoras"), 1), "HH:mm")
                    ElseIf TmpRegistos.Rows(i)("TipoHoras") = 0 And Not TmpRegistos.Rows(i)("Descanso") Then
                        'QUANDO REGISTO É HORA
                        'Verificar se é período diurno
                        If TmpRegistos.Rows(i)("HoraFim") < TmpRegistos.Rows(i)("HoraInicio") Then
                            ' An end earlier than the start crosses midnight, so a day is added to
                            ' the end before subtracting: 22:00–06:00 gives 08:00.
                            dtTempo = Format(SomaHoras(dtTempo, SomaHoras(DateAdd(DateInterval.Day, 1, TmpRegistos.Rows(i)("HoraFim")), TmpRegistos.Rows(i)("HoraInicio"), -1), 1), "HH:mm")
                        ElseIf TmpRegistos.Rows(i)("HoraFim") = TmpRegistos.Rows(i)("HoraInicio") Then
                            ' Equal start and end means a full 24-hour period. The total is set to
                            ' midnight of the next day instead of being added to.
                            dtTempo = DateAdd(DateInterval.Minute, 1, CDate("23:59"))
                        Else
                            ' Adds end minus start, so 09:00–13:00 adds 04:00. Formatting as HH:mm
                            ' keeps only the time of day, so running totals wrap at 24 hours.
                            dtTempo = Format(SomaHoras(dtTempo, SomaHoras(TmpRegistos.Rows(i)("HoraFim"), TmpRegistos.Rows(i)("HoraInicio"), -1), 1), "HH:mm")
                        End If
                    End If
                End If
                'ERRO 11062 - 19.07.2011
                If TmpRegistos.Rows(i)("TipoHoras") = 0 And Not TmpRegistos.Rows(i)("Descanso") Then
                    ' A working TipoHoras 0 row without MaximoHoras still counts toward the total
                    ' but is reported as a badly defined schedule.
                    If Not IsDBNull(TmpRegistos.Rows(i)("MaximoHoras")) Then
                        dtMaximoHoras = Format(TmpRegistos.Rows(i)("MaximoHoras"), "HH:mm")
                    Else
                        'ERRO 11094 - 23/12/2011
                        RegistaErro(0, "Horário mal definido.", Str(lngHorario) & " - " & TmpRegistos.Rows(i)("Descricao"))
                    End If
                End If
            Else
                'ERRO 11094 - 23/12/2011
                RegistaErro(0, "Horário mal definido.", Str(lngHorario) & " - " & TmpRegistos.Rows(i)("Descricao"))
            End If
            i = i + 1

        End While
        ' The total can only be non-zero if some row with MinimoHoras set added to it.
        HorasHorario = dtTempo
        'Fecha o conjunrto de registos
        TmpRegistos.Clear()
fim:
        Exit Function
TrataErro:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " HorasHorario() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Resume fim
    End Function

End Module
