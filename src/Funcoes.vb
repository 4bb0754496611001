' Helper routines for a time-attendance program: recording card logins, logging import errors,
' calling a SOAP web service, working out which schedule and holidays apply to an employee on a
' date, registering logons per computer, and creating events with their employee rows. Most
' database work goes through FastExecReader, which returns a DataTable that each routine clears
' after reading. Date literals are wrapped in apostrophes when BaseSqlCronos is non-empty and in
' '#' otherwise. Holidays are shared state: LerFeriados fills the Feriados arrays and
' intTotFeriados, and DiaFeriado reads that cache instead of the database once the count is
' non-zero. MsgOk decides whether error handlers show message boxes.
Option Strict Off
Option Explicit On
Imports System.IO


Module Funcoes

    '#####################################################################################################################################
    '######################################    Para evitar que dados lidos de Equipamentos de picagem
    '######################################    que entretanto tenha cartao adjudicado como perdido ou roubado
    '######################################    nao possa gerar picagens
    '#####################################################################################################################################
    Public Function GravaPessoalLogin(ByVal strCodigoCartao As String, ByVal dtDatahora As Date, ByVal EnderecoIP As String) As Boolean
        Dim Linha As String
        Dim strCampos(0 To 4, 0 To 4) As String
        Dim Feito As Boolean
        Dim lngNumeroEmpregado As Long
        On Error GoTo TrataErro
        Feito = False
        ' Under Option Strict Off the card text converts implicitly to Long, so "00123" becomes
        ' 123; non-numeric text raises an error and the function returns its default False through
        ' TrataErro.
        lngNumeroEmpregado = strCodigoCartao
        ' The row is written only when the card maps to an employee; otherwise the card code and
        ' time are appended to Erros.txt in the current directory and the function returns False.
        If LordaVex.FuncoesWeb.NumeroCartaoEmpregado(lngNumeroEmpregado, False) = True Then
            strCampos(0, 0) = "ID"
            ' Only rows 0 to 2 of the 5x5 array are filled, with the name in column 0 and the
            ' value in column 1; the ID comes from ProximoNumero over PessoalLogin.ID.
            strCampos(0, 1) = LordaVex.FuncoesWeb.ProximoNumero("ID", "PessoalLogin", 1, "", 0, 1)
            strCampos(1, 0) = "NumeroEmpregado"
            strCampos(1, 1) = lngNumeroEmpregado
            strCampos(2, 0) = "ComputadorOrigem"
            strCampos(2, 1) = EnderecoIP
            LordaVex.FuncoesWeb.InserirNovoRegisto("PessoalLogin", strCampos, False, False)
            ' dtDatahora is passed ByVal, so the latest Data read back for this employee changes
            ' only the local copy.
            dtDatahora = LordaVex.FuncoesWeb.LerCampoTabela("PessoalLogin", "Max(Data)", " NumeroEmpregado=" & lngNumeroEmpregado, 0)
            GravaPessoalLogin = True
        Else
            LordaVex.FuncoesWeb.GravaLinha(".\Erros.txt", strCodigoCartao & " " & dtDatahora & " Número Cartão deconhecido.")
            Feito = False
            Exit Function
        End If

        Exit Function
TrataErro:
        Feito = False
    End Function


    '#####################################################################################################################################
    '######################################    Verificar se Tabela tem determinado campo
    '######################################    Devolve True se tem o campo
    '#####################################################################################################################################
    Public Function TemCampo(ByVal Tabela As String, ByVal Campo As String) As Boolean
        Dim Exist As Integer
        Dim Tab As New DataTable

        On Error GoTo TrataErro
        Exist = False
        ' Top 1 keeps the read small, because only the column list is needed; a missing table
        ' raises an error and gives False.
        Tab = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("SELECT Top 1 * FROM " & Tabela)
        ' Exist is reused as the column index. The name test uses the default binary comparison,
        ' so it is case-sensitive: asking for "codigo" on a column named "Codigo" returns False.
        For Exist = 0 To Tab.Columns.Count - 1
            If Tab.Columns(Exist).ColumnName = Campo Then
                TemCampo = True
                Tab.Clear()
                Exit Function
            End If
        Next
        Tab.Clear()
        TemCampo = False
        Exit Function

TrataErro:
        TemCampo = False
        Exit Function

    End Function

    Sub RegistaErro(ByVal lngTotalProcessados As Long, ByVal strMsg As String, ByVal strLinha As String)
        Dim strCampos(0 To 4, 0 To 4) As String

        On Error GoTo TrataErro
        ' Deduplicates: nothing is stored when a row with the same Linha already exists. The line
        ' is the Like pattern, so any % or _ it contains acts as a wildcard in this check.
        If LordaVex.FuncoesWeb.LerCampoTabela("ErrosImportacaoExportacao", "Linha", "Linha Like '" & Replace(strLinha, "'", "''") & "'", "") <> strLinha Then
            ' A zero count means the caller has no record number, so the next free NumeroRegisto
            ' is used; otherwise the caller's count becomes the record number.
            If lngTotalProcessados = 0 Then lngTotalProcessados = LordaVex.FuncoesWeb.ProximoNumero("NumeroRegisto", "ErrosImportacaoExportacao", 1, "", 0, 1)
            strCampos(0, 0) = "NumeroRegisto"
            strCampos(0, 1) = lngTotalProcessados
            strCampos(1, 0) = "DataHora"
            ' Values are quoted here; Msg has apostrophes dropped, while Linha has them doubled so
            ' it is stored verbatim and matches the duplicate check above.
            strCampos(1, 1) = "'" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'"
            strCampos(2, 0) = "Msg"
            strCampos(2, 1) = "'" & Replace(strMsg, "'", "") & "'"
            strCampos(3, 0) = "Linha"
            strCampos(3, 1) = "'" & Replace(strLinha, "'", "''") & "'"
            LordaVex.FuncoesWeb.InserirNovoRegisto("ErrosImportacaoExportacao", strCampos, True, False)
        End If
        Exit Sub

