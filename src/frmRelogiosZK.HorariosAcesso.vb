' Talks to ZK time-attendance terminals through the zkemkeeper SDK object CZKEM1. It deletes
' enrolled users, restarts a device, and moves weekly access time zones and group time-zone and
' unlock-group strings between a device and a text file or the sisConfiguracaoRelogios table.
' Every routine first calls iniciarComunicacaoRelogioZK and goes no further if that fails. They
' share form-level settings such as strModeloRelogio, FicheiroTXT, lngHorarioAcesso, intIdRelogio,
' MsgLog (0 turns on the text log) and MsgOk (2 turns on message boxes). Results are integer
' codes: positive means done, 0 means nothing done, negatives identify the failure.
Imports WelnoLia.LordaVex.FuncoesWeb
Imports WelnoLia.LordaVex.DAL.OLEDB
Imports WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB

Imports zkemkeeper
Imports System.IO

Partial Public Class frmRelogiosZK
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns the number of users the device accepted for deletion, -1 if the connection fails, -2
    ''' if there is neither a database nor a file to read, -3 if the file is missing, or -9 after
    ''' any runtime error. With a database, the users come from Pessoal; otherwise they come from
    ''' the files listed for FicheiroTXT.
    ''' </summary>
    Public Function EliminarUtilizadorRelogioZK(ByVal strEndereco As String, _
    ByVal Num_Relogio As Byte, _
    ByVal intBaud_Rate As Long _
    ) As Long

        ' Any runtime error jumps to ErrProc. That writes the error number and description and returns -9.
        On Error GoTo ErrProc

        Dim strDados As String
        Dim Dados() As String
        Dim ArrUtilizadores(100) As String

        Dim dtbRelogios As New DataTable

        Dim Cont As Integer
        Dim Cont_U As Long
        Dim NumEmp As Long
        Dim FingerID As Long
        Dim MachineNumber As Long
        Dim Res As Boolean
        Dim Contador As Long
        Dim SqlStr As String
        Dim strSeparadorCampos As String = ","
        Dim lngRes As Long
        Dim strLinha As String

        Cont_U = 0


        If MsgLog = 0 Then
            'GRAVAR LOG
            GravaLinha(Principal.DirectoriaAplicacao & "\WelnoLia_Log.txt", Now & " Início Comunicação Relógio nº " & Num_Relogio & " IP: " & strEndereco)
        End If

        If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then

            lngRes = 0

            If MsgLog = 0 Then
                'GRAVAR LOG
                GravaLinha(Principal.DirectoriaAplicacao & "\WelnoLia_Log.txt", Now & " Início Eliminação Dados do Relógio nº " & Num_Relogio & " IP: " & strEndereco)
            End If

            If (BaseAccessCronos <> "" Or BaseSqlCronos <> "") Then

                'Vê se existe evento programado
                SqlStr = "Select sisEventos.Contador From sisEventos " & _
                       "Where sisEventos.TipoEvento=20 And (sisEventos.Status Is Null Or sisEventos.Status<>1)"
                ' Appending "" and calling Val turns a missing or null result into 0, so Contador
                ' > 0 only when a pending type-20 event exists.
                Contador = Val(FastExecScalar(SqlStr) & "")

                ' Only employees with a card number and Processar set are sent, and they are
                ' sorted by card number; the card number is the user ID on the device.
                SqlStr = "SELECT Pessoal.NumeroEmpregado, ConversaoNumCartaoNumEmp.NumeroRelogio," & _
                    " ConversaoNumCartaoNumEmp.NumeroCartaoPonto" & _
                    " FROM Pessoal INNER JOIN ConversaoNumCartaoNumEmp ON Pessoal.NumeroEmpregado = ConversaoNumCartaoNumEmp.NumeroEmpregado" & _
                    " Where Not ConversaoNumCartaoNumEmp.NumeroCartaoPonto Is Null And Pessoal.Processar<>0" & _
                    " ORDER BY ConversaoNumCartaoNumEmp.NumeroCartaoPonto"

                dtbRelogios = FastExecReader(SqlStr)

                If MsgOk = 2 Then
                    MsgBox("Início da eliminação de utilizadores do relógio nº " & Num_Relogio)
                End If

                For Cont = 0 To dtbRelogios.Rows.Count - 1

                    NumEmp = dtbRelogios.Rows(Cont)("NumeroEmpregado")
                    MachineNumber = dtbRelogios.Rows(Cont)("NumeroCartaoPonto")
                    ' The backup number is always 12, in both branches and in the file branch.
                    FingerID = 12

                    ' These three models use the SSR_ call, which takes the user ID as a string;
                    ' the other models take it as a number.
                    If strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face" Or strModeloRelogio = "ZK_EFace10" Then
                        ' Str puts a leading space before a positive number (Str(123) gives "
                        ' 123"), so Trim is needed to send "123".
                        Res = CZKEM1.SSR_DeleteEnrollData(Num_Relogio, Trim(Str(MachineNumber)), FingerID)
                    Else
                        Res = CZKEM1.DeleteEnrollData(Num_Relogio, MachineNumber, 1, FingerID)
                    End If

                    If Res Then
                        Cont_U = Cont_U + 1
                        ' Each successful deletion is recorded against the pending event. The
                        ' lookup in the next step skips the insert if the employee is already
                        ' linked, so a second run adds no duplicate rows.
                        If Contador > 0 Then
                            'Verifica se já existe na tabela sisEventosPessoal
                            SqlStr = "Select sisEventosPessoal.NumeroEmpregado From sisEventosPessoal" & _
                              " Where sisEventosPessoal.Evento=" & Contador & " And sisEventosPessoal.NumeroEmpregado=" & NumEmp
                            If FastExecScalar(SqlStr) & "" = "" Then
                                SqlStr = "Insert Into sisEventosPessoal(Evento, NumeroEmpregado)" & _
                                " Values(" & Contador & ", " & NumEmp & ")"
                                lngRes = FastExecNonQuery(SqlStr)
                            End If
                        End If
                    Else
                        ' A failed deletion does not stop the loop; it only shows a message when
                        ' MsgOk is 2 and leaves Cont_U unchanged.
                        If MsgOk = 2 Then
                            MsgBox("Erro ao eliminar utilizador nº " & NumEmp & " para o relógio nº " & Num_Relogio)
                        End If
                    End If
                Next
                dtbRelogios.Clear()

                ' Status=1 closes the event, so the next run's query at the top no longer finds
                ' it.
                If Contador > 0 Then
                    SqlStr = "Update sisEventos " & _
                        "Set sisEventos.Status=1 " & _
                        "Where Contador=" & Contador

                    lngRes = FastExecNonQuery(SqlStr)

                End If

                If MsgLog = 0 Then
                    'GRAVAR LOG
                    GravaLinha(Principal.DirectoriaAplicacao & "\WelnoLia_Log.txt", Now & " Fim eliminação Dados do Relógio nº " & Num_Relogio & " IP: " & strEndereco & " Utilizadores eliminados: " & Cont_U & vbNewLine)
                End If
            Else

                'processar ficheiro

                If FicheiroTXT <> "" Then

                    'ficheiro de informação
                    VerFicheiros(FicheiroTXT, ArrUtilizadores, False)

                    If Dir(FicheiroTXT) = "" Then
                        Return -3
                    End If

                    Cont = 0
                    ' Walks the paths VerFicheiros placed in ArrUtilizadores and stops at the
                    ' first empty entry. The array holds 101 slots (0 to 100); if all are filled,
                    ' index 101 raises an error and the function returns -9.
                    While ArrUtilizadores(Cont) <> ""

                        Using inFile As New StreamReader(ArrUtilizadores(Cont))

                            While Not inFile.EndOfStream

                                strLinha = inFile.ReadLine()

                                'ler linha
                                strDados = strLinha

                                ' A line needs text and at least one comma. For "x,457", Dados(1)
                                ' is "457". Val gives 0 for a non-numeric field, and that 0 is
                                ' still sent to the device.
                                If strDados > "" And InStr(1, strDados, strSeparadorCampos) <> 0 Then

                                    Dados = Split(strDados, strSeparadorCampos)


                                    MachineNumber = Val(Dados(1))
                                    FingerID = 12

                                    If strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face" Or strModeloRelogio = "ZK_EFace10" Then
                                        Res = CZKEM1.SSR_DeleteEnrollData(Num_Relogio, Trim(Str(MachineNumber)), FingerID)
                                    Else
                                        Res = CZKEM1.DeleteEnrollData(Num_Relogio, MachineNumber, 1, FingerID)
                                    End If

                                    If Res Then
                                        Cont_U = Cont_U + 1
                                    Else
                                        If MsgOk = 2 Then
                                            MsgBox("Erro ao eliminar utilizador nº " & MachineNumber & " para o relógio nº " & Num_Relogio)
                                        End If
                                    End If
                                End If

                            End While

                        End Using

                        Cont = Cont + 1
                    End While

                    If MsgLog = 0 Then
                        'GRAVAR LOG
                        GravaLinha(Principal.DirectoriaAplicacao & "\WelnoLia_Log.txt", Now & " Fim eliminação Dados do Relógio nº " & Num_Relogio & " IP: " & strEndereco & " Utilizadores eliminados: " & Cont_U & vbNewLine)
                    End If

                Else
                    Return -2
                End If


            End If

        Else
            Return -1
        End If

        ' Reached only on the normal path; Exit-free fall-through into ErrProc is prevented by
        ' this Return.
        Return Cont_U

