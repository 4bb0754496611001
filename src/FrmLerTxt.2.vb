Option Strict Off
Option Explicit On
Imports WatchComm
Imports System.Device.Location
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.DAL.OLEDB
Partial Public Class frmLerTxt
	Inherits System.Windows.Forms.Form

    Private Declare Function GetTickCount Lib "kernel32" () As Long

    ''' <summary>
    ''' Runs when the form loads. It hides the window and checks that a punch file or an import file
    ''' is set, along with a place to write the data. It can open the web service, then reads every
    ''' punch file through LerPontoFicheiroTxt or passes the import file to ImportarDadosExternos. Z
    ''' is a progress marker that the Erro handler puts in its message; for example, an exception
    ''' inside MSSoapInit is reported with Z=4, because Z is set to 3 and then 4 just before that
    ''' call.
    ''' </summary>
    Private Sub frmLerTxt_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo Erro
        Dim Valores(100) As String
        Dim i As Integer
        Dim Z As Integer
        Dim CodigoErro As Integer
        Dim intEstaOpcao As Integer
        Dim intCodigoTabela As Integer
        Dim intNumeroficheiro As Integer
        Dim intTipoEvento As Integer
        Dim strSeparador As String
        Dim blnInserirEmpregado As Boolean
        Dim dtDataInicio As Date
        Dim dtDataFim As Date
        Dim lngEmpregadoFim As Long
        Dim lngEmpregadoIni As Long
        Dim LerSemFiltrarData As Object
        Dim LerNumerosNaoIdentificados As Object
        Dim BaseCronosLigada As Boolean
        Dim LigacaoWebOk As Boolean
        Dim strRet As String
        Dim realtiveSearchPath As String
        Dim SoftwareLerPonto As Object
        Dim ModuloObras As Boolean
        Dim ValoresMemo As String
        Dim strDataRef As String
        Dim strDataInicio As String
        Dim strDataFim As String
        Dim Resultado As String

        Me.Hide()
        Z = 1
        LerNumerosNaoIdentificados = False
        LerSemFiltrarData = False
        realtiveSearchPath = ""
        ' And binds tighter than Or, and comparisons bind tighter than Not. So this reads: a punch
        ' or import file is set, and either an Access base or a web address is set, or an SQL base
        ' is set together with a server or ODBC name. An SQL base name with no server and no ODBC
        ' name does not pass.
        If (Not FicheiroTXT = "" Or Not FicheiroImportacao = "") And (Not BaseAccessCronos = "" Or Not CronosWeb = "" Or Not BaseSqlCronos = "" And (Not strServidor = "" Or Not OdbcSql = "")) Then
            ' Processing stops here only when Dir finds neither configured file. The message is
            ' shown only when MsgOk is not 0.
            If Dir(FicheiroTXT) = "" And Dir(FicheiroImportacao) = "" Then
                If MsgOk <> 0 Then
                    MsgBox("Ficheiro não existente: " & FicheiroTXT, MsgBoxStyle.Information, "Aviso")
                End If
                GoTo terminar
            End If
            ' CBool(0) is False and CBool(-1) is True. LigacaoWebOk becomes True only after the
            ' service has answered the first configuration read; any error before that point ends
            ' the load through Erro.
            LigacaoWebOk = CBool(0)
            If CronosWeb <> "" Then
                ' The service address is the configured web base plus the WSDL path.
                ' LerPontoFicheiroTxt rebuilds the same string before each of its service calls.
                realtiveSearchPath = CronosWeb & "/cronosservice.asmx?wsdl"
                ' The SOAP client is created late-bound through CreateObject, so names such as
                ' LerCamposTabela and InserirPonto are only resolved at run time. Option Strict
                ' Off is what allows these calls on an Object.
                SoftwareLerPonto = CreateObject("MSSOAP.SoapClient30")
                Z = 3
                Z = 4
                SoftwareLerPonto.MSSoapInit(realtiveSearchPath, "", "", "")
                Z = 5
                Z = 6
                ' Makes the SOAP connector use the system proxy settings before the first real
                ' request is sent.
                SoftwareLerPonto.ConnectorProperty("EnableAutoProxy") = True
                Z = 7
                ' LerCamposTabela answers with field values joined by ";". The separators are
                ' stripped before the text is converted into the global dtDataUltimaRecolha, the
                ' cutoff below which punches are neither stored nor sent. An empty answer keeps
                ' the previous value.
                ValoresMemo = SoftwareLerPonto.LerCamposTabela("sisConfiguracaoGeral", "DataUltimaRecolha", "Codigo=1")
                If ValoresMemo <> "" Then
                    dtDataUltimaRecolha = StrTran(ValoresMemo, ";", "")
                End If
                If MsgOk = 2 Then
                    MsgBox("Data Ultima Recolha: " & dtDataUltimaRecolha)
                End If
                LigacaoWebOk = CBool(-1)
            End If
            On Error GoTo Erro
            ' A local Access or SQL base counts as connected as soon as its name is set; no
            ' connection is opened here.
            If BaseAccessCronos <> "" Then
                BaseCronosLigada = CBool(-1)
            ElseIf BaseSqlCronos <> "" Then
                BaseCronosLigada = CBool(-1)
            End If
            ' The punch file has priority: the import file is used only when FicheiroTXT is empty.
            ' Both paths need a local base or the web service to be available.
            If FicheiroTXT <> "" And (BaseCronosLigada Or LigacaoWebOk) Then
                ' These are range accumulators passed ByRef to LerPontoFicheiroTxt. There,
                ' lngEmpregadoFim fills the parameter that is only ever lowered, so from 99999999
                ' it ends as the smallest employee number read. lngEmpregadoIni fills the one that
                ' is only raised, so from 0 it ends as the largest.
                lngEmpregadoFim = 99999999
                lngEmpregadoIni = 0
                ' dtDataInicio starts at Now and is lowered to the earliest punch read. dtDataFim
                ' starts at Nothing, which is Date.MinValue, and is raised to the latest punch.
                ' Both span every file in the batch.
                dtDataInicio = Now
                dtDataFim = Nothing
                ' The module list is read from the local base when one is set, otherwise from the
                ' web service; the local read wins when both exist.
                If BaseCronosLigada = True Then
                    'Ver se existe Modulo de Obras
                    strModulo = LerCampoTabela("SisConfiguracaoGeral", "Aplicacao", "Codigo=1", "Cronos")
                ElseIf LigacaoWebOk = True Then
                    SoftwareLerPonto = CreateObject("MSSOAP.SoapClient30")
                    SoftwareLerPonto.mssoapinit(realtiveSearchPath)
                    strModulo = SoftwareLerPonto.LerCamposTabela("sisConfiguracaoGeral", "Aplicacao", "Codigo=1")
                    strModulo = Replace(strModulo, ";", "")
                End If
                ' Work-order handling is on when the application list contains "Obras" anywhere.
                ' LerPontoFicheiroTxt reads this flag again from the service when a clock id is
                ' set, and that value replaces the one passed here.
                ModuloObras = InStr(strModulo, "Obras") <> 0
                ' VerFicheiros fills Valores with the files to read. The loop treats Valores as a
                ' list that ends at the first empty slot, and handles each file in order with the
                ' same accumulators.
                RecolhaDados.VerFicheiros(FicheiroTXT, Valores, False)
                i = 0
                While Valores(i) <> ""
                    LerPontoFicheiroTxt(Valores(i), lngEmpregadoFim, lngEmpregadoIni, dtDataInicio, dtDataFim, LerNumerosNaoIdentificados, LerSemFiltrarData, dtDataUltimaRecolha, BaseCronosLigada, LigacaoWebOk, ModuloObras)
                    i = i + 1
                End While
                ' An event is posted only over the web, and only when lngEmpregadoIni, which now
                ' holds the largest employee number read, is above zero. That means at least one
                ' non-blank line carried a positive number.
                If LigacaoWebOk And lngEmpregadoIni > 0 Then
                    ' Erro2 covers only this call. It shows the error when MsgOk=2, clears
                    ' LigacaoWebOk and resumes at the next statement, so the load ends normally
                    ' even if the service refuses the event.
                    On Error GoTo Erro2
                    ' Only the date part is sent. A latest punch at 17:45 becomes just that day in
                    ' yyyy-MM-dd form, so the event covers whole days.
                    strDataRef = Format(Now, "yyyy-MM-dd")
                    strDataInicio = Format(dtDataInicio, "yyyy-MM-dd")
                    strDataFim = Format(dtDataFim, "yyyy-MM-dd")
                    Resultado = ""
                    SoftwareLerPonto = CreateObject("MSSOAP.SoapClient30")
                    SoftwareLerPonto.mssoapinit(realtiveSearchPath)
                    ' Type 13 is requested when the work-order module is on, 12 otherwise. The
                    ' range is sent as smallest employee number (now in lngEmpregadoFim) and then
                    ' largest (now in lngEmpregadoIni).
                    intTipoEvento = IIf(ModuloObras, 13, 12)
                    Resultado = SoftwareLerPonto.inserirEvento(intTipoEvento, 0, strDataRef, lngEmpregadoFim, lngEmpregadoIni, strDataInicio, strDataFim)
                    On Error GoTo Erro
                End If
            Else
                If FicheiroImportacao <> "" And (BaseCronosLigada Or LigacaoWebOk) Then
                    ' The option, table and file arguments are zeros and the separator is empty;
                    ' the returned row count is not used.
                    ImportarDadosExternos(FicheiroImportacao, 0, 0, 0, "", False)
                End If
            End If
        End If
