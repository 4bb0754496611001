' Shared helpers that run SQL through DAL.OLEDB.LigacaoFastOLEDB, call a SOAP web service, decode
' a device user record and open an Access report. Work schedules, holidays, events, manual punches
' and logon rows are read from or written to tables such as HorarioEmpregado, FeriadosNacionais,
' sisEventos and sisUtilizadoresLogon. Module-level globals are shared throughout: BaseSqlCronos
' picks the date delimiter, MsgOk decides whether errors show a message box, and intTotFeriados
' with Feriados and FeriadosDescricao form a holiday cache. LerFeriados fills that cache, and
' DiaFeriado then answers from it through IsFeriado instead of querying the database on each call.
' verHorarioEmpregadoData finishes by calling VerificarHorarioDiaTrabalho.
Option Strict Off
Option Explicit On
Imports WelnoLia.LordaVex

Module Funcoes

    ''' <summary>
    ''' Returns True when Tabela has a column whose name equals Campo exactly. It reads the table's
    ''' column list rather than any data. A missing table or any other error takes the handler and
    ''' returns False.
    ''' </summary>
    Function TemCampo(ByVal Tabela As String, ByVal Campo As String) As Boolean

        Dim Tab As New DataTable
        Dim i As Integer
        Dim Tem As Boolean = False

        On Error GoTo ErrHandler

        ' Only the column names are used, so Top 1 keeps the read to at most one row.
        Tab = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT Top 1 * FROM " & Tabela)

        For i = 0 To Tab.Columns.Count - 1
            If Tab.Columns(i).ColumnName = Campo Then
                Tem = True
                Tab.Clear()
                Return Tem
            End If
        Next

        Tab.Clear()

        Return Tem

ErrHandler:
        Return Tem

    End Function

    ''' <summary>
    ''' Stores a failed import or export line in ErrosImportacaoExportacao with a timestamp and a
    ''' message. The same line text is never stored twice, and errors are swallowed so logging
    ''' cannot interrupt the caller.
    ''' </summary>
    Public Sub RegistaErro(ByVal lngTotalProcessados As Long, ByVal strMsg As String, ByVal strLinha As String)

        ' Rows 0 to 3 are used. Column 0 holds the field name and column 1 holds the value,
        ' already written as an SQL literal with its quotes.
        Dim vCampos(4, 4) As String

        On Error GoTo ErrHandler

        ' The stored line must come back equal to strLinha before the call is skipped as a
        ' duplicate. A Like match alone is not enough.
        If FuncoesWeb.LerCampoTabela("ErrosImportacaoExportacao", "Linha", "Linha Like '" & Replace(strLinha, "'", "''") & "'", "") = strLinha Then Exit Sub

        ' A zero count means the caller has no number to give, so the next free NumeroRegisto in
        ' the table is used instead.
        If lngTotalProcessados = 0 Then lngTotalProcessados = FuncoesWeb.ProximoNumero("NumeroRegisto", "ErrosImportacaoExportacao", 1, "", 0, 1)

        vCampos(0, 0) = "NumeroRegisto"
        vCampos(0, 1) = lngTotalProcessados
        vCampos(1, 0) = "DataHora"
        vCampos(1, 1) = "'" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'"
        vCampos(2, 0) = "Msg"
        ' Quotes are removed from the message, but the line at 52 has its quotes doubled so the
        ' stored text stays identical to strLinha, which the duplicate check at 41 relies on.
        vCampos(2, 1) = "'" & Replace(strMsg, "'", "") & "'"
        vCampos(3, 0) = "Linha"
        vCampos(3, 1) = "'" & Replace(strLinha, "'", "''") & "'"
        FuncoesWeb.InserirNovoRegisto("ErrosImportacaoExportacao", vCampos, True, False)

        Exit Sub

