' These functions of the form drive ZK time clocks through the zkemkeeper object CZKEM1. Each one
' first calls iniciarComunicacaoRelogioZK with the address, clock number and baud rate, and stops
' if that fails. They then move data between the clock and either the database, through
' FastExecReader, FastExecScalar and FastExecNonQuery, or the text files named by FicheiroTXT. The
' work covers removing fingerprint templates, reading and writing device parameters, users and
' shortcut keys, moving work codes, and giving a user a card. strModeloRelogio picks the string-ID
' SSR_ calls or the numeric-ID calls, and MsgOk = 2 turns on the message boxes.
Imports System.Data.OleDb
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.IO
Imports WatchComm
Imports WelnoLia.Principal
Imports WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB
Imports WelnoLia.LordaVex.FuncoesWeb

Imports zkemkeeper
Imports System.Runtime.InteropServices
Imports System.ComponentModel

Partial Public Class frmRelogiosZK
    Inherits System.Windows.Forms.Form

#Region "Variáveis"


#End Region

#Region "Funções ZKeco"

    ''' <summary>
    ''' Returns -1 when the clock cannot be reached, -2 when no database is set, and -3 when an
    ''' unexpected error occurs. Otherwise it returns the number of successful template deletions,
    ''' summed over all employees.
    ''' </summary>
    Function EliminarDigitaisRelogioZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long) As Long
        On Error GoTo ErrorHandler
        Dim tblRelógio As New DataTable
        Dim n As Integer
        Dim numDigitaisEliminadas As Long = 0
        Dim x As Integer
        Dim NumeroUsers As Long
        Dim Resposta As Boolean
        Dim NomeUser As String
        Dim NumeroEmpregado As Long
        Dim idx As Long
        Dim qualTeclaFuncaoF1F2 As Long
        Dim ResultadoOperacao As Long
        Dim NOME As String = ""
        Dim senha As String = ""
        Dim filtro As String
        Dim strVersao As String = ""
        Dim eventoDataBase As Long
        Dim privilegio As Long
        Dim Enable As Boolean

        'ligação com o relógio
        If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) = False Then Return -1

        ' The steps that follow all query or update the database, so both BaseAccessCronos and
        ' BaseSqlCronos being empty ends the run before the clock is touched.
        If BaseAccessCronos = "" And BaseSqlCronos = "" Then Return -2

        ' Picks a pending event of type 20, one whose Status is null or not 1. Its Contador ties
        ' the affected employees to the event and is marked done at the end.
        filtro = "Select sisEventos.Contador From sisEventos Where sisEventos.TipoEvento=20 And (sisEventos.Status Is Null Or sisEventos.Status<>1)"
        eventoDataBase = FastExecScalar(filtro)

        ' The firmware string is kept for the version test further down. The call's own result is
        ' overwritten before anyone reads it.
        Resposta = CZKEM1.GetFirmwareVersion(Num_Relogio, strVersao)

            ' The inner join keeps employees with Processar set, an object of type 40 and at least
            ' one image of type 41. The Group By with Min collapses employees with several images
            ' or cards into one row each.
            filtro = "Select NumeroEmpregado, Min(NumeroCartaoPonto) As NumeroCartaoPonto, Min(NomeAbreviado) As NomeAbreviado"
            filtro = filtro & " From (SELECT Pessoal.NumeroEmpregado, Objectos.Descricao AS NomeAbreviado, ConversaoNumCartaoNumEmp.NumeroCartaoPonto"
            filtro = filtro & " FROM ((Pessoal INNER JOIN Objectos ON Pessoal.IdObjecto = Objectos.IdObjecto) INNER JOIN ObjectosImagens ON Objectos.IdObjecto = ObjectosImagens.IdObjecto) INNER JOIN ConversaoNumCartaoNumEmp ON Pessoal.NumeroEmpregado = ConversaoNumCartaoNumEmp.NumeroEmpregado Where Pessoal.Processar<>0 And Objectos.TipoObjecto=40 And ObjectosImagens.TipoImagem=41) As Digitais "
            filtro = filtro & " Group By NumeroEmpregado"

            tblRelógio = FastExecReader(filtro)

        If MsgOk = 2 Then MsgBox("Início do envio de digitais do relógio nº " & Num_Relogio)

        ' Employees are keyed on the clock by their punch-card number, not by the employee number.
        For n = 0 To tblRelógio.Rows.Count - 1
            NumeroEmpregado = CLng(tblRelógio.Rows(n)("NumeroEmpregado"))
            NumeroUsers = CLng(tblRelógio.Rows(n)("NumeroCartaoPonto"))

            If Not IsDBNull(tblRelógio.Rows(n)("NomeAbreviado")) Then
                NomeUser = CStr(tblRelógio.Rows(n)("NomeAbreviado"))
            Else
                NomeUser = ""
            End If

            ' The user must already exist on the clock before its templates are removed. Str puts
            ' a leading space before positive numbers, so Str(123) is " 123" and Trim makes it
            ' "123".
            Resposta = CZKEM1.SSR_GetUserInfo(Num_Relogio, Trim(Str(NumeroUsers)), NomeUser, NOME, privilegio, Enable)

            If Resposta = True Then
                ' Only ZK_C clocks whose firmware string contains "Ver 6.60" take the per-finger
                ' path. On those, numeroDigitais must report more than zero before any deletion is
                ' tried. A ZK_C clock without that version falls through to the numeric-ID
                ' DelUserTmp branch.
                If InStr(1, strVersao, "Ver 6.60") <> 0 And strModeloRelogio = "ZK_C" Then
                    qualTeclaFuncaoF1F2 = numeroDigitais(Num_Relogio)
                        If qualTeclaFuncaoF1F2 > 0 Then

                            ' Tries finger indexes 0 to 9 one by one, so a single employee can add
                            ' up to 10 to the count.
                            For idx = 0 To 9
                                Resposta = CZKEM1.SSR_DelUserTmp(Num_Relogio, Trim(Str(NumeroUsers)), idx)
                                If Resposta = True Then
                                    numDigitaisEliminadas = numDigitaisEliminadas + 1
                                End If
                            Next
                        End If

                ElseIf strModeloRelogio = "ZK_Face" Or strModeloRelogio = "ZK_EFace10" Then
                    ' idx is set only by the ZK_C loop above. For ZK_Face and ZK_EFace10 it
                    ' therefore still holds its starting value here.
                    Resposta = CZKEM1.SSR_DelUserTmp(Num_Relogio, Trim(Str(NumeroUsers)), idx)
                    If Resposta = True Then
                        numDigitaisEliminadas = numDigitaisEliminadas + 1
                    End If
                Else
                    ' Older models take the user ID as a number rather than a string.
                    Resposta = CZKEM1.DelUserTmp(Num_Relogio, NumeroUsers, idx)
                    If Resposta = True Then
                        numDigitaisEliminadas = numDigitaisEliminadas + 1
                    End If
                End If

                ' The count is a running total, so once any deletion succeeds, this branch is
                ' taken for every later employee.
                If numDigitaisEliminadas > 0 Then
                    MostrarEvolucao("", "Digitais elimidadas: (" & numDigitaisEliminadas & ")")
                    If eventoDataBase > 0 Then
                        ' The employee is linked to the pending event only once. The lookup turns
                        ' an absent row into an empty string through concatenation, and only then
                        ' does the insert run.
                        filtro = "Select sisEventosPessoal.NumeroEmpregado From sisEventosPessoal Where sisEventosPessoal.Evento=" & eventoDataBase & " And sisEventosPessoal.NumeroEmpregado=" & NumeroEmpregado
                        If FastExecScalar(filtro) & "" = "" Then
                            filtro = "Insert Into sisEventosPessoal(Evento, NumeroEmpregado) Values(" & eventoDataBase & ", " & NumeroEmpregado & ")"
                            ResultadoOperacao = FastExecNonQuery(filtro)
                        End If
                    End If
                Else
                    If MsgOk = 2 Then MsgBox("Erro ao enviar digitais  do Empregado nº " & NumeroEmpregado & " para o relógio nº " & Num_Relogio)
                End If
            Else
                If MsgOk = 2 Then MsgBox("Erro ao iniciar envio de digitais do Empregado nº " & NumeroEmpregado & " para o relógio nº " & Num_Relogio)
            End If

        Next

        ' Clearing the table drops the rows only. The table object itself stays in use until the
        ' method ends.
        tblRelógio.Clear()

        ' Setting Status to 1 takes this event out of the query at the top, so the next run picks
        ' up a different pending event.
        If eventoDataBase > 0 Then
            filtro = "Update sisEventos Set sisEventos.Status=1 Where Contador=" & eventoDataBase
            ResultadoOperacao = FastExecNonQuery(filtro)
        End If

        Return numDigitaisEliminadas

' Any runtime error from the SDK or the database lands here. Rows already inserted stay, and the
' event is not marked done.
ErrorHandler:
        If MsgOk = 2 Then MsgBox("Erro imprevisto em (EliminarDigitaisRelogioZK() Linha " & x & "): " & Err.Description, MsgBoxStyle.Critical, "Erro")
        Return -3

    End Function

    ''' <summary>
    ''' Queries device info parameters 1 to 35 through the shared fields lngParametro and
    ''' lngParametroValor. Each value read is written as a "parameter,value" line to FicheiroTXT
    ''' when a file is set. It is also inserted into sisConfiguracaoRelogiosParametros when a
    ''' database is set.
    ''' </summary>
    Function LerParametrosRelogioZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long) As Boolean
        Dim n As Integer
        Dim valores(4, 4) As String
        Dim tblRelogios As New DataTable
        Dim filtro As String
        Dim parametroDesc As String
        Dim ActualizarBaseDados As Boolean
        Dim linhaDoFichOut As String

        On Error GoTo ErrorHandler
        Dim Result As Boolean = False

        If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then
            ' The database is updated only when at least one of BaseAccessCronos and BaseSqlCronos
            ' is set.
            ActualizarBaseDados = BaseAccessCronos <> "" Or BaseSqlCronos <> ""
            If ActualizarBaseDados Then
                ' The left join returns this clock's configuration row with its parameter rows,
                ' and only TipoRelogio is used from it.
                filtro = "SELECT sisConfiguracaoRelogios.TipoRelogio, sisConfiguracaoRelogios.Modelo, sisConfiguracaoRelogios.Relogio"
                filtro = filtro & ", sisConfiguracaoRelogiosParametros.Parametro, sisConfiguracaoRelogiosParametros.Descricao, sisConfiguracaoRelogiosParametros.Valor"
                filtro = filtro & ", sisConfiguracaoRelogiosParametros.ValorOrigem, sisConfiguracaoRelogiosParametros.ValoresValidos"
                filtro = filtro & " FROM sisConfiguracaoRelogios LEFT JOIN sisConfiguracaoRelogiosParametros ON sisConfiguracaoRelogios.TipoRelogio = sisConfiguracaoRelogiosParametros.TipoRelogio"
                filtro = filtro & " WHERE sisConfiguracaoRelogios.Relogio=" & Num_Relogio
                tblRelogios = FastExecReader(filtro)
            End If


            If MsgOk = 2 Then MsgBox("Início da leitura de digitais do relógio nº " & Num_Relogio)
            ' lngParametro is a shared field, so after this loop it holds 36 for any later
            ' GetParametroZK or SetParametroZK call.
            lngParametro = 1
            n = 0

            While lngParametro <= 35
                ' A parameter the clock does not answer is skipped, and the loop moves on to the
                ' next number.
                If CZKEM1.GetDeviceInfo(Num_Relogio, lngParametro, lngParametroValor) Then

                If FicheiroTXT <> "" Then
                    linhaDoFichOut = lngParametro & "," & lngParametroValor
                    GravaLinha(FicheiroTXT, linhaDoFichOut)
                End If

                If ActualizarBaseDados Then
                    ' n is never advanced, so every insert takes TipoRelogio from the first row.
                    ' If the query returned no rows, this raises an error and the method returns
                    ' False.
                    valores(0, 0) = "TipoRelogio" : valores(0, 1) = tblRelogios.Rows(n).Item("TipoRelogio")
                    valores(1, 0) = "Parametro" : valores(1, 1) = lngParametro
                    ' Only the first three rows of the 5×5 array are filled for the insert.
                    valores(2, 0) = "Valor" : valores(2, 1) = lngParametroValor

                    InserirNovoRegisto("sisConfiguracaoRelogiosParametros", valores, False, False)
                End If
                End If

                lngParametro = lngParametro + 1
            End While

            If ActualizarBaseDados Then tblRelogios.Clear()
            Result = True
        End If

        Return Result

' An error part-way through still leaves the lines and rows already written, and returns False.
ErrorHandler:
        Return Result

    End Function

    ''' <summary>
    ''' Reads the single parameter whose number the caller put in lngParametro beforehand. The value
    ''' comes back in lngParametroValor, and the result is False if either the connection or the
    ''' read fails.
    ''' </summary>
    Function GetParametroZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long) As Boolean
        Dim Result As Boolean = False

        If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then
            Result = CZKEM1.GetDeviceInfo(Num_Relogio, lngParametro, lngParametroValor)
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Writes lngParametroValor into the parameter numbered lngParametro, so the caller must set
    ''' both fields before calling.
    ''' </summary>
    Function SetParametroZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long) As Boolean
        Dim Result As Boolean = False

        If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then
            Result = CZKEM1.SetDeviceInfo(Num_Relogio, lngParametro, lngParametroValor)
        End If

        Return Result
    End Function

    ''' <summary>
    ''' ReadAllUserID loads the user list into SDK memory. Its result is not checked, and the return
    ''' value reflects only SSR_GetUserInfo for strUtilizador.
    ''' </summary>
    Function lerInformacaoUserZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long, ByVal strUtilizador As String) As Boolean
        Dim Result As Boolean = False
        Dim intPrivilegio As Long
        Dim Resposta As Boolean
        Dim NOME As String = "", senha As String = "", Enable As Boolean

        If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then
            CZKEM1.ReadAllUserID(Num_Relogio)
            ' NOME and senha receive the user's name and password, but they are discarded, and
            ' only success or failure is returned.
            Resposta = CZKEM1.SSR_GetUserInfo(Num_Relogio, strUtilizador, NOME, senha, intPrivilegio, Enable)

            If Resposta Then
                Result = True
            End If
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Reads each employee's user on the device with the employee number as ID, then the shortcut
    ''' keys. The query yields one row per image, so an employee can be read more than once.
    ''' </summary>
    Function LerTeclasFuncaoZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long) As Boolean
        Dim Teclado As Long 'Tamanho do teclado
        Dim n As Integer
        Dim NumeroUsers As Long
        Dim Resposta As Boolean
        Dim NomeUser As String
        Dim NumeroEmpregado As Long
        Dim tblRelógio As New DataTable
        Dim idx As Long
        Dim iTecla As Long
        Dim IDwNumber As Integer
        Dim ResultadoOperacao As Long
        Dim NOME As String = ""
        Dim senha As String = ""
        Dim filtro As String
        Dim Enable As Boolean

        Dim Result As Boolean = False

        If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then
            ' Leaving here returns False even though the clock connection was opened.
            If BaseAccessCronos = "" And BaseSqlCronos = "" Then Exit Function

            filtro = "SELECT Pessoal.NumeroEmpregado, Objectos.Descricao As NomeAbreviado, ObjectosImagens.Contador, ObjectosImagens.Memo"
            filtro = filtro & " FROM (Pessoal INNER JOIN Objectos ON Pessoal.IdObjecto = Objectos.IdObjecto) INNER JOIN ObjectosImagens ON Objectos.IdObjecto = ObjectosImagens.IdObjecto"
            filtro = filtro & " Where Pessoal.Processar<>0 And Objectos.TipoObjecto=" & 40 & " And ObjectosImagens.TipoImagem=" & 41
            filtro = filtro & " ORDER BY Pessoal.NumeroEmpregado, ObjectosImagens.Contador"

            tblRelógio = FastExecReader(filtro)

            If MsgOk = 2 Then MsgBox("Início do envio de digitais do relógio nº " & Num_Relogio)

            For n = 0 To tblRelógio.Rows.Count - 1
                NumeroEmpregado = CLng(tblRelógio.Rows(n)("NumeroEmpregado"))
                NomeUser = CStr(tblRelógio.Rows(n)("NomeAbreviado"))

                If strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face" Or strModeloRelogio = "ZK_EFace10" Then
                    ' The employee number serves as the clock user ID, as a trimmed string for SSR
                    ' models and as a number for the others. NomeUser is overwritten with the name
                    ' stored on the clock.
                    Resposta = CZKEM1.SSR_GetUserInfo(Num_Relogio, Trim(Str(NumeroEmpregado)), NomeUser, senha, IDwNumber, Enable)
                Else
                    Resposta = CZKEM1.GetUserInfo(Num_Relogio, NumeroEmpregado, NomeUser, senha, IDwNumber, Enable)
                End If

                If Resposta Then
                    If strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face" Or strModeloRelogio = "ZK_EFace10" Then
                        ' Reads shortcut keys 1 to 7 in turn. Only the last call's outcome is kept
                        ' in Resposta for the check below.
                        For idx = 1 To 7
                            Resposta = CZKEM1.SSR_GetShortkey(idx, Teclado, iTecla, senha, IDwNumber, NOME)
                        Next
                    Else

                    End If

                    ' On non-SSR models Resposta still holds the user lookup result. There,
                    ' finding the user alone sets Result.
                    If Resposta Then
                        ' Result stays True once any row succeeds, so later failures do not lower
                        ' it.
                        Result = True
                    Else

                    End If
                Else

                End If
            Next
            tblRelógio.Clear()
        End If

        Return Result

    End Function

    ''' <summary>
    ''' Writes every employee with fingerprint images back to the clock under the database name, and
    ''' enables them. On SSR models it then sets a shortcut key, and it returns True if any employee
    ''' completed.
    ''' </summary>
    Function ConfigurarTeclasFuncaoZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long) As Boolean
        Dim Teclado As Long 'Tamanho do teclado
        Dim n As Integer
        Dim NumeroUsers As Long
        Dim Resposta As Boolean
        Dim NomeUser As String
        Dim NumeroEmpregado As Long
        Dim tblRelógio As New DataTable
        Dim idx As Long
        Dim iTecla As Long
        Dim IDwNumber As Integer
        Dim ResultadoOperacao As Long
        Dim NOME As String = ""
        Dim senha As String = ""
        Dim filtro As String
        Dim strNomeUser As String = "", strSenhaUser As String = "", intPrivilegio As Integer, Enable As Boolean

        Dim Result As Boolean = False

        If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then
            If BaseAccessCronos = "" And BaseSqlCronos = "" Then Exit Function

            filtro = "SELECT Pessoal.NumeroEmpregado, Objectos.Descricao As NomeAbreviado, ObjectosImagens.Contador, ObjectosImagens.Memo"
            filtro = filtro & " FROM (Pessoal INNER JOIN Objectos ON Pessoal.IdObjecto = Objectos.IdObjecto) INNER JOIN ObjectosImagens ON Objectos.IdObjecto = ObjectosImagens.IdObjecto"
            filtro = filtro & " Where Pessoal.Processar<>0 And Objectos.TipoObjecto=" & 40 & " And ObjectosImagens.TipoImagem=" & 41
            filtro = filtro & " ORDER BY Pessoal.NumeroEmpregado, ObjectosImagens.Contador"

            tblRelógio = FastExecReader(filtro)

            If MsgOk = 2 Then MsgBox("Início do envio de digitais do relógio nº " & Num_Relogio)

            For n = 0 To tblRelógio.Rows.Count - 1
                NumeroEmpregado = CLng(tblRelógio.Rows(n)("NumeroEmpregado"))
                NomeUser = CStr(tblRelógio.Rows(n)("NomeAbreviado"))

                ' The user is written again with the password and privilege it already has on the device.
                strSenhaUser = "" : intPrivilegio = 0
                If strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face" Or strModeloRelogio = "ZK_EFace10" Then
                    ' The read's own result is ignored, so a user missing on the clock is still
                    ' written with the reset values.
                    CZKEM1.SSR_GetUserInfo(Num_Relogio, Trim(Str(NumeroEmpregado)), strNomeUser, strSenhaUser, intPrivilegio, Enable)
                    Resposta = CZKEM1.SSR_SetUserInfo(Num_Relogio, Trim(Str(NumeroEmpregado)), NomeUser, strSenhaUser, intPrivilegio, 1)
                Else
                    CZKEM1.GetUserInfo(Num_Relogio, NumeroEmpregado, strNomeUser, strSenhaUser, intPrivilegio, Enable)
                    Resposta = CZKEM1.SetUserInfo(Num_Relogio, NumeroEmpregado, NomeUser, strSenhaUser, intPrivilegio, 1)
                End If

                If Resposta Then
                    If strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face" Or strModeloRelogio = "ZK_EFace10" Then
                        ' On non-SSR models nothing runs here, and Resposta keeps the SetUserInfo
                        ' result.
                        Resposta = CZKEM1.SSR_SetShortkey(idx, Teclado, iTecla, senha, IDwNumber, NOME)
                    Else

                    End If

                    If Resposta Then
                        Result = True
                    Else
                        If MsgOk = 2 Then MsgBox("Erro ao enviar digitais  do Empregado nº " & NumeroEmpregado & " para o relógio nº " & Num_Relogio)
                    End If
                Else
                    If MsgOk = 2 Then MsgBox("Erro ao iniciar envio de digitais do Empregado nº " & NumeroEmpregado & " para o relógio nº " & Num_Relogio)
                End If
            Next
            ' The query yields one row per image, so an employee with several images is written
            ' once per image.
            tblRelógio.Clear()
        End If

        Return Result

    End Function

    ''' <summary>
    ''' Returns -1 when the clock cannot be reached. Otherwise it returns the number of work codes
    ''' written, which is 0 when FicheiroTXT is empty, and an error returns the count reached so
    ''' far.
    ''' </summary>
    Function LerOTsRelogioZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long) As Integer
        On Error GoTo ErrorHandler
        Dim NumeroOTs As Integer = 0
        Dim i As Long
        Dim CodigoOT As String = ""
        Dim VarTexto As String = ""
        Dim Resposta As String = ""

        If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) = False Then Return -1

        If FicheiroTXT <> "" Then

            ' Reads work-code indexes from 1 upward, one SDK call each, and stops at the first
            ' index that does not answer. Lines are written as "index;code", the format
            ' EnviarOTsRelogioZK and EliminarOTsRelogioZK read back.
            For i = 1 To 99999999
                If CZKEM1.SSR_GetWorkCode(i, CodigoOT) Then
                    GravaLinha(FicheiroTXT, i & ";" & CodigoOT)
                    NumeroOTs = NumeroOTs + 1
                Else
                    Exit For
                End If
            Next
        End If

        Return NumeroOTs