' Any failure is ignored and the error is simply not recorded.
TrataErro:

    End Sub


    '*********************************************************************************
    '* Devolve o path de um nome de ficheiro
    '*********************************************************************************
    Public Function verPath(ByVal texto As String) As String
        '
        Dim EPath As Integer
        Dim a As Integer
        '
        On Error Resume Next
        ' Each pass finds the next backslash after position a and EPath keeps the last one found;
        ' the loop ends when InStr returns 0. For "C:\Dados\f.txt" the backslashes sit at 3 and 9,
        ' so the result is "C:\Dados". With no backslash EPath stays 1 and the result is "".
        a = 1
        '
        Do While a
            '
            EPath = a
            a = InStr(a + 1, texto, "\")
            '
        Loop
        verPath = Mid(texto, 1, EPath - 1)
        '
    End Function

    Public Sub GetSSRUserInfoFromDat(ByVal DataBuf() As Byte, ByRef PIN As Integer, ByRef Privilege As Integer, ByRef Password As String, ByRef Name As String, ByRef Card As Integer, ByRef Group As Integer, ByRef TimeZone As String, ByRef PIN2 As String)
        Dim j As Integer
        Dim bytetmp(7) As Byte
        Dim bytetmp2(23) As Byte
        Dim CharPass(7) As Byte
        Dim CharName(23) As Byte
        ' Fixed layout: byte 0 is PIN, byte 1 Privilege, bytes 3 to 10 an 8-character password and
        ' bytes 11 to 34 a 24-character name, so DataBuf needs at least 35 bytes or indexing
        ' throws. Padding bytes, zero included, become characters in the strings.
        PIN = DataBuf(0)
        Privilege = DataBuf(1)
        For j = 0 To 7
            ' Characters are appended, so Password and Name must come in empty to hold only this
            ' record.
            Password = Password & Chr(DataBuf(j + 3))
        Next j
        For j = 0 To 23
            Name = Name & Chr(DataBuf(j + 11))
        Next j
    End Sub

    '#####################################################################################################################################
    '######################################    Gravar dados em BD remota via webservice
    '#####################################################################################################################################
    Public Function GravarDadosTabelaWeb(ByVal strTabela As String, ByVal strCampos As String, _
                                         ByVal strDados As String, ByVal CronosWeb As String) _
                                         As String

        Dim mssoap As Object
        Dim linha As Integer
        Dim Feito As Boolean
        Dim URL As String

        On Error GoTo TrataErro
        GravarDadosTabelaWeb = ""

        ' The WSDL address is the base URL plus the fixed service page.
        URL = CronosWeb & "/cronosservice.asmx?wsdl"
        On Error GoTo TrataErroWebServiceInacessivel

        ' Needs the MSSOAP SoapClient30 COM component registered; without it CreateObject fails
        ' and the inaccessible-service handler runs.
        mssoap = CreateObject("MSSOAP.SoapClient30")
        mssoap.mssoapinit(URL)

        mssoap.ConnectorProperty("EnableAutoProxy") = True
        Feito = True

        On Error GoTo TrataErro
        ' The return value is whatever string the service's GravarDadosTabela replies.
        GravarDadosTabelaWeb = mssoap.GravarDadosTabela(strTabela, strCampos, strDados)

        Exit Function

TrataErro:
        ' Resume Next continues after the failing statement, so a failure in the service call
        ' returns the error description and then reaches Exit Function.
        GravarDadosTabelaWeb = Err.Description
        Resume Next

TrataErroWebServiceInacessivel:
        ' A message box appears only when MsgOk is 2. Because of Resume Next, later calls on the
        ' uncreated client fail again, each failure going to the handler active at that point, so
        ' the caller ends up with an error description.
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (LerRelogioZK) Linha: " & linha & " CronosWeb: " & _
                      CronosWeb & " " & Err.Description & " Instalar: soapsdk.exe", vbCritical, "Erro")
        End If
        Feito = False
        Resume Next

    End Function


    '#####################################################################################################################################
    '######################################    Inserir Pessoal Login
    '######################################    Devolve NomeComputador
    '#####################################################################################################################################
    Public Function InserirPessoalLogin_(ByVal strUtilizador As String, ByVal strNomeComputador As String, ByVal CronosWeb As String) As String

        Dim mssoap As Object
        Dim linha As Integer
        Dim Feito As Boolean
        Dim URL As String
        Dim lngNumeroEmpregado As Long
        Dim strNumeroEmpregado As String

        On Error GoTo TrataErro
        InserirPessoalLogin_ = ""

        URL = CronosWeb & "/cronosservice.asmx?wsdl"
        On Error GoTo TrataErroWebServiceInacessivel

        mssoap = CreateObject("MSSOAP.SoapClient30")
        mssoap.mssoapinit(URL)

        mssoap.ConnectorProperty("EnableAutoProxy") = True
        Feito = True

        On Error GoTo TrataErro

        ' Asks the service for the employee number of this user id, with apostrophes doubled for
        ' the filter.
        strNumeroEmpregado = mssoap.LerCamposTabela("Pessoal", "NumeroEmpregado", "IdUtilizador='" & Replace(strUtilizador, "'", "''") & "'")
        ' All semicolons in the reply are removed, so a reply of "57;" becomes "57".
        strNumeroEmpregado = strNumeroEmpregado.Replace(";", "")
        If strNumeroEmpregado <> "" Then
            ' Val reads the leading digits and CLng makes them a Long.
            lngNumeroEmpregado = CLng(Val(strNumeroEmpregado))
            ' The function returns the service's reply to InserirPessoalLogin.
            InserirPessoalLogin_ = mssoap.InserirPessoalLogin(lngNumeroEmpregado, strNomeComputador)
        Else ' Utilizador não existente
            ' An unknown user is written to the error file in DirectoriaAplicacao and the function
            ' returns "".
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Erros.txt", "WelnoLia, " & Now & " Utilizador não existente: " & strUtilizador)
        End If
        Exit Function