ErrHandler:

    End Sub

    ''' <summary>
    ''' Returns everything before the last backslash. For "C:\Dados\a.txt" the loop ends with
    ''' antes=9, so Mid takes 8 characters and gives "C:\Dados". Text with no backslash gives "".
    ''' </summary>
    Function verPath(ByVal texto As String) As String
        'devolve o path inserido no parametro texto
        Dim apos As Integer
        Dim antes As Integer

        On Error Resume Next

        apos = 1
        While apos <> 0
            antes = apos
            ' The search starts at apos+1, so each pass finds the next backslash. When none is
            ' left InStr gives 0, and antes still holds the last position found.
            apos = InStr(apos + 1, texto, "\")
        End While

        verPath = Mid(texto, 1, antes - 1)
    End Function

    ''' <summary>
    ''' Decodes a fixed-layout user record. Byte 0 is the PIN, byte 1 the privilege, bytes 3 to 10
    ''' the password and bytes 11 to 34 the name. Each byte becomes one character through Chr, so
    ''' padding bytes stay in the strings. The buffer needs at least 35 bytes, and with no error
    ''' handler a shorter one raises to the caller.
    ''' </summary>
    Public Sub GetSSRUserInfoFromDat(ByVal DataBuf() As Byte, ByRef PIN As Integer, ByRef Privilege As Integer, ByRef Password As String, ByRef Name As String, ByRef Card As Integer, ByRef Group As Integer, ByRef TimeZone As String, ByRef PIN2 As String)
        Dim uData As Integer
        Dim Count As Integer
        Dim Befor(&H7) As Byte
        Dim EnrollNumber(&H17) As Byte
        Dim Password1(&H7) As Byte
        Dim Name1(&H17) As Byte

        PIN = DataBuf(0)
        Privilege = DataBuf(1)

        For uData = 0 To 7
            ' The characters are appended to the ByRef strings, so the caller must pass them in
            ' empty or the old text stays in front.
            Password = Password & Chr(DataBuf(uData + 3))

        Next uData

        For uData = 0 To 23
            Name = Name & Chr(DataBuf(uData + 11))

        Next


    End Sub


    ''' <summary>
    ''' Sends a table write to the remote GravarDadosTabela SOAP method through a late-bound
    ''' SoapClient30 COM object. Returns the service's string reply, or the error description when
    ''' anything fails.
    ''' </summary>
    Public Function GravarDadosTabelaWeb(ByVal strTabela As String, ByVal strCampos As String, ByVal strDados As String, ByVal CronosWeb As String) As String

        Dim i As Integer
        Dim o_SOAP As Object
        Dim Conectou As Boolean
        Dim strServer2 As String

        On Error GoTo ErrHandler

        GravarDadosTabelaWeb = ""

        ' The WSDL path is appended directly, so CronosWeb is expected without a trailing slash.
        strServer2 = CronosWeb & "/cronosservice.asmx?wsdl"

        ' Setup errors go to Err_Renamed and call errors go to ErrHandler, so only a failure while
        ' building the client can raise the message box.
        On Error GoTo Err_Renamed
        o_SOAP = CreateObject("MSSOAP.SoapClient30")

        o_SOAP.ClientProperty("ServerHTTPRequest") = True

        o_SOAP.mssoapinit(strServer2)

        o_SOAP.ConnectorProperty("EnableAutoProxy") = True

        Conectou = True

        On Error GoTo ErrHandler

        GravarDadosTabelaWeb = o_SOAP.GravarDadosTabela(strTabela, strCampos, strDados)
        Exit Function

ErrHandler:

        GravarDadosTabelaWeb = Err.Description
        ' Resume Next continues after the failing line. After a failed call at 128 that line is
        ' Exit Function, so the description becomes the result.
        Resume Next

Err_Renamed:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (LerRelogioZK) Linha: " & i & " CronosWeb: " & CronosWeb & " " & Err.Description & " Inatalar: soapsdk.exe", MsgBoxStyle.Critical, "Erro")
        End If

        Conectou = False
        ' Setup continues with the next step. When the client was never created, the call at 128
        ' then fails and ErrHandler returns the error text.
        Resume Next


    End Function

    ''' <summary>
    ''' Looks up the employee number for a login name through the remote LerCamposTabela method,
    ''' then registers that employee and computer through InserirPessoalLogin. An unknown user is
    ''' written to WelnoLia_Erros.txt and gives an empty result. Errors give their description.
    ''' </summary>
    Public Function InserirPessoalLogin_(ByVal strUtilizador As String, ByVal strNomeComputador As String, ByVal CronosWeb As String) As String

        Dim i As Integer
        Dim o_SOAP As Object
        Dim Conectou As Boolean
        Dim lngUtilizador As Long
        Dim strResultado As String
        Dim strServer2 As String

        On Error GoTo ErrHandler

        InserirPessoalLogin_ = ""

        strServer2 = CronosWeb & "/cronosservice.asmx?wsdl"

        On Error GoTo Err_Renamed
        o_SOAP = CreateObject("MSSOAP.SoapClient30")

        o_SOAP.ClientProperty("ServerHTTPRequest") = True

        o_SOAP.mssoapinit(strServer2)

        o_SOAP.ConnectorProperty("EnableAutoProxy") = True

        Conectou = True

        On Error GoTo ErrHandler

        strResultado = o_SOAP.LerCamposTabela("Pessoal", "NumeroEmpregado", "IdUtilizador='" & Replace(strUtilizador, "'", "''") & "'")

        ' The reply comes back with ';' separators. For example "123;" becomes "123", which Val
        ' turns into 123.
        strResultado = strResultado.Replace(";", "")

        If Not strResultado = "" Then

            lngUtilizador = Val(strResultado)

            InserirPessoalLogin_ = o_SOAP.InserirPessoalLogin(lngUtilizador, strNomeComputador)

        Else
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Erros.txt", "WelnoLia, " & Now & " Utilizador não existente: " & strUtilizador)
        End If

        Exit Function

ErrHandler:

        InserirPessoalLogin_ = Err.Description
        Resume Next

Err_Renamed:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (LerRelogioZK) Linha: " & i & " CronosWeb: " & CronosWeb & " " & Err.Description & " Inatalar: soapsdk.exe", MsgBoxStyle.Critical, "Erro")
        End If

        Conectou = False
        Resume Next

    End Function

    ''' <summary>
    ''' Returns intHorario when HorariosPeriodos has a TipoPeriodo=1 row for it on the given
    ''' weekday, otherwise 0. There is no error handler, so database errors reach the caller.
    ''' </summary>
    Function VerificarHorarioDiaTrabalho(ByVal intHorario As Integer, ByVal dtData As Date, ByRef intDiaSemana As Integer) As Integer

        '' Vê se o horário que está no segundo parâmetro tem Horário para o dia de semana Indicado
        '' Devolve o valor do horário caso Afirmativo ou Zero Caso Negativo

        Dim RsHor As DataTable
        Dim intRet As Integer = 0

        RsHor = New DataTable

        RsHor = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Select Horario From HorariosPeriodos Where TipoPeriodo=1 And HorariosPeriodos.DiaDeSemana = " & intDiaSemana & " AND HorariosPeriodos.Horario = " & intHorario)

        If RsHor.Rows.Count <> 0 Then intRet = RsHor.Rows(0).Item("Horario")
        RsHor.Clear()

        ' The value -3 asks for the weekday to be taken from dtData. The computed value (Sunday=1
        ' through Saturday=7, so a Monday gives 2) is written back to the ByRef argument before
        ' the second lookup.
        If intRet = 0 And intDiaSemana = -3 Then

            intDiaSemana = Weekday(dtData, vbSunday)

            RsHor = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Select Horario From HorariosPeriodos Where TipoPeriodo=1 And HorariosPeriodos.DiaDeSemana = " & intDiaSemana & " AND HorariosPeriodos.Horario = " & intHorario)

            If RsHor.Rows.Count <> 0 Then intRet = RsHor.Rows(0).Item("Horario")
            RsHor.Clear()

        End If

        Return intRet

    End Function

    ''' <summary>
    ''' Returns True when dtData is a holiday for strZonaTerritorial or for every zone ('*'). With
    ''' an empty cache it queries FeriadosNacionais. With a loaded cache it answers only from the
    ''' range LerFeriados loaded, so dates outside that range return False.
    ''' </summary>
    Function DiaFeriado(ByVal dtData As Date, ByVal strZonaTerritorial As String) As Boolean

        Dim strSQL As String
        Dim RsFer As New DataTable

        On Error GoTo Err_Renamed

        ' An empty zone becomes '*', so only holidays that apply to every zone match.
        If strZonaTerritorial = "" Then strZonaTerritorial = "*"

        If intTotFeriados = 0 Then

            Dim strPlica As String

            ' When BaseSqlCronos is empty, dates are written as Access/Jet literals between '#'.
            ' Otherwise they are written between quotes.
            If BaseSqlCronos <> "" Then
                strPlica = "'"
            Else
                strPlica = "#"
            End If


            strSQL = "SELECT FeriadosNacionais.Data, FeriadosNacionais.ZonaTerritorial FROM FeriadosNacionais WHERE (ZonaTerritorial='*' Or ZonaTerritorial='" & Replace(strZonaTerritorial, "'", "''") & "') And Data=" & strPlica & Format(dtData, "yyyy-MM-dd") & strPlica

            RsFer = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSQL)

            ' Any nonzero row count counts as True.
            If RsFer.Rows.Count Then
                DiaFeriado = True
            Else
                DiaFeriado = False
            End If

            RsFer.Clear()
        Else
            ' IsFeriado returns an index, and any nonzero index converts to True.
            DiaFeriado = IsFeriado(strZonaTerritorial, DatePart(DateInterval.Day, dtData), Month(dtData), Year(dtData))
        End If

ErrHandler:

        Exit Function
Err_Renamed:
        ' Any error ends the function with whatever result was set so far, which is False by
        ' default.
        Resume ErrHandler
    End Function

    ''' <summary>
    ''' Returns the 1-based cache index of the first holiday whose zone is '*' or strZonaTerritorial
    ''' and whose day, month and year all match, or 0 when there is none or on error. The same index
    ''' selects the description in FeriadosDescricao.
    ''' </summary>
    Function IsFeriado(ByVal strZonaTerritorial As String, ByVal intDia As Integer, ByVal intMes As Integer, ByVal intAno As Integer) As Integer

        Dim i As Integer

        On Error GoTo Err_Renamed
        For i = 1 To intTotFeriados
            If Feriados(i, 0) = "*" Or Feriados(i, 0) = strZonaTerritorial Then
                If DatePart(DateInterval.Day, CDate(Feriados(i, 1))) = intDia And Month(CDate(Feriados(i, 1))) = intMes And Year(CDate(Feriados(i, 1))) = intAno Then
                    IsFeriado = i
                    Exit Function
                End If
            End If
        Next
        IsFeriado = 0


ErrHandler:

        Exit Function
Err_Renamed:
        IsFeriado = 0
        Resume ErrHandler
    End Function

    ''' <summary>
    ''' Fills the holiday cache for a date range. Null zones in the table are first turned into '*'
    ''' so they match every zone. Rows are then loaded from index 1, newest first, up to 50 of them.
    ''' With 60 holidays in range, only the 50 most recent are kept, and earlier dates then answer
    ''' False in DiaFeriado.
    ''' </summary>
    Sub LerFeriados(ByVal dtdataInicio As Date, ByVal dtDataFim As Date)
        Dim tabela As DataTable
        Dim tabela2 As DataTable

        Dim strSQL As String
        Dim i As Integer
        Dim maxFeriados As Integer

        Dim strHash As String

        ' Every failing step is skipped. If no rows load, intTotFeriados stays 0 and DiaFeriado
        ' falls back to querying the database on each call.
        On Error Resume Next

        tabela = New DataTable
        tabela2 = New DataTable

        strSQL = "Update FeriadosNacionais Set FeriadosNacionais.ZonaTerritorial = '*' Where FeriadosNacionais.ZonaTerritorial Is Null"

        tabela = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSQL)

        Dim strPlica As String

        If BaseSqlCronos <> "" Then
            strPlica = "'"
        Else
            strPlica = "#"
        End If

        strSQL = "SELECT FeriadosNacionais.ZonaTerritorial, FeriadosNacionais.Data, FeriadosNacionais.Descricao FROM FeriadosNacionais Where FeriadosNacionais.Data >= " & strPlica & Format(dtdataInicio, "yyyy-MM-dd") & strPlica & " And FeriadosNacionais.Data <= " & strPlica & Format(dtDataFim, "yyyy-MM-dd") & strPlica & " ORDER BY Data DESC"

        tabela = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSQL)

        ' Resetting the count makes entries left from an earlier load invisible to IsFeriado.
        intTotFeriados = 0

        i = 0
        Do While i < tabela.Rows.Count And intTotFeriados < 50
            intTotFeriados = intTotFeriados + 1
            Feriados(intTotFeriados, 0) = tabela.Rows(i).Item("ZonaTerritorial")
            Feriados(intTotFeriados, 1) = tabela.Rows(i).Item("Data")
            FeriadosDescricao(intTotFeriados, 0) = tabela.Rows(i).Item("ZonaTerritorial")
            FeriadosDescricao(intTotFeriados, 1) = tabela.Rows(i).Item("Descricao")
            i = i + 1
        Loop

        tabela.Clear()

    End Sub

    ''' <summary>
    ''' Returns the schedule in force for an employee on dtData, or 0. The latest HorarioEmpregado
    ''' row dated on or before dtData supplies either a Horario directly or a Turno, which is
    ''' resolved through TurnoData. The ByRef outputs carry the date of the next change, the
    ''' schedule checked against the weekday, and up to two extra schedules.
    ''' </summary>
    Public Function verHorarioEmpregadoData(ByVal lngNumeroEmpregado As Long, ByVal dtData As Date, ByRef dtProximaDataVigor As Date, ByRef intHorarioDiaTrabalho As Integer, ByRef intDiaSemana As Integer, ByVal blnVariosHorariosporDia As Boolean, ByRef intHorario2 As Integer, ByRef intHorario3 As Integer) As Integer

        Dim intRet, i As Integer
        Dim RsHExec As DataTable
        Dim strsql, strPlica As String
        Dim dtDataVigor As Date
        Dim RsTec As DataTable

        RsHExec = New DataTable
        RsTec = New DataTable

        On Error GoTo Err_Renamed

        If BaseSqlCronos <> "" Then
            strPlica = "'"
        Else
            strPlica = "#"
        End If

        intRet = 0
        ' The extra schedule outputs are cleared first so the caller never sees values left from
        ' an earlier call.
        intHorario2 = 0
        intHorario3 = 0

        '' Primeiro ver o horário de execução utilizado nessa Data

        '' Ver se existe um horário
        strsql = "SELECT Top 1 HorarioEmpregado.Data As DataVigor, HorarioEmpregado.Horario, HorarioEmpregado.Turno FROM HorarioEmpregado WHERE HorarioEmpregado.NumeroEmpregado = " & Str(lngNumeroEmpregado) & " AND HorarioEmpregado.Data <= " & strPlica & Format(dtData, "yyyy-MM-dd") & strPlica & " ORDER BY HorarioEmpregado.DataVigor DESC"

        RsHExec = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strsql)

        If RsHExec.Rows.Count <> 0 Then
            dtDataVigor = RsHExec.Rows(0).Item("DataVigor")
            ' The next-change date starts equal to the current effective date, and stays that way
            ' when no later row exists.
            dtProximaDataVigor = RsHExec.Rows(0).Item("DataVigor")
            If Not IsDBNull(RsHExec.Rows(0).Item("Horario")) Then
                intRet = RsHExec.Rows(0).Item("Horario")

                RsHExec.Clear()

                ' The earliest row dated after dtData marks when the current schedule stops
                ' applying.
                strsql = "SELECT Top 1 HorarioEmpregado.Data As DataVigor, HorarioEmpregado.Horario, HorarioEmpregado.Turno FROM HorarioEmpregado WHERE HorarioEmpregado.NumeroEmpregado = " & Str(lngNumeroEmpregado) & " AND HorarioEmpregado.Data > " & strPlica & Format(dtData, "yyyy-MM-dd") & strPlica & " ORDER BY HorarioEmpregado.DataVigor"

                RsHExec = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strsql)

                If RsHExec.Rows.Count <> 0 Then
                    dtProximaDataVigor = RsHExec.Rows(0).Item("DataVigor")
                End If

                RsHExec.Clear()

                If blnVariosHorariosporDia Then


                    ' Reads every row sharing the same effective date. Take schedules 5, 7, 9 and
                    ' 11 with intRet=5: row 5 is skipped, intHorario2 becomes 7, and intHorario3
                    ' is set to 9 and then 11, so the last distinct value wins.
                    strsql = "SELECT HorarioEmpregado.Data As DataVigor, HorarioEmpregado.Horario FROM HorarioEmpregado WHERE HorarioEmpregado.NumeroEmpregado = " & lngNumeroEmpregado & " AND HorarioEmpregado.Data = " & strPlica & Format(dtDataVigor, "yyyy-MM-dd") & strPlica & " ORDER BY HorarioEmpregado.DataVigor"

                    RsHExec = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strsql)

                    For i = 0 To RsHExec.Rows.Count - 1

                        If Not IsDBNull(RsHExec.Rows(i).Item("Horario")) Then

                            If RsHExec.Rows(i).Item("Horario") <> intRet And intHorario2 = 0 Then
                                intHorario2 = RsHExec.Rows(i).Item("Horario")
                            Else
                                If RsHExec.Rows(i).Item("Horario") <> intRet And RsHExec.Rows(i).Item("Horario") <> intHorario2 Then intHorario3 = RsHExec.Rows(i).Item("Horario")
                            End If

                            dtProximaDataVigor = RsHExec.Rows(i).Item("DataVigor")

                        End If

                    Next


                    RsHExec.Clear()

                End If

            Else
                If Not IsDBNull(RsHExec.Rows(0).Item("Turno")) Then

                    ' The query is built from the Turno value before Clear at 430 discards the row
                    ' holding it.
                    strsql = "SELECT Top 1 TurnoData.DataInicio, TurnoData.DataFim, TurnoData.Horario FROM TurnoData WHERE TurnoData.Turno=" & RsHExec.Rows(0).Item("Turno") & " And " & strPlica & Format(dtData, "yyyy-MM-dd") & strPlica & " Between TurnoData.DataInicio  And TurnoData.DataFim" & " ORDER BY TurnoData.DataFim Desc"

                    RsHExec.Clear()

                    RsHExec = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strsql)

                    If RsHExec.Rows.Count <> 0 Then

                        intRet = RsHExec.Rows(0).Item("Horario")
                        ' A rotation period ends on DataFim, so the schedule can change on the
                        ' following day.
                        dtProximaDataVigor = DateAdd(DateInterval.Day, 1, RsHExec.Rows(0).Item("DataFim"))

                        strsql = "SELECT Top 1 HorarioEmpregado.Data As DataVigor, HorarioEmpregado.Horario, HorarioEmpregado.Turno FROM HorarioEmpregado WHERE HorarioEmpregado.NumeroEmpregado = " & Str(lngNumeroEmpregado) & " AND HorarioEmpregado.Data > " & strPlica & Format(dtData, "yyyy-MM-dd") & strPlica & " ORDER BY HorarioEmpregado.DataVigor"

                        RsHExec = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strsql)

                        If RsHExec.Rows.Count <> 0 Then
                            ' The day after DataFim is kept only when it falls between tomorrow
                            ' and the next HorarioEmpregado change. Take dtData on the 10th and
                            ' DataFim on the 15th, which gives the 16th. A change on the 12th
                            ' replaces it with the 12th, while a change on the 20th keeps the
                            ' 16th.
                            If Not (dtProximaDataVigor >= DateAdd(DateInterval.Day, 1, dtData) And dtProximaDataVigor <= RsHExec.Rows(0).Item("DataVigor")) Then
                                dtProximaDataVigor = (RsHExec.Rows(0).Item("DataVigor"))
                            End If
                        End If

                    End If
                    RsHExec.Clear()

                End If

            End If

            intHorarioDiaTrabalho = intRet

            ' With intDiaSemana=-3, VerificarHorarioDiaTrabalho derives the weekday from dtData
            ' and writes it back to the caller.
            If intRet <> 0 Then intHorarioDiaTrabalho = VerificarHorarioDiaTrabalho(intRet, dtData, intDiaSemana)

        Else
            RsHExec.Clear()
        End If

