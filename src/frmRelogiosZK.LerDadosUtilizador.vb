' Reads the users stored on a ZK time clock and files them in the Cronos database or in a text
' file, alongside helpers for connecting, estimating fingerprint counts, showing progress and
' saving fingerprint templates. LerDadosUtilizadorRelogioZK first calls
' iniciarComunicacaoRelogioZK, which opens the shared CZKEM1 connection and fills the shared
' device MAC; only after that does it ask the clock to buffer its user IDs and walk them one by
' one. The shared strModeloRelogio decides which reading loop runs. Whether BaseAccessCronos or
' BaseSqlCronos is set decides between database and text-file output. MsgOk and MsgLog decide
' whether message boxes and log lines are produced.
Imports WelnoLia.LordaVex

Partial Public Class frmRelogiosZK
    Inherits System.Windows.Forms.Form

#Region "Rotinas Relógios ZK"
    ''' <summary>
    ''' Returns whatever GetDeviceStatus writes for status index 3 of this clock; the local starts
    ''' at 0 and the call's own success flag is ignored, so an unfilled value reads as 0.
    ''' </summary>
    Public Function numeroDigitais(ByVal Num_Relogio As Byte) As Long

        Dim lngTempoCalculo As Long

        CZKEM1.GetDeviceStatus(Num_Relogio, 3, lngTempoCalculo)
        Return lngTempoCalculo

    End Function
    ''' <summary>
    ''' Returns the smallest whole n, starting at 1, for which lngDigitalDim / n is at most 1800,
    ''' which is the input divided by 1800 rounded up. Example: 5000 gives 5000, then 2500, then
    ''' 1666.7 at n=3, so 3 is returned; 3600 returns 2; 0 or a negative value returns 1 because the
    ''' loop never runs.
    ''' </summary>
    Public Function numero_Digitais(ByVal lngDigitalDim As Long) As Long
        'Esta função aproxima o numero de utilizadores com digitais memorizadas no relógio
        Dim lngNumeroEstimadoDigitais As Integer = 1
        ' "/" is floating-point division, so any remainder pushes the estimate up instead of being
        ' truncated.
        Do While lngDigitalDim / lngNumeroEstimadoDigitais > 1800
            lngNumeroEstimadoDigitais += 1
        Loop
        Return lngNumeroEstimadoDigitais

    End Function
    Public Function iniciarComunicacaoRelogioZK(ByVal strEndereco As String, _
                                                                ByVal Num_Relogio As Byte, _
                                                                ByVal intBaud_Rate As Long) As Boolean
        Dim Ok As Integer
        Dim lngPort As Long

        On Error GoTo ErrHand

        ' The result stays False unless a connection succeeds, and any runtime error also ends in
        ' False through ErrHand.
        iniciarComunicacaoRelogioZK = False
        If MsgOk = 2 Then MsgBox("Iniciar comunicação com relógio nº " & Num_Relogio)
        ' The address picks the transport. "Usb" selects USB. Up to two characters are a serial
        ' port number passed through Val, so "3" opens port 3 and an empty address gives port 0.
        ' Anything longer is a network host on the fixed port 4370.
        If strEndereco = "Usb" Then
            Ok = CZKEM1.Connect_USB(Num_Relogio)
        Else
            If Len(strEndereco) <= 2 Then
                Ok = CZKEM1.Connect_Com(Val(strEndereco), Num_Relogio, intBaud_Rate)
            Else
                lngPort = 4370 ' Primeiro valor default quando lhe era imposto 8000
                Ok = CZKEM1.Connect_Net(strEndereco, lngPort)
            End If
        End If
        ' After a successful connection, strNumeroSerie is cleared and strDeviceMac is read from
        ' this clock, so both shared fields describe the clock just connected.
        If Ok Then
            strNumeroSerie = ""
            CZKEM1.GetDeviceMAC(Num_Relogio, strDeviceMac)
            Return True
        Else
            Return iniciarComunicacaoRelogioZK
        End If

