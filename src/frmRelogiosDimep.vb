' Runs one clock-terminal operation, chosen by IntOperacao, when the form loads, and reports its
' result as message boxes and, when enabled, log lines. Load takes the clock address, model and
' baud rate (row by row from Relogios for operation 1) and calls LerRelogioDimep or
' LerDigitaisRelogioDimep. Both of those first call iniciarComunicacaoRelogioDimep and go no
' further unless it returns True. That method opens the link through the Dimep objects held in the
' fields. The methods share result codes: a positive count means success, 0 means nothing was
' transferred, -1 a failed link and -2 no database configured. gravarDigitais stores one
' fingerprint template in a text file, the Pessoal and ObjectosImagens tables, or both.
Imports System.Data.OleDb

Imports org.cesar.dmplight.watchComm.api
Imports org.cesar.dmplight.watchComm.impl

Public Class frmRelogiosDimep

    ''' <summary>
    ''' Device-library handles: Dimep and DimepTCP must be assigned before
    ''' iniciarComunicacaoRelogioDimep runs, otherwise the call raises an error that its handler
    ''' turns into a False result.
    ''' </summary>
    Public DimepVB6 As IWatchCommEventVB6
    Public Dimep As WatchComm
    Public DimepTCP As TCPComm
    Public DimepIR As IRelogio
    Public DimepIW As IWatchComm
    Public DimepUtil As Util

    ''' <summary>
    ''' Cleared by operation 15 after the device link is requested and before the form is hidden.
    ''' </summary>
    Public lerRelogioDimep_Hide As Boolean

    Public OnFingerTime, VerifyTime As Long
    ''' <summary>
    ''' Set when the form loads; MostrarEvolucao measures elapsed seconds from it.
    ''' </summary>
    Public dtTime As DateTime

    Public sair As Boolean


    Private Sub frmRelogiosDimep_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        sair = False

        ' Shows the form before any device work, so it is on screen while the blocking calls below
        ' run.
        Me.Show()


        Dim i As Integer
        Dim nuEnderecos As Long

        Dim Data As System.DateTime

        dtTime = Now

        Dim T As System.Drawing.Font
        ' T keeps RotuloCodigo's original font so its family name can still be read after that
        ' label's font is replaced; every label and Dados become 10 point bold in that family.
        T = Me.RotuloCodigo.Font
        RotuloCodigo.Font = New System.Drawing.Font(T.Name, 10, System.Drawing.FontStyle.Bold)
        RotuloData.Font = New System.Drawing.Font(T.Name, 10, System.Drawing.FontStyle.Bold)
        RotuloHora.Font = New System.Drawing.Font(T.Name, 10, System.Drawing.FontStyle.Bold)
        RotuloUtente.Font = New System.Drawing.Font(T.Name, 10, System.Drawing.FontStyle.Bold)
        RotuloRefActual.Font = New System.Drawing.Font(T.Name, 10, System.Drawing.FontStyle.Bold)
        RotuloProxRef.Font = New System.Drawing.Font(T.Name, 10, System.Drawing.FontStyle.Bold)
        Dados.Font = New System.Drawing.Font(T.Name, 10, System.Drawing.FontStyle.Bold)
        dtTime = Now

        Dim Fezlogo As Boolean
        Fezlogo = False

        ' With no address configured, a positive port number nCom becomes the address as text,
        ' e.g. nCom 3 gives "3"; iniciarComunicacaoRelogioDimep then skips the TCP setup because
        ' that text is shorter than three characters.
        If strEndereco = "" And nCom > 0 Then
            strEndereco = nCom
        End If


        ' Batch collection runs only when at least one destination is set: the Access base, the
        ' text file or CronosWeb.
        If (IntOperacao = 1 Or IntOperacao = PrmOperaPEvExecGr) And _
          (BaseAccessCronos <> "" Or FicheiroTXT <> "" Or CronosWeb <> "") Then

            ' Walks Relogios from row 0 (i starts at its default 0) and stops at the first row
            ' whose clock number is empty; column 1 holds the address, 2 the model and 3 the baud
            ' rate.
            Do While Relogios(i, 0) <> ""

                Dim Msg As String
                Msg = ""
                numRelogio = Relogios(i, 0)

                ' An empty column leaves the previous row's value in place, so a value given once
                ' carries over to later rows that omit it.
                If Relogios(i, 1) <> "" Then
                    strEndereco = Relogios(i, 1)
                End If

                If Relogios(i, 2) <> "" Then
                    strModeloRelogio = Relogios(i, 2)
                End If

                If Relogios(i, 3) <> "" Then
                    intBaud_Rate = Relogios(i, 3)
                End If

                nuEnderecos = LerRelogioDimep(strEndereco, numRelogio, strModeloRelogio, intBaud_Rate, dtDataUltimaRecolha, dblEliminarAposRecolha)

                ' Any negative code is reported as a connection error and 0 as no records; a count
                ' n is a success, with "s" added when n is 2 or more, e.g. 1 gives "registo" and 5
                ' gives "registos".
                If nuEnderecos <= -1 Then
                    Msg = "Erro na ligação ao relógio nº " & Str(numRelogio)
                ElseIf nuEnderecos = 0 Then
                    Msg = "Não existem registos no relógio " & numRelogio & "."
                Else
                    Msg = "Recolha de (" & nuEnderecos & ") registo" & IIf(nuEnderecos >= 2, "s", "") & " do relógio " & numRelogio & ", efectuada com sucesso."
                End If

                i = i + 1

                ' Both outputs act once per clock inside the loop: MsgOk 1 shows the popup, and
                ' MsgLog 1 appends the same text, prefixed by the current time, to
                ' LigacaoEquip.Log in the application directory.
                If MsgOk = 1 And Msg <> "" Then
                    MsgBox(Msg, MsgBoxStyle.Information, "Informação")
                End If

                'Regista nos log's
                If MsgLog = 1 And Msg <> "" Then
                    LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\LigacaoEquip.Log", Now & " " & Msg)
                End If
                '=================================================================================================
            Loop

        ElseIf IntOperacao = 2 And strEndereco <> "" Then
            ' Operation 2 with an address, and operations 6 to 14, end the load here without any
            ' device work.
            Exit Sub
        ElseIf (IntOperacao = 3) And _
           (BaseAccessCronos <> "" Or FicheiroTXT <> "") And strEndereco <> "" Then
            '* Operação = 3 * Transfere destino/origem = Relógio * Transfere tipo ficheiro = digitais
            nuEnderecos = LerDigitaisRelogioDimep(strEndereco, numRelogio, intBaud_Rate, intIdRelogio)

            ' LerDigitaisRelogioDimep returns -1 when the link fails, -2 when neither an Access
            ' nor a SQL base is configured, and otherwise a count; each code has its own popup,
            ' shown only when MsgOk is 1.
            If MsgOk = 1 And nuEnderecos > 0 Then
                MsgBox("Leitura de (" & nuEnderecos & _
                       ") " & IIf(nuEnderecos >= 2, _
                                      "digitais", _
                                      "digital") & _
                                      " do relógio " & numRelogio & ", efectuada com sucesso.", _
                       MsgBoxStyle.Information, "Informação")
            ElseIf MsgOk = 1 And nuEnderecos = -1 Then
                MsgBox("Erro na ligação ao relógio nº " & Str(numRelogio), _
                       MsgBoxStyle.Information, "Informação")
            ElseIf MsgOk = 1 And nuEnderecos = -2 Then
                MsgBox("Erro na ligação da base de dados", _
                       MsgBoxStyle.Information, "Informação")
            ElseIf MsgOk = 1 And nuEnderecos = 0 Then
                MsgBox("Nenhuma digital lida do relógio nº " & Str(numRelogio), _
                       MsgBoxStyle.Information, "Informação")
            End If

        ElseIf IntOperacao = 4 And (BaseAccessCronos <> "" Or FicheiroTXT <> "") And strEndereco <> "" Then
            '* Operação = 4 * Transfere destino/origem = Base de Dados Access * Transfere tipo ficheiro = digitais
            If MsgOk = 1 And nuEnderecos > 0 Then
                MsgBox("Envio de (" & nuEnderecos & _
                       ") " & IIf(nuEnderecos >= 2, _
                                      "digitais", _
                                      "digital") & _
                       " para o relógio " & numRelogio & ", efectuada com sucesso.", _
                       MsgBoxStyle.Information, "Informação")
            ElseIf MsgOk = 1 And nuEnderecos = -1 Then
                MsgBox("Erro na ligação ao relógio nº " & Str(numRelogio), _
                       MsgBoxStyle.Information, "Informação")
            ElseIf MsgOk = 1 And nuEnderecos = -2 Then
                MsgBox("Erro na ligação da base de dados", _
                       MsgBoxStyle.Information, "Informação")
            ElseIf MsgOk = 1 And nuEnderecos = 0 Then
                MsgBox("Nenhuma digital enviada para o relógio nº " & Str(numRelogio), _
                       MsgBoxStyle.Information, "Informação")
            End If

        ElseIf IntOperacao = 5 And (BaseAccessCronos <> "" Or FicheiroTXT <> "") And strEndereco <> "" Then
            '* Operação = 5 * Transfere destino/origem = Base de Dados Access * Transfere tipo ficheiro = digitais
            If MsgOk = 1 And nuEnderecos > 0 Then
                MsgBox("(" & nuEnderecos & _
                       ") " & IIf(nuEnderecos >= 2, _
                                      "digitais eliminadas ", _
                                      "digital eliminada ") & _
                                      " do relógio " & numRelogio & ", efectuada com sucesso.", _
                       MsgBoxStyle.Information, "Informação")
            ElseIf MsgOk = 1 And nuEnderecos = -1 Then
                MsgBox("Erro na ligação ao relógio nº " & Str(numRelogio), _
                       MsgBoxStyle.Information, "Informação")
            ElseIf MsgOk = 1 And nuEnderecos = -2 Then
                MsgBox("Erro na ligação da base de dados", _
                       MsgBoxStyle.Information, "Informação")
            ElseIf MsgOk = 1 And nuEnderecos = 0 Then
                MsgBox("Nenhuma digital eliminada do relógio nº " & Str(numRelogio), _
                       MsgBoxStyle.Information, "Informação")
            End If

        ElseIf IntOperacao = 6 Then
            Exit Sub

        ElseIf IntOperacao = 7 Then
            Exit Sub


        ElseIf IntOperacao = 8 Then
            Exit Sub

        ElseIf IntOperacao = 9 Then
            Exit Sub

        ElseIf IntOperacao = 10 Then
            Exit Sub


        ElseIf IntOperacao = 11 Then
            Exit Sub


        ElseIf IntOperacao = 12 Then
            Exit Sub

        ElseIf IntOperacao = 13 Then
            Exit Sub


        ElseIf IntOperacao = 14 Then

            Exit Sub

        ElseIf IntOperacao = 15 Then

            ' Operation 15 shows the user and reference labels before the device link is
            ' requested.
            RotuloUtente.Visible = True
            RotuloRefActual.Visible = True
            RotuloProxRef.Visible = True

            If iniciarComunicacaoRelogioDimep(strEndereco, numRelogio, intBaud_Rate) Then

            End If


            ' The form is then hidden, set back to a normal window state, centred and listed in
            ' the taskbar.
            lerRelogioDimep_Hide = False
            Me.WindowState = FormWindowState.Normal
            Me.Hide()
            Me.CenterToScreen()
            Me.ShowInTaskbar = True

        ElseIf IntOperacao = 16 Then
            ' Same code-to-message mapping as operation 3, worded for user data; "es" is added for
            ' 2 or more users.
            If MsgOk = 1 And nuEnderecos > 0 Then
                MsgBox("Leitura de dados de (" & nuEnderecos & _
                       ") utilizador" & IIf(nuEnderecos >= 2, _
                                      "es", _
                                      "") & _
                       " lidos do relógio " & numRelogio & ", efectuada com sucesso.", _
                       MsgBoxStyle.Information, "Informação")
            ElseIf MsgOk = 1 And nuEnderecos = -1 Then
                MsgBox("Erro na ligação ao relógio nº " & Str(numRelogio), _
                       MsgBoxStyle.Information, "Informação")
            ElseIf MsgOk = 1 And nuEnderecos = -2 Then
                MsgBox("Erro na ligação da base de dados", _
                       MsgBoxStyle.Information, "Informação")
            ElseIf MsgOk = 1 And nuEnderecos = 0 Then
                MsgBox("Nenhum dado lido do relógio nº " & Str(numRelogio), _
                       MsgBoxStyle.Information, "Informação")
            End If

        ElseIf IntOperacao = 17 Then
            If MsgOk = 1 And nuEnderecos > 0 Then
                MsgBox("Envio de dados de (" & nuEnderecos & _
                       ") utilizador" & IIf(nuEnderecos >= 2, _
                                      "es", _
                                      "") & _
                       " enviados para o relógio " & numRelogio & ", efectuada com sucesso.", _
                       MsgBoxStyle.Information, "Informação")
            ElseIf MsgOk = 1 And nuEnderecos = -1 Then
                MsgBox("Erro na ligação ao relógio nº " & Str(numRelogio), _
                       MsgBoxStyle.Information, "Informação")
            ElseIf MsgOk = 1 And nuEnderecos = -2 Then
                MsgBox("Erro na ligação da base de dados", _
                       MsgBoxStyle.Information, "Informação")
            ElseIf MsgOk = 1 And nuEnderecos = 0 Then
                MsgBox("Nenhum dado enviado para o relógio nº " & Str(numRelogio), _
                       MsgBoxStyle.Information, "Informação")
            End If

        ElseIf IntOperacao = 18 Then
            '* Operação = 18 * Eliminação registos dados de utilizadores no relógio DIMEP (Multinível)   
            If MsgOk = 1 And nuEnderecos > 0 Then
                MsgBox("Eliminação de (" & nuEnderecos & _
                       ") utilizador" & IIf(nuEnderecos >= 2, _
                                      "es", _
                                      "") & _
                       "  do relógio " & numRelogio & ", efectuada com sucesso.", _
                       MsgBoxStyle.Information, "Informação")
            ElseIf MsgOk = 1 And nuEnderecos = -1 Then
                MsgBox("Erro na ligação ao relógio nº " & Str(numRelogio), _
                       MsgBoxStyle.Information, "Informação")
            ElseIf MsgOk = 1 And nuEnderecos = -2 Then
                MsgBox("Erro na ligação da base de dados", _
                       MsgBoxStyle.Information, "Informação")
            ElseIf MsgOk = 1 And nuEnderecos = 0 Then
                MsgBox("Nenhum utilizador eliminado do relógio nº " & Str(numRelogio), _
                       MsgBoxStyle.Information, "Informação")
            End If

        ElseIf IntOperacao = 19 Then

        End If
        '=================================================================================================
    End Sub
    ''' <summary>
    ''' Returns -1 when the link cannot be opened, otherwise the collection result; an error sent to
    ''' the handler leaves the Long default 0, which Load reports as no records.
    ''' </summary>
    Function LerRelogioDimep(ByVal strEndereco As String, ByVal Num_Relogio As Byte, _
                  ByVal strModeloRelogio As String, ByVal intBaud_Rate As Long, _
                  ByVal DataUltimaRecolha As Date, ByVal dblEliminar As Boolean) As Long
        On Error GoTo ErrorHandler

        If iniciarComunicacaoRelogioDimep(strEndereco, Num_Relogio, intBaud_Rate) Then
            Return RecolhaDados_Dimep(Num_Relogio, strModeloRelogio, DataUltimaRecolha, dblEliminar, strEndereco)
        Else
            Return -1
        End If

ErrorHandler:

    End Function
    Function RecolhaDados_Dimep(ByVal Num_Relogio As Byte, ByVal strModeloRelogio As String, ByVal dtDataUltimaRecolha As Date, ByVal dblEliminar As Boolean, ByVal strEnderecoIP As String) As Long
        ' S holds the step number reached, so the error popups can name where the failure
        ' happened; those popups appear only when MsgOk is 2.
        On Error GoTo ErrorHandler
        '=======================================================================================
        Dim S As Integer
        Dim sairRecolha As Boolean
        Dim RetVal As Long
        Dim I As Long, L As Long, M As Long, numU As Long
        Dim res As Long, varStatus As Long, varAcessoNumero As Long
        Dim varAcessoModo As Long, varAcessoDataHora As Long, varExtra As Long
        Dim lngCodUtilizador As Long
        Dim lngAnoRecolha As Long, lngMesRecolha As Long, lngDiaRecolha As Long
        Dim intNumVirtual As Long, intIgmarca As Long, intVComegistos As Long
        Dim lngUserNumber As Long, lngDadosExtra As Long, lngVerMane As Long
        Dim strDataHora As String
        intNumVirtual = 1
        intIgmarca = 1
        intVComegistos = 1
        lngUserNumber = 0
        lngDadosExtra = 0
        lngVerMane = 0
        varAcessoModo = 1
        varExtra = 0
        lngAnoRecolha = 2013
        lngDiaRecolha = 1
        lngMesRecolha = 1
        lngCodUtilizador = 0
        varStatus = 0
        strDataHora = ""
        S = 1
        Exit Function
ErrorHandler:
        If MsgOk = 2 Then MsgBox("Erro imprevisto em (RecolhaDados_ZK Linha " & S & "): " & Err.Description, MsgBoxStyle.Critical Or MsgBoxStyle.ApplicationModal, "Erro")
        Exit Function
' This handler also reports the CronosWeb setting; through Resume Next it continues at the
' statement after the one that failed instead of leaving the function.
ErrorHandler1:
        If MsgOk = 2 Then MsgBox("Erro imprevisto em (RecolhaDados_ZK Linha " & S & ") CronosWeb: " & CronosWeb & " " & Err.Description, MsgBoxStyle.Critical Or MsgBoxStyle.ApplicationModal, "Erro")
        sairRecolha = False
        Resume Next

    End Function
    Function LerDigitaisRelogioDimep(ByVal strEndereco As String, _
              ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long, _
              ByVal intIdRelogio As Integer) As Integer
        ' LÊ DIGITAIS DO RELÓGIO

        Dim b As Boolean

        Dim Vcc As String, Vcp As String, Vct As String, Dados(,) As String

        ' Bounds 5 and 5 give a 6 by 6 array, indices 0 to 5.
        ReDim Dados(5, 5)

        'As strings Dados que vão receber as descrições e as Vc_ os resultados
        'das IIFs de verificação de ligação ao relógio

        On Error GoTo ErrorHandler

        Dim RetVal As Integer
        Dim intExtensaoBloco As Integer
        RetVal = 0
        'intIdRelogio é passado da tabela de equipamentos


        If iniciarComunicacaoRelogioDimep(strEndereco, Num_Relogio, intBaud_Rate) Then
            ' b is True when an Access or a SQL database is configured; without either, the
            ' function returns -2 below.
            b = (BaseAccessCronos <> "" Or BaseSqlCronos <> "")
            ' The block extension comes from the Versao column of sisConfiguracaoRelogios for this
            ' clock type, or is 9 when no type id is given; Str puts a leading space before a
            ' positive number, giving a filter such as "TipoRelogio= 4".
            If intIdRelogio <> 0 Then
                intExtensaoBloco = CInt(LordaVex.FuncoesWeb.LerCampoTabela("sisConfiguracaoRelogios", "Versao", "TipoRelogio=" & Str(intIdRelogio), 9))
            Else
                intExtensaoBloco = 9
            End If


            Dim vcRec As String = ""

            Dim NumU, I, J As Long
            Dim Enroll As Integer

            Dim ID, serialNo, fingerNo As Integer, sTemplate As String
            Dim digital As String = ""
            Dim digital_1 As String = ""
            Dim digital_2 As String = ""

            If b Then
                If MsgOk = 2 Then MsgBox("Início da leitura de dados do relógio nº " & Num_Relogio)

                ' strModeloRelogio here is the shared value, not a parameter of this function; for
                ' "ZK_C" the function returns RetVal, still 0.
                If strModeloRelogio = "ZK_C" Then
                    Return RetVal
                End If
            Else
                Return -2
            End If
        Else
            Return -1
        End If

        '=======================================================================

        Return RetVal

ErrorHandler:

        ' Error popup only when MsgOk is 2; the caller then receives RetVal, which is 0 unless it
        ' was changed before the failure.
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (LerDigitaisRelogioDimep): " & Err.Description, MsgBoxStyle.Critical Or MsgBoxStyle.ApplicationModal, "Erro")
        End If

        LerDigitaisRelogioDimep = RetVal
    End Function
    Public Function numeroDigitais(ByVal Num_Relogio As Byte) As Long

    End Function

    ''' <summary>
    ''' Returns how many blocks of at most 1800 cover lngDigitalDim, that is the smallest i from 1
    ''' up where lngDigitalDim / i is not above 1800; for 4000, 4000 and 2000 exceed 1800 but 1333.3
    ''' does not, so 3; 3600 gives 2, and 0 or any negative value gives 1.
    ''' </summary>
    Public Function numero_Digitais(ByVal lngDigitalDim As Long) As Long
        Dim i As Integer
        i = 1
        While lngDigitalDim / i > 1800
            i = i + 1
        End While
        Return i
    End Function

    ''' <summary>
    ''' An address longer than two characters is treated as a network host, and these calls run on
    ''' it in this order: CreateTcpComm on port 4370, SetNetInfo, InitDevice, then FirstActivation.
    ''' "Usb" and shorter addresses skip them. The result is True when RetVal is nonzero, otherwise
    ''' FuncRetValue, which the error handler also returns.
    ''' </summary>
    Public Function iniciarComunicacaoRelogioDimep(ByVal strEndereco As String, _
                                                ByVal Num_Relogio As Byte, _
                                                ByVal intBaud_Rate As Long _
                                                ) As Boolean
        Dim RetVal As Integer
        On Error GoTo ErrorHandler
        '=======================================================================================
        Dim FuncRetValue As Boolean
        Dim StartTime As Long

        iniciarComunicacaoRelogioDimep = False
        StartTime = 4370


        ' Progress popup shown only when MsgOk is 2.
        If MsgOk = 2 Then MsgBox("Iniciar comunicação com relógio nº " & Num_Relogio)

        If strEndereco = "Usb" Then

        Else

            If Len(strEndereco) > 2 Then
                'Coloca a porta IP do relógio
                DimepTCP.CreateTcpComm(strEndereco, 4370)
                Dimep.SetNetInfo(strEndereco, "", "", "")
                Dimep.InitDevice()
                Dimep.FirstActivation("1", "")

            End If
        End If


        If RetVal Then
            Return True
        Else
            Return FuncRetValue
        End If