ErrProc:
        GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " Erro ao eliminar utilizador Relógio nº " & Num_Relogio & " IP: " & strEndereco & " - " & Err.Number & ": " & Err.Description)

        Return -9
    End Function

    ''' <summary>
    ''' Only the device number is passed, so the connection uses the class-level strEndereco and
    ''' intBaud_Rate. Returns 1 if the restart command is accepted, 0 if the device refuses it, and
    ''' -1 if the connection fails.
    ''' </summary>
    Public Function InicializarRelogio(ByVal Num_Relogio As Byte) As Integer

        Dim Resultado As Integer = 0


        If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then

            If CZKEM1.RestartDevice(Num_Relogio) Then
                Resultado = 1
            End If

        Else
            Resultado = -1
        End If


        Return Resultado

    End Function

    ''' <summary>
    ''' Reads time zone lngHorarioAcesso from the device and appends seven lines to FicheiroTXT, one
    ''' per weekday. Returns 1 on success, 0 if no file is set or the read fails, and -1 on
    ''' connection failure.
    ''' </summary>
    Public Function lerHorarioAcessoParaFicheiro(ByVal strEndereco As String, ByVal Num_Relogio As Byte, _
    ByVal intBaud_Rate As Long) As Long


        Dim strRes As String = ""

        Dim Indice As Integer
        Dim lngRes As Long
        Dim lngErro As Long
        Dim lngTimeZone As Long

        Dim blnRes As Boolean

        lngRes = 0

        If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then

            If FicheiroTXT <> "" Then
                'obter lngTimeZone

                lngTimeZone = lngHorarioAcesso

                blnRes = CZKEM1.GetTZInfo(Num_Relogio, lngTimeZone, strRes)

                If blnRes Then
                    lngRes = 1

                    ' strRes holds 8 characters per day: start hour, start minute, end hour, end
                    ' minute, 2 digits each. For Indice 2 the block starts at position 17, so
                    ' "08301700" becomes "08:30 - 17:00" after the label DiaDaSemana(3).
                    For Indice = 0 To 6
                        'Grava ficheiro
                        GravaLinha(FicheiroTXT, DiaDaSemana(Indice + 1) & " " & Mid(strRes, Indice * 8 + 1, 2) & ":" & Mid(strRes, Indice * 8 + 1 + 2, 2) & " - " & Mid(strRes, Indice * 8 + 1 + 4, 2) & ":" & Mid(strRes, Indice * 8 + 1 + 4 + 2, 2))

                    Next

                Else
                    ' The error code is fetched into lngErro but not returned; the caller still
                    ' receives 0.
                    CZKEM1.GetLastError(lngErro)
                End If

            End If

        Else
            lngRes = -1
        End If


        Return lngRes

    End Function

    ''' <summary>
    ''' Does the reverse of lerHorarioAcessoParaFicheiro: it rebuilds the 8-characters-per-day
    ''' string from the text file and writes it as time zone lngHorarioAcesso. Returns 1 on success,
    ''' 0 otherwise, and -1 on connection failure. It requires a database to be configured even
    ''' though the data comes from the file.
    ''' </summary>
    Public Function EnviarHorarioAcessoParaRelogio(ByVal strEndereco As String, ByVal Num_Relogio As Byte, _
    ByVal intBaud_Rate As Long) As Long


        Dim strRes As String = ""

        Dim lngRes As Long
        Dim lngErro As Long
        Dim lngTimeZone As Long
        Dim blnSucesso As Boolean


        lngRes = 0

        If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then

            If (BaseAccessCronos <> "" Or BaseSqlCronos <> "") Then

                If FicheiroTXT <> "" Then


                    lngTimeZone = lngHorarioAcesso

                    Dim aChavete() As String

                    Dim strFim As String

                    Dim valor As String
                    Dim strLinha As String


                    strFim = "-"

                    Using Leitor As New System.IO.StreamReader(FicheiroTXT)
                        'processar ficheiro texto
                        Do While Not Leitor.EndOfStream
                            strLinha = Leitor.ReadLine()

                            valor = strLinha

                            If valor > "" Then

                                ' Drops the first four characters, the day label and its space.
                                ' From "xxx 08:30 - 17:00" this leaves "08:30 - 17:00", which
                                ' becomes "0830" plus "1700".
                                valor = Mid(valor, 5)

                                If valor > "" And InStr(1, valor, strFim) <> 0 Then

                                    aChavete = Split(valor, strFim)

                                    ' Blocks are concatenated in file order, so the lines must
                                    ' stay in weekday order for each day to land at the right
                                    ' offset.
                                    strRes = strRes & LTrim(Trim(Replace(aChavete(0), ":", ""))) & LTrim(Trim(Replace(aChavete(1), ":", "")))


                                End If
                            End If

                        Loop

                    End Using

                    ' If the file gives no usable line, nothing is sent and the result stays 0.
                    If strRes <> "" Then
                        blnSucesso = CZKEM1.SetTZInfo(Num_Relogio, lngTimeZone, strRes)

                        If blnSucesso Then
                            lngRes = 1
                        Else
                            CZKEM1.GetLastError(lngErro)
                        End If
                    End If

                End If

            Else
                If MsgOk = 2 Then
                    MsgBox("Erro ao ligar a base de dados: " & IIf(BaseAccessCronos <> "", BaseAccessCronos, IIf(BaseSqlCronos <> "", BaseSqlCronos, "")))
                End If
            End If
        Else

            lngRes = -1
        End If

        Return lngRes

    End Function

    ''' <summary>
    ''' Copies the device's group time-zone string and unlock-group string into
    ''' sisConfiguracaoRelogios for the row where TipoRelogio is intIdRelogio. Returns 0 if nothing
    ''' is read, 1 if only the group time zones are read, 2 if the unlock groups are read, and -1 on
    ''' any runtime error.
    ''' </summary>
    Public Function LerGrupoAcessoHorarios(ByVal strEndereco As String, ByVal Num_Relogio As Byte, _
    ByVal intBaud_Rate As Long) As Integer

        On Error GoTo Err_LerGrupoAcessoHorarios

        Dim lngGrupoHorarioAcesso As Long
        Dim blnSucesso As Boolean

        Dim strHorariosAcesso As String
        Dim strHorariosDesbloqueados As String

        strHorariosAcesso = ""
        strHorariosDesbloqueados = ""

        LerGrupoAcessoHorarios = 0

        If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then

            If (BaseAccessCronos <> "" Or BaseSqlCronos <> "") Then

                'Ler o grupo Horario Acesso
                lngGrupoHorarioAcesso = LerCampoTabela("sisConfiguracaoRelogios", "GrupoHorarioAcesso", "TipoRelogio=" & intIdRelogio, 1)

                blnSucesso = CZKEM1.GetGroupTZStr(Num_Relogio, lngGrupoHorarioAcesso, strHorariosAcesso)

                If blnSucesso Then
                    LerGrupoAcessoHorarios = 1

                    'Gravar em BD
                    AlteraCampoTabela("sisConfiguracaoRelogios", "HorariosAcesso", strHorariosAcesso, "TipoRelogio=" & intIdRelogio)

                End If

                blnSucesso = CZKEM1.GetUnlockGroups(Num_Relogio, strHorariosDesbloqueados)

                If blnSucesso Then
                    ' This overwrites 1, so a result of 2 does not show whether the first read
                    ' succeeded.
                    LerGrupoAcessoHorarios = 2
                    'Gravar em BD
                    AlteraCampoTabela("sisConfiguracaoRelogios", "HorariosDesbloqueados", strHorariosDesbloqueados, "TipoRelogio=" & intIdRelogio)

                End If

            End If

        End If

        Exit Function

