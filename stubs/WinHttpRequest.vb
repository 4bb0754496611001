' Stand-in for the COM object "WinHttp.WinHttpRequest.5.1", which does not exist here. Only the
' members the program calls (Open, setRequestHeader, Send, Status); the request is a real HTTP
' request made with System.Net.
<Runtime.InteropServices.ProgId("WinHttp.WinHttpRequest.5.1")>
Public Class WinHttpRequest

    Private Pedido As Net.HttpWebRequest
    Public Status As Integer

    Public Sub Open(ByVal strMetodo As String, ByVal strEndereco As String, Optional ByVal blnAssincrono As Boolean = False)
        Pedido = CType(Net.WebRequest.Create(strEndereco), Net.HttpWebRequest)
        Pedido.Method = strMetodo
    End Sub

    Public Sub setRequestHeader(ByVal strNome As String, ByVal strValor As String)
        If strNome.Equals("Content-Type", StringComparison.OrdinalIgnoreCase) Then
            Pedido.ContentType = strValor
        Else
            Pedido.Headers(strNome) = strValor
        End If
    End Sub

    Public Sub Send(Optional ByVal strCorpo As String = "")
        Dim Dados() As Byte = Text.Encoding.UTF8.GetBytes(strCorpo)
        If Pedido.Method <> "GET" Then
            Using Fluxo As IO.Stream = Pedido.GetRequestStream()
                Fluxo.Write(Dados, 0, Dados.Length)
            End Using
        End If
        Try
            Using Resposta As Net.HttpWebResponse = CType(Pedido.GetResponse(), Net.HttpWebResponse)
                Status = Resposta.StatusCode
            End Using
        Catch ex As Net.WebException When ex.Response IsNot Nothing
            Status = CType(ex.Response, Net.HttpWebResponse).StatusCode
        End Try
    End Sub

End Class
