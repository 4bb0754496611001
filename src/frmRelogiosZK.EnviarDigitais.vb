' Uploads users and their fingerprint or face templates to a time clock through the CZKEM1 device
' object, and returns how many templates the clock accepted. enviarDigitaisRelogioZK first opens
' the link with iniciarComunicacaoRelogioZK. If FicheiroTXT is set, it reads that comma-separated
' file. Then, when an Access or SQL database is configured, it reads template rows from the
' personnel tables and sends each one, and both sources add to one count. The device is disabled
' while records are written and enabled again at the end, and ReativarRelogioZK re-enables it when
' an error reaches the handler. Each accepted database upload also links the employee to an open
' sisEventos event, and that event is closed after the database pass.
Imports WelnoLia.LordaVex.DAL.OLEDB
Imports WelnoLia.LordaVex.FuncoesWeb

Partial Public Class frmRelogiosZK
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns the number of accepted templates (0 or more), -1 when communication cannot be
    ''' started, -2 when neither a database nor a text file is configured, and -3 when a runtime
    ''' error reaches TrataErro. With -3, the partial count is discarded even though the records
    ''' already written stay on the clock.
    ''' </summary>
    Public Function enviarDigitaisRelogioZK(strEndereco As String, Num_Relogio As Byte, intBaud_Rate As Long) As Long
        On Error GoTo TrataErro 'Erro na enviarDigitaisRelogio
        Dim Certo As Boolean, TemBaseDados As Boolean, NRegistosAcertos As Boolean
        Dim Tb5 As New DataTable
        Dim registo As Integer
        Dim NEmpregadoZK As Integer
        Dim PIN7ZK As Long, PIN4ZK As Long
        Dim EventoCVSD As Long
        Dim LeuReg1 As Long
        Dim SQL2 As String
        Dim sSql As String, CodigoEvento As String
        Dim NumCartaoZK As Long
        Dim iu As Integer
        Dim NomeUtilizador As String = ""
        Dim SenhaZk As String = ""
        Dim TipoUtilizador As Integer = 0
        Dim CodigoCartao As String = ""
        Dim FirmwareVersion As String = ""
        Dim Digitaldados As String
        Dim NDigitais As Integer
        Dim FingerIDZk As Long
        Dim PrivilegeZK As Long = 0
        Dim CadaFingerIDZK As Integer
        Dim NLinha As Integer
        Dim registo2 As String
        Dim LinhaFicheiro As String
        Dim CodigoErro As Integer
        Dim Num_registro As Integer
        ' VersaoRelogio keeps 9 unless intIdRelogio is set and sisConfiguracaoRelogios supplies a
        ' value. The value 10 later forces the fixed finger index 15 instead of one derived from
        ' Contador.
        Dim VersaoRelogio As Integer = 9
        Dim ver() As String
        ReDim ver(0)
        enviarDigitaisRelogioZK = 0
        Num_registro = 0
        If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then
            'comunicacao ok
            TemBaseDados = (BaseAccessCronos <> "") Or (BaseSqlCronos <> "")
            ' The file pass runs before the database pass. Each nonblank line holds user number,
            ' card number, finger or face index and template text, separated by commas, and fields
            ' after the fourth are ignored.
            If FicheiroTXT <> "" Then
                ' Face models take this branch and send face templates. All other models,
                ' including ZK_C, go to the Else branch below and send fingerprint templates.
                If strModeloRelogio = "ZK_Face" Or strModeloRelogio = "ZK_EFace10" Then
                    CZKEM1.EnableDevice(NEmpregadoZK, False)
                    iu = FreeFile()
                    Using objReader As New System.IO.StreamReader(FicheiroTXT)
                        Do While objReader.EndOfStream = False
                            LinhaFicheiro = objReader.ReadLine()
                            registo2 = LinhaFicheiro
                            If registo2 <> "" Then
                                ver = registo2.Split(",")
                                ' The assignments convert the text fields implicitly. A
                                ' non-numeric field, or a line with fewer than four fields, raises
                                ' an error that jumps to TrataErro and returns -3.
                                NEmpregadoZK = ver(0)
                                NumCartaoZK = ver(1)
                                FingerIDZk = ver(2)
                                Digitaldados = ver(3)
                                sSql = CStr(NumCartaoZK)
                                NDigitais = 50
                                NLinha = Len(Trim(Digitaldados))
                                ' ZK_Face sends the face template directly. ZK_EFace10 first
                                ' writes the user record with a False last argument and sends the
                                ' face only if that write succeeds.
                                If strModeloRelogio = "ZK_Face" Then
                                    Certo = CZKEM1.SetUserFaceStr(NEmpregadoZK, sSql, NDigitais, Digitaldados, NLinha)
                                    If Certo = True Then
                                        enviarDigitaisRelogioZK += 1
                                    End If
                                Else
                                    If CZKEM1.SSR_SetUserInfo(NEmpregadoZK, sSql, NomeUtilizador, SenhaZk, TipoUtilizador, False) Then
                                        Certo = CZKEM1.SetUserFaceStr(NEmpregadoZK, sSql, NDigitais, Digitaldados, NLinha)
                                        CZKEM1.GetLastError(CodigoErro)
                                        If Certo = True Then
                                            enviarDigitaisRelogioZK += 1
                                        End If
                                    End If
                                End If
                            End If
                        Loop
                    End Using
                    ' RefreshData is called before the device is enabled again, so the uploaded
                    ' faces are refreshed while the clock is still disabled.
                    CZKEM1.RefreshData(CInt(Num_Relogio))
                    CZKEM1.EnableDevice(CInt(Num_Relogio), True)
                Else
                    iu = FreeFile()
                    Using objReader As New System.IO.StreamReader(FicheiroTXT)
                        Do While objReader.EndOfStream = False
                            LinhaFicheiro = objReader.ReadLine()
                            registo2 = LinhaFicheiro
                            If registo2 <> "" Then
                                ver = registo2.Split(",")
                                NEmpregadoZK = ver(0)
                                NumCartaoZK = ver(1)
                                FingerIDZk = ver(2)
                                Digitaldados = ver(3)
                                ' The template text is trimmed here, but the face branch above
                                ' passes it untrimmed while measuring its trimmed length.
                                Digitaldados = Trim(Digitaldados)
                                sSql = CStr(NumCartaoZK)
                                NDigitais = 50
                                NLinha = Len(Trim(Digitaldados))
                                NRegistosAcertos = True
                                ' Face models never reach this Else branch, so only ZK_C uses the
                                ' string-ID SSR_SetUserInfo here; other models use SetUserInfo
                                ' with the numeric card number.
                                If strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face" Or strModeloRelogio = "ZK_EFace10" Then
                                    ' CodigoCartao is still empty in the file pass, because it is
                                    ' only filled from database rows later, so no card number is
                                    ' set here.
                                    If CodigoCartao <> "" Then
                                        CZKEM1.SetStrCardNumber(CodigoCartao)
                                    End If
                                    Certo = CZKEM1.SSR_SetUserInfo(NEmpregadoZK, Trim(Str(NumCartaoZK)), NomeUtilizador, SenhaZk, TipoUtilizador, NRegistosAcertos)
                                Else
                                    If CodigoCartao <> "" Then
                                        CZKEM1.SetStrCardNumber(CodigoCartao)
                                    End If
                                    Certo = CZKEM1.SetUserInfo(NEmpregadoZK, NumCartaoZK, NomeUtilizador, SenhaZk, TipoUtilizador, NRegistosAcertos)
                                End If
                                ' The template is sent only after the user record is written. A
                                ' failed user write adds nothing to the count and shows no
                                ' message.
                                If Certo = True Then
                                    Certo = CZKEM1.SetUserTmpExStr(NEmpregadoZK, Trim(Str(NumCartaoZK)), FingerIDZk, 0, Digitaldados)
                                    If Certo = True Then
                                        enviarDigitaisRelogioZK += 1
                                    End If
                                End If
                            End If
                        Loop
                    End Using
                End If
            End If

            If TemBaseDados = True Then
                'Codigo do Evento
                CodigoEvento = "Select sisEventos.Contador From sisEventos Where sisEventos.TipoEvento=20 And (sisEventos.Status Is Null Or sisEventos.Status<>1)"
                ' EventoCVSD holds the open event whose Contador is recorded for each employee
                ' uploaded. All event bookkeeping below runs only when this value is positive.
                EventoCVSD = LigacaoFastOLEDB.FastExecScalar(CodigoEvento)

                If Not intIdRelogio = 0 Then
                    VersaoRelogio = LerCampoTabela("sisConfiguracaoRelogios", "Versao", "TipoRelogio=" & intIdRelogio, 9)
                End If

                ' The Access query returns every stored image row per employee, ordered by
                ' employee and Contador, with no grouping or index filter.
                If BaseAccessCronos <> "" Then
                    SQL2 = "SELECT Pessoal.NumeroEmpregado, Objectos.Descricao AS NomeAbreviado," &
                    " ObjectosImagens.Contador, ObjectosImagens.Memo, ConversaoNumCartaoNumEmp.NumeroRelogio," &
                    " ConversaoNumCartaoNumEmp.NumeroCartaoPonto, ConversaoNumCartaoNumEmp.SenhaNumCartaoRelogio," &
                    " ConversaoNumCartaoNumEmp.SenhaRelogio," &
                    " ConversaoNumCartaoNumEmp.TipoUtilizador, ConversaoNumCartaoNumEmp.CodigoCartao, ConversaoNumCartaoNumEmp.Activo" &
                    " FROM ((Pessoal INNER JOIN Objectos ON Pessoal.IdObjecto = Objectos.IdObjecto)" &
                    " INNER JOIN ObjectosImagens ON Objectos.IdObjecto = ObjectosImagens.IdObjecto)" &
                    " INNER JOIN ConversaoNumCartaoNumEmp ON Pessoal.NumeroEmpregado = ConversaoNumCartaoNumEmp.NumeroEmpregado" &
                    " Where Pessoal.Processar<>0 And Objectos.TipoObjecto=" & 40 & " And ObjectosImagens.TipoImagem=" & 41 &
                    " ORDER BY Pessoal.NumeroEmpregado, ObjectosImagens.Contador;"
                Else
                    ' The SQL query groups by employee and IdDigital, so one row per finger is
                    ' sent, with Min picking the value of each other column. IdDigital is Contador
                    ' modulo 10 minus 1. For example, Contador 27 gives 27 - 20 - 1 = 6.
                    SQL2 = "Select NumeroEmpregado, Min(NumeroCartaoPonto) As NumeroCartaoPonto, Min(NomeAbreviado) As NomeAbreviado"
                    SQL2 += ", IdDigital, Min(Contador) As Contador, Min(NumeroRelogio) As NumeroRelogio, Min(SenhaNumCartaoRelogio) As SenhaNumCartaoRelogio"
                    SQL2 += ", Min(SenhaRelogio) As SenhaRelogio, Min(TipoUtilizador) As TipoUtilizador, Min(CodigoCartao) As CodigoCartao"
                    ' Memo is cast to Char(5000) so that Min can aggregate it. The fixed-length
                    ' padding this adds is removed by the Trim after Memo is read.
                    SQL2 += ", Min(Cast(Memo as Char(5000))) As Memo, Min(Activo) As Activo"
                    SQL2 += " From (SELECT Pessoal.NumeroEmpregado, Objectos.Descricao AS NomeAbreviado, ConversaoNumCartaoNumEmp.NumeroCartaoPonto"
                    SQL2 += ", ((ObjectosImagens.Contador-((Cast(ObjectosImagens.Contador/10 As Int))*10))-1) As IdDigital"
                    SQL2 += ", ObjectosImagens.Contador, ObjectosImagens.Memo, ConversaoNumCartaoNumEmp.NumeroRelogio, ConversaoNumCartaoNumEmp.SenhaNumCartaoRelogio, ConversaoNumCartaoNumEmp.SenhaRelogio, ConversaoNumCartaoNumEmp.TipoUtilizador, ConversaoNumCartaoNumEmp.CodigoCartao, ConversaoNumCartaoNumEmp.Activo"
                    SQL2 += " FROM ((Pessoal INNER JOIN Objectos ON Pessoal.IdObjecto = Objectos.IdObjecto) INNER JOIN ObjectosImagens ON Objectos.IdObjecto = ObjectosImagens.IdObjecto) INNER JOIN ConversaoNumCartaoNumEmp ON Pessoal.NumeroEmpregado = ConversaoNumCartaoNumEmp.NumeroEmpregado Where Pessoal.Processar<>0 And Objectos.TipoObjecto=40 And ObjectosImagens.TipoImagem=41) As Digitais "
                    ' A Contador ending in 0 gives IdDigital -1 and is dropped here. For example,
                    ' 20 gives 20 - 20 - 1 = -1.
                    SQL2 += " Where IdDigital>=0 And IdDigital<=9"
                    SQL2 += " Group By NumeroEmpregado, IdDigital "
                End If
                Tb5 = LigacaoFastOLEDB.FastExecReader(SQL2)

                ' MsgOk = 2 turns on every progress and error message box in this method. With any
                ' other value, the upload runs silently.
                If MsgOk = 2 Then
                    MsgBox("Início do envio de digitais do relógio nº " & CStr(Num_Relogio))
                End If
                ' From here on, NEmpregadoZK holds the clock number for the device calls, not an
                ' employee number.
                NEmpregadoZK = CInt(Num_Relogio)

                ' The firmware string read here decides later whether the "Ver 6.60" upload path
                ' is used.
                Certo = CZKEM1.GetFirmwareVersion(Num_Relogio, FirmwareVersion)

                CZKEM1.EnableDevice(NEmpregadoZK, False)
                If MsgOk = 2 Then
                    MsgBox("Versão do Relógo " & FirmwareVersion & ", Registo " & IIf(Tb5.Rows.Count = 0, 0, Tb5.Rows.Count))
                End If

                registo = 0
                Do While registo <= Tb5.Rows.Count() - 1
                    'faz enquanto não chega ao fim
                    PIN4ZK = CLng(Tb5.Rows(registo)("NumeroEmpregado"))
                    ' PIN7ZK (the card number) is the user ID written to the clock. PIN4ZK (the
                    ' employee number) is only used in messages and in the sisEventosPessoal rows.
                    PIN7ZK = CLng(Tb5.Rows(registo)("NumeroCartaoPonto"))
                    ' A null name keeps the value from the previous row. A null user type becomes 0.
                    If Not IsDBNull(Tb5.Rows(registo)("NomeAbreviado")) Then
                        NomeUtilizador = CStr(Tb5.Rows(registo)("NomeAbreviado"))
                    End If

                    ' When the employee number equals the card number, the password comes from
                    ' SenhaRelogio; otherwise it comes from SenhaNumCartaoRelogio. A null value in
                    ' either case gives an empty password.
                    If PIN4ZK = PIN7ZK Then
                        If Not IsDBNull(Tb5.Rows(registo)("SenhaRelogio")) Then
                            SenhaZk = CStr(Tb5.Rows(registo)("SenhaRelogio"))
                        Else
                            SenhaZk = ""
                        End If
                    Else
                        If Not IsDBNull(Tb5.Rows(registo)("SenhaNumCartaoRelogio")) Then
                            SenhaZk = CStr(Tb5.Rows(registo)("SenhaNumCartaoRelogio"))
                        Else
                            SenhaZk = ""
                        End If
                    End If


                    If Not IsDBNull(Tb5.Rows(registo)("TipoUtilizador")) Then
                        TipoUtilizador = CInt(Tb5.Rows(registo)("TipoUtilizador"))
                    Else
                        TipoUtilizador = 0
                    End If
                    ' Activo becomes the last argument of the user write, and a null value is
                    ' treated as True.
                    If Not IsDBNull(Tb5.Rows(registo)("Activo")) Then
                        NRegistosAcertos = CBool(Tb5.Rows(registo)("Activo"))
                    Else
                        NRegistosAcertos = True
                    End If
                    If Not IsDBNull(Tb5.Rows(registo)("CodigoCartao")) Then
                        CodigoCartao = CStr(Tb5.Rows(registo)("CodigoCartao"))
                    Else
                        CodigoCartao = ""
                    End If
                    ' A null Memo fails this conversion, which jumps to TrataErro and ends the
                    ' whole upload with -3.
                    Digitaldados = CStr(Tb5.Rows(registo)("Memo"))
                    Digitaldados = Trim(Digitaldados)
                    'le detalhe envia digitais

                    If strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face" Or strModeloRelogio = "ZK_EFace10" Then
                        ' The card number is set before the user write so that it is stored with
                        ' that user record. An empty CodigoCartao leaves it unset.
                        If CodigoCartao <> "" Then
                            CZKEM1.SetStrCardNumber(CodigoCartao)
                        End If
                        Certo = CZKEM1.SSR_SetUserInfo(NEmpregadoZK, Trim(Str(PIN7ZK)), NomeUtilizador, SenhaZk, TipoUtilizador, NRegistosAcertos)


                    Else
                        If CodigoCartao <> "" Then
                            CZKEM1.SetStrCardNumber(CodigoCartao)
                        End If
                        Certo = CZKEM1.SetUserInfo(NEmpregadoZK, PIN7ZK, NomeUtilizador, SenhaZk, TipoUtilizador, NRegistosAcertos)
                    End If

                    ' Templates are sent only for users whose record was written successfully;
                    ' otherwise the "start" error message is shown.
                    If Certo = True Then
                        If strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face" Or strModeloRelogio = "ZK_EFace10" Then
                            If MsgOk = 2 Then
                                MsgBox("Enviar Digital nº " & Digitaldados & " do Empregado nº" & CStr(PIN4ZK))
                            End If

                            If InStr(1, FirmwareVersion, "Ver 6.60") Then
                                ' On "Ver 6.60" firmware, the finger index is Contador modulo 10
                                ' minus 1, raised to 0 if negative. For example, Contador 23 gives
                                ' 23 - 20 - 1 = 2, and Contador 30 gives -1, which becomes 0.
                                CadaFingerIDZK = CInt(Int(Tb5.Rows(registo)("Contador") / 10))
                                FingerIDZk = CLng(Tb5.Rows(registo)("Contador") - (CadaFingerIDZK * 10) - 1)
                                If FingerIDZk < 0 Then
                                    FingerIDZk = 0
                                End If
                                PrivilegeZK = 1
                                ' Face models send the face template with the card number as the
                                ' user ID. The other SSR model sends a fingerprint template with
                                ' flag 1.
                                If strModeloRelogio = "ZK_Face" Or strModeloRelogio = "ZK_EFace10" Then
                                    sSql = CStr(PIN7ZK)
                                    NLinha = Len(Trim(Digitaldados))
                                    NLinha = Convert.ToInt32(NLinha)
                                    NDigitais = 50
                                    If MsgOk = 2 Then
                                        MsgBox("Envio de Facial do Empregado " & CStr(PIN4ZK))
                                    End If
                                    Certo = CZKEM1.SetUserFaceStr(NEmpregadoZK, Trim(sSql), NDigitais, Digitaldados, NLinha)
                                Else
                                    If MsgOk = 2 Then
                                        MsgBox("Envio de Digitais do Empregado " & CStr(PIN4ZK))
                                    End If
                                    Certo = CZKEM1.SetUserTmpExStr(NEmpregadoZK, CStr(PIN7ZK), FingerIDZk, PrivilegeZK, Digitaldados)
                                End If
                            Else
                                ' On other firmware, the finger index is Contador modulo 10
                                ' without the minus 1, so Contador 23 gives 3. If VersaoRelogio is
                                ' 10, the index is 15 regardless of Contador.
                                CadaFingerIDZK = CInt(Int(Tb5.Rows(registo)("Contador") / 10))
                                If VersaoRelogio = 10 Then
                                    FingerIDZk = 15
                                Else
                                    FingerIDZk = CLng(Tb5.Rows(registo)("Contador") - (CadaFingerIDZK * 10))
                                End If
                                ' Num_Relogio is passed here, which has the same value as
                                ' NEmpregadoZK since that was reassigned.
                                Certo = CZKEM1.SSR_SetUserTmpStr(Num_Relogio, Trim(Str(PIN7ZK)), FingerIDZk, CStr(Digitaldados))
                            End If
                        Else
                            ' Models outside the SSR group use the same index rule as the non-6.60
                            ' path, but send the template with SetUserTmpExStr and flag 0.
                            CadaFingerIDZK = CInt(Int(Tb5.Rows(registo)("Contador") / 10))
                            If VersaoRelogio = 10 Then
                                FingerIDZk = 15
                            Else
                                FingerIDZk = CLng(Tb5.Rows(registo)("Contador") - (CadaFingerIDZK * 10))
                            End If
                            Certo = CZKEM1.SetUserTmpExStr(NEmpregadoZK, Trim(Str(PIN7ZK)), FingerIDZk, 0, Digitaldados)
                            ' In this branch the finger index is taken from Contador before each
                            ' upload, so the increment below does not carry over to the next row.
                            FingerIDZk += 1

                        End If

                        ' Only an accepted template raises the count and progress display and
                        ' triggers the event bookkeeping.
                        If Certo = True Then
                            enviarDigitaisRelogioZK += 1
                            MostrarEvolucao("", "Digitais enviadas: (" & enviarDigitaisRelogioZK & ")")
                            If EventoCVSD > 0 Then
                                'codigoEmpregado
                                CodigoEvento = "Select sisEventosPessoal.NumeroEmpregado" & " From sisEventosPessoal" &
                                    " Where sisEventosPessoal.Evento=" & EventoCVSD & " And sisEventosPessoal.NumeroEmpregado=" & PIN4ZK
                                ' The insert runs only when no row exists for this event and
                                ' employee, so several templates for one employee give a single
                                ' sisEventosPessoal row. A missing result concatenated with ""
                                ' compares equal to "".
                                If LigacaoFastOLEDB.FastExecScalar(CodigoEvento) & "" = "" Then
                                    CodigoEvento = "Insert Into sisEventosPessoal(Evento, NumeroEmpregado)" & " Values(" & EventoCVSD & ", " & PIN4ZK & ")"
                                    LeuReg1 = LigacaoFastOLEDB.FastExecNonQuery(CodigoEvento)
                                End If
                            End If
                        Else
                            ' A rejected template is only reported when messages are on, and the
                            ' loop continues with the next row.
                            If MsgOk = 2 Then
                                MsgBox("Erro ao enviar digitais  do Empregado nº " & CStr(PIN4ZK) & _
                                    " para o relógio nº " & CStr(Num_Relogio))
                            End If
                        End If
                    Else
                        If MsgOk = 2 Then
                            MsgBox("Erro ao iniciar envio de digitais do Empregado nº " & CStr(PIN4ZK) & _
                                " para o relógio nº " & CStr(Num_Relogio))
                        End If
                    End If
                    registo += 1

                Loop

                ' The rows are cleared, the data refreshed, and then the device, disabled before
                ' the loop, is enabled again.
                Tb5.Clear()
                CZKEM1.RefreshData(NEmpregadoZK)
                CZKEM1.EnableDevice(NEmpregadoZK, True)
                ' Setting Status to 1 excludes this event from the lookup at the start of the next
                ' run.
                If EventoCVSD > 0 Then
                    CodigoEvento = "Update sisEventos Set sisEventos.Status=1 Where Contador=" & EventoCVSD
                    LeuReg1 = LigacaoFastOLEDB.FastExecNonQuery(CodigoEvento)
                End If

            Else
                ' -2 is returned only when neither a database nor a text file is configured; a
                ' file-only run returns its upload count.
                If FicheiroTXT = "" Then
                    enviarDigitaisRelogioZK = -2
                End If
            End If
        Else
            ' Nothing is sent when communication fails, and the device is left untouched.
            enviarDigitaisRelogioZK = -1
        End If
        ' Exit Function keeps the normal path from falling into the error handler.
        Exit Function
TrataErro:
        If MsgOk = 2 Then MsgBox("Erro imprevisto em (enviarDigitaisRelogioZK() Linha " & Num_registro & "): " & Err.Description, MsgBoxStyle.Critical, "Erro")
        ' The device is re-enabled so that an error in the middle of the upload does not leave the
        ' clock disabled.
        ReativarRelogioZK(CInt(Num_Relogio))
        enviarDigitaisRelogioZK = -3
        Exit Function
        If MsgOk = 2 Then MsgBox("Erro imprevisto em (enviarDigitaisRelogioZK() Linha " & Num_registro & ") CronosWeb: " & CronosWeb & " " & Err.Description, MsgBoxStyle.Critical, "Erro")
        enviarDigitaisRelogioZK = -3
        Resume Next
    End Function

    ''' <summary>
    ''' Re-enables the clock after an error, discarding any exception because the link may already
    ''' be broken.
    ''' </summary>
    Private Sub ReativarRelogioZK(NumeroRelogio As Integer)
        Try
            CZKEM1.EnableDevice(NumeroRelogio, True)
        Catch
        End Try
    End Sub

End Class
