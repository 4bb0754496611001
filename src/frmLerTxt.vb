Partial Public Class frmLerTxt
Inherits System.Windows.Forms.Form

    Dim LogExecucao_Hide As Boolean

    Private dtTime2 As DateTime
    Private dtTimeUltimaAccao As DateTime
    Private sair As Boolean
    Private strAccao As String
    Private strFiltroEventos As String
    Private dtPeriodicidadeEventos As DateTime

    Private dtTime As DateTime

    Private Declare Function GetTickCount& Lib "kernel32" ()

    ''' <summary>
    ''' Runs once when the form loads and picks one of three routes. The first reads clock text
    ''' files, the second imports a CSV file, and the third reads the collection table of a SQL
    ''' server through LerPontoServCom_Net. The first two run only when a source file is set,
    ''' BaseSql is empty and a Cronos target is configured. Every failure on the main path jumps to
    ''' LerTxt_Err, which reports the last lngErro step reached and then leaves.
    ''' </summary>
    Private Sub frmLerTxt_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error GoTo LerTxt_Err
        Dim dtData As DateTime
        Dim dtHoraFormato As DateTime
        Dim strFicheiroTXT(100) As String
        Dim lngErro As Integer
        Dim i As Integer
        Dim LerSemFiltrarData As Object
        Dim LerNumerosNaoIdentificados As Object
        Dim bytTipoMarcacao As Integer
        Dim BaseCronosLigada As Boolean
        Dim ModuloObras As Boolean
        Dim FicheiroWebOk As Boolean
        Dim objCronosWeb
        Dim CronosWebService As String = ""
        Dim lngNumRegs As Long
        Dim strTmp As String
        Dim lngBaseSqlErro As Long

        ' Starts minimized so the reading runs in the background; progress still goes to the
        ' Dados0 and Dados1 text boxes through MostrarEvolucao.
        Me.WindowState = FormWindowState.Minimized
        ' lngErro is a step marker only: the error handler prints it, so a maintainer can see
        ' which block was reached before the failure.
        lngErro = 1

        ' Both flags stay False on this path and are passed unchanged into LerPontoFicheiroTxt for
        ' every file.
        LerSemFiltrarData = False
        LerNumerosNaoIdentificados = False

        ' VB gives And a higher priority than Or, so the inner test groups as BaseSqlCronos <> ""
        ' And (strServidor <> "" Or OdbcSql <> ""). An SQL Cronos base therefore counts only with
        ' a server or ODBC name, while BaseAccessCronos or CronosWeb alone is enough.
        If (FicheiroTXT <> "" Or FicheiroImportacao <> "") And BaseSql = "" And (BaseAccessCronos <> "" Or CronosWeb <> "" Or BaseSqlCronos <> "" And (strServidor <> "" Or OdbcSql <> "")) Then
            ' Dir returns an empty string for a path that matches no file, so the run stops only
            ' when neither the clock file nor the import file exists.
            If Dir(FicheiroTXT) = "" And Dir(FicheiroImportacao) = "" Then
                ' MsgOk controls dialogs: any nonzero value shows this notice, while the
                ' diagnostic and error boxes elsewhere appear only when MsgOk is 2.
                If MsgOk <> 0 Then
                    MsgBox("Ficheiro não existente: " & FicheiroTXT, vbInformation, "Aviso")
                End If
                GoTo SaidaLerTXT
            End If

            FicheiroWebOk = False

            ' Builds the WSDL address by appending the service path to CronosWeb and creates a
            ' late-bound MSSOAP 3.0 client, so every later call on objCronosWeb is resolved at run
            ' time.
            If CronosWeb <> "" Then
                CronosWebService = CronosWeb & "/cronosservice.asmx?wsdl"
                objCronosWeb = CreateObject("MSSOAP.SoapClient30")
                lngErro = 3
                lngErro = 4
                objCronosWeb.MSSoapInit(CronosWebService, "", "", "")
                lngErro = 5
                lngErro = 6
                ' Turns on automatic proxy detection for the SOAP connector before the first real
                ' request.
                objCronosWeb.ConnectorProperty("EnableAutoProxy") = True
                lngErro = 7
                ' The service returns the requested fields joined by ';' (other callers split on
                ' it), so the separator is removed before the text is converted into the last
                ' collection date.
                strTmp = objCronosWeb.LerCamposTabela("sisConfiguracaoGeral", "DataUltimaRecolha", "Codigo=1")
                If strTmp <> "" Then
                    dtDataUltimaRecolha = LordaVex.FuncoesWeb.StrTran(strTmp, ";", "", 0, 0)
                End If

                If MsgOk = 2 Then MsgBox("Data Ultima Recolha: " & dtDataUltimaRecolha)

                ' Reached only if the SOAP set-up and the first read both succeeded, because any
                ' exception before this jumps to LerTxt_Err and skips the file-reading branch
                ' entirely.
                FicheiroWebOk = True
            End If

            On Error GoTo LerTxt_Err

            ' Only checks configuration: no connection is opened here, so BaseCronosLigada means
            ' "a local Cronos base is configured", not "reachable".
            If BaseAccessCronos <> "" Then
                BaseCronosLigada = True
            Else
                If BaseSqlCronos <> "" Then
                    BaseCronosLigada = True
                    If BaseCronosLigada Then

                    End If
                End If
            End If

            ' The text-file branch needs a file setting and at least one destination, either the
            ' local base or the web service that was just initialised.
            If FicheiroTXT <> "" And (BaseCronosLigada Or FicheiroWebOk) Then
                ' These two values are passed by reference as the lowest and highest card number,
                ' so they start at extremes that the first record always replaces. For example,
                ' cards 15, 7 and 42 leave lngBaseSqlErro at 7 and lngNumRegs at 42.
                lngBaseSqlErro = 99999999
                lngNumRegs = 0

                ' The date range works the same way: dtHoraFormato starts at Now and can only move
                ' earlier, and dtData starts at DateTime.MinValue and can only move later, so
                ' after the loop they hold the earliest and latest marking read.
                dtHoraFormato = Now
                dtData = Nothing

                If BaseCronosLigada Then
                    ' The application module name is read from the local base when one is
                    ' configured; otherwise it comes from the web service, with the ';' separators
                    ' removed.
                    strModulo = LordaVex.FuncoesWeb.LerCampoTabela("SisConfiguracaoGeral", "Aplicacao", "Codigo=1", "Cronos")
                Else
                    If FicheiroWebOk Then
                        objCronosWeb = CreateObject("MSSOAP.SoapClient30")
                        objCronosWeb.mssoapinit(CronosWebService)
                        strModulo = objCronosWeb.LerCamposTabela("sisConfiguracaoGeral", "Aplicacao", "Codigo=1")
                        strModulo = Replace(strModulo, ";", "")
                    End If
                End If

                ' Only a match of "Obras" inside the module name matters; any other text means
                ' ordinary attendance processing.
                ModuloObras = InStr(strModulo, "Obras") <> 0

                ' VerFicheiros fills the 101-slot array with the file names to read, and the loop
                ' below stops at the first empty slot.
                RecolhaDados.VerFicheiros(FicheiroTXT, strFicheiroTXT, False)

                i = 0
                ' Each file updates the same by-reference range variables, so after the loop they
                ' cover all files together.
                Do While strFicheiroTXT(i) <> ""
                    LerPontoFicheiroTxt(strFicheiroTXT(i), lngBaseSqlErro, lngNumRegs, dtHoraFormato, dtData, LerNumerosNaoIdentificados, LerSemFiltrarData, dtDataUltimaRecolha, BaseCronosLigada, FicheiroWebOk, ModuloObras)
                    i += 1
                Loop

                ' A processing event is queued only if at least one positive card number was read,
                ' because lngNumRegs holds the highest card seen. Errors here go to LerTxt_2,
                ' which clears FicheiroWebOk and resumes instead of leaving.
                If FicheiroWebOk And lngNumRegs > 0 Then
                    On Error GoTo LerTxt_2

                    Dim strDataSql As String
                    Dim strHoraFormatoSql As String
                    Dim strDtData As String

                    ' All dates sent to the service use the yyyy-MM-dd form and carry no time
                    ' part.
                    strDataSql = Format(Now, "yyyy-MM-dd")
                    strHoraFormatoSql = Format(dtHoraFormato, "yyyy-MM-dd")
                    strDtData = Format(dtData, "yyyy-MM-dd")

                    Dim ResposObraTmp As String
                    ResposObraTmp = ""

                    objCronosWeb = CreateObject("MSSOAP.SoapClient30")
                    objCronosWeb.mssoapinit(CronosWebService)
                    ' Event type 13 is used with the Obras module and 12 otherwise; these are the
                    ' same type codes that Timer_Timer matches when it runs queued events.
                    bytTipoMarcacao = IIf(ModuloObras, 13, 12)
                    ResposObraTmp = objCronosWeb.inserirEvento(bytTipoMarcacao, 0, strDataSql, lngBaseSqlErro, lngNumRegs, strHoraFormatoSql, strDtData)

                    On Error GoTo LerTxt_Err

                End If
            Else
                ' Reached only when FicheiroTXT is empty, so the clock file always takes priority
                ' over the import file when both are set.
                If Not FicheiroImportacao = "" And (BaseCronosLigada Or FicheiroWebOk) Then
                    Call ImportarDadosExternos(FicheiroImportacao, 0, 0, 0, "", False, FicheiroWebOk)
                End If
            End If
        Else
            ' The server route needs both the SQL base name and a server name; with either missing
            ' the load does nothing.
            If BaseSql <> "" And strServidor <> "" Then
                LerPontoServCom_Net()
            End If
        End If
        GoTo SaidaLerTXT

' In silent mode (MsgOk other than 2) the failure is appended to ErrosWS.txt with a timestamp and
' the step marker instead of being shown.
LerTxt_Err:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (Form_Load): " & "Linha:" & lngErro & Err.Description, vbCritical, "Erro")
        Else
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & "  " & "Linha:" & lngErro & " " & Err.Description)
        End If
        GoTo SaidaLerTXT
' Only the event-queue call uses this handler: it disables the web flag and Resume Next carries on
' after the failed statement, so the load still ends normally.
LerTxt_2:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (frmlerTxt) CronosWeb: " & CronosWeb & " " & Err.Description, vbCritical, "Erro")
        End If
        FicheiroWebOk = False
        Resume Next
SaidaLerTXT:
    End Sub

    ''' <summary>
    ''' Reads one clock file line by line and writes each marking to the local Cronos base, the web
    ''' service or both, then archives the file. When an archive folder is set, the file is first
    ''' moved to a .Tmp copy. The line layout comes either from the Fich* settings or from the clock
    ''' configuration on the web service. The four ByRef parameters are widened to the minimum and
    ''' maximum card number and date seen, and the function returns an empty string on every shown
    ''' path.
    ''' </summary>
    Function LerPontoFicheiroTxt(strFicheiroTXT As String, ByRef lngNumeroEmpregadoIni As Long, ByRef lngNumeroEmpregadoFim As Long, ByRef dtDataIni As DateTime, ByRef dtDataFim As DateTime, ByVal LerNumerosNaoIdentificados As Boolean, ByVal LerSemFiltrarData As Boolean, ByVal dtDataUltimaRecolha As Date, ByVal BaseCronosLigada As Boolean, ByVal LigacaoWebOk As Boolean, ByVal ModuloObras As Boolean) As String
        Dim intFileNo As Integer
        Dim strLinha As String
        Dim strLinhaPonto As String
        Dim strLinha1 As String
        Dim strLinha2 As String
        Dim strArray() As String
        Dim intTotalReg As Long
        Dim dtDataHora As DateTime
        Dim lngCodigoCartao As Long
        Dim bytTipoMarcacao As Byte
        Dim lngNumeroRelogio As Long
        Dim intNumMarcacoes As Integer
        Dim objCronosWeb
        Dim CronosWebService As String
        Dim lngCartaoObraIni As Long
        Dim lngCartaoObraFim As Long
        Dim strObra As String
        Dim strTipoRelogio As String
        Dim strLerNumerosNaoIdentificados As String
        Dim blnSomenteNumerosIdentificados As Boolean
        Dim intMsg As Integer
        Dim strNumMecanografico As String
        Dim strNumMecanograficoLinha2 As String
        Dim strFuncao As String
        Dim strArgumento As String
        Dim strOficina As String
        Dim strFase As String
        Dim Zona As Integer
        Dim resposta As String = ""
        Dim strErr As String
        Dim strFichDestino As String
        Dim strErrosWS As String
        Dim strMsg1 As String
        Dim strExtensao As String
        Dim NumeroEmpregadoAnt As Long

        strNumMecanografico = ""
        strFichDestino = ""
        strNumMecanograficoLinha2 = ""
        strArgumento = ""
        strFase = ""
        strExtensao = ".Txt"
        strTipoRelogio = ""

        On Error GoTo LerTxt_Err

        LerPontoFicheiroTxt = ""
        strErr = ""
        strLinha = ""

        ' When archiving is enabled the file is copied to a .Tmp name built from the upper-cased
        ' path, and the original is deleted only if the copy exists. Reading then works on the
        ' copy, so the clock software can write a new file meanwhile.
        If DirectoriaArquivo <> "" Then
            If InStr(UCase(strFicheiroTXT), ".TXT") > 0 Then
                strExtensao = ".Txt"
                strFichDestino = LordaVex.FuncoesWeb.StrTran(UCase(strFicheiroTXT), ".TXT", ".Tmp", 0, 0)
            Else
                If InStr(UCase(strFicheiroTXT), ".DAT") > 0 Then
                    strExtensao = ".Dat"
                    strFichDestino = LordaVex.FuncoesWeb.StrTran(UCase(strFicheiroTXT), ".DAT", ".Tmp", 0, 0)
                End If
            End If
            ' A .Tmp file left behind by an earlier run that failed is archived with the current
            ' time before being replaced, so its lines are not overwritten unread.
            If Dir(strFichDestino) <> "" Then
                RecolhaDados.ArquivarFicheiro2(strFichDestino, Now, "", strExtensao)
            End If
            FileCopy(strFicheiroTXT, strFichDestino)
            If Dir(strFichDestino) <> "" Then
                Kill(strFicheiroTXT)
                strFicheiroTXT = strFichDestino
            End If
        End If

        intNumMarcacoes = 0

        LerSemFiltrarData = False
        LerSemFiltrarData = False

        intMsg = 1
        strLinha1 = ""
        strLinha2 = ""

        ' Split of ";;" on ";" gives three empty strings, so indexes 0 to 2 exist even before the
        ' first line is parsed.
        strArray = Split(";;", ";")

        ' Leitura Directa dos ficheiros de ponto sem ser preciso aceder a tabelas de configuração
        If FichNumeroEmpregado <> "" Then
            ' The fixed layout joins the Fich* settings with ';' in a set order, and LerLinhaTxt1
            ' reads them back by position. Position 0 becomes the marking type, 1 the card number
            ' and 2 the date and time.
            strLinha1 = FichNumeroRelogio _
                    & ";" & FichNumeroEmpregado _
                    & ";" & FichDataHora _
                    & ";" & FichDataHoraFormato _
                    & ";" & FichEmissor _
                    & ";" & FichOrdemTrabalho _
                    & ";" & FichOficina _
                    & ";" & FichFase _
                    & ";" & FichHora
        Else
            ' The web layout is fetched only when no local layout is set and a clock id is known;
            ' it lists the same kind of fields by position for LerLinhaTxt2.
            If intIdRelogio <> 0 And LigacaoWebOk Then
                intMsg = 6
                CronosWebService = CronosWeb & "/cronosservice.asmx?wsdl"
                objCronosWeb = CreateObject("MSSOAP.SoapClient30")
                objCronosWeb.mssoapinit(CronosWebService)
                strLinha2 = objCronosWeb.LerCamposTabela("sisConfiguracaoRelogios", "NumeroRelogio,NumeroEmpregado,Data,FormatoData,Hora,Emissor,OrdemTrabalho,Oficina,Fase,Funcao", "TipoRelogio=" & intIdRelogio)
            End If
        End If

        ' Obras settings: the module name, the first and last obra card number, and
        ' RelogiosSoPonto. Cards inside that range are work-order cards rather than employees, and
        ' a non-empty RelogiosSoPonto value later removes the range check.
        If intIdRelogio <> 0 And LigacaoWebOk Then
            '-------------------------------------
            ' Verificar se Modulo de obras Activo
            '-------------------------------------
            CronosWebService = CronosWeb & "/cronosservice.asmx?wsdl"
            objCronosWeb = CreateObject("MSSOAP.SoapClient30")
            objCronosWeb.mssoapinit(CronosWebService)

            strObra = objCronosWeb.LerCamposTabela("SisConfiguracaoGeral", "Aplicacao,NumeroCartaoObrasInicio,NumeroCartaoObrasFim, RelogiosSoPonto", "Codigo=1")

            strArray = Split(strObra, ";")
            ModuloObras = InStr(strArray(0), "Obras") <> 0

            lngCartaoObraFim = Val(strArray(2))
            lngCartaoObraIni = Val(strArray(1))
            If UBound(strArray) >= 3 Then
                strTipoRelogio = strArray(3)
            Else
                strTipoRelogio = ""
            End If
        End If

        ' intMsg marks the current step and is shown in the error dialog.
        intMsg = 8

        intFileNo = FreeFile()
        ' The Using block closes the reader at End Using, which releases the file before the
        ' archive step below moves it.
        Using sr As New IO.StreamReader(strFicheiroTXT)

            While Not sr.EndOfStream
                strLinhaPonto = sr.ReadLine()
                strLinha = strLinhaPonto
                ' Empty lines are skipped completely, so they neither change the min/max tracking
                ' nor break the pairing with the previous card.
                If strLinha <> "" Then
                    intMsg = 9
                    ' The local layout is also used when no web layout was fetched, even if
                    ' strLinha1 is empty; LerLinhaTxt1 then just splits the line on commas or on
                    ' the separator.
                    If strLinha1 <> "" Or strLinha2 = "" Then

                        ' Leitura Directa dos ficheiros de ponto sem ser preciso aceder a tabelas de configuração
                        If FichSeparador = "" Then FichSeparador = ";"
                        ' The separator default is stored in the shared setting, so it stays ';'
                        ' for every later line and for later files.
                        strArray = LerLinhaTxt1(strLinha, strLinha1, FichSeparador)

                        ' Val returns 0 for text that is not numeric, so a missing type or card
                        ' reads as 0, and card 0 is never inserted by the tests below.
                        bytTipoMarcacao = Val(strArray(0))
                        If UBound(strArray) >= 1 Then
                            lngCodigoCartao = Val(strArray(1))
                        End If
                        If UBound(strArray) >= 2 Then
                            If strArray(2) <> "" Then
                                ' Slashes become dashes before FormataStrData, so dd/MM/yyyy HH:mm
                                ' and dd-MM-yyyy HH:mm text is parsed the same way.
                                dtDataHora = LordaVex.FuncoesWeb.FormataStrData(strArray(2).Replace("/", "-"), "#")
                            End If
                        End If
                        If UBound(strArray) >= 3 Then
                            strNumMecanografico = strArray(3)
                        Else
                            strNumMecanografico = ""
                        End If
                        If UBound(strArray) >= 4 Then
                            strFuncao = strArray(4)
                        Else
                            strFuncao = ""
                        End If
                        If UBound(strArray) >= 5 Then
                            strArgumento = strArray(5)
                        Else
                            strArgumento = ""
                        End If
                        If UBound(strArray) >= 6 Then
                            strOficina = strArray(6)
                        Else
                            strOficina = ""
                        End If
                        If UBound(strArray) >= 7 Then
                            strFase = strArray(7)
                        Else
                            strFase = ""
                        End If
                        If blnSomenteNumerosIdentificados Then strArgumento = strArray(1)
                    End If
                    If strLinha2 <> "" Then
                        ' Leitura Directa dos ficheiros de ponto sem ser preciso aceder a tabelas de configuração
                        If FichSeparador = "" Then FichSeparador = ","
                        strArray = LerLinhaTxt2(strLinha, strLinha2, FichSeparador)

                        bytTipoMarcacao = Val(strArray(0))
                        lngCodigoCartao = Val(strArray(1))
                        ' The date comes straight from the string through implicit conversion with
                        ' the current culture; text that will not convert raises an error, which
                        ' the handler records before Resume Next.
                        dtDataHora = strArray(2)
                        If UBound(strArray) >= 3 Then
                            strNumMecanograficoLinha2 = strArray(3)
                        Else
                            strNumMecanograficoLinha2 = ""
                        End If
                        If UBound(strArray) >= 4 Then
                            strArgumento = strArray(4)
                        Else
                            strArgumento = ""
                        End If
                    End If

                    ' A marking goes to the local base only if the card is positive and the time
                    ' is not earlier than the last collection date, so lines already collected in
                    ' an earlier run are skipped.
                    If BaseCronosLigada And lngCodigoCartao > 0 And dtDataHora >= dtDataUltimaRecolha Then
                        ' With a five-character hour format the seconds are dropped by formatting
                        ' to text and converting back; for example 08:15:42 is stored as 08:15.
                        If Len(HoraFormato) = 5 Then
                            dtDataHora = Format(dtDataHora, "yyyy-MM-dd HH:mm")
                        End If

                        LordaVex.FuncoesWeb.InserirRegistoPonto(Str(lngCodigoCartao), dtDataHora, bytTipoMarcacao, lngNumeroRelogio, intNumMarcacoes, LerNumerosNaoIdentificados, False)
                    End If
                    ' The web insert uses the same card and date filter as the local insert, so
                    ' both destinations receive the same set of lines.
                    If LigacaoWebOk And lngCodigoCartao > 0 And dtDataHora >= dtDataUltimaRecolha Then
                        intMsg = 10
                        resposta = ""

                        ' Obras pairing for clocks with RelogiosSoPonto set: a line whose card
                        ' equals its own argument is an obra card, and the marking is charged to
                        ' the card on the previous line. For example, employee 120 followed by
                        ' obra card 9005 (argument 9005) sends InserirPontoObra for 120 with
                        ' argument 9005.
                        If ModuloObras And NumeroEmpregadoAnt > 0 And Val(strArgumento) > 0 And lngCodigoCartao = Val(strArgumento) And Not strTipoRelogio = "" Then
                            If lngCodigoCartao = Val(strArgumento) Then lngCodigoCartao = NumeroEmpregadoAnt
                            Zona = Val(strFase)
                            ' After the swap the card must differ from the argument; when the
                            ' previous line had no employee this fails and nothing is sent for the
                            ' obra card.
                            If lngCodigoCartao > 0 And Not lngCodigoCartao = Val(strArgumento) Then
                                CronosWebService = CronosWeb & "/cronosservice.asmx?wsdl"
                                objCronosWeb = CreateObject("MSSOAP.SoapClient30")
                                objCronosWeb.mssoapinit(CronosWebService)
                                resposta = objCronosWeb.InserirPontoObra(intIdRelogio, lngCodigoCartao, Format(dtDataHora, "yyyy-MM-dd HH:mm"), bytTipoMarcacao, Zona, strArgumento)

                                ' Zeroing also makes NumeroEmpregadoAnt 0 for the next line, so a
                                ' second obra card is not charged to the same employee. It also
                                ' pulls the lowest tracked card number down to 0.
                                lngCodigoCartao = 0 ' Para neste registo não ser inserida mais nenhuma marcação
                            End If
                        Else
                            ' IIf evaluates both arguments, but only one is used. With
                            ' RelogiosSoPonto set any positive argument qualifies; otherwise the
                            ' argument must lie within the obra card range. For example, with
                            ' range 9000 to 9999, argument 9005 passes and 500 falls through to a
                            ' plain marking.
                            If ModuloObras And intIdRelogio > 0 And Val(strArgumento) > 0 And IIf(strTipoRelogio <> "", True, Val(strArgumento) >= lngCartaoObraIni And Val(strArgumento) <= lngCartaoObraFim) Then
                                If lngCodigoCartao = Val(strArgumento) Then lngCodigoCartao = NumeroEmpregadoAnt
                                Zona = Val(strFase)
                                If lngCodigoCartao > 0 And Not lngCodigoCartao = Val(strArgumento) Then
                                    CronosWebService = CronosWeb & "/cronosservice.asmx?wsdl"
                                    objCronosWeb = CreateObject("MSSOAP.SoapClient30")
                                    objCronosWeb.mssoapinit(CronosWebService)
                                    resposta = objCronosWeb.InserirPontoObra(intIdRelogio, lngCodigoCartao, Format(dtDataHora, "yyyy-MM-dd HH:mm"), bytTipoMarcacao, Zona, strArgumento)

                                    lngCodigoCartao = 0 ' Para neste registo não ser inserida mais nenhuma marcação
                                End If
                            Else
                                ' Ordinary attendance marking: card, time to the minute and
                                ' marking type, with 0 as the last argument.
                                CronosWebService = CronosWeb & "/cronosservice.asmx?wsdl"

                                objCronosWeb = CreateObject("MSSOAP.SoapClient30")
                                objCronosWeb.mssoapinit(CronosWebService)

                                resposta = objCronosWeb.InserirPonto(lngCodigoCartao, Format(dtDataHora, "yyyy-MM-dd HH:mm"), bytTipoMarcacao, 0)
                            End If
                        End If

                        ' The reply is checked by substring: a reply containing "sucesso" skips
                        ' the retry and goes straight to the logging step, which then finds
                        ' nothing to log.
                        If InStr(1, resposta, "sucesso") > 0 Then
                            GoTo Prox
                        End If

                        ' For a reply containing "Erro: 2", the service setting
                        ' LerNumerosNaoIdentificados is read. When it is True or -1, a Pessoal row
                        ' named after the card number is created with the marking date as
                        ' admission, and the marking is sent once more.
                        If InStr(1, resposta, "Erro: 2") Then
                            intMsg = 11
                            CronosWebService = CronosWeb & "/cronosservice.asmx?wsdl"
                            objCronosWeb = CreateObject("MSSOAP.SoapClient30")
                            objCronosWeb.mssoapinit(CronosWebService)
                            strLerNumerosNaoIdentificados = LordaVex.FuncoesWeb.StrTran(objCronosWeb.LerCamposTabela("sisConfiguracaoGeral", "LerNumerosNaoIdentificados", "Codigo=1"), ";", "", 0, 0)
                            If InStr(1, strLerNumerosNaoIdentificados, "True") > 0 Or InStr(1, strLerNumerosNaoIdentificados, "-1") > 0 Then
                                resposta = objCronosWeb.GravarDadosTabela("Pessoal", "NumeroEmpregado, Nome, Admissao", lngCodigoCartao & ", '" & lngCodigoCartao & " não definido', '" & Format(dtDataHora, "yyyy-MM-dd") & "'")
                                resposta = objCronosWeb.InserirPonto(lngCodigoCartao, Format(dtDataHora, "yyyy-MM-dd HH:mm"), bytTipoMarcacao, 0)
                            End If
                        End If

Prox:
                        intMsg = 12
                        ' Any reply still containing "Erro" is appended to ErrosWS.txt together
                        ' with the first three parsed fields, the number from the second layout
                        ' and the argument.
                        If InStr(1, resposta, "Erro") Then
                            strErrosWS = DirectoriaAplicacao & "\ErrosWS.txt"
                            strMsg1 = strArray(0) & "," & strArray(1) & "," & strArray(2) & "," & strNumMecanograficoLinha2 & "," & strArgumento & ", " & resposta
                            LordaVex.FuncoesWeb.GravaLinha(strErrosWS, strMsg1)
                            If MsgOk = 2 Then
                                MsgBox(resposta, vbCritical, "Aviso")
                            End If
                        End If
                    End If
                    ' The range is updated for every non-empty line, whether or not it passed the
                    ' insert filters, so dates older than the last collection still widen
                    ' dtDataIni.
                    If lngNumeroEmpregadoIni > lngCodigoCartao Then lngNumeroEmpregadoIni = lngCodigoCartao
                    If lngNumeroEmpregadoFim < lngCodigoCartao Then lngNumeroEmpregadoFim = lngCodigoCartao
                    If dtDataIni > dtDataHora Then dtDataIni = dtDataHora
                    If dtDataFim < dtDataHora Then dtDataFim = dtDataHora
                    ' The optional copy file gets card, date and time, and type, separated by
                    ' tabs, in that order and not in the file's order.
                    If CStr(FicheiroTXTDestino) <> "" Then
                        LordaVex.FuncoesWeb.GravaLinha(FicheiroTXTDestino, strArray(1) & vbTab & strArray(2) & vbTab & strArray(0))
                    End If

                    intTotalReg = intTotalReg + 1
                    ' MostrarEvolucao may also run Timer_Timer, so queued events can be processed
                    ' between lines of a long file.
                    Call MostrarEvolucao("Registos lidos: " & "(" & intTotalReg & ") Data: " & Format(dtDataHora, "dd-mm-yyyy hh:mm"), resposta)
NextReg:
                    ' Holds this line's card for pairing on the next line; after an obra insert it
                    ' is 0 because the card was zeroed.
                    NumeroEmpregadoAnt = lngCodigoCartao
                End If
            End While
        End Using

        ' Leitura Directa dos ficheiros de ponto sem ser preciso aceder a tabelas de configuração
        If DirectoriaArquivo <> "" And strErr = "" Then
            RecolhaDados.ArquivarFicheiro2(strFicheiroTXT, dtDataFim, DirectoriaArquivo, strExtensao)
        Else
            If strErr <> "" Then
                LordaVex.FuncoesWeb.RegistaAccao("WelnoLia.Exe, Erro ao ler ficheiro: " & strFicheiroTXT & " " & strErr)
            End If
        End If

        Exit Function

' Each error is recorded in strErr and Resume Next carries on with the following statement, so one
' bad line does not stop the file but does block archiving.
LerTxt_Err:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (LerPontoFicheiroTxt) linha: " & intMsg & " " & Err.Description, vbCritical, "Erro")
        End If
        strErr = "Erro: " & Err.Description

        Resume Next

PassagemLerTxt2:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (LerPontoFicheiroTxt) CronosWeb: " & CronosWeb & " linha:" & intMsg & " " & Err.Description, vbCritical, "Erro")
        End If
        strErr = "Erro: " & Err.Description
        LigacaoWebOk = False
        Resume Next
    End Function

    Public Function ImportarDadosExternos(ByVal fileName As String, ByVal intEstaOpcao As Integer, ByVal intCodigoTabela As Integer, ByVal intNumeroficheiro As Integer, ByVal strSeparador As String, ByVal blnInserirEmpregado As Boolean, ByVal LigacaoWebOk As Boolean) As Integer
        On Error GoTo ImportarDadosExternos_Err
        Dim strCamposArray(0) As String
        Dim k As Integer
        Dim intTipoCampo As Integer
        Dim intTabela As Integer
        Dim strValor As String
        Dim strFuncao As String
        Dim strCampos As String = ""
        Dim strValores As String = ""
        Dim strChave As String
        Dim strSqlUpdateCampos As String
        Dim strWhere As String
        Dim strCampo As String
        Dim strSqlInsert As String
        Dim strSqlPesquisa As String
        Dim strSqlUpdate As String
        Dim strTabela As String
        Dim strEmissor As String
        Dim strNumeroObra As String
        Dim strNumOrdem As String
        Dim strOficina As String

        strTabela = ""
        strSqlPesquisa = ""
        strSqlUpdateCampos = ""
        strSqlUpdate = ""
        strWhere = ""
        strChave = ""
        strEmissor = ""
        strNumeroObra = ""
        strOficina = ""
        strNumOrdem = ""
        ImportarDadosExternos = 0

        For intTabela = 1 To 3
            strTabela = ""
            strCampos = ""
            strValores = ""
            strWhere = ""
            strSqlPesquisa = ""
            strSqlUpdate = ""

            ' The key part is optional; without it, three known table names get fixed key lists,
            ' and the key fields decide which columns go into the WHERE clause.
            If intTabela = 1 And FichTabela1Campos <> "" Then
                strTabela = FichTabela1Campos.Split("|"c)(0)
                strCamposArray = FichTabela1Campos.Split("|"c)(1).Split(";"c)
                If FichTabela1Campos.Split("|"c).Length > 2 Then
                    strChave = FichTabela1Campos.Split("|"c)(2)
                Else
                    If strTabela = "Obras" Then
                        strChave = "Emissor,OrdemTrabalho,Oficina"
                    ElseIf strTabela = "PessoalObras" Then
                        strChave = "NumeroEmpregado,Emissor,OrdemTrabalho,Oficina,Fase"
                    ElseIf strTabela = "PlaneamentoObrasFases" Then
                        strChave = "Emissor,NumeroObra,Oficina,NumOrdem"
                    End If
                End If
            ElseIf intTabela = 2 And FichTabela2Campos <> "" Then
                strTabela = FichTabela2Campos.Split("|"c)(0)
                strCamposArray = FichTabela2Campos.Split("|"c)(1).Split(";"c)
                If FichTabela2Campos.Split("|"c).Length > 2 Then
                    strChave = FichTabela2Campos.Split("|"c)(2)
                Else
                    If strTabela = "Obras" Then
                        strChave = "Emissor,OrdemTrabalho,Oficina"
                    ElseIf strTabela = "PessoalObras" Then
                        strChave = "NumeroEmpregado,Emissor,OrdemTrabalho,Oficina,Fase"
                    ElseIf strTabela = "PlaneamentoObrasFases" Then
                        strChave = "Emissor,NumeroObra,Oficina,NumOrdem"
                    End If
                End If
            ElseIf intTabela = 3 And FichTabela3Campos <> "" Then
                strTabela = FichTabela3Campos.Split("|"c)(0)
                strCamposArray = FichTabela3Campos.Split("|"c)(1).Split(";"c)
                If FichTabela3Campos.Split("|"c).Length > 2 Then
                    strChave = FichTabela3Campos.Split("|"c)(2)
                Else
                    If strTabela = "Obras" Then
                        strChave = "Emissor,OrdemTrabalho,Oficina"
                    ElseIf strTabela = "PessoalObras" Then
                        strChave = "NumeroEmpregado,Emissor,OrdemTrabalho,Oficina,Fase"
                    ElseIf strTabela = "PlaneamentoObrasFases" Then
                        strChave = "Emissor,NumeroObra,Oficina,NumOrdem"
                    End If
                End If
            End If

            If strTabela <> "" Then
                ' The field name is the text before '=' and the value is the text before '@'. An
                ' option after '@' either names a function (the text from the 8th character) or
                ' sets a type (the number from the 6th character). For example, Tipo plus a
                ' separator and 2 gives type 2.
                For k = 0 To UBound(strCamposArray)
                    intTipoCampo = 1
                    strCampo = strCamposArray(k).Split("="c)(0)
                    strCampos = strCampos & IIf(strCampos <> "", ", ", "") & strCampo
                    strValor = strCamposArray(k).Split("="c)(1).Split("@"c)(0)
                    strFuncao = ""
                    If strCamposArray(k).Split("="c)(1).Split("@"c).Length > 1 Then
                        If InStr(strCamposArray(k).Split("@"c)(1), "Funcao") > 0 Then
                            strFuncao = Mid(strCamposArray(k).Split("@"c)(1), 8)
                        ElseIf InStr(strCamposArray(k).Split("@"c)(1), "Tipo") > 0 Then
                            intTipoCampo = CInt(Mid(strCamposArray(k).Split("@"c)(1), 6))
                        End If
                    End If

                    ' A quoted value is a constant. For type 1 its quotes are removed so it goes
                    ' in as a bare number, for example '0' becomes 0. If the field name occurs in
                    ' the key list it is also added to the WHERE clause.
                    If InStr(strValor, "'") <> 0 Then
                        strValores = strValores & IIf(strValores <> "", ", ", "") & IIf(intTipoCampo = 1, strValor.Replace("'", ""), strValor)
                        If InStr(strChave, strCamposArray(k).Split("="c)(0)) <> 0 Then
                            strWhere = strWhere & (IIf(strWhere = "", "", " And ") & strCamposArray(k).Split("="c)(0) & "=" & strValor.Replace("'", ""))
                        End If
                    Else
                        ' Function fields wrap the column placeholder in quotes inside the
                        ' function text. For example, value 4 in Firma([Cliente]) becomes
                        ' Firma('@4@'), which ImportarficheiroCSV later replaces with a Firmas
                        ' code.
                        If InStr(strFuncao, "Firma(") > 0 Then
                            strValor = "'@" & strValor & "@'"
                            strValor = strFuncao.Replace("[Cliente]", strValor)
                        ElseIf InStr(strFuncao, "Fase(") > 0 Then
                            strValor = "'@" & strValor & "@'"
                            strValor = strFuncao.Replace("[Fase]", strValor)
                        ElseIf InStr(strFuncao, "ConverteHorasData(") > 0 Then
                            strValor = "'@" & strValor & "@'"
                            strValor = strFuncao.Replace("[" & strCampo & "]", strValor)
                        ElseIf strValor = "Ligacao([Emissor],[NumeroObra],[Oficina],[NumOrdem])" And strEmissor <> "" And strEmissor <> "" And strNumeroObra <> "" And strNumOrdem <> "" Then
                            strValor = strValor.Replace("[Emissor]", strEmissor)
                            strValor = strValor.Replace("[NumeroObra]", strNumeroObra)
                            strValor = strValor.Replace("[Oficina]", strOficina)
                            strValor = strValor.Replace("[NumOrdem]", strNumOrdem)
                        Else
                            ' Placeholder forms by type, shown for column 3: type 0 gives '@3@'
                            ' (text), type 1 gives @3@ (number) and type 2 gives #@3@# (date,
                            ' formatted later from the CSV value).
                            If intTipoCampo = 0 Then
                                strValor = "'@" & strValor & "@'"
                            ElseIf intTipoCampo = 1 Then
                                strValor = "@" & strValor & "@"
                            ElseIf intTipoCampo = 2 Then
                                strValor = "#@" & strValor & "@#"
                            End If
                        End If
                        strValores = strValores & IIf(strValores <> "", ", ", "") & strValor
                        If InStr(strChave, strCamposArray(k).Split("="c)(0)) <> 0 Then
                            strWhere = strWhere & (IIf(strWhere = "", "", " And ") & strCamposArray(k).Split("="c)(0) & "=" & strValor)
                        End If
                    End If
                    ' The stored value is the already formatted placeholder or constant, and the
                    ' Ligacao substitution above uses it in that form.
                    If strCampo = "Emissor" Then strEmissor = strValor
                    If strCampo = "NumeroObra" Then strNumeroObra = strValor
                    If strCampo = "Oficina" Then strOficina = strValor
                    If strCampo = "NumOrdem" Then strNumOrdem = strValor
                Next

                ' The search and update templates are built only when at least one key field added
                ' a condition, so a table without key matches gets an insert template only.
                strSqlInsert = "Insert Into " & strTabela & "(" & strCampos & ") Values(" & strValores & ")"
                If strWhere <> "" Then
                    strSqlPesquisa = " Select " & strChave & " As Registo  From " & strTabela & " Where " & strWhere
                    strSqlUpdate = "Update " & strTabela & " Set " & strSqlUpdateCampos & " Where " & strWhere
                End If
                ' UCase makes the extension test case-insensitive; files of any other type build
                ' templates but import nothing.
                If UCase(IO.Path.GetExtension(fileName)) = ".CSV" Then
                    ImportarDadosExternos = ImportarficheiroCSV(fileName, strSqlInsert, strSqlPesquisa, strSqlUpdate, strTabela, strCampos, strValores, LigacaoWebOk)
                End If
            End If
        Next
        Exit Function
' Every failure just skips the failing statement and continues, so a badly formed setting can
' leave parts of a template empty without any message.
ImportarDadosExternos_Err:
        Resume Next
    End Function

    Public Function ImportarficheiroCSV(ByVal strNomeFicheiro As String, ByVal strSqlInsert As String, ByVal strSqlPesquisa As String, ByVal strSqlUpdate As String, ByVal strTabelaDestino As String, ByVal strCampos As String, ByVal strValores As String, ByVal LigacaoWebOk As Boolean) As Integer
        Dim intEmissor As Integer
        Dim intNumRegs As Integer
        Dim lngOrdemTrabalho As Long
        Dim lngResultado As Long
        Dim strValoresArray(20) As String
        Dim strLigacaoFicheiro As String
        Dim daFicheiro As System.Data.OleDb.OleDbDataAdapter
        Dim dsFicheiro As New System.Data.DataSet
        Dim dvFicheiro As System.Data.DataView
        Dim intLinha As Integer
        Dim intColuna As Integer
        Dim intCampo As Integer
        Dim intIndice As Integer
        Dim blnErro As Boolean
        Dim lngLigacao As Long
        Dim lngNumeroEmpregado As Long
        Dim lngOrdemTrabalhoAnt As Long
        Dim strSeparador As String
        Dim strSql As String
        Dim strFirma As String
        Dim strFase As String
        Dim strFuncaoTxt As String
        Dim strParametros As String
        Dim strDataHora As String
        Dim strLinha As String
        Dim strParam As String
        Dim strParamData As String = ""
        Dim strOficina As String
        Dim strObra As String
        Dim strErro As String = ""
        Dim strResposta As String
        Dim strInsert As String
        Dim strPesquisa As String
        Dim strUpdate As String
        Dim strValor As String
        Dim strValoresLinha As String

        strOficina = "0"
        On Error GoTo ImportarficheiroCSV_Err

        ' Jet's text driver uses the folder as the data source and the file name as the table;
        ' HDR=no means the first row is read as data, not as column names.
        strLigacaoFicheiro = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & IO.Path.GetDirectoryName(strNomeFicheiro) & ";Extended Properties='text;HDR=no;FMT=Delimited'"
        strSql = "SELECT * FROM [" & IO.Path.GetFileName(strNomeFicheiro) & "]"
        daFicheiro = New System.Data.OleDb.OleDbDataAdapter(strSql, strLigacaoFicheiro)
        daFicheiro.Fill(dsFicheiro)

        dvFicheiro = dsFicheiro.Tables(0).DefaultView
        strSeparador = ";"
        ' strValoresLinha restarts from the template for every row, so each row's values are
        ' substituted into a fresh copy.
        For intLinha = 0 To dvFicheiro.Count - 1
            strValoresLinha = strValores
            strLinha = ""
            For intColuna = 0 To dvFicheiro(intLinha).Row.ItemArray.Length - 1
                ' Apostrophes are doubled so that CSV text keeps working inside quoted SQL
                ' literals.
                strLinha = strLinha & (IIf(strLinha <> "", ", ", "") & dvFicheiro(intLinha).Row(intColuna).ToString().Replace("'", "''"))
            Next
            ' The joined row is split into the 21-slot array; slot k feeds placeholder @k+1@.
            LordaVex.FuncoesWeb.ConverteString(strLinha, strValoresArray, strSeparador)

            strInsert = strSqlInsert
            strPesquisa = strSqlPesquisa
            strUpdate = strSqlUpdate
            lngNumeroEmpregado = 0
            lngOrdemTrabalhoAnt = lngOrdemTrabalho
            lngOrdemTrabalho = 0
            blnErro = False

            For intCampo = 0 To UBound(strValoresArray)
                ' The @ marks on both sides keep placeholders distinct: @1@ never matches inside
                ' @11@, because in @11@ the first '1' is followed by another '1' and not by '@'.
                strParam = "@" & (intCampo + 1) & "@"
                strParamData = ""
                If InStr(strInsert, strParam) <> 0 Then
                    ' The long date-and-time marker is tested before the short one, because the
                    ' short #@n@# marker is contained in the long form. A value that is not a date
                    ' flags the row as an error and ends its field loop.
                    If InStr(strInsert, "#" & strParam & "# yyyy-MM-dd HH:mm:ss") <> 0 Then
                        If IsDate(strValoresArray(intCampo)) Then
                            strParam = "#" & strParam & "# yyyy-MM-dd HH:mm:ss"
                            strValor = "'" & Format(CDate(strValoresArray(intCampo)), "yyyy-MM-dd HH:mm:ss") & "'"
                            strParamData = "@" & (intCampo + 1) & "@"
                        Else
                            blnErro = True
                            Exit For
                        End If
                    ElseIf InStr(strInsert, "#" & strParam & "#") <> 0 Then
                        If IsDate(strValoresArray(intCampo)) Then
                            strParam = "#" & strParam & "#"
                            strValor = "'" & Format(CDate(strValoresArray(intCampo)), "yyyy-MM-dd HH:mm:ss") & "'"
                            strParamData = "@" & (intCampo + 1) & "@"
                        Else
                            blnErro = True
                            Exit For
                        End If
                    Else
                        ' InStr with an empty search string returns a position for any non-empty
                        ' value, so every non-empty value gets decimal commas turned into points
                        ' and spaces removed; for example "12,50" becomes 12.50. An empty value
                        ' becomes Null.
                        If InStr(strValoresArray(intCampo), "") > 0 Then
                            strValor = IIf(strValoresArray(intCampo) = "", "Null", strValoresArray(intCampo).Replace(",", ".").Replace(" ", ""))
                        Else
                            strValor = IIf(strValoresArray(intCampo) = "", "Null", strValoresArray(intCampo))
                        End If
                        blnErro = (strValor = "")
                    End If

                    ' For Null the quoted placeholder is replaced whole, so text columns receive
                    ' SQL NULL rather than the string 'Null'.
                    If strValor = "Null" Then
                        strInsert = strInsert.Replace("'" & strParam & "'", strValor)
                        strUpdate = strUpdate.Replace("'" & strParam & "'", strValor)
                        strPesquisa = strPesquisa.Replace(strParam, strValor)
                        strValoresLinha = strValoresLinha.Replace("'" & strParam & "'", strValor)
                    Else
                        strInsert = strInsert.Replace(strParam, strValor)
                        strUpdate = strUpdate.Replace(strParam, strValor)
                        strPesquisa = strPesquisa.Replace(strParam, strValor)
                        strValoresLinha = strValoresLinha.Replace(strParam, strValor)
                        ' When the insert contains IdObjectoObra, the function calls are left
                        ' unresolved for this field.
                        If InStr(strInsert, "IdObjectoObra") > 0 Then
                        ElseIf InStr(strInsert, "Firma(") > 0 Then
                            ' Cuts the Firma call out of the insert up to its first ')', reads the
                            ' column number from the first argument (for example '@4@' gives 4)
                            ' and looks up the fourth CSV value. The result is quoted, and the
                            ' whole call text is replaced in every template.
                            strFuncaoTxt = Mid(strInsert, InStr(strInsert, "Firma("))
                            strFuncaoTxt = Mid(strFuncaoTxt, 1, InStr(strFuncaoTxt, ")"))
                            strParametros = Mid(strFuncaoTxt, 7, InStr(strFuncaoTxt, ")"))
                            strParametros = strParametros.Replace("(", "").Replace(")", "")
                            strFirma = strParametros.Split(","c)(0)
                            intIndice = CInt(Val(strFirma.Replace("'", "").Replace("@", "")))
                            strFirma = strValoresArray(intIndice - 1)
                            strFirma = Firma(strFirma, "Cliente", LigacaoWebOk)
                            strValor = "'" & strFirma & "'"
                            strInsert = strInsert.Replace(strFuncaoTxt, strValor)
                            strUpdate = strUpdate.Replace(strFuncaoTxt, strValor)
                            strPesquisa = strPesquisa.Replace(strFuncaoTxt, strValor)
                            strValoresLinha = strValoresLinha.Replace(strFuncaoTxt, strValor)
                        ElseIf InStr(strInsert, "Fase(") > 0 Then
                            ' Same extraction for Fase, but the code returned by Fase is inserted
                            ' unquoted as a number.
                            strFuncaoTxt = Mid(strInsert, InStr(strInsert, "Fase("))
                            strFuncaoTxt = Mid(strFuncaoTxt, 1, InStr(strFuncaoTxt, ")"))
                            strParametros = Mid(strFuncaoTxt, 7, InStr(strFuncaoTxt, ")"))
                            strParametros = strParametros.Replace("(", "").Replace(")", "")
                            strFase = strParametros.Split(","c)(0)
                            intIndice = CInt(Val(strFase.Replace("'", "").Replace("@", "")))
                            strFase = strValoresArray(intIndice - 1)
                            strFase = Fase(strFase, LigacaoWebOk)
                            strValor = strFase
                            strInsert = strInsert.Replace(strFuncaoTxt, strValor)
                            strUpdate = strUpdate.Replace(strFuncaoTxt, strValor)
                            strPesquisa = strPesquisa.Replace(strFuncaoTxt, strValor)
                            strValoresLinha = strValoresLinha.Replace(strFuncaoTxt, strValor)
                        ElseIf InStr(strInsert, "ConverteHorasData(") > 0 Then
                            ' The 19th character is the first one after "ConverteHorasData(". The
                            ' argument is passed without quotes, and the result is inserted as
                            ' 'yyyy-MM-dd HH:mm'.
                            strFuncaoTxt = Mid(strInsert, InStr(strInsert, "ConverteHorasData("))
                            strFuncaoTxt = Mid(strFuncaoTxt, 1, InStr(strFuncaoTxt, ")"))
                            strParametros = Mid(strFuncaoTxt, 19, InStr(strFuncaoTxt, ")"))
                            strParametros = strParametros.Replace("(", "").Replace(")", "")
                            strParametros = strParametros.Replace("'", "")
                            strDataHora = LordaVex.FuncoesWeb.ConverteHorasData(strParametros)
                            strValor = "'" & Format(CDate(strDataHora), "yyyy-MM-dd HH:mm") & "'"
                            strInsert = strInsert.Replace(strFuncaoTxt, strValor)
                            strUpdate = strUpdate.Replace(strFuncaoTxt, strValor)
                            strPesquisa = strPesquisa.Replace(strFuncaoTxt, strValor)
                            strValoresLinha = strValoresLinha.Replace(strFuncaoTxt, strValor)
                        End If
                    End If
                    ' Date-only marker: a column already recognised as a date is also formatted as
                    ' 'yyyy-MM-dd' wherever the template asks for the date without time.
                    If InStr(strInsert, "#" & strParamData & "# yyyy-MM-dd") <> 0 Then
                        strParam = "#" & strParamData & "# yyyy-MM-dd"
                        strValor = "'" & Format(CDate(strValoresArray(intCampo)), "yyyy-MM-dd") & "'"
                        strInsert = strInsert.Replace(strParam, strValor)
                        strPesquisa = strPesquisa.Replace(strParam, strValor)
                        strUpdate = strUpdate.Replace(strParam, strValor)
                        strValoresLinha = strValoresLinha.Replace(strParam, strValor)
                    End If
                End If
            Next

            ' Ligacao is resolved only after all placeholders are filled. Its four arguments are
            ' split on commas with quotes removed, so Ligacao(1,250,'A',3) calls Ligacao with 1,
            ' 250, "A" and 3, and the call text is replaced by the number returned.
            If InStr(strInsert, "Ligacao(") > 0 Then
                strFuncaoTxt = Mid(strInsert, InStr(strInsert, "Ligacao("))
                strFuncaoTxt = Mid(strFuncaoTxt, 1, InStr(strFuncaoTxt, ")"))
                strParametros = Mid(strFuncaoTxt, 9, InStr(strFuncaoTxt, ")"))
                strParametros = strParametros.Replace("(", "").Replace(")", "")
                strParametros = strParametros.Replace("'", "")
                lngLigacao = Ligacao(CInt(strParametros.Split(","c)(0)), CLng(strParametros.Split(","c)(1)), strParametros.Split(","c)(2), CInt(strParametros.Split(","c)(3)), LigacaoWebOk)
                strValor = CStr(lngLigacao)
                strInsert = strInsert.Replace(strFuncaoTxt, strValor)
                strUpdate = strUpdate.Replace(strFuncaoTxt, strValor)
                strPesquisa = strPesquisa.Replace(strFuncaoTxt, strValor)
                strValoresLinha = strValoresLinha.Replace(strFuncaoTxt, strValor)
            End If

            ' Rows flagged with an invalid date are skipped without any log entry.
            If Not blnErro Then
                ' When the row gives an employee number that Pessoal lacks, a placeholder employee
                ' named "<number> N/Definido" is inserted first.
                If lngNumeroEmpregado > 0 Then
                    If LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar("Select Pessoal.NumeroEmpregado From Pessoal Where Pessoal.NumeroEmpregado=" & lngNumeroEmpregado) & "" = "" Then
                        lngResultado = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Insert Into Pessoal(NumeroEmpregado, Nome) Values(" & lngNumeroEmpregado & ", '" & LTrim(Str(lngNumeroEmpregado)) & " N/Definido')")
                    End If
                End If
                If lngOrdemTrabalho > 0 Then
                    ' Existing obras are looked up as "emissor;order;workshop". A missing one is
                    ' created as "<number> N/Definida". A found one replaces the zero emissor and
                    ' the '0' workshop in the insert and update templates with the stored values.
                    strObra = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar("Select str(Obras.Emissor) + ';' + str(Obras.OrdemTrabalho) + ';' + Obras.Oficina From Obras Where Obras.OrdemTrabalho=" & lngOrdemTrabalho) & ""
                    If strObra = "" Then
                        lngResultado = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Insert Into Obras(Emissor, OrdemTrabalho, Oficina, Descricao, Situacao) Values(" & intEmissor & ", " & lngOrdemTrabalho & ", '" & strOficina & "', '" & LTrim(Str(lngOrdemTrabalho)) & " N/Definida', 0)")
                    Else
                        intEmissor = CInt(strObra.Split(";"c)(0))
                        strOficina = strObra.Split(";"c)(2)
                        If intEmissor > 0 Or strOficina <> "0" Then
                            strInsert = strInsert.Replace("0, " & lngOrdemTrabalho & ", '0'", Str(intEmissor) & ", " & lngOrdemTrabalho & ", '" & strOficina & "'")
                            If intEmissor <> 0 Then
                                strUpdate = strUpdate.Replace("Emissor=0", "Emissor=" & intEmissor)
                            End If
                            If strOficina <> "0" Then
                                strUpdate = strUpdate.Replace("Oficina='0'", "Oficina='" & strOficina & "'")
                            End If
                        End If
                    End If
                End If
                ' Only the value list is sent to the service; the insert, search and update SQL
                ' built above is not used by this call.
                If strErro = "" Then
                    lngResultado = 0
                    strResposta = Funcoes.GravarDadosTabelaWeb(strTabelaDestino, strCampos, strValoresLinha, CronosWeb)
                    If strResposta = "Ok" Then
                        lngResultado = 1
                        LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "Importação p/ " & strTabelaDestino & ", " & strValoresLinha & " Efectuada com sucesso. ")
                    End If
                    intNumRegs = intNumRegs + lngResultado
                Else
                    LordaVex.FuncoesWeb.GravaLinha(strNomeFicheiro.Replace(".csv", ".Err"), strErro)
                End If
            End If
        Next
        ' The total counts only rows that the service answered with exactly "Ok".
        ImportarficheiroCSV = intNumRegs
        Exit Function
' The handler ends the import: the error is logged with the file name, and On Error Resume Next
' keeps a failure while logging from raising again.
ImportarficheiroCSV_Err:
        strErro = Err.Description
        On Error Resume Next
        LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", Now & " ImportarficheiroCSV " & strNomeFicheiro & " " & strErro)
        ImportarficheiroCSV = intNumRegs
    End Function

    ''' <summary>
    ''' Splits one clock line into fields in one of three ways. With the separator "CHR(9)" it
    ''' splits on tabs and picks columns by the 1-based positions in the Fich* settings. With any
    ''' other separator it splits on commas, then on the separator. If the line still has one piece,
    ''' it cuts fixed-width fields using "start,length" entries. Slots not filled from the line keep
    ''' the text of their configuration entry.
    ''' </summary>
    Public Function LerLinhaTxt1(ByVal strLinha As String, ByVal strConfiguracaoLinha1 As String, ByVal FichSeparador As String) As Object
        On Error GoTo LerLinhaTxt_Err
        Dim strPosicao() As String
        Dim strCampos() As String
        Dim strConfiguracao() As String
        Dim strLinhaArray() As String
        Dim intCampo As Integer

        LerLinhaTxt1 = ""
        If UCase(FichSeparador) = "CHR(9)" Then
            FichSeparador = vbTab
            strCampos = Split(strConfiguracaoLinha1, ";")
            strLinhaArray = Split(strLinha, FichSeparador)
            If FichNumeroRelogio <> "" Then
                strCampos(0) = strLinhaArray(CInt(Val(FichNumeroRelogio) - 1))
            End If
            If FichNumeroEmpregado <> "" Then
                strCampos(1) = strLinhaArray(CInt(Val(FichNumeroEmpregado) - 1))
            End If
            If FichDataHora <> "" Then
                strCampos(2) = strLinhaArray(CInt(Val(FichDataHora) - 1))
            End If
            If FichDataHora <> "" Then
                strCampos(2) = strCampos(2) & " " & strLinhaArray(CInt(Val(FichHora) - 1))
            End If
            LerLinhaTxt1 = strCampos
        Else
            ' An empty separator skips splitting entirely and goes straight to the fixed-width
            ' layout.
            If FichSeparador <> "" Then
                ' A comma split is tried first; UBound 0 means the line had no comma, so the
                ' configured separator is tried next.
                LerLinhaTxt1 = Split(strLinha, ",")
                If UBound(LerLinhaTxt1) = 0 Then LerLinhaTxt1 = Split(strLinha, FichSeparador)
                ' Still one piece means the line is fixed-width. For example, an entry "5,8" takes
                ' eight characters starting at character 5.
                If UBound(LerLinhaTxt1) = 0 Then
                    strConfiguracao = Split(strConfiguracaoLinha1, ";")
                    strCampos = Split(strConfiguracaoLinha1, ";")
                    For intCampo = 0 To UBound(strConfiguracao)
                        If strConfiguracao(intCampo) <> "" Then
                            strPosicao = Split(strConfiguracao(intCampo), ",")
                            If UBound(strPosicao) > 0 Then
                                ' Positions may be sums; ValidarParametro turns "10+2" into 12.
                                strPosicao(0) = ValidarParametro(strPosicao(0))
                                strPosicao(1) = ValidarParametro(strPosicao(1))
                                strCampos(intCampo) = Mid(strLinha, CInt(Val(strPosicao(0))), CInt(Val(strPosicao(1))))
                            End If
                            ' Entry 3 is the date format used to convert slot 2. Entry 4 appends a
                            ' converted time only when slot 2 is at most 10 characters long, that
                            ' is, a date with no time yet.
                            If intCampo = 3 And strCampos(2) <> "" Then
                                strCampos(2) = Refeicoes.ConverteData(strCampos(2), strCampos(intCampo), DateTime.MinValue)
                            Else
                                If intCampo = 4 And strCampos(2) <> "" And Len(strCampos(2)) <= 10 Then
                                    strCampos(2) = strCampos(2) & " " & Refeicoes.ConverteHora(strCampos(intCampo))
                                End If
                            End If
                        End If
                    Next
                    LerLinhaTxt1 = strCampos
                End If
            Else
                ' Fixed-width layout used when no separator is set.
                If strConfiguracaoLinha1 <> "" Then
                    strConfiguracao = Split(strConfiguracaoLinha1, ";")
                    strCampos = Split(strConfiguracaoLinha1, ";")
                    For intCampo = 0 To UBound(strConfiguracao)
                        If strConfiguracao(intCampo) <> "" Then
                            strPosicao = Split(strConfiguracao(intCampo), ",")
                            If UBound(strPosicao) > 0 Then
                                strPosicao(0) = ValidarParametro(strPosicao(0))
                                strPosicao(1) = ValidarParametro(strPosicao(1))
                                strCampos(intCampo) = Mid(strLinha, CInt(Val(strPosicao(0))), CInt(Val(strPosicao(1))))
                            End If
                            ' Here the format slot is cleared after the date conversion, so the
                            ' caller does not read the format text as a field.
                            If intCampo = 3 Then
                                strCampos(2) = Refeicoes.ConverteData(strCampos(2), strCampos(intCampo), DateTime.MinValue)
                                strCampos(intCampo) = ""
                            Else
                                ' The time is appended only when entry 4 was actually cut from the
                                ' line, which shows as its value differing from the configuration
                                ' text.
                                If intCampo = 4 And strConfiguracao(intCampo) <> strCampos(intCampo) Then
                                    strCampos(2) = strCampos(2) & " " & Refeicoes.ConverteHora(strCampos(intCampo))
                                End If
                            End If
                        End If
                    Next
                    LerLinhaTxt1 = strCampos
                End If
            End If
        End If
        Exit Function
