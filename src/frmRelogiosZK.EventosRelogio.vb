Imports System.IO.Ports
Imports System.Data.OleDb
Imports WelnoLia.LordaVex.FuncoesWeb

Partial Public Class frmRelogiosZK
    Inherits System.Windows.Forms.Form

    Private Sub CZKEM1_OnAttTransactionEx(ByVal EnrollNumber As String, ByVal IsInValid As Long, ByVal AttState As Long, ByVal VerifyMethod As Long, ByVal Year As Long, ByVal Month As Long, ByVal Day As Long, ByVal Hour As Long, ByVal Minute As Long, ByVal Second As Long, ByVal WorkCode As Long) Handles CZKEM1.OnAttTransactionEx
        On Error GoTo ErrorHandler
        Dim blnPontoObra As Boolean, blnWSCronos As Boolean
        Dim IntFim As Long, IntIni As Long
        Dim dt As New DataTable
        Dim dtDataHora As Date
        Dim DTFiltro As New DataTable
        Dim intAux As Integer
        Dim lngAttState As Long, lngIsInValid As Long, lngEnrollNumber As Long, codEmpregado As Long, lngWorkCode As Long, lngVerifyMethod As Long
        Dim intLinhas As Integer
        Dim objWSCronos As Object
        Dim strNEmpregado As String, pegaDataUltimaRecolha As String, strNome As String
        Dim strNumPessoal As String = ""
        strNome = ""
        objWSCronos = Nothing
        Dim cDadosPonto As String
        Dim ObvolorMSG As String = ""
        intLinhas = 40
        lngEnrollNumber = CLng(EnrollNumber)
        lngIsInValid = IsInValid
        lngAttState = AttState
        lngVerifyMethod = VerifyMethod
        lngWorkCode = WorkCode
        Dim strMSG As String, strMSGCronos As String, WSSend As String, strEnvio As String

        dtDataHora = CDate(Year & "-" & rshift(Month, "0", 2) & "-" & rshift(Day, "0", 2) & " " & rshift(Hour, "0", 2) & ":" & rshift(Minute, "0", 2) & ":00")

        'Código a inserir ao integrar web service CronosWeb EnviarDadosPontoOUT 
        If (CronosWeb <> "") Then
            On Error GoTo ErrorHandlerObjWs
            objWSCronos = CreateObject("MSSOAP.SoapClient30") 'Ativar uma instância do objecto "SOAP Toolkit 3.0"
            objWSCronos.mssoapinit((CronosWeb & "/cronosservice.asmx?wsdl")) 'Inicializar a instância do objecto
            objWSCronos.ConnectorProperty("EnableAutoProxy") = True

            codEmpregado = objWSCronos.NumeroEmpregado(lngEnrollNumber)
            If (codEmpregado > 0) Then
                strNEmpregado = objWSCronos.LerCamposTabela("Pessoal", "NumeroExterno,Nome,IdUtilizador,PassWord", "NumeroEmpregado=" & codEmpregado)
                Dim myArr1() As String = Split(strNEmpregado, ";")
                strNumPessoal = myArr1(0)
                strNome = myArr1(1)
                strIdentificador = myArr1(2)
                strPalavraPasse = myArr1(3)
                If strPalavraPasse <> "" Then
                    strPalavraPasse = Encriptar(strPalavraPasse)
                End If
                pegaDataUltimaRecolha = objWSCronos.LerCamposTabela("sisConfiguracaoGeral", "DataUltimaRecolha", "Codigo=1")
                If Replace(pegaDataUltimaRecolha, ";", "") <> "" Then
                    dtDataUltimaRecolha = CDate(StrTran(pegaDataUltimaRecolha, ";", "", 0, 0))
                End If
                Dim strObra As String = objWSCronos.LerCamposTabela("SisConfiguracaoGeral", "Aplicacao,NumeroCartaoObrasInicio,NumeroCartaoObrasFim", "Codigo=1")
                If intIdRelogio <> 0 And strObra <> "" Then
                    myArr1 = Split(strObra, ";")
                    blnPontoObra = (InStr(myArr1(0), "Obras") <> 0)
                    IntIni = Val(myArr1(1))
                    IntFim = Val(myArr1(2))
                End If
                blnWSCronos = True
            End If
            On Error GoTo ErrorHandler
        End If
