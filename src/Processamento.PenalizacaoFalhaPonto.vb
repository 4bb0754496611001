' Splits night clockings for employees on schedules flagged to interrupt the work period, and
' writes penalty hours for selected clockings into HorasEmpregado. InterromperPeriodoTrabalho
' reads Horarios, DiasProcEmpregado and Ponto, then adds or reactivates clockings at midnight so
' that one night's work is recorded on two days. InserirPenalizacaoFalhaPonto reads Faltas,
' FixaTiposFaltas and FixaTiposHora to choose a penalty length, then writes at most one
' HorasEmpregado row per employee and scheduled time. Both functions build SQL text by
' concatenation, with dates formatted as yyyy-MM-dd, and run it through the FastExec helpers. Both
' work over an inclusive employee number range and an inclusive date range, and neither calls the
' other.
Imports WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB
Imports WelnoLia.LordaVex.FuncoesWeb

Partial Module Processamento
    ''' <summary>
    ''' Value type holding integer codes and flags plus one date; as a Structure it is copied on
    ''' assignment, so changes made to a copy do not reach the original.
    ''' </summary>
    Public Structure recArrExtras
        Public CodigoExtra As Integer
        Public ExtraActivo As Integer
        Public CodigoSubsidio As Integer
        Public CodigoSubsidio2 As Integer
        Public SubsidioActivo As Integer
        Public Descanso As Integer
        Public dtMaximoHoras As Date
    End Structure
    ''' <summary>
    ''' Value type pairing an extra code with a lower time limit; like recArrExtras, it is copied on
    ''' assignment.
    ''' </summary>
    Public Structure recArrExtras2
        Public CodigoExtra As Integer
        Public dtLimiteInferiorTempoExtra As Date
    End Structure
