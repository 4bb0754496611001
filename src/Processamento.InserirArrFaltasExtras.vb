' Writes timed intervals into per-day row arrays, one interval per call: InserirArrFaltas handles
' Tipo 0 and 1, and InserirArrExtras handles Tipo 2 and above. Each call fills an empty row of
' TotalDia, extends the current row when the interval continues it, or moves on to a new row.
' Companion arrays keep codes and flags at the same row index: the module-level intTotaldiaFaltas
' for InserirArrFaltas, and the passed intTotaldiaextras for InserirArrExtras. Indice is ByRef so
' the caller keeps the row cursor across successive calls. Errors are written to ErrosWS.txt or
' shown in a dialog, depending on MsgOk.
Imports System.Data.OleDb
Imports WelnoLia.Principal
Imports WelnoLia.LordaVex.FuncoesWeb
Imports System.Drawing.Printing
Imports System.Windows.Forms

Partial Module Processamento
    ''' <summary>
    ''' Acts only when Tipo is 0 or 1 and the duration exceeds Tolerancia. TotalDia columns 1–3 hold
    ''' start, end and duration. The matching intTotaldiaFaltas row holds function (4), "H" flag
    ''' (5), code 6/7 marker (6), unit (8), schedule (9) and absence code (10). Returns True only if
    ''' a row was written or extended.
    ''' </summary>
    Public Function InserirArrFaltas(ByVal TotalDia As Object, _
                               ByVal HoraAnt As Date, _
                               ByVal Hora As Date, _
                               ByVal dtNumHoras As Date, _
                               ByVal intFuncao As Integer, _
                               ByVal dt_Funcao As Object, _
                               ByVal dt_Tipo As String, _
                               ByRef Indice As Integer, _
                               ByVal Tolerancia As Date, _
                               ByVal Tipo As Integer, _
                               ByVal Codigo As Integer, _
                               ByVal validarLimiteInferior As Boolean, _
                               ByVal Obras As Boolean, _
                               ByVal intCodigoFalta As Object, _
                               ByVal strUnidadeTempo As String, _
                               ByVal lngHorario As Long, _
                               ByVal dtMinimoHoras As Date) As Boolean

        On Error GoTo TrataErro

        Dim dtMaximoHoras As Date
        Dim bolfaltas As Boolean = False
        ' Round-tripping through "HH:mm" drops seconds and any date part, so later comparisons and
        ' sums work on clock minutes only.
        dtNumHoras = Format(dtNumHoras, "HH:mm")
        If (Tipo <= 1 And (dtNumHoras > Tolerancia)) Then
            If intFuncao = 0 Then
                If Not IsDBNull(dt_Funcao) Then intFuncao = dt_Funcao
            End If
            ' The merge cap is two hours below the minimum, so 08:00 gives 06:00. At or below
            ' 02:00 the cap stays at midnight, so with unit "2" no interval can be merged.
            If dtMinimoHoras > #2:00:00 AM# Then dtMaximoHoras = DateAdd(DateInterval.Hour, -2, dtMinimoHoras)
            ' A zero duration marks the current row as unused, so it is filled in place without
            ' moving Indice.
            If TotalDia(Indice, 3) = #12:00:00 AM# Then
                TotalDia(Indice, 1) = HoraAnt
                TotalDia(Indice, 2) = Hora
                TotalDia(Indice, 3) = Format(dtNumHoras, "HH:mm")
                intTotaldiaFaltas(Indice, 4) = intFuncao
                If intCodigoFalta > 0 Then
                    intTotaldiaFaltas(Indice, 10) = intCodigoFalta
                End If
                If dt_Tipo = "H" Then intTotaldiaFaltas(Indice, 5) = 1
                ' Code 6 is stored as 1, code 7 as 2, and anything else as 0.
                intTotaldiaFaltas(Indice, 6) = IIf(Codigo = 6, 1, IIf(Codigo = 7, 2, 0))
                If lngHorario <> 0 Then intTotaldiaFaltas(Indice, 9) = lngHorario
                bolfaltas = True
            ElseIf (TotalDia(Indice, 3) <> #12:00:00 AM#) And TotalDia(Indice, 2) = HoraAnt _
            And (Codigo = 0) And TotalDia(Indice, 6) = #12:00:00 AM# And _
           (strUnidadeTempo <> "2" Or ((strUnidadeTempo = "2") And (dtNumHoras < dtMaximoHoras))) Then
                ' Reached when the interval starts exactly where the row ended, Codigo is 0 and
                ' column 6 is empty. For example, a row ending 09:30 followed by 09:30–09:45 moves
                ' the end to 09:45, and the durations are combined with SomaHoras.
                TotalDia(Indice, 2) = Hora
                TotalDia(Indice, 3) = Format(SomaHoras(TotalDia(Indice, 3), dtNumHoras, 1), "HH:mm")
                If intFuncao <> 0 Then intTotaldiaFaltas(Indice, 4) = intFuncao
                If dt_Tipo = "H" Then intTotaldiaFaltas(Indice, 5) = 1
                If lngHorario <> 0 Then intTotaldiaFaltas(Indice, 9) = lngHorario
                bolfaltas = True

            ElseIf Tipo = 1 _
        And TotalDia(Indice, 6) = #12:00:00 AM# And HoraAnt > UltimoPontoSaida _
        And UltimoPontoSaida > #12:00:00 AM# And (strUnidadeTempo <> "2") Then
                ' Also extends the row without requiring contiguity, but only for Tipo 1 when the
                ' interval starts after a recorded UltimoPontoSaida.
                TotalDia(Indice, 2) = Hora
                TotalDia(Indice, 3) = Format(SomaHoras(TotalDia(Indice, 3), dtNumHoras, 1), "HH:mm")
                If intFuncao <> 0 Then intTotaldiaFaltas(Indice, 4) = intFuncao
                If dt_Tipo = "H" Then intTotaldiaFaltas(Indice, 5) = 1
                If lngHorario <> 0 Then intTotaldiaFaltas(Indice, 9) = lngHorario
                bolfaltas = True
            ElseIf TotalDia(Indice, 3) <> #12:00:00 AM# And (TotalDia(Indice, 2) <> HoraAnt _
            Or (Codigo = 6) Or (Codigo = 7) _
        Or TotalDia(Indice, 6) = #1:00:00 AM# _
        Or (strUnidadeTempo = "2")) Then
                ' With a filled row, any of these forces the next row: a break in contiguity, code
                ' 6 or 7, column 6 at 01:00, or unit "2".
                Indice = Indice + 1
                TotalDia(Indice, 1) = HoraAnt
                TotalDia(Indice, 2) = Hora
                TotalDia(Indice, 3) = Format(dtNumHoras, "HH:mm")
                intTotaldiaFaltas(Indice, 4) = intFuncao
                If Not IsDBNull(intCodigoFalta) AndAlso intCodigoFalta > 0 Then intTotaldiaFaltas(Indice, 10) = intCodigoFalta
                If dt_Tipo = "H" Then intTotaldiaFaltas(Indice, 5) = 1
                intTotaldiaFaltas(Indice, 6) = IIf(Codigo = 6, 1, IIf(Codigo = 7, 2, 0))
                If lngHorario <> 0 Then intTotaldiaFaltas(Indice, 9) = lngHorario
                bolfaltas = True
            End If
            intFuncao = 0
        End If
        ' Runs outside the Tipo and tolerance check, so the row at the current Indice is tagged
        ' with unit "2" even when nothing was recorded.
        If strUnidadeTempo = "2" Then intTotaldiaFaltas(Indice, 8) = 2
        Return bolfaltas