ContinuarDados:
        On Error GoTo ErrorHandler

        strNome = Mid((strNome & Space(40)), 1, 40)


        If blnWSCronos = True Then
            strMSG = Space(4) & rshift(Trim(strNumPessoal), " ", 8) & Space(8) & strNome & Space(8)
            strMSGCronos = Space(4) & rshift(Day, "0", 2) & "-" & rshift(Month, "0", 2) & "-" & Year & "      " & rshift(Hour, "0", 2) & ":" & rshift(Minute, "0", 2) & ":" & rshift(Second, "0", 2) & Space(8) & lngIsInValid & Space(8) & IIf(lngAttState = 0, "checkIn", "checkOut") & Space(8) & lngVerifyMethod & Space(8) & lngWorkCode
        Else
            strMSG = rshift(Trim(Str(lngEnrollNumber)), " ", 8) & Space(8) & strNome
            strMSGCronos = Space(4) & rshift(Day, "0", 2) & "-" & rshift(Month, "0", 2) & "-" & Year & "      " & rshift(Hour, "0", 2) & ":" & rshift(Minute, "0", 2) & ":" & rshift(Second, "0", 2)
        End If
        cDadosPonto = numRelogio & "," & lngEnrollNumber & "," & rshift(Day, "0", 2) & "-" & rshift(Month, "0", 2) & "-" & Year & " " & rshift(Hour, "0", 2) & ":" & rshift(Minute, "0", 2) & ":" & rshift(Second, "0", 2) & "," & lngIsInValid & "," & IIf(lngAttState = 0, "checkIn", "checkOut") & "," & lngVerifyMethod & "," & lngWorkCode

        If BaseAccessCronos <> "" Then
            Select Case IntOperacao
                Case 14 'Registos de Ponto
                    InserirRegistoPonto(Str(lngEnrollNumber), dtDataHora, numRelogio, lngAttState, 0, True, True)
                Case 15 'Gestão de Refeições
                    intAux = lngWorkCode
                    Refeicoes.GravaTabelaRefeicoesUtente(Str(lngEnrollNumber), dtDataHora, numRelogio, intAux, strMSG, strMSGCronos, "")
            End Select
        End If

        'Código a inserir ao integrar web service CronosWeb EnviarDadosPontoOUT
        If blnWSCronos = True Then
            On Error GoTo ErrorHandlerObjWs
            If CronosWebLogin <> "" Then
                Dim NomeComputador As String
                NomeComputador = LordaVex.FuncoesWeb.NomeComputador()
                objWSCronos.InserirPessoalLogin(lngEnrollNumber, NomeComputador)
                If CodigoLogin = 0 Or CodigoLogin = lngWorkCode Then
                    strEnvio = CronosWeb.Replace("_S", "") & IIf(CronosWeb.Replace("_S", "").EndsWith("/"), "", "/") & "loginpage.aspx?Identificador=" & Uri.EscapeDataString(strIdentificador) & IIf(strPalavraPasse = "", "", ";") & Uri.EscapeDataString(strPalavraPasse) & "&Localizacao=" & Uri.EscapeDataString(CStr(NomeComputador))
                    System.Diagnostics.Process.Start(strEnvio)
                Else
                    WSSend = objWSCronos.InserirPonto(lngEnrollNumber, Format(dtDataHora, "yyyy-MM-dd HH:mm"), numRelogio, lngIsInValid)
                End If

            Else
                If (blnPontoObra And lngWorkCode >= IntIni And lngWorkCode <= IntFim) Then
                    WSSend = objWSCronos.InserirPontoObra(intIdRelogio, lngEnrollNumber, Format(dtDataHora, "yyyy-MM-dd HH:mm"), numRelogio, lngIsInValid, lngWorkCode)

                Else
                    WSSend = objWSCronos.InserirPonto(lngEnrollNumber, Format(dtDataHora, "yyyy-MM-dd HH:mm"), numRelogio, lngIsInValid)

                End If
                If Obvolor <> "" Then
                    ObvolorMSG = Enviar_obvolor(strDeviceMac, strNumPessoal, RTrim(strNome), IIf(lngAttState = 0, "checkIn", "checkOut"), dtDataHora)
                End If
            End If


            On Error GoTo ErrorHandler
        End If
ContinuarRegisto:
        On Error GoTo ErrorHandler

        If FicheiroTXT <> "" Then
            GravaLinha(FicheiroTXT, cDadosPonto & " " & ObvolorMSG)
        End If

        strMSG = strMSG & Chr(13) + Chr(10)
        Me.Dados0.Text = strMSG & Mid(Me.Dados0.Text, 1, Len(strMSG) * intLinhas)

        strMSGCronos = strMSGCronos & Chr(13) + Chr(10)
        Me.Dados1.Text = strMSGCronos & Mid(Me.Dados1.Text, 1, Len(strMSGCronos) * intLinhas)
        Exit Sub
ErrorHandler:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (CZKEM1_OnAttTransactionEx): " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If
        Exit Sub
