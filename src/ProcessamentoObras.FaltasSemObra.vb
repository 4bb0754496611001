' Checks and totals employees' daily hours from the time-keeping tables. Every query is built as
' literal SQL text and run through FastExecReader into a DataTable. FaltasSemObra reads absence
' records that have no work order, for a range of employees and dates, and uses TemPontoDia to
' report those falling on days that also have a valid clock record. somaHorasNormaisObras adds up
' one day's normal and normal-night intervals from PontoObras, filling the caller's array and
' ByRef night values, and falls back to FaltasServico when the total is zero. Each routine sends
' its failures to ErrosWS.txt or to a message box, depending on MsgOk.
Imports System.Object
Imports System.Math
Imports System.Convert
Imports System.Data
Imports System.Data.SqlClient
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB


Partial Module ProcessamentoObras

    Public Structure recArrExtras
        Dim CodigoExtra As Integer
        Dim ExtraActivo As Integer
        Dim CodigoSubsidio As Integer
        Dim CodigoSubsidio2 As Integer
        Dim SubsidioActivo As Integer
        Dim Descanso As Integer
        Dim dtMaximoHoras As Date
    End Structure

    Public Structure recArrExtras2
        Dim CodigoExtra As Integer
        Dim dtLimiteInferiorTempoExtra As Date
    End Structure

    ''' <summary>
    ''' Returns True once every row has been checked. An error jumps to TrataErro, which logs or
    ''' shows it and then leaves the function without setting a result.
    ''' </summary>
    Public Function FaltasSemObra(ByVal lngNumeroEmpregadoIni As Long,
                                    ByVal lngNumeroEmpregadoFim As Long,
                                    ByVal dtDataIni As Date,
                                    ByVal dtDataFim As Date)
        Dim rs As New DataTable
        Dim cmd As String = ""
        On Error GoTo TrataErro

        ' OrdemTrabalho Is Null 'Ausencias sem obra
        cmd = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.Data, HorasEmpregado.Horas, HorasEmpregado.Dias " &
                "FROM HorasEmpregado " &
                "WHERE HorasEmpregado.TipoHora = 1 And " &
                    "HorasEmpregado.NumeroEmpregado >= 1 And " &
                    "OrdemTrabalho Is Null And " &
                    "NumeroEmpregado >= " & lngNumeroEmpregadoIni & " And " &
                    "NumeroEmpregado <= " & lngNumeroEmpregadoFim & " And " &
                    "Data >= '" & Format(dtDataIni, "yyyy-MM-dd") & "' And " &
                    "Data <= '" & Format(dtDataFim, "yyyy-MM-dd") & "'"

        ' Only TipoHora 1 rows with no OrdemTrabalho and an employee number of at least 1 are
        ' read, so a range starting at 0 still skips employee 0. Both range ends and both dates
        ' are inclusive.
        rs = FastExecReader(cmd)

        For g = 0 To rs.Rows.Count - 1

            ' Each absence row whose day also has a non-annulled Ponto record is passed to
            ' RegistaErro with its employee and date. The loop continues to the next row either
            ' way.
            If TemPontoDia(rs.Rows(g)("NumeroEmpregado"), rs.Rows(g)("Data")) = True Then
                RegistaErro(0, "Ausência sem obra atribuida. Verifique ...", "Empregado: " & rs.Rows(g)("NumeroEmpregado") & " Data: " & rs.Rows(g)("Data"))
            End If
        Next

        rs.Clear()

        Return True

TrataErro:
        ' When MsgOk is 0, the error is appended with a timestamp to ErrosWS.txt in the
        ' application folder. Any other value shows the error in a message box instead.
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " FaltasSemObra() " & Err().Description)
        Else
            MsgBox(Err().Description)
        End If
    End Function

    '########################################################################################################
    Public Function TemPontoDia(lngNumeroEmpregado As Long,
                  Data As Date) As Boolean

        Dim rs As New DataTable
        Dim cmd As String = ""
        On Error GoTo TrataErro

        ' This is set before the query, so an error, which jumps to TrataErro, leaves the result
        ' False.
        TemPontoDia = False

        ' Str puts a leading space before a positive number, and the space is harmless inside this
        ' SQL text.
        cmd = " SELECT Ponto.NumeroEmpregado, Ponto.Data " &
                "FROM Ponto WHERE Ponto.Anulado=0 And " &
                "Ponto.NumeroEmpregado = " & Str(lngNumeroEmpregado) & " And " &
                "Ponto.Data = '" & Format(Data, "yyyy-MM-dd") & "'"

        rs = FastExecReader(cmd)

        ' Any number of matching rows counts as a clock record. Rows whose Anulado is not 0 are
        ' already excluded by the query.
        If rs.Rows.Count <> 0 Then
            TemPontoDia = True
        End If
        rs.Clear()
        Exit Function
