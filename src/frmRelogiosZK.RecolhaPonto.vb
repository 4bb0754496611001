' Collects attendance punches from a time clock through the zkemkeeper control and routes each one
' to a local database, a text file and/or a SOAP web service. Configuration is read first, from
' the database or from the web service, and decides which records are accepted. Each record is
' then pulled in a loop, filtered by the last collection date and forwarded. Afterwards the clock
' log is optionally cleared and the text file archived. The number of records read is returned.
' Errors are reported according to MsgOk.
Imports WelnoLia.LordaVex
Imports zkemkeeper

Partial Public Class frmRelogiosZK
    Inherits Form

#Region "Recolha Ponto ZK"

    ''' <summary>
    ''' Returns the count of records with a positive employee number read from clock Num_Relogio. It
    ''' returns 0 when the clock has no data, the model is unknown or no output is configured. An
    ''' error raised before the count is assigned near the end also leaves 0. The
    ''' dtDataUltimaRecolha argument is overwritten whenever a database or the web service supplies
    ''' a stored date.
    ''' </summary>
    Function RecolhaPonto_ZK(ByVal Num_Relogio As Byte, ByVal strModeloRelogio As String, ByVal dtDataUltimaRecolha As Date, ByVal dblEliminar As Boolean, ByVal strEnderecoIP As String) As Long
        ' Errors jump to Erro_Renamed, which reports intLinhaAtual. That variable is a stage
        ' marker updated as the function progresses, not a source position.
        On Error GoTo Erro_Renamed
        Dim vt As String()
        Dim blnPortaCronos, blnFiltraData, blnPortaLig As Boolean
        Dim blnRegistoObras As Boolean
        Dim dtData, dtDataUltimaPessoa As Date
        Dim lonReservado As Long
        Dim blnOk, blnLeitura As Boolean
        Dim intOpcao, intVerificacao As Integer
        Dim intAno, intMes, intDia, intHora, intMinuto, intSegundo As Integer
        Dim intLinhaAtual As Integer
        Dim blnObras, blnCronosWeb As Boolean
        Dim lonCartao As Long
        Dim lonLimiteSuperiorObras, lonLimiteInferiorObras As Long
        Dim lonNumero, lonNumSemanas, lonLinhasRelogio As Long
        Dim objCronosWeb As Object
        Dim lonPosicao, lonLinhas, lonArquivo, lonLimite, lonFerias, lonFalta, lonContador, lonDescontos, lonRes As Long
        Dim strComp, strDataUltimaRecolha, strLerTudo, strDataRecolhaWeb, strInConfig, strSemFiltrar As String
        ' Starts empty so the string-returning SSR read can be told apart from a missing employee
        ' number.
        Dim strNumeroEmpregado As String = ""
        Dim strCartao, strCronosWeb As String
        Dim strDadosPonto As String = ""
        Dim strLinha As String = ""
        Dim strLinhaEcra As String = ""
        Dim strInsert As String = ""
        Dim strSeparador As String
        Dim dblRes As Boolean
        '
        strCronosWeb = ""
        strSemFiltrar = ""
        strInConfig = ""
        strCartao = ""
        objCronosWeb = Nothing
        blnOk = True
        ' Default result, kept by every early exit and by errors raised before the final count is
        ' assigned.
        RecolhaPonto_ZK = 0
        lonPosicao = 1
        lonLinhas = 1
        lonArquivo = 1
        lonLimite = 0
        lonFerias = 0
        lonFalta = 0
        lonContador = 1
        lonDescontos = 0
        strLerTudo = ""
        intLinhaAtual = 1

        ' A failed ReadSuperLogData ends the run with 0 and a "no records" message.
        If Me.CZKEM1.ReadSuperLogData(Num_Relogio) Then
            intLinhaAtual = 2
            ' blnPortaCronos is set when either database is configured. blnPortaLig also counts a
            ' text file or the web service. With no output at all, nothing is read and the clock
            ' is not disconnected here.
            blnPortaCronos = (BaseAccessCronos <> "" Or BaseSqlCronos <> "")
            blnPortaLig = (blnPortaCronos Or FicheiroTXT <> "" Or CronosWeb <> "")
            If blnPortaLig Then
                If blnPortaCronos Then
                    intLinhaAtual = 3
                    ' Settings come from the general configuration row Codigo=1, and any nonzero
                    ' value turns a flag on. Despite its name, blnFiltraData set to True means
                    ' dates are not filtered.
                    blnObras = (Val(LerCampoTabela("sisConfiguracaoGeral", "LerNumerosNaoIdentificados", "Codigo=1", 0)) <> 0)
                    blnFiltraData = (Val(LerCampoTabela("sisConfiguracaoGeral", "LerSemFiltrarData", "Codigo=1", 0)) <> 0)
                    strDataUltimaRecolha = LerCampoTabela("sisConfiguracaoGeral", "DataUltimaRecolha", "Codigo=1", "")
                    If strDataUltimaRecolha <> "" Then
                        ' With no stored date, Now is used, so only records stamped later than
                        ' this moment pass the date filter.
                        dtDataUltimaRecolha = CDate(strDataUltimaRecolha)
                    Else
                        dtDataUltimaRecolha = Now
                    End If
                    If intIdRelogio <> 0 Then
                        ' Stores the clock's serial number against the configuration row for this
                        ' clock type.
                        strNumeroSerie = ""
                        Me.CZKEM1.GetSerialNumber(Num_Relogio, strNumeroSerie)
                        AlteraCampoTabela("sisConfiguracaoRelogios", "NumeroSerie", "'" & strNumeroSerie & "'", "TipoRelogio=" & intIdRelogio)
                    End If
                Else
                    ' Without a database, every record is accepted regardless of date.
                    blnObras = True
                    blnFiltraData = True
                End If

                intLinhaAtual = 4
                ' Model "ZK" uses the data already loaded by ReadSuperLogData. The four listed
                ' models reload with ReadAllGLogData. Any other model string leaves blnLeitura
                ' False and returns 0.
                If strModeloRelogio = "ZK" Then
                    blnLeitura = True
                Else
                    If strModeloRelogio = "ZK_P" Or strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face" Or strModeloRelogio = "ZK_EFace10" Then
                        blnLeitura = Me.CZKEM1.ReadAllGLogData(Num_Relogio)
                    End If
                End If
                If blnLeitura Then
                    intLinhaAtual = 5
                    If CronosWeb <> "" Then

                        ' Web service failures go to Erro_Cronos, which clears blnCronosWeb and
                        ' resumes. Later web calls are then skipped while the database and file
                        ' paths continue.
                        On Error GoTo Erro_Cronos
                        blnCronosWeb = True
                        strCronosWeb = CronosWeb & "/cronosservice.asmx?wsdl"
                        objCronosWeb = CreateObject("MSSOAP.SoapClient30")
                        intLinhaAtual = 3
                        intLinhaAtual = 4
                        objCronosWeb.mssoapinit(strCronosWeb)
                        intLinhaAtual = 5
                        If blnCronosWeb Then
                            intLinhaAtual = 6
                            objCronosWeb.ConnectorProperty("EnableAutoProxy") = True
                            intLinhaAtual = 7
                            ' The service returns values joined by ";", so separators are removed
                            ' before the text is converted to a Date.
                            strDataRecolhaWeb = objCronosWeb.LerCamposTabela("sisConfiguracaoGeral", "DataUltimaRecolha", "Codigo=1")
                            If strDataRecolhaWeb <> "" Then
                                dtDataUltimaRecolha = StrTran(strDataRecolhaWeb, ";", "", 0, 0)
                            End If
                            strSemFiltrar = objCronosWeb.LerCamposTabela("sisConfiguracaoGeral", "LerSemFiltrarData", "Codigo=1")
                            strSemFiltrar = strSemFiltrar.Replace(";", "")
                            ' Reading without a date filter is enabled when the value is numeric
                            ' nonzero or starts with "True".
                            blnFiltraData = (Val(strSemFiltrar) <> 0 Or Mid(strSemFiltrar, 1, 4) = "True")
                            strInConfig = objCronosWeb.LerCamposTabela("sisConfiguracaoGeral", "LerNumerosNaoIdentificados", "Codigo=1")
                            strInConfig = strInConfig.Replace(";", "")
                            GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", Now & " Início Recolha Relógio nº " & Num_Relogio & ", Ler registos a partir de " & Format(dtDataUltimaRecolha, "dd-MM-yyyy"))
                        End If
                        '
                        On Error GoTo Erro_Renamed
                        ' CDate(Nothing) is the default Date, so this block only runs when no
                        ' last-collection date has been obtained. In that case the per-clock date
                        ' is fetched by IP address, with single quotes doubled for the filter
                        ' text.
                        If blnCronosWeb And dtDataUltimaRecolha = CDate(Nothing) Then
                            strDataRecolhaWeb = objCronosWeb.LerCamposTabela("sisConfiguracaoRelogios", "DataUltimaRecolha", "EnderecoIP='" & Replace(strEnderecoIP, "'", "''") & "'")
                            If MsgOk = 2 Then MsgBox("Data Ultima Recolha: " & strDataRecolhaWeb)
                            intLinhaAtual = 7
                            If strDataRecolhaWeb <> "" Then
                                dtDataUltimaRecolha = CDate(strDataRecolhaWeb.Replace(";", ""))
                            End If
                            intLinhaAtual = 8
                            intLinhaAtual = 9
                            If strSemFiltrar <> "" Then
                                ' IIf yields -1 or 0, which converts to True when the setting
                                ' starts with "True" or "-1".
                                blnFiltraData = IIf(Mid(strSemFiltrar.Replace(";", ""), 1, 4) = "True" Or Mid(strSemFiltrar.Replace(";", ""), 1, 2) = "-1", -1, 0)
                            End If
                        End If
                        If intIdRelogio <> 0 And blnCronosWeb Then
                            ' The reply is "application;first card;last card". Site registration
                            ' is enabled when the application name contains "Obras", and the two
                            ' numbers bound the card range.
                            strComp = objCronosWeb.LerCamposTabela("SisConfiguracaoGeral", "Aplicacao,NumeroCartaoObrasInicio,NumeroCartaoObrasFim", "Codigo=1")
                            If strComp <> "" Then
                                vt = Split(strComp, ";")
                                blnRegistoObras = (InStr(vt(0), "Obras") <> 0)
                                lonLimiteInferiorObras = Val(vt(1))
                                lonLimiteSuperiorObras = Val(vt(2))
                            End If
                        End If
                    End If
                    If MsgOk = 2 Then MsgBox("Início recolha ponto do relógio nº " & Num_Relogio & " Data da última recolha: " & dtDataUltimaRecolha & " Ler s/ filtrar data = " & blnFiltraData)
                    ' Primes the loop. sair can also become True when Cancel is chosen in a debug
                    ' message box, which stops reading.
                    dblRes = True
                    '
                    dtDataUltimaPessoa = dtDataUltimaRecolha
                    '
                    Do While dblRes And sair = False
                        ' Each call returns the next buffered record, and the loop ends when the
                        ' call returns False.
                        If strModeloRelogio = "ZK" Then
                            dblRes = Me.CZKEM1.GetGeneralLogDataStr(Num_Relogio, lonNumero, intVerificacao, intOpcao, strLerTudo)
                        Else
                            If strModeloRelogio = "ZK_P" Then
                                dblRes = Me.CZKEM1.GetGeneralExtLogData(Num_Relogio, lonNumero, intVerificacao, intOpcao, intAno, intMes, intDia, intHora, intMinuto, intSegundo, lonNumSemanas, lonReservado)
                            Else
                                If strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face" Or strModeloRelogio = "ZK_EFace10" Then
                                    ' This call returns the employee number as text. An empty
                                    ' value becomes 0, so the record is skipped by the check
                                    ' below.
                                    dblRes = Me.CZKEM1.SSR_GetGeneralLogData(Num_Relogio, strNumeroEmpregado, intVerificacao, intOpcao, intAno, intMes, intDia, intHora, intMinuto, intSegundo, lonNumSemanas)
                                    If strNumeroEmpregado <> "" Then
                                        lonNumero = CLng(strNumeroEmpregado)
                                    Else
                                        lonNumero = 0
                                    End If
                                End If
                            End If
                        End If
                        ' Records with employee number 0 are neither counted nor shown.
                        If dblRes And lonNumero > 0 Then
                            lonLinhasRelogio = lonLinhasRelogio + 1
                            If strModeloRelogio = "ZK" Then
                                dtData = strLerTudo
                            Else
                                ' The parts are joined as "year-month-day h:m:s" without zero
                                ' padding, which CDate accepts. strLerTudo is refreshed so it
                                ' always holds the current record's time.
                                dtData = CDate(intAno & "-" & intMes & "-" & intDia & " " & intHora & ":" & intMinuto & ":" & intSegundo)
                                strLerTudo = CStr(dtData)
                            End If
                            If FicheiroTXT <> "" And lonNumero > 0 Then
                                ' strLinha is the comma-separated file line. The screen line
                                ' right-aligns the employee number in 9 characters: Str(123) is "
                                ' 123" (length 4), giving 6 spaces plus "123". When FicheiroTXT is
                                ' empty, strLinha keeps its previous value.
                                strLinha = Num_Relogio & "," & lonNumero & "," & dtData & "," & intOpcao & "," & lonNumSemanas & ", " & intVerificacao
                                strSeparador = "  "
                                strLinhaEcra = Num_Relogio & strSeparador & StrDup(10 - Len(Str(lonNumero)), " ") & LTrim(Str(lonNumero)) & strSeparador & Format(dtData, "dd-MM-yyyy HH:mm:ss") & strSeparador & intOpcao & strSeparador & lonNumSemanas & strSeparador & intVerificacao
                                strCartao = lonNumSemanas
                            End If
                            ' The extra field from the clock is treated as the card number for the
                            ' site-range test.
                            strCartao = lonNumSemanas
                            ' A record is accepted when it is at or after the last collection
                            ' date, or when date filtering is off.
                            If (dtData >= dtDataUltimaRecolha Or blnFiltraData) And lonNumero > 0 Then
                                GravaLinha(FicheiroTXT, strLinha)
                                ' A five-character HoraFormato drops seconds by formatting the
                                ' time to minutes and converting it back.
                                If Len(HoraFormato) = 5 Then dtData = Format(dtData, "yyyy-MM-dd HH:mm")
                                lonCartao = intOpcao
                                If blnPortaCronos Then
                                    InserirRegistoPonto(Str(lonNumero), dtData, Num_Relogio, lonCartao, 0, True, True)
                                End If

                                If CronosWeb <> "" Then
                                    On Error GoTo Erro_Cronos
                                    strInsert = ""
                                    strDadosPonto = lonNumero & ";" & dtData & ";" & NomeComputador()
                                    If blnCronosWeb Then
                                        If MsgOk = 2 Then sair = (MsgBox("Enviar ponto para: " & strCronosWeb, vbOKCancel) = vbCancel)
                                        ' Cards inside the inclusive range go to InserirPontoObra
                                        ' with the clock id and card. For example, with limits
                                        ' 1000 to 1999, card 1500 goes there and card 2000 uses
                                        ' InserirPonto.
                                        If blnRegistoObras And Val(strCartao) >= lonLimiteInferiorObras And Val(strCartao) <= lonLimiteSuperiorObras Then
                                            strInsert = objCronosWeb.InserirPontoObra(intIdRelogio, lonNumero, Format(dtData, "yyyy-MM-dd HH:mm"), Num_Relogio, intOpcao, strCartao)
                                        Else
                                            strInsert = objCronosWeb.InserirPonto(lonNumero, Format(dtData, "yyyy-MM-dd HH:mm"), Num_Relogio, intOpcao)
                                        End If

                                        If MsgOk = 2 Then sair = (MsgBox("Resultado " & strInsert, vbOKCancel) = vbCancel)
                                        ' An "Erro: 2" reply, with unidentified numbers allowed,
                                        ' creates a placeholder employee named "<number> não
                                        ' definido". Its admission date is the punch date, and the
                                        ' insert is then retried once.
                                        If Mid(strInsert, 1, 7) = "Erro: 2" Then
                                            If Mid(strInConfig, 1, 4) = "True" Or Mid(strInConfig, 1, 2) = "-1" Then
                                                strInsert = objCronosWeb.GravarDadosTabela("Pessoal", "NumeroEmpregado, Nome, Admissao", lonNumero & ", '" & lonNumero & " não definido', '" & Format(dtData, "yyyy-MM-dd") & "'")
                                                If blnRegistoObras And Val(strCartao) >= lonLimiteInferiorObras And Val(strCartao) <= lonLimiteSuperiorObras Then
                                                    strInsert = objCronosWeb.InserirPontoObra(intIdRelogio, lonNumero, Format(dtData, "yyyy-MM-dd HH:mm"), Num_Relogio, intOpcao, strCartao)
                                                Else
                                                    strInsert = objCronosWeb.InserirPonto(lonNumero, Format(dtData, "yyyy-MM-dd HH:mm"), Num_Relogio, intOpcao)
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' After a successful insert, a pending Backup.txt in the
                                    ' current directory is imported through the same service. The
                                    ' file is deleted only if the import reports success.
                                    If InStr(1, strInsert, "Ok") > 0 Then
                                        If Dir(".\Backup.txt") = "Backup.txt" Then
                                            If ImportarFicheiroTxt(".\Backup.txt", objCronosWeb) Then
                                                Kill(".\Backup.txt")
                                            End If
                                        End If
                                    Else
                                        ' A duplicate counts as success. Any other failure clears
                                        ' blnOk and is appended to ErrosWS.txt, and an "Erro: 1"
                                        ' reply is replaced by an access message first.
                                        If InStr(1, strInsert, "Registo duplicado") > 0 Then
                                        ElseIf InStr(1, strInsert, "Erro: 1") > 0 Then
                                            blnOk = False
                                            strInsert = "Erro acesso: " & CronosWeb
                                            GravaLinha(".\ErrosWS.txt", Num_Relogio & "," & lonNumero & "," & dtData & " - " & Now & " " & strInsert)
                                        Else
                                            blnOk = False
                                            GravaLinha(".\ErrosWS.txt", Num_Relogio & "," & lonNumero & "," & dtData & " - " & Now & " " & strInsert)
                                        End If
                                    End If
                                    On Error GoTo Erro_Renamed
                                End If

                                ' Tracks the latest accepted punch time, which becomes the archive
                                ' date.
                                If dtDataUltimaPessoa < dtData Then
                                    dtDataUltimaPessoa = dtData
                                End If
                            Else
                                ' Rejected records are still written to the file when the log will
                                ' be cleared, so they survive the clearing.
                                If dblEliminar Then
                                    GravaLinha(FicheiroTXT, strLinha)
                                End If
                            End If
                            ' Shows every counted record. strInsert may still hold the reply of an
                            ' earlier record.
                            MostrarEvolucao(strLinhaEcra, strInsert)
                        End If
                    Loop
                    If MsgOk = 2 Then MsgBox("Nº registos lidos: " & lonLinhasRelogio & " do relógio nº " & Num_Relogio & " última data hora: " & dtDataUltimaPessoa)

                    RecolhaPonto_ZK = lonLinhasRelogio
                    ' The clock log is cleared only when every web insert succeeded, or when MsgOk
                    ' is 1.
                    If dblEliminar And (blnOk = True Or MsgOk = 1) Then
                        lonRes = Me.CZKEM1.ClearGLog(Num_Relogio)
                    End If
                    If DirectoriaArquivo <> "" And (blnOk = True Or MsgOk = 1) Then
                        ' Archiving follows the same condition and is named after the latest
                        ' accepted punch.
                        Call ArquivarFicheiro2(FicheiroTXT, dtDataUltimaPessoa, DirectoriaArquivo, ".Txt")
                    End If
                Else
                    If MsgOk = 2 Then MsgBox("Erro a ler Me.CZKEM1.ReadAllGLogData(), ou não existem registos no relógio nº " & Num_Relogio)
                    RecolhaPonto_ZK = 0
                End If
                ' Reached only when at least one output is configured.
                Me.CZKEM1.Disconnect()
            End If
        Else
            If MsgOk = 2 Then MsgBox("Não existem registos no relógio nº " & Num_Relogio)
            RecolhaPonto_ZK = 0
        End If
        Exit Function

Erro_Renamed:
        ' MsgOk 2 shows a dialog, 1 writes to the log file, and any other value stays silent. The
        ' function then exits with its current result.
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (RecolhaPonto_ZK Linha " & intLinhaAtual & "): " & Err.Description, vbCritical, "Erro")
        Else
            If MsgOk = 1 Then GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "Erro imprevisto em (RecolhaPonto_ZK Linha " & intLinhaAtual & "): " & Err.Description)
        End If
        Exit Function

Erro_Cronos:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (RecolhaPonto_ZK Linha " & intLinhaAtual & ") CronosWeb: " & CronosWeb & " " & Err.Description, vbCritical, "Erro")
        Else
            If MsgOk = 1 Then GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "Erro imprevisto em (RecolhaPonto_ZK Linha " & intLinhaAtual & "): " & Err.Description)
        End If
        ' Disables further web calls, and Resume Next continues with the statement after the one
        ' that failed.
        blnCronosWeb = False
        Resume Next
    End Function

#End Region

End Class