TrataErro:
        InserirPessoalLogin_ = Err.Description
        Resume Next

TrataErroWebServiceInacessivel:
        If MsgOk = 2 Then
            ' Shown only when MsgOk is 2; execution then resumes after the failing statement.
            MsgBox("Erro imprevisto em (LerRelogioZK) Linha: " & linha & " CronosWeb: " & _
                      CronosWeb & " Instalar: soapsdk.exe " & Err.Description, vbCritical, "Erro")
        End If
        Feito = False
        Resume Next

    End Function

    Public Function VerificarHorarioDiaTrabalho(ByVal intHorario As Integer, ByVal dtData As Date, ByRef intDiaSemana As Integer) As Integer
        Dim Tabela As New DataTable
        Dim intHorarioDiaTrabalho As Integer = 0

        ' Looks for a TipoPeriodo 1 period of this schedule on the given DiaDeSemana; when found,
        ' the schedule number is the result, else it stays 0.
        Tabela = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Select Horario From HorariosPeriodos" & _
                                                             " Where TipoPeriodo=1" & _
                                                             " And HorariosPeriodos.DiaDeSemana = " & intDiaSemana & _
                                                             " AND HorariosPeriodos.Horario = " & intHorario)
        If Tabela.Rows.Count <> 0 Then
            intHorarioDiaTrabalho = Tabela.Rows(0)("Horario")
        End If
        Tabela.Clear()

        ' A second try runs only when the first found nothing and intDiaSemana was -3. Weekday
        ' then gives the real day, 1 for Sunday to 7 for Saturday, which is also written back to
        ' the caller through ByRef. With no handler here, database errors pass to the caller.
        If intHorarioDiaTrabalho = 0 And intDiaSemana = -3 Then
            intDiaSemana = Weekday(dtData)
            Tabela = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Select Horario From HorariosPeriodos" & _
                                                             " Where TipoPeriodo=1" & _
                                                             " And HorariosPeriodos.DiaDeSemana = " & intDiaSemana & _
                                                             " AND HorariosPeriodos.Horario = " & intHorario)
            If Tabela.Rows.Count <> 0 Then
                intHorarioDiaTrabalho = Tabela.Rows(0)("Horario")
            End If
            Tabela.Clear()
        End If
        VerificarHorarioDiaTrabalho = intHorarioDiaTrabalho


    End Function

    Public Function DiaFeriado(ByVal dtData As Date, ByVal strZonaTerritorial As String) As Boolean
        Dim Tabela As New DataTable
        Dim strSql As String
        Dim strApostrofo As String

        On Error GoTo TrataErro
        ' An empty zone becomes "*", so only rows valid for every zone match.
        If strZonaTerritorial = "" Then strZonaTerritorial = "*"
        ' The database is queried only when no holidays are cached; once LerFeriados has loaded
        ' them, IsFeriado answers from memory, and a date outside the loaded range reads as no
        ' holiday.
        If intTotFeriados = 0 Then
            If BaseSqlCronos <> "" Then
                ' SQL Server takes quoted date strings, while the '#' form is the Access date
                ' literal.
                strApostrofo = "'"
            Else
                strApostrofo = "#"
            End If
            strSql = "SELECT FeriadosNacionais.Data, FeriadosNacionais.ZonaTerritorial" & _
                  " FROM FeriadosNacionais" & _
                  " WHERE (ZonaTerritorial='*' Or ZonaTerritorial='" & Replace(strZonaTerritorial, "'", "''") & "')" & _
                  " And Data=" & strApostrofo & Format(dtData, "yyyy-MM-dd") & strApostrofo
            Tabela = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)
            If Tabela.Rows.Count <> 0 Then
                DiaFeriado = True
            Else
                DiaFeriado = False
            End If
            Tabela.Clear()
        Else
            DiaFeriado = (IsFeriado(strZonaTerritorial, DatePart(DateInterval.Day, dtData), Month(dtData), Year(dtData)) <> 0)
        End If
