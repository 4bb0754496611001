' Loads SQL database connection settings from LigarBD.ini into this form's fields. LerFicheiroIni
' reads the file into a key/value array. The Load handler then walks that array, sending each
' known key to a text box and joining the Ficheiro1 to Ficheiro15 values into one multi-line list.
' Load also records whether the command line is exactly /Backup or /Restore, and ends by calling
' Form_Unload, which depends on the shared sair flag.
Imports System.IO
Imports Microsoft.VisualBasic.FileSystem
Public Class frmLigarBDSql
    ''' <summary>
    ''' Shared between Load and Form_Unload; Load sets it to False first, so the call to Form_Unload
    ''' from Load takes its first branch.
    ''' </summary>
    Private sair As Boolean



    Private Sub frmLigarBDSql_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim x As Integer
        Dim IsBd, IsUpdate As Boolean
        Dim DiretoriaBackup As String
        ' Holds up to 31 rows, with the key in column 0 and the value in column 1, filled by
        ' LerFicheiroIni.
        Dim ficheirosIni(30, 2) As String

        sair = False

        ' The flags are set only when the whole trimmed argument text equals /Backup or /Restore,
        ' case included.
        If Trim(Command()) <> "" Then
            ' ****************************************************************
            ' NOVO BACKUP BASE DADOS
            ' ****************************************************************
            IsBd = Trim(Command()) = "/Backup"

            IsUpdate = Trim(Command()) = "/Restore"

        End If


        ' A failed read only warns, and loading continues with whatever rows were filled before
        ' the error; a 32nd non-empty ini line overruns the array and ends the read this way.
        If Not LerFicheiroIni("LigarBD.ini", ficheirosIni) Then
            MsgBox("Não foi possível ler o ficheiro LigarBD.ini.", MsgBoxStyle.Exclamation)
        End If

        ' Ficheiros para atualização
        If ficheirosIni(x, 0) <> "" Then
            For x = 0 To 11
                lstFicheiros.Text = ""
            Next x
        End If

        x = 0
        ' Rows are contiguous because the reader skips blank lines, so the first empty key marks
        ' the end; the UBound check stops after row 30 when every row is used.
        While x <= UBound(ficheirosIni, 1) AndAlso ficheirosIni(x, 0) <> ""
            If ficheirosIni(x, 0) = "Servidor" Then
                txtNomeServidor.Text = ficheirosIni(x, 1)
            ElseIf ficheirosIni(x, 0) = "LoginAdministrador" Then
                txtNomeAdministrador.Text = ficheirosIni(x, 1)
            ElseIf ficheirosIni(x, 0) = "PassWordAdministrador" Then
                txtPassWordAdministrador.Text = ficheirosIni(x, 1)
            ElseIf ficheirosIni(x, 0) = "LoginUtilizador" Then
                txtNomeUtilizador.Text = ficheirosIni(x, 1)
            ElseIf ficheirosIni(x, 0) = "BaseDados" Then
                txtNomeBD.Text = ficheirosIni(x, 1)
            ElseIf ficheirosIni(x, 0) = "Odbc" Then
                txtNomeODBC.Text = ficheirosIni(x, 1)
            ElseIf ficheirosIni(x, 0) = "Directoria" Then
                ' A trailing backslash is added, e.g. Directoria=\Dados becomes \Dados\ here and
                ' Dados\ after the leading-character removal below.
                txtCaminho.Text = ficheirosIni(x, 1) & "\"
            ElseIf ficheirosIni(x, 0) = "DirectoriaBackup" Then
                DiretoriaBackup = ficheirosIni(x, 1) & "\"
            ElseIf ficheirosIni(x, 0) = "Ficheiro1" Then
                ' Ficheiro1 replaces the list and each later file key appends a line.
                lstFicheiros.Text = ficheirosIni(x, 1)
            ElseIf ficheirosIni(x, 0) = "Ficheiro2" Then
                lstFicheiros.Text = lstFicheiros.Text & vbCrLf & ficheirosIni(x, 1)
            ElseIf ficheirosIni(x, 0) = "Ficheiro3" Then
                lstFicheiros.Text = lstFicheiros.Text & vbCrLf & ficheirosIni(x, 1)
            ElseIf ficheirosIni(x, 0) = "Ficheiro4" Then
                lstFicheiros.Text = lstFicheiros.Text & vbCrLf & ficheirosIni(x, 1)
            ElseIf ficheirosIni(x, 0) = "Ficheiro5" Then
                lstFicheiros.Text = lstFicheiros.Text & vbCrLf & ficheirosIni(x, 1)
            ElseIf ficheirosIni(x, 0) = "Ficheiro6" Then
                lstFicheiros.Text = lstFicheiros.Text & vbCrLf & ficheirosIni(x, 1)
            ElseIf ficheirosIni(x, 0) = "Ficheiro7" Then
                lstFicheiros.Text = lstFicheiros.Text & vbCrLf & ficheirosIni(x, 1)
            ElseIf ficheirosIni(x, 0) = "Ficheiro8" Then
                lstFicheiros.Text = lstFicheiros.Text & vbCrLf & ficheirosIni(x, 1)
            ElseIf ficheirosIni(x, 0) = "Ficheiro9" Then
                lstFicheiros.Text = lstFicheiros.Text & vbCrLf & ficheirosIni(x, 1)
            ElseIf ficheirosIni(x, 0) = "Ficheiro10" Then
                lstFicheiros.Text = lstFicheiros.Text & vbCrLf & ficheirosIni(x, 1)
            ElseIf ficheirosIni(x, 0) = "Ficheiro11" Then
                lstFicheiros.Text = lstFicheiros.Text & vbCrLf & ficheirosIni(x, 1)
            ElseIf ficheirosIni(x, 0) = "Ficheiro12" Then
                lstFicheiros.Text = lstFicheiros.Text & vbCrLf & ficheirosIni(x, 1)
            ElseIf ficheirosIni(x, 0) = "Ficheiro13" Then
                lstFicheiros.Text = lstFicheiros.Text & vbCrLf & ficheirosIni(x, 1)
            ElseIf ficheirosIni(x, 0) = "Ficheiro14" Then
                lstFicheiros.Text = lstFicheiros.Text & vbCrLf & ficheirosIni(x, 1)
            ElseIf ficheirosIni(x, 0) = "Ficheiro15" Then
                lstFicheiros.Text = lstFicheiros.Text & vbCrLf & ficheirosIni(x, 1)
            End If
            x = x + 1
        End While

        ' *************************
        ' Tirar inicial caracter \
        ' *************************
        If Mid(txtCaminho.Text, 1, 1) = "\" Then
            ' Removes just one character, so \\srv\ becomes \srv\.
            txtCaminho.Text = Mid(txtCaminho.Text, 2, Len(txtCaminho.Text) - 1)

        End If


        ' With sair False this only sets Cancel, which is passed ByVal, so nothing outside
        ' Form_Unload changes.
        Form_Unload(0)

    End Sub

    Private Sub Form_Unload(ByVal Cancel As Integer)
        On Error GoTo Trata_Erro
        If Not sair Then
            Cancel = True
        Else
            Form_Unload(0)

        End If
        Exit Sub
