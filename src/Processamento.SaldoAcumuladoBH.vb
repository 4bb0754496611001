' Recomputes the carried-over bank-hour balance for hour type 6 and stores it as a HorasEmpregado
' row dated the first of each processed month, for each employee in the number range who has
' processed days in the date range. Work happens only when FixaTiposHora.Meses is 1 and both a
' bank-hours code and a carry-over justification exist. Each month step derives the preceding
' period's window and asks SaldoAcumuladoBHEmpregado for the balance in it. Positive balances are
' capped by the schedule's MaximoBHMensal, and the row is then updated or inserted. dtDataIni is
' reused as the reference month that the cursor advances past.
Imports System.Data
Imports System.Data.OleDb
Imports VB = Microsoft.VisualBasic

Partial Module Processamento

    ''' <summary>
    ''' Carries the bank-hour balance forward month by month for employees with processed days in
    ''' the range. The return value is an empty string when the loop finishes and the error's
    ''' description when an error jumps to TrataErro.
    ''' </summary>
    Public Function SaldoAcumuladoBH(ByVal lngNumeroEmpregadoIni As Long, ByVal lngNumeroEmpregadoFim As Long, ByVal dtDataIni As Date, ByVal dtDataFim As Date) As String

        Dim dtLimiteMinimo As Date
        Dim dtLimiteMaximo As Date
        Dim dtMaximoHorarioAux As Date
        Dim iAcumulacaoBH As Integer
        Dim iSinal As Integer
        Dim sSql As String
        Dim rsAux As New DataTable
        Dim dtPrimeiroDiaProcessa As Date
        Dim dtPrimeiroDiaMes As Date
        Dim dtUltimoDiaMes As Date
        Dim dtAtualizacao As Date
        Dim dtHorasEmpregado As Date
        Dim iMeses As Integer
        Dim iAno As Integer
        Dim iAnoPas As Integer
        Dim iMesPas As Integer
        Dim iJustificacao As Integer
        Dim iTipoHora As Integer = 6
        Dim lngNumeroEmpregado As Long
        Dim lngRegimeAcumulacao As Integer
        Dim lngRegimeActual As Long
        Dim iLinha As Integer
        Dim iAnoFor As Integer
        Dim iMesFor As Integer
        Dim lngRetorno As Long
        Dim blnResultado As Boolean
        Dim sResultado As String
        Dim sHorasEmpregado As String

        Dim sJustificacoes As String = ""


        ' Any failure jumps to TrataErro; rows already written for earlier employees or months are
        ' not undone by this function.
        On Error GoTo TrataErro

        sResultado = ""

        ' Each setting is read only if its column exists, otherwise it stays 0; appending "" turns
        ' a Null result into "", which Val reads as 0.
        If Funcoes.TemCampo("FixaTiposHora", "Meses") Then
            sSql = "Select FixaTiposHora.Meses From FixaTiposHora Where FixaTiposHora.TipoHora=" & iTipoHora
            iMeses = Val(LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(sSql) & "")
        End If

        If Funcoes.TemCampo("FixaTiposHora", "Acumulacao") Then
            sSql = "Select FixaTiposHora.Acumulacao From FixaTiposHora Where FixaTiposHora.TipoHora=" & iTipoHora
            iAcumulacaoBH = Val(LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(sSql) & "")
        End If

        If iMeses = 1 Then
            'GetJustificacoesFaltaDia para ver as que baixam empregado
            'Como tb tem que ter variqacao com vedter no algoritmo do linhas_saldos
            sSql = "Select CodigoFalta From Faltas Where (Faltas.TipoFalta=4 Or Not Faltas.Compensacao Is Null)" &
                   " And Faltas.Compensacao In (Select JustificacaoExtras.JustificacaoExtra From JustificacaoExtras Where JustificacaoExtras.Filtro=-1)"

            rsAux = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(sSql)


            ' Builds an SQL IN-list, e.g. codes 3 and 7 give "(3,7)"; with no rows it stays empty
            ' and is passed on as such.
            For iLinha = 0 To rsAux.Rows.Count - 1
                sJustificacoes = sJustificacoes & IIf(sJustificacoes = "", "(", ",") & rsAux.Rows(iLinha).Item(0)
            Next

            If sJustificacoes <> "" Then
                sJustificacoes = sJustificacoes & ")"
            End If

            rsAux.Clear()

            'Não deve conter empregado a Nulo senão a funçao verHorarioEmpregadoData tem que impor o posto de traballho por defeito

            sSql = "Select Top 1 EspecialidadesEscaloes.CodigoBancoHoras From EspecialidadesEscaloes Where EspecialidadesEscaloes.CodigoBancoHoras Is Not Null"

            lngRegimeAcumulacao = Val(LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(sSql) & "")

            sSql = "Select Top 1 JustificacaoExtras.JustificacaoExtra From JustificacaoExtras Where JustificacaoExtras.SaldoAnterior=" & iTipoHora

            iJustificacao = Val(LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(sSql) & "")

            ' Nothing is written unless both lookups returned a non-zero value.
            If lngRegimeAcumulacao > 0 And iJustificacao > 0 Then

                ' Definir a lista de empregados a ciclar
                sSql = "Select DiasProcEmpregado.NumeroEmpregado, Max(DiasProcEmpregado.Horario) As Horario"
                sSql = sSql & " From DiasProcEmpregado"
                sSql = sSql & " Where DiasProcEmpregado.NumeroEmpregado >= " & lngNumeroEmpregadoIni & " And DiasProcEmpregado.NumeroEmpregado <= " & lngNumeroEmpregadoFim
                sSql = sSql & " And DiasProcEmpregado.Inicio >= '" & Format(dtDataIni, "yyyy-MM-dd") & "' And DiasProcEmpregado.Inicio <= '" & Format(dtDataFim, "yyyy-MM-dd") & "'"
                sSql = sSql & " Group By DiasProcEmpregado.NumeroEmpregado"


                rsAux = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(sSql)

                dtPrimeiroDiaProcessa = dtDataIni

                Do While dtPrimeiroDiaProcessa <= dtDataFim

                    ' Whether the two dates produced here fall in one calendar month decides how
                    ' the previous window is built.
                    DataIniFimMeses(dtPrimeiroDiaProcessa, dtPrimeiroDiaMes, dtUltimoDiaMes, dtDataIni, dtDataFim)

                    If VB.Month(dtPrimeiroDiaMes) = VB.Month(dtUltimoDiaMes) Then

                        ' Same-month case: the window is the calendar month before the cursor,
                        ' e.g. a January 2024 cursor gives 1 December 2023 up to the date
                        ' UltimoDiaMes returns.
                        iAno = VB.Year(dtPrimeiroDiaProcessa)
                        iMesPas = VB.Month(dtPrimeiroDiaProcessa)
                        If iMesPas = 1 Then
                            iAno = iAno - 1
                            iMesPas = 12
                        Else
                            iMesPas = iMesPas - 1
                        End If

                        ' VB's implicit String-to-Date conversion parses this day-month-year text
                        ' using the current culture.
                        dtLimiteMinimo = "01-" & iMesPas & "-" & iAno
                        dtLimiteMaximo = LordaVex.FuncoesWeb.UltimoDiaMes(dtLimiteMinimo)

                    Else

                        ' Cross-month case: both ends move back one month and keep their day
                        ' numbers. E.g. 21 January to 20 February 2024 gives iMesPas 1/2024 and
                        ' iMesFor 12/2023, so the window is 21-12-2023 to 20-1-2024.
                        iAnoPas = VB.Year(dtUltimoDiaMes)
                        iMesPas = VB.Month(dtUltimoDiaMes)
                        If iMesPas = 1 Then
                            iAnoPas = iAnoPas - 1
                            iMesPas = 12
                        Else
                            iMesPas = iMesPas - 1
                        End If

                        If iMesPas = 1 Then
                            iAnoFor = iAnoPas - 1
                            iMesFor = 12
                        Else
                            iAnoFor = iAnoPas
                            iMesFor = iMesPas - 1
                        End If

                        dtLimiteMinimo = DatePart(DateInterval.Day, dtPrimeiroDiaMes) & "-" & iMesFor & "-" & iAnoFor
                        dtLimiteMaximo = DatePart(DateInterval.Day, dtUltimoDiaMes) & "-" & iMesPas & "-" & iAnoPas

                    End If

                    ' A cross-month period is handled once: the cursor jumps to dtDataFim, and the
                    ' advance loop then moves it past dtDataFim, ending the outer loop.
                    If Month(dtPrimeiroDiaMes) <> Month(dtUltimoDiaMes) Then
                        dtPrimeiroDiaProcessa = dtDataFim
                    End If

                    dtDataIni = dtPrimeiroDiaProcessa

                    For iLinha = 0 To rsAux.Rows.Count - 1

                        lngNumeroEmpregado = rsAux.Rows(iLinha)("NumeroEmpregado")

                        lngRegimeActual = Funcoes.verHorarioEmpregadoData(lngNumeroEmpregado, dtPrimeiroDiaProcessa, DateTime.MinValue, 0, 0, False, 0, 0)

                        ' A "-" anywhere in the returned text marks a negative balance; it is
                        ' stripped and recorded as iSinal -1. An empty result counts as zero with
                        ' a positive sign.
                        sHorasEmpregado = SaldoAcumuladoBHEmpregado(lngNumeroEmpregado, dtLimiteMinimo, dtLimiteMaximo, sJustificacoes, iMeses, iAcumulacaoBH)


                        If sHorasEmpregado = "" Then
                            dtHorasEmpregado = DateTime.MinValue
                            iSinal = 1
                        Else
                            iSinal = 1
                            If InStr(sHorasEmpregado, "-") > 0 Then
                                sHorasEmpregado = sHorasEmpregado.Replace("-", "")
                                iSinal = -1
                            End If
                            dtHorasEmpregado = LordaVex.FuncoesWeb.ConverteHorasData(sHorasEmpregado)
                        End If

                        ' sHorasEmpregado now holds the monthly cap of the employee's current
                        ' schedule as text.
                        sSql = "Select Horarios.MaximoBHMensal From Horarios Where Horarios.Horario=" & lngRegimeActual

                        sHorasEmpregado = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(sSql) & ""

                        ' The cap is set only when Acumulacao is 1, as a time of day on the
                        ' 1899-12-30 base date; otherwise dtMaximoHorarioAux keeps its initial
                        ' MinValue.
                        If iAcumulacaoBH = 1 Then
                            If sHorasEmpregado <> "" Then
                                dtMaximoHorarioAux = "1899-12-30 " & sHorasEmpregado
                            Else
                                dtMaximoHorarioAux = DateTime.MinValue
                            End If
                        End If

                        ' Only positive balances are limited: 12:30 against a 10:00 cap becomes
                        ' 10:00, while -12:30 stays as is. With no cap and Acumulacao 1, a
                        ' positive balance is reset to zero.
                        If dtMaximoHorarioAux > DateTime.MinValue Then
                            If iSinal = 1 Then
                                If dtHorasEmpregado > dtMaximoHorarioAux Then
                                    dtHorasEmpregado = dtMaximoHorarioAux
                                End If
                            End If
                        Else
                            If dtMaximoHorarioAux = DateTime.MinValue And iAcumulacaoBH = 1 And iSinal = 1 Then
                                dtHorasEmpregado = DateTime.MinValue
                            End If
                        End If

                        ' Rows are keyed by employee, hour type and the first day of the cursor's
                        ' month, e.g. a 15 March 2024 cursor gives 2024-03-01 00:00:00.
                        dtAtualizacao = New Date(VB.Year(dtPrimeiroDiaProcessa), VB.Month(dtPrimeiroDiaProcessa), 1)

                        sSql = "Select HorasEmpregado.NumeroEmpregado From HorasEmpregado Where HorasEmpregado.NumeroEmpregado=" & lngNumeroEmpregado & " And HorasEmpregado.TipoHora=" & iTipoHora & " And DataInicio='" & Format(dtAtualizacao, "yyyy-MM-dd HH:mm:ss") & "'"


                        ' An existing row for that month is overwritten with the new hours and
                        ' sign; a zero balance is written as the bare base date.
                        If (LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(sSql) & "") <> "" Then

                            If dtHorasEmpregado = DateTime.MinValue Then
                                sHorasEmpregado = "1899-12-30 "
                            Else
                                sHorasEmpregado = Format(dtHorasEmpregado, "yyyy-MM-dd HH:mm")
                            End If

                            sSql = "Update HorasEmpregado Set HorasEmpregado.Horas='" & sHorasEmpregado & "', Sinal=" & iSinal
                            sSql = sSql & " Where HorasEmpregado.TipoHora=" & iTipoHora
                            sSql = sSql & " And HorasEmpregado.NumeroEmpregado=" & lngNumeroEmpregado & " And DataInicio='" & Format(dtAtualizacao, "yyyy-MM-dd HH:mm:ss") & "'"

                            lngRetorno = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(sSql)
                        Else
                            ' With no row yet, one is inserted using the month start for all three
                            ' dates and the bank-hours code read earlier as regime.
                            blnResultado = InserirHorasEmpregado(lngNumeroEmpregado, dtAtualizacao, dtAtualizacao, dtAtualizacao, dtHorasEmpregado, iTipoHora, lngRegimeAcumulacao, 0, Semana.Todas, Nothing, Nothing, Nothing, False, 0, "", False, False, Nothing, 0, False, "0", iSinal, 0)
                        End If

                    Next iLinha

                    ' Steps day by day to the first day of the month after dtDataIni, e.g. from 15
                    ' March to 1 April; since dtDataIni equals the cursor here, it moves at least
                    ' one day.
                    Do Until VB.Month(dtPrimeiroDiaProcessa) <> VB.Month(dtDataIni)
                        dtPrimeiroDiaProcessa = DateAdd(DateInterval.Day, 1, dtPrimeiroDiaProcessa)
                    Loop

                Loop

            End If
        End If

        Return sResultado

TrataErro:
        ' A run stopped by an error returns the error's description instead of "", and the error
        ' goes to ErrosWS.txt (MsgOk 0) or to a message box.
        sResultado = Err.Description
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " SaldoAcumuladoBH() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Return sResultado

    End Function

End Module