Sair:
        Exit Function

TrataErro:
        ' On error the function leaves with its default False.
        Resume Sair

    End Function
    Public Function IsFeriado(ByVal strZonaTerritorial As String, _
                                ByVal intDia As Integer, _
                                ByVal intMes As Integer, _
                                ByVal intAno As Integer) As Integer
        Dim ii As Integer

        On Error GoTo TrataErro
        ' Linear scan of the 1-based cache. An entry with zone "*" matches any zone, and day,
        ' month and year are compared separately so a time part is ignored. The result is the
        ' first matching index, so any non-zero value means a holiday.
        For ii = 1 To intTotFeriados
            If Feriados(ii, 0) = "*" Or Feriados(ii, 0) = strZonaTerritorial Then
                If DatePart(DateInterval.Day, Feriados(ii, 1)) = intDia And Month(Feriados(ii, 1)) = intMes And Year(Feriados(ii, 1)) = intAno Then
                    IsFeriado = ii
                    Exit Function
                End If
            End If
        Next ii

        IsFeriado = 0
Sair:
        Exit Function

TrataErro:
        IsFeriado = 0
        Resume Sair

    End Function
    Public Sub LerFeriados(ByVal dtdataInicio As Date, _
                           ByVal dtDataFim As Date)
        Dim Tabela As New DataTable
        Dim TabelaB As New DataTable
        Dim strSql As String
        Dim strApostrofo As String
        Dim ii As Integer

        On Error Resume Next
        ' Null zones are set to "*" before loading so they count for every zone; under Resume Next
        ' a failure here does not stop the load.
        strSql = "Update FeriadosNacionais Set FeriadosNacionais.ZonaTerritorial = '*' Where FeriadosNacionais.ZonaTerritorial Is Null"
        Tabela = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)

        If BaseSqlCronos <> "" Then
            strApostrofo = "'"
        Else
            strApostrofo = "#"
        End If
        strSql = "SELECT FeriadosNacionais.ZonaTerritorial, FeriadosNacionais.Data, FeriadosNacionais.Descricao" & _
                  " FROM FeriadosNacionais" & _
                          " Where FeriadosNacionais.Data >= " & strApostrofo & Format(dtdataInicio, "yyyy-MM-dd") & strApostrofo & _
                          " And FeriadosNacionais.Data <= " & strApostrofo & Format(dtDataFim, "yyyy-MM-dd") & strApostrofo & _
                          " ORDER BY Data DESC"
        Tabela = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)
        ' The count is reset, and slots above the new count keep old values that IsFeriado never
        ' reads. Slot 0 is left unused.
        intTotFeriados = 0
        ii = 0
        Do While ii < Tabela.Rows.Count And intTotFeriados < 50
            intTotFeriados = intTotFeriados + 1
            Feriados(intTotFeriados, 0) = Tabela.Rows(ii)("ZonaTerritorial")
            Feriados(intTotFeriados, 1) = Tabela.Rows(ii)("Data")
            ' FeriadosDescricao is kept parallel to Feriados, at the same index, to hold each
            ' holiday's description.
            FeriadosDescricao(intTotFeriados, 0) = Tabela.Rows(ii)("ZonaTerritorial")
            FeriadosDescricao(intTotFeriados, 1) = Tabela.Rows(ii)("Descricao")
            ii = ii + 1
        Loop
        Tabela.Clear()

    End Sub

    Public Function verHorarioEmpregadoData(ByVal lngNumeroEmpregado As Long, ByVal dtData As Date, ByRef dtProximaDataVigor As Date, ByRef intHorarioDiaTrabalho As Integer, ByRef intDiaSemana As Integer, ByVal blnVariosHorariosporDia As Boolean, ByRef intHorario2 As Integer, ByRef intHorario3 As Integer) As Integer
        Dim Tabela As New DataTable
        Dim dtDataOriginal As Date
        Dim Tabela2 As New DataTable
        'Verifica que Horário usar para o empregado em afastamentos longos ou Duras
        On Error GoTo TrataErro

        Dim Linha As Integer
        Dim strApostrofo As String
        Dim strSql As String
        Dim intTemp As Integer = 0


        If BaseSqlCronos <> "" Then
            strApostrofo = "'"
        Else
            strApostrofo = "#"
        End If

        ' Both extra schedules start at 0, so they read 0 whenever no additional schedule is
        ' found.
        intHorario2 = 0
        intHorario3 = 0
        ' Takes the latest HorarioEmpregado row in force on dtData, ignoring rows whose Turno is 0
        ' or negative. With no such row the function returns 0 and leaves the other outputs
        ' untouched.
        strSql = "SELECT Top 1 HorarioEmpregado.Data As DataVigor, HorarioEmpregado.Horario, HorarioEmpregado.Turno"
        strSql = strSql & " FROM HorarioEmpregado"
        strSql = strSql & " WHERE HorarioEmpregado.NumeroEmpregado = " & Str(lngNumeroEmpregado)
        strSql = strSql & " And (HorarioEmpregado.Turno Is Null Or HorarioEmpregado.Turno >0)"
        strSql = strSql & " AND HorarioEmpregado.Data <= " & strApostrofo & Format(dtData, "yyyy-MM-dd") & strApostrofo
        strSql = strSql & " ORDER BY HorarioEmpregado.DataVigor DESC"
        Tabela = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)
        If Tabela.Rows.Count <> 0 Then
            dtDataOriginal = Tabela.Rows(0)("DataVigor")
            ' The next change date defaults to the current row's own date and is replaced below
            ' when a later row exists.
            dtProximaDataVigor = Tabela.Rows(0)("DataVigor")
            If Not IsDBNull(Tabela.Rows(0)("Horario")) Then
                intTemp = Tabela.Rows(0)("Horario")
                ' The schedule is read before the table is cleared and reused for the next query.
                Tabela.Clear()

                'Recalcula ProximaDataVigor
                strSql = "SELECT Top 1 HorarioEmpregado.Data As DataVigor, HorarioEmpregado.Horario, HorarioEmpregado.Turno"
                strSql = strSql & " FROM HorarioEmpregado"
                strSql = strSql & " WHERE HorarioEmpregado.NumeroEmpregado = " & Str(lngNumeroEmpregado)
                strSql = strSql & " And (HorarioEmpregado.Turno Is Null Or HorarioEmpregado.Turno >0)"
                ' The first row dated after dtData marks when the schedule changes next.
                strSql = strSql & " AND HorarioEmpregado.Data > " & strApostrofo & Format(dtData, "yyyy-MM-dd") & strApostrofo
                strSql = strSql & " ORDER BY HorarioEmpregado.DataVigor"
                Tabela = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)
                If Tabela.Rows.Count <> 0 Then
                    dtProximaDataVigor = Tabela.Rows(0)("DataVigor")
                End If
                Tabela.Clear()

                If blnVariosHorariosporDia = True Then
                    ' Loads every row sharing the in-force date, for employees with several
                    ' schedules a day.
                    strSql = "SELECT HorarioEmpregado.Data As DataVigor, HorarioEmpregado.Horario"
                    strSql = strSql & " FROM HorarioEmpregado"
                    strSql = strSql & " WHERE HorarioEmpregado.NumeroEmpregado = " & lngNumeroEmpregado
                    strSql = strSql & " And (HorarioEmpregado.Turno Is Null Or HorarioEmpregado.Turno >0)"
                    strSql = strSql & " AND HorarioEmpregado.Data = " & strApostrofo & Format(dtDataOriginal, "yyyy-MM-dd") & strApostrofo
                    strSql = strSql & " ORDER BY HorarioEmpregado.DataVigor"
                    Tabela = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)
                    For Linha = 0 To Tabela.Rows.Count - 1
                        If Not IsDBNull(Tabela.Rows(Linha)("Horario")) Then
                            ' The first schedule differing from the main one goes to intHorario2;
                            ' any later one differing from both overwrites intHorario3. Rows 5, 7,
                            ' 9 with main 5 give 7 and 9.
                            If Tabela.Rows(Linha)("Horario") <> intTemp And intHorario2 = 0 Then
                                intHorario2 = Tabela.Rows(Linha)("Horario")
                            ElseIf Tabela.Rows(Linha)("Horario") <> intTemp And Tabela.Rows(Linha)("Horario") <> intHorario2 Then
                                intHorario3 = Tabela.Rows(Linha)("Horario")
                            End If
                            ' Each non-null row also sets dtProximaDataVigor to that row's date,
                            ' which equals dtDataOriginal, replacing the value from the previous
                            ' query.
                            dtProximaDataVigor = Tabela.Rows(Linha)("DataVigor")
                        End If
                    Next
                    Tabela.Clear()
                End If

            ElseIf Not IsDBNull(Tabela.Rows(0)("Turno")) Then
                strSql = "SELECT Top 1 TurnoData.DataInicio, TurnoData.DataFim, TurnoData.Horario"
                strSql = strSql & " FROM TurnoData"
                ' Turno is read into the SQL before the table is cleared on the next line;
                ' clearing first would lose the row.
                strSql = strSql & " WHERE TurnoData.Turno=" & Tabela.Rows(0)("Turno")
                strSql = strSql & " And " & strApostrofo & Format(dtData, "yyyy-MM-dd") & strApostrofo & " Between TurnoData.DataInicio  And TurnoData.DataFim"
                strSql = strSql & " ORDER BY TurnoData.DataFim Desc"
                Tabela.Clear()
                Tabela = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)
                ' With a shift period covering dtData, the schedule comes from TurnoData and the
                ' next change defaults to the day after the period's DataFim.
                If Tabela.Rows.Count <> 0 Then ' Afastamento numa linha turnada
                    intTemp = Tabela.Rows(0)("Horario")
                    dtProximaDataVigor = DateAdd(DateInterval.Day, 1, Tabela.Rows(0)("DataFim"))
                    'Recalcula ProximaDataVigor
                    strSql = "SELECT Top 1 HorarioEmpregado.Data As DataVigor, HorarioEmpregado.Horario, HorarioEmpregado.Turno"
                    strSql = strSql & " FROM HorarioEmpregado"
                    strSql = strSql & " WHERE HorarioEmpregado.NumeroEmpregado = " & Str(lngNumeroEmpregado)
                    strSql = strSql & " And (HorarioEmpregado.Turno Is Null Or HorarioEmpregado.Turno >0)"
                    strSql = strSql & " AND HorarioEmpregado.Data > " & strApostrofo & Format(dtData, "yyyy-MM-dd") & strApostrofo
                    strSql = strSql & " ORDER BY HorarioEmpregado.DataVigor"
                    Tabela = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)
                    If Tabela.Rows.Count <> 0 Then
                        ' The period end is kept only when it lies between the day after dtData
                        ' and the next HorarioEmpregado date. For dtData on day 10, DataFim on day
                        ' 14 gives day 15; a next row on day 12 fails the test, so day 12 is used.
                        If Not (dtProximaDataVigor >= DateAdd(DateInterval.Day, 1, dtData) And dtProximaDataVigor <= Tabela.Rows(0)("DataVigor")) Then
                            dtProximaDataVigor = Tabela.Rows(0)("DataVigor")
                        End If
                    End If
                End If
                Tabela.Clear()
            End If
            ' The day's schedule starts as the main schedule and becomes 0 when
            ' VerificarHorarioDiaTrabalho finds no working period for that weekday; the return
            ' value stays the main schedule either way.
            intHorarioDiaTrabalho = intTemp
            If intTemp <> 0 Then
                intHorarioDiaTrabalho = VerificarHorarioDiaTrabalho(intTemp, dtData, intDiaSemana)
            End If
        Else
            Tabela.Clear()
        End If
        verHorarioEmpregadoData = intTemp
        Exit Function

