' Reads connection settings from LigarBD.ini into the form's text boxes on load, then lets the
' user attach a SQL Server database and set up its logins and owner, or detach it again.
' LerFicheiroIni fills a two-column key/value array, and the Load handler maps it onto the
' controls by key name. Ligar_BD checks that the required fields are filled before
' CriaUtilizadorSqlServer builds the sp_attach_db call from the folder and the file list. Attach
' and detach both connect through OLE DB with the administrator login typed on the form, and
' TextoSql escapes each value placed inside a quoted SQL literal.
Imports System.IO
Imports WelnoLia.LordaVex.DAL.OLEDB

Public Class frmLigarBDSql
    ''' <summary>
    ''' Set to False on load and read by Form_Unload. CriaUtilizadorSqlServer declares its own local
    ''' sair, so the assignment in its Erro03 handler changes that local and not this field.
    ''' </summary>
    Dim sair As Boolean

   Private Sub frmLigarBDSql_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
      Dim J As Integer
      Dim prima As Boolean, segunda As Boolean
      Dim ficheiroBackup As String
      ' Rows 0 to 30 give room for 31 key/value pairs. Only columns 0 and 1 are written by
      ' LerFicheiroIni.
      Dim aParametros(30, 2) As String

      sair = False
      Me.Visible = True
      LigarBD.Text = "Ligar BD e Criar utilizador"
      DesligarBD.Text = "Desligar BD"
      ' Command() returns the whole argument string, so a switch only matches when it is the sole
      ' argument.
      If Trim$(Command()) <> "" Then
         prima = Trim$(Command()) = "/Backup"
         segunda = Trim$(Command()) = "/Restore"
      End If
      ' On failure the message is shown but loading continues with whatever rows were already
      ' filled. Controls whose keys are missing keep their designer values.
      If Not LerFicheiroIni("LigarBD.ini", aParametros) Then
         MsgBox("Não foi possível ler o ficheiro LigarBD.ini.", MsgBoxStyle.Exclamation)
      End If
      If aParametros(J, 0) <> "" Then
         For J = 0 To 11
            lstFicheiros.Text = ""
         Next
      End If
      J = 0
      ' The loop stops at the first row with an empty key, which is the first row LerFicheiroIni
      ' did not fill. Keys must match these literals exactly, or the row is skipped.
      While J <= UBound(aParametros, 1) AndAlso aParametros(J, 0) <> ""
         If aParametros(J, 0) = "Servidor" Then
            txtNomeServidor.Text = aParametros(J, 1)
         ElseIf aParametros(J, 0) = "LoginAdministrador" Then
            txtNomeAdministrador.Text = aParametros(J, 1)
         ElseIf aParametros(J, 0) = "PassWordAdministrador" Then
            txtPassWordAdministrador.Text = aParametros(J, 1)
         ElseIf aParametros(J, 0) = "LoginUtilizador" Then
            txtNomeUtilizador.Text = aParametros(J, 1)
         ElseIf aParametros(J, 0) = "BaseDados" Then
            txtNomeBD.Text = aParametros(J, 1)
         ElseIf aParametros(J, 0) = "Odbc" Then
            txtNomeODBC.Text = aParametros(J, 1)
         ElseIf aParametros(J, 0) = "Directoria" Then
            ' The trailing backslash lets the Ficheiro names be appended directly when the attach
            ' command is built, for example "D:\Dados" becomes "D:\Dados\".
            txtCaminho.Text = aParametros(J, 1) + "\"
         ElseIf aParametros(J, 0) = "DirectoriaBackup" Then
            ficheiroBackup = aParametros(J, 1) + "\"
         ElseIf aParametros(J, 0) = "Ficheiro1" Then
            ' Ficheiro1 replaces the list and Ficheiro2 appends a line, so Ficheiro2 has to come
            ' after Ficheiro1 in the INI, and so do Ficheiro3 to Ficheiro15.
            lstFicheiros.Text = aParametros(J, 1)
         ElseIf aParametros(J, 0) = "Ficheiro2" Then
            lstFicheiros.Text = lstFicheiros.Text + vbCrLf + aParametros(J, 1)
         ElseIf aParametros(J, 0) = "Ficheiro3" Then
            lstFicheiros.Text = lstFicheiros.Text + vbCrLf + aParametros(J, 1)
         ElseIf aParametros(J, 0) = "Ficheiro4" Then
            lstFicheiros.Text = lstFicheiros.Text + vbCrLf + aParametros(J, 1)
         ElseIf aParametros(J, 0) = "Ficheiro5" Then
            lstFicheiros.Text = lstFicheiros.Text + vbCrLf + aParametros(J, 1)
         ElseIf aParametros(J, 0) = "Ficheiro6" Then
            lstFicheiros.Text = lstFicheiros.Text + vbCrLf + aParametros(J, 1)
         ElseIf aParametros(J, 0) = "Ficheiro7" Then
            lstFicheiros.Text = lstFicheiros.Text + vbCrLf + aParametros(J, 1)
         ElseIf aParametros(J, 0) = "Ficheiro8" Then
            lstFicheiros.Text = lstFicheiros.Text + vbCrLf + aParametros(J, 1)
         ElseIf aParametros(J, 0) = "Ficheiro9" Then
            lstFicheiros.Text = lstFicheiros.Text + vbCrLf + aParametros(J, 1)
         ElseIf aParametros(J, 0) = "Ficheiro10" Then
            lstFicheiros.Text = lstFicheiros.Text + vbCrLf + aParametros(J, 1)
         ElseIf aParametros(J, 0) = "Ficheiro11" Then
            lstFicheiros.Text = lstFicheiros.Text + vbCrLf + aParametros(J, 1)
         ElseIf aParametros(J, 0) = "Ficheiro12" Then
            lstFicheiros.Text = lstFicheiros.Text + vbCrLf + aParametros(J, 1)
         ElseIf aParametros(J, 0) = "Ficheiro13" Then
            lstFicheiros.Text = lstFicheiros.Text + vbCrLf + aParametros(J, 1)
         ElseIf aParametros(J, 0) = "Ficheiro14" Then
            lstFicheiros.Text = lstFicheiros.Text + vbCrLf + aParametros(J, 1)
         ElseIf aParametros(J, 0) = "Ficheiro15" Then
            lstFicheiros.Text = lstFicheiros.Text + vbCrLf + aParametros(J, 1)
         End If
         J = J + 1
      End While
      'Se o primeiro caracter do campo "Directoria" for \, então tiro-o
      If Mid(txtCaminho.Text, 1, 1) = "\" Then
         ' For example, Directoria "\Dados" became "\Dados\" above and ends here as "Dados\".
         txtCaminho.Text = Mid(txtCaminho.Text, 2, Len(txtCaminho.Text) - 1)
      End If
      Me.CenterToScreen()

      Me.Visible = False
      Call Form_Unload(0)
   End Sub

   Private Sub Form_Unload(ByVal Cancel As Integer)
      ' Resume Next continues after any failing statement, so errors in this routine are ignored.
      On Error GoTo NaoSair
      If Not sair Then
         Cancel = -1
      Else
         Call Form_Unload(0)
      End If
      Exit Sub
