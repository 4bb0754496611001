' Records worked periods in a per-day array whose rows hold start, end and hours, finds rows in
' it, and checks the Ponto table for later clock records. InserirArrDiaEfectivo fills the current
' row or the next one and moves the caller's Indice forward by reference, while LocalizarCodigo
' returns a row index from a scan of the filled rows. Each routine traps errors and, depending on
' MsgOk, appends them to ErrosWS.txt or shows them in a message box.
Imports WelnoLia.LordaVex.DAL.OLEDB



Partial Module Processamento


    Public Sub InserirArrDiaEfectivo(ByVal TotalDia As Object, ByVal HoraAnt As Date, ByVal Hora As Date, ByVal NumHoras As Date,
                               ByVal dt_Funcao As Object, ByVal dt_Tipo As String, ByRef Indice As Integer, ByVal dtTolerancia As Date)

        On Error GoTo TrataErro

        ' Clamps an out-of-range index to the last row, so a later row is never written past the
        ' array's upper bound.
        If Indice > UBound(TotalDia, 1) Then Indice = UBound(TotalDia, 1)

        ' Formatting and converting back drops the seconds, so 01:30:45 is compared as 01:30.
        NumHoras = Format(NumHoras, "HH:mm")

        ' Periods no longer than the tolerance are ignored and leave Indice unchanged.
        If NumHoras > dtTolerancia Then

            ' A zero (midnight) hours column marks a row as empty.
            If TotalDia(Indice, 3) = #12:00:00 AM# Then

                TotalDia(Indice, 1) = HoraAnt                       'Inicio

                TotalDia(Indice, 2) = Hora                          'Fim

                TotalDia(Indice, 3) = Format(NumHoras, "HH:mm")     'Numero de horas 

                If dt_Tipo = "H" Then intTotaldiaEfectivo(Indice, 5) = 1
            Else
                'vai buscar a proxima linha vazia 
                If TotalDia(Indice, 3) <> #12:00:00 AM# Then

                    ' When the current row is already the last one, the period is not stored.
                    If Indice < UBound(TotalDia, 1) Then

                        Indice = Indice + 1

                        TotalDia(Indice, 1) = HoraAnt                       'Inicio

                        TotalDia(Indice, 2) = Hora                          'Fim

                        TotalDia(Indice, 3) = Format(NumHoras, "HH:mm")     'Numero de horas

                        If dt_Tipo = "H" Then TotalDia(Indice, 5) = #1:00:00 AM#
                    End If

                End If

            End If
        End If

        Exit Sub

TrataErro:

        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " InserirArrDiaEfectivo() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If

    End Sub


    Public Function LocalizarCodigo(ByVal TotalDia As Object, ByVal Indice As Integer, ByVal intCodigo As Integer) As Integer
        On Error GoTo TrataErro

        Dim mCounter As Integer
        Dim dummy As Integer
        Dim pos As Integer

        dummy = 0
        pos = -1

        ' Stops at the first empty row, so the last row is never tested for a match.
        Do While TotalDia(dummy, 3) <> #12:00:00 AM# And dummy < UBound(TotalDia, 1)
            mCounter = intTotaldiaextras(dummy, 4)
            If TotalDia(dummy, 3) <> #12:00:00 AM# And mCounter = intCodigo Then
                pos = dummy
            End If
            dummy = dummy + 1
        Loop

        ' Example: rows 0 and 1 hold codes 5 and 7 and row 2 is empty, so code 7 gives 1 and code
        ' 9 gives 2.
        LocalizarCodigo = IIf(pos <> -1, pos, IIf(dummy <= UBound(TotalDia, 1), dummy, 0))
        Exit Function
TrataErro:
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " LocalizarCodigo() " & Err.Description)
        Else
            MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If
    End Function

    Public Function TemPontoMaior(ByVal lngNumeroEmpregado As Long, ByVal Data As Date, ByVal DataHora As Date) As Boolean

        Dim rsPonto As New DataTable
        On Error GoTo TrataErro
        Dim strSql As String
        Dim vs As String
        ' Date literals use quotes when BaseSqlCronos is set and # otherwise.
        If BaseSqlCronos <> "" Then vs = "'" Else vs = "#"
        TemPontoMaior = False
        strSql = " SELECT Ponto.NumeroEmpregado, Ponto.DataHoraHorario " & _
        " FROM Ponto WHERE Ponto.NumeroEmpregado = " & Str(lngNumeroEmpregado) & _
        " And Ponto.data = " & vs & Format(Data, "yyyy-MM-dd") & vs & _
        " And Ponto.DataHoraHorario > " & vs & Format(DataHora, "yyyy-MM-dd HH:mm:ss") & vs
        rsPonto = LigacaoFastOLEDB.FastExecReader(strSql)
        ' Any punch on that date whose scheduled time is later than DataHora makes the result
        ' True.
        If rsPonto.Rows.Count <> 0 Then
            TemPontoMaior = True
        End If
        rsPonto.Clear()
        Exit Function
' After an error the function returns False unless it was already set.
TrataErro:
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " TemPontoMaior() " & Err.Description)
        Else
            MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If
    End Function


End Module
