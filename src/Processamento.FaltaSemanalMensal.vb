' Books weekly or monthly absence and overtime for the schedule whose period carries absence type
' 9. It also gives uncoded absence rows the type 11 code, and inserts a clock punch only when none
' exists at the same instant. FaltaSemanalMensal reads one result set ordered by employee and day
' and adds up worked hours per employee and week, or per whole range. On the closing row it
' compares them with the theoretical hours and writes the difference through
' InserirHorasEmpregado. UltimaLinhaDia tells it whether the current row is the last of its
' employee's day, so each week is booked once. Durations are held as Date values counted from
' 1899-12-30 midnight.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports WelnoLia.LordaVex.FuncoesWeb
Imports WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB

Partial Module Processamento

    ''' <summary>
    ''' An initial employee of 0 means every employee from 1 up; otherwise both ends are inclusive.
    ''' Nothing is written when no type 9 absence exists, when its period has no schedule, or when
    ''' the start is not before DataFim.
    ''' </summary>
    Public Sub FaltaSemanalMensal(ByVal NumeroEmpregadoIni As Long, ByVal NumeroEmpregadoFim As Long, ByVal DataInicio As Date, ByVal DataFim As Date)
        Dim Sql As String
        Dim DataInicio_Aux, Ultimo_Dia_Mes As Date
        Dim DataFim_Aux As Date
        Dim RsFaltaSemanal As New DataTable
        Dim CodigoFalta, DiaSemana, CodigoExtra, DiasUteisPeriodo As Integer
        Dim CodigoFaltaHorario As Integer
        Dim NumeroEmpregado As Long
        Dim Horario As Long
        Dim HorasSemanais As Double
        Dim Rs As New DataTable
        Dim Dia_Semana As Integer
        Dim HoraFim, HorasFalta As Date
        Dim HorasFaltaMes, HorasExtra As Date
        Dim Horas, DataMin, HoraIni, HoraFimAse As Date
        Dim DataUltimoProcesso As Date
        Dim diasSemana As Integer
        Dim DiasSemanas As Integer
        Dim HorasDia As Double
        Dim AuxDiaSemana As Integer
        Dim DiaSemanaHorario As Integer
        Dim Ultimo_Dia_Mes_Semana As Date
        Dim DataIniAux, CentroCusto As String
        Dim DataInicio_Aux2 As Date
        Dim Condicao, blaAspas1, blaAspas2 As String
        Dim CodigoFaltaSql As String = ""
        Dim ZonaTerritorial As String = "*"
        Dim Colun As Integer
        On Error GoTo Erro_FaltaSemanalMensal

        DataInicio_Aux2 = DataInicioProcessamento(DataInicio)
        DataFim_Aux = DataFimProcessamento(DataFim)
        ' DataMin is the zero point for durations: h hours are stored as DataMin plus h hours, so
        ' comparing two such values compares the durations.
        DataMin = "1899-12-30 00:00:00"

        ' Without a type 9 absence code there is nothing to book weekly or monthly shortfalls
        ' against, so the routine ends here.
        CodigoFalta = LerCampoTabela("Faltas", "CodigoFalta", "TipoFalta = " & 9, 0)
        If CodigoFalta = 0 Then Exit Sub

        Sql = "Select Faltas.CodigoFalta From Faltas Where Faltas.Trabalho=-1"
        RsFaltaSemanal = FastExecReader(Sql)
        Colun = 0
        While Colun < RsFaltaSemanal.Rows.Count
            ' Builds a comma list of every absence code flagged as work (Trabalho = -1); the hour
            ' query keeps rows with these codes, so such absences still count as worked time.
            CodigoFaltaSql = CodigoFaltaSql & IIf(CodigoFaltaSql = "", "", ", ") & RsFaltaSemanal.Rows(Colun)("CodigoFalta")
            Colun += 1
        End While
        ' With no such codes the list becomes Null, which keeps the IN clause valid SQL while
        ' matching no row.
        If CodigoFaltaSql = "" Then CodigoFaltaSql = "Null"

        CodigoFaltaHorario = LerCampoTabela("Faltas", "CodigoFalta", "TipoFalta = " & 9, 0)
        ' The weekday on the period tied to that code sets the mode. A nonzero value, compared
        ' with Weekday counting Sunday as 1, is the day that closes each week. 0 selects monthly
        ' mode, which needs the last working day of DataFim's month and the working-day count of
        ' the range.
        DiaSemana = LerCampoTabela("HorariosPeriodos", "DiaDeSemana", "CodigoFalta = " & CodigoFaltaHorario, 0)
        DiaSemanaHorario = DiaSemana
        Sql = "Select HorariosPeriodos.Horario From HorariosPeriodos Where HorariosPeriodos.CodigoFalta=" & CodigoFaltaHorario
        ' Appending an empty string before Val turns a missing schedule into 0 instead of failing.
        Horario = Val(FastExecScalar(Sql) & "")

        Ultimo_Dia_Mes = #12:00:00 AM#
        If DiaSemana = 0 Then
            Ultimo_Dia_Mes = UltimoDiaMesUtil(DataFim)
            DiasUteisPeriodo = diasUteis(DataInicio, DataFim)
        End If
        ' Monthly mode without a last working day has no date to book on, so it stops like a
        ' missing code.
        If CodigoFaltaHorario = 0 Or (DiaSemana = 0 And Ultimo_Dia_Mes = #12:00:00 AM#) Then
            Exit Sub
        End If

        Dim Data_Ini As Date
        Data_Ini = DataInicio
        If Not DiaSemana = 0 Then
            ' In weekly mode the start moves forward to the first Monday, stopping early at the
            ' processing start date; the following Friday then closes that first week.
            While Weekday(Data_Ini, 1) <> vbMonday And Data_Ini <> DataInicio_Aux2
                Data_Ini = DateAdd(DateInterval.Day, 1, Data_Ini)
            End While
            Ultimo_Dia_Mes_Semana = Data_Ini
            While Weekday(Ultimo_Dia_Mes_Semana, 1) <> vbFriday
                Ultimo_Dia_Mes_Semana = DateAdd(DateInterval.Day, 1, Ultimo_Dia_Mes_Semana)
            End While
        End If
        ' Days from Data_Ini through that Friday, inclusive: a Monday start gives 5, a Wednesday
        ' start gives 3. This seeds the first expected hours before the per-employee recount
        ' replaces them.
        AuxDiaSemana = DateDiff(DateInterval.Day, Data_Ini, Ultimo_Dia_Mes_Semana, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1

        DataInicio_Aux = DataFim
        ' A start on or after DataFim leaves no days to process.
        If Data_Ini >= DataInicio_Aux Then Exit Sub

        DataIniAux = "1899-12-30 " & #12:00:00 AM#

        ' Date literals need single quotes when BaseSqlCronos is set and hash marks otherwise, as
        ' Access-style OLE DB syntax requires.
        If BaseSqlCronos <> "" Then
            blaAspas2 = "'"
        Else
            blaAspas2 = "#"
        End If

        Condicao = IIf(NumeroEmpregadoIni = 0, "HorasEmpregado.NumeroEmpregado >= " & 1, "HorasEmpregado.NumeroEmpregado >= " & NumeroEmpregadoIni & " And HorasEmpregado.NumeroEmpregado <= " & NumeroEmpregadoFim)
        Condicao = Condicao & " And Data>=" & blaAspas2 & Format(Data_Ini, "yyyy-MM-dd") & blaAspas2 & " And Data<=" & blaAspas2 & Format(DataInicio_Aux, "yyyy-MM-dd") & blaAspas2

        ''TipoHora In(0,1)
        Dim TiposHora As String
        TiposHora = "0,1"

        ' The two queries differ only in the schedule column read from DiasProcEmpregado: Horario1
        ' when the SQL database has it, Horario otherwise. The RIGHT JOIN keeps processed days
        ' that have no hour rows, so every day still appears and can close its week. Hours of
        ' types other than 0 and 1 count as zero. The loop below depends on the ORDER BY employee
        ' then day.
        If BaseSqlCronos <> "" And TemCampo("DiasProcEmpregado", "Horario1") Then
            Sql = "SELECT DiasProcEmpregado.CentroCusto, DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio, HorasEmpregado.DataInicio, " & _
            "HorasEmpregado.DataFim, Case When HorasEmpregado.TipoHora in(0,1) Then HorasEmpregado.Horas Else 0 End As Horas"
            Sql = Sql & " , DiasProcEmpregado.Horario1 As Horario, Horarios.HorasSemanais, Horarios.CodigoFalta, Horarios.CodigoExtra"
            Sql = Sql & " FROM (Horarios INNER JOIN (HorasEmpregado RIGHT JOIN DiasProcEmpregado ON " & _
            "(HorasEmpregado.Data = DiasProcEmpregado.Inicio) AND (HorasEmpregado.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado)) ON " & _
            "Horarios.Horario = DiasProcEmpregado.Horario1) INNER JOIN HorariosPeriodos ON Horarios.Horario = HorariosPeriodos.Horario"
            Sql = Sql & " WHERE (HorasEmpregado.TipoHora In (" & TiposHora & ") Or HorasEmpregado.TipoHora Is Null) " & _
            "AND ((DiasProcEmpregado.Horario1)<>0 Or DiasProcEmpregado.Horario1 Is Null)"
            Sql = Sql & " AND (Horarios.Horario=" & Horario & ")"
            Sql = Sql & " And ((HorasEmpregado.CodigoFalta Is Null Or HorasEmpregado.CodigoFalta In (" & CodigoFaltaSql & ")))"
            Sql = Sql & " AND (HorariosPeriodos.TipoPeriodo=1 Or HorariosPeriodos.TipoPeriodo IS Null)"
            ' In monthly mode only schedules whose own absence code is the type 9 code are read.
            Sql = Sql & IIf(Ultimo_Dia_Mes <> #12:00:00 AM#, " And Horarios.CodigoFalta=" & CodigoFaltaHorario, "") & " And " & Condicao
            Sql = Sql & " GROUP BY DiasProcEmpregado.CentroCusto, DiasProcEmpregado.NumeroEmpregado, " & _
            "DiasProcEmpregado.Inicio, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, Case When HorasEmpregado.TipoHora in(0,1) Then HorasEmpregado.Horas Else 0 End,"
            Sql = Sql & " DiasProcEmpregado.Horario1, Horarios.HorasSemanais, Horarios.CodigoFalta, Horarios.CodigoExtra"
            Sql = Sql & " ORDER BY DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio"
        Else
            Sql = "SELECT DiasProcEmpregado.CentroCusto, DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio, HorasEmpregado.DataInicio, " & _
            "HorasEmpregado.DataFim,  Case When HorasEmpregado.TipoHora in(0,1) Then HorasEmpregado.Horas Else 0 End As Horas"
            Sql = Sql & " , DiasProcEmpregado.Horario, Horarios.HorasSemanais, Horarios.CodigoFalta, Horarios.CodigoExtra"
            Sql = Sql & " FROM (Horarios INNER JOIN (HorasEmpregado RIGHT JOIN DiasProcEmpregado ON " & _
            "(HorasEmpregado.Data = DiasProcEmpregado.Inicio) AND (HorasEmpregado.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado)) ON " & _
            "Horarios.Horario = DiasProcEmpregado.Horario) INNER JOIN HorariosPeriodos ON Horarios.Horario = HorariosPeriodos.Horario"
            Sql = Sql & " WHERE (HorasEmpregado.TipoHora In (" & TiposHora & ") Or HorasEmpregado.TipoHora Is Null) " & _
            "AND ((DiasProcEmpregado.Horario)<>0 Or DiasProcEmpregado.Horario Is Null)"
            Sql = Sql & " AND (Horarios.Horario=" & Horario & ")"
            Sql = Sql & " And ((HorasEmpregado.CodigoFalta Is Null Or HorasEmpregado.CodigoFalta In (" & CodigoFaltaSql & ")))"
            Sql = Sql & " AND (HorariosPeriodos.TipoPeriodo=1 Or HorariosPeriodos.TipoPeriodo IS Null)"
            Sql = Sql & IIf(Ultimo_Dia_Mes <> #12:00:00 AM#, " And Horarios.CodigoFalta=" & CodigoFaltaHorario, "") & " And " & Condicao
            Sql = Sql & " GROUP BY DiasProcEmpregado.CentroCusto, DiasProcEmpregado.NumeroEmpregado, " & _
            "DiasProcEmpregado.Inicio, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, Case When HorasEmpregado.TipoHora in(0,1) Then HorasEmpregado.Horas Else 0 End,"
            Sql = Sql & " DiasProcEmpregado.Horario, Horarios.HorasSemanais, Horarios.CodigoFalta, Horarios.CodigoExtra"
            Sql = Sql & " ORDER BY DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio"
        End If
        RsFaltaSemanal = FastExecReader(Sql)

        Dim Data_Aux As Date
        Dim HF As Date
        Data_Aux = Data_Ini
        Colun = 0
        ' Targets come from the first row. Example: 40 weekly hours give 8 hours a day, since
        ' DiasSemanas is an Integer and rounds any non-multiple of 5. With 22 working days the
        ' monthly target HorasFaltaMes is 176 hours, and a full Monday-to-Friday first week sets
        ' HF to 40 hours.
        If RsFaltaSemanal.Rows.Count > 0 Then
            HorasDia = RsFaltaSemanal.Rows(Colun)("HorasSemanais")
            HF = DateAdd(DateInterval.Hour, HorasDia, DataMin)
            DiasSemanas = HorasDia / 5
            diasSemana = (DiasSemanas * DiasUteisPeriodo)
            HorasFaltaMes = DateAdd(DateInterval.Hour, diasSemana, DataMin)
            If Not IsDBNull(RsFaltaSemanal.Rows(Colun)("CodigoExtra")) Then
                CodigoExtra = RsFaltaSemanal.Rows(Colun)("CodigoExtra")
            End If
            HF = DateAdd(DateInterval.Hour, DiasSemanas * AuxDiaSemana, DataMin)
        End If

        ' One pass over the ordered rows; Horas carries the running total for the current employee
        ' and week.
        While Colun < RsFaltaSemanal.Rows.Count
            Data_Aux = RsFaltaSemanal.Rows(Colun)("Inicio")

            ' NumeroEmpregado starts at 0, so the first row always enters this branch. It resets
            ' the running hours and reloads the weekly hours and closing weekday for the new
            ' employee's schedule, but only while the previous weekly hours were positive.
            If NumeroEmpregado <> RsFaltaSemanal.Rows(Colun)("NumeroEmpregado") Then
                NumeroEmpregado = RsFaltaSemanal.Rows(Colun)("NumeroEmpregado")
                Horas = DataMin

                If HorasDia > 0 Then
                    HorasDia = RsFaltaSemanal.Rows(Colun)("HorasSemanais")
                    HF = DateAdd(DateInterval.Hour, HorasDia, DataMin)
                    DiaSemana = LerCampoTabela("HorariosPeriodos", "DiaDeSemana", "CodigoFalta = " & CodigoFaltaHorario & " And HorariosPeriodos.Horario=" & RsFaltaSemanal.Rows(Colun)("Horario"), 0)
                    DiaSemanaHorario = DiaSemana
                End If

                Data_Aux = RsFaltaSemanal.Rows(Colun)("Inicio")
                CentroCusto = ""
                ZonaTerritorial = "*"

                ' Holidays are looked up by the territorial zone of the row's cost centre; a row
                ' without a cost centre uses "*".
                If IsDBNull(RsFaltaSemanal.Rows(Colun)("CentroCusto")) Then
                    ZonaTerritorial = "*"
                Else
                    If Not IsDBNull(RsFaltaSemanal.Rows(Colun)("CentroCusto")) Then
                        CentroCusto = RsFaltaSemanal.Rows(Colun)("CentroCusto")
                        ZonaTerritorial = LerCampoTabela("CentroCusto", "ZonaTerritorial", "CentroCusto='" & Replace(CentroCusto, "'", "''") & "'", "*")
                    End If

                End If

                Ultimo_Dia_Mes_Semana = Data_Ini
                While Weekday(Ultimo_Dia_Mes_Semana, 1) <> vbMonday And Ultimo_Dia_Mes_Semana <> DataInicio_Aux2
                    Ultimo_Dia_Mes_Semana = DateAdd(DateInterval.Day, 1, Ultimo_Dia_Mes_Semana)
                End While
                AuxDiaSemana = 0
                ' Counts the first week's working days from Monday up to Saturday. A day counts if
                ' it is not a holiday in the zone, is a TipoPeriodo 1 day of the schedule and
                ' falls Monday to Friday. A holiday sets the weekday to -1, so both the lookup and
                ' the 2-6 range reject it. Example: 8 hours a day in a week with a Wednesday
                ' holiday gives 4 days and HF = 32 hours.
                While Weekday(Ultimo_Dia_Mes_Semana, 1) <> vbSaturday
                    Dia_Semana = Weekday(Ultimo_Dia_Mes_Semana, 1)
                    If DiaFeriado(Ultimo_Dia_Mes_Semana, ZonaTerritorial) Then
                        Dia_Semana = -1
                    Else
                        Dia_Semana = Weekday(Ultimo_Dia_Mes_Semana, 1)
                    End If

                    Sql = "Select HorariosPeriodos.DiadeSemana From HorariosPeriodos Where HorariosPeriodos.TipoPeriodo=1 And HorariosPeriodos.Horario=" & Horario & " And HorariosPeriodos.DiadeSemana=" & Dia_Semana
                    If FastExecScalar(Sql) & "" <> "" Then
                        If Dia_Semana >= 2 And Dia_Semana <= 6 Then
                            AuxDiaSemana += 1
                        End If
                    End If
                    Ultimo_Dia_Mes_Semana = DateAdd(DateInterval.Day, 1, Ultimo_Dia_Mes_Semana)
                End While
                HF = DateAdd(DateInterval.Hour, DiasSemanas * AuxDiaSemana, DataMin)
                DiaSemana = DiaSemanaHorario
                ' The walk stops on Saturday. If Saturday is the closing weekday and a holiday,
                ' the week closes one day earlier.
                If Weekday(Ultimo_Dia_Mes_Semana, 1) = DiaSemana Then
                    If DiaFeriado(Ultimo_Dia_Mes_Semana, ZonaTerritorial) Then
                        DiaSemana -= 1
                    End If
                End If
            Else
                ' Within one employee, each Monday starts a new week when a closing weekday is
                ' set. Hours restart at zero and the days are recounted as above, also stopping at
                ' DataFim_Aux, so a final partial week only expects hours for days inside the
                ' range.
                If DiaSemana > 0 And Weekday(Data_Aux, 1) = vbMonday Then
                    Horas = DataMin
                    Ultimo_Dia_Mes_Semana = Data_Aux
                    While Weekday(Ultimo_Dia_Mes_Semana, 1) <> vbMonday
                        Ultimo_Dia_Mes_Semana = DateAdd(DateInterval.Day, 1, Ultimo_Dia_Mes_Semana)
                    End While
                    AuxDiaSemana = 0
                    While Weekday(Ultimo_Dia_Mes_Semana, 1) <> vbSaturday And Ultimo_Dia_Mes_Semana <= DataFim_Aux
                        Dia_Semana = Weekday(Ultimo_Dia_Mes_Semana, 1)
                        If DiaFeriado(Ultimo_Dia_Mes_Semana, ZonaTerritorial) Then
                            Dia_Semana = -1
                        Else
                            Dia_Semana = Weekday(Ultimo_Dia_Mes_Semana, 1)
                        End If
                        Sql = "Select HorariosPeriodos.DiadeSemana From HorariosPeriodos Where HorariosPeriodos.TipoPeriodo=1 And HorariosPeriodos.Horario=" & Horario & " And HorariosPeriodos.DiadeSemana=" & Dia_Semana
                        If FastExecScalar(Sql) & "" <> "" Then
                            If Dia_Semana >= 2 And Dia_Semana <= 6 Then
                                AuxDiaSemana += 1
                            End If
                        End If
                        Ultimo_Dia_Mes_Semana = DateAdd(DateInterval.Day, 1, Ultimo_Dia_Mes_Semana)
                    End While
                    HF = DateAdd(DateInterval.Hour, DiasSemanas * AuxDiaSemana, DataMin)
                    DiaSemana = DiaSemanaHorario
                    If Weekday(Ultimo_Dia_Mes_Semana, 1) = DiaSemana Then
                        If DiaFeriado(Ultimo_Dia_Mes_Semana, ZonaTerritorial) Then
                            DiaSemana -= 1
                        End If
                    End If
                End If
            End If
            ' se atingiu-se a primeira segunda calcula as horas no caso do horario ter dias de falta de semana
            If Data_Aux <> DataUltimoProcesso Then

                Horas = DateAdd("h", Hour(RsFaltaSemanal.Rows(Colun)("Horas")), Horas)
                Horas = DateAdd("n", Minute(RsFaltaSemanal.Rows(Colun)("Horas")), Horas)
            End If

            If (Weekday(Data_Aux, 1) = DiaSemana Or Data_Aux = DataFim_Aux) And Not UltimaLinhaDia(RsFaltaSemanal, Colun) Then
                ' The week is booked on the last row of the closing day.
            ElseIf Weekday(Data_Aux, 1) = DiaSemana Or Data_Aux = DataFim_Aux Then
                'processa falta
                'processa falta de semana caso nao tenha atingido o horário teorico, caso contrario é processada hora extra


                DataUltimoProcesso = Data_Aux
                ' Hours below target book the gap as type 1 absence with the type 9 code on the
                ' closing day. Example: 30 worked hours against HF = 40 books 10 hours.
                If Horas < HF Then
                    HorasFalta = NumeroHoras2(Horas, HF)
                End If

                If HorasFalta > #12:00:00 AM# Then

                    InserirHorasEmpregado(NumeroEmpregado, Data_Aux, Data_Aux, Data_Aux, HorasFalta, 1, 0, CodigoFalta, 1, #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, False, 0, "", False, False, #12:00:00 AM#, 0, False, "0", 0, 0L)
                    ' Resetting here lets the next week start from no shortfall; the overtime test
                    ' in the Else relies on it being zero.
                    HorasFalta = #12:00:00 AM#
                Else
                    ' When the schedule has an overtime code, the surplus above target is booked
                    ' as type 2 hours under that code.
                    If CodigoExtra >= 1 Then
                        HorasExtra = LordaVex.FuncoesWeb.NumeroHoras(HF, Horas)
                        If HorasExtra > #12:00:00 AM# Then
                            InserirHorasEmpregado(NumeroEmpregado, Data_Aux, Data_Aux, Data_Aux, HorasExtra, 2, CodigoExtra, 0, 1, #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, False, 0, "", False, False, #12:00:00 AM#, 0, False, "0", 0, 0L)
                        End If
                    End If
                End If

            Else
                ' This monthly booking is reached only on rows that are neither the closing
                ' weekday nor DataFim_Aux; it fires on the last row of DataFim and books on the
                ' month's last working day. Each result is written twice: as the absence or
                ' overtime row, and as a type 4 row whose last-but-one argument is -1 for a
                ' shortfall and 1 for a surplus. Example: 150 hours against 176 writes 26 hours
                ' both ways.
                If Data_Aux = DataFim And Ultimo_Dia_Mes <> #12:00:00 AM# And UltimaLinhaDia(RsFaltaSemanal, Colun) Then

                    If Horas < HorasFaltaMes Then
                        HorasFalta = LordaVex.FuncoesWeb.NumeroHoras(Horas, HorasFaltaMes)
                        InserirHorasEmpregado(NumeroEmpregado, Ultimo_Dia_Mes, Ultimo_Dia_Mes, Ultimo_Dia_Mes, HorasFalta, 1, 0, CodigoFaltaHorario, 1, #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, False, 0, "", False, False, #12:00:00 AM#, 0, False, "0", 0, 0L)
                        InserirHorasEmpregado(NumeroEmpregado, Ultimo_Dia_Mes, Ultimo_Dia_Mes, Ultimo_Dia_Mes, HorasFalta, 4, 0, 0, 0, #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, False, 0, "", False, False, #12:00:00 AM#, 0, False, "0", -1, 0L)
                        HorasFalta = #12:00:00 AM#
                    Else
                        If CodigoExtra >= 1 Then
                            HorasExtra = LordaVex.FuncoesWeb.NumeroHoras(HorasFaltaMes, Horas)
                            InserirHorasEmpregado(NumeroEmpregado, Ultimo_Dia_Mes, Ultimo_Dia_Mes, Ultimo_Dia_Mes, HorasExtra, 2, CodigoExtra, 0, 1, #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, False, 0, "", False, False, #12:00:00 AM#, 0, False, "0", 0, 0L)
                            InserirHorasEmpregado(NumeroEmpregado, Ultimo_Dia_Mes, Ultimo_Dia_Mes, Ultimo_Dia_Mes, HorasExtra, 4, 0, 0, 0, #12:00:00 AM#, #12:00:00 AM#, #12:00:00 AM#, False, 0, "", False, False, #12:00:00 AM#, 0, False, "0", 1, 0L)
                        End If
                    End If

                End If
            End If

            ' Recording the employee lets the next row detect a change of employee.
            NumeroEmpregado = RsFaltaSemanal.Rows(Colun)("NumeroEmpregado")

            ' A row is consumed only once Data_Aux has reached its Inicio. After an employee
            ' change Data_Aux is set to that row's Inicio, so the row is consumed in the same
            ' pass.
            If RsFaltaSemanal.Rows(Colun)("Inicio") <= Data_Aux Then
                Colun += 1
            End If

        End While

        RsFaltaSemanal.Clear()

        Exit Sub

Erro_FaltaSemanalMensal:
        ' The two listed error numbers skip the failing statement and continue. Any other error is
        ' logged to ErrosWS.txt when MsgOk is 0, or shown in a message box, and ends the routine
        ' with later rows unbooked.
        If (Err.Number = 3022) Or (Err.Number = 3146) Then
            Resume Next
        End If
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " FaltaSemanalMensal() " & Err.Description)
        Else
            MsgBox(Err.Description, vbOKOnly)
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' True when the row is the table's last, or the next row has another employee or day. With
    ''' rows ordered by employee and day, this marks the last row of that employee's day.
    ''' </summary>
    Private Function UltimaLinhaDia(ByVal Tabela As DataTable, ByVal Linha As Integer) As Boolean
        If Linha >= Tabela.Rows.Count - 1 Then Return True
        Return Not Tabela.Rows(Linha + 1)("NumeroEmpregado").Equals(Tabela.Rows(Linha)("NumeroEmpregado")) _
            OrElse Not Tabela.Rows(Linha + 1)("Inicio").Equals(Tabela.Rows(Linha)("Inicio"))
    End Function

    ''' <summary>
    ''' Gives the type 11 absence code to every type 1 hour row that still has no code, for
    ''' employees and dates inside the inclusive ranges. Without a type 11 code nothing changes.
    ''' Unlike FaltaSemanalMensal, an initial employee of 0 is taken literally as the lower bound.
    ''' </summary>
    Public Sub FaltaporOmissao(ByVal lngNumeroEmpregadoIni As Long, ByVal lngNumeroEmpregadoFim As Long, ByVal dtDataIni As Date, ByVal dtDataFim As Date)

        ' verifica se falta com omissao nao apresentada (11)
        '(tipofalta = 11) ALTERAR O TIPO DE FALTA (11) [FALTA OMISSAO NAO APRESENTADO]
        Dim RsFaltaOmissao As New DataTable
        Dim CodigoFalta As Integer

        On Error GoTo Erro_FaltaporOmissao

        CodigoFalta = LerCampoTabela("Faltas", "CodigoFalta", "TipoFalta = " & 11, 0)
        If CodigoFalta = 0 Then
            Exit Sub
        End If

        Dim blaAspas2 As String
        If BaseSqlCronos <> "" Then
            blaAspas2 = "'"
        Else
            blaAspas2 = "#"
        End If

        ' The UPDATE runs through FastExecReader, and the returned table is not read.
        RsFaltaOmissao = FastExecReader("UPDATE HorasEmpregado SET HorasEmpregado.CodigoFalta = " & CodigoFalta _
        & " Where HorasEmpregado.TipoHora=1 And HorasEmpregado.CodigoFalta Is Null And HorasEmpregado.NumeroEmpregado >= " & lngNumeroEmpregadoIni _
        & " And HorasEmpregado.NumeroEmpregado <= " & lngNumeroEmpregadoFim & " And HorasEmpregado.Data >= " & blaAspas2 & Format(dtDataIni, "yyyy-MM-dd") _
        & blaAspas2 & " And HorasEmpregado.Data <= " & blaAspas2 & Format(dtDataFim, "yyyy-MM-dd") & blaAspas2)

        Exit Sub