ErrorHandler:
        Return NumeroOTs

    End Function

    ''' <summary>
    ''' Sends work codes from the files listed by RecolhaDados.VerFicheiros and returns how many
    ''' SSR_SetWorkCode calls succeeded. It returns -1 without a connection, and an error returns
    ''' the count so far.
    ''' </summary>
    Function EnviarOTsRelogioZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long) As Long
        On Error GoTo ErrorHandler
        Dim ValoresLinha() As String
        Dim valoresOTs(100) As String
        Dim idxOT As Integer
        Dim indice As Integer
        Dim OTs As Long = 0
        Dim contador As Long
        Dim CodigoOT As String
        Dim DescricaoOT As String
        Dim strSeparador As String = ";"
        Dim LinhaTexto As String = ""
        Dim ValorInicial As String = ""

        If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) = False Then Return -1

        If FicheiroTXT <> "" Then
            ' valoresOTs holds up to 101 file paths. The loop below reads them in order and stops
            ' at the first empty entry.
            Call RecolhaDados.VerFicheiros(FicheiroTXT, valoresOTs, False)

            indice = 0
            Do While valoresOTs(indice) <> ""

                Using sr As New StreamReader(valoresOTs(indice))
                    Do Until sr.EndOfStream
                        Dim contents As String = sr.ReadLine
                        LinhaTexto = contents
                        ' Lines that are empty or have no ";" are skipped. For "3;Reparação",
                        ' contador becomes 3 and the description "Reparação", and fields after the
                        ' second are ignored.
                        If LinhaTexto > "" And InStr(1, LinhaTexto, strSeparador) <> 0 Then
                            ValoresLinha = Split(LinhaTexto, strSeparador)
                            ' Val reads only a leading number, so "abc;x" gives index 0.
                            contador = CLng(Val(ValoresLinha(0)))
                            DescricaoOT = ValoresLinha(1)

                            ' The index from the file is reused on the clock, so a matching index
                            ' there is overwritten.
                            If CZKEM1.SSR_SetWorkCode(contador, DescricaoOT) Then

                                OTs = OTs + 1
                            End If
                        End If
                    Loop
                End Using
                indice = indice + 1
            Loop

        End If

        Return OTs

ErrorHandler:
        Return OTs
    End Function

    ''' <summary>
    ''' Reads the same "index;code" files as EnviarOTsRelogioZK. It deletes each listed index from
    ''' the clock and returns how many deletions succeeded, or -1 without a connection.
    ''' </summary>
    Function EliminarOTsRelogioZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long) As Long
        On Error GoTo ErrorHandler
        Dim ValoresLinha() As String
        Dim valoresOTs(100) As String
        Dim idxOT As Integer
        Dim indice As Integer
        Dim OTs As Long = 0
        Dim contador As Long
        Dim i As Integer
        Dim CodigoOT As String
        Dim DescricaoOT As String
        Dim strSeparador As String = ";"
        Dim LinhaTexto As String = ""
        Dim ValorInicial As String = ""

        If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) = False Then Return -1

        If FicheiroTXT <> "" Then
            i = FreeFile()

            Call RecolhaDados.VerFicheiros(FicheiroTXT, valoresOTs, False)

            indice = 0
            Do While valoresOTs(indice) <> ""

                Using sr As New StreamReader(valoresOTs(indice))
                    Do Until sr.EndOfStream
                        Dim contents As String = sr.ReadLine
                        LinhaTexto = contents
                        If LinhaTexto > "" And InStr(1, LinhaTexto, strSeparador) <> 0 Then
                            ValoresLinha = Split(LinhaTexto, strSeparador)
                            contador = CLng(Val(ValoresLinha(0)))
                            DescricaoOT = ValoresLinha(1)

                            ' Only the index is used. The code text in the file plays no part in
                            ' the deletion.
                            If CZKEM1.SSR_DeleteWorkCode(contador) Then
                                OTs = OTs + 1
                            End If
                        End If
                    Loop
                End Using
                indice = indice + 1
            Loop
        End If

        Return OTs

ErrorHandler:
        Return OTs
    End Function

    ''' <summary>
    ''' Gives an existing or new numeric-ID user the card strCartao and the name strNomeEmpregado.
    ''' It returns the result of SetUserInfo, or False if the clock cannot be reached.
    ''' </summary>
    Function inserirCartaoZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long, ByVal strCartao As String, _
                                  ByVal lngNumeroEmpregado As Long, ByVal strNomeEmpregado As String) As Boolean
        Dim CardNumber As Object

        Dim strIDSql As String
        Dim lngIDAce As Long
        Dim Result As Boolean = False
        Dim strComando As String
        Dim long_erro As Long

        Dim Enable As Boolean
        Dim strPass As String = ""
        Dim strCategorias As Long


        If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then

            ' The user keeps the password and privilege it has on the device.
            CZKEM1.GetUserInfo(Num_Relogio, lngNumeroEmpregado, "", strPass, strCategorias, Enable)
            ' The user is enabled whatever state the read returned.
            Enable = True

            ' The card number is staged first because the following SetUserInfo stores it with the
            ' user, so these two calls must stay in this order.
            CZKEM1.SetStrCardNumber(strCartao)

            Result = CZKEM1.SetUserInfo(Num_Relogio, lngNumeroEmpregado, strNomeEmpregado, strPass, strCategorias, Enable)
        End If


        Return Result



    End Function

#End Region
End Class