' Errors are shown when MsgOk is 2, and Resume Next continues, so a field that fails keeps its
' configuration text or its earlier value.
LerLinhaTxt_Err:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (LerLinhaTxt) '" & strLinha & "':  " & Err.Description, vbCritical, "Erro")
        End If
        Resume Next
        MsgBox("Erro imprevisto em (LerLinhaTxt) '" & strLinha & "' CronosWeb: " & CronosWeb & " " & Err.Description, vbCritical, "Erro")
    End Function

    ''' <summary>
    ''' Field splitter for the layout read from the web service. In tab mode only the clock, card
    ''' and date columns are picked, and no time column is joined. Otherwise the line is split on
    ''' commas only; a line without commas is cut as fixed-width, where entry 3 converts the date
    ''' and entry 4 always appends a converted time.
    ''' </summary>
    Public Function LerLinhaTxt2(ByVal strLinha As String, ByVal strConfiguracaoLinha2 As String, ByVal FichSeparador As String) As Object
        On Error GoTo LerLinhaTxt_Err
        Dim strPosicao() As String
        Dim strCampos() As String
        Dim strConfiguracao() As String
        Dim strLinhaArray() As String
        Dim intCampo As Integer

        LerLinhaTxt2 = ""
        If UCase(FichSeparador) = "CHR(9)" Then
            FichSeparador = vbTab
            strCampos = Split(strConfiguracaoLinha2, ";")
            strLinhaArray = Split(strLinha, FichSeparador)
            If FichNumeroRelogio <> "" Then
                strCampos(0) = strLinhaArray(CInt(Val(FichNumeroRelogio) - 1))
            End If
            If FichNumeroEmpregado <> "" Then
                strCampos(1) = strLinhaArray(CInt(Val(FichNumeroEmpregado) - 1))
            End If
            If FichDataHora <> "" Then
                strCampos(2) = strLinhaArray(CInt(Val(FichDataHora) - 1))
            End If
            LerLinhaTxt2 = strCampos
        Else
            ' Unlike LerLinhaTxt1, the configured separator is never tried here.
            LerLinhaTxt2 = Split(strLinha, ",")
            If UBound(LerLinhaTxt2) = 0 Then
                strConfiguracao = Split(strConfiguracaoLinha2, ";")
                strCampos = Split(strConfiguracaoLinha2, ";")
                For intCampo = 0 To UBound(strConfiguracao)
                    If strConfiguracao(intCampo) <> "" Then
                        strPosicao = Split(strConfiguracao(intCampo), ",")
                        If UBound(strPosicao) > 0 Then
                            strPosicao(0) = ValidarParametro(strPosicao(0))
                            strPosicao(1) = ValidarParametro(strPosicao(1))
                            strCampos(intCampo) = Mid(strLinha, CInt(Val(strPosicao(0))), CInt(Val(strPosicao(1))))
                        End If
                        ' The format slot keeps its value after the conversion, so the caller's
                        ' field 3 carries it.
                        If intCampo = 3 Then
                            strCampos(2) = Refeicoes.ConverteData(strCampos(2), strCampos(intCampo), DateTime.MinValue)
                        Else
                            If intCampo = 4 Then
                                strCampos(2) = strCampos(2) & " " & Refeicoes.ConverteHora(strCampos(intCampo))
                            End If
                        End If
                    End If
                Next
                LerLinhaTxt2 = strCampos
            End If
        End If
        Exit Function