' The normal path falls into this label to set the result.
ErrHandler:
        verHorarioEmpregadoData = intRet
        Exit Function

Err_Renamed:
        verHorarioEmpregadoData = intRet
        ' When MsgOk is 0, errors stay silent and the schedule found so far is returned.
        If MsgOk = 0 Then
            Exit Function
        Else
            MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If


    End Function

    ''' <summary>
    ''' Records that the current user (lngUtilizadorActual) is logged on to this computer for
    ''' strAplicacao. Returns -1 on success and 0 on error.
    ''' </summary>
    Public Function RegistaComputador(ByVal strAplicacao As String) As Integer

        Dim Rs As DataTable
        Dim strsql As String
        Dim strCampo As String
        Dim strPlica As String

        On Error GoTo Err_Renamed

        Rs = New DataTable

        ' Removing this user's own earlier row for the same application and computer stops
        ' duplicates from piling up.
        strsql = "Delete From sisUtilizadoresLogon Where sisUtilizadoresLogon.Aplicacao='" & Replace(strAplicacao, "'", "''") & "' And sisUtilizadoresLogon.NumeroEmpregado=" & lngUtilizadorActual & " And sisUtilizadoresLogon.NomeComputador='" & Replace(FuncoesWeb.NomeComputador(), "'", "''") & "'"

        Rs = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strsql)

        Rs.Clear()

        If BaseSqlCronos <> "" Then
            strPlica = "'"
        Else
            strPlica = "#"
        End If

        ' The cutoff is today's date at midnight, so rows from earlier days are removed for all
        ' users and computers.
        Rs = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Delete from SisUtilizadoresLogon Where DataHora < " & strPlica & Format(Now, "yyyy-MM-dd") & strPlica)
        Rs.Clear()

        strsql = "Insert Into SisUtilizadoresLogon(NomeComputador, NumeroEmpregado, DataHora, Aplicacao) Values('" & Replace(FuncoesWeb.NomeComputador(), "'", "''") & "', " & lngUtilizadorActual & ", " & strPlica & Format(Now, "yyyy-MM-dd HH:mm:ss") & strPlica & ", '" & Replace(strAplicacao, "'", "''") & "')"

        Rs = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strsql)

        Rs.Clear()

        RegistaComputador = -1