#Region "MÉTODOS PARTILHADOS"
    ''' <summary>
    ''' Interromper um mesmo periodo de trabalho por alguns horarios
    ''' </summary>
    Public Function InterromperPeriodoTrabalho(ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, ByVal DataInicio As Date, _
                                               ByVal DataFim As Date, ByVal lngUtilizadorActual As Long) As Boolean
        ' Becomes the return value: it stays True on every normal path, including when there is
        ' nothing to split, and becomes False only in TrataErros.
        Dim IrAExtras As Boolean = True
        Dim dtData As Date, dtDataHora As Date, dtDataNova As Date, dtDataHoraNova As Date
        Dim i As Integer
        Dim EmpregadoActual As Long = 0
        Dim rsExtras As DataTable = New DataTable
        Dim SelHorarios As String = ""
        Dim Sql As String
        Dim lngRegAfectados As Long, Anulado As String

        ' Any error jumps to TrataErros, which logs it and returns False.
        On Error GoTo TrataErros

        'Vou procurar horários a seleccionar
        Sql = "SELECT Horarios.Horario FROM Horarios WHERE Horarios.InterromperPeriodoTrab=-1"
        rsExtras = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(Sql)
        ' Joins the flagged schedule codes into a comma list for the IN clause below, for example
        ' rows 3 and 7 give "3,7".
        For i = 0 To rsExtras.Rows.Count - 1
            SelHorarios = SelHorarios & IIf(SelHorarios <> "", ",", "") & rsExtras.Rows(i)("Horario")
        Next i
        rsExtras.Clear()

        ' With no flagged schedule, the IN list would be empty and the query invalid, so the
        ' function goes straight to the exit and returns True.
        If SelHorarios = "" Then
            IrAExtras = True
            GoTo Prossecionar
        End If
        'Separar os registos em dois em que a data do Ponto se mantém e a DataHora toma uma nova data
        Sql = "SELECT Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHora FROM Ponto WHERE Ponto.NumeroEmpregado In (Select DiasProcEmpregado.NumeroEmpregado From DiasProcEmpregado Where DiasProcEmpregado.Horario In (" & SelHorarios & ") And DiasProcEmpregado.NumeroEmpregado >= " & EmpregadoIni & " And DiasProcEmpregado.NumeroEmpregado <= " & EmpregadoFim & " And DiasProcEmpregado.Inicio >= '" & Format(DataInicio, "yyyy-MM-dd") & "' And DiasProcEmpregado.Inicio <= '" & Format(DataFim, "yyyy-MM-dd") & "') And Ponto.NumeroEmpregado >= " & EmpregadoIni & " And Ponto.NumeroEmpregado <= " & EmpregadoFim & " And Ponto.Data >= '" & Format(DataInicio, "yyyy-MM-dd") & "' And Ponto.Data <= '" & Format(DataFim, "yyyy-MM-dd") & "' And Day(Ponto.Data) <> Day(Ponto.DataHora)"
        ' Selects clockings whose Data and DataHora fall on different days of the month, for
        ' employees who have a flagged schedule starting inside the range.
        rsExtras = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(Sql)
        ' No such clockings means there is nothing to split, and the result is still True.
        If rsExtras.Rows.Count <= 0 Then GoTo Prossecionar
        For i = 0 To rsExtras.Rows.Count - 1
            EmpregadoActual = rsExtras.Rows(i)("NumeroEmpregado")
            dtData = rsExtras.Rows(i)("Data")
            dtDataHora = rsExtras.Rows(i)("DataHora")
            ' Handles a clocking made after midnight but booked to the previous day, for example
            ' Data D with DataHora at 01:30 on D+1, since D equals D+1 minus one day.
            If rsExtras.Rows(i)("Data") = DateAdd(DateInterval.Day, -1, CDate(Format(rsExtras.Rows(i)("DataHora"), "yyyy-MM-dd"))) And EmpregadoActual = rsExtras.Rows(i)("NumeroEmpregado") Then
                ' The split points sit on the calendar day of DataHora: 00:00:02 closes day D and
                ' 00:00:03 opens day D+1. Both generated clockings carry Manual=-3.
                dtDataNova = CDate(Format(dtDataHora, "yyyy-MM-dd") & " 00:00:02")
                dtDataHoraNova = CDate(Format(dtDataHora, "yyyy-MM-dd") & " 00:00:03")
                Sql = "Select Ponto.Anulado From Ponto Where Ponto.NumeroEmpregado=" & EmpregadoActual & " And DataHora='" & Format(dtDataNova, "yyyy-MM-dd HH:mm:ss") & "'"
                ' An empty Anulado means there is no clocking at 00:00:02 yet. A value of 0 means
                ' an active one already exists, so no clocking is added and a rerun does not split
                ' the night twice; this clocking still moves to its own day.
                Anulado = FastExecScalar(Sql) & ""
                ' An Anulado of -1 means a 00:00:02 clocking exists but is annulled, so it is
                ' reactivated rather than inserted a second time.
                If Anulado = "" Or Anulado = "-1" Then
                    If Anulado = "-1" Then
                        Sql = "Update Ponto Set Ponto.Anulado=0, Ponto.Situacao=0, RegistadoPor=" & lngUtilizadorActual & ", RegistadoEm='" & Format(Now, "yyyy-MM-dd HH:mm") & "' Where Ponto.NumeroEmpregado=" & EmpregadoActual & " And DataHora='" & Format(dtDataNova, "yyyy-MM-dd HH:mm:ss") & "'"
                        lngRegAfectados = FastExecNonQuery(Sql)
                    Else
                        ' The new 00:00:02 clocking keeps Data D, so it closes the work on the
                        ' original day.
                        Sql = "INSERT INTO Ponto (NumeroEmpregado, Data, DataHora, DataHoraHorario, Manual, Funcao, RegistadoPor, RegistadoEm, StatusEntradaSaida, Situacao) " & _
                            " VALUES (" & EmpregadoActual & ", '" & Format(dtData, "yyyy-MM-dd") & "', '" & Format(dtDataNova, "yyyy-MM-dd HH:mm:ss") & "', '" & Format(dtDataNova, "yyyy-MM-dd HH:mm:ss") & "', -3, 0, " & lngUtilizadorActual & ", '" & Format(Now, "yyyy-MM-dd HH:mm") & "', 0, 0)"
                        lngRegAfectados = FastExecNonQuery(Sql)
                    End If
                    ' The 00:00:03 clocking is booked to D+1 and opens the new day. It is added
                    ' only when the 00:00:02 clocking was just inserted or reactivated.
                    Sql = "INSERT INTO Ponto (NumeroEmpregado, Data, DataHora, DataHoraHorario, Manual, Funcao, RegistadoPor, RegistadoEm, StatusEntradaSaida, Situacao) " & _
                  " VALUES (" & EmpregadoActual & ", '" & Format(dtDataHoraNova, "yyyy-MM-dd") & "', '" & Format(dtDataHoraNova, "yyyy-MM-dd HH:mm:ss") & "', '" & Format(dtDataHoraNova, "yyyy-MM-dd HH:mm:ss") & "', -3, 0, " & lngUtilizadorActual & ", '" & Format(Now, "yyyy-MM-dd HH:mm") & "', 0, 0)"
                    lngRegAfectados = FastExecNonQuery(Sql)
                End If
                ' The original clocking moves to the new day. It is matched by employee and
                ' exact DataHora, so every clocking with that timestamp moves. The 00:00:02
                ' clocking itself stays on day D.
                If dtDataHora <> dtDataNova Then
                    Sql = "Update Ponto Set Ponto.Data='" & Format(dtDataHoraNova, "yyyy-MM-dd") & "' Where NumeroEmpregado=" & EmpregadoActual & " And DataHora='" & Format(dtDataHora, "yyyy-MM-dd HH:mm:ss") & "'"
                    lngRegAfectados = FastExecNonQuery(Sql)
                End If
            ElseIf rsExtras.Rows(i)("Data") = DateAdd(DateInterval.Day, 1, CDate(Format(rsExtras.Rows(i)("DataHora"), "yyyy-MM-dd"))) And EmpregadoActual = rsExtras.Rows(i)("NumeroEmpregado") Then
            End If
        Next i

Prossecionar:
        rsExtras.Clear()

        IrAExtras = True
        GoTo Sair

TrataErros:
        ' When MsgOk is 0, the error is appended to ErrosWS.txt in DirectoriaAplicacao; otherwise
        ' it is shown in a message box.
        If MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " InterromperPeriodoTrabalho() " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        IrAExtras = False
Sair:
        InterromperPeriodoTrabalho = IrAExtras
    End Function
    ''' <summary>
    ''' Inserir penalizações para falhas de marcação
    ''' </summary>
    Public Function InserirPenalizacaoFalhaPonto(ByVal lngNumeroEmpregadoIni As Long, ByVal lngNumeroEmpregadoFim As Long, ByVal dtDataInicio As Date, _
                                                 ByVal dtDataFim As Date, ByVal lngRegistadoPor As Long) As String
        Dim intAno As Integer, intMes As Integer
        Dim intSinal As Integer = 1
        Dim strCodigoExtra As String
        Dim i As Integer
        Dim dtHoras As Date
        Dim rsEmpregado As DataTable = New DataTable
        Dim sql As String, CodFalta As Integer, intTipoHora As Integer
        Dim lngNumeroEmpregado As Long, lngReg As Long
        Dim dtDataHorario As String, dtDataInicioHora As String, dtDataFimHora As String
        Dim strData As String, TempoPenalizacao As String = "", HorasTipoHora As String
        On Error GoTo ErrorHandler

        InserirPenalizacaoFalhaPonto = ""

        ' An empty lookup gives Val("") = 0, so CodFalta 0 means no absence of type 17 is set up.
        CodFalta = CInt(Val(FastExecScalar("Select Faltas.CodigoFalta From Faltas Where Faltas.TipoFalta=17") & ""))
        If CodFalta > 0 Then 'Tem parametrizada uma falta para falhas de marcação
            'Neste caso irá ser preciso verificar em qual das tabelas (FixaTiposFaltas, FixaTiposHora) inserir o tempo de penalização
            sql = "Select FixaTiposFaltas.LimiteSuperiorTempoFalta From FixaTiposFaltas Where FixaTiposFaltas.TipoFalta=17"
            ' The penalty length is read from here only when a type 17 absence exists; otherwise
            ' the tipo hora 12 duration read next is used.
            TempoPenalizacao = FastExecScalar(sql) & ""
        End If
        sql = "Select FixaTiposHora.Horas From FixaTiposHora Where FixaTiposHora.TipoHora=12"
        HorasTipoHora = FastExecScalar(sql) & ""

        ' The source must match the setup: tipo hora 12 when there is no absence code, and the
        ' absence's time limit when there is one.
        If (HorasTipoHora <> "" And CodFalta = 0) Or (TempoPenalizacao <> "" And CodFalta > 0) Then

            If HorasTipoHora <> "" And CodFalta = 0 Then
                ' CDate followed by an HH:mm:ss format keeps only the time of day. Placing it on
                ' 1899-12-30, the zero day of OLE Automation dates, turns it into a pure duration.
                HorasTipoHora = "1899-12-30 " & Format(CDate(HorasTipoHora), "HH:mm:ss")
                dtHoras = CDate(HorasTipoHora)
            Else
                TempoPenalizacao = "1899-12-30 " & Format(CDate(TempoPenalizacao), "HH:mm:ss")
                dtHoras = CDate(TempoPenalizacao)
            End If

            strCodigoExtra = FastExecScalar("Select Top 1 EspecialidadesEscaloes.CodigoBancoHoras From EspecialidadesEscaloes WHERE Not EspecialidadesEscaloes.CodigoBancoHoras Is Null And EspecialidadesEscaloes.Compensacao=(Select JustificacaoExtras.JustificacaoExtra From JustificacaoExtras Where JustificacaoExtras.Valor = 0 And JustificacaoExtras.Filtro=-1)") & ""
            ' The literal text Null is placed unquoted into the INSERT, so CodigoExtra is stored
            ' as a database null.
            If strCodigoExtra = "" Then strCodigoExtra = "Null"

            ' TipoHora 1 records the penalty as an absence with CodFalta; TipoHora 12 records it
            ' with no absence code.
            intTipoHora = IIf(CodFalta > 0, 1, 12)

            'Eliminar registos anteriores
            sql = "Delete From HorasEmpregado Where HorasEmpregado.TipoHora=" & intTipoHora
            ' Only rows of the same type, absence code, date range, employee range and registering
            ' user are removed, so rows written by other users remain.
            sql = sql & " And HorasEmpregado.CodigoFalta" & IIf(intTipoHora = 1 And CodFalta > 0, " = " & CodFalta, " Is Null")
            sql = sql & " And HorasEmpregado.Data>='" & Format(dtDataInicio, "yyyy-MM-dd") & "'"
            sql = sql & " And HorasEmpregado.Data<='" & Format(dtDataFim, "yyyy-MM-dd") & "'"
            sql = sql & " And HorasEmpregado.NumeroEmpregado>=" & lngNumeroEmpregadoIni & " And HorasEmpregado.NumeroEmpregado<=" & lngNumeroEmpregadoFim
            sql = sql & " And HorasEmpregado.RegistadoPor=" & lngRegistadoPor
            lngReg = FastExecNonQuery(sql)

            sql = "Select Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHoraHorario"
            ' Only active clockings whose Manual value is -1, -2, -5 or -6 are penalised.
            sql = sql & " From Ponto Where Ponto.Anulado=0 And Ponto.Manual In (-1, -2, -5, -6)"
            sql = sql & " And Ponto.NumeroEmpregado>=" & lngNumeroEmpregadoIni & " And Ponto.NumeroEmpregado<=" & lngNumeroEmpregadoFim
            sql = sql & " And Ponto.Data>='" & Format(dtDataInicio, "yyyy-MM-dd") & "'"
            sql = sql & " And Ponto.Data<='" & Format(dtDataFim, "yyyy-MM-dd") & "'"
            rsEmpregado = FastExecReader(sql)
            For i = 0 To rsEmpregado.Rows.Count - 1
                lngNumeroEmpregado = rsEmpregado.Rows(i)("NumeroEmpregado")
                strData = FormataStrData(rsEmpregado.Rows(i)("Data"), "'")
                dtDataInicioHora = FormataStrData(rsEmpregado.Rows(i)("DataHoraHorario"), "'")
                dtDataHorario = FormataStrData(rsEmpregado.Rows(i)("DataHoraHorario"), "'")
                ' DataFim is DataHoraHorario plus the duration in dtHoras, e.g. 00:15:00 turns
                ' 08:00 into 08:15.
                dtDataFimHora = FormataStrData(DateAdd(DateInterval.Second, Hour(dtHoras) * 3600 + Minute(dtHoras) * 60 + Second(dtHoras), CDate(rsEmpregado.Rows(i)("DataHoraHorario"))), "'")
                ' Ano and Mes come from the clocking's Data, not DataHoraHorario, so a clocking
                ' after midnight counts in the month of its work day.
                intAno = Year(CDate(rsEmpregado.Rows(i)("Data")))
                intMes = Month(CDate(rsEmpregado.Rows(i)("Data")))

                sql = "INSERT INTO HorasEmpregado (NumeroEmpregado, TipoHora, Data, DataInicio, DataFim, Horas, " & _
                        "CodigoFalta, Ano, Mes, Sinal, CodigoExtra, RegistadoPor, RegistadoEm) "
                sql = sql & " VALUES (" & lngNumeroEmpregado & ", " & intTipoHora & ", " & strData & ", " & dtDataHorario & ", "
                sql = sql & dtDataFimHora
                ' Horas stores the normalized 1899-12-30 text of whichever duration was chosen,
                ' matching intTipoHora.
                sql = sql & ", '" & IIf(intTipoHora = 1, TempoPenalizacao, HorasTipoHora) & "'"
                sql = sql & ", " & IIf(intTipoHora = 1 And CodFalta > 0, CodFalta, "Null") & ", "
                sql = sql & intAno & ", " & intMes & ", " & intSinal & ", " & _
                        strCodigoExtra & ", " & lngRegistadoPor & ", '" & DataInglesaString(Now) & "')"

                ' The insert is skipped when a row of this type already exists for the employee
                ' and scheduled time. This stops two clockings at one scheduled time from adding
                ' two penalties, and it avoids duplicating rows that another user registered and
                ' the delete above left in place.
                If (FastExecScalar("Select HorasEmpregado.NumeroEmpregado From HorasEmpregado Where TipoHora=" & intTipoHora & " And NumeroEmpregado=" & lngNumeroEmpregado & " And DataInicio=" & dtDataHorario) & "" = "") Then lngReg = FastExecNonQuery(sql)
            Next i
            rsEmpregado.Clear()
        Else
            ' The message is returned only when an absence is set up but has no penalty time; a
            ' missing tipo hora 12 duration with no absence returns an empty string.
            If CodFalta > 0 Then InserirPenalizacaoFalhaPonto = "É necessário definir tempo de penalização em: Opção Faltas, Configurar tabelas auxiliares, Tipos Faltas - Parâmetros."
        End If
        Exit Function

ErrorHandler:
        ' An error returns the same empty string as a normal run, and no error is logged.
        InserirPenalizacaoFalhaPonto = ""
    End Function
#End Region
End Module