' Same handling as LerLinhaTxt1: show the error when MsgOk is 2, then resume with the next
' statement.
LerLinhaTxt_Err:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (LerLinhaTxt) '" & strLinha & "':  " & Err.Description, vbCritical, "Erro")
        End If
        Resume Next
        MsgBox("Erro imprevisto em (LerLinhaTxt) '" & strLinha & "' CronosWeb: " & CronosWeb & " " & Err.Description, vbCritical, "Erro")
    End Function

    ''' <summary>
    ''' Turns a position setting into a number, adding up the parts joined by '+'. For example,
    ''' "10+2+1" gives 13, "7" gives 7, and text that is not numeric gives 0 because Val stops at
    ''' the first character it cannot read.
    ''' </summary>
    Public Function ValidarParametro(ByVal strParametro As String) As Object
        Dim strParcelas() As String
        Dim intParcela As Integer

        If InStr(1, strParametro, "+") <> 0 Then
            strParcelas = Split(strParametro, "+")
            ValidarParametro = 0
            For intParcela = 0 To UBound(strParcelas)
                ValidarParametro = ValidarParametro + Val(strParcelas(intParcela))
            Next
        Else
            ValidarParametro = Val(strParametro)
        End If
    End Function

    ''' <summary>
    ''' When minimized the form is hidden, and LogExecucao_Hide records that state.
    ''' </summary>
    Private Sub Form_Resize()
        On Error Resume Next
        If Me.WindowState = FormWindowState.Minimized Then
            Me.Hide()
            LogExecucao_Hide = True
        End If
    End Sub

    ''' <summary>
    ''' Left (1) or right (2) click on the tray icon both start the exit sequence; other button
    ''' values are ignored.
    ''' </summary>
    Private Sub sysTray_MouseDown(Index As Integer, Button As Integer, Id As Long)
        If Button = 2 Then
            Form_Unload(0)
        Else
            If Button = 1 Then
                Form_Unload(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Polls the sisEventos table at most once per interval and runs the queued events by type.
    ''' Type 12 runs attendance processing, type 14 runs PontoPrevisto and stays queued, and type 17
    ''' adjusts start and end of day. Handled rows are stamped in FixaTiposEventos and deleted. It
    ''' also writes an hourly heartbeat to WelnoLia.Ini.
    ''' </summary>
    Private Sub Timer_Timer()
        On Error GoTo FixaTiposEventos_Err

        Dim dblResultado As Double
        Dim segundos As Long
        Dim i As Integer
        Dim Msg As String
        Dim EventosTable As New DataTable
        Dim EliminarEvento As Boolean
        Dim sql As String
        Dim PontoPrevisto As Boolean

        Msg = ""
        ' If the clock moved backwards, the reference is reset so the difference below cannot stay
        ' negative and block polling.
        If Now < dtTime2 Then dtTime2 = Now
        segundos = DateDiff(DateInterval.Second, dtTime2, Now)

        ' Only the seconds part of dtPeriodicidadeEventos is the interval. If that part is 30,
        ' events are read at most every 30 seconds, and its hours and minutes are ignored.
        If segundos < Second(dtPeriodicidadeEventos) Then
            Exit Sub
        Else
            dtTime2 = Now
        End If

        ' Because And binds tighter than Or, type 14 rows are returned whatever the filter and the
        ' null checks say.
        sql = "Select Contador As Evento, NumeroEmpregado, Data, TipoEvento, EmpregadoIni, EmpregadoFim, DataInicio, DataFim, Parametros From sisEventos Where " & strFiltroEventos & " And (Not EmpregadoIni Is Null And Not EmpregadoFim Is Null And Not DataInicio Is Null And Not DataFim Is Null) Or sisEventos.TipoEvento=14"

        EventosTable = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(sql)

        i = 0
        While i < EventosTable.Rows.Count
            If EventosTable.Rows(i)("TipoEvento") = 11 Then
                Msg = "Execução do evento 11, 'Recolha do ponto' em curso"
            Else
                If EventosTable.Rows(i)("TipoEvento") = 12 Then
                    Msg = "Proc. ponto entre " & EventosTable.Rows(i)("DataInicio") & " e " & EventosTable.Rows(i)("DataFim")
                Else
                    If EventosTable.Rows(i)("TipoEvento") = 13 Then
                        Msg = "Proc. obras entre " & EventosTable.Rows(i)("DataInicio") & " e " & EventosTable.Rows(i)("DataFim")
                    Else
                        If EventosTable.Rows(i)("TipoEvento") = 14 Or EventosTable.Rows(i)("TipoEvento") = 15 Then
                            Msg = "Execução do evento " & EventosTable.Rows(i)("TipoEvento") & ", 'verificação' em curso"
                        End If
                    End If
                End If
            End If

            EliminarEvento = True

            ' Types 11, 13 and 16 take no action here; they keep EliminarEvento True, so they are
            ' just stamped and deleted.
            If EventosTable.Rows(i)("TipoEvento") = 11 Then
            Else
                If EventosTable.Rows(i)("TipoEvento") = 12 Then
                    Call MostrarEvolucao("Proc. emp. entre: " & EventosTable.Rows(i)("EmpregadoIni") & " e " & EventosTable.Rows(i)("EmpregadoFim") & " Período " & EventosTable.Rows(i)("DataInicio") & " a " & EventosTable.Rows(i)("DataFim"))
                    ' Attendance processing for the event's employee and date range, with the
                    ' event counter passed along.
                    Call Processamento.ProcessamentoPonto(False, EventosTable.Rows(i)("EmpregadoIni"), EventosTable.Rows(i)("EmpregadoFim"), EventosTable.Rows(i)("DataInicio"), EventosTable.Rows(i)("DataFim"), EventosTable.Rows(i)("Evento"), "")
                Else
                    If EventosTable.Rows(i)("TipoEvento") = 13 Then
                    Else
                        If EventosTable.Rows(i)("TipoEvento") = 14 Then
                            ' PontoPrevisto gets the event counter plus one. The row is kept so
                            ' the check runs again on every interval, and a True result enables
                            ' the log line below.
                            PontoPrevisto = RecolhaDados.PontoPrevisto(EventosTable.Rows(i)("Evento") + 1)
                            EliminarEvento = False
                        Else
                            If EventosTable.Rows(i)("TipoEvento") = 15 Then
                                EliminarEvento = True
                            Else
                                If EventosTable.Rows(i)("TipoEvento") = 16 Then
                                Else
                                    If EventosTable.Rows(i)("TipoEvento") = 17 Then
                                        Call MostrarEvolucao("Acerto picagens (Início/fim do Dia). Aguarde...")
                                        Call RecolhaDados.VerHoraInicioFimDia(EventosTable.Rows(i)("EmpregadoIni"), EventosTable.Rows(i)("EmpregadoFim"), EventosTable.Rows(i)("DataInicio"), EventosTable.Rows(i)("DataFim"), EventosTable.Rows(i)("Evento"))
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' PontoPrevisto is not reset between rows, so once a type 14 row returns True, the
            ' rows after it in the same pass are logged too.
            If DirectoriaAplicacao <> "" And PontoPrevisto Then
                LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia.Ini", "resultado=" & dblResultado & " " & Now & " " & Msg)
                dtTimeUltimaAccao = Now
            End If

            ' The last-run time is stamped for the event's type before its row is deleted.
            If EliminarEvento Then
                LordaVex.FuncoesWeb.AlteraCampoTabela("FixaTiposEventos", "UltimaExecucao", "'" & Format(Now, "yyyy-MM-dd HH:mm") & "'", "TipoEvento=" & EventosTable.Rows(i)("TipoEvento"))
                LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery("Delete From sisEventos Where Contador=" & EventosTable.Rows(i)("Evento"))
            End If
            i = i + 1
        End While
        EventosTable.Clear()

        ' dtTimeUltimaAccao starts at its default minimum, so the first pass always writes the
        ' heartbeat line.
        If DirectoriaAplicacao <> "" And DateDiff(DateInterval.Hour, dtTimeUltimaAccao, Now) >= 1 Then
            LordaVex.FuncoesWeb.GravaLinha((DirectoriaAplicacao & "\WelnoLia.Ini"), Now & " Execução de eventos. ")
            dtTimeUltimaAccao = Now
        Else
            ' In the PrmOperaPEvExecGr mode the application closes after a pass that did not need
            ' a heartbeat, so in that mode it runs only until its events are handled.
            If IntOperacao = PrmOperaPEvExecGr Then
                Form_Unload(0)
            End If
        End If

        Exit Sub
' Errors are only logged: the rows not yet handled stay in sisEventos and are read again after the
' next interval, since dtTime2 was already reset.
FixaTiposEventos_Err:
        LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", "WelnoLia, LerTxt() " & Now & " " & Err.Description)
    End Sub

    ''' <summary>
    ''' Exit runs in two phases through recursion. The first call, with sair False, either sets sair
    ''' directly in PrmOperaPEvExecGr mode or asks the user. The call it makes then has sair True,
    ''' deletes WelnoLia.Ini and ends the application.
    ''' </summary>
    Private Sub Form_Unload(ByVal Cancel As Integer)

        On Error GoTo Form_Unload_Err

        If Not sair Then
            If IntOperacao = PrmOperaPEvExecGr Then
                sair = True
                Form_Unload(0)
                Exit Sub
            Else
                If MsgBox("Deseja Sair da Aplicação?", vbQuestion + vbYesNo, "Sair") = vbYes Then
                    sair = True
                    Call Form_Unload(0)
                Else
                    Cancel = True
                End If
            End If
        Else
            ' Dir gives the bare file name only when the file exists, so the heartbeat file is
            ' deleted only if it is there.
            If Dir(DirectoriaAplicacao & "\WelnoLia.Ini") = "WelnoLia.Ini" Then
                Kill(DirectoriaAplicacao & "\WelnoLia.Ini")
            End If
            Application.Exit()
        End If

        Exit Sub
Form_Unload_Err:
        Resume Next
    End Sub

#Region "Funções Auxiliares"

    ''' <summary>
    ''' Adds progress lines at the top of the two text boxes, so the newest message is shown first.
    ''' In silent mode (MsgOk 0) it also sets the window title and calls Timer_Timer. When
    ''' Timer_Timer itself calls back here, the inner Timer_Timer returns at once because dtTime2
    ''' was just reset, as long as the interval's seconds part is above zero.
    ''' </summary>
    Public Function MostrarEvolucao(ByVal Msg0 As String, Optional ByVal Msg1 As String = "") As Object

        Dim segundos As Long
        MostrarEvolucao = ""
        segundos = DateDiff(DateInterval.Second, dtTime, Now)
        Dados0.Text = Msg0 & IIf(Dados0.Text <> "", vbCrLf & Dados0.Text, "")
        Dados1.Text = Msg1 & IIf(Dados1.Text <> "", vbCrLf & Dados1.Text, "")
        If MsgOk = 0 Then
            Me.Text = Msg1
            AutoSize = True
            Timer_Timer()
        End If

        ' DoEvents lets the form repaint and handle input while the long read loops run.
        Application.DoEvents()
    End Function


    ''' <summary>
    ''' Reads the Coleta table of the SQL base from the last collection date onward. Each row is
    ''' optionally appended to FicheiroTXT and written to the Access Cronos base, the web service or
    ''' both. A plain marking is written one row late, when the next row is seen, so an employee
    ''' card followed by an obra card can become one obra marking. The last row is handled after the
    ''' loop, then the new collection date is stored.
    ''' </summary>
    Public Function LerPontoServCom_Net() As String

        Dim dtDataHora As DateTime
        Dim dtDataHoraAnterior As DateTime
        Dim lngNumeroRelogio As Long
        Dim lngCodigoCartaoAnterior As Long
        Dim datatable1 As New System.Data.DataTable
        Dim datatable2 As New System.Data.DataTable
        Dim ArgUltimoPonto(100) As String
        Dim intMsg As Integer
        Dim objCronosWeb
        Dim CronosWebService As String
        Dim lngCartaoObraIni As Long
        Dim lngCartaoObraFim As Long
        Dim strHorasSegundas() As String
        Dim BaseCronosLigada As Boolean
        Dim ModuloObras As Boolean
        Dim FicheiroWebOk As Boolean
        Dim lngCodigoCartaoPassado As Long
        Dim strObra As String
        Dim strParamPonto As String
        Dim lngCodigoCartao As Long
        Dim lngCodigoCartaoAnt As Long
        Dim dtDataLeitura As Date
        Dim ligacao As String
        Dim strSql As String
        Dim intEmissor As Integer
        Dim intEmissorAnterior As Integer
        Dim strLerNumerosNaoIdentificados As String
        Dim blnSomenteNumerosIdentificados As Boolean
        Dim strTmp As String
        Dim strLinhaPonto As String
        Dim lngLigacao As Long
        Dim ApostrofeOuDardo As String

        On Error GoTo LerPontoServCom_Net_Err

        ' Access date literals use '#', other bases use quotes; the delimiter chosen here is used
        ' by the obra insert and the final update.
        ApostrofeOuDardo = "'"
        strTmp = ""
        objCronosWeb = Nothing
        CronosWebService = ""
        strParamPonto = ""
        LerPontoServCom_Net = ""
        ' In this method only an Access Cronos base sets BaseCronosLigada.
        If BaseAccessCronos <> "" Then
            ApostrofeOuDardo = "#"
            BaseCronosLigada = True
        End If

        ' With a local base, the obra card range, the last collection date and
        ' LerNumerosNaoIdentificados come from its configuration row.
        If intIdRelogio <> 0 And BaseCronosLigada Then
            strObra = LordaVex.FuncoesWeb.LerCamposTabela("SisConfiguracaoGeral", "Aplicacao,NumeroCartaoObrasInicio,NumeroCartaoObrasFim, RelogiosSoPonto", "Codigo=1")
            strHorasSegundas = Split(strObra, ";")
            ModuloObras = InStr(strHorasSegundas(0), "Obras") <> 0

            lngCartaoObraIni = Val(strHorasSegundas(1))
            lngCartaoObraFim = Val(strHorasSegundas(2))
            strTmp = LordaVex.FuncoesWeb.LerCampoTabela("sisConfiguracaoGeral", "DataUltimaRecolha", "Codigo=1", "")
            If strTmp <> "" Then
                dtDataUltimaRecolha = strTmp
            Else
                ' With no stored date, reading starts from today.
                dtDataUltimaRecolha = Now
            End If
            strLerNumerosNaoIdentificados = LordaVex.FuncoesWeb.LerCamposTabela("sisConfiguracaoGeral", "LerNumerosNaoIdentificados", "Codigo=1")
            strLerNumerosNaoIdentificados = strLerNumerosNaoIdentificados.Replace(";", "")
            ' "True" and "-1" both mean enabled, -1 being the numeric True of VB and Access.
            If InStr(1, strLerNumerosNaoIdentificados, "True") > 0 Or InStr(1, strLerNumerosNaoIdentificados, "-1") > 0 Then
                blnSomenteNumerosIdentificados = True
            Else
                blnSomenteNumerosIdentificados = False
            End If
        End If

        ' Se a Recolha é com serviços comutador para pontos CronosWeb
        If CronosWeb <> "" Then
            ' Set-up failures go to LerPontoServCom_Net_Err2, which disables the web flag and
            ' resumes, so local writing continues without the service.
            On Error GoTo LerPontoServCom_Net_Err2

            FicheiroWebOk = True
            CronosWebService = CronosWeb & "/cronosservice.asmx?wsdl"
            objCronosWeb = CreateObject("MSSOAP.SoapClient30")
            objCronosWeb.mssoapinit(CronosWebService)

            If FicheiroWebOk Then
                objCronosWeb.ConnectorProperty("EnableAutoProxy") = True
            End If

            On Error GoTo LerPontoServCom_Net_Err
        End If

        ' The service settings are read only when no local base supplied the date.
        If FicheiroWebOk And strTmp = "" Then
            strTmp = objCronosWeb.LerCamposTabela("sisConfiguracaoGeral", "DataUltimaRecolha", "Codigo=1")

            If MsgOk = 2 Then MsgBox("Data Ultima Recolha: " & strTmp)

            If strTmp <> "" Then
                dtDataUltimaRecolha = strTmp.Replace(";", "")
            End If

            strLerNumerosNaoIdentificados = objCronosWeb.LerCamposTabela("sisConfiguracaoGeral", "LerNumerosNaoIdentificados", "Codigo=1")
            strLerNumerosNaoIdentificados = strLerNumerosNaoIdentificados.Replace(";", "")

            If InStr(1, strLerNumerosNaoIdentificados, "True") > 0 Or InStr(1, strLerNumerosNaoIdentificados, "-1") > 0 Then
                blnSomenteNumerosIdentificados = True
            Else
                blnSomenteNumerosIdentificados = False
            End If
        End If

        If intIdRelogio <> 0 And FicheiroWebOk Then
            strObra = objCronosWeb.LerCamposTabela("SisConfiguracaoGeral", "Aplicacao,NumeroCartaoObrasInicio,NumeroCartaoObrasFim", "Codigo=1")
            If strObra <> "" Then
                strHorasSegundas = Split(strObra, ";")
                ModuloObras = InStr(strHorasSegundas(0), "Obras") <> 0
                lngCartaoObraIni = Val(strHorasSegundas(1))
                lngCartaoObraFim = Val(strHorasSegundas(2))
            End If
        End If

SQLBaseCronos:
        ' Leitura da última data recolhida na base de dados do Cronos
        dtDataLeitura = dtDataUltimaRecolha

        ' Leitura dos pontos com data >= à última data recolhida

        Dim SqlTmp As String
        ' Only the date part is compared, so every row of the last collection day is read again on
        ' each run.
        SqlTmp = "SELECT Coleta.IdRelogio, Coleta.CodigoCartao, Coleta.DataHora" _
                 & " FROM Coleta Where Coleta.DataHora>='" & Format(dtDataLeitura, "yyyy-MM-dd") & "'"
        datatable1 = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReaderBaseSql(SqlTmp)

        intMsg = 0
        While intMsg <= datatable1.Rows.Count - 1
            intEmissor = Val(datatable1.Rows(intMsg)("IdRelogio"))
            lngCodigoCartao = Val(datatable1.Rows(intMsg)("CodigoCartao"))
            lngCodigoCartaoPassado = lngCodigoCartao
            dtDataHora = datatable1.Rows(intMsg)("DataHora")
            If lngCodigoCartao > 0 Then
                ' Escrever o ponto no ficheiro de texto: Ponto.Txt
                If FicheiroTXT <> "" Then
                    ' Appends each row to the text file as clock, card, date and time, followed by
                    ' zeros.
                    strLinhaPonto = intEmissor & "," & lngCodigoCartao & "," & dtDataHora & ",0,0, 0"
                    LordaVex.FuncoesWeb.GravaLinha(FicheiroTXT, strLinhaPonto)
                End If

                ' Escrever o ponto na base de dados do Cronos
                If ModuloObras And lngCodigoCartaoAnt > 0 And Not (lngCodigoCartaoAnt >= lngCartaoObraIni And lngCodigoCartaoAnt <= lngCartaoObraFim) And lngCodigoCartao >= lngCartaoObraIni And lngCodigoCartao <= lngCartaoObraFim Then
                    ' lngCodigoCartaoPassado was set to the current card at the top of the loop,
                    ' so here it is always replaced by the previous card.
                    If (lngCodigoCartaoPassado = lngCodigoCartao) Then lngCodigoCartaoPassado = lngCodigoCartaoAnt
                    If lngCodigoCartaoPassado > 0 Then
                        strParamPonto = Str(lngCodigoCartao)
                        If BaseCronosLigada Then
                            ligacao = LordaVex.FuncoesWeb.InserirRegistoPontoObra(intIdRelogio, lngCodigoCartaoPassado, Format(dtDataHora, "yyyy-MM-dd HH:mm"), intEmissor, 0, strParamPonto, ApostrofeOuDardo, blnSomenteNumerosIdentificados)
                        End If
                        If FicheiroWebOk Then
                            On Error GoTo LerPontoServCom_Net_Err2
                            ligacao = objCronosWeb.InserirPontoObra(intIdRelogio, lngCodigoCartaoPassado, Format(dtDataHora, "yyyy-MM-dd HH:mm"), intEmissor, lngNumeroRelogio, strParamPonto)
                            On Error GoTo LerPontoServCom_Net_Err
                        End If

                    End If
                Else
                    ' Delayed write: at each row the previous row is written as a plain marking,
                    ' with its own time and clock, provided it was a positive card outside the
                    ' obra range. Rows 120 then 130 write 120 when 130 is read.
                    If lngCodigoCartaoAnt > 0 And Not (lngCodigoCartaoAnt >= lngCartaoObraIni And lngCodigoCartaoAnt <= lngCartaoObraFim) Then
                        If BaseCronosLigada Then
                            LordaVex.FuncoesWeb.InserirRegistoPonto(Str(lngCodigoCartaoAnt), dtDataHoraAnterior, intEmissorAnterior, 0, 0, blnSomenteNumerosIdentificados, False)
                        End If
                        If FicheiroWebOk Then
                            On Error GoTo LerPontoServCom_Net_Err2
                            ligacao = objCronosWeb.InserirPonto(lngCodigoCartaoAnt, Format(dtDataHoraAnterior, "yyyy-MM-dd HH:mm"), intEmissorAnterior, lngNumeroRelogio)
                            On Error GoTo LerPontoServCom_Net_Err
                        End If

                    End If
                End If
            End If

            ' Keeps the latest marking time, which becomes the next collection date.
            If dtDataLeitura < dtDataHora Then dtDataLeitura = dtDataHora
            lngCodigoCartaoAnterior = lngCodigoCartao
            lngCodigoCartaoAnt = lngCodigoCartao
            intEmissorAnterior = intEmissor
            dtDataHoraAnterior = dtDataHora
            intMsg = intMsg + 1
        End While

        ' After the loop the "previous" variables hold the last row, so this block writes the row
        ' that the one-row delay left unwritten.
        If intMsg > 0 Then
            ' Escrever o último ponto na base de dados do Cronos
            If ModuloObras And lngCodigoCartaoAnt > 0 And lngCodigoCartao >= lngCartaoObraIni And lngCodigoCartao <= lngCartaoObraFim Then
                If (lngCodigoCartaoPassado = lngCodigoCartao) Then lngCodigoCartaoPassado = lngCodigoCartaoAnt
                If lngCodigoCartaoPassado > 0 Then
                    If BaseCronosLigada Then
                        ligacao = LordaVex.FuncoesWeb.InserirRegistoPontoObra(intIdRelogio, lngCodigoCartaoPassado, Format(dtDataHora, "yyyy-MM-dd HH:mm"), intEmissor, 0, Str(lngCodigoCartao), ApostrofeOuDardo, blnSomenteNumerosIdentificados)
                    End If
                    If FicheiroWebOk Then
                        On Error GoTo LerPontoServCom_Net_Err2
                        ligacao = objCronosWeb.InserirPontoObra(intIdRelogio, lngCodigoCartaoPassado, Format(dtDataHora, "yyyy-MM-dd HH:mm"), intEmissor, lngNumeroRelogio, strParamPonto)
                        On Error GoTo LerPontoServCom_Net_Err
                    End If
                End If
            Else
                If lngCodigoCartaoAnt > 0 And Not (lngCodigoCartaoAnt >= lngCartaoObraIni And lngCodigoCartaoAnt <= lngCartaoObraFim) Then
                    If BaseCronosLigada Then
                        LordaVex.FuncoesWeb.InserirRegistoPonto(Str(lngCodigoCartaoAnt), dtDataHoraAnterior, intEmissorAnterior, 0, 0, blnSomenteNumerosIdentificados, False)
                    End If
                    If FicheiroWebOk Then
                        On Error GoTo LerPontoServCom_Net_Err2
                        ligacao = objCronosWeb.InserirPonto(lngCodigoCartaoPassado, Format(dtDataHora, "yyyy-MM-dd HH:mm"), intEmissor, lngNumeroRelogio)
                        On Error GoTo LerPontoServCom_Net_Err
                    End If
                End If
            End If
            ' Only the date part of the latest marking is stored, which is why the next run starts
            ' again at the beginning of that day.
            datatable1.Clear()

            ' Escrever a última data de leitura na base de dados do Cronos

            If BaseCronosLigada Then
                strSql = "Update sisConfiguracaoGeral Set DataUltimaRecolha=" & ApostrofeOuDardo & Format(dtDataLeitura, "yyyy-MM-dd") & ApostrofeOuDardo & " Where sisConfiguracaoGeral.Codigo=1"
                lngLigacao = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strSql)
            End If

            ' Arquivar o ficheiro: "Ponto.TXt" com o nome: DoToWinPonto.Txt"
            If DirectoriaArquivo <> "" Then
                ' FicheiroTXT is archived under the latest marking time once all rows are written.
                RecolhaDados.ArquivarFicheiro2(FicheiroTXT, dtDataLeitura, DirectoriaArquivo, ".Txt")
            End If
        Else
            ' With no rows, the collection date is left unchanged and the empty run is logged.
            Dim Msg As String
            Msg = "não existem registos com data >= '" & Format(dtDataLeitura, "dd-MM-yyyy") & "'"
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", Now & " " & Msg)
        End If
        Exit Function