TrataErro:
        ' On error the function returns whatever bolfaltas had reached; MsgOk 0 selects file
        ' logging instead of a dialog.
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " InserirArrFaltas() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

        Return bolfaltas
    End Function

    ''' <summary>
    ''' Stores one interval with Tipo 2 or more. In intTotaldiaextras, column 0 holds Tipo, 4 the
    ''' code, 8 the unit and 9 the schedule. TotalDia columns 5 and 6 hold the lower limit and
    ''' ArrExtras(1).dtMaximoHoras.
    ''' </summary>
    Public Sub InserirArrExtras(ByVal TotalDia As Object, _
 ByVal intTotaldiaextras As Object, _
 ByVal HoraAnt As Date, _
 ByVal Hora As Date, _
 ByVal NumHoras As Date, _
 ByVal intFuncao As Integer, _
 ByVal dt_Funcao As Object, _
 ByVal dt_Tipo As String, _
 ByRef Indice As Integer, _
 ByVal dtTolerancia As Date, _
 ByVal Tipo As Integer, _
 ByVal Codigo As Integer, _
 ByVal validarLimiteInferior As Boolean, _
 ByVal Obras As Boolean, _
 ByVal intCodigoFalta As Object, _
 ByVal ArrExtras2 As Object, _
 ByVal strUnidadeTempo As String, _
 ByVal lngHorario As Long, _
 ByVal dtMinimoHoras As Date)
        On Error GoTo TrataErro
        Dim intExtras As Integer
        Dim dtNumHoras As Date
        Dim dtMaximoHoras As Date

        NumHoras = Format(NumHoras, "HH:mm")

        ' Once the row already holds time and a tolerance is set, later pieces skip the
        ' lower-limit test, so short continuations are still added.
        If Tipo >= 2 And dtTolerancia > #12:00:00 AM# And TotalDia(Indice, 3) > #12:00:00 AM# Then validarLimiteInferior = False

        ' The "HH:mm" strings compare correctly as text because both are zero-padded 24-hour
        ' values, e.g. "00:45" >= "00:30".
        If (Tipo >= 2 And (Format(NumHoras, "HH:mm") >= Format(dtTolerancia, "HH:mm") Or Not validarLimiteInferior)) Then
            ' Indice is replaced by the row LocalizarCodigo returns for this code before anything
            ' is read or written.
            Indice = LocalizarCodigo(TotalDia, Indice, Codigo)
            intExtras = intTotaldiaextras(Indice, 4)
            dtNumHoras = Format(NumHoras, "HH:mm")

            If dtMinimoHoras > #2:00:00 AM# Then dtMaximoHoras = DateAdd(DateInterval.Hour, -2, dtMinimoHoras)
            If TotalDia(Indice, 3) = #12:00:00 AM# Then
                intTotaldiaextras(Indice, 0) = Tipo
                TotalDia(Indice, 1) = HoraAnt
                TotalDia(Indice, 2) = Hora
                TotalDia(Indice, 3) = Format(NumHoras, "HH:mm")
                intTotaldiaextras(Indice, 4) = Codigo
                TotalDia(Indice, 5) = LimiteInferiorTempoExtra_Codigo(Codigo, dtTolerancia, ArrExtras2)
                TotalDia(Indice, 6) = ArrExtras(1).dtMaximoHoras

            Else
                ' Merging needs Obras off, contiguous times, the same code and the same stored
                ' maximum. CDate(Format(...)) compares the duration without its date part.
                If Not Obras And CDate(Format(TotalDia(Indice, 3), "HH:mm")) <> #12:00:00 AM# And _
            TotalDia(Indice, 2) = HoraAnt And (intExtras = Codigo) _
            And (TotalDia(Indice, 6) = ArrExtras(1).dtMaximoHoras) _
            And (strUnidadeTempo <> "2" Or _
            ((strUnidadeTempo = "2") And (dtNumHoras < dtMaximoHoras))) Then

                    TotalDia(Indice, 2) = Hora
                    TotalDia(Indice, 3) = Format(SomaHoras(TotalDia(Indice, 3), NumHoras, 1), "HH:mm")
                    TotalDia(Indice, 5) = LimiteInferiorTempoExtra_Codigo(Codigo, dtTolerancia, ArrExtras2)
                    TotalDia(Indice, 6) = ArrExtras(1).dtMaximoHoras
                Else

                    If TotalDia(Indice, 3) <> #12:00:00 AM# Then
                        ' Scans forward to the first empty row and writes the interval there; if
                        ' no row is free, it stops at the last row of TotalDia.
                        Do While TotalDia(Indice, 3) <> #12:00:00 AM# And Indice < UBound(TotalDia)
                            Indice = Indice + 1
                        Loop
                        intTotaldiaextras(Indice, 0) = Tipo
                        TotalDia(Indice, 1) = HoraAnt
                        TotalDia(Indice, 2) = Hora
                        TotalDia(Indice, 3) = Format(NumHoras, "HH:mm")
                        intTotaldiaextras(Indice, 4) = Codigo
                        TotalDia(Indice, 5) = LimiteInferiorTempoExtra_Codigo(Codigo, dtTolerancia, ArrExtras2)
                        TotalDia(Indice, 6) = ArrExtras(1).dtMaximoHoras
                    End If
                End If
            End If
            ' indiceExtras only ever grows, so it keeps the highest row used across calls even
            ' when this call's Indice is lower.
            If indiceExtras < Indice Then indiceExtras = Indice
            If strUnidadeTempo = "2" Then intTotaldiaextras(Indice, 8) = 2
            If lngHorario <> 0 Then intTotaldiaextras(Indice, 9) = lngHorario
        End If
        ' Exit Sub keeps normal flow out of the error handler below.
        Exit Sub
TrataErro:
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " InserirArrExtras() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
    End Sub

End Module