ErrHand:
        Return iniciarComunicacaoRelogioZK

    End Function
    ''' <summary>
    ''' Prepends each message to its text box so the newest line is on top, adding a line break only
    ''' when the box already holds text. With MsgOk = 0 the caption shows Msg1, the form resizes and
    ''' Timer_Timer runs. The return value is always an empty string.
    ''' </summary>
    Public Function MostrarEvolucao(ByVal Msg0 As String, _
                                    ByVal Msg1 As String)

        MostrarEvolucao = ""
        Dados0.Text = Msg0 & IIf(Dados0.Text <> "", vbCrLf & Dados0.Text, "")
        Dados1.Text = Msg1 & IIf(Dados1.Text <> "", vbCrLf & Dados1.Text, "")
        If MsgOk = 0 Then
            Me.Text = Msg1
            Me.AutoSize = True
            Timer_Timer()
        End If
        ' Lets the form repaint before control goes back to the caller.
        Application.DoEvents()

    End Function

    ''' <summary>
    ''' Saves one fingerprint template, either as a line "clock,employee,fingerId,template" in
    ''' FicheiroTXT or as an ObjectosImagens row on the employee's object when the database is
    ''' connected. It returns True on success; any error goes to ErrHand, which logs a fixed line to
    ''' ErrosWS.txt and returns False.
    ''' </summary>
    Public Function gravarDigitais(ByVal Num_Relogio As Byte, _
                                          ByVal lngNumeroEmpregado As Long, _
                                          ByVal strNome As String, _
                                          ByVal lngIdDigital As Long, _
                                          ByVal lngNumeroDigitais As Long, _
                                          ByVal strDigital As String, _
                                          ByVal FicheiroTXT As String, _
                                          ByVal BaseCronosLigada As Boolean) As Boolean

        '    O facto de se colocar no campo lng1 das Digitais uma 0 faz com que se apresentem
        '    no Cronos (Objectos->Imagens) e a 'primeira digital ' seja devolvida para o relógio
        '    em caso de introdução de outro utilizador ou quando há sinalização de uma digital
        '    desconhecida.
        On Error GoTo ErrHand

        Dim rsRegistos As New DataTable

        If FicheiroTXT <> "" Then
            'Grava ficheiroTXT
            Dim strLinhaTMP As String
            strLinhaTMP = CStr(Num_Relogio) & "," & lngNumeroEmpregado & "," & lngIdDigital & "," & strDigital
            FuncoesWeb.GravaLinha(FicheiroTXT, strLinhaTMP)
        End If

        Dim MyArray As String(,)
        Dim NumeroRegistos As Long
        Dim SQLCmdCmdSQL As String
        MyArray = New String(4, 4) {}
        Dim lngIdObjecto As Long
        Dim AspasStoredProcedures As String
        If BaseCronosLigada Then
            'Tabela Pessoal
            If FuncoesWeb.LerCampoTabela("Pessoal", "Nome", "NumeroEmpregado=" & lngNumeroEmpregado, "Definido") = "" Then
                SQLCmdCmdSQL = "INSERT INTO Pessoal (NumeroEmpregado, Nome) " & _
                               "VALUES (" & lngNumeroEmpregado & _
                               ", '" & IIf(strNome <> "", Replace(strNome, "'", "''"), LTrim(Str(lngNumeroEmpregado)) & " N/Definido") & "')"
                DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(SQLCmdCmdSQL)
                'Objectos
                FuncoesWeb.CriaObjecto(40, strNome, "Pessoal", "NumeroEmpregado=" & lngNumeroEmpregado, "", 0, True)
            End If
            ' Reads the row back to get IdObjecto. If no row comes back, Rows(0) raises an error
            ' and the method returns False. If IdObjecto is still null, an object is created now
            ' from the stored name.
            rsRegistos = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader("select NumeroEmpregado, Nome, IdObjecto " & _
                                                "From Pessoal WHERE Pessoal.NumeroEmpregado=" & lngNumeroEmpregado)
            If IsDBNull(rsRegistos.Rows(0).Item(2)) Then
                lngIdObjecto = FuncoesWeb.CriaObjecto(40, rsRegistos.Rows(0).Item(1), "Pessoal", "NumeroEmpregado=" & lngNumeroEmpregado, "", 0, True)
            Else
                lngIdObjecto = rsRegistos.Rows(0).Item(2)
            End If
            ' Date literal delimiter: "#" when BaseSqlCronos is empty, as Access date literals
            ' need, otherwise a single quote.
            If BaseSqlCronos = "" Then
                AspasStoredProcedures = "#"
            Else
                AspasStoredProcedures = "'"
            End If
            ' Contador packs clock and finger as Num_Relogio * 10 plus lngNumeroDigitais, or plus
            ' lngIdDigital when that count is 0. Example: clock 2 with count 0 and finger id 3
            ' gives 23; clock 2 with count 5 gives 25. The template goes into Memo with its quotes
            ' doubled.
            SQLCmdCmdSQL = "INSERT INTO ObjectosImagens (IdObjecto, Contador, TipoImagem, Memo, Data) VALUES (" & lngIdObjecto & ", " & _
                    Num_Relogio * 10 + IIf(lngNumeroDigitais = 0, lngIdDigital, lngNumeroDigitais) & ", " & 41 & ", '" & Replace(strDigital, "'", "''") & "', " & AspasStoredProcedures & Format(Now(), "yyyy-MM-dd HH:mm:ss") & AspasStoredProcedures & ")"
            NumeroRegistos = DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(SQLCmdCmdSQL)

        End If

        Return True

ErrHand:
        FuncoesWeb.GravaLinha(".\ErrosWS.txt", "Erro ao gravar digitais")
        gravarDigitais = False

    End Function

    ''' <summary>
    ''' Returns the number of users saved and -1 if the connection fails. If an error interrupts the
    ''' read, it returns the count reached so far. It returns 0 when neither the database nor
    ''' FicheiroTXT is set, since nothing is read then.
    ''' </summary>
    Public Function LerDadosUtilizadorRelogioZK(ByVal strEndereco As String, _
                                        ByVal Num_Relogio As Byte, _
                                        ByVal intBaud_Rate As Long) As Long
        '    Esta função tem como objectivo identificar os utilizadores e respectivos atributos
        '    que estão gravados nos relógios ZK.
        Dim Proprietary As Boolean
        Dim blnActivo As Boolean
        Dim tempoCalculoInicio As Long
        Dim lngTempoCalculo As Long
        Dim lngNumeroEE As Long
        Dim tempoCalculo As Long
        Dim lngPrivilegio As Long

        On Error GoTo ErrHand

        Dim BaseCronosLigada As Boolean
        Dim blnGravado As Boolean
        Dim lngDeviceNumber As Integer
        Dim lngNumeroRegistos As Long
        Dim strNumeroEE As String = ""
        Dim strFidDigital As String = ""
        Dim strNomeUtilizador As String = ""
        Dim strPassword As String = ""
        Dim MyArray(4, 4) As String
        Dim Combinado As String = ""
        Dim lngNumeroRegistosTotal As Long = 0
        Dim strCmd As String
        Dim Sep As String

        If MsgLog = 0 Then FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", CStr(Now()) & " Início Comunicação Relógio nº " & Num_Relogio & " IP: " & strEndereco)
        If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then
            If MsgLog = 0 Then FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", CStr(Now()) & " Início Leitura Dados Relógio nº " & Num_Relogio & " IP: " & strEndereco)
            ' Database mode wins: when either Cronos connection is set, users go through
            ' gravarDadosUtilizador and the user loops write nothing to FicheiroTXT.
            BaseCronosLigada = BaseAccessCronos <> "" Or BaseSqlCronos <> ""
            If BaseCronosLigada Or FicheiroTXT <> "" Then
                Dim SQLCmdCmdSQL As String
                If BaseCronosLigada Then
                    ' Looks for a pending event of type 20, meaning its status is null or not 1.
                    ' Only a Contador above 0 makes users get linked to it and the event closed at
                    ' the end.
                    SQLCmdCmdSQL = "Select sisEventos.Contador " & _
                                    "From sisEventos " & _
                                    "Where sisEventos.TipoEvento=" & 20 & " And (sisEventos.Status Is Null Or sisEventos.Status<>1)"
                    tempoCalculoInicio = DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(SQLCmdCmdSQL)
                End If
                If MsgOk = 2 Then MsgBox("Início da leitura de dados do relógio nº " & Num_Relogio)
                ' Loads the user list into the SDK so the following user-info calls return one
                ' user per call until they return False.
                CZKEM1.ReadAllUserID(Num_Relogio)
                ' These three models use the SSR calls with string user IDs; every other model
                ' uses numeric IDs and also supplies group and time-zone data.
                If strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face" Or strModeloRelogio = "ZK_EFace10" Then
                    'Ciclo de Utilizadores
                    Do While CZKEM1.SSR_GetAllUserInfo(Num_Relogio, strNumeroEE, strNomeUtilizador, strPassword, lngPrivilegio, blnActivo)
                        'CartaoMemoria
                        CZKEM1.GetStrCardNumber(strFidDigital)
                        ' A user whose ID on the clock is not numeric is skipped, so the loop
                        ' goes on with the remaining users.
                        If Not IsNumeric(strNumeroEE) Then Continue Do
                        lngNumeroEE = CLng(strNumeroEE)
                        tempoCalculo = lngNumeroEE
                        'Grava numero cartão no NumeroEmpregado do Cronos
                        FuncoesWeb.NumeroCartaoEmpregado(tempoCalculo, False)
                        lngDeviceNumber = Num_Relogio
                        If BaseCronosLigada Then
                            ' In this branch lngTempoCalculo and Combinado are never set, so
                            ' gravarDadosUtilizador receives 0 and "" for them. Proprietary also
                            ' stays False, so access schedules are never read after this loop.
                            blnGravado = gravarDadosUtilizador(lngDeviceNumber, tempoCalculo, strNomeUtilizador, strPassword, lngPrivilegio, blnActivo, strFidDigital, lngTempoCalculo, Combinado)
                        Else
                            ' The text line uses FichSeparador when set, else a comma, in the
                            ' order device, employee, name, privilege, active flag, card.
                            If FichSeparador <> "" Then
                                Sep = FichSeparador
                            Else
                                Sep = ","
                            End If

                            strCmd = lngDeviceNumber & Sep & tempoCalculo & Sep & strNomeUtilizador & Sep & lngPrivilegio & Sep & blnActivo & Sep & strFidDigital
                            FuncoesWeb.GravaLinha(FicheiroTXT, strCmd)
                            blnGravado = True
                        End If
                        ' Only saved users are counted and linked, and the existence check before
                        ' the insert stops a user from being linked twice to the same event.
                        If blnGravado Then
                            lngNumeroRegistosTotal = lngNumeroRegistosTotal + 1
                            If tempoCalculoInicio > 0 Then
                                SQLCmdCmdSQL = "Select sisEventosPessoal.NumeroEmpregado " & _
                                                "From sisEventosPessoal " & _
                                                "Where sisEventosPessoal.Evento=" & tempoCalculoInicio & " " & _
                                                "And sisEventosPessoal.NumeroEmpregado=" & tempoCalculo
                                ' Concatenating with "" turns an absent result into an empty
                                ' string, which signals that the link row is missing.
                                If DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(SQLCmdCmdSQL) & "" = "" Then
                                    SQLCmdCmdSQL = "Insert Into sisEventosPessoal(Evento, NumeroEmpregado) " & _
                                                   "Values(" & tempoCalculoInicio & ", " & tempoCalculo & ")"
                                    lngNumeroRegistos = DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(SQLCmdCmdSQL)
                                End If
                            End If
                        End If
                    Loop
                Else
                    'Ciclo Utilizadores
                    Do While CZKEM1.GetAllUserInfo(Num_Relogio, lngNumeroEE, strNomeUtilizador, strPassword, lngPrivilegio, blnActivo)
                        ' Once any user has a time-zone string that is not empty after removing
                        ' colons, Proprietary stays True for the rest of the read. Example: "::"
                        ' counts as empty, while "1:0:0" does not.
                        CZKEM1.GetUserGroup(Num_Relogio, lngNumeroEE, lngTempoCalculo)
                        CZKEM1.GetUserTZStr(Num_Relogio, lngNumeroEE, Combinado)
                        If Not Proprietary And Replace(Combinado, ":", "") <> "" Then Proprietary = True
                        'CartaoMemoria
                        CZKEM1.GetStrCardNumber(strFidDigital)
                        'Grava numero cartão no NumeroEmpregado do Cronos
                        tempoCalculo = lngNumeroEE
                        FuncoesWeb.NumeroCartaoEmpregado(tempoCalculo, False)
                        lngDeviceNumber = Num_Relogio
                        If BaseCronosLigada Then
                            blnGravado = gravarDadosUtilizador(lngDeviceNumber, tempoCalculo, strNomeUtilizador, strPassword, lngPrivilegio, blnActivo, strFidDigital, lngTempoCalculo, Combinado)
                        Else
                            ' Unlike the SSR branch, this line always uses a comma as separator.
                            strCmd = lngDeviceNumber & "," & tempoCalculo & "," & strNomeUtilizador & "," & lngPrivilegio & "," & blnActivo & "," & strFidDigital
                            FuncoesWeb.GravaLinha(FicheiroTXT, strCmd)
                            blnGravado = True
                        End If

                        If blnGravado Then
                            lngNumeroRegistosTotal = lngNumeroRegistosTotal + 1
                            If tempoCalculoInicio > 0 Then
                                SQLCmdCmdSQL = "Select sisEventosPessoal.NumeroEmpregado " & _
                                                "From sisEventosPessoal " & _
                                                "Where sisEventosPessoal.Evento=" & tempoCalculoInicio & " " & _
                                                "And sisEventosPessoal.NumeroEmpregado=" & tempoCalculo
                                If DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(SQLCmdCmdSQL) & "" = "" Then
                                    SQLCmdCmdSQL = "Insert Into sisEventosPessoal(Evento, NumeroEmpregado) " & _
                                                   "Values(" & tempoCalculoInicio & ", " & tempoCalculo & ")"
                                    lngNumeroRegistos = DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(SQLCmdCmdSQL)
                                End If
                            End If
                        End If
                    Loop       'Fim do ciclo de utilizadores existentes
                End If
                If MsgLog = 0 Then FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", CStr(Now()) & _
                                " Fim Leitura Dados Relógio nº " & Num_Relogio & " IP: " & strEndereco & _
                                " Utilizadores lidos: " & lngNumeroRegistosTotal & vbCrLf)
                ' Access schedules are read only after all users are stored, and only when a time
                ' zone was found and the database is connected.
                If Proprietary And BaseCronosLigada Then
                    'Iniciar Leitura Horários Acesso dos Utilizadores 
                    If MsgLog = 0 Then FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", CStr(Now()) & " Início Leitura Horários Acesso Relógio nº " & Num_Relogio & " IP: " & strEndereco)
                    LerHorariosAcesso(Num_Relogio)
                    If MsgLog = 0 Then FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", CStr(Now()) & _
                                       " Fim Leitura Horários Acesso Relógio nº " & Num_Relogio & " IP: " & strEndereco & vbCrLf)
                    'Fim de Leitura Horários Acesso dos Utilizadores 
                End If
                ' Setting Status=1 drops the event from the pending query on the next read. An
                ' error in the loops skips this step through ErrHand, so the event stays pending.
                If tempoCalculoInicio > 0 Then
                    SQLCmdCmdSQL = "Update sisEventos Set sisEventos.Status=1 Where Contador=" & tempoCalculoInicio
                    lngNumeroRegistos = DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(SQLCmdCmdSQL)
                End If
            End If
        Else
            ' -1 marks an unreachable clock, kept apart from a read that found no users.
            LerDadosUtilizadorRelogioZK = -1
            Exit Function
        End If

        Return lngNumeroRegistosTotal
' Any error in the method, including inside the loops, lands here. It logs a fixed line to
' ErrosWS.txt and returns the users counted so far.
ErrHand:
        FuncoesWeb.GravaLinha(".\ErrosWS.txt", "Erro ao ler dados utilizador Relógio")
        LerDadosUtilizadorRelogioZK = lngNumeroRegistosTotal

    End Function

#End Region

End Class
