' Records a day's absence and overtime intervals into row-and-column arrays, one row per interval.
' Both routines use a TotalDia array whose columns 1, 2 and 3 hold start, end and duration, and a
' row whose duration is midnight counts as free. Per-row attributes go into companion integer
' arrays. Each call fills the current free row, extends the current row when the new interval
' continues it, or moves Indice (passed ByRef) to a fresh row, so callers must keep passing the
' same Indice back across the day. Module-level state includes intTotaldiaFaltas,
' UltimoPontoSaida, ArrExtras and indiceExtras, and errors are logged or shown before execution
' resumes at the next statement.
Imports Microsoft.Win32
Imports System.Device.Location
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports WelnoLia.LordaVex

Partial Module Processamento

    Public Function InserirArrFaltas(TotalDia, HoraAnt As Date, Hora As Date, dtNumHoras As Date, intFuncao As Integer, dt_Funcao, dt_Tipo As String, ByRef Indice As Integer, Tolerancia As Date, Tipo As Integer, _
    Codigo As Integer, ByVal validarLimiteInferior As Boolean, Obras As Boolean, intCodigoFalta, strUnidadeTempo As String, lngHorario As Long, dtMinimoHoras As Date) As Boolean
        ' With Resume Next in the handler, any failing statement is reported and skipped, so the
        ' function still returns whatever Rec holds at the end.
        On Error GoTo err_
        Dim dtLimite As Date
        Dim Rec As Boolean
        InserirArrFaltas = False
        ' Converting through an "HH:mm" string drops seconds, so later comparisons and sums work
        ' in whole minutes.
        dtNumHoras = Format(dtNumHoras, "HH:mm")

        ' Only absence types (Tipo 0 or 1) longer than the tolerance are recorded; otherwise Rec
        ' stays False and only column 8 may be written.
        If Tipo <= 1 And dtNumHoras > Tolerancia Then
            If intFuncao = 0 Then
                If Not IsDBNull(dt_Funcao) Then intFuncao = dt_Funcao

            End If

            ' dtLimite is the minimum hours less two hours, e.g. 8:00 gives 6:00; when the minimum
            ' is 2:00 or less it keeps the default Date, which no duration is below, so in unit
            ' "2" the merge below cannot happen.
            If dtMinimoHoras > #2:00:00 AM# Then
                dtLimite = DateAdd(DateInterval.Hour, -2, dtMinimoHoras)
            End If

            ' A row whose duration is midnight is unused, so this interval starts it.
            If TotalDia(Indice, 3) = #12:00:00 AM# Then
                TotalDia(Indice, 1) = HoraAnt
                TotalDia(Indice, 2) = Hora
                TotalDia(Indice, 3) = Format(dtNumHoras, "HH:mm")

                intTotaldiaFaltas(Indice, 4) = intFuncao
                If intCodigoFalta > 0 Then
                    intTotaldiaFaltas(Indice, 10) = intCodigoFalta
                End If
                If dt_Tipo = "H" Then
                    intTotaldiaFaltas(Indice, 5) = 1
                End If

                ' Codes 6 and 7 are stored as 1 and 2 in column 6; any other code stores 0.
                intTotaldiaFaltas(Indice, 6) = IIf(Codigo = 6, 1, IIf(Codigo = 7, 2, 0))

                ' Nothing equals 0 for a Long, so the schedule is stored only when nonzero.
                If lngHorario <> Nothing Then
                    intTotaldiaFaltas(Indice, 9) = lngHorario
                End If
                Rec = True
            Else
                ' The merge needs a row that ends exactly where this interval begins, code 0 and a
                ' clear column 6; in unit "2" the interval must also be shorter than dtLimite, so
                ' with dtLimite 6:00 a 5:00 interval merges and a 7:00 one does not.
                If TotalDia(Indice, 3) <> #12:00:00 AM# And TotalDia(Indice, 2) = HoraAnt And Codigo = 0 And TotalDia(Indice, 6) = #12:00:00 AM# And ((strUnidadeTempo <> "2") Or (strUnidadeTempo = "2" And dtNumHoras < dtLimite)) Then
                    TotalDia(Indice, 2) = Hora
                    ' SomaHoras in mode 1 adds the new duration to the row's running total.
                    TotalDia(Indice, 3) = Format(SomaHoras(TotalDia(Indice, 3), dtNumHoras, 1), "HH:mm")
                    If intFuncao <> Nothing Then
                        intTotaldiaFaltas(Indice, 4) = intFuncao
                    End If
                    If dt_Tipo = "H" Then
                        intTotaldiaFaltas(Indice, 5) = 1
                    End If

                    If lngHorario <> Nothing Then
                        intTotaldiaFaltas(Indice, 9) = lngHorario
                    End If
                    Rec = True

                Else
                    ' A type 1 interval that starts after the last recorded exit
                    ' (UltimoPontoSaida, when set) also extends the current row, even when it is
                    ' not contiguous.
                    If Tipo = 1 And TotalDia(Indice, 6) = #12:00:00 AM# And HoraAnt > UltimoPontoSaida And UltimoPontoSaida > #12:00:00 AM# And (strUnidadeTempo <> "2") Then
                        TotalDia(Indice, 2) = Hora
                        TotalDia(Indice, 3) = Format(SomaHoras(TotalDia(Indice, 3), dtNumHoras, 1), "HH:mm")
                        If intFuncao <> Nothing Then
                            intTotaldiaFaltas(Indice, 4) = intFuncao
                        End If
                        If dt_Tipo = "H" Then
                            intTotaldiaFaltas(Indice, 5) = 1
                        End If

                        If lngHorario <> Nothing Then
                            intTotaldiaFaltas(Indice, 9) = lngHorario
                        End If
                        Rec = True
                    Else
                        ' A new row opens after the current one when the interval is not
                        ' contiguous, carries code 6 or 7, the row has 1:00 in column 6, or the
                        ' unit is "2"; if none holds, nothing is recorded and Rec stays False.
                        If TotalDia(Indice, 3) <> #12:00:00 AM# And (TotalDia(Indice, 2) <> HoraAnt Or Codigo = 6 Or Codigo = 7 Or TotalDia(Indice, 6) = #1:00:00 AM# Or (strUnidadeTempo = "2")) Then
                            Indice = Indice + 1
                            TotalDia(Indice, 1) = HoraAnt
                            TotalDia(Indice, 2) = Hora
                            TotalDia(Indice, 3) = Format(dtNumHoras, "HH:mm")
                            intTotaldiaFaltas(Indice, 4) = intFuncao
                            If intCodigoFalta > 0 Then
                                intTotaldiaFaltas(Indice, 10) = intCodigoFalta
                            End If
                            If dt_Tipo = "H" Then
                                intTotaldiaFaltas(Indice, 5) = 1
                            End If

                            intTotaldiaFaltas(Indice, 6) = IIf(Codigo = 6, 1, IIf(Codigo = 7, 2, 0))

                            If lngHorario <> Nothing Then
                                intTotaldiaFaltas(Indice, 9) = lngHorario
                            End If
                            Rec = True
                        End If
                    End If
                End If
            End If


            intFuncao = Nothing

        End If

        ' This runs even when nothing was recorded, marking the current row for unit "2".
        If strUnidadeTempo = "2" Then
            intTotaldiaFaltas(Indice, 8) = 2
        End If

        InserirArrFaltas = Rec


        Exit Function