TrataErro:
        ' A message is shown unless MsgOk is 0; the result is the schedule found up to the
        ' failure.
        If MsgOk = 0 Then
        Else
            MsgBox("Erro imprevisto: " & Err.Description, vbCritical, "Erro")
        End If
        verHorarioEmpregadoData = intTemp

    End Function

    '#####################################################################################################################################
    '######################################    Registar Computador
    '#####################################################################################################################################
    Public Function RegistaComputador(ByVal strAplicacao As String) As Integer
        Dim TabelaA As New DataTable
        Dim strSql As String
        Dim strApostrofo As String

        On Error GoTo TrataErro

        'Apaga os registos Login para o num.empregado nesta aplicacao
        'Nota: Impede que o utilizador entre mais que uma vez na Mesma Aplicacao no mesmo Computador
        strSql = "Delete From sisUtilizadoresLogon Where sisUtilizadoresLogon.Aplicacao='" & Replace(strAplicacao, "'", "''") & "' And " & _
                      "sisUtilizadoresLogon.NumeroEmpregado=" & lngUtilizadorActual & " And " & _
                      "sisUtilizadoresLogon.NomeComputador='" & LordaVex.FuncoesWeb.NomeComputador() & "'"
        TabelaA = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)
        TabelaA.Clear()

        If BaseSqlCronos <> "" Then
            strApostrofo = "'"
        Else
            strApostrofo = "#"
        End If

        ' Also removes every user's rows dated before today.
        TabelaA = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Delete from SisUtilizadoresLogon Where DataHora < " & strApostrofo & Format(Now(), "yyyy-MM-dd") & strApostrofo)
        TabelaA.Clear()

        strSql = "Insert Into SisUtilizadoresLogon(NomeComputador, NumeroEmpregado, DataHora, Aplicacao) " & _
                 "Values('" & LordaVex.FuncoesWeb.NomeComputador() & "', " & _
                  lngUtilizadorActual & ", " & strApostrofo & Format(Now(), "yyyy-MM-dd HH:mm:ss") & strApostrofo & ", '" & Replace(strAplicacao, "'", "''") & "')"
        TabelaA = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)
        TabelaA.Clear()

        ' The return type is Integer, so True is stored as -1 and False as 0.
        RegistaComputador = True