' Any error outside the web calls ends the method before the collection date is updated, so the
' next run reads the same rows again.
LerPontoServCom_Net_Err:
        LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", "WelnoLia, LerTxt() " & Now & " " & Err.Description)
        Exit Function
' A web error disables the service for the rest of this run and resumes, while the local base
' keeps receiving rows.
LerPontoServCom_Net_Err2:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (LerPontoServCom_Net() ) CronosWeb: " & CronosWeb & " " & Err.Description, vbCritical, "Erro")
        End If
        FicheiroWebOk = False
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the Firmas code for a description through the web service, creating the firm when
    ''' none matches. The new code is the current maximum plus one, passed through rshift with fill
    ''' "0" and width 6. The result is empty for an empty description, without web access, when the
    ''' write does not answer "Ok", or on any error.
    ''' </summary>
    Function Firma(ByVal strDescFirma As String, ByVal strTipo As String, ByVal LigacaoWebOk As Boolean) As String

        Dim objCronosWeb
        Dim CronosWebService As String
        Dim strFirma As String
        Dim strMsg1 As String

        strFirma = ""
        On Error GoTo Firma_Err
        Firma = ""

        If strDescFirma <> "" Then
            If LigacaoWebOk Then
                CronosWebService = CronosWeb & "/cronosservice.asmx?wsdl"
                Dim ResultTmp As String
                objCronosWeb = CreateObject("MSSOAP.SoapClient30")
                objCronosWeb.mssoapinit(CronosWebService)

                strFirma = objCronosWeb.LerCamposTabela("Firmas", "Firma", "Descricao='" & strDescFirma & "'")
                ' Only the first ';'-separated field of the reply is the code.
                strFirma = strFirma.Split(";"c)(0)

                If strFirma = "" Then
                    ResultTmp = objCronosWeb.LerCamposTabela("Firmas", "Max(Firma)", "1=1")
                    ResultTmp = Replace(ResultTmp, ";", "")
                    strFirma = LordaVex.FuncoesWeb.rshift(Str(Val(ResultTmp) + 1), "0", 6)
                    strMsg1 = objCronosWeb.GravarDadosTabela("Firmas", "Firma, Descricao, Activa, Cliente", "'" & strFirma & "', '" & strDescFirma & "', -1, -1")
                    If strMsg1 = "Ok" Then
                        Firma = strFirma
                    End If
                Else
                    Firma = strFirma
                    Exit Function
                End If
            End If
        End If
        Exit Function
