Imports System.Data.OleDb
Namespace LordaVex.DAL.OLEDB
    Public Class LigacaoFastOLEDB

        Public Shared Function FastExecNonQuery(ByVal SQL As String) As Long

            Dim Db As New LigacaoOLEDB()
            Db.Command.CommandText = SQL
            Try
                Db.Connection.Open()
                Return Db.Command.ExecuteNonQuery()
            Catch ex As Exception
                Throw ex
            Finally
                Db.Connection.Close()
            End Try

        End Function

        Public Shared Function FastExecScalar(ByVal SQL As String) As Object

            Dim Db As New LigacaoOLEDB
            Db.Command.CommandText = SQL
            Try
                Db.Connection.Open()
                Return Db.Command.ExecuteScalar()
            Catch ex As Exception
                Throw ex
            Finally
                Db.Connection.Close()
            End Try

        End Function

        Public Shared Function FastExecReader(ByVal SQL As String) As DataTable

            Dim Db As New LigacaoOLEDB
            Dim DT As New DataTable
            Try
                Db.DataAdapter.SelectCommand.CommandText = SQL
                Db.DataAdapter.Fill(DT)
                Return DT
            Catch ex As Exception
                Throw ex
            End Try

        End Function

        Public Shared Function FastExecReaderBaseSql(ByVal SQL As String) As DataTable

            Dim Db As New LigacaoOLEDBBaseSql
            Dim DT As New DataTable
            Try
                Db.DataAdapter.SelectCommand.CommandText = SQL
                Db.DataAdapter.Fill(DT)
                Return DT
            Catch ex As Exception
                Throw ex
            End Try

        End Function

        Public Shared Function LerDataSet(ByVal Criterio As String) As DataSet
            Dim Cx As OleDbConnection
            Dim DA As OleDbDataAdapter
            Dim DS As DataSet

            Dim Db As New LigacaoOLEDB
            Cx = Db.Connection
            DA = New OleDbDataAdapter(Criterio, Cx)
            DS = New DataSet
            Cx.Open()
            Try
                DA.Fill(DS)
                Return DS
            Catch ex As Exception
                Throw ex
            Finally
                Cx.Close()
            End Try
        End Function

    End Class

End Namespace