err_:
        If MsgOk = 0 Then


            Call GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " InserirArrFaltas() " & Err.Description)
        Else
            MsgBox(Err.Description)

        End If

        Resume Next

    End Function


    ''' <summary>
    ''' intTotaldiaextras is passed ByVal, but as an array its element writes still reach the
    ''' caller's array; validarLimiteInferior is ByVal, so clearing it affects only this call.
    ''' </summary>
    Public Sub InserirArrExtras(TotalDia, ByVal intTotaldiaextras, HoraAnt As Date, Hora As Date, NumHoras As Date, intFuncao As Integer, dt_Funcao, dt_Tipo As String, ByRef Indice As Integer, _
    dtTolerancia As Date, Tipo As Integer, Codigo As Integer, ByVal validarLimiteInferior As Boolean, Obras As Boolean, intCodigoFalta, ArrExtras2, strUnidadeTempo As String, lngHorario As Long, dtMinimoHoras As Date)
        On Error GoTo err_

        Dim dtLimite As Date
        Dim codigoAnterior As Integer

        NumHoras = Format(NumHoras, "HH:mm")

        ' When a tolerance is set and the current row already holds time, the lower-limit check is
        ' dropped, so further pieces are accepted whatever their length.
        If Tipo >= 2 And dtTolerancia > #12:00:00 AM# And TotalDia(Indice, 3) > #12:00:00 AM# Then
            validarLimiteInferior = False
        End If

        ' Comparing the "HH:mm" strings works as a time comparison because both are zero-padded
        ' 24-hour text, e.g. "00:45" < "01:00".
        If Tipo >= 2 And (Format(NumHoras, "HH:mm") >= Format(dtTolerancia, "HH:mm") Or Not validarLimiteInferior) Then

            ' Indice is replaced by the row LocalizarCodigo returns for this code before any read
            ' or write.
            Indice = LocalizarCodigo(TotalDia, Indice, Codigo)

            ' The code is read before the row changes, so the merge test compares against the code
            ' already stored there.
            codigoAnterior = intTotaldiaextras(Indice, 4)

            Dim NumHorasF As Date
            NumHorasF = Format(NumHoras, "HH:mm")

            If dtMinimoHoras > #2:00:00 AM# Then
                dtLimite = DateAdd(DateInterval.Hour, -2, dtMinimoHoras)
            End If

            If TotalDia(Indice, 3) = #12:00:00 AM# Then
                intTotaldiaextras(Indice, 0) = Tipo
                TotalDia(Indice, 1) = HoraAnt
                TotalDia(Indice, 2) = Hora
                TotalDia(Indice, 3) = Format(NumHoras, "HH:mm")
                intTotaldiaextras(Indice, 4) = Codigo
                ' Passar codigo trabalhado
                TotalDia(Indice, 5) = LimiteInferiorTempoExtra_Codigo(Codigo, dtTolerancia, ArrExtras2)


                ' Column 6 keeps the current maximum from ArrExtras(1), so a later merge happens
                ' only while that maximum is unchanged.
                TotalDia(Indice, 6) = ArrExtras(1).dtMaximoHoras

            Else

                ' Merging requires a call that is not for Obras, an occupied contiguous row with
                ' the same code and the same maximum, and in unit "2" a duration below dtLimite.
                If Not Obras And Format(TotalDia(Indice, 3), "HH:mm") <> #12:00:00 AM# And TotalDia(Indice, 2) = HoraAnt And codigoAnterior = Codigo And (TotalDia(Indice, 6) = ArrExtras(1).dtMaximoHoras) _
                    And ((strUnidadeTempo <> "2") Or (strUnidadeTempo = "2" And NumHorasF < dtLimite)) Then

                    TotalDia(Indice, 2) = Hora
                    TotalDia(Indice, 3) = Format(SomaHoras(TotalDia(Indice, 3), NumHoras, 1), "HH:mm")
                    TotalDia(Indice, 5) = LimiteInferiorTempoExtra_Codigo(Codigo, dtTolerancia, ArrExtras2)
                    TotalDia(Indice, 6) = ArrExtras(1).dtMaximoHoras
                Else
                    If TotalDia(Indice, 3) <> #12:00:00 AM# Then

                        ' Jumping straight to aumenta tests the current row first; the loop then
                        ' moves Indice to the first free row, stopping at the last row of
                        ' TotalDia, which is overwritten if it is also occupied.
                        GoTo aumenta