Firma_Err:
        Exit Function
    End Function

    ''' <summary>
    ''' Same lookup-or-create pattern for Fases, but the new code stays numeric: with a maximum of
    ''' 7, Str gives " 8", including the leading space Str adds.
    ''' </summary>
    Function Fase(ByVal strDescFase As String, ByVal LigacaoWebOk As Boolean) As String

        Dim objCronosWeb
        Dim CronosWebService As String
        Dim strFase As String

        strFase = ""
        On Error GoTo Fase_Err
        Fase = ""

        If strDescFase <> "" Then
            If LigacaoWebOk Then

                CronosWebService = CronosWeb & "/cronosservice.asmx?wsdl"
                Dim ResultTmp As String
                objCronosWeb = CreateObject("MSSOAP.SoapClient30")
                objCronosWeb.mssoapinit(CronosWebService)

                strFase = objCronosWeb.LerCamposTabela("Fases", "Fase", "DescricaoFase='" & strDescFase & "'")
                strFase = strFase.Split(";"c)(0)

                If strFase = "" Then
                    ResultTmp = objCronosWeb.LerCamposTabela("Fases", "Max(Fase)", "1=1")
                    ResultTmp = Replace(ResultTmp, ";", "")
                    strFase = Str(Val(ResultTmp) + 1)

                    Dim strMsg1 As String
                    strMsg1 = objCronosWeb.GravarDadosTabela("Fases", "Fase, DescricaoFase, Activa", strFase & ", '" & strDescFase & "', -1")

                    If strMsg1 = "Ok" Then
                        Fase = strFase
                    End If
                Else
                    Fase = strFase
                    Exit Function
                End If
            End If
        End If
        Exit Function