ErrorHandlerObjWs:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (CZKEM1_OnAttTransactionEx) CronosWeb: " & CronosWeb & " " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If
        If blnWSCronos Then
            Resume ContinuarRegisto
        Else
            Resume ContinuarDados
        End If
    End Sub

    Private Sub CZKEM1_OnFingerFeature(ByVal iScore As Integer)
        If (iScore < 0) Then
            Exit Sub
        End If
    End Sub

    Private Sub CZKEM1_OnEnrollFinger(ByVal iEnrollNumber As Integer, ByVal iFingerIndex As Integer, ByVal iActionResult As Integer, ByVal iTemplateLength As Integer)
        If (iActionResult = 0) Then
            Exit Sub
        End If
    End Sub

    Private Sub CZKEM1_OnKeyPress(ByVal iKey As Integer)
    End Sub

    Private Sub CZKEM1_OnDeleteTemplate(ByVal iEnrollNumber As Integer, ByVal iFingerIndex As Integer)
    End Sub

    Private Sub CZKEM1_OnNewUser(ByVal iEnrollNumber As Integer)
    End Sub

    Private Sub CZKEM1_OnHIDNum(ByVal iCardNumber As Integer)
    End Sub

    Private Sub CZKEM1_OnAlarm(ByVal iAlarmType As Integer, ByVal iEnrollNumber As Integer, ByVal iVerified As Integer)
    End Sub

    Private Sub CZKEM1_OnDoor(ByVal iEventType As Integer)
    End Sub

    Private Sub CZKEM1_OnEmptyCard(ByVal iActionResult As Integer)
        If (iActionResult = 0) Then
            Exit Sub
        End If
    End Sub

    Private Sub CZKEM1_OnWriteCard(ByVal iEnrollNumber As Integer, ByVal iActionResult As Integer, ByVal iLength As Integer)
        If (iActionResult = 0) Then
            Exit Sub
        End If
    End Sub

    Private Sub Form_Unload(Cancel As Integer)
        On Error GoTo ErrorHandler
        If sair = False Then
            Cancel = True
        Else
            Cancel = False
        End If
        Exit Sub
ErrorHandler:
        Resume Next
    End Sub

    Private Sub Timer_Timer()
        Dim tempo As Long

        On Error GoTo ErrorHandler
        Dim dt As New DataTable
        Dim NumErros As Integer
        Dim StrErros As String
        Dim StrAux As String = ""


        StrErros = ""

        If Now < dtTime2 Then
            dtTime2 = Now
        End If


        tempo = DateDiff(DateInterval.Second, dtTime2, Now)
        NumErros = 1

        If tempo < Second(dtPeriodicidadeEventos) Then
            Exit Sub
        End If
        dtTime2 = Now
        Exit Sub

ErrorHandler:
        GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", "WelnoLia, LogExecucao(" & NumErros & ") " & StrErros & Now & " " & Err.Description)
        sair = True
    End Sub

    Function Enviar_obvolor(strIdRelogio As String, strNumeroMecanografico As String, strNome As String, strEntradaSaida As String, dtDataHora As Date) As String
        On Error GoTo ErrorHandler
        Dim objWinHttp As Object
        Dim strRetorno As String

        objWinHttp = CreateObject("WinHttp.WinHttpRequest.5.1")   'A linha que cria o objecto
        objWinHttp.Open("POST", "https://clockapi.example/api", False)   'Definir método de envio e endereço e se envia de forma assíncrona
        objWinHttp.setRequestHeader("Content-Type", "application/json")
        objWinHttp.setRequestHeader("Authorization", "RelogioVirtual")
        objWinHttp.Send("{""ClockID"": " & JsonTexto(strIdRelogio) & ", ""ResourceID"": " & JsonTexto(strNumeroMecanografico) & ", ""ResourceName"": " & JsonTexto(strNome) & ", ""Action"": " & JsonTexto(strEntradaSaida) & ", ""DateTimeLocal"": " & JsonTexto(Format(dtDataHora, "yyyy-MM-dd HH:mm:ss")) & ", ""DateTimeUTC"": " & JsonTexto(Format(dtDataHora.ToUniversalTime(), "yyyy-MM-dd HH:mm:ss")) & "}")   'Enviar pedido ao servidor
        If (objWinHttp.Status = 200) Then

            strRetorno = "ClockID: " & strIdRelogio & ", ResourceID: " & strNumeroMecanografico & ", ResourceName: " & strNome & ", Action: " & strEntradaSaida & ", DateTimeLocal: " & Format(dtDataHora, "yyyy-MM-dd HH:mm:ss") & ", DateTimeUTC: " & Format(dtDataHora, "yyyy-MM-dd HH:mm:ss")
        Else
            strRetorno = "Erro em Enviar_obvolor()"
        End If

        Return strRetorno


ErrorHandler:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em Enviar_obvolor: " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If
        Exit Function
    End Function

    Private Function JsonTexto(ByVal s As String) As String
        Return """" & If(s, "").Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbTab, "\t") & """"
    End Function

    Private Sub frmRelogiosZK_MinimumSizeChanged(sender As Object, e As EventArgs) Handles Me.MinimumSizeChanged
        Dim Sql As String = ""
        Sql = ""

    End Sub
End Class