terminar:
        Exit Sub

' Any error while Erro is armed ends the load. With MsgOk=2 it is shown with the progress marker;
' otherwise it is appended with a timestamp to ErrosWS.txt in the application directory.
Erro:
        '------------------------------------------------------------------------------------
        '   TRATAMENTO DE ERROS
        '------------------------------------------------------------------------------------
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (Form_Load): Linha:" & Z & Err.Description, _
                   MsgBoxStyle.Critical, "Erro")
        Else
            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & "  Linha:" & Z & " " & Err.Description)
        End If
        Exit Sub

Erro2:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (frmlerTxt) CronosWeb: " & CronosWeb & " " & Err.Description, _
                    MsgBoxStyle.Critical, "Erro")
        End If
        LigacaoWebOk = CBool(0)
        ' Execution continues after the failed service call, and On Error GoTo Erro is then
        ' restored by the next statement.
        Resume Next
    End Sub
	
    ''' <summary>
    ''' Reads one punch file line by line and parses each line with LerLinhaTxt1 or LerLinhaTxt2.
    ''' Each line is stored locally through GravaTabelaPonto and/or sent to the web service, and the
    ''' caller's ByRef employee and date ranges are widened. Only lines with a positive employee
    ''' number dated at or after dtDataUltimaRecolha are stored or sent, but every non-blank line
    ''' widens the ranges. The file is archived at the end unless an error was recorded. The return
    ''' value is always an empty string.
    ''' </summary>
    Function LerPontoFicheiroTxt(ByVal strFicheiroTXT As String, ByRef lngNumeroEmpregadoIni As Long, ByRef lngNumeroEmpregadoFim As Long, ByRef dtDataIni As Date, ByRef dtDataFim As Date, ByVal LerNumerosNaoIdentificados As Boolean, ByVal LerSemFiltrarData As Boolean, ByVal dtDataUltimaRecolha As Date, ByVal BaseCronosLigada As Boolean, ByVal LigacaoWebOk As Boolean, ByVal ModuloObras As Boolean) As String
        On Error GoTo Erro
        Dim strRet As String
        Dim Linha() As String
        Dim j As Integer
        Dim Z As Integer
        Dim CodigoErro As Long
        Dim lngNumeroRelogio As Long
        Dim lngNumeroEmpregado As Long
        Dim lngEmpregadoAnterior As Long
        Dim bytTipoMovimento As Byte
        Dim dtDataHora As Date
        Dim strSeparador As String
        Dim NumSeguenciaFicheiro As Integer
        Dim Resultado As String
        Dim strNumeroTransaccao As String
        Dim strDataInicio As String
        Dim strDataFim As String
        Dim strDataRef As String
        Dim DataHoraFormato As String
        Dim strEmissor As String
        Dim strOficina As String
        Dim strOrdemTrabalho As String
        Dim strFuncao As String
        Dim Arquiva As String
        Dim ValoresMemo As String
        Dim VersaoSt As Integer
        Dim strFicheiroArquivo As String
        Dim RetWS, CampoObras As String
        Dim CampoObras1 As String
        Dim CampoTabela As String
        Dim SoftwareLerPonto As Object
        Dim ConnLigacao As String
        Dim lngEmpregadoIniConfig, lngEmpregadoFimConfig As Long
        Dim ValidouNIConfig As Boolean
        Dim RetornoObras As String

        Dim lngItemRelogio As Long
        Dim lngRegistosLidos As Long
        Dim sonumeroAlfanumerico As Boolean
        Dim numerosAgrupados As String
        Dim ptFim As String
        Dim TempoRecolhaAnterior As Date
        Dim strFichTmp As String
        Dim realtiveSearchPath As String
        Dim ArquivoErros As String
        Dim strLinha As String
        Dim strLinhaLida As String

        RetWS = ""
        DataHoraFormato = ""
        strFichTmp = ""
        strEmissor = ""
        strNumeroTransaccao = ""
        ptFim = ".Txt"
        RetornoObras = ""
        LerPontoFicheiroTxt = ""
        ArquivoErros = ""
        strLinha = ""
        ' With an archive directory set, the input is first copied to a .Tmp name and the original
        ' is deleted; the rest of the function reads the .Tmp copy.
        If DirectoriaArquivo <> "" Then
            ' The extension is tested on the upper-cased path, so the .Tmp name is built from that
            ' upper-cased text. For example, c:\in\ponto.txt becomes C:\IN\PONTO.Tmp. ptFim keeps
            ' the original extension for archiving.
            If InStr(UCase(strFicheiroTXT), ".TXT") > 0 Then
                ptFim = ".Txt"
                strFichTmp = StrTran(UCase(strFicheiroTXT), ".TXT", ".Tmp")
            ElseIf InStr(UCase(strFicheiroTXT), ".DAT") > 0 Then
                ptFim = ".Dat"
                strFichTmp = StrTran(UCase(strFicheiroTXT), ".DAT", ".Tmp")
            End If
            ' A .Tmp file left from an earlier run is archived first, so the copy below does not
            ' overwrite punches that were never read.
            If Dir(strFichTmp) <> "" Then
                RecolhaDados.ArquivarFicheiro2(strFichTmp, Now, "", ptFim)
            End If
            FileCopy(strFicheiroTXT, strFichTmp)
            ' The original is deleted only once the copy exists. From here on strFicheiroTXT names
            ' the .Tmp file, and that is the file archived at the end.
            If Dir(strFichTmp) <> "" Then
                Kill(strFicheiroTXT)
                strFicheiroTXT = strFichTmp
            End If
        End If

        NumSeguenciaFicheiro = 0
        LerSemFiltrarData = False
        LerSemFiltrarData = False
        Z = 1
        CampoTabela = ""
        CampoObras = ""
        ' Splitting ";;" gives three empty strings, so Linha(0) to Linha(2) exist even if they are
        ' read before any line has been parsed.
        Linha = Split(";;", ";")
        ' There are two line layouts. When a local employee-number setting exists, CampoTabela
        ' holds eight layout settings joined by ";", in the order clock, employee, date/time,
        ' format, issuer, work order, workshop, phase; LerLinhaTxt1 addresses them by position.
        ' Otherwise, with a clock id and the web service, the layout for that clock type is
        ' fetched into CampoObras for LerLinhaTxt2. At most one of the two is non-empty.
        If FichNumeroEmpregado <> "" Then
            'Define e carrega a 1ª Configuração de Linha 
            CampoTabela = FichNumeroRelogio & ";" & FichNumeroEmpregado & ";" & FichDataHora & ";" & FichDataHoraFormato & ";" & FichEmissor & ";" & FichOrdemTrabalho & ";" & FichOficina & ";" & FichFase
        Else
            'Define e carrega a 2ª Configuração de Linha 
            If intIdRelogio <> 0 And LigacaoWebOk = True Then
                Z = 6
                realtiveSearchPath = CronosWeb & "/cronosservice.asmx?wsdl"
                SoftwareLerPonto = CreateObject("MSSOAP.SoapClient30")
                SoftwareLerPonto.mssoapinit(realtiveSearchPath)

                CampoObras = SoftwareLerPonto.LerCamposTabela("sisConfiguracaoRelogios", "NumeroRelogio,NumeroEmpregado,Data,FormatoData,Hora,Emissor,OrdemTrabalho,Oficina,Fase,Funcao", "TipoRelogio=" & CStr(intIdRelogio))
            End If
        End If
        ' The general configuration arrives as "Aplicacao;start card;end card;RelogiosSoPonto".
        ' Field 0 sets ModuloObras, replacing the caller's value. Fields 1 and 2 give the
        ' card-number range used to recognise work-order cards. Field 3, when present, goes into
        ' RetornoObras; a non-empty value lets the range test below be skipped.
        If intIdRelogio <> 0 And LigacaoWebOk = True Then
            realtiveSearchPath = CronosWeb & "/cronosservice.asmx?wsdl"
            SoftwareLerPonto = CreateObject("MSSOAP.SoapClient30")
            'Passa o Url para o objecto SoftwareLerPonto (inicia o objecto)

            SoftwareLerPonto.mssoapinit(realtiveSearchPath)
            'Ler Modulo
            CampoObras1 = SoftwareLerPonto.LerCamposTabela("SisConfiguracaoGeral", "Aplicacao,NumeroCartaoObrasInicio,NumeroCartaoObrasFim, RelogiosSoPonto", "Codigo=1")

            Linha = Split(CampoObras1, ";")

            'Ler Modulo
            If InStr(Linha(0), "Obras") = 0 Then
                ModuloObras = False
            Else
                ModuloObras = True
            End If
            lngEmpregadoIniConfig = Val(Linha(1))
            lngEmpregadoFimConfig = Val(Linha(2))
            If UBound(Linha) >= 3 Then
                RetornoObras = Linha(3)
            Else
                RetornoObras = ""
            End If
        End If
        Z = 8
        Dim f As Integer = FreeFile()
        ' Blank lines are skipped completely: they are not counted and do not change the previous
        ' employee.
        Using reader As New System.IO.StreamReader(strFicheiroTXT)

            Do While Not reader.EndOfStream
                strLinhaLida = reader.ReadLine()
                strLinha = strLinhaLida
                If strLinha <> "" Then
                    Z = 9
                    ' Since at most one layout string is set, exactly one parsing block runs per
                    ' line. This block runs when CampoTabela is set or no clock layout was
                    ' fetched; the block below runs when CampoObras is set. FichSeparador is a
                    ' shared setting, so the default chosen here stays for later lines and files.
                    If CampoTabela <> "" Or CampoObras = "" Then
                        If FichSeparador = "" Then
                            FichSeparador = ";"
                        End If
                        'VE se existe Separador para ler a linha de picagens em .txt        
                        Linha = Me.LerLinhaTxt1(strLinha, CampoTabela, FichSeparador)
                        ' Field 0 is read as the movement type, field 1 as the employee number and
                        ' field 2 as the date/time. Val turns a non-numeric employee field into 0,
                        ' and an employee of 0 is never stored or sent.
                        bytTipoMovimento = Val(Linha(0))
                        lngNumeroEmpregado = Val(Linha(1))
                        ' When field 2 is empty, the date from the previous line is kept.
                        If Linha(2) <> "" Then
                            dtDataHora = CDate(Linha(2))
                        End If

                        ' Optional trailing fields are read only when the parsed array is long
                        ' enough; shorter lines leave them empty instead of failing.
                        If UBound(Linha) >= 3 Then
                            DataHoraFormato = Linha(3)
                        Else
                            DataHoraFormato = ""
                        End If
                        If UBound(Linha) >= 4 Then
                            strFuncao = Linha(4)
                        Else
                            strFuncao = ""
                        End If
                        If UBound(Linha) >= 5 Then
                            strNumeroTransaccao = Linha(5)
                        Else
                            strNumeroTransaccao = ""
                        End If
                        If UBound(Linha) >= 6 Then
                            strOficina = Linha(6)
                        Else
                            strOficina = ""
                        End If
                        If UBound(Linha) >= 7 Then
                            strOrdemTrabalho = Linha(7)
                        Else
                            strOrdemTrabalho = ""
                        End If
                        If sonumeroAlfanumerico = True Then
                            strNumeroTransaccao = Linha(1)
                        End If
                    End If
                    ' The clock-layout path defaults to a comma separator when none is set.
                    If CampoObras <> "" Then
                        If FichSeparador = "" Then
                            FichSeparador = ","
                        End If
                        'Ver se existe Separador para ler a linha de picagens em .csv 
                        Linha = Me.LerLinhaTxt2(strLinha, CampoObras, FichSeparador)
                        bytTipoMovimento = Val(Linha(0))
                        lngNumeroEmpregado = Val(Linha(1))
                        ' Here the date is converted unconditionally. An empty or invalid value
                        ' raises an error that Erro records before resuming, which also keeps the
                        ' file from being archived.
                        dtDataHora = CDate(Linha(2))
                        If UBound(Linha) >= 3 Then
                            strEmissor = Linha(3)
                        Else
                            strEmissor = ""
                        End If
                        If UBound(Linha) >= 4 Then
                            strNumeroTransaccao = Linha(4)
                        Else
                            strNumeroTransaccao = ""
                        End If
                    End If

                    ' Local storage and web posting are independent: with both a local base and
                    ' the web service, a qualifying line goes to both.
                    If BaseCronosLigada = True And lngNumeroEmpregado > 0 And dtDataHora >= dtDataUltimaRecolha Then
                        ' With a five-character time format, seconds are dropped. Format produces
                        ' text ending in HH:mm, and assigning it back to the Date turns 08:15:42
                        ' into 08:15.
                        If Len(HoraFormato) = 5 Then
                            dtDataHora = Format(dtDataHora, "yyyy-MM-dd HH:mm")
                        End If
                        Call GravaTabelaPonto(Str(lngNumeroEmpregado), dtDataHora, bytTipoMovimento, lngItemRelogio, NumSeguenciaFicheiro, LerNumerosNaoIdentificados, False)
                    End If
                    If LigacaoWebOk = True And lngNumeroEmpregado > 0 And dtDataHora >= dtDataUltimaRecolha Then
                        Z = 10
                        RetWS = ""
                        ' This is the work-order card case. When the number read equals the
                        ' transaction field and a previous employee exists, the line is taken as a
                        ' card punched after an employee card. It is booked to that previous
                        ' employee with the card number as the order. For example, after a line
                        ' for employee 25, a line whose employee and transaction fields are both
                        ' 700 is sent as InserirPontoObra for employee 25, order 700.
                        If ModuloObras = True And lngEmpregadoAnterior > 0 And ((Val(strNumeroTransaccao) > 0) And lngNumeroEmpregado = Val(strNumeroTransaccao)) And RetornoObras <> "" Then
                            If lngNumeroEmpregado = Val(strNumeroTransaccao) Then
                                lngNumeroEmpregado = lngEmpregadoAnterior
                            End If
                            If lngNumeroEmpregado > 0 Then
                                '    'Grava Ponto Obra (WebService)
                                realtiveSearchPath = CronosWeb & "/cronosservice.asmx?wsdl"
                                SoftwareLerPonto = CreateObject("MSSOAP.SoapClient30")
                                'Passa o Url para o objecto SoftwareLerPonto (inicia o objecto)
                                SoftwareLerPonto.mssoapinit(realtiveSearchPath)
                                'Chama o Método (Função) "InserirPontoObra" do WebService
                                RetWS = SoftwareLerPonto.InserirPontoObra(intIdRelogio, lngNumeroEmpregado, Format(dtDataHora, "yyyy-MM-dd HH:mm"), bytTipoMovimento, 0, strNumeroTransaccao)
                            End If
                        Else
                            ' This is the second work-order case, which needs a clock id and a
                            ' positive transaction number. The line is accepted when RetornoObras
                            ' is non-empty, or when the number lies in the configured card range;
                            ' for example, 700 passes with a range of 500 to 999. With no previous
                            ' employee, nothing is sent and RetWS stays empty.
                            If ModuloObras = True And intIdRelogio > 0 And Val(strNumeroTransaccao) > 0 And (IIf(RetornoObras <> "", True, Val(strNumeroTransaccao) >= lngEmpregadoIniConfig And Val(strNumeroTransaccao) <= lngEmpregadoFimConfig)) Then
                                If lngEmpregadoAnterior > 0 Then
                                    If lngNumeroEmpregado = Val(strNumeroTransaccao) Then
                                        lngNumeroEmpregado = lngEmpregadoAnterior
                                    End If
                                    If lngNumeroEmpregado > 0 Then
                                        realtiveSearchPath = CronosWeb & "/cronosservice.asmx?wsdl"
                                        SoftwareLerPonto = CreateObject("MSSOAP.SoapClient30")
                                        'Passa o Url para o objecto SoftwareLerPonto (inicia o objecto)
                                        SoftwareLerPonto.mssoapinit(realtiveSearchPath)
                                        'Chama o Método (Função) "InserirPontoObra" do WebService
                                        RetWS = SoftwareLerPonto.InserirPontoObra(intIdRelogio, lngNumeroEmpregado, Format(dtDataHora, "yyyy-MM-dd HH:mm"), bytTipoMovimento, 0, strNumeroTransaccao)
                                    End If
                                End If
                            Else
                                ' Any other line is a plain attendance punch sent with
                                ' InserirPonto.
                                realtiveSearchPath = CronosWeb & "/cronosservice.asmx?wsdl"
                                SoftwareLerPonto = CreateObject("MSSOAP.SoapClient30")
                                'Passa o Url para o objecto SoftwareLerPonto (inicia o objecto)
                                SoftwareLerPonto.mssoapinit(realtiveSearchPath)
                                'Chama o Método (Função) "InserirPonto" do WebService
                                RetWS = SoftwareLerPonto.InserirPonto(lngNumeroEmpregado, Format(dtDataHora, "yyyy-MM-dd HH:mm"), bytTipoMovimento, 0)
                            End If
                        End If
                        ' The service replies with text; a reply containing "sucesso" needs
                        ' nothing more.
                        If InStr(1, RetWS, "sucesso") > 0 Then
                        Else
                            ' A reply containing "Erro: 2" leads to one retry. If the service
                            ' setting LerNumerosNaoIdentificados reads True or -1, a placeholder
                            ' Pessoal row "<number> não definido" is created with the punch date
                            ' as its admission date, and the punch is sent again. InStr returns a
                            ' position, which converts to True when it is not zero.
                            If InStr(1, RetWS, "Erro: 2") Then
                                Z = 11
                                realtiveSearchPath = CronosWeb & "/cronosservice.asmx?wsdl"
                                SoftwareLerPonto = CreateObject("MSSOAP.SoapClient30")
                                'Passa o Url para o objecto SoftwareLerPonto (inicia o objecto)
                                SoftwareLerPonto.mssoapinit(realtiveSearchPath)
                                ValoresMemo = StrTran(SoftwareLerPonto.LerCamposTabela("sisConfiguracaoGeral", "LerNumerosNaoIdentificados", "Codigo=1"), ";", "")
                                If InStr(1, ValoresMemo, "True") > 0 Or InStr(1, ValoresMemo, "-1") > 0 Then
                                    RetWS = SoftwareLerPonto.GravarDadosTabela("Pessoal", "NumeroEmpregado, Nome, Admissao", CStr(lngNumeroEmpregado) & ", '" & lngNumeroEmpregado & " não definido', '" & Format(dtDataHora, "yyyy-MM-dd") & "'")
                                    RetWS = SoftwareLerPonto.InserirPonto(lngNumeroEmpregado, Format(dtDataHora, "yyyy-MM-dd HH:mm"), bytTipoMovimento, 0)
                                End If
                            End If
                        End If
                        Z = 12
                        ' Any reply still containing "Erro", including a reply from the retry, is
                        ' appended to ErrosWS.txt with the parsed fields, issuer, transaction and
                        ' reply text.
                        If InStr(1, RetWS, "Erro") <> 0 Then
                            GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Linha(0) & "," & Linha(1) & "," & Linha(2) & "," & strEmissor & "," & strNumeroTransaccao & ", " & RetWS)
                            If MsgOk = 2 Then
                                MsgBox(RetWS, MsgBoxStyle.Critical, "Aviso")
                            End If
                        End If
                    End If
                    ' Ranges are widened for every non-blank line, including lines skipped by the
                    ' date cutoff or with employee 0. A line for employee 0 therefore pulls the
                    ' lower bound to 0.
                    If lngNumeroEmpregadoIni > lngNumeroEmpregado Then
                        lngNumeroEmpregadoIni = lngNumeroEmpregado
                    End If
                    If lngNumeroEmpregadoFim < lngNumeroEmpregado Then
                        lngNumeroEmpregadoFim = lngNumeroEmpregado
                    End If

                    If dtDataIni > dtDataHora Then
                        dtDataIni = dtDataHora
                    End If

                    If dtDataFim < dtDataHora Then
                        dtDataFim = dtDataHora
                    End If

                    ' When FicheiroTXTDestino is set, every non-blank line is also written there,
                    ' tab-separated, as employee, date/time and movement type.
                    If FicheiroTXTDestino <> "" Then
                        GravaLinha(FicheiroTXTDestino, Linha(1) & Chr(9) & Linha(2) & Chr(9) & Linha(0))
                    End If
                    lngRegistosLidos = lngRegistosLidos + 1
                    MostrarEvolucao("Registos lidos: (" & CStr(lngRegistosLidos) & ") Data: " & Format(dtDataHora, "dd-mm-yyyy hh:mm"))
                    ' After a work-order substitution, lngNumeroEmpregado already holds the
                    ' previous employee. Consecutive order cards therefore keep being booked to
                    ' the same employee.
                    lngEmpregadoAnterior = lngNumeroEmpregado
                End If
            Loop
        End Using
        ' The file is archived under the latest punch date only when no error was recorded.
        ' Otherwise the failure is logged through RegistaAccao and the .Tmp file stays where it
        ' is.
        If DirectoriaArquivo <> "" And ArquivoErros = "" Then
            Call RecolhaDados.ArquivarFicheiro2(strFicheiroTXT, dtDataFim, DirectoriaArquivo, ptFim)
        ElseIf ArquivoErros <> "" Then
            RegistaAccao("Cronos.Exe, Erro ao ler ficheiro: " & strFicheiroTXT & " " & ArquivoErros)
        End If

        Exit Function

