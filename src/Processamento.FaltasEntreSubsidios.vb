' Time-and-attendance post-processing over the HorasEmpregado table. Two functions test whether an
' employee has an absence row (TipoHora 1) in a time window, two subs shift an entry or exit punch
' and its hour total by rounding rules, and three subs rewrite CodigoExtra or CodigoSubsidio on
' HorasEmpregado rows for an employee-number and date range. Every routine picks its SQL date
' delimiter from BaseSqlCronos the same way and builds its SQL by string concatenation before
' passing it to LigacaoFastOLEDB. Every routine traps errors with On Error, logging or showing
' them depending on Principal.MsgOk, and then exits without rethrowing.
Imports System.Data.OleDb
Imports WelnoLia.ModProcessamento.Funcoes
Imports WelnoLia.LordaVex
Imports ligacao = WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB
Partial Module Processamento


    ''' <summary>
    ''' Returns True when at least one absence row, whose Faltas code has ServicoExterno set, lies
    ''' wholly inside the window: DataInicio at or after DataHoraIni and DataFim at or before
    ''' DataHoraFim. A row that only overlaps the window does not count. If the query or the Horas
    ''' conversion fails, the function returns False, because the result is set to True only after
    ''' both succeed.
    ''' </summary>
    Public Function TemFaltaServicoEntre(ByVal lngNumeroEmpregado As Long, ByVal DataHoraIni As Date, ByVal DataHoraFim As Date, ByVal HorasFaltaServico As Date) As Boolean
        Dim Rst As New DataTable
        Dim rst1 As New DataTable
        On Error GoTo TrataErro
        Dim strSql As String
        Dim StrAux As String
        Dim STRDELIM As String

        ' A non-empty BaseSqlCronos selects single-quoted date literals; otherwise dates are
        ' wrapped in #, the Access form. Both forms carry the same yyyy-MM-dd HH:mm:ss text.
        If BaseSqlCronos <> "" Then
            STRDELIM = "'"
        Else
            STRDELIM = "#"
        End If

        TemFaltaServicoEntre = False
        StrAux = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.DataInicio, HorasEmpregado.Horas " _
                 & "FROM Faltas INNER JOIN HorasEmpregado ON Faltas.CodigoFalta = HorasEmpregado.CodigoFalta " _
                 & "WHERE HorasEmpregado.TipoHora=1 AND Faltas.ServicoExterno <> 0 " _
                 & "And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado _
                 & " And HorasEmpregado.DataInicio >= " & STRDELIM & Format(DataHoraIni, "yyyy-MM-dd HH:mm:ss") & STRDELIM _
                 & " And HorasEmpregado.DataFim <= " & STRDELIM & Format(DataHoraFim, "yyyy-MM-dd HH:mm:ss") & STRDELIM
        strSql = StrAux
        Rst = ligacao.FastExecReader(strSql)

        ' A non-zero row count converts to True. Only the first row's Horas is read, and the query
        ' has no ORDER BY, so with several matches the row picked depends on the database.
        If Rst.Rows.Count Then
            HorasFaltaServico = CDate(Rst.Rows(0)("Horas"))
            TemFaltaServicoEntre = True
        End If
        Rst.Clear()
        Exit Function
TrataErro:
        If Principal.MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " TemFaltaServicoEntre() " & Err.Description)
        Else
            MsgBox("Erro imprevisto: " & Err.Description, vbCritical, "Erro")
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Matches any absence row (TipoHora 1, any code) of the employee against the window and
    ''' decides the result from the first returned row only.
    ''' </summary>
    Public Function TemFaltaEntre(ByVal lngNumeroEmpregado As Long, ByVal DataHoraIni As Date, ByVal DataHoraFim As Date, ByVal HorasFalta As Date) As Boolean
        Dim Rst As New DataTable
        Dim Hora As Date
        Dim Rst1 As New DataTable
        On Error GoTo TrataErro
        Dim strSql As String
        Dim StrAux As String
        Dim STRDELIM As String

        If BaseSqlCronos <> "" Then
            STRDELIM = "'"
        Else
            STRDELIM = "#"
        End If

        TemFaltaEntre = False
        ' The three OR branches match a row lying inside the window, a row covering the whole
        ' window, or a row whose DataInicio and DataFim equal the window's dates at midnight,
        ' because the last pair is formatted without a time. A row that only partly overlaps the
        ' window matches none of them.
        StrAux = "SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.DataInicio, HorasEmpregado.DataFim, HorasEmpregado.Horas, HorasEmpregado.Horario " _
                 & "FROM HorasEmpregado " _
                 & "WHERE HorasEmpregado.TipoHora=1 " _
                 & " And HorasEmpregado.NumeroEmpregado = " & lngNumeroEmpregado _
                 & " And  ( (HorasEmpregado.DataInicio >= " & STRDELIM & Format(DataHoraIni, "yyyy-MM-dd HH:mm:ss") & STRDELIM _
                 & " And HorasEmpregado.DataFim <= " & STRDELIM & Format(DataHoraFim, "yyyy-MM-dd HH:mm:ss") & STRDELIM & ")" _
                 & " Or (HorasEmpregado.DataInicio <= " & STRDELIM & Format(DataHoraIni, "yyyy-MM-dd HH:mm:ss") & STRDELIM _
                 & " And HorasEmpregado.DataFim >= " & STRDELIM & Format(DataHoraFim, "yyyy-MM-dd HH:mm:ss") & STRDELIM & ")" _
                 & "  Or (HorasEmpregado.DataInicio = " & STRDELIM & Format(DataHoraIni, "yyyy-MM-dd") & STRDELIM _
                 & " And HorasEmpregado.DataFim = " & STRDELIM & Format(DataHoraFim, "yyyy-MM-dd") & STRDELIM & ") )"
        strSql = StrAux
        Rst = ligacao.FastExecReader(strSql)

        If Rst.Rows.Count > 0 Then
            Hora = CDate(Format(Rst.Rows(0)("Horas"), "HH:mm"))
            ' For a zero-length window any match counts. Otherwise the match counts only when the
            ' row has no Horario, its start and end share the same hour-of-day, and its Horas cut
            ' to minutes is at least HorasFalta. For example, HorasFalta 00:30 against Horas 01:00
            ' gives True, and against Horas 00:20 it stays False.
            If DataHoraIni = DataHoraFim Then
                HorasFalta = CDate(Rst.Rows(0)("Horas"))
                TemFaltaEntre = True
            Else
                If IsDBNull(Rst.Rows(0)("Horario")) And Hour(CDate(Rst.Rows(0)("DataInicio"))) = Hour(CDate(Rst.Rows(0)("Datafim"))) _
                And HorasFalta <= CDate(Format(Rst.Rows(0)("Horas"), "HH:mm")) Then
                    TemFaltaEntre = True
                End If
            End If
        End If
        Rst.Clear()
        Exit Function
TrataErro:
        If Principal.MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " TemFaltaEntre() " & Err.Description)
        Else
            MsgBox("Erro imprevisto: " & Err.Description, vbCritical, "Erro")
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Moves an entry punch to a boundary derived from the rounding interval and shifts the hour
    ''' total dtHoras by the same gap, both through ByRef. CondicaoArredondamento 0 rounds
    ''' unconditionally. A value of 1 rounds only when the gap is below dtArredondarExtrasDepoisDe
    ''' and the punch is before the boundary. Any other value leaves both arguments untouched, as
    ''' does switching rounding off.
    ''' </summary>
    Public Sub ArredondaHoraEntrada(ByRef dtDatahora As Date, ByRef dtHoras As Date, ByVal dtArredondarExtrasPara As Date, ByVal dtArredondarExtrasDepoisDe As Date, _
                               ByVal blnArredondarEntradaSaida As Boolean, ByVal CondicaoArredondamento As Integer)
        'Atencao: dtdatahora passa por referencia, ou seja, ao alterar alguma variavel, 
        'ela ja fica alterada no programa principal, independentemente de estar definido como parametro de entrada
        On Error GoTo TrataErro
        Dim blnArred As Boolean, HoraDinamica As Date, Maximo As Date
        Dim DataAux As Date
        If blnArredondarEntradaSaida = False Then Exit Sub

        ' Maximo starts from the punch's date combined with the whole hour after the punch's hour,
        ' so a 10:23 punch starts from 11:00 before the interval-based correction that follows.
        Maximo = SomaHoras(CDate(Format(dtDatahora, "yyyy-MM-dd")), TimeSerial(Hour(dtDatahora) + 1, 0, 0), 1)
        'alteracao de 15-01-2009 para acertar calculo para sair sempre um intervalo a seguir à hora de marcação, 
        'ou seja 1.ª entrada=10:23 em vez de 10:20 ou 11:23 em vez de 11:20
        Maximo = CDate(Format(SomaHoras(Maximo, Arredonda(TimeSerial(0, 60 - Minute(dtDatahora), 0), dtArredondarExtrasPara, dtArredondarExtrasDepoisDe), -1), "yyyy-MM-dd HH:mm"))

        'se a marcação não é mais que o um intervalo a seguir a hora inteira da entrada
        blnArred = CondicaoArredondamento = 0
        ' HoraDinamica is the gap between punch and Maximo kept to hours and minutes, so seconds
        ' are dropped before it is compared with dtArredondarExtrasDepoisDe.
        HoraDinamica = CDate(Format(SomaHoras(dtDatahora, Maximo, -1), "HH:mm"))
        If CondicaoArredondamento = 1 And HoraDinamica < dtArredondarExtrasDepoisDe And dtDatahora < Maximo Then blnArred = True
        ' The two branches call SomaHoras on dtHoras with sign 1 when the punch is after Maximo
        ' and -1 when it is before, using the same gap, then set the punch to Maximo. A punch
        ' equal to Maximo changes nothing. Under rule 1 only the second branch can run, since that
        ' rule requires the punch to be before Maximo.
        If dtDatahora > Maximo And blnArred Then
            'arredondar para minuto SEGUINTE à hora anterior a entrada ***** hora do intervalo a seguir sempre
            dtHoras = SomaHoras(dtHoras, CDate(Format(SomaHoras(dtDatahora, Maximo, -1), "HH:mm")), 1)
            dtDatahora = Maximo
        ElseIf dtDatahora < Maximo And blnArred Then
            'arredondar para minuto SEGUINTE à hora anterior a entrada ***** hora do intervalo a seguir sempre
            dtHoras = SomaHoras(dtHoras, CDate(Format(SomaHoras(Maximo, dtDatahora, -1), "HH:mm")), -1)
            dtDatahora = Maximo
        End If

        Exit Sub
