' Gives absence codes and balancing records to employee hour rows in HorasEmpregado, for an
' employee-number range and a date range. CreditoMensal spends each employee's monthly credit on
' uncoded type-1 rows, and splits a row when only part of it is covered. FaltaSemanalMensal adds
' up type-0 hours per week or per period and inserts absence, extra and type-4 records for the
' shortfall or excess. FaltaporOmissao puts a default code on every type-1 row that still has no
' code. Each routine looks up its code in Faltas by TipoFalta and stops when that lookup returns
' 0. Every routine builds its SQL as text, picks ' or # as the date delimiter from BaseSqlCronos,
' and reports errors to ErrosWS.txt or a message box depending on MsgOk.
Partial Module Processamento


    ''' <summary>
    ''' Walks the uncoded type-1 rows in the range and codes them with the credit absence code until
    ''' the employee's monthly CreditoMensal allowance from qryHorarios is used up.
    ''' </summary>
    Public Sub CreditoMensal(ByVal NumeroEmpregadoIni As Long, ByVal NumeroEmpregadoFim As Long, ByVal DataInicio As Date, ByVal DataFim As Date)

        Dim TotDiasHora As New DataTable
        Dim Dt2 As New DataTable
        Dim RsH As New DataTable

        Dim Dt As Date
        Dim Afeta(1, 2) As Date
        Dim Sql As String
        Dim ControlaRS As Long
        Dim i As Integer
        Dim CodigoFaltaCredito As Integer
        Dim Carac As String
        Dim Credito As Date
        Dim TotHorasPrenchidas As Date

        On Error GoTo erro

        If BaseSqlCronos <> "" Then
            Carac = "'"
        Else
            Carac = "#"
        End If

        ' Code of the absence type 5 (the credit code), or 0 when none exists; with 0 the routine
        ' writes nothing.
        CodigoFaltaCredito = WelnoLia.LordaVex.FuncoesWeb.LerCampoTabela("Faltas", "CodigoFalta", "TipoFalta = 5", 0)


        If CodigoFaltaCredito > 0 Then

            ' There is no ORDER BY, so rows come in the order the database returns them. The
            ' credit sum is read again for each row, so a row coded earlier in the loop reduces
            ' the credit left for the rows after it.
            Sql = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, " & _
                  "HorasEmpregado.CodigoFalta, HorasEmpregado.TipoHora FROM HorasEmpregado Where HorasEmpregado.CodigoFalta Is Null And " & _
                  "HorasEmpregado.TipoHora = 1 And HorasEmpregado.NumeroEmpregado >= " & NumeroEmpregadoIni & " And HorasEmpregado.NumeroEmpregado <= " & NumeroEmpregadoFim & " " & _
                  "And HorasEmpregado.Data >= " & Carac & Format(DataInicio, "yyyy-MM-dd") & Carac & " And HorasEmpregado.Data <= " & Carac & Format(DataFim, "yyyy-MM-dd") & Carac

            TotDiasHora = WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(Sql)
            i = 0

            While i < TotDiasHora.Rows.Count 'percorre dias da Tabela

                ControlaRS = TotDiasHora.Rows(i).Item("NumeroEmpregado")
                ' The sum covers the calendar month of the DataInicio parameter, not the month of
                ' the current row, and counts only rows already carrying the credit code.
                Dt2 = WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT Sum(Horas) AS TotHorasFalta FROM HorasEmpregado WHERE CodigoFalta = " & Str(CodigoFaltaCredito) & " And NumeroEmpregado = " & TotDiasHora.Rows(i).Item("NumeroEmpregado") & " And Year(HorasEmpregado.DataInicio) = " & Year(DataInicio) & " And Month(HorasEmpregado.DataInicio) = " & Month(DataInicio))

                If Not IsDBNull(Dt2.Rows(0).Item("TotHorasFalta")) Then
                    TotHorasPrenchidas = Dt2.Rows(0).Item("TotHorasFalta")
                Else
                    ' With no credit rows yet, the Nothing date formats as "00:00" in the
                    ' comparison below.
                    TotHorasPrenchidas = Nothing
                End If

                Dt2.Clear()

                ' When the employee has no CreditoMensal the default is midnight, so "00:00" is
                ' never less than "00:00" and the row is left uncoded.
                Credito = CDate(WelnoLia.LordaVex.FuncoesWeb.LerCampoTabela("qryHorarios", "CreditoMensal", "NumeroEmpregado = " & ControlaRS, #00:00:00#))

                ' Both sides are zero-padded "HH:mm" strings, so string order matches time order.
                ' For example, 06:30 already credited against an 08:00 credit gives "06:30" <
                ' "08:00", so the row is processed.
                If Format(TotHorasPrenchidas, "HH:mm") < Format(Credito, "HH:mm") Then

                    ' Dt is what DateTimeDif returns for the credit against the already-credited
                    ' hours plus this row's hours. A positive Dt leads to the split branch below.
                    Dt = WelnoLia.LordaVex.FuncoesWeb.DateTimeDif(Credito, WelnoLia.LordaVex.FuncoesWeb.SomaHoras(TotHorasPrenchidas, (TotDiasHora.Rows(i).Item("Horas")), 1))
                    ' Reloads the exact row by employee and DataInicio while still requiring
                    ' TipoHora 1 and a null CodigoFalta. This makes sure the row is still uncoded
                    ' before it is changed.
                    Sql = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, " & _
                          "HorasEmpregado.CodigoFalta, HorasEmpregado.TipoHora FROM HorasEmpregado " & _
                          " WHERE HorasEmpregado.TipoHora = 1 AND HorasEmpregado.CodigoFalta Is Null AND HorasEmpregado.NumeroEmpregado = " & TotDiasHora.Rows(i).Item("NumeroEmpregado") & " And HorasEmpregado.DataInicio = " & _
                          Carac & Format(TotDiasHora.Rows(i).Item("DataInicio"), "yyyy-MM-dd HH:mm:ss") & Carac & " ORDER BY HorasEmpregado.DataInicio"
                    Dt2 = WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(Sql)

                    If Dt2.Rows.Count = 0 Then
                        'não tem registos que escrever
                    Else
                        ' Split case: the existing row is cut to end at Afeta(1,1) and gets the
                        ' credit code. A new type-1 row with Dt hours is then inserted from
                        ' Afeta(1,1) to the row's original DataFim.
                        If Dt > #00:00:00# Then
                            Afeta(1, 1) = WelnoLia.LordaVex.FuncoesWeb.SomaHoras(CDate(TotDiasHora.Rows(i).Item("DataInicio")), WelnoLia.LordaVex.FuncoesWeb.DateTimeDif(Dt, CDate(TotDiasHora.Rows(i).Item("Horas"))), 1)
                            Afeta(1, 2) = CDate(TotDiasHora.Rows(i).Item("DataFim"))

                            ' Horas is stored as a time on the 1899-12-30 base date, so the time
                            ' text from DateTimeDif is prefixed with that date inside the
                            ' delimiters.
                            RsH = WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Update HorasEmpregado Set DataFim=" & Carac & Format(Afeta(1, 1), "yyyy-MM-dd HH:mm:ss") & Carac & "," & " Horas=" & Carac & "1899-12-30 " & WelnoLia.LordaVex.FuncoesWeb.DateTimeDif(Dt, TotDiasHora.Rows(i).Item("Horas")) & Carac & ", CodigoFalta=" & CodigoFaltaCredito & " Where HorasEmpregado.TipoHora = 1 And HorasEmpregado.NumeroEmpregado = " & TotDiasHora.Rows(i).Item("NumeroEmpregado") & " And HorasEmpregado.DataInicio = " & Carac & Format(TotDiasHora.Rows(i).Item("DataInicio"), "yyyy-MM-dd HH:mm:ss") & Carac)
                            InserirHorasEmpregado(TotDiasHora.Rows(i).Item("NumeroEmpregado"), Afeta(1, 1), Afeta(1, 1), Afeta(1, 2), Dt, 1, 0, 0, 1, #00:00:00#, #00:00:00#, #00:00:00#, False, 0, "", False, False, #00:00:00#, 0, False, "0", 0, 0)
                        Else
                            ' Otherwise the whole row is given the credit code unchanged.
                            RsH = WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Update HorasEmpregado Set CodigoFalta=" & CodigoFaltaCredito & " Where HorasEmpregado.TipoHora = 1 And HorasEmpregado.NumeroEmpregado = " & TotDiasHora.Rows(i).Item("NumeroEmpregado") & " And HorasEmpregado.DataInicio = " & Carac & Format(TotDiasHora.Rows(i).Item("DataInicio"), "yyyy-MM-dd HH:mm:ss") & Carac)
                        End If
                    End If

                    Dt2.Clear()

                End If

                i = i + 1

            End While

        End If

        Exit Sub
erro:
        ' Error numbers 3022 and 3146 resume at the next statement, so a failing statement inside
        ' the loop is skipped and the loop goes on. Any other error ends the routine.
        If Err().Number = 3022 Or Err().Number = 3146 Then
            Resume Next
        Else
            If MsgOk = 0 Then
                WelnoLia.LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " CreditoMensal() " & Err().Description)
            Else
                MsgBox(Err().Description)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Compares each employee's worked type-0 hours with the schedule's HorasSemanais. In weekly
    ''' mode this happens on the configured weekday; in monthly mode it happens on the last day of
    ''' the period. The routine then inserts absence or extra records for the difference.
    ''' </summary>
    Public Sub FaltaSemanalMensal(ByVal NumeroEmpregadoIni As Long, ByVal NumeroEmpregadoFim As Long, ByVal DataInicio As Date, ByVal DataFim As Date)

        Dim Rs As New DataTable
        Dim Rs1 As New DataTable
        Dim cf As Double
        Dim hr1 As Date
        Dim Control1 As Long
        Dim Row As Integer
        Dim hora_fim As Date
        Dim Hora_regime As Date
        Dim Hora_efetiva As Date
        Dim DataSemana As Date
        Dim Sql As String
        Dim Joker As String
        Dim CodigoFaltaSemanalMensal As Integer
        Dim DiaDaSemana As Integer
        Dim DiasUteis As Integer
        Dim UltimoDiaNMes As Date
        Dim ExtraIsenta As Integer
        Dim Carac As String
        Dim CarInicial As String
        Dim d5 As Integer
        Dim d6 As Integer
        Dim hr4 As Date
        Dim hr3 As Date
        Dim DiaDefeito As Date

        On Error GoTo erro

        ' Zero-hour base on 1899-12-30. Every hour accumulator below is an offset from this date.
        DiaDefeito = "1899-12-30 " & #00:00:00#

        CodigoFaltaSemanalMensal = WelnoLia.LordaVex.FuncoesWeb.LerCampoTabela("Faltas", "CodigoFalta", "TipoFalta = 9", 0)
        If CodigoFaltaSemanalMensal = 0 Then Exit Sub

        ' Same lookup as the line above, so it always holds the same code as
        ' CodigoFaltaSemanalMensal.
        Dim CodigoFaltaHorario As Integer = WelnoLia.LordaVex.FuncoesWeb.LerCampoTabela("Faltas", "CodigoFalta", "TipoFalta = 9", 0)

        ' Uses Weekday numbering with Sunday = 1. A value of 0 selects monthly mode, where the
        ' balance is struck once, on the period's last working day.
        DiaDaSemana = WelnoLia.LordaVex.FuncoesWeb.LerCampoTabela("HorariosPeriodos", "DiaDeSemana", "CodigoFalta = " & CodigoFaltaHorario, 0) 'indica o dia em que deve ser creditado as horas semanais
        UltimoDiaNMes = #00:00:00#
        If DiaDaSemana = 0 Then
            UltimoDiaNMes = WelnoLia.LordaVex.FuncoesWeb.UltimoDiaMesUtil(DataFim) 'Devolve o último dia do mês ou o dia fim, se for o último dia útil
            DiasUteis = WelnoLia.LordaVex.FuncoesWeb.diasUteis(DataInicio, DataFim) 'Calcula o total de dias úteis num período
        End If
        ' Monthly mode needs a last working day; if UltimoDiaMesUtil gives midnight there is
        ' nothing to credit.
        If CodigoFaltaHorario = 0 Or (DiaDaSemana = 0 And UltimoDiaNMes = #00:00:00#) Then Exit Sub

        Dim hr2 As Date

        hr2 = DataInicio
        If DiaDaSemana <> 0 Then
            ' In weekly mode the start moves forward to the next Monday (Weekday 2), so a Thursday
            ' start skips four days. Weeks therefore always begin on a Monday.
            While Weekday(hr2, FirstDayOfWeek.Sunday) <> 2
                hr2 = DateAdd(DateInterval.Day, 1, hr2)
            End While
        End If
        hr3 = DataFim

        ' A range that becomes empty or one day long after the shift is ignored.
        If hr2 >= hr3 Then Exit Sub

        CarInicial = "1899-12-30 " & #00:00:00#

        If BaseSqlCronos <> "" Then
            Carac = "'"
        Else
            Carac = "#"
        End If

        ' When the start number is 0, the end number is ignored and every employee from 1 upward
        ' is included.
        Joker = IIf(NumeroEmpregadoIni = 0, "HorasEmpregado.NumeroEmpregado >= 1", "HorasEmpregado.NumeroEmpregado >= " & NumeroEmpregadoIni & " And HorasEmpregado.NumeroEmpregado <= " & NumeroEmpregadoFim)
        Joker = Joker & " And Data>=" & Carac & Format(hr2, "yyyy-MM-dd") & Carac & " And Data<=" & Carac & Format(hr3, "yyyy-MM-dd") & Carac
        ' The right join keeps each processed day even with no hour rows. Non-type-0 hours count
        ' as 0. In monthly mode only schedules carrying this absence code are read. Sorting by
        ' employee then day is what the loop's grouping depends on.
        Sql = "SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, " &
              " iif(HorasEmpregado.TipoHora = 0,HorasEmpregado.Horas,0) As Horas, DiasProcEmpregado.Horario, Horarios.HorasSemanais, " &
            "Horarios.CodigoFalta, Horarios.CodigoExtra FROM (Horarios INNER JOIN (HorasEmpregado RIGHT JOIN DiasProcEmpregado ON (HorasEmpregado.Data = DiasProcEmpregado.Inicio) AND " & _
              "(HorasEmpregado.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado)) ON Horarios.Horario = DiasProcEmpregado.Horario) INNER JOIN HorariosPeriodos ON " & _
              "Horarios.Horario = HorariosPeriodos.Horario WHERE (HorasEmpregado.TipoHora In (0,8,9, 6) Or HorasEmpregado.TipoHora Is Null) AND " & _
              "((DiasProcEmpregado.Horario)<>0 Or DiasProcEmpregado.Horario Is Null) AND (Horarios.TipoHorario=4 Or Horarios.TipoHorario " & _
              "Is Null) AND (HorariosPeriodos.TipoPeriodo=1 Or HorariosPeriodos.TipoPeriodo IS Null)" & IIf(UltimoDiaNMes <> #00:00:00#, " And Horarios.CodigoFalta=" & CodigoFaltaHorario, "") & " And " & Joker & " " & "GROUP BY DiasProcEmpregado.NumeroEmpregado, " &
              "DiasProcEmpregado.Inicio, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, iif(HorasEmpregado.TipoHora = 0,HorasEmpregado.Horas,0)," &
              " DiasProcEmpregado.Horario, Horarios.HorasSemanais, Horarios.CodigoFalta, Horarios.CodigoExtra" &
              " ORDER BY DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio"

        Rs = WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(Sql)
        DataSemana = hr2
        Row = 0
        If Rs.Rows.Count > 0 Then
            ' Takes the monthly target from the first row only. For example, HorasSemanais 40
            ' gives 8 hours a day, and with 22 working days Hora_regime becomes 176 hours past the
            ' base date.
            cf = CDbl(Rs.Rows(Row).Item("HorasSemanais"))
            hora_fim = DateAdd(DateInterval.Hour, cf, DiaDefeito)
            d5 = CInt(cf / 5)
            d6 = d5 * DiasUteis

            Hora_regime = DateAdd(DateInterval.Hour, d6, DiaDefeito) 'Soma as horas do regime de trabalho em cada mês
            ' ExtraIsenta is read once here, from the first row, and the same value is used for
            ' every employee.
            If IsDBNull(Rs.Rows(Row).Item("CodigoExtra")) = False Then 'verificar se empregado tem carecteristica de extra. Se sim verifica
                ExtraIsenta = Rs.Rows(Row).Item("CodigoExtra") 'se a extra é isenta
            End If
        End If

        ' Walks one row per step while DataSemana advances one day per step. Each employee's dates
        ' restart at hr2.
        While Row < Rs.Rows.Count And DataSemana <= DataFim
            '******************************************
            '  Acerto da semana                      **
            '******************************************

            '------------------------- Carregamento
            ' Muda de empregado
            If Control1 <> Rs.Rows(Row).Item("NumeroEmpregado") Then
                ' Control1 starts at 0, so the first row always takes this branch. cf, hora_fim
                ' and DiaDaSemana are reloaded for the new employee only when cf is positive.
                Hora_efetiva = DiaDefeito 'acumulador de horas executadas por empregado
                If cf > 0 Then 'caso haja cf iniciliza horas semanais com valores da cf actual 
                    cf = CDbl(Rs.Rows(Row).Item("HorasSemanais"))
                    hora_fim = DateAdd(DateInterval.Hour, cf, DiaDefeito)
                    DiaDaSemana = WelnoLia.LordaVex.FuncoesWeb.LerCampoTabela("HorariosPeriodos", "DiaDeSemana", "CodigoFalta = " & CodigoFaltaHorario & " And HorariosPeriodos.Horario=" & Rs.Rows(Row).Item("Horario"), 0)
                End If
            Else
                ' In weekly mode the accumulator restarts every Monday, so the check day sees only
                ' the hours since that Monday.
                If DiaDaSemana > 0 And Weekday(DataSemana, FirstDayOfWeek.Sunday) = 2 Then 'Segunda-feira
                    Hora_efetiva = DiaDefeito
                End If
            End If

            ' Adds the hours and minutes of every consecutive row for the same employee and day.
            ' Row ends on the last row of that group.
            If Rs.Rows(Row).Item("Inicio") = DataSemana Then 'É um dia de trabalho
                Do
                    Hora_efetiva = DateAdd("h", Hour(CDate(Rs.Rows(Row).Item("Horas"))), Hora_efetiva)
                    Hora_efetiva = DateAdd("n", Minute(CDate(Rs.Rows(Row).Item("Horas"))), Hora_efetiva)
                    If Row + 1 >= Rs.Rows.Count OrElse Rs.Rows(Row + 1).Item("NumeroEmpregado") <> Rs.Rows(Row).Item("NumeroEmpregado") OrElse Rs.Rows(Row + 1).Item("Inicio") <> DataSemana Then Exit Do
                    Row = Row + 1
                Loop
            End If

            ' In monthly mode DiaDaSemana is 0 and Weekday never returns 0, so only the else
            ' branch runs there.
            If Weekday(DataSemana, FirstDayOfWeek.Sunday) = DiaDaSemana Then

                If Hora_efetiva < hora_fim Then
                    hr1 = WelnoLia.LordaVex.FuncoesWeb.NumeroHoras2(Hora_efetiva, hora_fim)
                End If

                ' hr1 is cleared after each insert, so a week that met its target inserts nothing.
                If hr1 > #00:00:00# Then
                    InserirHorasEmpregado(Control1, DataSemana, DataSemana, DataSemana, hr1, 1, 0, CodigoFaltaSemanalMensal, 1, #00:00:00#, #00:00:00#, #00:00:00#, False, 0, "", False, False, #00:00:00#, 0, False, "0", 0, 0)
                    hr1 = #00:00:00#
                End If

            Else

                ' Runs once per employee, on the period's end date, and records the record on the
                ' last working day instead of on DataFim.
                If DataSemana = DataFim And UltimoDiaNMes <> #00:00:00# Then 'Verifica se é último dia de semana

                    If Hora_efetiva < Hora_regime Then
                        hr1 = WelnoLia.LordaVex.FuncoesWeb.NumeroHoras(Hora_efetiva, Hora_regime)
                        ' The shortfall is written both as a type-1 absence and as a type-4 record
                        ' whose last argument is -1. The excess branch below passes +1 instead.
                        InserirHorasEmpregado(Control1, UltimoDiaNMes, UltimoDiaNMes, UltimoDiaNMes, hr1, 1, 0, CodigoFaltaHorario, 1, #00:00:00#, #00:00:00#, #00:00:00#, False, 0, "", False, False, #00:00:00#, 0, False, "0", 0, 0)
                        InserirHorasEmpregado(Control1, UltimoDiaNMes, UltimoDiaNMes, UltimoDiaNMes, hr1, 4, 0, 0, 0, #00:00:00#, #00:00:00#, #00:00:00#, False, 0, "", False, False, #00:00:00#, 0, False, "0", -1, 0) 'inserir registos de tipo 4 para justificar horas de recuperação
                        hr1 = #00:00:00#

                    Else
                        ' Excess hours are recorded only when the first row carried a CodigoExtra;
                        ' otherwise nothing is written.
                        If ExtraIsenta > 0 Then
                            hr4 = WelnoLia.LordaVex.FuncoesWeb.NumeroHoras(Hora_regime, Hora_efetiva)
                            InserirHorasEmpregado(Control1, UltimoDiaNMes, UltimoDiaNMes, UltimoDiaNMes, hr4, 2, ExtraIsenta, 0, 1, #00:00:00#, #00:00:00#, #00:00:00#, False, 0, "", False, False, #00:00:00#, 0, False, "0", 0, 0) 'inserir registos de tipo 2 para justificar horas extraordinárias
                            InserirHorasEmpregado(Control1, UltimoDiaNMes, UltimoDiaNMes, UltimoDiaNMes, hr4, 4, 0, 0, 0, #00:00:00#, #00:00:00#, #00:00:00#, False, 0, "", False, False, #00:00:00#, 0, False, "0", 1, 0) 'inserir registos de tipo 4 para justificar horas extra
                        End If
                    End If
                End If

            End If

            Control1 = Rs.Rows(Row).Item("NumeroEmpregado")

            ' A row is used up only once its day has been reached. A day with no row for this
            ' employee still advances the date without moving the row.
            If Rs.Rows(Row).Item("Inicio") <= DataSemana Then
                Row = Row + 1
            End If

            DataSemana = DateAdd(DateInterval.Day, 1, DataSemana)
            ' When the next row belongs to another employee, the day counter restarts at the first
            ' day of the period.
            If Row < Rs.Rows.Count AndAlso Rs.Rows(Row).Item("NumeroEmpregado") <> Control1 Then
                DataSemana = hr2
            End If
        End While

        Rs.Clear()

        Exit Sub
erro:
        ' Same handling as CreditoMensal: the two listed error numbers continue with the next
        ' statement, and any other error is logged or shown.
        If Err().Number = 3022 Or Err().Number = 3146 Then
            Resume Next
        Else
            If MsgOk = 0 Then
                WelnoLia.LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " FaltaSemanalMensal() " & Err().Description)
            Else
                MsgBox(Err().Description)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Must run after the coding routines if their codes are to take priority, since only rows
    ''' still without a code are changed here.
    ''' </summary>
    Public Sub FaltaporOmissao(ByVal lngNumeroEmpregadoIni As Long, ByVal lngNumeroEmpregadoFim As Long, ByVal dtDataIni As Date, ByVal dtDataFim As Date)

        ' Atribui faltas por omissão a todos os empregados que NÂO tenham normais ou extras

        Dim rs As New DataTable
        Dim cf As Integer
        Dim Carac As String

        On Error GoTo Erro

        ' Code of absence type 11. Without one the routine changes nothing.
        cf = WelnoLia.LordaVex.FuncoesWeb.LerCampoTabela("Faltas", "CodigoFalta", "TipoFalta = 11", 0)
        If cf = 0 Then Exit Sub

        'SP_14

        If BaseSqlCronos <> "" Then
            Carac = "'"
        Else
            Carac = "#"
        End If

        ' One set-based UPDATE over the whole range. Rows already coded by CreditoMensal or by
        ' other routines keep their code because of the null filter.
        rs = WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("UPDATE HorasEmpregado SET HorasEmpregado.CodigoFalta = " & cf & " Where HorasEmpregado.TipoHora=1 And HorasEmpregado.CodigoFalta Is Null And " & _
                                 "HorasEmpregado.NumeroEmpregado >= " & lngNumeroEmpregadoIni & " And HorasEmpregado.NumeroEmpregado <= " & lngNumeroEmpregadoFim & _
                                 " And HorasEmpregado.Data >= " & Carac & Format(dtDataIni, "yyyy-MM-dd") & Carac & " And HorasEmpregado.Data <= " & Carac & Format(dtDataFim, "yyyy-MM-dd") & Carac)
        Exit Sub
' Unlike the routines above, this handler has no Resume Next, so any error ends the routine after
' it is logged or shown.
Erro:
        If MsgOk = 0 Then
            WelnoLia.LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " FaltaPorOmissao() " & Err().Description)
        Else
            MsgBox(Err().Description)
        End If

    End Sub

End Module