' On each error, a message is shown when MsgOk=2 and the description is kept in ArquivoErros so
' the file is not archived. Execution then resumes after the failing statement, so later lines are
' still processed.
Erro:

        ' --------------------------------------------------------------------------------
        '  TRATAMENTO DE ERROS
        ' --------------------------------------------------------------------------------
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (LerPontoFicheiroTxt) linha: " & Z & " " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If
        ArquivoErros = "Erro: " & Err.Description
        Resume Next
Erro2:

        ' --------------------------------------------------------------------------------
        '  TRATAMENTO DE ERROS
        ' --------------------------------------------------------------------------------
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (LerPontoFicheiroTxt) CronosWeb: " & CronosWeb & " linha:" & CStr(Z) & " " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If
        ArquivoErros = "Erro: " & Err.Description
        LigacaoWebOk = CBool(0)
        Resume Next
    End Function

    Public Function ImportarDadosExternos(ByVal fileName As String, ByVal intEstaOpcao As Integer, ByVal intCodigoTabela As Integer, ByVal intNumeroficheiro As Integer, ByVal strSeparador As String, ByVal blnInserirEmpregado As Boolean) As Integer
        On Error GoTo errors
        Dim strSqlInsert As String
        Dim strSqlPesquisa As String
        Dim strSqlUpdate As String
        Dim CamposInsert(20) As String
        Dim Campos() As String
        Dim Res As New DataTable
        ImportarDadosExternos = 0
        Dim Reg As Integer
        Dim registos As Integer
        Dim strTabelaDestino As String
        Dim strCampos As String
        Dim ConnLigacao As String
        Dim strLinha As String
        Dim strCondicao As String

        Dim strCamposValores As String = ""
        Dim strCamposInsert As String
        Dim strCamposPesquisa As String
        Dim strCamposUpdate As String
        Dim strTabela As String
        Dim strCampoRef As String

        strCamposValores = ""
        strCamposInsert = ""
        strCamposPesquisa = ""
        strCamposUpdate = ""
        strTabela = ""
        strCampoRef = ""
        strCondicao = ""
        ReDim Campos(CInt(""))
        Dim i1 As Integer
        registos = 0
        i1 = 1
        Dim CSV As String
        Dim campo, campo1, campos1 As String
        Dim i As Integer
        ' Each pass resets the SQL fragments and handles table i1. An empty setting for that pass
        ' leaves strTabelaDestino empty, and the pass does nothing.
        Do
            strTabelaDestino = ""
            strCamposInsert = ""
            strCamposValores = ""
            strCamposPesquisa = ""
            strSqlPesquisa = ""
            strSqlUpdate = ""
            If i1 = 1 And FichTabela1Campos <> "" Then
                strTabelaDestino = Split(FichTabela1Campos, "|")(0)
                campos1 = Split(FichTabela1Campos, "|")(1)
                Campos = Split(campos1, ";")
                strCampoRef = Split(FichTabela1Campos, "|")(2)
            ElseIf i1 = 2 And FichTabela2Campos <> "" Then
                strTabelaDestino = Split(FichTabela2Campos, "|")(0)
                campos1 = Split(FichTabela2Campos, "|")(1)
                Campos = Split(campos1, ";")
                strCampoRef = Split(FichTabela2Campos, "|")(2)
            ElseIf i1 = 3 And FichTabela3Campos <> "" Then
                strTabelaDestino = Split(FichTabela3Campos, "|")(0)
                campos1 = Split(FichTabela3Campos, "|")(1)
                Campos = Split(campos1, ";")
                strCampoRef = Split(FichTabela3Campos, "|")(2)
            End If

            If strTabelaDestino <> "" Then
                For i = 0 To UBound(Campos)
                    ' Worked example:
                    ' "Pessoal|NumeroEmpregado=1;Nome=2;Situacao='0'|NumeroEmpregado" gives
                    ' columns "NumeroEmpregado, Nome, Situacao", values "'@1@', '@2@', 0" and the
                    ' search "NumeroEmpregado='@1@'". A column joins the search whenever its name
                    ' occurs anywhere in the reference text.
                    strCamposInsert = strCamposInsert & IIf(strCamposInsert <> "", ", ", "") & Split(Campos(i), "=")(0)
                    If InStr(Split(Campos(i), "=")(1), "'") <> 0 Then
                        strCamposValores = strCamposValores & IIf(strCamposValores <> "", ", ", "") & Split(Campos(i), "=")(1).Replace("'", "")
                        If InStr(strCampoRef, Split(Campos(i), "=")(0)) <> 0 Then
                            strCamposPesquisa = strCamposPesquisa & IIf(strCamposPesquisa = "", "", " And ") & Split(Campos(i), "=")(0) & "="
                            strCamposPesquisa = strCamposPesquisa & Split(Campos(i), "=")(1).Replace("'", "")
                        End If
                    Else
                        strCamposValores = strCamposValores & IIf(strCamposValores <> "", ", ", "") & "'@"
                        strCamposValores = strCamposValores & Split(Campos(i), "=")(1) & "@'"
                        If InStr(strCampoRef, Split(Campos(i), "=")(0)) <> 0 Then
                            strCamposPesquisa = strCamposPesquisa & IIf(strCamposPesquisa = "", "", " And ") & Split(Campos(i), "=")(0) & "=" & "'@"
                            strCamposPesquisa = strCamposPesquisa & Split(Campos(i), "=")(1) & "@'"
                        End If
                    End If
                Next
                strSqlInsert = "Insert Into " & strTabelaDestino & "(" & strCamposInsert & ") Values(" & strCamposValores & ")"
                If strCamposPesquisa <> "" Then
                    ' The search and update statements are built only when at least one column
                    ' matched the reference text.
                    strSqlPesquisa = " Select " & strCampoRef & " As Registo " & " From " & strTabelaDestino & " Where " & strCamposPesquisa
                    strSqlUpdate = "Update " & strTabelaDestino & " Set " & strCamposUpdate & " Where " & strCamposPesquisa
                End If

                If UCase(System.IO.Path.GetExtension(fileName)) = ".CSV" Then
                    ' registos is replaced on each pass, so the function returns the count for the
                    ' last table that was imported, not a total.
                    registos = ImportarficheiroCSV(fileName, strSqlInsert, strSqlPesquisa, strSqlUpdate, strTabelaDestino, strCamposInsert, strCamposValores)
                End If
            End If
            i1 = i1 + 1
        Loop While i1 <= 3
        ImportarDadosExternos = registos
        Exit Function