NaoSair:
      Resume Next
   End Sub

   ''' <summary>
   ''' Splits each non-empty line on "=" through Funcoes.ConverteString and stores the two parts in
   ''' consecutive rows, so blank lines leave no gaps. The array is a reference type, so the
   ''' caller's array is filled even though it is passed ByVal. Any error, such as a missing file or
   ''' more lines than rows, jumps to CapturaE01 and returns False, keeping the rows already
   ''' written.
   ''' </summary>
   Public Function LerFicheiroIni(ByVal nomeFicheiro As String, ByVal parametros As String(,)) As Boolean

      Dim FileNr As Integer
      Dim strLinha As String
      Dim aDadosRegisto(1) As String
      Dim indice As Integer

      On Error GoTo CapturaE01

      LerFicheiroIni = False

      FileNr = FreeFile()

      Using objstreamreader As StreamReader = New StreamReader(nomeFicheiro)

         indice = 0
         Do While Not objstreamreader.EndOfStream

            strLinha = objstreamreader.ReadLine()
            ' Only a truly empty line matches here. A line holding just spaces goes to Case Else.
            Select Case strLinha

               Case "" : 'não faz nada - mantem só para segurança

               Case Else
                  ' O resto é divido
                  Funcoes.ConverteString(strLinha, aDadosRegisto, "=")
                  ' Guarda o parametro e o valor
                  parametros(indice, 0) = aDadosRegisto(0)
                  parametros(indice, 1) = aDadosRegisto(1)
                  indice = indice + 1
            End Select

         Loop
      End Using ' fecha ficheiro

      LerFicheiroIni = True
      Exit Function

CapturaE01:

      Exit Function
   End Function

   Private Sub LigarBD_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LigarBD.Click
      If Ligar_BD() Then
         MsgBox("O processo de Ligar BD e Criar utilizador correu com sucesso.", MsgBoxStyle.Information, "Aviso")
      Else
         MsgBox("O processo de Ligar BD e Criar utilizador não correu com sucesso.", MsgBoxStyle.Critical, "Aviso")
      End If
   End Sub
   ''' <summary>
   ''' Checks six fields in order and stops with a message at the first one that is blank after
   ''' trimming. The administrator password and the file list are not checked. If all pass, the
   ''' result of CriaUtilizadorSqlServer is returned.
   ''' </summary>
   Function Ligar_BD() As Boolean
      On Error GoTo CatchPreencheFormulario
      Ligar_BD = False
      If Trim$(txtNomeServidor.Text) = "" Then
         MsgBox("Preencha o nome do Servidor", MsgBoxStyle.Information, "Aviso")
         Exit Function
      End If
      If Trim$(txtNomeAdministrador.Text) = "" Then
         MsgBox("Preencha o nome do Administrador", MsgBoxStyle.Information, "Aviso")
         Exit Function
      End If
      If Trim$(txtCaminho.Text) = "" Then
         MsgBox("Preencha o caminho da Base de dados", MsgBoxStyle.Information, "Aviso")
         Exit Function
      End If
      If Trim$(txtNomeBD.Text) = "" Then
         MsgBox("Preencha o nome da Base de Dados", MsgBoxStyle.Information, "Aviso")
         Exit Function
      End If
      If Trim$(txtNomeODBC.Text) = "" Then
         MsgBox("Preencha o nome do ODBC", MsgBoxStyle.Information, "Aviso")
         Exit Function
      End If
      If Trim$(txtNomeUtilizador.Text) = "" Then
         MsgBox("Preencha o nome de utilizador", MsgBoxStyle.Information, "Aviso")
         Exit Function
      End If
      Return CriaUtilizadorSqlServer()