TrataErro:
        If Principal.MsgOk = 0 Then
            ' This log line records only the time and routine name, not Err.Description.
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " ArredondaHoraEntrada(). ")
        Else
            MsgBox(Err.Description)
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' Moves an exit punch to Minimo, the value Arredonda returns for the punch, and applies the
    ''' same shift to dtHoras, both through ByRef. CondicaoArredondamento 0 rounds unconditionally.
    ''' A value of 2 rounds only when the gap between punch and Minimo is below
    ''' dtArredondarExtrasDepoisDe and the punch is after Minimo. Any other value changes nothing.
    ''' </summary>
    Public Sub ArredondaHoraSaida(ByRef dtDatahora As Date, ByRef dtHoras As Date, ByVal dtArredondarExtrasPara As Date, ByVal dtArredondarExtrasDepoisDe As Date, _
                               ByVal blnArredondarEntradaSaida As Boolean, ByVal CondicaoArredondamento As Integer)
        'Atencao: dtdatahora passa por referencia, ou seja, ao alterar alguma variavel, 
        'ela ja fica alterada no programa principal, independentemente de estar definido como parametrosm de entrada
        On Error GoTo TrataErro
        Dim blnArred As Boolean, HoraDinamica As Date, Horas As Date, Minimo As Date
        If blnArredondarEntradaSaida = False Then Exit Sub

        Minimo = Arredonda(dtDatahora, dtArredondarExtrasPara, dtArredondarExtrasDepoisDe)
        'OU SE A MARCAÇÃO É MAIS QUE um intervalo A SEGUIR à hora inteira
        blnArred = CondicaoArredondamento = 0
        HoraDinamica = CDate(Format(SomaHoras(Minimo, dtDatahora, -1), "HH:mm"))
        If CondicaoArredondamento = 2 And HoraDinamica < dtArredondarExtrasDepoisDe And dtDatahora > Minimo Then blnArred = True
        'se a marcação não é mais que um intervalo para baixo ARREDONDADO
        If CDate(Format(dtDatahora, "HH:mm")) > Minimo And blnArred Then
            Horas = DateTimeDif(Minimo, CDate(Format(dtDatahora, "HH:mm")))
            dtDatahora = DateTimeDif(Horas, dtDatahora)
            dtHoras = DateTimeDif(Horas, dtHoras)
        End If
        Exit Sub
