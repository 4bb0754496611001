' Collects attendance punches from a ZK time clock through the zkemkeeper CZKEM1 control and sends
' each one to up to three targets: a local text file, the Cronos database through FuncoesWeb, and
' the CronosWeb SOAP service. The device model string decides which SDK call opens the log and
' which call fetches each record. Settings read before the loop decide which records are kept and
' where they go: the last-collection date, whether to skip date filtering, and the Obras card
' range. A failed web-service send sets blnOk to False, which keeps the device log from being
' cleared, and queues the punch in Backup.txt so a later successful send can replay it.
Imports WatchComm.Utils
Imports zkemkeeper
Imports WelnoLia.LordaVex

Partial Public Class frmRelogiosZK
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns the number of records read, or 0 when the log is empty, the model is unknown or no
    ''' output target is set. The dtDataUltimaRecolha argument is only a starting value: it is
    ''' replaced from the database when one is configured, and may be replaced again from the web
    ''' service.
    ''' </summary>
    Public Function RecolhaPonto_ZK(ByVal Num_Relogio As Byte, ByVal strModeloRelogio As String, ByVal dtDataUltimaRecolha As Date, _
                                    ByVal dblEliminar As Boolean, ByVal strEnderecoIP As String) As Long

        ' Default handler: a runtime error shows a message when MsgOk = 2 and leaves the function.
        ' The web-service sections switch to Erro_Ir_CronosWeb and back.
        On Error GoTo Erro_RecolhaPonto_ZK

        Dim strResultado, strLinha, strLinha2, strCronosWeb, strSaida As String
        Dim Dados() As String
        Dim blnOk, blnAbertoZK, blnSeparador, blnCronosWeb, blnForcarLigarCOM As Boolean
        Dim blnLerNumerosNaoIdentificados, blnLerSemFiltrarData, blnVersaoObras As Boolean
        Dim dblCartaoInicio, dblCartaoFim As Long
        Dim dtDataAux As Date
        Dim dtDataAux2 As Date
        strLinha = ""
        strLinha2 = ""
        strSaida = ""
        strCronosWeb = ""
        strResultado = ""
        Dim oServerXML As Object = Nothing
        blnOk = True

        RecolhaPonto_ZK = 0
        Dim dblIdUtilizadorZK As Long = 1
        Dim dblFingerID As Long = 1
        Dim dblVerificacao As Long = 1
        Dim dblHora As Long = 0
        Dim dblMinuto As Long = 0
        Dim dblSegundo As Long = 0
        Dim dblEstrutura As Long = 1
        Dim dblContador As Long = 0
        Dim intAno As Long = 2013
        Dim intMes As Long = 1
        Dim intDia As Long = 1
        Dim iHour As Long = 0
        Dim iMinute As Long = 0
        Dim iSecond As Long
        Dim strDataAux As String = ""
        ' Step marker shown as "Linha" in both error messages. The web-service setup reuses the
        ' numbers 3 to 9, so one number can point to more than one step.
        Dim iTentativa As Integer = 1

        ' A False result means there is nothing to collect. Otherwise the loop below fetches
        ' records one at a time until the getter returns False.
        If CZKEM1.ReadGeneralLogData(Num_Relogio) = False Then
            'Não existem registos
            If MsgOk = 2 Then
                MsgBox("Não existem registos no relógio nº " & Num_Relogio)
            End If
            RecolhaPonto_ZK = 0
            Exit Function
        End If

        iTentativa = 2

        ' Database writes happen only when an Access or SQL connection string is set.
        Dim blnGravarDados As Boolean = ((BaseAccessCronos <> "") Or (BaseSqlCronos <> ""))

        ' Without any target, nothing is read and the device is never disconnected.
        If ((blnGravarDados = True) Or (FicheiroTXT <> "") Or (CronosWeb <> "")) Then
            If blnGravarDados Then

                iTentativa = 3

                ' Configuration flags count as true when Val of the stored value is nonzero.
                blnLerNumerosNaoIdentificados = (Val(FuncoesWeb.LerCampoTabela("sisConfiguracaoGeral", "LerNumerosNaoIdentificados", "Codigo=1", 0)) <> 0)
                blnLerSemFiltrarData = (Val(FuncoesWeb.LerCampoTabela("sisConfiguracaoGeral", "LerSemFiltrarData", "Codigo=1", 0)) <> 0)
                Dim strDataUltimaRecolha As String = FuncoesWeb.LerCampoTabela("sisConfiguracaoGeral", "DataUltimaRecolha", "Codigo=1", "")
                If strDataUltimaRecolha <> "" Then
                    dtDataUltimaRecolha = strDataUltimaRecolha
                Else
                    ' If no stored date exists, Now is used, so only punches from this moment on
                    ' pass the date filter unless LerSemFiltrarData is set.
                    dtDataUltimaRecolha = Now
                End If

                ' The device serial number is saved on this clock's configuration row.
                If intIdRelogio <> 0 Then
                    strNumeroSerie = ""
                    CZKEM1.GetSerialNumber(Num_Relogio, strNumeroSerie)
                    FuncoesWeb.AlteraCampoTabela("sisConfiguracaoRelogios", "NumeroSerie", strNumeroSerie, "TipoRelogio=" & intIdRelogio)
                End If
            Else
                'Actua como se de seta tratase
                blnLerNumerosNaoIdentificados = True
                blnLerSemFiltrarData = True
            End If

            iTentativa = 4

            ' A model string other than these four leaves blnAbertoZK False and falls to the "no
            ' records" branch.
            If strModeloRelogio = "ZK" Then
                blnAbertoZK = True
            ElseIf strModeloRelogio = "ZK_P" Or strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face" Then
                blnAbertoZK = Me.CZKEM1.ReadAllGLogData(Num_Relogio)
            End If

            If blnAbertoZK Then

                iTentativa = 5

                If CronosWeb <> "" Then
                    ' From here, a SOAP failure goes to Erro_Ir_CronosWeb, which turns the web
                    ' service off and resumes, so collection still runs.
                    On Error GoTo Erro_Ir_CronosWeb
                    blnCronosWeb = True
                    strCronosWeb = CronosWeb & "/cronosservice.asmx?wsdl"

                    oServerXML = CreateObject("MSSOAP.SoapClient30")

                    iTentativa = 3
                    oServerXML.ClientProperty("ServerHTTPRequest") = True

                    iTentativa = 4
                    Call oServerXML.mssoapinit(strCronosWeb)
                    iTentativa = 5

                    iTentativa = 6
                    oServerXML.ConnectorProperty("EnableAutoProxy") = True

                    iTentativa = 7
                    Dim strDataRecolha As String = oServerXML.LerCamposTabela("sisConfiguracaoGeral", "DataUltimaRecolha", "Codigo=1")
                    If strDataRecolha <> "" Then
                        ' Service replies end fields with ";", which is stripped before the text
                        ' is converted to a Date. A reply that is not a date raises an error and
                        ' turns the web service off.
                        dtDataUltimaRecolha = FuncoesWeb.StrTran(strDataRecolha, ";", "", 0, 0)
                    End If

                    ' From here, a failure in the service reads below goes to the default handler
                    ' and ends the whole collection.
                    On Error GoTo Erro_RecolhaPonto_ZK
                    ' blnCronosWeb is checked because a failed SOAP setup has already set it to
                    ' False. The per-device date is looked up by IP only while the date still
                    ' holds the default Date value.
                    If blnCronosWeb And dtDataUltimaRecolha = #12:00:00 AM# Then
                        strDataRecolha = oServerXML.LerCamposTabela("sisConfiguracaoRelogios", "DataUltimaRecolha", "EnderecoIP='" & Replace(strEnderecoIP, "'", "''") & "'")

                        If MsgOk = 2 Then
                            MsgBox("Data Ultima Recolha: " & strDataRecolha)
                        End If

                        iTentativa = 7
                        If strDataRecolha <> "" Then
                            dtDataUltimaRecolha = strDataRecolha.Replace(";", "")
                        End If

                        iTentativa = 8
                        Dim strLerSemFiltrar As String = oServerXML.LerCamposTabela("sisConfiguracaoGeral", "LerSemFiltrarData", "Codigo=1")

                        iTentativa = 9
                        If strLerSemFiltrar <> "" Then
                            ' The service returns booleans as text. For example, "-1;" becomes
                            ' "-1", which counts as True, and "0;" counts as False.
                            blnLerSemFiltrarData = IIf(Mid(strLerSemFiltrar.Replace(";", ""), 1, 4) = "True" Or Mid(strLerSemFiltrar.Replace(";", ""), 1, 2) = "-1", True, False)
                        End If
                    End If

                    If intIdRelogio <> 0 And blnCronosWeb Then
                        Dim strDadosObras As String = oServerXML.LerCamposTabela("SisConfiguracaoGeral", "Aplicacao,NumeroCartaoObrasInicio,NumeroCartaoObrasFim", "Codigo=1")
                        If strDadosObras <> "" Then

                            ' For example, "Cronos Obras;1000;1999" turns on the Obras mode with a
                            ' card range of 1000 to 1999. A reply with fewer than three fields
                            ' raises an error that ends the function.
                            Dados = Split(strDadosObras, ";")

                            blnVersaoObras = (InStr(Dados(0), "Obras") <> 0)
                            dblCartaoInicio = Val(Dados(1))
                            dblCartaoFim = Val(Dados(2))
                        End If
                    End If
                End If

                If MsgOk = 2 Then
                    MsgBox("Início recolha ponto do relógio nº " & Num_Relogio & " Data da última recolha: " & dtDataUltimaRecolha & " Ler s/ filtrar data = " & blnLerSemFiltrarData)
                End If

                Dim blnPresencas As Boolean = True
                ' Tracks the latest accepted punch time. It starts at the last-collection date and
                ' is used for the final message and the archive.
                dtDataAux2 = dtDataUltimaRecolha

                Dim strPonto, dblNumRelogio As String
                Dim dblNumEmpregado, dblNumCartao, dblDataMS As Long
                Dim dblModoVerificacao, dblEntradaSaida, dblRegistosZK, dblReservado, dblRegistosLidos, dblLimpeza As Long

                ' sair is shared with the rest of the form and is also set when the user presses
                ' Cancel in the debug prompts.
                Do While blnPresencas = True And sair = False

                    If strModeloRelogio = "ZK" Then
                        blnPresencas = Me.CZKEM1.GetGeneralLogDataStr(Num_Relogio, dblNumEmpregado, dblModoVerificacao, dblEntradaSaida, strDataAux)
                    ElseIf strModeloRelogio = "ZK_P" Then
                        blnPresencas = Me.CZKEM1.GetGeneralExtLogData(Num_Relogio, dblNumEmpregado, dblModoVerificacao, dblEntradaSaida, _
                                                                        intAno, intMes, intDia, iHour, iMinute, iSecond, dblRegistosZK, dblReservado)
                    ElseIf strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face" Then
                        Dim strNumEmpregado As String = ""
                        blnPresencas = Me.CZKEM1.SSR_GetGeneralLogData(Num_Relogio, strNumEmpregado, dblModoVerificacao, dblEntradaSaida, _
                                                                        intAno, intMes, intDia, iHour, iMinute, iSecond, dblRegistosZK)
                        If strNumEmpregado <> "" Then
                            ' The text employee number is converted to Long. Text that is not
                            ' numeric raises an error and ends the collection.
                            dblNumEmpregado = strNumEmpregado
                        End If
                    End If

                    If blnPresencas Then

                        dblRegistosLidos = dblRegistosLidos + 1

                        If strModeloRelogio = "ZK" Then
                            dtDataAux = strDataAux
                        Else
                            ' The parts are joined without padding before the implicit Date
                            ' conversion. For example, month 3, day 7 and 8:05:09 give "-3-7
                            ' 8:5:9" after the year.
                            dtDataAux = CStr(intAno) & "-" & CStr(intMes) & "-" & CStr(intDia) & " " & _
                                        CStr(iHour) & ":" & CStr(iMinute) & ":" & CStr(iSecond)

                            strDataAux = dtDataAux
                        End If

                        ' Holds the extra numeric field returned after the time, which stays 0 for
                        ' the "ZK" model. It is compared with the Obras card range.
                        strLinha2 = dblRegistosZK
                        If FicheiroTXT <> "" And dblNumEmpregado > 0 Then
                            strLinha = CStr(Num_Relogio) & "," & dblNumEmpregado & "," & dtDataAux & "," & dblEntradaSaida & "," & dblRegistosZK & ", " & dblModoVerificacao
                            strLinha2 = dblRegistosZK
                            FuncoesWeb.GravaLinha(FicheiroTXT, strLinha)
                        End If

                        ' Employee number 0 is never stored. A record older than the last
                        ' collection is kept only when filtering is off.
                        If (dtDataAux >= dtDataUltimaRecolha Or blnLerSemFiltrarData) And dblNumEmpregado > 0 Then
                            ' When HoraFormato has five characters, such as "HH:mm", seconds are
                            ' dropped, so 08:15:42 is stored as 08:15:00.
                            If Len(HoraFormato) = 5 Then dtDataAux = Format(dtDataAux, "yyyy-MM-dd HH:mm")

                            Dim intContadorAux As Long
                            intContadorAux = dblEntradaSaida

                            If blnGravarDados Then
                                ' Str puts a leading space before positive numbers, so the
                                ' employee number reaches GravaTabelaPonto with that space.
                                FuncoesWeb.GravaTabelaPonto(Str(dblNumEmpregado), dtDataAux, Num_Relogio, intContadorAux, 0, True, True)
                            End If

                            If CronosWeb <> "" Then

                                On Error GoTo Erro_Ir_CronosWeb

                                strSaida = dblNumEmpregado & ";" & dtDataAux & ";" & FuncoesWeb.NomeComputador()

                                strResultado = ""

                                ' When the web service is off, strResultado stays "", so the punch
                                ' falls through to the Backup.txt branch below.
                                If blnCronosWeb Then
                                    If MsgOk = 2 Then
                                        ' Pressing Cancel ends the loop after the current record
                                        ' finishes.
                                        sair = (MsgBox("Enviar ponto para: " & strCronosWeb, vbOKCancel) = vbCancel)
                                    End If

                                    ' A punch goes to the Obras method only when Obras mode is on
                                    ' and the extra field lies inside the card range, inclusive at
                                    ' both ends.
                                    If (blnVersaoObras) And Val(strLinha2) >= dblCartaoInicio And Val(strLinha2) <= dblCartaoFim Then
                                        strResultado = oServerXML.InserirPontoObra(intIdRelogio, dblNumEmpregado, Format(dtDataAux, "yyyy-MM-dd HH:mm"), Num_Relogio, dblEntradaSaida, strLinha2)
                                    Else
                                        strResultado = oServerXML.InserirPonto(dblNumEmpregado, Format(dtDataAux, "yyyy-MM-dd HH:mm"), Num_Relogio, dblEntradaSaida)
                                    End If

                                    If MsgOk = 2 Then
                                        sair = (MsgBox("Resultado " & strResultado, vbOKCancel) = vbCancel)
                                    End If

                                    ' A reply that starts with "Erro: 2" leads to a placeholder
                                    ' employee being created and the punch being sent again, but
                                    ' only if the server allows unknown numbers.
                                    If Mid(strResultado, 1, 7) = "Erro: 2" Then
                                        Dim strLerNaoIdentificados As String = oServerXML.LerCamposTabela("sisConfiguracaoGeral", "LerNumerosNaoIdentificados", "Codigo=1")
                                        strLerNaoIdentificados = strLerNaoIdentificados.Replace(";", "")
                                        If Mid(strLerNaoIdentificados, 1, 4) = "True" Or Mid(strLerNaoIdentificados, 1, 2) = "-1" Then
                                            ' The placeholder is inserted twice, first without and
                                            ' then with the admission date. Only the second reply
                                            ' is kept before the punch is sent again.
                                            strResultado = oServerXML.GravarDadosTabela("Pessoal", "NumeroEmpregado, Nome", dblNumEmpregado & ", '" & dblNumEmpregado & " não definido'")
                                            strResultado = oServerXML.GravarDadosTabela("Pessoal", "NumeroEmpregado, Nome, Admissao", dblNumEmpregado & ", '" & _
                                                                                        dblNumEmpregado & " não definido', '" & Format(dtDataAux, "yyyy-MM-dd") & "'")

                                            If (blnVersaoObras) And Val(strLinha2) >= dblCartaoInicio And Val(strLinha2) <= dblCartaoFim Then
                                                strResultado = oServerXML.InserirPontoObra(intIdRelogio, dblNumEmpregado, Format(dtDataAux, "yyyy-MM-dd HH:mm"), Num_Relogio, dblEntradaSaida, strLinha2)
                                            Else
                                                strResultado = oServerXML.InserirPonto(dblNumEmpregado, Format(dtDataAux, "yyyy-MM-dd HH:mm"), Num_Relogio, dblEntradaSaida)
                                            End If

                                        End If
                                    End If
                                End If

                                ' A successful send first replays the queued Backup.txt, which is
                                ' deleted only if the import reports success. A "Registo
                                ' duplicado" reply is treated as success and leaves blnOk
                                ' unchanged.
                                If InStr(1, strResultado, "Ok") > 0 Then
                                    If Dir$(".\Backup.txt") = "Backup.txt" Then
                                        If ImportarFicheiroTxt(".\Backup.txt", oServerXML) Then
                                            Kill(".\Backup.txt")
                                        End If
                                    End If

                                ElseIf InStr(1, strResultado, "Registo duplicado") > 0 Then

                                ElseIf InStr(1, strResultado, "Erro: 1") > 0 Then
                                    ' An "Erro: 1" reply is logged to ErrosWS.txt instead of
                                    ' Backup.txt, so the punch is not replayed.
                                    blnOk = False

                                    strResultado = "Erro acesso: " & CronosWeb
                                    Call FuncoesWeb.GravaLinha(".\ErrosWS.txt", Num_Relogio & "," & dblNumEmpregado & "," & dtDataAux & " - " & Now() & " " & strResultado)

                                Else
                                    blnOk = False
                                    ' Any other reply, including the empty one left when the
                                    ' service is off, queues the punch for replay.
                                    Call FuncoesWeb.GravaLinha(".\Backup.txt", Num_Relogio & "," & dblNumEmpregado & "," & dtDataAux & ", " & strResultado)
                                End If

                                On Error GoTo Erro_RecolhaPonto_ZK
                            End If

                            ' Only punches that pass the filter move this marker forward.
                            If dtDataAux2 < dtDataAux Then dtDataAux2 = dtDataAux

                        End If

                        ' Runs for every record read, including filtered ones. strLinha is rebuilt
                        ' only when a text-file line is written.
                        Call MostrarEvolucao(strLinha, strResultado)

                    End If
                Loop

                If MsgOk = 2 Then
                    MsgBox("Nº registos lidos: " & dblRegistosLidos & " do relógio nº " & Num_Relogio & " última data hora: " & dtDataAux2)
                End If

                ' The count includes records that were skipped by the date or employee filter.
                RecolhaPonto_ZK = dblRegistosLidos

                ' The device log is cleared only when no web-service send failed. Database and
                ' text-file writes never change blnOk.
                If dblEliminar And blnOk Then
                    dblLimpeza = CZKEM1.ClearGLog(Num_Relogio)
                End If

                If DirectoriaArquivo <> "" Then
                    ' The text file is archived under the latest accepted punch time.
                    RecolhaDados.ArquivarFicheiro2(FicheiroTXT, dtDataAux2, DirectoriaArquivo, ".Txt")
                End If

            Else
                If MsgOk = 2 Then
                    MsgBox("Erro a ler Me.CZKEM1.ReadAllGLogData(), ou não existem registos no relógio nº " & Num_Relogio)
                End If
                RecolhaPonto_ZK = 0
            End If

            ' Disconnect runs only on this path. The early empty-log exit and both error handlers
            ' return without it.
            CZKEM1.Disconnect()

        End If

        Exit Function

' The return value is whatever was assigned before the error: 0, or the record count if the
' failure came after the loop.
Erro_RecolhaPonto_ZK:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (RecolhaPonto_ZK Linha " & iTentativa & "): " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If
        Exit Function

Erro_Ir_CronosWeb:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (RecolhaPonto_ZK Linha " & iTentativa & ") CronosWeb: " & CronosWeb & " " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If
        ' With blnCronosWeb set to False, the rest of the loop skips sending, and each remaining
        ' punch goes to Backup.txt.
        blnCronosWeb = False
        Resume Next

    End Function


End Class