CatchPreencheFormulario:
      MsgBox("Erro a validar valores: " & Err.Description, MsgBoxStyle.Critical, "Erro")
      Exit Function
   End Function

   Public Function CriaUtilizadorSqlServer() As Boolean
      On Error GoTo Erro03
      Dim Myconn As System.Data.OleDb.OleDbCommand
      Dim AConn As System.Data.OleDb.OleDbConnection
      Dim ConnectionStringBD As String
      Dim i As Integer, Regs As Long, mens As String
      ' No initial catalog is given, since the target database is not attached yet. The login is
      ' the administrator's, put in by the Replace calls below.
      ConnectionStringBD = "Provider=sqloledb;Data Source=" & txtNomeServidor.Text & ";" & "Initial Catalog=;" & "User Id=USERADMIN;" & "Password=PASSWORDADMIN;"
      ConnectionStringBD = ConnectionStringBD.Replace("USERADMIN", txtNomeAdministrador.Text)
      ConnectionStringBD = ConnectionStringBD.Replace("PASSWORDADMIN", txtPassWordAdministrador.Text)
      AConn = New System.Data.OleDb.OleDbConnection(ConnectionStringBD)
      Myconn = New System.Data.OleDb.OleDbCommand
      Myconn.Connection = AConn

      Dim sair As Boolean
      Dim Mybd As New System.Data.OleDb.OleDbDataAdapter

      Dim strSql As String
      ' From here on, errors go to Errorliga, which reports the error and closes the connection.
      On Error GoTo Errorliga

      strSql = "sp_attach_db @dbname = N'" & TextoSql(txtNomeBD.Text) & "'"
      ' With i at 0 the first file is @filename1. Carriage returns are removed, and each line feed
      ' becomes a closing quote plus the next parameter and folder. For example, folder "Dados\"
      ' and files "a.mdf" and "a_log.ldf" give
      ' @filename1=N'Dados\a.mdf',@filename2=N'Dados\a_log.ldf'. Quotes are doubled before the
      ' separators are inserted.
      strSql = strSql & ",@filename" & i + 1 & "=N'" & TextoSql(txtCaminho.Text) & TextoSql(lstFicheiros.Text).Replace(vbCr, "").Replace(vbLf, "',@filename" & i + 2 & "=N'" & TextoSql(txtCaminho.Text)) & "'"
      Myconn.CommandText = strSql
      AConn.Open()
      Regs = Myconn.ExecuteNonQuery()
      AConn.Close()

      ' Errors from creating this fixed login are ignored, for example when it already exists, and
      ' the following Close still runs.
      On Error Resume Next
      strSql = "sp_addlogin @loginame = 'Cronos', @passwd = 'PASSWORD_PLACEHOLDER', @defdb = '" & TextoSql(txtNomeBD.Text) & "'"
      Myconn.CommandText = strSql
      AConn.Open()
      Regs = Myconn.ExecuteNonQuery()
      AConn.Close()

      On Error GoTo Errorliga
      ' sp_defaultdb fails if the login named in txtNomeUtilizador does not exist on the server,
      ' and that failure ends the method through Errorliga.
      strSql = "sp_defaultdb @loginame = '" & TextoSql(txtNomeUtilizador.Text) & "', @defdb = '" & TextoSql(txtNomeBD.Text) & "'"
      Myconn.CommandText = strSql
      AConn.Open()
      Regs = Myconn.ExecuteNonQuery()
      AConn.Close()

      ' The connection stays open until after sp_changedbowner, so that call runs in the database
      ' selected by USE. Doubling "]" keeps the name valid inside the brackets.
      strSql = "Use [" & txtNomeBD.Text.Replace("]", "]]") & "]"
      Myconn.CommandText = strSql
      AConn.Open()
      Regs = Myconn.ExecuteNonQuery()

      strSql = "sp_changedbowner '" & TextoSql(txtNomeUtilizador.Text) & "'"
      Myconn.CommandText = strSql
      Regs = Myconn.ExecuteNonQuery()

      AConn.Close()

      ' Regs holds only the count reported by the sp_changedbowner call.
      Return (Regs <> 0)