ErrorHandler:
        Return FuncRetValue



    End Function
    ''' <summary>
    ''' Returns an empty string; Minutos receives the whole seconds elapsed since dtTime was set in
    ''' Load.
    ''' </summary>
    Public Function MostrarEvolucao(ByVal Msg As String)
        Dim Hora As String
        Dim Minutos As Integer

        MostrarEvolucao = ""


        Minutos = DateDiff(DateInterval.Second, dtTime, Now)

    End Function
    ''' <summary>
    ''' Saves one fingerprint template: as a text line when FicheiroTXT names a file, and in the
    ''' database when BaseCronosLigada is True. Returns True on success; any error appends a fixed
    ''' line to ErrosWS.txt in the current directory and returns RetVal, still False.
    ''' </summary>
    Public Function gravarDigitais(ByVal Num_Relogio As Byte, ByVal lngNumeroEmpregado As Long, ByVal strNome As String, _
                             ByVal lngIdDigital As Long, ByVal lngNumeroDigitais As Long, ByVal strDigital As String, _
                             ByVal FicheiroTXT As String, ByVal BaseCronosLigada As Boolean) As Boolean
        On Error GoTo ErrorHandler
        Dim Dados(4, 4) As String
        Dim TableData As New DataTable, RetVal As Boolean
        Dim Msg As String, NumEmp As Long, ObjDest As Long

        If FicheiroTXT <> "" Then
            ' The line format is clock,employee,template id,template, e.g. "2,57,3," followed by
            ' the template text.
            Msg = Num_Relogio & "," & lngNumeroEmpregado & "," & lngIdDigital & "," & strDigital
            LordaVex.FuncoesWeb.GravaLinha(FicheiroTXT, Msg)
        End If


        If BaseCronosLigada Then

            ' An empty Nome lookup result makes the method insert a Pessoal row and create an
            ' object of type 40 for it; single quotes in the name are doubled, and a blank name
            ' becomes the number plus " N/Definido", e.g. 57 gives "57 N/Definido", with LTrim
            ' removing the space Str adds.
            If LordaVex.FuncoesWeb.LerCampoTabela("Pessoal", "Nome", "NumeroEmpregado=" & lngNumeroEmpregado, "Definido") = "" Then
                Msg = "INSERT INTO Pessoal " & _
                                                                  "(NumeroEmpregado, Nome) " & _
                                                          "VALUES (" & lngNumeroEmpregado & ", '" & _
                                                                              IIf(strNome <> "", Replace(strNome, "'", "''"), LTrim(Str(lngNumeroEmpregado)) & " N/Definido") & "')"
                LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(Msg)

                LordaVex.FuncoesWeb.CriaObjecto(40, strNome, "Pessoal", "NumeroEmpregado=" & lngNumeroEmpregado, "", 0, True)


            End If

            ' Rows(0) expects the employee row to exist by now, and a missing row raises an error
            ' handled below; a null IdObjecto gets a newly created object id, otherwise the stored
            ' id is used.
            TableData = LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("select NumeroEmpregado, Nome, IdObjecto From Pessoal WHERE Pessoal.NumeroEmpregado=" & lngNumeroEmpregado)
            If IsDBNull(TableData.Rows(0)(2)) Then
                ObjDest = LordaVex.FuncoesWeb.CriaObjecto(40, CStr(TableData.Rows(0)(1)), "Pessoal", "NumeroEmpregado=" & lngNumeroEmpregado, "", 0, True)

            Else
                ObjDest = TableData.Rows(0)(2)
            End If

            'Inserir registo em ObjectosImagens
            Msg = "INSERT INTO ObjectosImagens " & _
               "(IdObjecto, Contador, TipoImagem, Memo, Data) " & _
           "VALUES (" & ObjDest & ", " & Num_Relogio * 10 + IIf(lngNumeroDigitais = 0, lngIdDigital, lngNumeroDigitais) & ", " & _
                                                    41 & ", '" & Replace(strDigital, "'", "''") & "', #" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "#)"

            ' Contador is the clock number times 10 plus lngNumeroDigitais, or plus lngIdDigital
            ' when lngNumeroDigitais is 0; clock 2 with id 3 gives 23 for count 0 and 25 for count
            ' 5; TipoImagem is 41 and Data is the current time as an Access #yyyy-MM-dd HH:mm:ss#
            ' literal.
            LordaVex.DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(Msg)

        End If

        ' Returning here keeps the success path from falling into the error handler below.
        Return True
ErrorHandler:
        LordaVex.FuncoesWeb.GravaLinha(".\ErrosWS.txt", "Erro ao gravar digitais")
        gravarDigitais = RetVal

    End Function

End Class