Erro_FaltaporOmissao:
        ' No error number is resumed here, so every failure is logged or shown and the update is
        ' abandoned.
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " FaltaPorOmissao() " & Err.Description)
        Else
            MsgBox(Err.Description, vbOKOnly)
        End If
        Exit Sub

    End Sub


    ''' <summary>
    ''' Returns True when no punch exists for the employee at exactly DataHora_Ponto and the insert
    ''' is issued. Returns False when one already exists or an error occurs.
    ''' </summary>
    Public Function InserirNovoPonto(ByVal lngNumeroEmpregado As Long, ByVal Data_Ponto As Date, _
    ByVal DataHora_Ponto As Date, ByVal Manual As Integer, ByVal intStatusEntradaSaida As Integer, ByVal intFuncao As Integer) As Boolean

        Dim RsPonto As New DataTable

        On Error GoTo Erro_InserirNovoPonto

        Dim blaAspas2 As String
        Dim Inserir As Integer
        Dim RegistosAfectados As Long
        blaAspas2 = "'"

        '''' Verificar se existe a chave
        InserirNovoPonto = True
        Inserir = 1
        ' The existence test compares the exact timestamp as formatted by DataInglesaString, so a
        ' punch one second apart counts as new.
        If (FastExecScalar("Select NumeroEmpregado From Ponto Where NumeroEmpregado=" _
        & lngNumeroEmpregado & " And DataHora=" & blaAspas2 & DataInglesaString(DataHora_Ponto) & blaAspas2) & "" = "") Then
            Inserir = 2
            ' Data keeps only the date part of Data_Ponto; DataHora and DataHoraHorario both
            ' receive the same punch time.
            RegistosAfectados = FastExecNonQuery("Insert Into Ponto(NumeroEmpregado, Data, DataHora, DataHoraHorario, Funcao, StatusEntradaSaida, Manual) Values(" _
            & lngNumeroEmpregado & ", " & blaAspas2 & Format(CDate(DataInglesaString(Data_Ponto)), "yyyy-MM-dd") & blaAspas2 & ", " & blaAspas2 & DataInglesaString(DataHora_Ponto) & blaAspas2 & ", " & blaAspas2 & DataInglesaString(DataHora_Ponto) & blaAspas2 & ", " & intFuncao & ", " & intStatusEntradaSaida & ", " & Manual & ")")
        Else
            InserirNovoPonto = False
        End If

        Exit Function
Erro_InserirNovoPonto:
        ' Setting False first means the two error numbers resumed with Resume Next also end with a
        ' False result, and they are not logged.
        InserirNovoPonto = False
        If (Err.Number = 3022) Or (Err.Number = 3146) Then
            Resume Next
        End If
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " InserirNovoPonto() " & Err.Description)
        Else
            MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If
        Exit Function
    End Function

End Module