' Active only for the statements before the handler is switched at the top of the SQL block.
Erro03:
      CriaUtilizadorSqlServer = False
      sair = True
      Resume Next
' Execution runs off the end of the function, so the False set here is the result.
Errorliga:
      CriaUtilizadorSqlServer = False
      MsgBox("Erro a ligar a base de dados: " & Err.Description)
      If AConn IsNot Nothing Then AConn.Close()
   End Function

   ''' <summary>
   ''' Uses the connection string from LigacaoOLEDB rather than the form fields. Returns True only
   ''' if the statement ran without error; otherwise the connection is closed and the function
   ''' returns False.
   ''' </summary>
   Public Function ExecutaSql(ByVal strSql As String) As Boolean
      Dim Err As Boolean
      Dim l As New LigacaoOLEDB
      Dim Conn As New System.Data.OleDb.OleDbConnection(l.ConnectionString)
      On Error GoTo CapturaE01
      ExecutaSql = False

      Dim sqlComm As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand(strSql, Conn)
      sqlComm.CommandText = strSql
      sqlComm.Connection.InitializeLifetimeService()
      sqlComm.Connection.Open()
      sqlComm.CommandType = CommandType.Text
      sqlComm.ExecuteNonQuery()
      Conn.Close()
      Return True
CapturaE01:
      Err = True
      Conn.Close()
      Exit Function
   End Function

   ''' <summary>
   ''' Only success is reported here, because Desligar_BD shows its own error message.
   ''' </summary>
   Private Sub DesligarBD_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DesligarBD.Click
      If MsgBox("Deseja Desligar a Base de Dados do servidor?", MsgBoxStyle.Question Or MsgBoxStyle.OkCancel, "Deligar?") = MsgBoxResult.Ok Then
         If Desligar_BD() Then
            MsgBox("O processo de desligar BD correu com sucesso.", MsgBoxStyle.Information, "Aviso")
         End If
      End If
   End Sub

   ''' <summary>
   ''' Connects with the same administrator credentials as the attach and runs sp_detach_db on the
   ''' database named in txtNomeBD. Returns True once the command has run, or shows the error,
   ''' closes the connection and returns False.
   ''' </summary>
   Public Function Desligar_BD() As Boolean
      On Error GoTo Errorliga
      Dim Myconn As System.Data.OleDb.OleDbCommand
      Dim AConn As System.Data.OleDb.OleDbConnection
      Dim ConnectionStringBD As String
      Dim i As Integer, Regs As Long, mens As String
      ConnectionStringBD = "Provider=sqloledb;Data Source=" & txtNomeServidor.Text & ";" & "Initial Catalog=;" & "User Id=USERADMIN;" & "Password=PASSWORDADMIN;"
      ConnectionStringBD = ConnectionStringBD.Replace("USERADMIN", txtNomeAdministrador.Text)
      ConnectionStringBD = ConnectionStringBD.Replace("PASSWORDADMIN", txtPassWordAdministrador.Text)
      AConn = New System.Data.OleDb.OleDbConnection(ConnectionStringBD)
      Myconn = New System.Data.OleDb.OleDbCommand
      Myconn.Connection = AConn

      Dim Mybd As New System.Data.OleDb.OleDbDataAdapter
      Dim erro As Boolean = False
      Dim strSql As String
      strSql = "sp_detach_db @dbname = N'" & TextoSql(txtNomeBD.Text) & "'"
      Myconn.CommandText = strSql
      AConn.Open()
      Regs = Myconn.ExecuteNonQuery()
      AConn.Close()
      Return True
Errorliga:
      MsgBox("Erro a desligar a base de dados: " & Err.Description)
      If AConn IsNot Nothing Then AConn.Close()
      Return False
   End Function

   ''' <summary>
   ''' Doubles each single quote so the value can sit inside '...' in SQL, for example d'Ouro
   ''' becomes d''Ouro.
   ''' </summary>
   Private Function TextoSql(ByVal valor As String) As String
      Return valor.Replace("'", "''")
   End Function
End Class
