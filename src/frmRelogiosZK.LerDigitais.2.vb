' Copies fingerprint and face templates between time-clock devices and the database, in both
' directions, through the shared device object CZKEM1. Both functions must first get a true result
' from iniciarComunicacaoRelogioZK. They then take the Contador of a pending sisEventos row of
' type 20, add one sisEventosPessoal row per template handled, and set that event's Status to 1 at
' the end. LerDigitaisRelogioZK goes through the users the device reports and saves each one
' through gravarDadosUtilizador and each template through gravarDigitais. enviarDigitaisRelogioZK
' reads stored templates from the database and writes the user record and then the template to the
' device. The strModeloRelogio and firmware checks choose between string-id (SSR_) calls and
' numeric-id calls.
Imports WelnoLia.LordaVex

Partial Public Class frmRelogiosZK
    Inherits Form


    ''' <summary>
    ''' Reads every user and template from the clock and returns how many templates it read. It
    ''' returns -1 when communication cannot start. It returns -2 when neither BaseAccessCronos nor
    ''' BaseSqlCronos is set, and in that case the reading and saving have still been done.
    ''' </summary>
    Public Function LerDigitaisRelogioZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long) As Integer

        Dim Enrollnumber As String = ""
        Dim numDigitais As Long
        Dim strNumCartao As String
        Dim numEmp As Long
        Dim nomeEmp As String
        Dim IdTipoUtilizador As Long
        Dim AtivoEmp As Boolean

        Dim Password As String = ""
        Dim Nome As String = ""
        Dim Privilege As Long

        Dim strComando As String = ""
        Dim strNome As String = ""
        Dim strNumUser As String = ""
        Dim strFingerPrint As String = ""
        Dim arrFingerPrint As String(,) = New String(5, 5) {}
        Dim strCard As String = ""
        Dim strVersion As String = ""
        Dim TmpData As String = ""
        Dim strQuery As String
        Dim rc As Long
        Dim intRes As Integer
        Dim externo As Boolean
        Dim fingerCount As Long
        Dim fingerIdx As Long
        Dim Flag As Boolean
        Dim FingerData As String = ""
        Dim Length As Long
        Dim AtualizarInfoUserFlag As Boolean
        Dim bRes As Boolean
        Dim strPassword As String

        ' Any runtime error jumps to TrataErro, which leaves the function with whatever count the
        ' return value held at that moment.
        On Error GoTo TrataErro
        LerDigitaisRelogioZK = 0
        intRes = 0
        externo = False
        ' The value 10 selects the layout where template reading starts at slot 15 and the stored
        ' index comes from numero_Digitais(Length). Any other value starts at slot 0 and stores
        ' the slot number itself.
        Dim intTamanhoAutoId As Integer = 10

        Dim intNumeroRelogio As Integer = Num_Relogio

        Dim strRetorno As String
        Dim strComandoSql As String
        Dim intResultado As Long
        Dim LastIdEventoUSB As Long
        Dim externoSql As Boolean

        If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then

            externoSql = BaseAccessCronos <> "" Or BaseSqlCronos <> ""
            ' Reads the Versao column for this clock type and passes 10 as the last argument, the
            ' same value the variable starts with.
            If intIdRelogio <> 0 Then intTamanhoAutoId = FuncoesWeb.LerCampoTabela("sisConfiguracaoRelogios", "Versao", "TipoRelogio=" & intIdRelogio, 10)

            ' request a last event from DataBase
            If externoSql = True Then
                ' Looks for a type-20 event whose Status is null or not 1. The later link inserts
                ' and the closing update only run when the value returned is greater than 0.
                strComandoSql = "Select sisEventos.Contador" & " From sisEventos" & " Where sisEventos.TipoEvento=20 And (sisEventos.Status Is Null Or sisEventos.Status<>1)"
                LastIdEventoUSB = DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(strComandoSql)
            End If

            ' Called once, before either user loop below starts asking the device for users.
            CZKEM1.ReadAllUserID(Num_Relogio)
            ' The ZK_C and ZK_Face models are read with the SSR_ string-id calls, and every other
            ' model goes to the numeric-id loop further down. The firmware string is read only on
            ' this path.
            If strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face" Then
                bRes = CZKEM1.GetFirmwareVersion(Num_Relogio, strVersion)
                ' Stores the firmware string against this clock type so the configuration row
                ' shows what the device reported.
                If intIdRelogio <> 0 Then FuncoesWeb.AlteraCampoTabela("sisConfiguracaoRelogios", "VersaoFirmware", strVersion, "TipoRelogio=" & intIdRelogio)

                ' get all enrolled fingerprint
                AtualizarInfoUserFlag = False
                ' The loop ends when the device returns no further user or when an empty enroll
                ' number sets AtualizarInfoUserFlag.
                While Not AtualizarInfoUserFlag And CZKEM1.SSR_GetAllUserInfo(Num_Relogio, Enrollnumber, strNome, FingerData, Privilege, Flag)
                    If Enrollnumber <> "" Then
                        ' A non-numeric enroll number makes CLng raise an error, which ends the
                        ' whole read through TrataErro.
                        numEmp = CLng(Enrollnumber)
                        Password = ""
                        ' Password is cleared first so a user without a card does not pass on the
                        ' previous user's value. The variable is then handed to
                        ' gravarDadosUtilizador in its Password position.
                        CZKEM1.GetStrCardNumber(Password)
                        gravarDadosUtilizador(intNumeroRelogio, numEmp, strNome, FingerData, Privilege, Flag, Password, rc, strCard)

                        If intTamanhoAutoId = 10 Then
                            fingerIdx = 15
                        Else
                            fingerIdx = 0
                        End If
                        ' Firmware containing "Ver 6.60" is read slot by slot, or as a single face
                        ' template. Any other firmware walks consecutive slots until the device
                        ' reports no template.
                        If InStr(1, strVersion, "Ver 6.60", CompareMethod.Binary) <> 0 Then

                            If strModeloRelogio = "ZK_Face" Then
                                ' Ler a face
                                bRes = CZKEM1.GetUserFaceStr(Num_Relogio, numEmp, 50, strFingerPrint, Length)
                                fingerIdx = 1
                                If bRes Then
                                    bRes = gravarDigitais(Num_Relogio, numEmp, strNome, fingerIdx, fingerCount, strFingerPrint, FicheiroTXT, externoSql)
                                    LerDigitaisRelogioZK += 1
                                    If LastIdEventoUSB > 0 Then
                                        ' One link row is inserted for each template saved, so an
                                        ' employee with three templates gets three rows for the
                                        ' same event.
                                        strComandoSql = "Insert Into sisEventosPessoal(Evento, NumeroEmpregado) Values(" & LastIdEventoUSB & ", " & numEmp & ")"
                                        intResultado = DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strComandoSql)
                                    End If
                                End If

                            Else
                                fingerCount = 0
                                ' All ten slots, 0 to 9, are tried and empty ones are skipped. A
                                ' template found in slot 3 is saved with index 4, because
                                ' gravarDigitais receives fingerIdx + 1.
                                For fingerIdx = 0 To 9
                                    ' Ler todas as digitais
                                    bRes = CZKEM1.SSR_GetUserTmpStr(Num_Relogio, numEmp, fingerIdx, strFingerPrint, Length)
                                    If bRes Then
                                        bRes = gravarDigitais(Num_Relogio, numEmp, strNome, fingerIdx + 1, fingerCount, strFingerPrint, FicheiroTXT, externoSql)
                                        LerDigitaisRelogioZK += 1
                                        If LastIdEventoUSB > 0 Then
                                            strComandoSql = "Insert Into sisEventosPessoal(Evento, NumeroEmpregado) Values(" & LastIdEventoUSB & ", " & numEmp & ")"
                                            intResultado = DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strComandoSql)
                                        End If
                                    End If
                                Next
                            End If

                        Else
                            ' Reads consecutive slots from the start set above (15 or 0) until the
                            ' call returns False. For example, with width 9 and templates in slots
                            ' 0 and 1, it saves indexes 0 and 1 and stops at slot 2.
                            While CZKEM1.SSR_GetUserTmpStr(Num_Relogio, numEmp, fingerIdx, strFingerPrint, Length)
                                If intTamanhoAutoId = 10 Then fingerCount = numero_Digitais(Length)
                                bRes = gravarDigitais(Num_Relogio, numEmp, strNome, IIf(intTamanhoAutoId = 10, fingerCount, fingerIdx), fingerCount, strFingerPrint, FicheiroTXT, externoSql)

                                fingerIdx += 1
                                LerDigitaisRelogioZK += 1
                            End While
                        End If

                    Else
                        ' An empty enroll number is treated as the end of the user list.
                        AtualizarInfoUserFlag = True
                    End If

                    ' The progress text shows the running total of templates after each user.
                    MostrarEvolucao("", "Digitais lidas: (" & LerDigitaisRelogioZK & ")")
                End While
            Else
                ' Numeric-id path for models other than ZK_C and ZK_Face. Here each template is
                ' read with GetUserTmpExStr, and there is no firmware-version branch.
                While CZKEM1.GetAllUserInfo(Num_Relogio, numEmp, strNome, FingerData, Privilege, Flag)
                    If intTamanhoAutoId = 10 Then
                        fingerIdx = 15
                    Else
                        fingerIdx = 0
                    End If
                    Password = ""
                    CZKEM1.GetStrCardNumber(Password)
                    gravarDadosUtilizador(intNumeroRelogio, numEmp, strNome, FingerData, Privilege, Flag, Password, rc, strCard)

                    ' As in the string-id loop, slots are read from fingerIdx upward until the
                    ' device call fails. Unlike that loop, this one also inserts a link row for
                    ' each template.
                    While CZKEM1.GetUserTmpExStr(Num_Relogio, numEmp, fingerIdx, 0, strFingerPrint, Length)
                        If intTamanhoAutoId = 10 Then fingerCount = numero_Digitais(Length)
                        bRes = gravarDigitais(Num_Relogio, numEmp, strNome, IIf(intTamanhoAutoId = 10, fingerCount, fingerIdx), fingerCount, strFingerPrint, FicheiroTXT, externoSql)
                        fingerIdx += 1
                        LerDigitaisRelogioZK += 1
                        If LastIdEventoUSB > 0 Then
                            strComandoSql = "Insert Into sisEventosPessoal(Evento, NumeroEmpregado) Values(" & LastIdEventoUSB & ", " & numEmp & ")"
                            intResultado = DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strComandoSql)
                        End If

                    End While

                    MostrarEvolucao("", "Digitais lidas: (" & LerDigitaisRelogioZK & ")")

                End While
            End If


            ' The event is marked processed only after all users have been read, so an error
            ' partway through leaves it pending.
            If externoSql = True Then

                If LastIdEventoUSB > 0 Then
                    strComandoSql = "Update sisEventos Set sisEventos.Status=1" & " Where Contador=" & LastIdEventoUSB
                    intResultado = DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strComandoSql)
                End If
            Else
                ' This replaces the template count that has already been accumulated.
                LerDigitaisRelogioZK = -2
            End If
        Else
            LerDigitaisRelogioZK = -1
        End If


        Exit Function

TrataErro:
        ' The message is shown only when MsgOk equals Cancel, so otherwise the error is silent and
        ' the partial count is returned.
        If MsgOk = MsgBoxResult.Cancel Then MsgBox("Erro imprevisto em (LerDigitaisRelogioZK Linha " & intRes & "): " & Err.Description, MsgBoxStyle.Critical, "Erro")
        Exit Function
Resumir:
        If MsgOk = MsgBoxResult.Cancel Then MsgBox("Erro imprevisto em (LerDigitaisRelogioZK Linha " & intRes & ") CronosWeb: " & CronosWeb & " " & Err.Description, MsgBoxStyle.Critical, "Erro")

        ' Resume Next continues with the statement after the one that raised the error.
        Resume Next

    End Function


    ''' <summary>
    ''' Sends every stored template to the clock and returns how many the device accepted. It
    ''' returns -1 when communication fails, and -2 when no external database is configured, in
    ''' which case nothing is sent.
    ''' </summary>
    Public Function enviarDigitaisRelogioZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long) As Long

        On Error GoTo TrataErro
        Dim bRes As Boolean
        Dim dt As New DataTable
        Dim strCard As String
        Dim Text As String = ""
        Dim FingerData As String = ""
        Dim strFingerPrint As String(,) = New String(4, 4) {}
        Dim enable As Boolean

        Dim c As Integer
        Dim MachineNumber As Long
        Dim dwEnrollNumber1 As Integer
        Dim strNome As String = ""
        Dim IdTipoUtilizador As Int64
        Dim UserAtivo As Boolean
        Dim numEmp As Long
        Dim Length As Long

        Dim Password As String
        Dim strComando As String
        Dim strComandoSql As String

        Dim intEndereco As Integer
        Dim strVersao As String = ""
        Dim dwEnrollNumber, strFingerPrintDataTmp As String
        Dim strPass As String
        Dim numCartao As String
        Dim Flag As Long
        Dim SecondaryFingerId As String
        Dim LastIdEventoUSB As Long
        Dim intResultado As Long
        Dim dwfingerIndex As Int64
        Dim intIndiceDigital As Integer
        Dim dwTmpData As Int64

        Dim externoSql As Boolean
        ' Defaults to 9 here, unlike 10 in the read function. Only the value 10 forces template
        ' slot 15.
        Dim intTamanhoAutoId As Integer = 9


        enviarDigitaisRelogioZK = 0
        intEndereco = 0

        If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then

            externoSql = BaseAccessCronos <> "" Or BaseSqlCronos <> ""

            ' request a last event from DataBase
            If externoSql = True Then
                strComandoSql = "Select sisEventos.Contador" & " From sisEventos" & " Where sisEventos.TipoEvento=20 And (sisEventos.Status Is Null Or sisEventos.Status<>1)"
                LastIdEventoUSB = DAL.OLEDB.LigacaoFastOLEDB.FastExecScalar(strComandoSql)
                If intIdRelogio <> 0 Then
                    intTamanhoAutoId = FuncoesWeb.LerCampoTabela("sisConfiguracaoRelogios", "Versao", "TipoRelogio=" & intIdRelogio, 9)
                End If
                ' Returns one row per stored image of type 41 for active (Processar<>0) employee
                ' objects of type 40, ordered by employee and then Contador. An employee with
                ' several templates therefore gets several rows, and the user record is sent again
                ' for each of them.
                strComandoSql = "SELECT Pessoal.NumeroEmpregado, Objectos.Descricao AS NomeAbreviado, ObjectosImagens.Contador, ObjectosImagens.Memo, ConversaoNumCartaoNumEmp.NumeroRelogio, ConversaoNumCartaoNumEmp.NumeroCartaoPonto, ConversaoNumCartaoNumEmp.SenhaNumCartaoRelogio, ConversaoNumCartaoNumEmp.SenhaRelogio, ConversaoNumCartaoNumEmp.TipoUtilizador, ConversaoNumCartaoNumEmp.CodigoCartao, ConversaoNumCartaoNumEmp.Activo" & _
                    " FROM ((Pessoal INNER JOIN Objectos ON Pessoal.IdObjecto = Objectos.IdObjecto) INNER JOIN ObjectosImagens ON Objectos.IdObjecto = ObjectosImagens.IdObjecto) INNER JOIN ConversaoNumCartaoNumEmp ON Pessoal.NumeroEmpregado = ConversaoNumCartaoNumEmp.NumeroEmpregado" & _
                    " Where Pessoal.Processar<>0 And Objectos.TipoObjecto=" & 40 & " And ObjectosImagens.TipoImagem=" & 41 & " ORDER BY Pessoal.NumeroEmpregado, ObjectosImagens.Contador;"
                'Ler a Foto do Utilizador
                dt = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(strComandoSql)

                If MsgOk = MsgBoxResult.Cancel Then MsgBox("Início do envio de digitais do relógio nº " & Num_Relogio)
                ' MachineNumber is set before the device is disabled. The error handler re-enables
                ' the device only when MachineNumber is nonzero, so an error raised before this
                ' line has nothing to restore.
                MachineNumber = Num_Relogio

                ' ----------------------------------------------------
                ' Get Firmware Version
                ' ----------------------------------------------------
                bRes = CZKEM1.GetFirmwareVersion(Num_Relogio, strVersao)
                ' Disable Enroll data
                CZKEM1.EnableDevice(MachineNumber, False)

                If MsgOk = MsgBoxResult.Cancel Then MsgBox("Versão do Relógo " & strVersao & ", Registo " & IIf(dt.Rows.Count = 0, 0, dt.Rows.Count))
                c = 0
                ' Walks the rows by index. An empty result skips the loop and goes straight to the
                ' refresh and re-enable steps.
                While c <= dt.Rows.Count - 1
                    numEmp = CLng(dt.Rows(c).Item("NumeroEmpregado"))
                    If Not IsDBNull(dt.Rows(c).Item("NomeAbreviado")) Then
                        strNome = CStr(dt.Rows(c).Item("NomeAbreviado"))
                    End If
                    If CObj(numEmp) = dt.Rows(c).Item("NumeroEmpregado") Then
                        If Not IsDBNull(dt.Rows(c).Item("SenhaRelogio")) Then
                            strPass = CStr(dt.Rows(c).Item("SenhaRelogio"))
                        Else
                            strPass = ""
                        End If
                    Else
                        If Not IsDBNull(dt.Rows(c).Item("SenhaNumCartaoRelogio")) Then
                            strPass = CStr(dt.Rows(c).Item("SenhaNumCartaoRelogio"))
                        Else
                            strPass = ""
                        End If
                    End If
                    ' A null TipoUtilizador is sent as 0.
                    If Not IsDBNull(dt.Rows(c).Item("TipoUtilizador")) Then
                        IdTipoUtilizador = CLng(dt.Rows(c).Item("TipoUtilizador"))
                    Else
                        IdTipoUtilizador = 0
                    End If
                    ' A null Activo is sent to the device as an enabled user.
                    If Not IsDBNull(dt.Rows(c).Item("Activo")) Then
                        UserAtivo = dt.Rows(c).Item("Activo")
                    Else
                        UserAtivo = True
                    End If
                    If Not IsDBNull(dt.Rows(c).Item("CodigoCartao")) Then
                        numCartao = CStr(dt.Rows(c).Item("CodigoCartao"))
                    Else
                        numCartao = ""
                    End If

                    '  Add da Panelista Destinto
                    FingerData = CStr(dt.Rows(c).Item("Memo"))
                    '  name(24), Password(8), Privilege(4-> Employee) , Cardno(10) | Flag
                    If strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face" Then
                        ' The card number is staged, empty when there is none, before the user-info
                        ' call that follows.
                        CZKEM1.SetStrCardNumber(numCartao)


                        ' Trim(Str(numEmp)) turns the number into the string id without the
                        ' leading space Str adds for positive values, so 42 becomes " 42" and then
                        ' "42".
                        bRes = CZKEM1.SSR_SetUserInfo(MachineNumber, Trim(Str(numEmp)), strNome, strPass, IdTipoUtilizador, UserAtivo)
                    Else
                        CZKEM1.SetStrCardNumber(numCartao)

                        bRes = CZKEM1.SetUserInfo(MachineNumber, numEmp, strNome, strPass, IdTipoUtilizador, UserAtivo)
                    End If

                    ' Templates are sent only when the device accepted the user record.
                    If bRes Then

                        If strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face" Then
                            If MsgOk = MsgBoxResult.Cancel Then MsgBox("Enviar Digital nº " & FingerData & " do Empregado nº" & numEmp)
                            If InStr(1, strVersao, "Ver 6.60", CompareMethod.Binary) <> 0 Then
                                ' Modelo das UDI U420. Normalmente tem Firmware de Versão ZEM510/820 Ver 6.6.0
                                ' Processo pelo qual a Digital é dividida em Várias partes
                                intIndiceDigital = Int(dt.Rows(c).Item("Contador") / 10)
                                ' Contador 23 gives intIndiceDigital 2 and slot 23 - 20 - 1 = 2.
                                ' Contador 20 would give -1, which the next line clamps to 0. This
                                ' undoes the +1 added on the read side.
                                dwTmpData = dt.Rows(c).Item("Contador") - intIndiceDigital * 10 - 1
                                If dwTmpData < 0 Then dwTmpData = 0
                                Flag = 1

                                If strModeloRelogio = "ZK_Face" Then
                                    dwEnrollNumber = numEmp
                                    Length = Len(Trim(FingerData))

                                    ' Faces are written to slot 50, the same slot they are read
                                    ' from.
                                    dwfingerIndex = 50

                                    If MsgOk = MsgBoxResult.Cancel Then MsgBox("Envio de Facial do Empregado " & dwEnrollNumber)
                                    bRes = CZKEM1.SetUserFaceStr(MachineNumber, dwEnrollNumber, dwfingerIndex, FingerData, Length)
                                Else
                                    If MsgOk = MsgBoxResult.Cancel Then MsgBox("Envio de Digitais do Empregado " & numEmp)
                                    bRes = CZKEM1.SetUserTmpExStr(MachineNumber, numEmp, dwTmpData, Flag, FingerData)
                                End If

                            Else
                                intIndiceDigital = Int(dt.Rows(c).Item("Contador") / 10)
                                If intTamanhoAutoId = 10 Then
                                    dwTmpData = 15
                                Else
                                    ' For example, Contador 23 gives intIndiceDigital 2 and slot
                                    ' 3. With width 10 the slot is always 15, whatever Contador
                                    ' holds.
                                    dwTmpData = dt.Rows(c).Item("Contador") - intIndiceDigital * 10
                                End If
                                bRes = CZKEM1.SSR_SetUserTmpStr(Num_Relogio, Trim(Str(numEmp)), dwTmpData, FingerData)
                            End If
                        Else
                            ''UDI U100
                            ' The slot is the last digit of Contador, as LerDigitaisRelogioZK stored it.
                            intIndiceDigital = Int(dt.Rows(c).Item("Contador") / 10)
                            If intTamanhoAutoId = 10 Then
                                dwTmpData = 15
                            Else
                                dwTmpData = dt.Rows(c).Item("Contador") - intIndiceDigital * 10
                            End If
                            ' Numeric-id models also take the slot from the last digit of
                            ' Contador, and the flag argument here is 0.
                            bRes = CZKEM1.SetUserTmpExStr(MachineNumber, Trim(Str(numEmp)), dwTmpData, 0, FingerData)

                        End If
                        ' The return value counts only templates the device accepted. A failure is
                        ' reported when MsgOk is Cancel, and the loop then moves on to the next
                        ' row.
                        If bRes Then
                            enviarDigitaisRelogioZK = enviarDigitaisRelogioZK + 1
                            MostrarEvolucao("", "Digitais enviadas: (" & enviarDigitaisRelogioZK & ")")
                            If LastIdEventoUSB > 0 Then
                                ' Each accepted template links the employee to the pending event,
                                ' one row per template.
                                strComandoSql = "Insert Into sisEventosPessoal(Evento, NumeroEmpregado) Values(" & LastIdEventoUSB & ", " & numEmp & ")"
                                intResultado = DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strComandoSql)
                            End If

                        Else
                            If MsgOk = MsgBoxResult.Cancel Then MsgBox("Erro ao enviar digitais  do Empregado nº " & numEmp & " para o relógio nº " & Num_Relogio)
                        End If

                    Else
                        If MsgOk = MsgBoxResult.Cancel Then MsgBox("Erro ao iniciar envio de digitais do Empregado nº " & numEmp & " para o relógio nº " & Num_Relogio)
                    End If

                    c = c + 1
                End While
                dt.Clear()

                ' RefreshData runs before the device is re-enabled, undoing the
                ' EnableDevice(False) done before the loop.
                CZKEM1.RefreshData(MachineNumber)
                CZKEM1.EnableDevice(MachineNumber, True)

                ' The event is closed only when the loop finishes without error. An error leaves
                ' it pending, and the handler does not close it.
                If LastIdEventoUSB > 0 Then
                    strComandoSql = "Update sisEventos Set sisEventos.Status=1" & " Where Contador=" & LastIdEventoUSB
                    intResultado = DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(strComandoSql)
                End If
            Else
                enviarDigitaisRelogioZK = -2
            End If
        Else
            enviarDigitaisRelogioZK = -1
        End If
        Exit Function

TrataErro:
        If MsgOk = MsgBoxResult.Cancel Then MsgBox("Erro imprevisto em (enviarDigitaisRelogioZK() Linha " & intEndereco & "): " & Err.Description, MsgBoxStyle.Critical, "Erro")
        ' Restores the device after an error, using the same refresh-and-enable pair as the normal
        ' path.
        If MachineNumber <> 0 Then
            CZKEM1.RefreshData(MachineNumber)
            CZKEM1.EnableDevice(MachineNumber, True)
        End If
        Exit Function
Resumir:
        If MsgOk = MsgBoxResult.Cancel Then MsgBox("Erro imprevisto em (enviarDigitaisRelogioZK() Linha " & intEndereco & ") CronosWeb: " & CronosWeb & " " & Err.Description, MsgBoxStyle.Critical, "Erro")
        Resume Next

    End Function

End Class