Trata_Erro:
        ' Resume Next continues after the failing statement, so any error in this routine is
        ' ignored.
        Resume Next
    End Sub

    ''' <summary>
    ''' parametros is passed ByVal as Object, but arrays are references, so the late-bound writes to
    ''' parametros(x, 0) and (x, 1) land in the caller's array.
    ''' </summary>
    Public Function LerFicheiroIni(ByVal nomeFicheiro As String, ByVal parametros As Object) As Boolean
        On Error GoTo Trata_Erro

        Dim CamposDif() As String
        Dim auxstring As String
        Dim x As Integer
        Dim retorno As Boolean
        Dim ficheiro As Integer
        ReDim CamposDif(1)
        ' retorno stays False, so any path through the error handler reports failure, while
        ' reaching the end of the file returns True.
        retorno = False

        ficheiro = FreeFile()

        Using sr As New StreamReader(nomeFicheiro)
            x = 0

            ' Agora percore todas as linhas até ao final do ficheiro
            While Not sr.EndOfStream

                Dim linha As String = sr.ReadLine()
                auxstring = linha
                ' ------------------------------------------------------------
                ' ignora Linhas vazias
                ' ------------------------------------------------------------
                If auxstring <> "" Then
                    ' Each line is passed to ConverteString with "=" and CamposDif; only elements
                    ' 0 and 1 are copied, so Servidor=SRV01 fills row x with Servidor and SRV01.
                    ConverteString(auxstring, CamposDif, "=")
                    parametros(x, 0) = CamposDif(0)
                    parametros(x, 1) = CamposDif(1)
                    ' x advances only for non-empty lines, keeping the rows contiguous for the
                    ' caller's scan.
                    x = x + 1
                End If


            End While
        End Using

        Return True

Trata_Erro:
        ' Any error, such as a missing file or a row index past the array's bounds, jumps here,
        ' leaving earlier rows as they were written.
        Return retorno
    End Function
End Class
