''' <summary>
''' Reads the program's settings from the command line and, optionally, from a Parametros.Ini file,
''' then runs each requested operation code in order. Main collects the raw entries into one string
''' array, LerFicheiroParametros appends file lines to it, and lerParametros turns every entry into
''' a value in the Public module fields. Main then loops over Operacoes and calls ProcessarOperacao
''' for each code, which dispatches on IntOperacao to forms, processing routines, a browser login or
''' a SOAP lookup. All state is shared through these module fields, so parsing must finish before
''' any operation reads them. RunCronosMde starts the Access runtime on Cronos.mde with optional
''' e-mail and report arguments.
''' </summary>
Module Principal
    ''' <summary>
    ''' MsgOk starts at -1 to mean "not given"; Main turns a remaining -1 into 0, so the later
    ''' checks for greater than 0 and equal to 2 both fail.
    ''' </summary>
    Public MsgOk As Integer = -1, MsgLog As Integer = 0
    Public BaseAccessCronos As String = "", BaseSqlCronos As String = "", UtilizadorSql As String, PassWordSql As String, strServidor As String, OdbcSql As String
    ''' <summary>
    ''' An upper bound of 50 gives the holiday arrays 51 rows (0 to 50), each with two columns (0
    ''' and 1).
    ''' </summary>
    Public Const MAX_FERIADOS = 50
    ''' <summary>
    ''' Operacoes holds up to 11 operation codes taken from /OPERACAO=; Main runs them in order and
    ''' stops at the first one whose Val is not positive.
    ''' </summary>
    Public intTotFeriados As Integer, Feriados(MAX_FERIADOS, 1) As Object, FeriadosDescricao(MAX_FERIADOS, 1) As String, intReset As Integer, Operacoes(10) As String
    Public Const OBJ_PESSOAL = 40, OBJ_DIGITAIS = 41
    Public strIdentificador As String = "", strPalavraPasse As String = ""
    ''' <summary>
    ''' Relogios has one row per clock index, and its columns are filled by lerParametros: 0 from
    ''' the clock numbers, 1 from /IP=, 2 from /RELOGIO= and 3 from /BAUDRATE=. The default New
    ''' Date(3000000000) is 3,000,000,000 ticks of 100 ns, which is 300 seconds (00:05:00 on the
    ''' first day), until /INTERVALOPONTOSREPETIDOS= replaces it.
    ''' </summary>
    Public strModulo As Object, Relogios(20, 3) As String, DirectoriaAplicacao As String, Aplicacao As String, FicheiroTXT As String, DirectoriaArquivo As String, CronosWeb As String, CronosWebLogin As String, intBaud_Rate As Long, strEndereco As String, numRelogio As Byte, nCom As Integer, dtDataUltimaRecolha As Date, strModeloRelogio As String, dblEliminarAposRecolha As Boolean, IntOperacao As Integer, lngParametro As Long, lngParametroValor As Long, strParametroValor As String, dblOnLine As Boolean, strFormatoHora As String, intIdRelogio As Integer, dtIntervaloPontosRepetidos As Date = New Date(3000000000), lngUtilizadorActual As Long, NumeroDigitos As Integer, strMSAccessPath As String, strLocalizacaoFidedigna As String, dtDataProximaRef As Date, strEmail As String, strNomeRelatorio As String, strFiltroRelatorio As String
    Public FichSeparador As String = "", FichNumeroEmpregado As String = "", FichDataHora As String = "", FichDataHoraFormato As String = "", FichNumeroRelogio As String = "", FichEmissor As String = "", FichOrdemTrabalho As String = "", FichOficina As String = "", FichFase As String = "", FicheiroImportacao As String = "", FichTabela1Campos As String = "", FichTabela2Campos As String = "", FichTabela3Campos As String = ""
    Public lngHorarioAcesso As Long, HoraFormato As String = "HH:mm", FicheiroTXTDestino As String, dblCentroCustoData As Boolean = False, lngNumeroEmpregado As Long, lngTotalEmpregados As Long, strFiltroEntrada As String
    Public lngEvento As Long

    ''' <summary>
    ''' Runs the whole program once: it builds the entry list, reads the parameters file when asked,
    ''' parses everything, and then runs the operations. Because the settings live in module fields,
    ''' the order here is parse, then process.
    ''' </summary>
    Public Sub Main()
        ' strArray has 21 slots (0 to 20), and LerFicheiroParametros may enlarge it with ReDim
        ' Preserve. Separador only marks how far Main has got; nothing in Main reads it.
        Dim strArray(20) As String, Separador As Integer = 1, Cont As Integer, strParametros As String

        Dim strFicheiroOrigemTXT As String
        Dim strResultado As String

        ' lerParametros only assigns the settings it finds, so these fields start from known
        ' defaults before parsing.
        DirectoriaAplicacao = ""
        FicheiroTXT = ""
        FicheiroImportacao = ""
        FichTabela1Campos = ""
        FichTabela2Campos = ""
        FichTabela3Campos = ""
        HoraFormato = "HH:mm"
        ' strArray receives the command-line text after ConverteString has broken it up with the
        ' separator " /".
        LordaVex.FuncoesWeb.ConverteString(Trim(Command()), strArray, " /")
        ' Dir returns the file name when the file exists, so the right-hand test means "no
        ' arguments and Parametros.Ini is in the current directory". For example, starting with no
        ' arguments next to the file reads it, and so does passing Parametros.Ini as the first
        ' argument.
        If (strArray(0) <> "" And UCase(strArray(0)) = "PARAMETROS.INI") Or (UCase(Dir(CurDir() & "\Parametros.Ini")) = "PARAMETROS.INI" And strArray(0) = "") Then
            LerFicheiroParametros(CurDir() & "\Parametros.Ini", strArray)
        End If
        strParametros = ""
        ' This first pass may set DirectoriaAplicacao, which enables the logging and the ChDir
        ' below.
        lerParametros(strArray, strParametros, Operacoes)
        If (DirectoriaAplicacao <> "") Then
            If MsgOk > 0 Then
                LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "WelnoLia, " & Now & " Main(" & DirectoriaAplicacao & ")")
            End If
            ' Switching directory makes later CurDir() calls, such as the fallback in
            ' ProcessarOperacao, resolve to the application directory.
            ChDir(DirectoriaAplicacao)
        End If
        ' With "/PARAMETROS.INI" as the first entry, the file in DirectoriaAplicacao is appended
        ' after the existing entries, and the whole array is parsed again. Entries from the file
        ' come later in the array, so they overwrite values set earlier in this pass.
        If (strArray(0) <> "" And UCase(strArray(0)) = "/PARAMETROS.INI") And DirectoriaAplicacao <> "" Then
            If MsgOk > 0 And (DirectoriaAplicacao <> "") Then
                LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "WelnoLia, " & Now & " Main(Parametros.Ini)")
            End If
            LerFicheiroParametros(DirectoriaAplicacao & "\Parametros.Ini", strArray)
            lerParametros(strArray, strParametros, Operacoes)
        End If
        ' A value of -1 here means no /MSGOK= entry was seen, so message boxes and logging stay
        ' off.
        If MsgOk = -1 Then
            MsgOk = 0
        End If

        strResultado = ""
        ' Only entries 0 to 12 are echoed, and the password entry is masked by
        ' OcultarPalavraPasse. Entries equal to "/" are skipped.
        For Cont = 0 To 12
            If strArray(Cont) <> "" And strArray(Cont) <> "/" Then
                strResultado = strResultado & Cont & "=" & OcultarPalavraPasse(strArray(Cont)) & vbNewLine
            End If
        Next
        Separador = 2
        If MsgOk = 2 Then
            MsgBox("Parametros: " & vbNewLine & strResultado)
        End If
        If MsgOk > 0 And (DirectoriaAplicacao <> "") Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "WelnoLia, " & Now & " Main(strParametros=" & strResultado & ")")
        End If
        ' With no operation given, "0" makes the loop below run zero times, because Val("0") is
        ' not greater than 0.
        If Operacoes(0) = "" Then
            Operacoes(0) = "0"
        End If

        ' The original file pattern is kept, because each pass of the loop rewrites FicheiroTXT.
        strFicheiroOrigemTXT = FicheiroTXT

        Separador = 3
        Cont = 0
        If MsgOk > 0 And (DirectoriaAplicacao <> "") Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "WelnoLia, " & Now & " Main(Operacoes=" & Operacoes(Cont) & ")")
        End If
        ' For example, Operacoes = {"1", "52", ""} runs operation 1, then 52, and stops at the
        ' empty slot.
        Do While Val(Operacoes(Cont)) > 0
            Separador = 4
            IntOperacao = Val(Operacoes(Cont))
            FicheiroTXT = strFicheiroOrigemTXT
            ' A "*" in the file name becomes "Registos" for operation 1 (so "C:\Dados\*.txt"
            ' becomes "C:\Dados\Registos.txt"). Operation 20 keeps the pattern unchanged, and
            ' every other operation gets an empty file name.
            If InStr(1, FicheiroTXT, "*") <> 0 And IntOperacao <> 20 Then
                If IntOperacao = 1 Then
                    FicheiroTXT = FicheiroTXT.Replace("*", "Registos")
                Else
                    FicheiroTXT = ""
                End If
            End If
            Separador = 5
            ' ProcessarOperacao reads IntOperacao and the other module fields set above, and its
            ' return value is not used.
            ProcessarOperacao(strArray, strParametros)

            Cont = Cont + 1
        Loop

    End Sub

    ''' <summary>
    ''' Masks only entries that start with "/PALAVRAPASSE=", in any case: "/palavrapasse=abc"
    ''' becomes "/PALAVRAPASSE=***". Shorter or different text is returned as is.
    ''' </summary>
    Private Function OcultarPalavraPasse(ByVal strTexto As String) As String
        If UCase(Mid(strTexto, 1, 14)) = "/PALAVRAPASSE=" Then Return "/PALAVRAPASSE=***"
        Return strTexto
    End Function

    ''' <summary>
    ''' Runs the single operation in IntOperacao. Some codes open a form and return at once, while
    ''' others fall through to the clock-model dispatch further down. Any runtime error jumps to
    ''' Erro_Principal, and separador (1, 2 or 3) records which stage had been reached. The result
    ''' is always "".
    ''' </summary>
    Function ProcessarOperacao(ByVal parametros() As String, ByVal strTxtIni As String) As String
        Dim numRegistos As Long

        On Error GoTo Erro_Principal

        Dim separador As Integer = 1
        Dim msg As String
        ProcessarOperacao = ""

        ' A current-directory fallback gives the log and marker files a folder even when
        ' /DIRECTORIAAPLICACAO= was absent.
        If DirectoriaAplicacao = "" Then
            DirectoriaAplicacao = CurDir()
        End If

        If MsgOk > 0 And DirectoriaAplicacao <> "" Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "WelnoLia, " & Now & " Principal(" & DirectoriaAplicacao & ")")
        End If
        ' Five digits is the default when /NUMERODIGITOS= was missing or zero.
        If NumeroDigitos = 0 Then NumeroDigitos = 5
        ' Operation 21 registers the login with the computer name, then opens the login URL
        ' through WScript.Shell Run. This branch does not return here; the model dispatch below
        ' exits for operation 21.
        If IntOperacao = 21 Then
            Dim strLocalizacao As String, msg2 As String
            Dim objShell As Object


            strLocalizacao = LordaVex.FuncoesWeb.NomeComputador()

            ' A returned message containing "Erro" is logged to WelnoLia_Erros.txt, but the login
            ' page is opened regardless.
            msg = InserirPessoalLogin_(strIdentificador, strLocalizacao, CronosWeb & "_S")
            If InStr(msg, "Erro") > 0 Then
                LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Erros.txt", "WelnoLia, " & Now & " " & msg)
            End If
            ' A "/" is added only when CronosWeb lacks one, and the password is joined to the
            ' identifier with ";". For example, identifier U1, password x and computer PC1 give
            ' loginpage.aspx?Identificador=U1;x&Localizacao=PC1.
            msg2 = CronosWeb & IIf(Right(CronosWeb, 1) = "/", "", "/") & "loginpage.aspx?Identificador=" & strIdentificador & IIf(strPalavraPasse = "", "", ";") & strPalavraPasse & "&Localizacao=" & strLocalizacao
            objShell = CreateObject("wscript.shell")
            objShell.run(msg2)
        ElseIf IntOperacao = 30 Then
            Dim frmLogEx As Form
            frmLogEx = New frmLogExecucao
            ProcessamentoPonto(False, 0, 0, Date.MinValue, Now, 0, "")
            frmLogEx.Show()
            Exit Function
        End If

        If MsgOk > 0 And DirectoriaAplicacao <> "" Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "WelnoLia, " & Now & " Principal(Operacao=" & IntOperacao & ")")
        End If

        ' Operations 31 to 33 only open the execution-log form without waiting, and return.
        If IntOperacao = 30 Or IntOperacao = 31 Or IntOperacao = 32 Or IntOperacao = 33 Then
            Dim frmLogEx As Form
            'Aceder ao formulario para processar os pontos no Cronos
            frmLogEx = New frmLogExecucao
            frmLogEx.Show()
            Exit Function
        ElseIf IntOperacao = 50 Then
        ElseIf IntOperacao = 51 Or IntOperacao = 53 Then

        ElseIf IntOperacao = 52 Then
            '52
            If DirectoriaAplicacao <> "" Then LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia.Ini", "Execucao em curso Operação 52 " & Now)
            ' And binds tighter than Or, so this reads as an Access database, or an SQL database
            ' together with a server.
            If (BaseAccessCronos <> "" Or BaseSqlCronos <> "" And strServidor <> "") Then
                ' The SQL routine is used only when an SQL database is named and TemCampo returns
                ' True for DiasProcEmpregado/Horario1; otherwise the Access routine runs with the
                ' same arguments.
                If BaseSqlCronos <> "" And TemCampo("DiasProcEmpregado", "Horario1") Then
                    DiasProcessamentoEmpregadoSql(0, 0, Date.MinValue, Date.MinValue, True, 0, lngEvento, 0)
                Else
                    DiasProcessamentoEmpregado(0, 0, Date.MinValue, Date.MinValue, True, 0, lngEvento, 0)
                End If
            End If

            ' Dir returns the name as stored on disk, and this code wrote the file with exactly
            ' this spelling.
            If Dir(DirectoriaAplicacao & "\WelnoLia.Ini") = "WelnoLia.Ini" Then
                Kill(DirectoriaAplicacao & "\WelnoLia.Ini")
            End If
            Exit Function

        ElseIf IntOperacao = 54 Then
            ' Operation 54 shows the name returned by the web service and then continues to the
            ' dispatch below.
            MsgBox("Utilizador: " & lerUtilizador(lngNumeroEmpregado, CronosWeb))


        End If
        separador = 2
        strFormatoHora = "HH:mm:ss"


        ' Operation 0 becomes 1 (import access records) when an Access database or text file is
        ' set, and becomes 2 (read from clocks) otherwise.
        If (BaseAccessCronos <> "" Or FicheiroTXT <> "") And IntOperacao = 0 Then
            IntOperacao = 1 'Importar pontos de acesso.

        ElseIf IntOperacao = 0 Then
            IntOperacao = 2 'Importar pontos do Relogio(n).
        End If

        ' Online mode is on only for operations 14 and 15, which are also the ones that open the
        ' ZK form modally below.
        dblOnLine = (IntOperacao = 14 Or IntOperacao = 15)

        ' The SDK model names are mapped to their ZK equivalents, so the single ZK check below
        ' covers both spellings.
        If strModeloRelogio = "SDK" Then strModeloRelogio = "ZK"

        If strModeloRelogio = "SDK_P" Then strModeloRelogio = "ZK_P"

        If strModeloRelogio = "SDK_C" Then strModeloRelogio = "ZK_C"

        separador = 3
        ' Operations 20 and 23 are tested first, so they open the text-reader form whatever clock
        ' model is set.
        If IntOperacao = 20 Or IntOperacao = 23 Then
            Dim frmLerTxt As Form
            frmLerTxt = New frmLerTxt
            frmLerTxt.Show()
            Exit Function
        ElseIf (strModeloRelogio = "ZK" Or strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_P" Or strModeloRelogio = "ZK_Face") Then
            ' 19200 is the baud rate used when neither /BAUDRATE= nor its list supplied one.
            If intBaud_Rate = 0 Then intBaud_Rate = 19200
            Dim frmRelogiosZK As Form
            frmRelogiosZK = New frmRelogiosZK
            ' ShowDialog blocks until the form closes for the online operations; Show returns at
            ' once for the others.
            If IntOperacao = 14 Or IntOperacao = 15 Then
                frmRelogiosZK.ShowDialog()
            Else
                frmRelogiosZK.Show()
            End If
            Exit Function
        ElseIf strModeloRelogio = "HENRY" Then
            Exit Function
        ElseIf UCase(strModeloRelogio) = "LERCOM" Or IntOperacao = 21 Then
            Exit Function
        ElseIf IntOperacao = 60 Then
            Dim frmLigarBDSql As Form
            frmLigarBDSql = New frmLigarBDSql
            frmLigarBDSql.Show()
        ElseIf IntOperacao = 61 Or parametros(0) = "" Or strMSAccessPath <> "" Then

        End If

        Exit Function

' Errors are shown only when MsgOk is 2; otherwise the function ends quietly and returns "".
Erro_Principal:
        If MsgOk = 2 Then MsgBox("Erro imprevisto : Principal() Linha " & separador & " - " & Err.Description, MsgBoxStyle.Critical, "Erro")

    End Function

    ''' <summary>
    ''' Entries are read in order up to the last index, stopping at the first empty one. Each is matched
    ''' by its prefix without regard to case. The first matching branch wins, and unknown entries
    ''' are ignored. The return value is always "".
    ''' </summary>
    Function lerParametros(ByVal parametros() As String, ByRef strTxtIni As String, ByRef Operacoes() As String) As String
        ' strArray (51 slots) is reused for every semicolon-separated list. Because this function
        ' has no error handler, a failed CInt, CLng or implicit conversion below propagates to the
        ' caller.
        Dim strArray(50) As String, Cont As Integer, strDiv As String, Cont2 As Integer
        Cont = 0
        strDiv = ""

        If MsgOk > 0 And DirectoriaAplicacao <> "" Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "WelnoLia, " & Now & " lerParametros(" & Cont & ")" & OcultarPalavraPasse(parametros(Cont)) & ")")
        End If

        ' AndAlso checks the index before reading the slot, so a full array never reads past its
        ' end. An empty entry ends parsing even if more entries follow it.
        Do While Cont <= UBound(parametros) AndAlso parametros(Cont) <> ""
            ' For example, "/OPERACAO=1;52" sets IntOperacao to 1, Operacoes(0) to "1" and
            ' Operacoes(1) to "52"; copying stops at the first empty item.
            If UCase(Mid(parametros(Cont), 1, 10)) = "/OPERACAO=" Then
                Funcoes.ConverteString(Trim(Mid(parametros(Cont), 11)), strArray, ";")
                IntOperacao = CInt(strArray(0))
                For Cont2 = 0 To strArray.Length - 1 'Parametro 1 contem o numero da operação. A partir daqui assumesse que estes parametros sao opcionais.
                    If strArray(Cont2) <> "" Then

                        Operacoes(Cont2) = strArray(Cont2)
                    Else
                        Exit For
                    End If
                Next

            ElseIf UCase(Mid(parametros(Cont), 1, 5)) = "/COM=" Then
                nCom = Val(Mid(parametros(Cont), 6))

            ElseIf Val(parametros(Cont)) > 0 And parametros(Cont) <> "2010" Then
                nCom = Val(parametros(Cont))

            ElseIf UCase(Mid(parametros(Cont), 1, 15)) = "/NUMERODIGITOS=" Then
                NumeroDigitos = Val(Mid(parametros(Cont), 16))

            ElseIf UCase(Mid(parametros(Cont), 1, 4)) = "/IP=" Then
                Funcoes.ConverteString(Trim(Mid(parametros(Cont), 5)), strArray, ";")
                strEndereco = strArray(0)
                For Cont2 = 0 To strArray.Length - 1
                    If strArray(Cont2) <> "" Then
                        Relogios(Cont2, 1) = strArray(Cont2)
                    Else
                        Exit For
                    End If
                Next
            ElseIf UCase(Mid(parametros(Cont), 1, 4)) = "/USB" Then ' ZKemkeepper com Relogios USB
                strEndereco = "Usb"

            ElseIf UCase(Mid(parametros(Cont), 1, 12)) = "/NUMRELOGIO=" Then
                Funcoes.ConverteString(Trim(Mid(parametros(Cont), 13)), strArray, ";")
                ' numRelogio is a Byte, so the implicit conversion throws for text that is not a
                ' number from 0 to 255.
                numRelogio = strArray(0)
                For Cont2 = 0 To strArray.Length - 1
                    If strArray(Cont2) <> "" Then
                        Relogios(Cont2, 0) = strArray(Cont2)
                    Else
                        Exit For
                    End If
                Next
            ElseIf UCase(Mid(parametros(Cont), 1, 15)) = "/NUMERORELOGIO=" Then
                Funcoes.ConverteString(Trim(Mid(parametros(Cont), 16)), strArray, ";")
                numRelogio = strArray(0)
                For Cont2 = 0 To strArray.Length - 1
                    If strArray(Cont2) <> "" Then
                        Relogios(Cont2, 0) = strArray(Cont2)
                    Else
                        Exit For
                    End If
                Next
            ElseIf UCase(Mid(parametros(Cont), 1, 13)) = "/FICHEIROTXT=" Then

                FicheiroTXT = Trim(Mid(parametros(Cont), 14))


            ElseIf UCase(Mid(parametros(Cont), 1, 19)) = "/DIRECTORIAARQUIVO=" Then
                DirectoriaArquivo = Trim(Mid(parametros(Cont), 20))
            ElseIf UCase(Mid(parametros(Cont), 1, 20)) = "/FICHEIROTXTDESTINO=" Then
                FicheiroTXTDestino = Trim(Mid(parametros(Cont), 21))
            ElseIf UCase(Mid(parametros(Cont), 1, 15)) = "/FICHSEPARADOR=" Then
                FichSeparador = Trim(Mid(parametros(Cont), 16))
            ElseIf UCase(Mid(parametros(Cont), 1, 21)) = "/FICHNUMEROEMPREGADO=" Then
                FichNumeroEmpregado = Trim(Mid(parametros(Cont), 22))
            ElseIf UCase(Mid(parametros(Cont), 1, 14)) = "/FICHDATAHORA=" Then
                FichDataHora = Trim(Mid(parametros(Cont), 15))
            ElseIf UCase(Mid(parametros(Cont), 1, 21)) = "/FICHDATAHORAFORMATO=" Then
                FichDataHoraFormato = Trim(Mid(parametros(Cont), 22))
            ElseIf UCase(Mid(parametros(Cont), 1, 13)) = "/HORAFORMATO=" Then
                HoraFormato = Trim(Mid(parametros(Cont), 14))
            ElseIf UCase(Mid(parametros(Cont), 1, 19)) = "/FICHNUMERORELOGIO=" Then
                FichNumeroRelogio = Trim(Mid(parametros(Cont), 20))
            ElseIf UCase(Mid(parametros(Cont), 1, 13)) = "/FICHEMISSOR=" Then
                FichEmissor = Trim(Mid(parametros(Cont), 14))
            ElseIf UCase(Mid(parametros(Cont), 1, 19)) = "/FICHORDEMTRABALHO=" Then
                FichOrdemTrabalho = Trim(Mid(parametros(Cont), 20))

            ElseIf UCase(Mid(parametros(Cont), 1, 13)) = "/FICHOFICINA=" Then
                FichOficina = Trim(Mid(parametros(Cont), 14))
            ElseIf UCase(Mid(parametros(Cont), 1, 10)) = "/FICHFASE=" Then
                FichFase = Trim(Mid(parametros(Cont), 11))


            ElseIf UCase(Mid(parametros(Cont), 1, 18)) = "/BASEACCESSCRONOS=" Then
                BaseAccessCronos = Trim(Mid(parametros(Cont), 19))
            ElseIf UCase(Mid(parametros(Cont), 1, 12)) = "/BASEACCESS=" Then
                BaseAccessCronos = Trim(Mid(parametros(Cont), 13))
            ElseIf UCase(Mid(parametros(Cont), 1, 11)) = "/CRONOSWEB=" Then
                CronosWeb = Trim(Mid(parametros(Cont), 12))
            ElseIf UCase(Mid(parametros(Cont), 1, 27)) = "/CRONOSWEBREENCAMINHAMENTO=" Then
            ElseIf UCase(Mid(parametros(Cont), 1, 10)) = "/SERVIDOR=" Then
                ' Unlike most settings, the server and SQL names are stored without Trim.
                strServidor = Mid(parametros(Cont), 11)
            ElseIf UCase(Mid(parametros(Cont), 1, 15)) = "/BASESQLCRONOS=" Then
                ' The ODBC name defaults to "Cronos" only if /ODBCSQL= has not set it yet; a later
                ' /ODBCSQL= entry still replaces it. The SQL user and password are always fixed by
                ' this branch.
                BaseSqlCronos = Mid(parametros(Cont), 16)
                If OdbcSql = "" Then OdbcSql = "Cronos"
                UtilizadorSql = "cronos"
                PassWordSql = "<SQL_PASSWORD>"
            ElseIf UCase(Mid(parametros(Cont), 1, 9)) = "/ODBCSQL=" Then
                OdbcSql = Mid(parametros(Cont), 10)
            ElseIf UCase(Mid(parametros(Cont), 1, 7)) = "/MSGOK=" Then
                ' A value above 0 writes WelnoLia_Log.txt, and 2 also shows message boxes.
                MsgOk = Val(Mid(parametros(Cont), 8))
            ElseIf UCase(Mid(parametros(Cont), 1, 8)) = "/MSGLOG=" Then
                ' MsgLog is only stored here.
                MsgLog = Val(Mid(parametros(Cont), 9))
            ElseIf UCase(Mid(parametros(Cont), 1, 9)) = "/RELOGIO=" Then
                Funcoes.ConverteString(Trim(Mid(parametros(Cont), 10)), strArray, ";")
                strModeloRelogio = strArray(0)
                For Cont2 = 0 To strArray.Length - 1
                    If strArray(Cont2) <> "" Then
                        Relogios(Cont2, 2) = strArray(Cont2)
                    Else
                        Exit For
                    End If
                Next


            ElseIf UCase(Mid(parametros(Cont), 1, 8)) = "/APAGAR=" Then
                ' Any non-zero number turns deletion on: "/APAGAR=1" gives True and "/APAGAR=0"
                ' gives False.
                dblEliminarAposRecolha = Val(Mid(parametros(Cont), 9)) <> 0

            ElseIf UCase(Mid(parametros(Cont), 1, 21)) = "/DIRECTORIAAPLICACAO=" Then
                DirectoriaAplicacao = Trim(Mid(parametros(Cont), 22))

            ElseIf UCase(Mid(parametros(Cont), 1, 11)) = "/APLICACAO=" Then
                Aplicacao = Trim(Mid(parametros(Cont), 12))

            ElseIf UCase(Mid(parametros(Cont), 1, 11)) = "/PARAMETRO=" Then
                ' For example, "/PARAMETRO=5;10" sets lngParametro to 5 and lngParametroValor to
                ' 10. With no second item, lngParametroValor keeps its previous value.
                Funcoes.ConverteString(Mid(parametros(Cont), 12), strArray, ";")
                lngParametro = CLng(strArray(0))
                If strArray(1) <> "" Then
                    lngParametroValor = CLng(strArray(1))
                End If
            ElseIf UCase(Mid(parametros(Cont), 1, 10)) = "/BAUDRATE=" Then
                ' The Val result is overwritten two lines later by the first list item, which is
                ' converted implicitly.
                intBaud_Rate = Val(Mid(parametros(Cont), 11))
                Funcoes.ConverteString(Trim(Mid(parametros(Cont), 11)), strArray, ";")
                intBaud_Rate = strArray(0)
                For Cont2 = 0 To strArray.Length - 1
                    If strArray(Cont2) <> "" Then
                        Relogios(Cont2, 3) = strArray(Cont2)
                    Else
                        Exit For
                    End If
                Next

            ElseIf UCase(Mid(parametros(Cont), 1, 11)) = "/IDRELOGIO=" Then
                intIdRelogio = Val(Mid(parametros(Cont), 12))

            ElseIf UCase(Mid(parametros(Cont), 1, 26)) = "/INTERVALOPONTOSREPETIDOS=" Then
                ' The text is converted to a Date using the current culture, for example
                ' "00:10:00".
                dtIntervaloPontosRepetidos = Trim(Mid(parametros(Cont), 27))


            ElseIf UCase(Mid(parametros(Cont), 1, 12)) = "/UTILIZADOR=" Then
                ' The implicit conversions from text here and for /DATAINICIO=, /NUMEROEMPREGADO=
                ' and /EVENTO= throw on text that cannot be converted.
                lngUtilizadorActual = Trim(Mid(parametros(Cont), 13))

            ElseIf UCase(Mid(parametros(Cont), 1, 15)) = "/IDENTIFICADOR=" Then
                strIdentificador = Trim(Mid(parametros(Cont), 16))

            ElseIf UCase(Mid(parametros(Cont), 1, 14)) = "/PALAVRAPASSE=" Then
                strPalavraPasse = Trim(Mid(parametros(Cont), 15))
                ' estes parametros nao devem ser gravados no .ini

            ElseIf UCase(Mid(parametros(Cont), 1, 12)) = "/DATAINICIO=" Then
                dtDataUltimaRecolha = Trim(Mid(parametros(Cont), 13))

            ElseIf UCase(Mid(parametros(Cont), 1, 16)) = "/CRONOSWEBLOGIN=" Then
                CronosWebLogin = Trim(Mid(parametros(Cont), 17))

            ElseIf UCase(Mid(parametros(Cont), 1, 11)) = "/DIRACCESS=" Then
                strMSAccessPath = Mid(parametros(Cont), 12)
                ' The trailing backslash lets RunCronosMde append the executable name: "C:\Office"
                ' becomes "C:\Office\" and then "C:\Office\MSACCESS.EXE".
                If Right(strMSAccessPath, 1) <> "\" Then strMSAccessPath = strMSAccessPath & "\"
            ElseIf UCase(Mid(parametros(Cont), 1, 18)) = "/DIRECTORIAACCESS=" Then
                strMSAccessPath = Mid(parametros(Cont), 19)
                If Right(strMSAccessPath, 1) <> "\" Then strMSAccessPath = strMSAccessPath & "\"
            ElseIf Cont = 0 And InStr(1, parametros(Cont), "Office") <> 0 Then
                strMSAccessPath = Mid(parametros(Cont), 2)
                If Right(strMSAccessPath, 1) <> "\" Then strMSAccessPath = strMSAccessPath & "\"
            ElseIf Cont = 0 And InStr(1, parametros(Cont), "Office") <> 0 Then
                strMSAccessPath = Mid(parametros(Cont), 2)
                If Right(strMSAccessPath, 1) <> "\" Then strMSAccessPath = strMSAccessPath & "\"
            ElseIf parametros(Cont) = "/2010" Or parametros(Cont) = "2010" Then
                ' RunCronosMde turns the "2010" marker into the Office14 folder.
                strMSAccessPath = "2010"
            ElseIf UCase(Mid(parametros(Cont), 1, 7)) = "/EMAIL=" Then
                strEmail = Mid(parametros(Cont), 8)
            ElseIf UCase(Mid(parametros(Cont), 1, 11)) = "/RELATORIO=" Then
                strNomeRelatorio = Mid(parametros(Cont), 12)
            ElseIf UCase(Mid(parametros(Cont), 1, 8)) = "/FILTRO=" Then
                strFiltroEntrada = Mid(parametros(Cont), 9)
            ElseIf UCase(Mid(parametros(Cont), 1, 8)) = "/TXTINI=" Then
                ' strTxtIni is ByRef, so this value reaches Main's strParametros.
                strTxtIni = Mid(parametros(Cont), 9)
            ElseIf UCase(Mid(parametros(Cont), 1, 17)) = "/NUMEROEMPREGADO=" Then 'Este parametro é obrigatorio na Operação 22.
                lngNumeroEmpregado = Mid(parametros(Cont), 18)

            ElseIf UCase(Mid(parametros(Cont), 1, 8)) = "/EVENTO=" Then 'Este parametro é obrigatorio na Operação 22.
                lngEvento = Mid(parametros(Cont), 9)

            ElseIf UCase(Mid(parametros(Cont), 1, 15)) = "/HORARIOACESSO=" Then
                lngHorarioAcesso = Val(Mid(parametros(Cont), 16))

            ElseIf UCase(Mid(parametros(Cont), 1, 7)) = "/RESET=" Then
                ' CInt throws when the text after "/RESET=" is not numeric.
                intReset = CInt(Mid(parametros(Cont), 8))
            ElseIf UCase(Mid(parametros(Cont), 1, 20)) = "/FICHEIROIMPORTACAO=" Then
                FicheiroImportacao = Trim(Mid(parametros(Cont), 21))
            ElseIf UCase(Mid(parametros(Cont), 1, 19)) = "/FICHTABELA1CAMPOS=" Then
                FichTabela1Campos = Trim(Mid(parametros(Cont), 20))
            ElseIf UCase(Mid(parametros(Cont), 1, 19)) = "/FICHTABELA2CAMPOS=" Then
                FichTabela2Campos = Trim(Mid(parametros(Cont), 20))
            ElseIf UCase(Mid(parametros(Cont), 1, 19)) = "/FICHTABELA3CAMPOS=" Then
                FichTabela3Campos = Trim(Mid(parametros(Cont), 20))
            End If
            Cont += 1
        Loop
        If MsgOk > 0 And DirectoriaAplicacao <> "" Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "WelnoLia, " & Now & " lerParametros(Fim)")
        End If

        lerParametros = strDiv
    End Function
    ''' <summary>
    ''' Starts MSACCESS.EXE in runtime mode on Cronos.mde with the Cronos.mdw workgroup, without
    ''' waiting, and returns the process ID given by Shell. The function gives 0 when an error
    ''' occurs.
    ''' </summary>
    Function RunCronosMde(ByVal strParametros As String) As Integer
        Dim strAccessFile As String, strArray2(12) As String, Cont As Integer, strWorkGroup As String
        On Error GoTo Erro_RunCronos

        Dim strPassword As String = "<ACCESS_WORKGROUP_PASSWORD>"
        Dim strMSAccessPath2 As String = strMSAccessPath
        ' These fixed directories are used for the "2010" marker (Office 2010) and when no Access
        ' directory was given.
        If strMSAccessPath2 = "2010" Then strMSAccessPath2 = "C:\Program Files (x86)\Microsoft Office\Office14\"
        ' For example, an Access folder of "2010" becomes "...\Office14\MSACCESS.EXE", and an
        ' empty folder uses Office10.
        If strMSAccessPath2 = "" Then strMSAccessPath2 = "C:\Program Files (x86)\Microsoft Office\Office10\"

        strMSAccessPath2 = strMSAccessPath2 & "MSACCESS.EXE"

        ' Chr(34) quotes each path, because it may contain spaces.
        strAccessFile = Chr(34) & DirectoriaAplicacao & "\Cronos.mde" & Chr(34)
        strWorkGroup = Chr(34) & DirectoriaAplicacao & "\Cronos.mdw" & Chr(34)

        If MsgOk > 0 And DirectoriaAplicacao <> "" Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "WelnoLia, " & Now & " RunCronosMde(" & strParametros & ")")
        End If

        If strParametros <> "" Then
            LordaVex.FuncoesWeb.ConverteString(Trim(strParametros), strArray2, " /")
            Cont = 0
            ' The loop stops at the first empty entry or after index 12.
            Do While strArray2(Cont) <> "" And Cont <= 12

                If UCase(Mid(strArray2(Cont), 1, 7)) = "/EMAIL=" Then
                    strEmail = Mid(strArray2(Cont), 8)
                ElseIf UCase(Mid(strArray2(Cont), 1, 11)) = "/RELATORIO=" Then
                    strNomeRelatorio = Mid(strArray2(Cont), 12)
                End If
                Cont = Cont + 1
            Loop
            ' The /cmd text is added only when an e-mail is set: "/EMAIL=E1 /RELATORIO=R1" appends
            ' " /cmd EMAIL=E1; RELATORIO=R1".
            If strEmail <> "" Then
                strAccessFile = strAccessFile & " /cmd EMAIL=" & strEmail & "; RELATORIO=" & strNomeRelatorio

            End If
        End If
        ' With WaitOnReturn False, Shell returns as soon as Access starts, so the timeout has no
        ' effect.
        RunCronosMde = Shell(Chr(34) & strMSAccessPath2 & Chr(34) & " /user CronosInterno /pwd " & strPassword & " /Wrkgrp " & strWorkGroup & " /Runtime " & strAccessFile, AppWinStyle.MinimizedFocus, WaitOnReturn:=False, Timeout:=-1)
        If MsgOk > 0 And DirectoriaAplicacao <> "" Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "WelnoLia, " & Now & " RunCronosMde(" & strMSAccessPath2 & ", " & strAccessFile & ")")
        End If
        Exit Function

Erro_RunCronos:
        ' With MsgOk 0 the error is written to ErrosWS.txt; otherwise the user is asked to install
        ' the Access runtime.
        If MsgOk = 0 Then
            If DirectoriaAplicacao <> "" Then LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", "WelnoLia, RunCronos(" & strMSAccessPath2 & ") " & strAccessFile & " " & Now & " " & Err.Description)
        Else
            MsgBox("Instalar o access RunTime.")
        End If
    End Function

    ''' <summary>
    ''' Appends one entry per line of the parameters file to xarray, after its last non-empty slot,
    ''' and grows the array as needed. The result is always "", and on error the entries added so
    ''' far stay in xarray.
    ''' </summary>
    Function LerFicheiroParametros(ByVal strFicheiroINI As String, ByRef xarray As String()) As Object
        Dim Num, Separador, Indice As Integer
        Dim Linha, strParametro As String

        On Error GoTo Erro_LerFich

        LerFicheiroParametros = ""


        If MsgOk > 0 And DirectoriaAplicacao <> "" Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "WelnoLia, " & Now & " LerFicheiroParametros(" & strFicheiroINI & ")")
        End If
        ' An empty file name returns before any file is opened.
        If strFicheiroINI = "" Then Exit Function

        Num = FreeFile()
        FileOpen(Num, strFicheiroINI, OpenMode.Input)
        If MsgOk > 0 And DirectoriaAplicacao <> "" Then
            LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "WelnoLia, " & Now & " LerFicheiroParametros(" & EOF(Num) & ")")
        End If
        If Not EOF(Num) Then
            Indice = 0
            ' Indice moves to the first empty slot so that file entries follow the existing ones.
            ' For an empty file it stays 0, but the read loop below does not run.
            Do While Indice <= UBound(xarray) AndAlso xarray(Indice) <> ""
                Indice += 1
            Loop
        End If
        Do While Not EOF(Num)
            Linha = LineInput(Num)
            strParametro = ""
            If Linha > "" Then
                ' Lines naming an Access folder are kept whole, because such paths contain spaces.
                ' Other lines are cut at the first space, so "MSGOK=1 registo" becomes "MSGOK=1".
                If InStr(1, UCase(Linha), "DIRECTORIAACCESS") <> 0 Or InStr(1, UCase(Linha), "DIRACCESS") <> 0 Then
                    Separador = Len(Linha)
                Else
                    Separador = InStr(1, Linha, " ")
                End If
                If Separador = 0 Then
                    Separador = Len(Linha)
                Else
                    Separador = Separador - 1
                End If
                ' A token must be at least two characters. A one-character line, or one starting
                ' with a space, leaves strParametro empty, and it is stored as "/", which matches
                ' no setting in lerParametros.
                If Separador > 1 Then 'Os parâmetros devem ter pelo menos 1 caracteres cada (caracter "/" e caracter "=").
                    strParametro = Mid(Linha, 1, Separador) 'Garante que existe espaço depois do parâmetro.
                End If

                ' Settings with no value, such as "EMAIL=", are skipped so that they do not clear
                ' values given elsewhere.
                If Right(strParametro, 1) <> "=" Then
                    ' The array grows one slot at a time when the file has more lines than free
                    ' slots.
                    If Indice > UBound(xarray) Then ReDim Preserve xarray(Indice)
                    xarray(Indice) = "/" & strParametro ' As ocorrencias do caracter "/" podem ser removidas. A rotina lerParametros() verifica qual a ocorrencia da "/" (Slash).
                    If MsgOk > 0 And DirectoriaAplicacao <> "" Then
                        LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "WelnoLia, " & Now & " LerFicheiroParametros(" & Indice & ")(" & OcultarPalavraPasse(xarray(Indice)) & ")")
                    End If
                    Indice += 1
                End If
            End If
        Loop

        FileClose(Num)
        Exit Function

