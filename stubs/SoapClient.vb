' Stand-in for the COM SOAP client MSSOAP.SoapClient30 (a COM component, not available here).
' CreateObject("MSSOAP.SoapClient30") makes this class. mssoapinit keeps the service address
' (without "?wsdl"); each web method posts a SOAP 1.1 request to it and returns the text of the
' result element. The parameter names sent are the ones of each method below (the names
' stubs/CronosWeb reads), in the namespace http://tempuri.org/. An HTTP or connection failure,
' or a SOAP fault, raises an error, as the COM client does.
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Xml

Namespace Global.MSSOAP

    <ComVisible(True), ProgId("MSSOAP.SoapClient30")>
    Public Class SoapClient30

        Private Const NS_SERVICO As String = "http://tempuri.org/"
        Private strEndereco As String = ""
        Private colPropriedades As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub mssoapinit(ByVal par_WSDLFile As String, Optional ByVal par_ServiceName As String = "", _
                              Optional ByVal par_Port As String = "", Optional ByVal par_WSMLFile As String = "")
            Dim i As Integer = par_WSDLFile.IndexOf("?wsdl", StringComparison.OrdinalIgnoreCase)
            strEndereco = If(i >= 0, par_WSDLFile.Substring(0, i), par_WSDLFile)
        End Sub

        ' Kept only: the request goes straight to the address given.
        Public Property ConnectorProperty(ByVal strNome As String) As Object
            Get
                Return If(colPropriedades.ContainsKey(strNome), colPropriedades(strNome), Nothing)
            End Get
            Set(ByVal value As Object)
                colPropriedades(strNome) = value
            End Set
        End Property

        Public Function LerCamposTabela(ByVal strTabela As Object, ByVal strCampos As Object, ByVal strFiltro As Object) As String
            Return Chamar("LerCamposTabela", "strTabela", strTabela, "strCampos", strCampos, "strFiltro", strFiltro)
        End Function

        Public Function GravarDadosTabela(ByVal strTabela As Object, ByVal strCampos As Object, ByVal strDados As Object) As String
            Return Chamar("GravarDadosTabela", "strTabela", strTabela, "strCampos", strCampos, "strDados", strDados)
        End Function

        Public Function AlterarCamposTabela(ByVal strTabela As Object, ByVal strCamposDados As Object, ByVal strDados As Object) As String
            Return Chamar("AlterarCamposTabela", "strTabela", strTabela, "strCamposDados", strCamposDados, "strDados", strDados)
        End Function

        Public Function InserirPonto(ByVal lngNumeroEmpregado As Object, ByVal strDataHora As Object, ByVal intRelogio As Object, ByVal intTipo As Object) As String
            Return Chamar("InserirPonto", "lngNumeroEmpregado", lngNumeroEmpregado, "strDataHora", strDataHora, "intRelogio", intRelogio, "intTipo", intTipo)
        End Function

        Public Function InserirPontoObra(ByVal intIdRelogio As Object, ByVal lngNumeroEmpregado As Object, ByVal strDataHora As Object, _
                                         ByVal intRelogio As Object, ByVal intTipo As Object, ByVal strCartao As Object) As String
            Return Chamar("InserirPontoObra", "intIdRelogio", intIdRelogio, "lngNumeroEmpregado", lngNumeroEmpregado, "strDataHora", strDataHora, _
                          "intRelogio", intRelogio, "intTipo", intTipo, "strCartao", strCartao)
        End Function

        Public Function inserirEvento(ByVal intTipoEvento As Object, ByVal lngNumeroEmpregado As Object, ByVal strData As Object, _
                                      ByVal lngEmpregadoIni As Object, ByVal lngEmpregadoFim As Object, ByVal strDataInicio As Object, ByVal strDataFim As Object) As String
            Return Chamar("inserirEvento", "intTipoEvento", intTipoEvento, "lngNumeroEmpregado", lngNumeroEmpregado, "strData", strData, _
                          "lngEmpregadoIni", lngEmpregadoIni, "lngEmpregadoFim", lngEmpregadoFim, "strDataInicio", strDataInicio, "strDataFim", strDataFim)
        End Function

        Public Function LerstrSql(ByVal strSql As Object, ByVal strSeparadorCampos As Object, ByVal strFimLinha As Object) As String
            Return Chamar("LerstrSql", "strSql", strSql, "strSeparadorCampos", strSeparadorCampos, "strFimLinha", strFimLinha)
        End Function

        Public Function InserirPessoalLogin(ByVal lngNumeroEmpregado As Object, ByVal strNomeComputador As Object) As String
            Return Chamar("InserirPessoalLogin", "lngNumeroEmpregado", lngNumeroEmpregado, "strNomeComputador", strNomeComputador)
        End Function

        Public Function Utilizador(ByVal lngNumeroEmpregado As Object) As String
            Return Chamar("Utilizador", "lngNumeroEmpregado", lngNumeroEmpregado)
        End Function

        Public Function NumeroEmpregado(ByVal lngNumeroCartao As Object) As String
            Return Chamar("NumeroEmpregado", "lngNumeroCartao", lngNumeroCartao)
        End Function

        ' Pares nome, valor -> envelope SOAP 1.1; devolve o texto de <Metodo>Result.
        Private Function Chamar(ByVal strMetodo As String, ByVal ParamArray pares() As Object) As String
            Dim xml As New System.Text.StringBuilder
            Dim i As Integer
            Dim strResposta As String
            Dim doc As New XmlDocument

            xml.Append("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>")
            xml.Append("<" & strMetodo & " xmlns=""" & NS_SERVICO & """>")
            For i = 0 To UBound(pares) Step 2
                xml.Append("<" & pares(i) & ">" & System.Security.SecurityElement.Escape(Texto(pares(i + 1))) & "</" & pares(i) & ">")
            Next
            xml.Append("</" & strMetodo & "></soap:Body></soap:Envelope>")

            Using wc As New WebClient
                wc.Encoding = System.Text.Encoding.UTF8
                wc.Headers(HttpRequestHeader.ContentType) = "text/xml; charset=utf-8"
                wc.Headers("SOAPAction") = """" & NS_SERVICO & strMetodo & """"
                Try
                    strResposta = wc.UploadString(strEndereco, "POST", xml.ToString)
                Catch ex As WebException When ex.Response IsNot Nothing
                    Using sr As New IO.StreamReader(ex.Response.GetResponseStream)
                        strResposta = sr.ReadToEnd
                    End Using
                    If InStr(strResposta, "faultstring") = 0 Then Throw
                End Try
            End Using

            doc.LoadXml(strResposta)
            Dim no As XmlNode = doc.SelectSingleNode("//*[local-name()='faultstring']")
            If no IsNot Nothing Then Err.Raise(vbObjectError + 1, "MSSOAP.SoapClient30", no.InnerText)
            no = doc.SelectSingleNode("//*[local-name()='" & strMetodo & "Result']")
            Return If(no Is Nothing, "", no.InnerText)
        End Function

        Private Function Texto(ByVal valor As Object) As String
            If valor Is Nothing OrElse IsDBNull(valor) Then Return ""
            If TypeOf valor Is Date Then Return Format(valor, "yyyy-MM-dd HH:mm:ss")
            Return Convert.ToString(valor, Globalization.CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