TrataErro:

        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " TemPontoDia() " & Err().Description)
        Else
            MsgBox(Err().Description)
        End If
    End Function

    ''' <summary>
    ''' Returns the combined length, as a time of day counted from midnight, of the employee's
    ''' intervals with CodigoExtra 0 or CodNormalNoturno on DataHoraInicio's date. The caller must
    ''' size totaldiaEfectivo with one row per interval plus one spare row, and columns 1 to 3 hold
    ''' start, end and length.
    ''' </summary>
    Public Function somaHorasNormaisObras(ByVal lngNumeroEmpregado As Long,
                                                ByVal DataHoraInicio As Date,
                                                ByVal totaldiaEfectivo As Object,
                                                ByRef numHorasNormaisNoturnas As Date,
                                                ByRef InicioDiaHorarioNoturno As Boolean,
                                                ByVal InicioExtra As Date,
                                                ByVal FimExtra As Date) As Date
        Dim rsP As New DataTable
        Dim dataInicio As Date
        Dim dataFim As Date
        Dim rsA As New DataTable
        Dim Noite As Date
        On Error GoTo TrataErro

        Dim cmd As String
        Dim aaa As Integer
        Dim codExtra As Integer
        Dim total As Date
        Dim ii As Integer
        Dim aux As Boolean

        total = CDate("00:00:00")

        ' A zero InicioExtra means no extra period is given. Otherwise, only intervals ending at
        ' or before FimExtra are read.
        If InicioExtra <> CDate("00:00:00") Then
            cmd = " SELECT PontoObras.NumeroEmpregado, PontoObras.CodigoExtra, PontoObras.DataHoraInicio, PontoObras.DataHoraFim, PontoObras.NumeroHoras " &
                    "FROM PontoObras " &
                    "WHERE PontoObras.NumeroEmpregado = " & lngNumeroEmpregado & " And " &
                        "(PontoObras.CodigoExtra = 0 OR PontoObras.CodigoExtra = " & CodNormalNoturno & ") And " &
                        "PontoObras.Data = #" & Format(DataHoraInicio, "yyyy-MM-dd") & "# And " &
                        "PontoObras.DataHoraFim <= #" & Format(FimExtra, "yyyy-MM-dd HH:mm") & "# ORDER BY PontoObras.DataHoraInicio"
        Else
            cmd = " SELECT PontoObras.NumeroEmpregado, PontoObras.CodigoExtra, PontoObras.DataHoraInicio, PontoObras.DataHoraFim, PontoObras.NumeroHoras " &
                    "FROM PontoObras " &
                     "WHERE PontoObras.NumeroEmpregado = " & lngNumeroEmpregado & " And " &
                        "(PontoObras.CodigoExtra = 0 OR PontoObras.CodigoExtra = " & CodNormalNoturno & ") And " &
                        "PontoObras.Data = #" & Format(DataHoraInicio, "yyyy-MM-dd") & "# ORDER BY PontoObras.DataHoraInicio"
        End If

        rsP = FastExecReader(cmd)

        ii = 0
        aaa = 0

        ' Rows arrive sorted by start. aaa is advanced before the look-ahead so that rsP.Rows(aaa)
        ' refers to the next interval, which is compared only when it exists.
        Do While aaa < rsP.Rows.Count

            dataInicio = rsP.Rows(aaa)("DataHoraInicio")
            dataFim = rsP.Rows(aaa)("DataHoraFim")
            codExtra = rsP.Rows(aaa)("CodigoExtra")

            aaa = aaa + 1

            If aaa < rsP.Rows.Count Then
                ' A row is taken when its code is normal or night-normal, or when it ends exactly
                ' where the next row begins.
                aux = ((codExtra = 0) Or (dataFim = rsP.Rows(aaa)("DataHoraInicio")) Or (codExtra = CodNormalNoturno))
            Else
                aux = ((codExtra = 0) Or (codExtra = CodNormalNoturno))
            End If

            If (aux) Then
                ' For example, rows 08:00–12:00 and 13:00–17:00 with code 0 give a total of
                ' 08:00:00, fill array rows 0 and 1, and leave ii at 2.
                total = SomaHoras(total, DateTimeDif(dataInicio, dataFim), 1)
                ' Night-normal intervals whose start and end both differ from the given extra's
                ' bounds update numHorasNormaisNoturnas. InicioDiaHorarioNoturno is set to True
                ' only when such an interval is the first one stored.
                If (codExtra = CodNormalNoturno) And dataInicio <> InicioExtra And dataFim <> FimExtra Then
                    numHorasNormaisNoturnas = DateTimeDif(dataInicio, SomaHoras(numHorasNormaisNoturnas, dataFim, 1))
                    If ii = 0 Then
                        InicioDiaHorarioNoturno = True
                    End If
                End If
                totaldiaEfectivo(ii, 1) = dataInicio
                totaldiaEfectivo(ii, 2) = dataFim
                ' Column 3 holds the interval's length, computed by SomaHoras with sign -1.
                totaldiaEfectivo(ii, 3) = SomaHoras(dataFim, dataInicio, -1)
                ii = ii + 1
            End If
        Loop

        rsP.Clear()

        ' When no hours were found, FaltasServico supplies a value for the day. A positive value
        ' is stored in the next row as a zero-width interval at DataHoraInicio carrying that
        ' length, and it becomes the total.
        If total = CDate("00:00:00") Then
            Noite = FaltasServico(lngNumeroEmpregado, DataHoraInicio)
            If Noite > CDate("00:00:00") Then
                totaldiaEfectivo(ii, 1) = DataHoraInicio
                totaldiaEfectivo(ii, 2) = DataHoraInicio
                totaldiaEfectivo(ii, 3) = Noite
                total = SomaHoras(total, Noite, 1)
            End If
        End If

        Return total

TrataErro:
        ' A failing statement is logged and the error is passed on to the caller.
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " somaHorasNormaisObras() " & Err().Description)
        Else
            MsgBox(Err().Description)
        End If
        Err.Raise(Err.Number, Err.Source, Err.Description)
        Return total
    End Function

End Module
