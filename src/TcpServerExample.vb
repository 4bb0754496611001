''' <summary>
''' Servidor para os relógios Push: os relógios ligam-se por HTTP ao endereço de /IP= (ex.
''' 127.0.0.1:8081) e enviam os registos de ponto (tabela ATTLOG, uma linha por ponto com o número
''' de série do relógio no pedido). Cada ponto é gravado como na operação 25 (Main2).
''' </summary>
Public Class TcpServerExample

    ''' <summary>
    ''' Fica à escuta até o processo terminar, porque Main acaba quando esta função regressa.
    ''' </summary>
    Public Shared Sub InitPush()
        Dim Servidor As New System.Net.HttpListener
        Dim Contexto As System.Net.HttpListenerContext
        Dim strNumeroSerie As String
        Dim strResposta As String
        Dim strLinha As String
        Dim Campos() As String
        Dim intRegistos As Integer

        On Error GoTo TrataErro

        Servidor.Prefixes.Add("http://" & strEndereco & "/")
        Servidor.Start()

        'Cria registo
        If MsgLog = 1 Then LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\LigacaoEquip.Log", Now & " Relógios Push em http://" & strEndereco & "/")

        Do
            Contexto = Servidor.GetContext()
            strNumeroSerie = Contexto.Request.QueryString("SN") & ""
            strResposta = "OK"

            'Registos de ponto enviados pelo relógio
            If Contexto.Request.HttpMethod = "POST" And UCase(Contexto.Request.QueryString("table") & "") = "ATTLOG" Then

                intRegistos = 0
                Dim Leitor As New System.IO.StreamReader(Contexto.Request.InputStream)
                For Each strLinha In Leitor.ReadToEnd().Split(New Char() {vbLf}, StringSplitOptions.RemoveEmptyEntries)

                    'Número, data hora, estado, verificação, código de trabalho
                    Campos = strLinha.Trim(vbCr).Split(vbTab)
                    If UBound(Campos) >= 1 Then

                        ReDim Preserve Campos(4)
                        RegistoPonto = "0," & Campos(0) & "," & Format(CDate(Campos(1)), "dd-MM-yyyy HH:mm:ss") & "," & Val(Campos(2)) & "," & Val(Campos(4)) & "," & Val(Campos(3)) & "," & strNumeroSerie

                        'Grava o ponto como a operação 25
                        IntOperacao = 25
                        Main2(New String() {""}, "")
                        IntOperacao = 1
                        intRegistos = intRegistos + 1

                    End If
                Next
                strResposta = "OK: " & intRegistos

            ElseIf Contexto.Request.HttpMethod = "GET" And InStr(LCase(Contexto.Request.Url.AbsolutePath), "cdata") > 0 Then

                'Configuração pedida pelo relógio ao ligar-se
                strResposta = "GET OPTION FROM: " & strNumeroSerie & vbLf & "Stamp=9999" & vbLf & "OpStamp=0" & vbLf & "ErrorDelay=30" & vbLf & "Delay=10" & vbLf & "TransTimes=00:00;14:05" & vbLf & "TransInterval=1" & vbLf & "TransFlag=1111000000" & vbLf & "Realtime=1" & vbLf & "Encrypt=0"

            End If

            Dim Dados() As Byte = System.Text.Encoding.ASCII.GetBytes(strResposta)
            Contexto.Response.ContentType = "text/plain"
            Contexto.Response.OutputStream.Write(Dados, 0, Dados.Length)
            Contexto.Response.Close()
        Loop

TrataErro:
        'Caso tenha ocorrido um erro cria-se o ficheiro
        Call LordaVex.FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Erros.txt", "WelnoLia, " & Now & " InitPush() " & Err.Description)
        If Servidor.IsListening Then Resume Next

    End Sub

End Class
