' Helpers for building a day's effective-hours table and checking punch records.
' InserirArrDiaEfectivo writes intervals into TotalDia, a two-dimensional slot array in which a
' column 3 value of midnight marks an empty slot, and moves the ByRef Indice forward only when the
' current slot is already taken. LocalizarCodigo scans the same kind of array for the slot holding
' a code. TemPontoMaior queries the Ponto table. Every handler checks MsgOk to decide between
' appending to ErrosWS.txt and showing a message box.
Imports System.Data.OleDb
Imports WelnoLia.LordaVex
Imports System.Math
Imports System.Data.SqlClient


Partial Module Processamento


#Region "Funçoes de horas efectivas"

    Sub InserirArrDiaEfectivo(ByVal TotalDia As Object, ByVal HoraAnt As DateTime, ByVal Hora As DateTime, ByVal NumHoras As DateTime, ByVal dt_Funcao As Object, ByVal dt_Tipo As String, ByRef Indice As Integer, ByVal dtTolerancia As DateTime)
        On Error GoTo TrataErro

        ' Dropping seconds keeps them out of the tolerance test: with a tolerance of 00:10, a
        ' duration of 00:10:45 becomes 00:10, is not greater, and is not recorded.
        NumHoras = Format(NumHoras, "HH:mm")

        If NumHoras > dtTolerancia Then
            ' A zero duration means the slot is still free, so it is filled in place and Indice
            ' stays the same.
            If TotalDia(Indice, 3) = #12:00:00 AM# Then
                TotalDia(Indice, 1) = HoraAnt
                TotalDia(Indice, 2) = Hora
                TotalDia(Indice, 3) = Format(NumHoras, "HH:mm")

                If dt_Tipo = "H" Then
                    intTotaldiaEfectivo(Indice, 5) = 1
                End If
            ElseIf TotalDia(Indice, 3) <> #12:00:00 AM# And Indice < UBound(TotalDia) Then

                ' Indice only moves while below UBound, so once the last slot is used, further
                ' intervals are dropped without an error.
                Indice = Indice + 1
                TotalDia(Indice, 1) = HoraAnt
                TotalDia(Indice, 2) = Hora
                TotalDia(Indice, 3) = Format(NumHoras, "HH:mm")

                If dt_Tipo = "H" Then
                    TotalDia(Indice, 5) = #1:00:00 AM#
                End If
            End If
        End If
        Exit Sub

TrataErro:
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha((DirectoriaAplicacao & "\ErrosWS.txt"), Now & " InserirArrDiaEfectivo() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        ' Execution continues after the failing statement, so one bad cell does not abort the rest
        ' of the insert.
        Resume Next

    End Sub

    Function LocalizarCodigo(ByVal TotalDia As Object, ByVal Indice As Integer, ByVal intCodigo As Integer) As Integer
        Dim intCodigoDB As Integer, i As Integer, PosCodigo As Integer
        On Error GoTo TrataErro

        i = 0
        intCodigoDB = 0
        PosCodigo = -1
        ' The scan stops at the first empty slot, and it also stops on reaching the last index,
        ' which is never tested.
        While (TotalDia(i, 3) <> #12:00:00 AM# And i < UBound(TotalDia))
            intCodigoDB = intTotaldiaextras(i, 4)
            If (TotalDia(i, 3) <> #12:00:00 AM# And intCodigoDB = intCodigo) Then
                ' A later match overwrites an earlier one, so the last matching slot wins.
                PosCodigo = i
            End If
            i = i + 1
        End While
        ' With no match and slots 0–2 filled, the loop stops at i=3 and the first free slot is
        ' returned.
        LocalizarCodigo = IIf(PosCodigo <> -1, PosCodigo, IIf(i <= UBound(TotalDia), i, 0))
        Exit Function

TrataErro:
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " TemPontoMaior() " & Err.Description)
        Else
            MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If
    End Function

    Public Function TemPontoMaior(ByVal lngNumeroEmpregado As Long, ByVal Data As Date, ByVal DataHora As Date) As Boolean

        'Retorna se existe outra marcação para o funcionário no mesmo dia e maior que a DataHora
        'Se retornar TRUE é porque existe ponto após este

        Dim RsCalculoAuto As New DataTable
        Dim strSql As String
        Dim strStex As String
        Dim Existe As Boolean

        On Error GoTo TrataErro

        ' A quote delimits dates for the SQL database, and # delimits them for the OLE DB file
        ' database.
        If BaseSqlCronos <> "" Then
            strStex = "'"
        Else
            strStex = "#"
        End If

        Existe = False
        ' Only rows with the same employee and date and a strictly later DataHoraHorario count, so
        ' a punch at exactly DataHora does not.
        strSql = " SELECT Ponto.NumeroEmpregado, Ponto.DataHoraHorario FROM Ponto" & _
                    " WHERE Ponto.NumeroEmpregado = " & Str(lngNumeroEmpregado) & " And Ponto.data = " & strStex & Format(Data, "yyyy-MM-dd") & strStex & _
                    " And Ponto.DataHoraHorario > " & strStex & Format(DataHora, "yyyy-MM-dd HH:mm:ss") & strStex
        RsCalculoAuto = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)
        If RsCalculoAuto.Rows.Count <> 0 Then Existe = True

        RsCalculoAuto.Clear()
        TemPontoMaior = Existe
        Exit Function

TrataErro:
        If MsgOk = 0 Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " TemPontoMaior() " & Err.Description)
        Else
            MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If
        ' On failure the result is whatever Existe held, which is False unless the row check had
        ' already run.
        TemPontoMaior = Existe

    End Function
#End Region

End Module