errors:
        ' --------------------------------------------------------------------------------
        '  TRATAMENTO DE ERROS
        ' --------------------------------------------------------------------------------
        Resume Next
    End Function
    Public Function ImportarficheiroCSV(ByVal strNomeFicheiro As String, ByVal strSqlInsert As String, ByVal strSqlPesquisa As String, ByVal strSqlUpdate As String, ByVal strTabelaDestino As String, ByVal strCampos As String, ByVal strValores As String) As Integer
        Dim strConexao As String
        Dim sql As String
        Dim da As System.Data.OleDb.OleDbDataAdapter
        Dim ds As New System.Data.DataSet
        Dim campos() As String
        Dim f, i As Integer
        Dim registo As String
        Dim tZero As String
        Dim campozero As Boolean
        Dim Sql1, Sql11 As String
        Dim campo As String
        Dim c As Long
        Dim sqlInsertferia As String
        Dim novonumeroRelogio As Integer
        Dim SoftwareLerPonto As Object
        Dim CampoTabela1 As Long
        Dim ConnLigacao As String
        Dim campo1, CamposInsert As String
        Dim campoRelogios As String
        Dim ValorReferencia As String
        Dim numeroTransaccao As String
        Dim numeroTabelasgravadas As Integer
        Dim NumeroEmpregado As Object, NumeroOrdemTrabalho As Long
        Dim InsertOK As Boolean
        Dim NumEmp, NumOrdTr As Long
        Dim EmpregadoAnterior, OrdemTrabAnterior As Long
        Dim Resultado As Long
        Dim CamposEmp() As String
        Dim CamposObr() As String
        Dim NumeroEmp As Object
        Dim NumeroEmpAnt As Long
        Dim NumeroOrdemTrab As String
        Dim Idrelogio As Integer
        Dim Oficina As String
        Dim ErroImp As String
        Dim Msg As String
        Dim realtiveSearchPath As String
        Dim Resultado1 As String
        Dim strSqlUpdatefinal As String
        Dim strSqlInsertfinal As String
        Dim strSqlPesquisafinal As String
        Dim strValoresfinal As String
        Dim cadeiaConexao As String
        ReDim campos(20)
        Msg = ""
        tZero = "0"
        'ver ocntrolo de erros  
        On Error GoTo Erro
        ' The data source is the file's folder and the file name is used as the table name, which
        ' is how the Jet text provider exposes a delimited file.
        ConnLigacao = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & System.IO.Path.GetDirectoryName(strNomeFicheiro) & ";Extended Properties='text;HDR=no;FMT=Delimited'"
        registo = "SELECT * FROM [" & System.IO.Path.GetFileName(strNomeFicheiro) & "]"
        da = New System.Data.OleDb.OleDbDataAdapter(registo, ConnLigacao)
        da.Fill(ds)
        Dim dv As System.Data.DataView
        dv = ds.Tables(0).DefaultView
        Dim strInsertArtigoObra As String
        Dim Empregado, Tmp As String

        Dim Linha As String
        Tmp = ";"
        ' Each row starts from fresh copies of the templates, so substitutions made for one row
        ' never carry into the next.
        For f = 0 To dv.Count - 1
            strValoresfinal = strValores
            Linha = dv.Item(f).Row(0).ToString
            ConverteString(Linha, campos, Tmp)
            strSqlInsertfinal = strSqlInsert
            strSqlPesquisafinal = strSqlPesquisa
            strSqlUpdatefinal = strSqlUpdate
            NumEmp = 0
            EmpregadoAnterior = NumeroOrdemTrabalho
            NumeroOrdemTrabalho = 0
            InsertOK = False
            For i = 0 To UBound(campos)
                ' Placeholders are 1-based: campos(0) fills @1@ and campos(1) fills @2@.
                campo1 = "@" & CStr(i + 1) & "@"
                campo = ""
                If InStr(strSqlInsertfinal, campo1) <> 0 Then
                    ' A placeholder marked "#@n@# yyyy-MM-dd HH:mm:ss" needs a date. The value is
                    ' reformatted and quoted; a value that is not a date sets InsertOK and leaves
                    ' the loop, so that row is not written.
                    If InStr(strSqlInsertfinal, "#" & campo1 & "# yyyy-MM-dd HH:mm:ss") <> 0 Then
                        If (IsDate(campos(i))) Then
                            campo1 = "#" & campo1 & "# yyyy-MM-dd HH:mm:ss"
                            Empregado = "'" & Format(CDate(campos(i)), "yyyy-MM-dd HH:mm:ss") & "'"
                            campo = "@" & CStr(i + 1) & "@"
                        Else
                            InsertOK = True
                            Exit For
                        End If
                    Else
                        ' An empty field becomes the SQL word Null, which replaces the quoted
                        ' placeholder so Null is not wrapped in quotes. Other values have each
                        ' apostrophe doubled; for example, a'b becomes a''b.
                        Empregado = IIf(campos(i) = "", "Null", campos(i).Replace("'", "''"))
                        InsertOK = Empregado = ""
                    End If
                    If Empregado = "Null" Then
                        strSqlInsertfinal = strSqlInsertfinal.Replace("'" & campo1 & "'", Empregado)
                        strSqlUpdatefinal = strSqlUpdatefinal.Replace("'" & campo1 & "'", Empregado)
                        strValoresfinal = strValoresfinal.Replace("'" & campo1 & "'", Empregado)
                    Else
                        strSqlInsertfinal = strSqlInsertfinal.Replace(campo1, Empregado)
                        strSqlUpdatefinal = strSqlUpdatefinal.Replace(campo1, Empregado)
                        strValoresfinal = strValoresfinal.Replace(campo1, Empregado)
                    End If
                    strSqlPesquisafinal = strSqlPesquisafinal.Replace(campo1, Empregado)
                    If InStr(strSqlInsertfinal, "#" & campo & "# yyyy-MM-dd") <> 0 Then
                        campo1 = "#" & campo & "# yyyy-MM-dd"
                        Empregado = "'" & Format(CDate(campos(i)), "yyyy-MM-dd") & "'"
                        strSqlInsertfinal = strSqlInsertfinal.Replace(campo1, Empregado)
                        strSqlPesquisafinal = strSqlPesquisafinal.Replace(campo1, Empregado)
                        strSqlUpdatefinal = strSqlUpdatefinal.Replace(campo1, Empregado)
                        strValoresfinal = strValoresfinal.Replace(campo1, Empregado)
                    End If
                End If
            Next i
            If InsertOK = False Then
                'ver se existe o empregado
                If NumEmp > 0 Then
                    ' When NumEmp is positive and no matching Pessoal row exists, a placeholder
                    ' row "<n> N/Definido" is inserted.
                    If LigacaoFastOLEDB.FastExecScalar("Select Pessoal.NumeroEmpregado From Pessoal Where Pessoal.NumeroEmpregado=" & CStr(NumEmp)) & "" = "" Then
                        Resultado = LigacaoFastOLEDB.FastExecNonQuery("Insert Into Pessoal(NumeroEmpregado, Nome) Values(" & CStr(NumEmp) & ", '" & LTrim(Str(NumEmp)) & " N/Definido')")
                    End If
                End If
                'ver se existe a Obra
                If NumeroOrdemTrabalho > 0 Then
                    'Trata a obra (existe ou não existe a criar).
                    NumeroOrdemTrab = LigacaoFastOLEDB.FastExecScalar("Select str(Obras.Emissor) + ';' + str(Obras.OrdemTrabalho) + ';' + Obras.Oficina From Obras Where Obras.OrdemTrabalho=" & CStr(NumeroOrdemTrabalho)) & ""

                    ' A missing work order is created with the clock id as issuer, workshop '0'
                    ' and description "<n> N/Definida". Otherwise its stored issuer and workshop,
                    ' read as "issuer;order;workshop", replace the zero defaults in the insert and
                    ' update statements.
                    If NumeroOrdemTrab = "" Then
                        Resultado = LigacaoFastOLEDB.FastExecNonQuery("Insert Into Obras(Emissor, OrdemTrabalho, Oficina, Descricao, Situacao) Values(" & CStr(Idrelogio) & ", " & CStr(NumeroOrdemTrabalho) & ", '" & tZero & "', '" & LTrim(Str(NumeroOrdemTrabalho)) & " N/Definida', 0)")
                    Else
                        Idrelogio = Split(NumeroOrdemTrab, ";")(0)
                        tZero = Split(NumeroOrdemTrab, ";")(2)
                        If Idrelogio > 0 Or tZero <> "0" Then
                            strSqlInsertfinal = strSqlInsertfinal.Replace("0, " & CStr(NumeroOrdemTrabalho) & ", '0'", Str(Idrelogio) & ", " & CStr(NumeroOrdemTrabalho) & ", '" & tZero & "'")
                            If Idrelogio <> 0 Then
                                strSqlUpdatefinal = strSqlUpdatefinal.Replace("Emissor=0", "Emissor=" & CStr(Idrelogio)) ' corrigir consoante o emissor selecionado.
                            End If
                            If tZero <> "0" Then
                                strSqlUpdatefinal = strSqlUpdatefinal.Replace("Oficina='0'", "Oficina='" & tZero & "'")
                            End If
                        End If
                    End If
                End If
                ' Only the destination table, column list and substituted value list are sent; a
                ' reply of "Ok" counts as one stored row.
                If Msg = "" Then
                    'Grava TabelaDestino
                    Resultado = 0
                    Resultado1 = Funcoes.GravarDadosTabelaWeb(strTabelaDestino, strCampos, strValoresfinal, CronosWeb)
                    If Resultado1 = "Ok" Then
                        Resultado = 1
                    End If
                    numeroTabelasgravadas = numeroTabelasgravadas + Resultado
                Else
                    ' Otherwise Msg is written to a .Err file named after the CSV.
                    GravaLinha(strNomeFicheiro.Replace(".csv", ".Err"), Msg)
                End If
            End If
        Next
        ImportarficheiroCSV = numeroTabelasgravadas
        Exit Function
