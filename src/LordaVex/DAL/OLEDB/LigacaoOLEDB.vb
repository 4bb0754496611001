Imports System.Data.OleDb
Namespace LordaVex.DAL.OLEDB


    Public Class LigacaoOLEDB

        Private _ConnectionString As String

        Public Property ConnectionString() As String
            Get
                Return _ConnectionString
            End Get
            Set(ByVal value As String)
                _ConnectionString = value
            End Set
        End Property

        Private _Transaction As OleDbTransaction
        Public Property Transaction() As OleDbTransaction
            Get
                Return _Transaction
            End Get
            Set(ByVal value As OleDbTransaction)
                _Transaction = value
            End Set
        End Property

        Private _Connection As OleDbConnection
        Public Property Connection() As OleDbConnection
            Get
                Return _Connection
            End Get
            Set(ByVal value As OleDbConnection)
                _Connection = value
            End Set
        End Property

        Private _Command As OleDbCommand
        Public Property Command() As OleDbCommand
            Get
                Return _Command
            End Get
            Set(ByVal value As OleDbCommand)
                _Command = value
            End Set
        End Property

        Private _SelectCommand As OleDbCommand
        Private _UpdateCommand As OleDbCommand
        Private _DeleteCommand As OleDbCommand
        Private _InsertCommand As OleDbCommand

        Private _DataAdapter As OleDbDataAdapter
        Public Property DataAdapter() As OleDbDataAdapter
            Get
                Return _DataAdapter
            End Get
            Set(ByVal value As OleDbDataAdapter)
                _DataAdapter = value
            End Set
        End Property

        Public Sub CriarParametros(ByRef Comando As OleDbCommand, ByVal Parametro As String, ByVal TipoDados As OleDbType, ByVal Coluna As String)
            Comando.Parameters.Add(New OleDbParameter(Parametro, TipoDados))
            Comando.Parameters(Parametro).SourceColumn = Coluna
        End Sub

        Public Sub New()
            'construtor

            On Error GoTo ErrorHandler

            'ver se esta instalado acesso no computador

            If Principal.BaseAccessCronos <> "" Then

                If Dir(Principal.BaseAccessCronos) = "" Then
                    MsgBox("Falta ficheiro " & Principal.BaseAccessCronos)
                End If
                If Dir(Principal.DirectoriaAplicacao & "\cronos.mdw") = "" Then
                    MsgBox("Falta ficheiro " & Principal.DirectoriaAplicacao & "\cronos.mdw")
                End If

                Me.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Principal.BaseAccessCronos & ";Jet OLEDB:System Database=" & Principal.DirectoriaAplicacao & "\cronos.mdw;User ID=CronosInterno;Password=APPPASSWORDACCESS;"
                ConnectionString = ConnectionString.Replace("APPPASSWORDACCESS", "YOUR_ACCESS_PASSWORD")

            Else


                If Principal.BaseSqlCronos <> "" And Principal.strServidor <> "" Then
                    Me.ConnectionString = "Provider=sqloledb;Data Source=" & Principal.strServidor & ";Initial Catalog=" & Principal.BaseSqlCronos & ";User Id=USERADMIN;Password=PASSWORDADMIN;"
                    ConnectionString = ConnectionString.Replace("USERADMIN", "cronos")
                    ConnectionString = ConnectionString.Replace("PASSWORDADMIN", "YOUR_SQL_PASSWORD")
                Else
                    'desligado
                End If

            End If

            Connection = New OleDbConnection(Me.ConnectionString)

            Command = New OleDbCommand
            Command.Connection = Connection

            DataAdapter = New OleDbDataAdapter
            DataAdapter.SelectCommand = New OleDbCommand
            DataAdapter.SelectCommand.Connection = Connection
            DataAdapter.UpdateCommand = New OleDbCommand
            DataAdapter.UpdateCommand.Connection = Connection
            DataAdapter.InsertCommand = New OleDbCommand
            DataAdapter.InsertCommand.Connection = Connection
            DataAdapter.DeleteCommand = New OleDbCommand
            DataAdapter.DeleteCommand.Connection = Connection

            Exit Sub
ErrorHandler:
            Throw Err.GetException()
        End Sub


        Function DLookUp(ByVal Tabela As String, ByVal Campo As String, Optional ByVal Condicao As String = "") As Object
            Dim Command As New OleDbCommand, ConexaoGallery As New OleDbConnection(ConnectionString)
            Command.Connection = ConexaoGallery
            Command.CommandText = "SELECT " & Campo & " FROM " & Tabela
            If Not Condicao = "" Then
                Command.CommandText &= " WHERE " & Condicao
            End If
            Try
                If ConexaoGallery.State = ConnectionState.Closed Then ConexaoGallery.Open()
                Return Command.ExecuteScalar
            Catch ex As Exception
                Throw ex
            Finally
                If ConexaoGallery.State = ConnectionState.Open Then ConexaoGallery.Close()
            End Try
        End Function

    End Class

End Namespace