Fase_Err:
        Exit Function
    End Function

    ''' <summary>
    ''' Returns the Ligacao number of a planned obra phase through the web service. Any zero or
    ''' empty key, or no web access, gives 0. An existing value is returned as found; otherwise the
    ''' maximum plus one is returned, without inserting a row.
    ''' </summary>
    Function Ligacao(ByVal intEmissor As Integer, ByVal lngNumeroObra As Long, ByVal strOficina As String, ByVal intNumOrdem As Integer, ByVal LigacaoWebOk As Boolean) As Long
        Dim objCronosWeb
        Dim CronosWebService As String
        Dim lngLigacao As Long

        On Error GoTo Ligacao_Err
        Ligacao = 0
        If intEmissor = 0 Or lngNumeroObra = 0 Or strOficina = "" Or intNumOrdem = 0 Then
        Else
            If LigacaoWebOk Then
                CronosWebService = CronosWeb & "/cronosservice.asmx?wsdl"
                objCronosWeb = CreateObject("MSSOAP.SoapClient30")
                objCronosWeb.mssoapinit(CronosWebService)
                ' Val stops at the first character it cannot read, so the trailing ';' of the
                ' reply is ignored; a reply of "40;" reads as 40.
                lngLigacao = Val(objCronosWeb.LerCamposTabela("PlaneamentoObrasFases", "Ligacao", "Emissor=" & intEmissor & " And NumeroObra=" & lngNumeroObra & " And Oficina='" & strOficina & "' And NumOrdem=" & intNumOrdem))

                If lngLigacao = 0 Then
                    ' With a stored maximum of 40 the new number is 41, but two calls before any
                    ' insert would both return 41.
                    lngLigacao = Val(objCronosWeb.LerCamposTabela("PlaneamentoObrasFases", "Max(Ligacao)", "1=1"))
                    lngLigacao = lngLigacao + 1
                    Return lngLigacao
                Else
                    Return lngLigacao
                End If
            End If
        End If

        Exit Function
Ligacao_Err:
        Exit Function
    End Function

#End Region
End Class