Sair:
        Exit Function

TrataErro:
        ' A message is shown unless MsgOk is 0, and the function returns 0.
        If MsgOk = 0 Then
        Else
            MsgBox(Err.Description)
        End If
        RegistaComputador = False
        Resume Sair
    End Function
    Public Sub AnulaRegistoComputador(ByVal strAplicacao As String)
        Dim Tabela As New DataTable
        Dim strSql As String

        On Error GoTo TrataErro
        ' Uses the same application, user and computer criteria as RegistaComputador's first
        ' delete, undoing its row; errors are ignored.
        strSql = "Delete sisUtilizadoresLogon Where sisUtilizadoresLogon.Aplicacao='" & Replace(strAplicacao, "'", "''") & "' And " & _
                      "sisUtilizadoresLogon.NumeroEmpregado=" & lngUtilizadorActual & _
                      " And sisUtilizadoresLogon.NomeComputador='" & LordaVex.FuncoesWeb.NomeComputador() & "'"
        Tabela = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)
        Tabela.Clear()
        Exit Sub

TrataErro:

    End Sub


    Public Function InserirNovoEvento(ByVal intTipoEvento As Integer, ByVal EmpregadoIni As Long, _
                                      ByVal EmpregadoFim As Long, ByVal VarDataIni As Date, _
                                      ByVal VarDataFim As Date, ByVal CCustoIni As String, _
                                      ByVal CCustoFim As String, ByVal ObraIni As Long, _
                                      ByVal ObraFim As Long, ByVal OficinaIni As String, _
                                      ByVal OficinaFim As String) As Long

        Dim Linha As String
        Dim strCampos(0 To 8, 0 To 8) As String

        Dim strClausulaWhereEventosPessoal As String

        Dim lngProximoPessoal As Long

        On Error GoTo TrataErro
        ' Verifica se já existe evento
        If LordaVex.FuncoesWeb.LerCampoTabela("sisEventos", "EmpregadoIni", "sisEventos.TipoEvento <> 14 And sisEventos.TipoEvento <> 18 And sisEventos.EmpregadoIni=" & EmpregadoIni, 0) = 0 Then
            ' Cria Evento e depois registos filhos
            lngProximoPessoal = LordaVex.FuncoesWeb.ProximoNumero("Contador", "sisEventos", 1, "", 0, 1)
            ' A zero counter means no number could be obtained, and the function returns 0 without
            ' inserting.
            If lngProximoPessoal = 0 Then
                Exit Function
            End If

            strCampos(0, 0) = "Contador"
            strCampos(0, 1) = lngProximoPessoal
            strCampos(1, 0) = "NumeroEmpregado"
            ' The header row gets employee 0 and stores the range in EmpregadoIni and EmpregadoFim
            ' instead.
            strCampos(1, 1) = 0
            strCampos(2, 0) = "Data"
            strCampos(2, 1) = "'" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'"
            strCampos(3, 0) = "TipoEvento"
            strCampos(3, 1) = intTipoEvento
            strCampos(4, 0) = "EmpregadoIni"
            strCampos(4, 1) = EmpregadoIni
            strCampos(5, 0) = "EmpregadoFim"
            strCampos(5, 1) = EmpregadoFim
            strCampos(6, 0) = "DataInicio"
            strCampos(6, 1) = "'" & Format(VarDataIni, "yyyy-MM-dd HH:mm:ss") & "'"
            strCampos(7, 0) = "DataFim"
            strCampos(7, 1) = "'" & Format(VarDataFim, "yyyy-MM-dd HH:mm:ss") & "'"
            strCampos(8, 0) = "Descricao"
            strCampos(8, 1) = "'Criado em WelnoLia'"
            LordaVex.FuncoesWeb.InserirNovoRegisto("sisEventos", strCampos, False, False)

            'Cria registos em sisEventosPessoal
            strClausulaWhereEventosPessoal = ""
            If CCustoIni <> "" Then
                ' With a starting cost centre, employees are limited to the inclusive range or to
                ' a null cost centre: "A" to "C" takes "B" and nulls but not "D".
                strClausulaWhereEventosPessoal = " And ((Pessoal.CentroCusto >= '" & Replace(CCustoIni, "'", "''") & "' And Pessoal.CentroCusto <= '" & Replace(CCustoFim, "'", "''") & "') OR Pessoal.CentroCusto Is Null)"
            End If
            ' One INSERT ... SELECT writes a child row for every Pessoal employee in the inclusive
            ' number range, all tied to the new counter.
            Linha = "Insert Into sisEventosPessoal(Evento, NumeroEmpregado) Select " & lngProximoPessoal & " As Evento, NumeroEmpregado From Pessoal Where Pessoal.NumeroEmpregado >= " & EmpregadoIni & " And Pessoal.NumeroEmpregado <= " & EmpregadoFim & strClausulaWhereEventosPessoal
            LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(Linha)
            ' The new event's counter is the result, used to read its employees and dates through
            ' LersisEventosPessoal and LersisEventosDatas.
            InserirNovoEvento = lngProximoPessoal
            Exit Function

        Else
            InserirNovoEvento = 0
            Exit Function
        End If

