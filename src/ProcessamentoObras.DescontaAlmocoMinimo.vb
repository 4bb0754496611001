' Decides whether a schedule meal break must be deducted from an employee's work interval,
' returning the break window through ByRef dates, and checks punch records inside a time window.
' DescontaAlmocoMinimo reads the meal periods for the days of DataInicio and DataFim and turns
' each into absolute break start and end times. It then either sets a minimum-length break or, in
' site punch mode, clips the interval to the break, but only when TemPontoEntre finds no punch
' inside it. TemPontoEntre and NumeroPontosEntre run the same punch query; the first reports
' whether any punch exists, the second how many. All three functions log errors to ErrosWS.txt or
' show a message box, depending on MsgOk.
Imports System.Data.OleDb
Imports System.Math

Imports WelnoLia.LordaVex
Imports WelnoLia.Geral
Imports WelnoLia.Aplicacao
Imports WelnoLia.LordaVex.FuncoesWeb
Imports WelnoLia.LordaVex.DAL.OLEDB

Partial Module ProcessamentoObras

    ''' <summary>
    ''' Returns True when some row sets dtInicio/dtFim, and later matching rows overwrite earlier
    ''' ones. Callers pass dtFim as #00:00:00# to mean that no window has been set yet.
    ''' </summary>
    Public Function DescontaAlmocoMinimo(ByVal lngNumeroEmpregado As Long, _
                                         ByVal DataInicio As Date, ByVal DataFim As Date, _
                                         ByVal dblPontoObra As Boolean, _
                                         ByRef dtInicio As Date, ByRef dtFim As Date, _
                                         ByVal blnDescontarAlmocoMinimo As Boolean) _
                                         As Boolean
        Dim dtsHorarios As New DataTable
        Dim dtEntradaRefeicao As Date, dtSaidaRefeicao As Date
        Dim intI As Integer
        Dim strSQL As String = ""

        On Error GoTo TrataErro

        DescontaAlmocoMinimo = False

        ' Rows are matched on the date of DataInicio or DataFim, so an interval crossing midnight
        ' also gets the second day's meal periods.
        strSQL = "SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio, " & _
                 "qryHorariosPeriodosRef.DiaInicio, qryHorariosPeriodosRef.HoraInicio, " & _
                 "qryHorariosPeriodosRef.DiaFim, qryHorariosPeriodosRef.HoraFim, " & _
                 "qryHorariosPeriodosRef.MinimoHoras, " & _
                 "Horarios.AnularTempDuranteRefeicao " & _
                 "FROM (DiasProcEmpregado " & _
                 "INNER JOIN qryHorariosPeriodosRef " & _
                 "ON (DiasProcEmpregado.Horario = qryHorariosPeriodosRef.Horario) " & _
                 "AND (DiasProcEmpregado.DiadeSemana = qryHorariosPeriodosRef.DiaDeSemana)) " & _
                 "INNER JOIN Horarios " & _
                 "ON DiasProcEmpregado.Horario = Horarios.Horario " & _
                 "WHERE DiasProcEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " " & _
                 "And (DiasProcEmpregado.Inicio = '" & Format$(DataInicio, "yyyy-MM-dd") & "' " & _
                 "Or DiasProcEmpregado.Inicio = '" & Format$(DataFim, "yyyy-MM-dd") & "') " & _
                 "ORDER BY qryHorariosPeriodosRef.Horario, " & _
                 "qryHorariosPeriodosRef.TipoPeriodo, " & _
                 "qryHorariosPeriodosRef.DiaDeSemana, " & _
                 "qryHorariosPeriodosRef.HoraInicio"

        dtsHorarios = LigacaoFastOLEDB.FastExecReader(strSQL)

        For intI = 0 To dtsHorarios.Rows.Count - 1
            ' A row is used when the caller forces the deduction or the schedule itself has
            ' AnularTempDuranteRefeicao set.
            If blnDescontarAlmocoMinimo Or dtsHorarios.Rows(intI)("AnularTempDuranteRefeicao") Then
                ' DiaInicio and DiaFim are day offsets added to the processed day's Inicio, and
                ' SomaHoras then combines the result with the hour column, so a break can end on a
                ' later day than it starts.
                dtEntradaRefeicao = SomaHoras(DateAdd(DateInterval.Day, dtsHorarios.Rows(intI)("DiaInicio"), dtsHorarios.Rows(intI)("Inicio")), dtsHorarios.Rows(intI)("HoraInicio"), 1)
                dtSaidaRefeicao = SomaHoras(DateAdd(DateInterval.Day, dtsHorarios.Rows(intI)("DiaFim"), dtsHorarios.Rows(intI)("Inicio")), dtsHorarios.Rows(intI)("HoraFim"), 1)
    
                ' Full containment case. For example, a 08:00–17:00 interval with a 12:00–14:00
                ' break qualifies, provided the break starts no later than an already set dtFim.
                If DataInicio <= dtEntradaRefeicao And DataFim >= dtSaidaRefeicao _
                    And (dtEntradaRefeicao <= dtFim Or dtFim = #00:00:00#) Then
                    dtInicio = dtEntradaRefeicao
                    ' The window length comes only from the hour and minute of MinimoHoras. Any
                    ' seconds in it are dropped by TimeSerial.
                    dtFim = SomaHoras(dtEntradaRefeicao, TimeSerial(Hour(dtsHorarios.Rows(intI)("MinimoHoras")), Minute(dtsHorarios.Rows(intI)("MinimoHoras")), 0), 1)
                    DescontaAlmocoMinimo = True
                Else
                    ' Partial overlaps are only considered when dblPontoObra is True. Despite its
                    ' prefix, it is a Boolean.
                    If dblPontoObra Then
                        ' The interval ends inside the break. For example, 08:00–13:00 against
                        ' 12:00–14:00 gives a 12:00–13:00 window when no punch lies between 12:00
                        ' and 14:00.
                        If DataInicio <= dtEntradaRefeicao And (DataFim > dtEntradaRefeicao And DataFim < dtSaidaRefeicao) Then
                            If TemPontoEntre(lngNumeroEmpregado, DataInicio, dtEntradaRefeicao, dtSaidaRefeicao) = False Then
                                dtInicio = dtEntradaRefeicao
                                dtFim = DataFim
                                DescontaAlmocoMinimo = True
                            End If
                        ElseIf (DataInicio > dtEntradaRefeicao And DataInicio < dtSaidaRefeicao) And DataFim >= dtSaidaRefeicao Then
                            If TemPontoEntre(lngNumeroEmpregado, DataInicio, dtEntradaRefeicao, dtSaidaRefeicao) = False Then
                                dtInicio = DataInicio
                                dtFim = dtSaidaRefeicao
                                DescontaAlmocoMinimo = True
                            End If
                        End If
                    End If
                End If
            End If
        Next

        dtsHorarios.Clear()

        Exit Function

TrataErro:

        ' After an error, the result stays False or whatever an earlier row set, and
        ' dtInicio/dtFim may already have been changed.
        If MsgOk = vbFalse Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " DescontaAlmocoMinimo() " & Err().Description)
        Else
            MsgBox(Err().Description)
        End If

        Exit Function

    End Function


    ''' <summary>
    ''' The query window is DataHoraIni to DataHoraFim. dtData is not used in the shown code.
    ''' dtPonto keeps the caller's value unless a qualifying punch is found.
    ''' </summary>
    Public Function TemPontoEntre(ByVal lngNumeroEmpregado As Long, ByVal dtData As Date, ByVal DataHoraIni As Date, _
                                  ByVal DataHoraFim As Date, _
                                  Optional ByRef dtPonto As Date = #12:00:00 AM#) As Boolean
        Dim dtsPontoEmpregado As New DataTable
        Dim dtsPontos As New DataTable
        Dim strSQL As String
        Dim strCardinal As String

        On Error GoTo TrataErro

        TemPontoEntre = False

        ' The date delimiter is a quote when BaseSqlCronos is non-empty and # otherwise, because
        ' the literal format depends on the database engine in use.
        If BaseSqlCronos <> "" Then
            strCardinal = "'"
        Else
            strCardinal = "#"
        End If

        ' Both bounds are inclusive, and annulled punches (Anulado not 0) are excluded.
        strSQL = " SELECT Ponto.NumeroEmpregado, Ponto.DataHoraHorario " & _
                 "FROM Ponto " & _
                 "WHERE Ponto.Anulado=0 And Ponto.NumeroEmpregado = " & Str$(lngNumeroEmpregado) & " " & _
                 "And Ponto.DataHoraHorario >= " & strCardinal & _
                 Format$(DataHoraIni, "yyyy-MM-dd HH:mm:ss") & _
                 strCardinal & " And Ponto.DataHoraHorario <= " & strCardinal & _
                 Format$(DataHoraFim, "yyyy-MM-dd HH:mm:ss") & _
                  strCardinal

        dtsPontoEmpregado = LigacaoFastOLEDB.FastExecReader(strSQL)

        If dtsPontoEmpregado.Rows.Count <> 0 Then
            ' dtPonto is set only when the first returned punch differs from UltimaHoraPonto for
            ' that punch's day. The function still returns True either way.
            If dtsPontoEmpregado.Rows(0)("DataHoraHorario") <> UltimaHoraPonto(lngNumeroEmpregado, CDate(Format(dtsPontoEmpregado.Rows(0)("DataHoraHorario"), "yyyy-MM-dd"))) Then
                dtPonto = CDate(dtsPontoEmpregado.Rows(0)("DataHoraHorario"))
            End If

            TemPontoEntre = True
        End If

        dtsPontoEmpregado.Clear()

        Exit Function

TrataErro:

        ' Errors numbered 3167 are swallowed without logging. The function then returns False.
        If Err().Number <> 3167 Then

            If MsgOk = vbFalse Then
                GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " TemPontoEntre() " & Err().Description)
            Else
                MsgBox("Erro imprevisto: " & Err().Description, vbCritical, "Erro")
            End If

        End If

        Exit Function

    End Function

    ''' <summary>
    ''' Uses the same filter as TemPontoEntre, with inclusive bounds and no annulled punches. It
    ''' returns the number of matching punches, or 0 on error.
    ''' </summary>
    Public Function NumeroPontosEntre(ByVal lngNumeroEmpregado As Long, ByVal DataHoraIni As Date, ByVal DataHoraFim As Date) As Integer
        Dim dtsPontoEmpregado As New DataTable
        Dim dtsPontos As New DataTable
        Dim strSQL As String
        Dim strCardinal As String

        On Error GoTo TrataErro

        NumeroPontosEntre = 0

        If BaseSqlCronos <> "" Then
            strCardinal = "'"
        Else
            strCardinal = "#"
        End If

        strSQL = " SELECT Ponto.NumeroEmpregado, Ponto.DataHoraHorario " & _
                 "FROM Ponto " & _
                 "WHERE Ponto.Anulado=0 And Ponto.NumeroEmpregado = " & Str$(lngNumeroEmpregado) & " " & _
                 "And Ponto.DataHoraHorario >= " & strCardinal & _
                 Format$(DataHoraIni, "yyyy-MM-dd HH:mm:ss") & _
                 strCardinal & " And Ponto.DataHoraHorario <= " & strCardinal & _
                 Format$(DataHoraFim, "yyyy-MM-dd HH:mm:ss") & _
                  strCardinal

        dtsPontoEmpregado = LigacaoFastOLEDB.FastExecReader(strSQL)

        NumeroPontosEntre = dtsPontoEmpregado.Rows.Count
        dtsPontoEmpregado.Clear()

        Exit Function

TrataErro:

        If Err().Number <> 3167 Then

            If MsgOk = vbFalse Then
                GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " TemPontoEntre() " & Err().Description)
            Else
                MsgBox("Erro imprevisto: " & Err().Description, vbCritical, "Erro")
            End If

        End If

        Exit Function

    End Function

End Module