' On the first error the remaining rows are abandoned: the error is logged to ErrosWS.txt and the
' count so far is returned.
Erro:
        ErroImp = Err.Description
        On Error Resume Next
        GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " ImportarficheiroCSV " & strNomeFicheiro & " " & ErroImp)
        ImportarficheiroCSV = numeroTabelasgravadas
    End Function
	
    ''' <summary>
    ''' Parses one punch line into an array whose positions follow strConfiguracaoLinha1, with
    ''' position 1 for the employee, 2 for the date/time, and optional fields after that. The result
    ''' is untyped: either a split of the line itself, or the layout array with extracted values
    ''' written into it. When no branch assigns it, the result is an empty string.
    ''' </summary>
    Function LerLinhaTxt1(ByVal strLinha As String, ByVal strConfiguracaoLinha1 As String, ByVal FichSeparador As String)
        On Error GoTo Erro
        Dim i As Integer
        Dim Linhas() As String
        Dim Resto() As String
        Dim Config() As String
        Dim Config1() As String
        Dim Z As Integer
        Dim intTam As Integer
        Dim strArgumento As Object
        Dim opcao As String
        Dim CampoConfig() As String
        LerLinhaTxt1 = ""
        ' The separator setting may hold the literal text CHR(9), meaning tab-separated lines.
        ' FichNumeroRelogio, FichNumeroEmpregado and FichDataHora then give 1-based column
        ' numbers; for example, "2" copies column index 1 into position 1. All other positions
        ' keep their layout text.
        If UCase(FichSeparador) = "CHR(9)" Then 'Separador tabs
            FichSeparador = Chr(9)
            Config = Split(strConfiguracaoLinha1, ";")
            ' Ler Separador tabs
            'Separador Tabs
            CampoConfig = Split(strLinha, FichSeparador)
            If FichNumeroRelogio <> "" Then
                Config(0) = CampoConfig(Val(FichNumeroRelogio) - 1)
            End If
            If FichNumeroEmpregado <> "" Then
                Config(1) = CampoConfig(Val(FichNumeroEmpregado) - 1)
            End If
            If FichDataHora <> "" Then
                Config(2) = CampoConfig(Val(FichDataHora) - 1)
            End If
            LerLinhaTxt1 = Config
        ElseIf FichSeparador <> "" Then
            ' The line is split on commas first. If that gives a single piece, it is split on the
            ' configured separator, and only when that also gives one piece is the line treated as
            ' fixed-width.
            LerLinhaTxt1 = Split(strLinha, ",")
            If UBound(LerLinhaTxt1) = 0 Then LerLinhaTxt1 = Split(strLinha, FichSeparador)
            Dim lngUBound As Integer = UBound(LerLinhaTxt1)
            If lngUBound = 0 Then
                'Separador , ou ;
                Config1 = Split(strConfiguracaoLinha1, ";")
                Config = Split(strConfiguracaoLinha1, ";")
                ' Each layout entry "start,length" is cut from the line with Mid. ValidarParametro
                ' allows sums, so "10+2,8" takes 8 characters from position 12. Position 3 is a
                ' date format used to rebuild position 2. Position 4 adds a time only while
                ' position 2 is at most 10 characters, that is, still a bare date.
                For Z = 0 To UBound(Config1)
                    If Config1(Z) <> "" Then
                        Linhas = Split(Config1(Z), ",")

                        If UBound(Linhas) > 0 Then
                            Linhas(0) = ValidarParametro(Linhas(0))
                            Linhas(1) = ValidarParametro(Linhas(1))
                            Config(Z) = Mid(strLinha, Val(Linhas(0)), Val(Linhas(1)))
                        End If
                        If Z = 3 And Config(2) <> "" Then
                            Config(2) = Refeicoes.ConverteData(Config(2), Config(Z), Date.MinValue)
                        ElseIf Z = 4 And Config(2) <> "" And Len(Config(2)) <= 10 Then
                            Config(2) = Config(2) & " " & Refeicoes.ConverteHora(Config(Z))
                        End If
                    End If
                Next
                LerLinhaTxt1 = Config
            End If
        Else
            ' With no separator, the line is always fixed-width. Here the format entry is cleared
            ' after use, and the time is added only when position 4 was actually extracted, so
            ' that it differs from its layout text.
            If strConfiguracaoLinha1 <> "" Then
                Config1 = Split(strConfiguracaoLinha1, ";")
                Config = Split(strConfiguracaoLinha1, ";")
                For Z = 0 To UBound(Config1)
                    If Config1(Z) <> "" Then

                        Linhas = Split(Config1(Z), ",")
                        If UBound(Linhas) > 0 Then
                            Linhas(0) = ValidarParametro(Linhas(0))
                            Linhas(1) = ValidarParametro(Linhas(1))
                            Config(Z) = Mid(strLinha, Val(Linhas(0)), Val(Linhas(1)))

                        End If
                        If Z = 3 Then
                            Config(2) = Refeicoes.ConverteData(Config(2), Config(Z), Date.MinValue)
                            Config(Z) = ""
                        ElseIf Z = 4 And Config1(Z) <> Config(Z) Then
                            Config(2) = Config(2) & " " & Refeicoes.ConverteHora(Config(Z))
                        Else

                        End If
                    End If
                Next
                LerLinhaTxt1 = Config
            End If
        End If
        Exit Function
