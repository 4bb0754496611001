' Stand-in for the web service <CRONOSWEB>/cronosservice.asmx (a server not available here).
' Usage: mono CronosWeb.exe <database file> http://127.0.0.1:<port>/
' Serves SOAP 1.1 on that loopback address (any path ending in /cronosservice.asmx) and does each
' method the program calls against the database file, through the OLE DB stand-in (../OleDb.vb).
' Request: <Metodo xmlns="http://tempuri.org/"> with the parameters named as in Executar;
' reply: <MetodoResponse><MetodoResult>text</MetodoResult></MetodoResponse>; a failure is a SOAP
' fault (HTTP 500) whose faultstring the client raises as an error.
Imports System.Data.OleDb
Imports System.Net
Imports System.Xml

Module Servico

    Private Const NS_SERVICO As String = "http://tempuri.org/"
    Private strLigacao As String

    Function Main(ByVal args() As String) As Integer
        Dim endereco As Uri = Nothing
        If args.Length < 2 OrElse Not Uri.TryCreate(args(1), UriKind.Absolute, endereco) OrElse Not endereco.IsLoopback Then
            Console.Error.WriteLine("Uso: mono CronosWeb.exe <base de dados> http://127.0.0.1:<porta>/ (só endereços locais)")
            Return 1
        End If
        strLigacao = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & args(0)
        Dim servidor As New HttpListener
        servidor.Prefixes.Add(If(args(1).EndsWith("/"), args(1), args(1) & "/"))
        servidor.Start()
        Console.WriteLine("CronosWeb em " & args(1) & " (" & args(0) & ")")
        Do
            Atender(servidor.GetContext())
        Loop
    End Function

    Sub Atender(ByVal ctx As HttpListenerContext)
        Dim strMetodo As String = "", strResultado As String = "", xml As String = ""
        Dim p As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Try
            If ctx.Request.HttpMethod <> "POST" OrElse Not ctx.Request.Url.AbsolutePath.EndsWith("/cronosservice.asmx", StringComparison.OrdinalIgnoreCase) Then
                ctx.Response.StatusCode = 404
            Else
                Dim doc As New XmlDocument
                doc.Load(ctx.Request.InputStream)
                Dim noMetodo As XmlNode = doc.SelectSingleNode("/*[local-name()='Envelope']/*[local-name()='Body']/*")
                strMetodo = noMetodo.LocalName
                For Each no As XmlNode In noMetodo.ChildNodes
                    p(no.LocalName) = no.InnerText
                Next
                strResultado = Executar(strMetodo, p)
                xml = "<" & strMetodo & "Response xmlns=""" & NS_SERVICO & """><" & strMetodo & "Result>" & _
                      System.Security.SecurityElement.Escape(strResultado) & "</" & strMetodo & "Result></" & strMetodo & "Response>"
            End If
        Catch ex As Exception
            ctx.Response.StatusCode = 500
            strResultado = "Erro: " & ex.Message
            xml = "<soap:Fault><faultcode>soap:Server</faultcode><faultstring>" & System.Security.SecurityElement.Escape(ex.Message) & "</faultstring></soap:Fault>"
        End Try
        Console.WriteLine(Now.ToString("HH:mm:ss") & " " & strMetodo & "(" & String.Join(", ", p.Values) & ") -> " & strResultado)
        If xml <> "" Then
            xml = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" & xml & "</soap:Body></soap:Envelope>"
            Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes(xml)
            ctx.Response.ContentType = "text/xml; charset=utf-8"
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        End If
        ctx.Response.Close()
    End Sub

    Function Executar(ByVal strMetodo As String, ByVal p As Dictionary(Of String, String)) As String
        Dim lngEmpregado As Long
        Dim dtDataHora As Date

        Select Case LCase(strMetodo)
            Case "lercampostabela" ' cada valor seguido de ";", linha após linha
                Return Valores(Ler("SELECT " & p("strCampos") & " FROM " & p("strTabela") & Onde(p("strFiltro"))))

            Case "gravardadostabela"
                Executa("INSERT INTO " & p("strTabela") & " (" & p("strCampos") & ") VALUES (" & p("strDados") & ")")
                Return "Ok"

            Case "alterarcampostabela" ' strCamposDados: "Campo=valor, ..."; strDados: o filtro
                Executa("UPDATE " & p("strTabela") & " SET " & p("strCamposDados") & Onde(p("strDados")))
                Return "Ok"

            Case "lerstrsql" ' campos unidos por strSeparadorCampos, registos por strFimLinha
                Dim linhas As New List(Of String)
                For Each r As DataRow In Ler(p("strSql")).Rows
                    linhas.Add(String.Join(p("strSeparadorCampos"), r.ItemArray.Select(Function(v) Texto(v))))
                Next
                Return String.Join(p("strFimLinha"), linhas)

            Case "inserirponto"
                lngEmpregado = EmpregadoDoCartao(p("lngNumeroEmpregado"))
                If Not ExisteEmpregado(lngEmpregado) Then Return "Erro: 2 - Empregado não existente: " & lngEmpregado
                dtDataHora = LerData(p("strDataHora"))
                If Escalar("SELECT NumeroEmpregado FROM Ponto WHERE NumeroEmpregado=? AND DataHora=?", lngEmpregado, dtDataHora) IsNot Nothing Then Return "Registo duplicado"
                Executa("INSERT INTO Ponto (NumeroEmpregado, Data, DataHora, DataHoraHorario, Relogio, StatusEntradaSaida, Manual, RegistadoEm) VALUES (?, ?, ?, ?, ?, ?, 0, ?)", _
                        lngEmpregado, dtDataHora.Date, dtDataHora, dtDataHora, CLng(Val(p("intRelogio"))), CLng(Val(p("intTipo"))), Now)
                Return "Ok"

            Case "inserirpontoobra" ' strCartao: a ordem de trabalho (obra); Emissor e Oficina vêm de Obras
                lngEmpregado = EmpregadoDoCartao(p("lngNumeroEmpregado"))
                If Not ExisteEmpregado(lngEmpregado) Then Return "Erro: 2 - Empregado não existente: " & lngEmpregado
                dtDataHora = LerData(p("strDataHora"))
                If Escalar("SELECT NumeroEmpregado FROM PontoObras WHERE NumeroEmpregado=? AND DataHoraInicio=?", lngEmpregado, dtDataHora) IsNot Nothing Then Return "Registo duplicado"
                Dim lngObra As Long = CLng(Val(p("strCartao")))
                Dim obra As DataTable = Ler("SELECT Emissor, Oficina FROM Obras WHERE OrdemTrabalho=?", lngObra)
                Executa("INSERT INTO PontoObras (NumeroEmpregado, Emissor, OrdemTrabalho, Oficina, Data, DataHoraInicio, DataHoraIniOriginal, Manual) VALUES (?, ?, ?, ?, ?, ?, ?, 0)", _
                        lngEmpregado, If(obra.Rows.Count > 0, obra.Rows(0)("Emissor"), 0), lngObra, If(obra.Rows.Count > 0, obra.Rows(0)("Oficina"), "0"), _
                        dtDataHora.Date, dtDataHora, dtDataHora)
                Return "Ok"

            Case "inserirevento" ' um evento em fila (Status nulo) para frmLogExecucao
                Executa("INSERT INTO sisEventos (Contador, TipoEvento, NumeroEmpregado, Data, EmpregadoIni, EmpregadoFim, DataInicio, DataFim) VALUES (?, ?, ?, ?, ?, ?, ?, ?)", _
                        Proximo("sisEventos", "Contador"), CLng(Val(p("intTipoEvento"))), CLng(Val(p("lngNumeroEmpregado"))), LerData(p("strData")), _
                        CLng(Val(p("lngEmpregadoIni"))), CLng(Val(p("lngEmpregadoFim"))), LerData(p("strDataInicio")), LerData(p("strDataFim")))
                Return "Ok"

            Case "inserirpessoallogin" ' devolve o nome do computador
                Dim v As Object = Escalar("SELECT NumeroEmpregado FROM Pessoal WHERE NumeroEmpregado=? OR IdUtilizador=?", _
                                          EmpregadoDoCartao(p("lngNumeroEmpregado")), p("lngNumeroEmpregado"))
                If v Is Nothing Then Return "Erro: 2 - Utilizador não existente: " & p("lngNumeroEmpregado")
                Executa("INSERT INTO PessoalLogin (ID, NumeroEmpregado, ComputadorOrigem, Data) VALUES (?, ?, ?, ?)", _
                        Proximo("PessoalLogin", "ID"), CLng(v), p("strNomeComputador"), Now)
                Return p("strNomeComputador")

            Case "utilizador" ' "IdUtilizador;Nome;" do empregado, "" se não existe
                Return Valores(Ler("SELECT IdUtilizador, Nome FROM Pessoal WHERE NumeroEmpregado=?", CLng(Val(p("lngNumeroEmpregado")))))

            Case "numeroempregado" ' número de empregado do cartão, 0 se não existe
                lngEmpregado = EmpregadoDoCartao(p("lngNumeroCartao"))
                Return CStr(If(ExisteEmpregado(lngEmpregado), lngEmpregado, 0))
        End Select
        Throw New Exception("Método não existente: " & strMetodo)
    End Function

    ' ConversaoNumCartaoNumEmp converte o cartão; sem conversão o cartão é o número.
    Function EmpregadoDoCartao(ByVal strCartao As String) As Long
        Dim lngCartao As Long = CLng(Val(strCartao))
        Dim v As Object = Escalar("SELECT NumeroEmpregado FROM ConversaoNumCartaoNumEmp WHERE NumeroCartaoPonto=? AND NumeroEmpregado>=1", lngCartao)
        Return If(v Is Nothing, lngCartao, CLng(v))
    End Function

    Function ExisteEmpregado(ByVal lngEmpregado As Long) As Boolean
        Return Escalar("SELECT NumeroEmpregado FROM Pessoal WHERE NumeroEmpregado=?", lngEmpregado) IsNot Nothing
    End Function

    Function Proximo(ByVal strTabela As String, ByVal strCampo As String) As Long
        Return CLng(Val(Escalar("SELECT Max(" & strCampo & ") FROM " & strTabela) & "")) + 1
    End Function

    Function Onde(ByVal strFiltro As String) As String
        Return If(Trim(strFiltro) = "", "", " WHERE " & strFiltro)
    End Function

    Function LerData(ByVal strData As String) As Date
        Dim dt As Date
        If Date.TryParse(strData, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt) Then Return dt
        Return CDate(strData)
    End Function

    Function Texto(ByVal v As Object) As String
        If v Is Nothing OrElse IsDBNull(v) Then Return ""
        If TypeOf v Is Date Then Return Format(v, If(CDate(v).TimeOfDay.Ticks = 0, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"))
        Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
    End Function

    Function Valores(ByVal tabela As DataTable) As String
        Dim s As New Text.StringBuilder
        For Each r As DataRow In tabela.Rows
            For Each v As Object In r.ItemArray
                s.Append(Texto(v) & ";")
            Next
        Next
        Return s.ToString
    End Function

    ' --- base de dados, pelo OLE DB: valores acrescentados aqui vão como parâmetros "?" ---
    Function Comando(ByVal cx As OleDbConnection, ByVal strSql As String, ByVal valores() As Object) As OleDbCommand
        Dim cmd As New OleDbCommand
        cmd.Connection = cx
        cmd.CommandText = strSql
        For Each v As Object In valores
            cmd.Parameters.AddWithValue("?", v)
        Next
        Return cmd
    End Function

    Function Ler(ByVal strSql As String, ByVal ParamArray valores() As Object) As DataTable
        Dim tabela As New DataTable
        Using cx As New OleDbConnection(strLigacao)
            Dim da As New OleDbDataAdapter
            da.SelectCommand = Comando(cx, strSql, valores)
            da.Fill(tabela)
        End Using
        Return tabela
    End Function

    Function Executa(ByVal strSql As String, ByVal ParamArray valores() As Object) As Long
        Using cx As New OleDbConnection(strLigacao)
            cx.Open()
            Return Comando(cx, strSql, valores).ExecuteNonQuery()
        End Using
    End Function

    ' Nothing quando não há linha ou o valor é nulo
    Function Escalar(ByVal strSql As String, ByVal ParamArray valores() As Object) As Object
        Using cx As New OleDbConnection(strLigacao)
            cx.Open()
            Dim v As Object = Comando(cx, strSql, valores).ExecuteScalar()
            Return If(IsDBNull(v), Nothing, v)
        End Using
    End Function

End Module