ErrHandler:
        Exit Function

Err_Renamed:
        If MsgOk = 0 Then
        Else
            MsgBox(Err.Description)
        End If
        RegistaComputador = 0
        Resume ErrHandler


    End Function

    ''' <summary>
    ''' Deletes the row that RegistaComputador inserted for this application, user and computer.
    ''' Errors are ignored.
    ''' </summary>
    Sub AnulaRegistoComputador(ByVal strAplicacao As String)

        Dim Rs As DataTable
        Dim strsql, strCampo As String

        On Error GoTo ErrHandler

        Rs = New DataTable

        strsql = "Delete sisUtilizadoresLogon Where sisUtilizadoresLogon.Aplicacao='" & Replace(strAplicacao, "'", "''") & "' And sisUtilizadoresLogon.NumeroEmpregado=" & lngUtilizadorActual & " And sisUtilizadoresLogon.NomeComputador='" & Replace(FuncoesWeb.NomeComputador(), "'", "''") & "'"

        Rs = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strsql)

        Rs.Clear()

ErrHandler:
        Exit Sub

    End Sub


    ''' <summary>
    ''' Creates an sisEventos row and links the matching employees to it in sisEventosPessoal.
    ''' Returns the new Contador, or 0 when an event already exists or any step fails. Example:
    ''' employees 100 to 200 with cost centres "A" to "C" link every employee in 100 to 200 whose
    ''' CentroCusto lies in that range or is null.
    ''' </summary>
    Public Function InserirNovoEvento(ByVal intTipoEvento As Integer, ByVal EmpregadoIni As Long, ByVal EmpregadoFim As Long, ByVal VarDataIni As DateTime, ByVal VarDataFim As DateTime, ByVal CCustoIni As String, ByVal CCustoFim As String, ByVal ObraIni As Long, ByVal ObraFim As Long, ByVal OficinaIni As String, ByVal OficinaFim As String) As Long


        'Esta função insere eventos que ainda não existem na Base dados
        On Error GoTo ErrHandler

        Dim vCampos(8, 8) As String
        Dim strFiltro As String
        Dim lngCont As Long
        Dim NovoEvento As Long = 0

        ' The default 0 means no row was found. Only events of other types than 14 and 18 that
        ' have the same EmpregadoIni block the insert.
        If FuncoesWeb.LerCampoTabela("sisEventos", "EmpregadoIni", "sisEventos.TipoEvento <> 14 And sisEventos.TipoEvento <> 18 And sisEventos.EmpregadoIni=" & EmpregadoIni, 0) = 0 Then

            lngCont = FuncoesWeb.ProximoNumero("Contador", "sisEventos", 1, "", 0, 1)

            ' A zero counter is treated as failure, so nothing is inserted.
            If lngCont = 0 Then Return NovoEvento

            vCampos(0, 0) = "Contador"
            vCampos(0, 1) = lngCont
            vCampos(1, 0) = "NumeroEmpregado"
            vCampos(1, 1) = 0
            vCampos(2, 0) = "Data"
            vCampos(2, 1) = "'" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'"
            vCampos(3, 0) = "TipoEvento"
            vCampos(3, 1) = intTipoEvento
            vCampos(4, 0) = "EmpregadoIni"
            vCampos(4, 1) = EmpregadoIni
            vCampos(5, 0) = "EmpregadoFim"
            vCampos(5, 1) = EmpregadoFim
            vCampos(6, 0) = "DataInicio"
            vCampos(6, 1) = "'" & Format(VarDataIni, "yyyy-MM-dd HH:mm:ss") & "'"
            vCampos(7, 0) = "DataFim"
            vCampos(7, 1) = "'" & Format(VarDataFim, "yyyy-MM-dd HH:mm:ss") & "'"
            vCampos(8, 0) = "Descricao"
            vCampos(8, 1) = "'Criado em WelnoLia'"

            FuncoesWeb.InserirNovoRegisto("sisEventos", vCampos, False, False)

            strFiltro = ""
            ' The cost-centre range is applied only when CCustoIni is given. Employees with no
            ' cost centre are always included.
            If Not CCustoIni = "" Then strFiltro = " And ((Pessoal.CentroCusto >= '" & Replace(CCustoIni, "'", "''") & "' And Pessoal.CentroCusto <= '" & Replace(CCustoFim, "'", "''") & "') OR Pessoal.CentroCusto Is Null)"

            Dim strSql As String = "Insert Into sisEventosPessoal(Evento, NumeroEmpregado) Select " & lngCont & " As Evento, NumeroEmpregado From Pessoal Where Pessoal.NumeroEmpregado >= " & EmpregadoIni & " And Pessoal.NumeroEmpregado <= " & EmpregadoFim & strFiltro

            DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strSql)

            Return lngCont

        End If