' Errors are shown when MsgOk=2 and execution resumes at the next statement. For example, a tab
' line with too few columns leaves that position holding its layout text.
Erro:
        ' --------------------------------------------------------------------------------
        '  TRATAMENTO DE ERROS
        ' --------------------------------------------------------------------------------
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (LerLinhaTxt) '" & strLinha & "':  " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If
        Resume Next
        '----------------------------------------------------------------------------------------
Erro2:

        ' --------------------------------------------------------------------------------
        '  TRATAMENTO DE ERROS
        ' --------------------------------------------------------------------------------
        MsgBox("Erro imprevisto em (LerLinhaTxt) '" & strLinha & "' CronosWeb: " & CronosWeb & " " & Err.Description, MsgBoxStyle.Critical, "Erro")
    End Function
	
    ''' <summary>
    ''' Does the same parsing as LerLinhaTxt1, for the per-clock layout fetched from the service,
    ''' with two differences. A delimited line is split only on commas, never on the configured
    ''' separator. In fixed-width mode, the time from position 4 is always added to position 2.
    ''' </summary>
    Function LerLinhaTxt2(ByVal strLinha As String, ByVal strConfiguracaoLinha2 As String, ByVal FichSeparador As String)
 
        On Error GoTo Erro
        Dim i As Integer
        Dim Linhas() As String
        Dim Resto() As String
        Dim Config() As String
        Dim Config1() As String
        Dim Z As Integer
        Dim intTam As Integer
        Dim strArgumento As Object
        Dim opcao As String
        Dim CampoConfig() As String

        LerLinhaTxt2 = ""
        If UCase(FichSeparador) = "CHR(9)" Then 'Separador tabs
            FichSeparador = Chr(9)
            Config = Split(strConfiguracaoLinha2, ";")
            ' Ler Separador tabs
            'Separador Tabs
            CampoConfig = Split(strLinha, FichSeparador)
            If FichNumeroRelogio <> "" Then
                Config(0) = CampoConfig(Val(FichNumeroRelogio) - 1)
            End If
            If FichNumeroEmpregado <> "" Then
                Config(1) = CampoConfig(Val(FichNumeroEmpregado) - 1)
            End If
            If FichDataHora <> "" Then
                Config(2) = CampoConfig(Val(FichDataHora) - 1)
            End If
            LerLinhaTxt2 = Config
        Else
            'Separador , ou ;
            LerLinhaTxt2 = Split(strLinha, ",")
            Dim lngUBound As Integer = UBound(LerLinhaTxt2)
            If lngUBound = 0 Then
                Config1 = Split(strConfiguracaoLinha2, ";")
                Config = Split(strConfiguracaoLinha2, ";")
                For Z = 0 To UBound(Config1)
                    If Config1(Z) <> "" Then
                        Linhas = Split(Config1(Z), ",")
                        If UBound(Linhas) > 0 Then
                            Linhas(0) = ValidarParametro(Linhas(0))
                            Linhas(1) = ValidarParametro(Linhas(1))
                            Config(Z) = Mid(strLinha, Val(Linhas(0)), Val(Linhas(1)))

                        End If
                        If Z = 3 Then
                            Config(2) = Refeicoes.ConverteData(Config(2), Config(Z), Date.MinValue)
                        ElseIf Z = 4 Then
                            Config(2) = Config(2) & " " & Refeicoes.ConverteHora(Config(Z))
                        End If
                    End If
                Next
                LerLinhaTxt2 = Config
            End If
        End If
        Exit Function
Erro:
        ' --------------------------------------------------------------------------------
        '  TRATAMENTO DE ERROS
        ' --------------------------------------------------------------------------------
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (LerLinhaTxt) '" & strLinha & "':  " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If
        Resume Next
        '----------------------------------------------------------------------------------------
Erro2:

        ' --------------------------------------------------------------------------------
        '  TRATAMENTO DE ERROS
        ' --------------------------------------------------------------------------------
        MsgBox("Erro imprevisto em (LerLinhaTxt) '" & strLinha & "' CronosWeb: " & CronosWeb & " " & Err.Description, MsgBoxStyle.Critical, "Erro")
    End Function

    ''' <summary>
    ''' Turns a layout number into a value, summing the parts of an expression joined by "+": "10+2"
    ''' gives 12 and "7" gives 7. Val ignores trailing non-digits and gives 0 for empty text.
    ''' </summary>
    Function ValidarParametro(ByVal strParametro As String)
        Dim i As Integer
        Dim Campos() As String
        If InStr(1, strParametro, "+") Then
            Campos = Split(strParametro, "+")
            ValidarParametro = 0
            For i = 0 To UBound(Campos)
                ValidarParametro = ValidarParametro + Val(Campos(i))
            Next
        Else
            ValidarParametro = Val(strParametro)
        End If
    End Function
	
	''' <summary>
	''' Minimizing hides the window and records that state in LogExecucao_Hide.
	''' </summary>
	Private Sub Form_Resize()
		'Minimizar para o tabuleiro
		
		On Error Resume Next
		

        If Me.WindowState = System.Windows.Forms.FormWindowState.Minimized Then
            Me.Hide()
			LogExecucao_Hide = True
        End If
		
	End Sub
	
	''' <summary>
	''' Button values 1 and 2 both lead to the same Form_Unload call; any other value does nothing.
	''' </summary>
	Private Sub sysTray_MouseDown(ByVal Index As Integer, ByVal Button As Integer, ByVal Id As Long)
		
		Select Case Button
			
			Case 2
				
				Call Form_Unload(0)
			Case 1
				
				Call Form_Unload(0)
		End Select

    End Sub
    ''' <summary>
    ''' Runs pending events at most once per period. It reads the sisEventos rows, performs the
    ''' action for each event type, and deletes the rows that are finished.
    ''' </summary>
    Private Sub Timer_Timer()

        On Error GoTo Error_Handler

        Dim reposicao As Double
        Dim nTimer2 As Long
        Dim Res As New DataTable
        Dim terminar_registo As Boolean
        Dim blnResultado As Boolean
        Dim i As Integer
        Dim sql As String
        Dim eventos As String
        eventos = ""

        ' If the clock has moved back, the reference time is reset so the elapsed count never
        ' turns negative.
        If Now < dtTime2 Then dtTime2 = Now
        nTimer2 = DateDiff(Microsoft.VisualBasic.DateInterval.Second, dtTime2, Now)

        ' Only the seconds part of dtPeriodicidadeEventos is used, so the period lies between 0
        ' and 59 seconds. A value of 00:00:30, for example, runs the events once 30 seconds have
        ' passed.
        If nTimer2 >= Second(dtPeriodicidadeEventos) Then
            dtTime2 = Now
            ' In SQL, And binds tighter than Or, so type 14 rows are selected even when they fail
            ' strFiltroEventos or have null ranges.
            sql = "Select Contador As Evento, NumeroEmpregado, Data, TipoEvento, EmpregadoIni, EmpregadoFim, DataInicio, DataFim, Parametros From sisEventos Where " & strFiltroEventos & " And (Not EmpregadoIni Is Null And Not EmpregadoFim Is Null And Not DataInicio Is Null And Not DataFim Is Null) Or sisEventos.TipoEvento=14"
            Res = LigacaoFastOLEDB.FastExecReader(sql)
            i = 0
            Do While i < Res.Rows.Count
                ' eventos holds a status text for the current type, used in the WelnoLia.Ini
                ' progress line.
                If Res.Rows(i)("TipoEvento") = 11 Then
                    eventos = "Execução do evento 11, 'Recolha do ponto' em curso"
                ElseIf Res.Rows(i)("TipoEvento") = 12 Then
                    eventos = "Proc. ponto entre " & Res.Rows(i)("DataInicio") & " e " & Res.Rows(i)("DataFim")
                ElseIf Res.Rows(i)("TipoEvento") = 13 Then
                    eventos = "Proc. obras entre " & Res.Rows(i)("DataInicio") & " e " & Res.Rows(i)("DataFim")
                ElseIf Res.Rows(i)("TipoEvento") = 14 Or Res.Rows(i)("TipoEvento") = 15 Then
                    eventos = "Execução do evento " & Res.Rows(i)("TipoEvento") & ", 'verificação' em curso"
                End If
                ' By default a row is deleted after handling. Types 13 and 16 jump straight to the
                ' cleanup and are deleted with no action; type 14 keeps its row.
                terminar_registo = True
                If Res.Rows(i)("TipoEvento") = 11 Then
                ElseIf Res.Rows(i)("TipoEvento") = 12 Then
                    MostrarEvolucao("Proc. emp. entre: " & Res.Rows(i)("EmpregadoIni") & " e " & Res.Rows(i)("EmpregadoFim") & " Período " & Res.Rows(i)("DataInicio") & " a " & Res.Rows(i)("DataFim"))
                    ' Type 12 processes attendance for the employee and date range stored in the
                    ' row, passing the event number.
                    Call Processamento.ProcessamentoPonto(False, Res.Rows(i)("EmpregadoIni"), Res.Rows(i)("EmpregadoFim"), Res.Rows(i)("DataInicio"), Res.Rows(i)("DataFim"), Res.Rows(i)("Evento"), "")
                ElseIf Res.Rows(i)("TipoEvento") = 13 Then
                    GoTo proximo_evento
                ElseIf Res.Rows(i)("TipoEvento") = 14 Then
                    ' blnResultado is set only here and keeps its value for the later rows of the
                    ' same pass, so the progress line may also be written for rows of other types.
                    blnResultado = RecolhaDados.PontoPrevisto(Res.Rows(i)("Evento") + 1)
                    terminar_registo = False
                ElseIf Res.Rows(i)("TipoEvento") = 15 Then
                    terminar_registo = True
                ElseIf Res.Rows(i)("TipoEvento") = 16 Then
                    GoTo proximo_evento
                ElseIf Res.Rows(i)("TipoEvento") = 17 Then
                    MostrarEvolucao("Acerto picagens (Início/fim do Dia). Aguarde...")
                    ' Type 17 adjusts start-of-day and end-of-day punches for the row's employee
                    ' and date range.
                    Call RecolhaDados.VerHoraInicioFimDia(Res.Rows(i)("EmpregadoIni"), Res.Rows(i)("EmpregadoFim"), Res.Rows(i)("DataInicio"), Res.Rows(i)("DataFim"), Res.Rows(i)("Evento"))
                End If
proximo_evento:
                If DirectoriaAplicacao <> "" And blnResultado = True Then
                    GravaLinha(DirectoriaAplicacao & "\WelnoLia.Ini", "resultado=" & reposicao & " " & Now & " " & eventos)
                    dtTimeUltimaAccao = Now
                End If
                ' When a row is finished, the current time is recorded in FixaTiposEventos for
                ' that event type and the row is deleted by its Contador.
                If terminar_registo = True Then
                    AlteraCampoTabela("FixaTiposEventos", "UltimaExecucao", "'" & Format(Now, "yyyy-MM-dd HH:mm") & "'", "TipoEvento=" & Res.Rows(i)("TipoEvento")) 'actualiza a ultima execução
                    LigacaoFastOLEDB.FastExecNonQuery("Delete From sisEventos Where Contador=" & Res.Rows(i)("Evento"))
                End If
                i = i + 1
            Loop
            Res.Clear()
            ' A heartbeat is appended to WelnoLia.Ini at most once an hour. When no heartbeat is
            ' due and IntOperacao equals 33, the application is closed through Form_Unload.
            If DirectoriaAplicacao <> "" And DateDiff(Microsoft.VisualBasic.DateInterval.Hour, dtTimeUltimaAccao, Now) >= 1 Then
                GravaLinha(DirectoriaAplicacao & "\WelnoLia.Ini", Now & " Execução de eventos. ")
                dtTimeUltimaAccao = Now
            Else
                If IntOperacao = 33 Then
                    Call Form_Unload(0)
                End If
            End If
        End If
        Exit Sub
' An error ends the current tick after a line is written to ErrosWS.txt; the next tick starts
' normally.
Error_Handler:
        Call GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", "WelnoLia, LerTxt() " & Now & " " & Err.Description)

    End Sub
	
    ''' <summary>
    ''' Closing takes two calls. The first sets sair, asking the user unless IntOperacao is 33, and
    ''' calls itself. The second, with sair set, deletes WelnoLia.Ini if present and ends the
    ''' application. Errors are ignored.
    ''' </summary>
    Private Sub Form_Unload(ByVal Cancel As Integer)
        On Error GoTo Erro

        Dim Result As Long
        If sair = False Then
            If IntOperacao = 33 Then
                sair = True
                Call Form_Unload(0)
            Else

                If MsgBox("Deseja Sair da Aplicação?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Sair") = MsgBoxResult.Yes Then
                    sair = True
                    Call Form_Unload(0)
                Else
                    Cancel = True
                End If
            End If
        Else
            ' Dir returns the bare file name when the file exists, so comparing it with
            ' "WelnoLia.Ini" tests whether the file is present.
            If Dir(DirectoriaAplicacao & "\WelnoLia.Ini") = "WelnoLia.Ini" Then
                Kill(DirectoriaAplicacao & "\WelnoLia.Ini")
            End If
            System.Windows.Forms.Application.Exit()
        End If
        Exit Sub
Erro:
        Resume Next
    End Sub

    ''' <summary>
    ''' Each call in this file passes a progress text; the result is always an empty string.
    ''' </summary>
    Public Function MostrarEvolucao(ByVal Msg As String)
        Dim intTimer1 As Long
        MostrarEvolucao = ""
        intTimer1 = DateDiff(Microsoft.VisualBasic.DateInterval.Second, dtTime, Now)

    End Function

End Class