' Errors leave the function with its default 0.
TrataErro:

    End Function


    Public Function TemPontoManual(ByVal lngNumeroEmpregado As Long, ByVal dtData As Date) As Boolean
        Dim Tabela As New DataTable
        Dim TabelaB As New DataTable
        Dim strSql As String

        On Error GoTo TrataErro
        TemPontoManual = False

        ' True when the employee has any Ponto row on that date with Manual equal to -1 or -6.
        strSql = " SELECT Ponto.NumeroEmpregado, Ponto.DataHoraHorario" & _
                 " FROM Ponto" & _
                 " WHERE (Ponto.Manual = -1 Or Ponto.Manual = -6) And Ponto.NumeroEmpregado = " & lngNumeroEmpregado & _
                 " And Ponto.Data = " & IIf(BaseSqlCronos <> "", "'", "#") & Format(dtData, "yyyy-MM-dd") & IIf(BaseSqlCronos <> "", "'", "#")
        Tabela = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strSql)
        If Tabela.Rows.Count <> 0 Then
            TemPontoManual = True
        End If
        Tabela.Clear()
        Exit Function


TrataErro:
        ' On error the result stays False; a message appears only when MsgOk is non-zero.
        If MsgOk = 0 Then
            Exit Function
        Else
            MsgBox("Erro imprevisto: " & Err.Description, vbCritical, "Erro")
            Exit Function
        End If

    End Function


    Public Function ConverteString(ByVal xString As String, ByVal xarray() As String, Optional ByVal Separador As String = ";") As String
        '
        ' função que converte uma String (separada pela caracter da variável "Separador")
        ' numa array de variáveis(CAMPO(I) , VALOR(I))
        ' variáveis a passar no porgrama:
        '   - xString  (String a converter)
        '   - xarray() (Array final com as informações)
        '   - Separador (Caracter referência para a separação dos campos pretendidos)
        ' devolve em xarray os valores extraidos da String Original
        '
        Dim Car As Integer   'contador
        Dim txt As String, CarP As Integer, CarAT As Integer, lenTxt As Integer
        Dim i As Integer
        '
        On Error GoTo TrataErro
        '
        ConverteString = ""
        '
        ' inicializa o array a devolver
        '
        For i = 0 To UBound(xarray)
            ' Arrays are reference types, so although xarray is passed ByVal, clearing and filling
            ' its elements changes the caller's array.
            xarray(i) = ""
        Next
        '
        ' inicia contador de posição na array
        CarP = 0
        '
        ' verifica a primeira posição do separador
        '
        CarAT = InStr(xString, Separador)
        '
        Car = 0
        '
        If CarAT > 0 Then
            '
            ' se existe o caracter
            '
            txt = xString
            '
            Do While (CarAT > 0) And (Car < UBound(xarray))
                '
                ' extrai a variável para o array
                '
                xarray(Car) = Left(txt, CarAT - 1)
                '
                lenTxt = Len(txt)
                '
                ' modifica o valor da Txt para tirar o grupo já extraido
                '
                txt = Mid(txt, CarAT + 1)
                '
                ' verifica se existe um segundo caracter
                '
                CarAT = InStr(txt, Separador)
                ' Splitting stops once the last slot is reached, and that slot gets the rest,
                ' separators included: "a;b;c;d" into an array with upper bound 2 gives "a", "b"
                ' and "c;d". Text with no separator lands whole in slot 0, and the function value
                ' is always "".
                Car = Car + 1
                '
            Loop
            '
            xarray(Car) = txt
            '
        Else
            '
            xarray(Car) = xString
            '
        End If
