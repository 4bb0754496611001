''' <summary>
''' Ajudas dos testes: pasta de dados temporária e execução do programa como o README indica.
''' </summary>
Public Module Ajuda

    Public ReadOnly Property Programa As String
        Get
            Return GetType(WelnoLia.TcpServerExample).Assembly.Location
        End Get
    End Property

    Public Function NovaPasta() As String
        Dim strPasta As String = Path.Combine(Path.GetTempPath(), "welnolia-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strPasta)
        Return strPasta
    End Function

    ''' <summary>Corre WelnoLia.exe na pasta dada com os argumentos dados e espera pelo fim.</summary>
    Public Function Executar(ByVal strPasta As String, ByVal strArgumentos As String, Optional ByVal intSegundos As Integer = 120) As Integer
        Dim Info As New ProcessStartInfo("mono", """" & Programa & """ " & strArgumentos)
        Info.WorkingDirectory = strPasta
        Info.UseShellExecute = False
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using Processo As Process = Process.Start(Info)
            If Not Processo.WaitForExit(intSegundos * 1000) Then
                Processo.Kill()
                Throw New TimeoutException("WelnoLia " & strArgumentos)
            End If
            Return Processo.ExitCode
        End Using
    End Function

    Public ReadOnly Property Raiz As String
        Get
            Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(Programa), "..", "..", "..", ".."))
        End Get
    End Property

    ''' <summary>Cria Cronos.db na pasta a partir de src/Cronos.sql e corre as instruções dadas.</summary>
    Public Function NovaBaseDados(ByVal strPasta As String, ParamArray Instrucoes() As String) As String
        Dim strBase As String = Path.Combine(strPasta, "Cronos.db")
        Dim Info As New ProcessStartInfo("sqlite3", """" & strBase & """")
        Info.UseShellExecute = False
        Info.RedirectStandardInput = True
        Using Processo As Process = Process.Start(Info)
            Processo.StandardInput.Write(File.ReadAllText(Path.Combine(Raiz, "src", "Cronos.sql")))
            Processo.StandardInput.Close()
            Processo.WaitForExit()
        End Using
        For Each strSql As String In Instrucoes
            Consultar(strBase, strSql)
        Next
        Return strBase
    End Function

    ''' <summary>Corre uma instrução na base SQLite e devolve as linhas, campos separados por "|".</summary>
    Public Function Consultar(ByVal strBase As String, ByVal strSql As String) As List(Of String)
        Dim Linhas As New List(Of String)
        Using Ligacao As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & strBase)
            Ligacao.Open()
            Using Comando As New Mono.Data.Sqlite.SqliteCommand(strSql, Ligacao)
                Using Leitor = Comando.ExecuteReader()
                    While Leitor.Read()
                        Dim Campos As New List(Of String)
                        For i As Integer = 0 To Leitor.FieldCount - 1
                            Dim Valor As Object = Leitor.GetValue(i)
                            Campos.Add(If(TypeOf Valor Is Date, Format(Valor, "yyyy-MM-dd HH:mm:ss"), Convert.ToString(Valor)))
                        Next
                        Linhas.Add(String.Join("|", Campos))
                    End While
                End Using
            End Using
        End Using
        Return Linhas
    End Function

    ''' <summary>Uma porta livre em 127.0.0.1.</summary>
    Public Function PortaLivre() As Integer
        Dim Escuta As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Escuta.Start()
        PortaLivre = CType(Escuta.LocalEndpoint, Net.IPEndPoint).Port
        Escuta.Stop()
    End Function

    ''' <summary>Arranca o serviço web de substituição (stubs/CronosWeb) sobre a base e devolve o endereço.</summary>
    Public Function IniciarServico(ByVal strBase As String, ByRef Servico As Process) As String
        Dim strEndereco As String = "http://127.0.0.1:" & PortaLivre()
        Dim Info As New ProcessStartInfo("mono", """" & Path.Combine(Raiz, "stubs", "CronosWeb", "bin", "Debug", "net48", "CronosWeb.exe") & """ """ & strBase & """ " & strEndereco & "/")
        Info.UseShellExecute = False
        Info.RedirectStandardOutput = True
        Servico = Process.Start(Info)
        Servico.StandardOutput.ReadLine()
        Return strEndereco
    End Function

    ''' <summary>Fecha as janelas abertas (ex. MsgBox) depois do tempo dado, no ciclo de mensagens da janela.</summary>
    Public Function FecharJanelasDepois(ByVal intMilissegundos As Integer) As Windows.Forms.Timer
        Dim Relogio As New Windows.Forms.Timer With {.Interval = intMilissegundos}
        AddHandler Relogio.Tick, Sub()
                                     For Each Janela As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList()
                                         Janela.Close()
                                     Next
                                 End Sub
        Relogio.Start()
        Return Relogio
    End Function

End Module