Erro_LerFich:
        ' FreeFile always returns 1 or more, so Num is greater than 0 only once a file number was
        ' taken.
        If Num > 0 Then FileClose(Num)
        If DirectoriaAplicacao <> "" Then LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Erros.txt", "WelnoLia, " & Now & " LerFicheiroParametros(" & Err.Description & ")")

        If MsgOk = 2 Then MsgBox("Erro imprevisto na leitura do ficheiro: " & strFicheiroINI & " - " & Err.Description, MsgBoxStyle.Critical, "Erro")
    End Function
    Function ImportarFicheiro() As Boolean
        Dim fileToCopy As String, newFile As String

        fileToCopy = "c:\tests\source.txt"
        newFile = "c:\tests\newfile.txt"
        ImportarFicheiro = True
    End Function
    ''' <summary>
    ''' Builds the WSDL address from the CronosWeb parameter and calls the Utilizador method through
    ''' a late-bound MSSOAP SoapClient30. The parameters hide the module fields with the same names.
    ''' Unlike the login URL, no "/" check is made, so a CronosWeb ending in "/" gives
    ''' "//cronosservice.asmx". Errors propagate, and from operation 54 they reach Erro_Principal.
    ''' </summary>
    Function lerUtilizador(lngNumeroEmpregado As Long, CronosWeb As String) As String

        Dim WelnoLia As Object 'MSSOAP.SoapClient30
        Dim WebServiceURL As String = CronosWeb & "/cronosservice.asmx?wsdl"
        WelnoLia = CreateObject("MSSOAP.SoapClient30")
        WelnoLia.mssoapinit(WebServiceURL)
        lerUtilizador = WelnoLia.Utilizador(lngNumeroEmpregado)
    End Function

End Module