Sair:
        Exit Function

TrataErro:
        If MsgOk = 0 Then
            ' With MsgOk 0 errors go to ErrosWS.txt instead of a message box.
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " " & Err.Description)
        Else
            MsgBox(Err.Description)
        End If
        Resume Sair

    End Function

    Function LersisEventosPessoal(ByVal lngEvento As Long) As String
        Dim Tabela As New DataTable
        Dim ii As Integer
        Dim aux As String = ""


        Tabela = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Select sisEventosPessoal.NumeroEmpregado From sisEventosPessoal Where Evento = " & lngEvento)

        For ii = 0 To Tabela.Rows.Count - 1
            ' Builds a comma-separated list of the event's employees, rows 4 and 9 giving "4,9";
            ' with no rows the result is "0", so it is never empty.
            aux = aux & IIf(aux = "", "", ",") & Tabela.Rows(ii)("NumeroEmpregado")
        Next
        Tabela.Clear()
        LersisEventosPessoal = IIf(aux = "", "0", aux)

    End Function


    Function LersisEventosDatas(ByVal lngEvento As Long, ByRef dtDataInicio As Date, ByRef dtDataFim As Date) As Boolean
        Dim Tabela As New DataTable

        Tabela = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("Select sisEventos.DataInicio, sisEventos.DataFim From sisEventos Where sisEventos.Contador = " & lngEvento)

        If Tabela.Rows.Count > 0 Then
            ' Only non-null dates are copied, so the caller's values stay as passed when a column
            ' is null or the event is missing; the result is True either way.
            If Not IsDBNull(Tabela.Rows(0)("DataInicio")) Then dtDataInicio = Tabela.Rows(0)("DataInicio")
            If Not IsDBNull(Tabela.Rows(0)("DataFim")) Then dtDataFim = Tabela.Rows(0)("DataFim")
        End If
        Tabela.Clear()
        LersisEventosDatas = True

    End Function


    Function Imprimir_Reporte_de_Access2(ByVal NomeRelatorio As String, ByVal DescricaoRelatorio As String) As Boolean

        Dim ObjetoApp As Object

        Dim Apli As String
        Dim DirApli As String


        Imprimir_Reporte_de_Access2 = True

        ObjetoApp = CreateObject("Access.Application")

        ' The Access database is taken from the application directory stored in
        ' sisConfiguracaoGeral row Codigo=1.
        DirApli = LordaVex.FuncoesWeb.LerCampoTabela("sisConfiguracaoGeral", "DirAplicacao", "Codigo=1", "")
        Apli = DirApli & "\Cronos.mde"
        With ObjetoApp
            ' Opens the database non-exclusively through the workgroup file in the same directory.
            .OpenCurrentDatabase(Apli, False, "user=CronosInterno pwd=PASSWORD_PLACEHOLDER Wrkgrp=" & DirApli & "\Cronos.mdw")
            .Visible = True
            ' Without a view argument OpenReport uses the normal view, which sends the report
            ' straight to the printer. With no handler, errors reach the caller; otherwise the
            ' result is True.
            .DoCmd.OpenReport(NomeRelatorio)
        End With

    End Function


End Module