ciclo:

                        Indice = Indice + 1

aumenta:
                        If TotalDia(Indice, 3) <> #12:00:00 AM# And Indice < UBound(TotalDia) Then GoTo ciclo

                        intTotaldiaextras(Indice, 0) = Tipo
                        TotalDia(Indice, 1) = HoraAnt
                        TotalDia(Indice, 2) = Hora
                        TotalDia(Indice, 3) = Format(NumHoras, "HH:mm")
                        intTotaldiaextras(Indice, 4) = Codigo
                        ' Passar codigo trabalhado
                        TotalDia(Indice, 5) = LimiteInferiorTempoExtra_Codigo(Codigo, dtTolerancia, ArrExtras2)
                        TotalDia(Indice, 6) = ArrExtras(1).dtMaximoHoras


                    End If

                End If

            End If

            ' indiceExtras keeps the highest row index used for overtime so far.
            If indiceExtras < Indice Then
                indiceExtras = Indice
            End If
            If strUnidadeTempo = "2" Then
                intTotaldiaextras(Indice, 8) = 2
            End If
            If lngHorario <> Nothing Then
                intTotaldiaextras(Indice, 9) = lngHorario
            End If

        End If

        Exit Sub
err_:
        If MsgOk = 0 Then


            Call GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " InserirArrExtras() " & Err.Description)
        Else
            MsgBox(Err.Description)

        End If

        ' As in InserirArrFaltas, a failing statement is reported and skipped, and the sub
        ' continues.
        Resume Next
    End Sub

End Module