ErrHandler:
        Return NovoEvento

    End Function

    ''' <summary>
    ''' Returns True when Ponto has at least one row for the employee on dtData whose Manual value
    ''' is -1 or -6. On error it returns False, with a message box when MsgOk is not 0.
    ''' </summary>
    Public Function TemPontoManual(ByVal lngNumeroEmpregado As Long, ByVal dtData As Date) As Boolean
        Dim rstPnt As DataTable
        Dim rstPnt2 As DataTable
        Dim tsql As String
        Dim TemPonto As Boolean = False

        rstPnt = New DataTable
        rstPnt2 = New DataTable

        On Error GoTo ErrHandler

        Dim strPlica As String = IIf(BaseSqlCronos <> "", "'", "#")
        tsql = " SELECT Ponto.NumeroEmpregado, Ponto.DataHoraHorario FROM Ponto WHERE (Ponto.Manual = -1 Or Ponto.Manual = -6) And Ponto.NumeroEmpregado = " & lngNumeroEmpregado & " And Ponto.Data = " & strPlica & Format(dtData, "yyyy-MM-dd") & strPlica

        rstPnt = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(tsql)

        If rstPnt.Rows.Count <> 0 Then TemPonto = True

        rstPnt.Clear()

        Return TemPonto

ErrHandler:

        If MsgOk = 0 Then
            Return TemPonto
        Else
            MsgBox("Erro imprevisto: " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If
        Return TemPonto

    End Function

    ''' <summary>
    ''' Splits xString on Separador into the caller's array, clearing every slot first, and always
    ''' returns "". The last slot receives the remaining text, separators included. With "a;b;c" and
    ''' UBound 1 the result is "a" and "b;c". With UBound 4 it is a, b, c, "", "".
    ''' </summary>
    Public Function ConverteString(ByVal xString As String, ByVal xarray() As String, Optional ByVal Separador As String = ";") As String

        Dim XInicio, NItems, XResto As Integer
        Dim Y As Integer
        Dim TmpItem As String

        On Error GoTo ErrHandler

        ConverteString = ""

        For Y = 0 To UBound(xarray)
            xarray(Y) = ""
        Next

        'Procura os itens de variaveis

        XInicio = InStr(xString, Separador)
        Y = 0
        If XInicio > 0 Then
            TmpItem = xString
            ' The loop stops one slot short of UBound, so the remainder is assigned to xarray(Y)
            ' at 663 and stays within bounds.
            While XInicio > 0 And Y < UBound(xarray)
                xarray(Y) = Left(TmpItem, XInicio - 1)
                NItems = Len(TmpItem)
                TmpItem = Mid(TmpItem, XInicio + 1)
                XInicio = InStr(TmpItem, Separador)
                Y += 1
            End While

            xarray(Y) = TmpItem
        Else
            xarray(Y) = xString
        End If

Sair:
        Exit Function

ErrHandler:

        If MsgOk = 0 Then
            ' When MsgOk is 0, errors are appended to ErrosWS.txt instead of being shown.
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Resume Sair

    End Function

    ''' <summary>
    ''' Returns the employee numbers linked to an event as a comma list, for example "5,8". An event
    ''' with no rows gives "0", so the result is never empty.
    ''' </summary>
    Public Function LersisEventosPessoal(ByVal lngEvento As Long) As String

        Dim RsPessoal As DataTable
        Dim i As Integer

        RsPessoal = New DataTable

        LersisEventosPessoal = ""

        RsPessoal = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Select sisEventosPessoal.NumeroEmpregado From sisEventosPessoal Where Evento = " & lngEvento)

        For i = 0 To RsPessoal.Rows.Count - 1
            LersisEventosPessoal = LersisEventosPessoal & IIf(LersisEventosPessoal = "", "", ",") & RsPessoal.Rows(i).Item("NumeroEmpregado")
        Next

        RsPessoal.Clear()

        LersisEventosPessoal = IIf(LersisEventosPessoal = "", "0", LersisEventosPessoal)

    End Function

    ''' <summary>
    ''' Copies the event's non-null start and end dates into the ByRef arguments, leaving them
    ''' unchanged when the row or a value is missing. It returns True in every case, so the result
    ''' does not tell whether the event was found.
    ''' </summary>
    Public Function LersisEventosDatas(ByVal lngEvento As Long, ByRef dtDataInicio As Date, ByRef dtDataFim As Date) As Boolean

        Dim RsDatas As DataTable

        RsDatas = New DataTable

        RsDatas = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Select sisEventos.DataInicio, sisEventos.DataFim From sisEventos Where sisEventos.Contador = " & lngEvento)

        If RsDatas.Rows.Count > 0 Then
            If Not IsDBNull(RsDatas.Rows(0).Item("DataInicio")) Then dtDataInicio = RsDatas.Rows(0).Item("DataInicio")
            If Not IsDBNull(RsDatas.Rows(0).Item("DataFim")) Then dtDataFim = RsDatas.Rows(0).Item("DataFim")
        End If

        RsDatas.Clear()

        Return True

    End Function

    ''' <summary>
    ''' Starts Access through COM, opens Cronos.mde from the folder stored in sisConfiguracaoGeral
    ''' (Codigo=1) with the Cronos.mdw workgroup file from that same folder, makes it visible and
    ''' opens NomeRelatorio. The result is set to True before anything runs, and with no handler any
    ''' failure raises to the caller.
    ''' </summary>
    Public Function Imprimir_Reporte_de_Access2(ByVal NomeRelatorio As String, ByVal DescricaoRelatorio As String) As Boolean

        Imprimir_Reporte_de_Access2 = True

        Dim appAcc As Object
        appAcc = CreateObject("Access.Application")


        'Abre a base de dados

        Dim I51 As String
        I51 = FuncoesWeb.LerCampoTabela("sisConfiguracaoGeral", "DirAplicacao", "Codigo=1", "")

        Dim dfltDB As String

        dfltDB = I51 & "\Cronos.mde"

        appAcc.OpenCurrentDatabase(dfltDB, False, "user=CronosInterno pwd=PASSWORD_PLACEHOLDER Wrkgrp=" & I51 & "\Cronos.mdw")
        appAcc.Visible = True

        appAcc.DoCmd.OpenReport(NomeRelatorio)

    End Function

End Module