TrataErro:
        If Principal.MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " ArredondaHoraSaida(). ")
        Else
            MsgBox(Err.Description)
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' For each escalão with both an AjudasCusto code and a day count, recodes the matching
    ''' unjustified extra-hour rows (TipoHora 2 or 3) in the employee range whose CodigoExtra is
    ''' that escalão to the AjudasCusto code, limited to the last AjudasCustoDias days of the
    ''' period.
    ''' </summary>
    Public Sub ConverterExtrasAjudasCusto(ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, ByVal dtDataIni As Date, ByVal dtDataFim As Date)
        Dim dtDataAux As Date
        Dim Rst As New DataTable
        Dim Rst1 As New DataTable
        On Error GoTo TrataErro

        Dim i As Integer
        Dim strSql As String
        Dim StrAux As String
        Dim STRDELIM As String

        If BaseSqlCronos <> "" Then
            STRDELIM = "'"
        Else
            STRDELIM = "#"
        End If

        StrAux = "SELECT EspecialidadesEscaloes.Escalao, EspecialidadesEscaloes.AjudasCusto, EspecialidadesEscaloes.AjudasCustoDias " _
                 & "FROM EspecialidadesEscaloes " _
                 & "WHERE EspecialidadesEscaloes.AjudasCusto > 0 and EspecialidadesEscaloes.AjudasCustoDias > 0 " _
                 & " ORDER BY EspecialidadesEscaloes.Escalao"

        Rst = ligacao.FastExecReader(StrAux)
        ' Each pass rewrites CodigoExtra, so a row converted by one escalão can match a later
        ' escalão whose Escalao equals that AjudasCusto. The ORDER BY Escalao fixes the order in
        ' which such chains are applied.
        For i = 0 To Rst.Rows.Count - 1
            ' The window is the last AjudasCustoDias days up to dtDataFim, and it never starts
            ' before dtDataIni. For example, AjudasCustoDias = 3 gives dtDataFim - 2 days.
            dtDataAux = DateAdd(DateInterval.Day, -Rst.Rows(i)("AjudasCustoDias") + 1, dtDataFim)
            ' Clamp example: with dtDataIni on day 10, dtDataFim on day 12 and AjudasCustoDias 5,
            ' the raw start is day 8 and is raised to day 10, so only the period's three days are
            ' converted.
            If dtDataAux < dtDataIni Then dtDataAux = dtDataIni
            strSql = "Update HorasEmpregado Set CodigoExtra=" & Rst.Rows(i)("AjudasCusto") _
                     & " WHERE HorasEmpregado.JustificacaoExtra Is Null And HorasEmpregado.TipoHora In (2,3)" _
                     & " AND HorasEmpregado.NumeroEmpregado >= " & EmpregadoIni _
                     & " AND HorasEmpregado.NumeroEmpregado <= " & EmpregadoFim _
                     & " AND HorasEmpregado.CodigoExtra = " & Rst.Rows(i)("Escalao") _
                     & " AND HorasEmpregado.Data >= " & STRDELIM & Format(dtDataAux, "yyyy-MM-dd") & STRDELIM _
                     & " AND HorasEmpregado.Data <= " & STRDELIM & Format(dtDataFim, "yyyy-MM-dd") & STRDELIM
            ' The UPDATE runs through FastExecReader, and the table returned into Rst1 is never
            ' read. An error in any iteration jumps to the handler, so the remaining escalões are
            ' not processed.
            Rst1 = ligacao.FastExecReader(strSql)
        Next
        Rst.Clear()
        Exit Sub