Err_LerGrupoAcessoHorarios:

        Return -1

    End Function

    ''' <summary>
    ''' Pushes the stored HorariosAcesso and HorariosDesbloqueados strings for intIdRelogio back to
    ''' the device. The codes are the same as for LerGrupoAcessoHorarios: 1 for the time zones, 2
    ''' for the unlock groups (the later step wins), 0 for nothing, -1 on error.
    ''' </summary>
    Public Function EnviarGrupoAcessoHorarios(ByVal strEndereco As String, ByVal Num_Relogio As Byte, _
    ByVal intBaud_Rate As Long) As Integer

        On Error GoTo Err_EnviarGrupoAcessoHorarios

        Dim lngGrupoHorarioAcesso As Long
        Dim blnSucesso As Boolean

        Dim strHorariosAcesso As String
        Dim strHorariosDesbloqueados As String

        strHorariosAcesso = ""
        strHorariosDesbloqueados = ""

        EnviarGrupoAcessoHorarios = 0

        If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then

            If (BaseAccessCronos <> "" Or BaseSqlCronos <> "") Then

                'Ler o grupo Horario Acesso
                lngGrupoHorarioAcesso = LerCampoTabela("sisConfiguracaoRelogios", "GrupoHorarioAcesso", "TipoRelogio=" & intIdRelogio, 1)

                'Ler a string dos horários de acesso da BD sisConfiguracaoRelogios
                strHorariosAcesso = LerCampoTabela("sisConfiguracaoRelogios", "HorariosAcesso", "TipoRelogio=" & intIdRelogio, "")

                blnSucesso = CZKEM1.SetGroupTZStr(Num_Relogio, lngGrupoHorarioAcesso, strHorariosAcesso)

                If blnSucesso Then
                    EnviarGrupoAcessoHorarios = 1
                End If

                'Ler a string dos horários desbloqueados da BD sisConfiguracaoRelogios
                strHorariosDesbloqueados = LerCampoTabela("sisConfiguracaoRelogios", "HorariosDesbloqueados", "TipoRelogio=" & intIdRelogio, "")

                blnSucesso = CZKEM1.SetUnlockGroups(Num_Relogio, strHorariosDesbloqueados)

                If blnSucesso Then
                    EnviarGrupoAcessoHorarios = 2
                End If

                ' Runs whether or not the two Set calls succeeded, so the device reloads its data
                ' after any attempted change.
                CZKEM1.RefreshData(Num_Relogio)
            End If

        End If

        Exit Function

Err_EnviarGrupoAcessoHorarios:

        Return -1

    End Function


End Class
