Imports System.Data.Common
Imports System.Data.OleDb

Namespace LordaVex.DAL.OLEDB
    ''' <summary>
    ''' Base for data-access classes: every command it creates shares one OleDbConnection, so
    ''' subclasses only set the SQL text and parameters.
    ''' </summary>
    Public Class LigacaoOLEDBBaseSql

#Region "Propriedades"

        ' STR Fixos
        Dim _ConnectionString As String
        ' Conexao
        Dim _Connection As OleDbConnection
        ' Comando
        Dim _Command As OleDbCommand
        ' SelectCommand
        Dim _SelectCommand As OleDbCommand
        ' UpdateCommand
        Dim _UpdateCommand As OleDbCommand
        ' DeleteCommand
        Dim _DeleteCommand As OleDbCommand
        ' InsertCommand
        Dim _InsertCommand As OleDbCommand
        ' DataAdapter
        Dim _DataAdapter As OleDbDataAdapter
        ' Transaction
        Dim _Transaction As OleDbTransaction

#End Region

#Region "Propriedades Publicas"

        Public Property ConnectionString As String
            Get
                Return _ConnectionString
            End Get
            Set(value As String)
                _ConnectionString = value
            End Set
        End Property

        Public Property Transaction As OleDbTransaction
            Get
                Return _Transaction
            End Get
            Set(value As OleDbTransaction)
                _Transaction = value
            End Set
        End Property
        Public Property Connection As OleDbConnection
            Get
                Return _Connection
            End Get
            Set(value As OleDbConnection)
                _Connection = value
            End Set
        End Property
        Public Property Command As OleDbCommand
            Get
                Return _Command
            End Get
            Set(value As OleDbCommand)
                _Command = value
            End Set
        End Property
        Public Property DataAdapter As OleDbDataAdapter
            Get
                Return _DataAdapter
            End Get
            Set(value As OleDbDataAdapter)
                _DataAdapter = value
            End Set
        End Property

#End Region

#Region "Wrappers"

#Region "Parametros"

        ''' <summary>
        ''' Cria os parametros no comando sql
        ''' </summary>
        ''' <param name="Comando">Comando a quem adicionar os parametros</param>
        ''' <param name="Parametro">Texto com o nome do parametro</param>
        ''' <param name="TipoDados">Tipo do parametro</param>
        ''' <param name="Coluna">Coluna a que corresponde o parametro</param>
        Public Sub CriarParametros(ByRef Comando As OleDbCommand, ByVal Parametro As String, ByVal TipoDados As OleDbType,
                              ByVal Coluna As String)
            ' OLE DB binds parameters by position, not name, so calls must follow the order of the
            ' placeholders in the SQL.
            Comando.Parameters.Add(New OleDbParameter(Parametro, TipoDados))
            ' SourceColumn lets the adapter take the value from that DataRow column when it runs
            ' Update, Insert or Delete.
            Comando.Parameters.Item(Parametro).SourceColumn = Coluna

        End Sub

#End Region

#End Region

#Region "Construtor"

        Public Sub New()
            ' Any error in the constructor jumps to EHConstructor, which passes it on to the
            ' caller.
            On Error GoTo EHConstructor

            ' If the server or database is empty, ConnectionString keeps its current value and the
            ' connection is built from that.
            If (Principal.BaseSql <> "" And Principal.strServidor <> "") Then

                ' Determinação da base de dados e localização do servidor onde esta a mesma esta a ser usada
                ' para o estabelecimento da ligação a base de dados é usada o provider da microsoft sqloedb
                Me.ConnectionString = "Provider=sqloledb;" +
                                    "Data Source=" + Principal.strServidor +
                                    ";Initial Catalog=" + Principal.BaseSql +
                                    ";User Id=USERADMIN;Password=PASSWORDADMIN;"

                ' The placeholders in the string above are swapped for the configured credentials.
                ConnectionString = ConnectionString.Replace("USERADMIN", Principal.UtilizadorSql)
                ConnectionString = ConnectionString.Replace("PASSWORDADMIN", Principal.PassWordSql)
            End If

            ' Criação da ligacao usando a linha de ligacao (Default)
            Connection = New OleDbConnection(ConnectionString)

            ' Incialização da estrutura do Comando
            Command = New OleDbCommand
            Command.Connection = Connection

            ' Tudo o resto será definido pelas sub class
            DataAdapter = New OleDbDataAdapter
            ' Each adapter command gets its own object on the shared connection; subclasses fill
            ' in only the text and parameters.
            DataAdapter.SelectCommand = New OleDbCommand
            DataAdapter.SelectCommand.Connection = Connection

            DataAdapter.UpdateCommand = New OleDbCommand
            DataAdapter.UpdateCommand.Connection = Connection

            DataAdapter.InsertCommand = New OleDbCommand
            DataAdapter.InsertCommand.Connection = Connection

            DataAdapter.DeleteCommand = New OleDbCommand
            DataAdapter.DeleteCommand.Connection = Connection

            Exit Sub

EHConstructor:
            Throw Err.GetException()
        End Sub

#End Region

    End Class
End Namespace
