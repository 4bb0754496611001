' Assigns absence codes and triggers compensation for employee hour records that end exactly at
' their schedule's end of day, driven by rules from a caller-supplied query. CalcFaltaFimDia loops
' over every rule and rereads the day-end records each time, so codes written for one rule are
' already in the database when the next rule runs. For each record it may total the month's hours
' already carrying a code and read that code's monthly credit, then choose a test by the rule's
' Tipo. Matches are written back with an UPDATE and passed to CompensacaoDiaria or
' CompensacaoMensalAnual. temExtra supports the Tipo 2 test by checking overtime on the same day.
Imports System
Imports WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB
Partial Module Processamento

    Public Function CalcFaltaFimDia(ByVal strQryAtrasos As String, ByVal NumeroEmpregadoIni As Long, ByVal NumeroEmpregadoFim As Long, ByVal dtDataInicio As Date, ByVal dtDataFim As Date) As Boolean
        Dim strSql As String
        Dim tbAtrasos As New DataTable
        Dim tbHorasEmpregado As New DataTable
        
        Dim tbHorasEmpregadoAux As New DataTable
        ' Indice is the absence code whose monthly total and credit limit this record; 0 means no
        ' credit check.
        Dim i, CodigoExtra, Indice As Integer
        Dim dtAtrasada As Date
        Dim BateHorario As Boolean
        ' Total hours this month already coded with Indice, held as a time of day on the base
        ' date.
        Dim TotHorasFalta As Date
        Dim TotalFaltas(1, 2) As Date
        ' Monthly credit of the Indice code; it stays #12:00:00 AM# when there is none, and that
        ' value turns the credit test off.
        Dim MinToleranciaAux As Date
        Dim tbFaltas As New DataTable
        ' temFalta leads to the code being written; TemFaltaValida leads to compensation. Tipo 5
        ' sets only the second, and Tipo 0 sets only the first.
        Dim temFalta As Boolean
        Dim HorarioSaidaDia As Date

        ' The result is set True here and False by the error handler. An error stops all
        ' remaining rules and is logged or shown.
        On Error GoTo trata_erro
        CalcFaltaFimDia = True

        Dim CodigoFalta, TipoCompensacao As Integer
        Dim TemFaltaValida As Boolean

        Dim strSqlAux As String
        ' Date literal delimiter: quotes for SQL Server (BaseSqlCronos set), # for Access, used in
        ' every date comparison below.
        Dim strBd As String
        If BaseSqlCronos <> "" Then
            strBd = "'"
        Else
            strBd = "#"
        End If


        ' Each rule row is read for Tipo, AposCodigoFalta, CreditoMensal, CodigoFalta, AtrasoDe,
        ' AtrasoAte, CodigoExtra and JustificacaoExtra, and optionally Grupo.
        tbAtrasos = FastExecReader(strQryAtrasos)
        For i = 0 To tbAtrasos.Rows.Count - 1

            ' inicializações
            If BaseSqlCronos <> "" Then
                '' alterado nr1003 horas de fim de dia;10-05-2010
                strSql = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, HorasEmpregado.CodigoFalta, DateAdd(" & Chr(34) & "Minute" & Chr(34) & ", DatePart(" & Chr(34) & "Minute" & Chr(34) & ", HorariosPeriodos.HoraFim), DateAdd(" & Chr(34) & "Hour" & Chr(34) & ", DatePart(" & Chr(34) & "Hour" & Chr(34) & ", HorariosPeriodos.HoraFim), DateAdd(" & Chr(34) & "D" & Chr(34) & ", HorariosPeriodos.DiaFim, DiasProcEmpregado.Inicio))) AS HorarioSaida, FlexFim AS Flexibilidade, Descanso, TipoHoras, Horarios.TipoCompensacao "
            Else
                '' alterado nr1003 horas de fim de dia;10-05-2010
                strSql = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, HorasEmpregado.CodigoFalta, DateAdd(" & Chr(34) & "d" & Chr(34) & ",HorariosPeriodos.DiaFim + DiasProcEmpregado.Inicio, HorariosPeriodos.Horafim) AS HorarioSaida, FlexFim AS Flexibilidade, Descanso, TipoHoras, Horarios.TipoCompensacao "
            End If
            ' Selects unjustified TipoHora 1 records on processing days, in work periods
            ' (TipoHoras 0, no rest) of the employee's schedule, within the employee number range.
            ' HorarioSaida is the period's end: the day start plus DiaFim days plus the HoraFim
            ' time. For example, DiaFim 1 and HoraFim 02:30 give 02:30 on the next day.
            strSql = strSql & "From HorasEmpregado, HorariosPeriodos, HorariosTiposPeriodos, Horarios, DiasProcEmpregado, FixadiasSemana " & _
                            "WHERE HorasEmpregado.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado And  HorasEmpregado.Data = DiasProcEmpregado.Inicio And DiasProcEmpregado.Inicio In (select dia from diasprocessamento) " & _
                            "AND Horarios.Horario = HorariosPeriodos.Horario And HorariosPeriodos.DiadeSemana = FixaDiasSemana.Dia " & _
                            "And (DiasProcEmpregado.NumeroEmpregado= HorasEmpregado.numeroempregado And DiasProcEmpregado.DiadeSemana In (FixaDiasSemana.Seg,FixaDiasSemana.Ter,FixaDiasSemana.Qua,FixaDiasSemana.Qui,FixaDiasSemana.Sex,FixaDiasSemana.Sab,FixaDiasSemana.Dom,FixaDiasSemana.Fer) OR HorariosPeriodos.DiadeSemana = 0) And (DiasProcEmpregado.Horario = HorariosPeriodos.Horario OR HorariosPeriodos.Horario = 0) " & _
                            "And HorariosTiposPeriodos.TipoPeriodo=HorariosPeriodos.TipoPeriodo " & _
                            "And HorariosTiposPeriodos.TipoHoras=0 " & _
                            "And Descanso=0 " & _
                            "And HorasEmpregado.TipoHora = 1 " & _
                            "And HorasEmpregado.NumeroEmpregado >= " & NumeroEmpregadoIni & " " & _
                            "And HorasEmpregado.NumeroEmpregado <= " & NumeroEmpregadoFim
            ' This query does not depend on rule i. Rerunning it for each rule shows the
            ' CodigoFalta values written by earlier rules, although the UPDATE below also filters
            ' on CodigoFalta Is Null.
            tbHorasEmpregado = FastExecReader(strSql)
            For Y As Integer = 0 To tbHorasEmpregado.Rows.Count - 1
                'entretato vai limpando as variáveis e fazendo todas as combinações das fixas para atribuir os códigos de atraso
                CodigoFalta = 0
                TemFaltaValida = False
                temFalta = False
                Indice = 0
                MinToleranciaAux = #12:00:00 AM#
                ' Tipo 2 or 3 rules that follow another code check against that code. Tipo 1
                ' checks its own code, but only when it has a positive monthly credit.
                If (((tbAtrasos.Rows(i)("Tipo") = 2 Or tbAtrasos.Rows(i)("Tipo") = 3) And Not IsDBNull(tbAtrasos.Rows(i)("AposCodigoFalta")))) Then
                    Indice = tbAtrasos.Rows(i)("AposCodigoFalta")
                Else
                    If (tbAtrasos.Rows(i)("Tipo") = 1 And Not IsDBNull(tbAtrasos.Rows(i)("CreditoMensal"))) Then
                        If tbAtrasos.Rows(i)("CreditoMensal") > TimeSerial(0, 0, 0) Then
                            Indice = tbAtrasos.Rows(i)("CodigoFalta")
                        End If
                    End If
                End If


                If Indice > 0 Then

                    ' Verifica os códigos de tolerância anteriores.
                    If BaseSqlCronos <> "" Then
                        strSql = "SELECT Sum(Case When not HorasEmpregado.Horas Is Null Then abs(DateDiff(minute ,'1899-12-30',HorasEmpregado.Horas)) end) AS TotHorasFalta FROM HorasEmpregado WHERE CodigoFalta = " & Str(Indice) & " And NumeroEmpregado = " & Str(tbHorasEmpregado.Rows(Y)("NumeroEmpregado")) & " And Year(HorasEmpregado.DataInicio) = " & Str(Year(dtDataInicio)) & " And Month(HorasEmpregado.DataInicio) = " & Str(Month(dtDataInicio))
                    Else
                        strSql = "SELECT Sum(iif(not HorasEmpregado.Horas Is Null ,HorasEmpregado.Horas)) AS TotHorasFalta FROM HorasEmpregado WHERE CodigoFalta = " & Str(Indice) & " And NumeroEmpregado = " & Str(tbHorasEmpregado.Rows(Y)("NumeroEmpregado")) & " And Year(HorasEmpregado.DataInicio) = " & Str(Year(dtDataInicio)) & " And Month(HorasEmpregado.DataInicio) = " & Str(Month(dtDataInicio))
                    End If

                    tbFaltas = WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)
                    ' SUM over no rows returns NULL, which means no hours are coded yet this
                    ' month.
                    If Not IsDBNull(tbFaltas.Rows(0)("TotHorasFalta")) Then
                        If BaseSqlCronos <> "" Then
                            TotHorasFalta = DateAdd(DateInterval.Minute, CDbl(tbFaltas.Rows(0)("TotHorasFalta")), CDate("1899-12-30"))
                        Else
                            TotHorasFalta = tbFaltas.Rows(0)("TotHorasFalta")
                        End If
                    Else
                        TotHorasFalta = #12:00:00 AM#
                    End If
                    tbFaltas.Clear()

                    ' With no matching rule Date.MinValue comes back, which equals #12:00:00 AM#,
                    ' so the credit check below is skipped. Rules read without a Grupo column (the
                    ' second pass) take the credit by code alone.
                    MinToleranciaAux = LordaVex.FuncoesWeb.LerCampoTabela("Atrasos", "CreditoMensal", "CodigoFalta=" & Str(Indice) & If(tbAtrasos.Columns.Contains("Grupo"), " And Grupo=" & tbAtrasos.Rows(i)("Grupo"), ""), Date.MinValue)
                End If

                ' DiaFim  tambem preencheu a falta
                If (Not IsDBNull(tbHorasEmpregado.Rows(Y)("HorarioSaida")) And tbHorasEmpregado.Rows(Y)("TipoHoras") = 0) Then
                    ' The expected end of day is built by SomaHoras from the period end and its
                    ' end flexibility. Without a period end, midnight is used and will rarely
                    ' match.
                    HorarioSaidaDia = LordaVex.FuncoesWeb.SomaHoras(tbHorasEmpregado.Rows(Y)("HorarioSaida"), tbHorasEmpregado.Rows(Y)("Flexibilidade"), 1)
                Else
                    HorarioSaidaDia = #12:00:00 AM#
                End If

                ' Only records whose DataFim equals that moment exactly are processed; all others
                ' are skipped for this rule.
                BateHorario = (tbHorasEmpregado.Rows(Y)("DataFim") = HorarioSaidaDia)
                If BateHorario Then

                    If (BateHorario Or tbAtrasos.Rows(i)("Tipo") = 2 Or tbAtrasos.Rows(i)("Tipo") = 5) Then
                        If (((tbAtrasos.Rows(i)("Tipo") = 2 Or tbAtrasos.Rows(i)("Tipo") = 3) And Not IsDBNull(tbAtrasos.Rows(i)("AposCodigoFalta")))) Then
                            ' The time tests compare "HH:mm" strings. These are zero-padded
                            ' 24-hour values, so text order matches time order: "00:45" lies
                            ' between "00:30" and "01:00".
                            temFalta = ((Format(tbHorasEmpregado.Rows(Y)("Horas"), "HH:mm") >= Format(tbAtrasos.Rows(i)("AtrasoDe"), "HH:mm")) And (Format(tbHorasEmpregado.Rows(Y)("Horas"), "HH:mm") <= Format(tbAtrasos.Rows(i)("AtrasoAte"), "HH:mm")))
                            TemFaltaValida = temFalta
                        Else
                            ' When a credit exists, the record must also fit the credit: SomaHoras
                            ' of the month total and this record's Horas must not exceed it.
                            If MinToleranciaAux > #12:00:00 AM# Then
                                temFalta = ((Format(tbHorasEmpregado.Rows(Y)("Horas"), "HH:mm") >= Format(tbAtrasos.Rows(i)("AtrasoDe"), "HH:mm")) And (Format(tbHorasEmpregado.Rows(Y)("Horas"), "HH:mm") <= Format(tbAtrasos.Rows(i)("AtrasoAte"), "HH:mm")) And (Format(LordaVex.FuncoesWeb.SomaHoras(TotHorasFalta, tbHorasEmpregado.Rows(Y)("Horas"), 1), "HH:mm") <= Format(MinToleranciaAux, "HH:mm")))
                                TemFaltaValida = temFalta
                            Else
                                If tbAtrasos.Rows(i)("Tipo") = 2 Then
                                    ' Tipo 2 without a prior code also needs same-day overtime at
                                    ' least as long as this record.
                                    temFalta = ((Format(tbHorasEmpregado.Rows(Y)("Horas"), "HH:mm") >= Format(tbAtrasos.Rows(i)("AtrasoDe"), "HH:mm")) And (Format(tbHorasEmpregado.Rows(Y)("Horas"), "HH:mm") <= Format(tbAtrasos.Rows(i)("AtrasoAte"), "HH:mm")) And (temExtra(tbHorasEmpregado.Rows(Y)("NumeroEmpregado"), tbHorasEmpregado.Rows(Y)("DataInicio"), tbHorasEmpregado.Rows(Y)("Horas"))))
                                    TemFaltaValida = temFalta
                                Else
                                    If tbAtrasos.Rows(i)("Tipo") = 5 Then
                                        ' Tipo 5 sets only TemFaltaValida, so it never writes a
                                        ' code here and goes to the monthly or annual compensation
                                        ' branch.
                                        TemFaltaValida = ((Format(tbHorasEmpregado.Rows(Y)("Horas"), "HH:mm") >= Format(tbAtrasos.Rows(i)("AtrasoDe"), "HH:mm")) And (Format(tbHorasEmpregado.Rows(Y)("Horas"), "HH:mm") <= Format(tbAtrasos.Rows(i)("AtrasoAte"), "HH:mm")))
                                    Else
                                        If tbAtrasos.Rows(i)("Tipo") = 0 Then
                                            ' Tipo 0 sets only temFalta, so the code is written
                                            ' but no compensation follows.
                                            temFalta = ((Format(tbHorasEmpregado.Rows(Y)("Horas"), "HH:mm") >= Format(tbAtrasos.Rows(i)("AtrasoDe"), "HH:mm")) And (Format(tbHorasEmpregado.Rows(Y)("Horas"), "HH:mm") <= Format(tbAtrasos.Rows(i)("AtrasoAte"), "HH:mm")))
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        If temFalta Then
                            ' verifica se existe alguma hora extra para este mesmo dia
                            strSqlAux = "SELECT HorasEmpregado.Horas, HorasEmpregado.CodigoFalta FROM HorasEmpregado  WHERE HorasEmpregado.TipoHora = 1 AND HorasEmpregado.CodigoFalta Is Null AND HorasEmpregado.NumeroEmpregado = " & Str(tbHorasEmpregado.Rows(Y)("NumeroEmpregado")) & " And HorasEmpregado.DataInicio = " & strBd & Format(tbHorasEmpregado.Rows(Y)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & strBd & " ORDER BY HorasEmpregado.DataInicio"

                            ' The UPDATE runs only if an uncoded record with the same start still
                            ' exists; a record coded by an earlier rule is left alone.
                            tbHorasEmpregadoAux = FastExecReader(strSqlAux)
                            If tbHorasEmpregadoAux.Rows.Count > 0 Then

                                If tbAtrasos.Rows(i)("Tipo") = 3 Then
                                    ' Tipo 3 stores the time as adjusted by Arredonda against
                                    ' AtrasoAte; the other rule types store the first found
                                    ' record's Horas unchanged.
                                    dtAtrasada = Arredonda(CDate(tbHorasEmpregadoAux.Rows(0)("Horas")), CDate(tbAtrasos.Rows(i)("AtrasoAte")), Date.MinValue)
                                Else
                                    dtAtrasada = CDate(tbHorasEmpregadoAux.Rows(0)("Horas"))
                                End If
                                ' CodigoFalta becomes non-zero only here, so compensation below
                                ' needs this UPDATE to have happened.
                                CodigoFalta = tbAtrasos.Rows(i)("CodigoFalta")

                                ' Writes the time as "HH:mm" and the rule's code to every uncoded
                                ' TipoHora 1 record of the employee with that exact start.
                                strSqlAux = "Update HorasEmpregado Set HorasEmpregado.Horas=" & strBd & IIf(BaseSqlCronos <> "", "1899-12-30 ", "") & Format(dtAtrasada, "HH:mm") & strBd & "," & " HorasEmpregado.CodigoFalta=" & CStr(CodigoFalta) & " Where HorasEmpregado.TipoHora = 1" & " And HorasEmpregado.NumeroEmpregado = " & tbHorasEmpregado.Rows(Y)("NumeroEmpregado") & " And HorasEmpregado.DataInicio = " & strBd & Format(tbHorasEmpregado.Rows(Y)("DataInicio"), "yyyy-MM-dd HH:mm:ss") & strBd & " And HorasEmpregado.CodigoFalta Is Null"

                                ' The SQL Server value gets the 1899-12-30 base date so it matches
                                ' how Horas is stored and summed above.
                                FastExecNonQuery(strSqlAux)

                            End If

                            tbHorasEmpregadoAux.Clear()

                            ' CompensacaoDiaria is called only for rules that set TemFaltaValida,
                            ' after a code was written. A missing CodigoExtra is passed as 0.
                            If TemFaltaValida And CodigoFalta > 0 And tbHorasEmpregado.Rows(Y)("TipoHoras") = 0 Then
                                CodigoExtra = IIf(Not IsDBNull(tbAtrasos.Rows(i)("CodigoExtra")), tbAtrasos.Rows(i)("CodigoExtra"), 0)

                                CompensacaoDiaria(tbHorasEmpregado.Rows(Y)("NumeroEmpregado"), tbHorasEmpregado.Rows(Y)("Horas"), CodigoFalta, tbHorasEmpregado.Rows(Y)("Data"), IIf(Not IsDBNull(tbAtrasos.Rows(i)("JustificacaoExtra")), tbAtrasos.Rows(i)("JustificacaoExtra"), 2), CodigoExtra) ' 2 justificada
                            End If
                        Else
                            ' Tipo 5 takes its code straight from the rule, with no UPDATE first.
                            If tbAtrasos.Rows(i)("Tipo") = 5 Then
                                CodigoFalta = tbAtrasos.Rows(i)("CodigoFalta")
                                If TemFaltaValida And CodigoFalta > 0 And tbHorasEmpregado.Rows(Y)("TipoHoras") = 0 Then
                                    CodigoExtra = IIf(Not IsDBNull(tbAtrasos.Rows(i)("CodigoExtra")), tbAtrasos.Rows(i)("CodigoExtra"), 0)
                                    If tbAtrasos.Rows(i)("Tipo") = 5 And CodigoExtra > 0 And IsDBNull(tbHorasEmpregado.Rows(Y)("CodigoFalta")) Then
                                        ' A schedule with no compensation type is passed as 0.
                                        TipoCompensacao = IIf(IsDBNull(tbHorasEmpregado.Rows(Y)("TipoCompensacao")), 0, tbHorasEmpregado.Rows(Y)("TipoCompensacao"))
                                        CompensacaoMensalAnual(tbHorasEmpregado.Rows(Y)("NumeroEmpregado"), tbHorasEmpregado.Rows(Y)("DataInicio"), tbHorasEmpregado.Rows(Y)("Horas"), CodigoFalta, dtDataInicio, dtDataFim, IIf(Not IsDBNull(tbAtrasos.Rows(i)("JustificacaoExtra")), tbAtrasos.Rows(i)("JustificacaoExtra"), 2), CodigoExtra, True, True, TipoCompensacao)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

            Next

        Next
        ' Stops the success path from running into the handler, which would return False.
        Exit Function
trata_erro:
        CalcFaltaFimDia = False
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " CalcFaltaFimDia() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If


    End Function

    ''' <summary>
    ''' Returns True when the employee has unjustified overtime (TipoHora 2) on the date of
    ''' dtDataHoraIni, and its Horas is at least dtHoras by "HH:mm" comparison.
    ''' </summary>
    Function temExtra(ByVal lngNumeroEmpregado As Long, ByVal dtDataHoraIni As Date, ByVal dtHoras As Date) As Boolean

        Dim TbAuxHrsEmpregado As New DataTable
        Dim strSql As String
        Dim strBd As String
        On Error GoTo trata_erro
        ' Same date delimiter choice as in CalcFaltaFimDia.
        If BaseSqlCronos <> "" Then
            strBd = "'"
        Else
            strBd = "#"
        End If
        ' Matches on the Data column, using only the date part of dtDataHoraIni.
        strSql = "SELECT HorasEmpregado.Numeroempregado, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, HorasEmpregado.TipoHora " & _
        " FROM HorasEmpregado  " & _
        "WHERE HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " " & _
        "AND HorasEmpregado.Data = " & strBd & Format(dtDataHoraIni, "yyyy-MM-dd") & strBd & " " & _
        "And HorasEmpregado.TipoHora = 2 " & _
        "And HorasEmpregado.JustificacaoExtra Is Null"

        TbAuxHrsEmpregado = FastExecReader(strSql)
        If TbAuxHrsEmpregado.Rows.Count <> 0 Then
            ' Only the first returned row is compared. The query has no ORDER BY, so the database
            ' decides which overtime row that is.
            If Format(TbAuxHrsEmpregado.Rows(0)("Horas"), "HH:mm") >= Format(dtHoras, "HH:mm") Then
                temExtra = True
            Else
                temExtra = False
            End If
        Else
            temExtra = False
        End If
        TbAuxHrsEmpregado.Clear()

        Exit Function
' On error the function returns the Boolean default False, so the Tipo 2 test fails; the error is
' logged or shown as in CalcFaltaFimDia.
trata_erro:
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " TemExtra() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If


    End Function

End Module