TrataErro:
        If Principal.MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " ConverterExtrasAjudasCusto(). ")
        Else
            MsgBox(Err.Description)
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' For each escalão linked to an active FixaSubsidios type, stamps its SubAlimentacao code as
    ''' CodigoSubsidio on unjustified extra-hour rows of that escalão in the employee and date range
    ''' whose Horas, as a time of day, reaches the type's MinimoHoras.
    ''' </summary>
    Public Sub SubsidioAlimentacaoSuplementar(ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, ByVal dtDataIni As Date, ByVal dtDataFim As Date)
        Dim Rst As New DataTable
        Dim Rst1 As New DataTable
        On Error GoTo TrataErro

        Dim strSql As String
        Dim StrAux As String
        Dim RESULT As Long
        Dim i As Integer
        Dim STRDELIM As String

        If BaseSqlCronos <> "" Then
            STRDELIM = "'"
        Else
            STRDELIM = "#"
        End If

        StrAux = "SELECT EspecialidadesEscaloes.Escalao, EspecialidadesEscaloes.SubAlimentacao, FixaSubsidios.MinimoHoras " _
                 & "FROM EspecialidadesEscaloes INNER JOIN FixaSubsidios ON EspecialidadesEscaloes.SubAlimentacao = FixaSubsidios.TipoSubsidio " _
                 & "WHERE (((EspecialidadesEscaloes.SubAlimentacao) > 0)) And FixaSubsidios.Activo<>0 " _
                 & "ORDER BY EspecialidadesEscaloes.Escalao"


        strSql = StrAux
        Rst = ligacao.FastExecReader(strSql)
        For i = 0 To Rst.Rows.Count - 1
            ' The whole period from dtDataIni to dtDataFim is used here, and the threshold is
            ' compared in hours and minutes. With MinimoHoras 02:00, a row of 02:00 qualifies and
            ' one of 01:59 does not.
            StrAux = "Update HorasEmpregado Set CodigoSubsidio=" & Rst.Rows(i)("SubAlimentacao") & " FROM HorasEmpregado" _
                     & " WHERE HorasEmpregado.JustificacaoExtra Is Null And HorasEmpregado.TipoHora In (2,3)" _
                     & " AND HorasEmpregado.CodigoExtra = " & Rst.Rows(i)("Escalao") _
                     & " AND Cast(HorasEmpregado.Horas As Time) >= " & STRDELIM & Format(Rst.Rows(i)("MinimoHoras"), "HH:mm") & STRDELIM _
                     & " AND HorasEmpregado.NumeroEmpregado >= " & EmpregadoIni _
                     & " AND HorasEmpregado.NumeroEmpregado <= " & EmpregadoFim _
                     & " AND HorasEmpregado.Data >= " & STRDELIM & Format(dtDataIni, "yyyy-MM-dd") & STRDELIM _
                     & " AND HorasEmpregado.Data <= " & STRDELIM & Format(dtDataFim, "yyyy-MM-dd") & STRDELIM
            strSql = StrAux
            RESULT = ligacao.FastExecNonQuery(strSql)
        Next
        Rst.Clear()
        Exit Sub
TrataErro:
        If Principal.MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " SubsidioAlimentacaoSuplementar(). ")
        Else
            MsgBox(Err.Description)
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' Sums each employee's minutes per day over normal rows plus absence rows whose code
    ''' qualifies. When a day's total reaches the minimum for subsidy type 0, it writes the
    ''' employee's subsidy code onto that day's normal rows only.
    ''' </summary>
    Public Sub SubsidioAlimentacaoNormal(ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, ByVal dtDataIni As Date, ByVal dtDataFim As Date)
        'verificar se o dia tem o minimo de horas e se sim calcula alimentação normal
        Dim RsFaltas As New DataTable
        Dim Rst As New DataTable
        Dim dtMinimoHoras As Date
        Dim i As Integer
        Dim STRALIM_NORMAL As String
        Dim MinimoMinutos As Integer
        Dim ListaFaltas As String = ""
        Dim DiaAlim As String
        On Error GoTo TrataErro
        Dim strSql As String
        Dim StrAux As String
        Dim RESULT As Long
        Dim STRDELIM As String

        StrAux = "Select Faltas.CodigoFalta From Faltas Where Faltas.SubAlimentacao=1"
        RsFaltas = ligacao.FastExecReader(StrAux)
        For i = 0 To RsFaltas.Rows.Count - 1
            ListaFaltas &= IIf(ListaFaltas = "", "", ",") & RsFaltas.Rows(i)("CodigoFalta")
        Next
        ' With no qualifying absence codes, the filter falls back to normal hours alone, which
        ' also keeps an empty IN () list out of the SQL.
        If ListaFaltas = "" Then
            DiaAlim = " HorasEmpregado.TipoHora=0 "
        Else
            DiaAlim = "(HorasEmpregado.TipoHora=0 Or (HorasEmpregado.TipoHora=1 And CodigoFalta In (" & ListaFaltas & ")))"
        End If
        RsFaltas.Clear()


        If BaseSqlCronos <> "" Then
            STRDELIM = "'"
        Else
            STRDELIM = "#"
        End If

        ' When the read yields midnight (the same value given to LerCampoTabela as its last
        ' argument), the whole calculation is skipped. MinimoMinutos is the threshold in minutes;
        ' for example, 05:30 gives 330.
        dtMinimoHoras = CDate(LerCampoTabela("FixaSubsidios", "MinimoHoras", "Activo<>0 And TipoSubsidio=0", #12:00:00 AM#))
        MinimoMinutos = DateDiff(DateInterval.Minute, #12:00:00 AM#, CDate(Format(dtMinimoHoras, "HH:mm")))
        If dtMinimoHoras <> #12:00:00 AM# Then
            ' When Pessoal has a SubAlimentacao column, the code written comes from each
            ' employee's Pessoal row, and only employees present in Pessoal are summed. Otherwise
            ' every qualifying day is stamped with 0.
            If TemCampo("Pessoal", "SubAlimentacao") Then
                StrAux = "Select HorasEmpregado.NumeroEmpregado, Data, Sum(HorasEmpregado.Minutos) As TotMinutos, Pessoal.SubAlimentacao" _
                    & " FROM Pessoal INNER JOIN HorasEmpregado ON Pessoal.NumeroEmpregado = HorasEmpregado.NumeroEmpregado"
                StrAux &= " WHERE " & DiaAlim _
                    & " AND HorasEmpregado.NumeroEmpregado >= " & EmpregadoIni _
                    & " AND HorasEmpregado.NumeroEmpregado <= " & EmpregadoFim _
                    & " AND HorasEmpregado.Data >= " & STRDELIM & Format(dtDataIni, "yyyy-MM-dd") & STRDELIM _
                    & " AND HorasEmpregado.Data <= " & STRDELIM & Format(dtDataFim, "yyyy-MM-dd") & STRDELIM
                StrAux &= " Group By HorasEmpregado.NumeroEmpregado, Pessoal.SubAlimentacao, Data"
            Else
                StrAux = "Select HorasEmpregado.NumeroEmpregado, Data, Sum(HorasEmpregado.Minutos) As TotMinutos, 0 As SubAlimentacao" _
                    & " FROM HorasEmpregado"
                StrAux &= " WHERE " & DiaAlim _
                    & " AND HorasEmpregado.NumeroEmpregado >= " & EmpregadoIni _
                    & " AND HorasEmpregado.NumeroEmpregado <= " & EmpregadoFim _
                    & " AND HorasEmpregado.Data >= " & STRDELIM & Format(dtDataIni, "yyyy-MM-dd") & STRDELIM _
                    & " AND HorasEmpregado.Data <= " & STRDELIM & Format(dtDataFim, "yyyy-MM-dd") & STRDELIM
                StrAux &= " Group By NumeroEmpregado, Data"
            End If

            strSql = StrAux
            Rst = ligacao.FastExecReader(strSql)
            For i = 0 To Rst.Rows.Count - 1
                ' Example: 240 minutes of normal work plus 120 of a qualifying absence gives 360,
                ' which meets a 330-minute minimum. The day's TipoHora 0 rows then get the code
                ' and the absence rows are left as they are. A day made only of absence rows
                ' updates nothing.
                If Rst.Rows(i)("TotMinutos") >= MinimoMinutos Then
                    STRALIM_NORMAL = "Update HorasEmpregado Set CodigoSubsidio=" & Rst.Rows(i)("SubAlimentacao") _
                        & " WHERE HorasEmpregado.TipoHora = 0" _
                        & " AND NumeroEmpregado=" & Rst.Rows(i)("NumeroEmpregado") & " AND HorasEmpregado.Data = " & STRDELIM & Format(Rst.Rows(i)("Data"), "yyyy-MM-dd") & STRDELIM
                    RESULT = ligacao.FastExecNonQuery(STRALIM_NORMAL)
                End If
            Next
            Rst.Clear()
        End If
        Exit Sub
TrataErro:
        If Principal.MsgOk = 0 Then
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " SubsidioAlimentacaoNormal(). ")
        Else
            MsgBox(Err.Description)
        End If
        Exit Sub
    End Sub

End Module
