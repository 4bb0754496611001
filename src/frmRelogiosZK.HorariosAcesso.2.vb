' Manages time-clock devices through the CZKEM1 object: it deletes enrolled users, restarts a
' clock, moves a weekly time-zone schedule between a clock and a text file, copies group time
' zones and unlock combinations between a clock and the sisConfiguracaoRelogios table, and saves a
' user's data into Pessoal, Objectos and ConversaoNumCartaoNumEmp. Each device method first calls
' iniciarComunicacaoRelogioZK and stops if that fails. The methods share form-level settings:
' BaseAccessCronos/BaseSqlCronos choose database work, FicheiroTXT names the text file,
' strModeloRelogio picks the delete call, intIdRelogio selects the configuration row and MsgOk = 2
' enables message boxes. The text file written by lerHorarioAcessoParaFicheiro is in the format
' that EnviarHorarioAcessoParaRelogio parses back.
Imports WelnoLia.LordaVex
Imports WelnoLia.LordaVex.FuncoesWeb
Imports WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB

Partial Public Class frmRelogiosZK
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Returns the number of users deleted on the clock. It returns -1 if the connection fails, -2
    ''' if neither a database nor FicheiroTXT is set, and -9 if any runtime error reaches TrataErro.
    ''' Users come from the database when one is configured; otherwise they come from the text files
    ''' listed through FicheiroTXT.
    ''' </summary>
    Public Function EliminarUtilizadorRelogioZK(strEndereco As String, Num_Relogio As Byte, intBaud_Rate As Int64) As Int64
        On Error GoTo TrataErro

        Dim strLinhas() As String
        Dim strMatriz(,) As String
        Dim rsUtilizadores As New DataTable
        Dim MachineNumber As Long
        Dim lngUserID As Long
        Dim lngEventoLigacao As Long
        Dim lngResposta As Long
        Dim bIsCorreto As Boolean
        Dim j As Integer

        ' Gives 101 slots for file paths; the file loop below stops at the first empty slot.
        ReDim strLinhas(100)
        ReDim strMatriz(4, 4)

        Dim strIdLinha As String
        Dim strLista() As String
        Dim strDivisor As String
        strDivisor = ","

        ' Inicialização
        EliminarUtilizadorRelogioZK = 0

        ' Conecta ao relógio
        If Not iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then
            EliminarUtilizadorRelogioZK = -1
            Exit Function
        End If

        Dim strSQL As String
        Dim MyStreamReader As IO.StreamReader
        Dim strMyLine As String

        ' eliminar utilizadores do relógio
        If BaseAccessCronos <> "" Or BaseSqlCronos <> "" Then

            ' encontra evento da ligação disparador
            strSQL = "Select sisEventos.Contador From sisEventos Where sisEventos.TipoEvento=20 And (sisEventos.Status Is Null Or sisEventos.Status<>1)"
            ' Concatenating with "" and applying Val turns a missing row or a Null into 0, which
            ' turns off both the per-user event logging and the closing status update.
            lngEventoLigacao = Val(FastExecScalar(strSQL) & "")

            strSQL = "" & _
            "SELECT Pessoal.NumeroEmpregado, ConversaoNumCartaoNumEmp.NumeroRelogio, ConversaoNumCartaoNumEmp.NumeroCartaoPonto " & _
            "FROM Pessoal INNER JOIN ConversaoNumCartaoNumEmp ON Pessoal.NumeroEmpregado = ConversaoNumCartaoNumEmp.NumeroEmpregado " & _
            "Where Not ConversaoNumCartaoNumEmp.NumeroCartaoPonto Is Null And Pessoal.Processar<>0 " & _
            "ORDER BY ConversaoNumCartaoNumEmp.NumeroCartaoPonto"
            ' Selects every employee marked for processing that has a card number, ordered by card
            ' number; the card number, not the employee number, is used as the user id on the
            ' clock.
            rsUtilizadores = FastExecReader(strSQL)
            If MsgOk = 2 Then MsgBox("Início da eliminação de utilizadores do relógio nº " & Num_Relogio)
            For j = 0 To rsUtilizadores.Rows.Count - 1

                ' grava dados
                MachineNumber = rsUtilizadores.Rows(j)("NumeroCartaoPonto")
                ' The same constant is passed as the last argument of both delete calls below, in
                ' both the database and the file branches.
                lngUserID = 12

                ' Models ZK_C and ZK_Face take the user id as a string, and every other model
                ' takes a number. Str adds a leading space for positive numbers and Trim removes
                ' it, so 1234 becomes "1234".
                If strModeloRelogio = "ZK_C" Or _
                   strModeloRelogio = "ZK_Face" Then
                    bIsCorreto = CZKEM1.SSR_DeleteEnrollData(Num_Relogio, Trim(Str(MachineNumber)), lngUserID)
                Else
                    bIsCorreto = CZKEM1.DeleteEnrollData(Num_Relogio, MachineNumber, 1, lngUserID)
                End If

                If bIsCorreto Then
                    ' Only successful deletions are counted. A failure shows a message only when
                    ' MsgOk is 2, and the loop goes on with the next user.
                    EliminarUtilizadorRelogioZK = EliminarUtilizadorRelogioZK + 1

                    'grava na base de dados
                    If lngEventoLigacao > 0 Then
                        ' Links the deleted employee to the pending event so the event records
                        ' which users were removed.
                        strSQL = "Insert Into sisEventosPessoal(Evento, NumeroEmpregado) Values(" & lngEventoLigacao & ", " & rsUtilizadores.Rows(j)("NumeroEmpregado") & ")"
                        lngResposta = FastExecNonQuery(strSQL)
                    End If

                Else
                    If MsgOk = 2 Then MsgBox("Erro ao eliminar utilizador nº " & MachineNumber & " para o relógio nº " & Num_Relogio)
                End If
            Next
            rsUtilizadores.Clear()

            ' eliminar contador de eventos da ligação
            If lngEventoLigacao > 0 Then
                ' Setting Status to 1 excludes this event from the selection query, so a later run
                ' does not reuse it.
                strSQL = "Update sisEventos Set sisEventos.Status=1 Where Contador=" & lngEventoLigacao
                lngResposta = FastExecNonQuery(strSQL)
            End If


        Else

            ' ler linhas do ficheiro
            If FicheiroTXT <> "" Then
                ' The entries of strLinhas are later opened as file paths, one StreamReader per
                ' entry.
                RecolhaDados.VerFicheiros(FicheiroTXT, strLinhas, False)
            Else
                EliminarUtilizadorRelogioZK = -2
                Exit Function
            End If

            ' ler ficheiros
            j = 0
            Do While strLinhas(j) <> ""

                MyStreamReader = New IO.StreamReader(strLinhas(j))
                Do While Not MyStreamReader.EndOfStream
                    strMyLine = MyStreamReader.ReadLine
                    strIdLinha = strMyLine

                    ' A line is used only when it is non-empty and contains a comma. The second
                    ' field is the user number, for example "A,1234,x" gives 1234. A field that is
                    ' not numeric gives 0 through Val, and a line with no field after the comma
                    ' raises an error that ends in TrataErro.
                    If strIdLinha > "" And InStr(1, strIdLinha, strDivisor) <> 0 Then
                        strLista = Split(strIdLinha, strDivisor)

                        ' grava dados
                        MachineNumber = CLng(Val(strLista(1)))
                        lngUserID = 12

                        If strModeloRelogio = "ZK_C" Or _
                           strModeloRelogio = "ZK_Face" Then
                            bIsCorreto = CZKEM1.SSR_DeleteEnrollData(Num_Relogio, Trim(Str(MachineNumber)), lngUserID)
                        Else
                            bIsCorreto = CZKEM1.DeleteEnrollData(Num_Relogio, MachineNumber, 1, lngUserID)
                        End If

                        If bIsCorreto Then
                            ' This branch has no database, so successful deletions are counted but
                            ' nothing is logged in sisEventosPessoal.
                            EliminarUtilizadorRelogioZK = EliminarUtilizadorRelogioZK + 1
                        Else
                            If MsgOk = 2 Then MsgBox("Erro ao eliminar utilizador nº " & MachineNumber & " para o relógio nº " & Num_Relogio)
                        End If
                    End If
                Loop
                MyStreamReader.Dispose()
                j = j + 1
            Loop
        End If

        Exit Function

TrataErro:
        ' Closes a reader left open by an error in the middle of a file, then appends the error to
        ' ErrosWS.txt in the application directory.
        If MyStreamReader IsNot Nothing Then MyStreamReader.Dispose()
        Call GravaLinha(Principal.DirectoriaAplicacao & "\ErrosWS.txt", Now & " Erro ao eliminar utilizador Relógio nº " & Num_Relogio & " IP: " & strEndereco & " - " & Err.Number & ": " & Err.Description)
        EliminarUtilizadorRelogioZK = -9
    End Function
    ''' <summary>
    ''' Restarts the clock and returns the result of RestartDevice, or False if the connection
    ''' fails. The address and baud rate are the strEndereco and intBaud_Rate declared outside this
    ''' method, because only the clock number is passed in.
    ''' </summary>
    Public Function InicializarRelogio(Num_Relogio As Byte) As Boolean
        ' inicialização
        InicializarRelogio = False

        ' Conecta ao relógio
        If Not iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then Exit Function

        InicializarRelogio = CZKEM1.RestartDevice(Num_Relogio)
    End Function
    ''' <summary>
    ''' Returns 1 after writing the schedule to FicheiroTXT, -1 if the connection fails, and 0 if
    ''' FicheiroTXT is empty or the clock read fails.
    ''' </summary>
    Public Function lerHorarioAcessoParaFicheiro(strEndereco As String, Num_Relogio As Byte, intBaud_Rate As Int64) As Int64

        Dim bIsCorreto As Boolean
        Dim lngLastError As Long
        Dim lngHorarioAcesso As Long
        Dim strHorario As String
        Dim strLinha As String
        Dim intDia As Integer

        strHorario = ""

        ' inicializacao
        lerHorarioAcessoParaFicheiro = 0

        ' Conecta ao relógio?
        If Not iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then
            lerHorarioAcessoParaFicheiro = -1
            Exit Function
        End If

        '--------------------leitura---------------------------
        If FicheiroTXT <> "" Then
            ' ler horários
            lngHorarioAcesso = Principal.lngHorarioAcesso
            ' Reads the time zone numbered Principal.lngHorarioAcesso. The string holds 8 digits
            ' per day (start HHMM followed by end HHMM) for seven days in a row.
            bIsCorreto = CZKEM1.GetTZInfo(Num_Relogio, lngHorarioAcesso, strHorario)
            If bIsCorreto Then
                lerHorarioAcessoParaFicheiro = 1
                For intDia = 0 To 6
                    ' For day index 1, positions 9–16 of the string are read. "08001730" in those
                    ' positions produces the day name followed by "08:00 - 17:30".
                    strLinha = FuncoesWeb.DiaDaSemana(intDia + 1) & " " & Mid(strHorario, intDia * 8 + 1, 2) & ":" & Mid(strHorario, intDia * 8 + 1 + 2, 2) & " - " & Mid(strHorario, intDia * 8 + 1 + 4, 2) & ":" & Mid(strHorario, intDia * 8 + 1 + 4 + 2, 2)
                    GravaLinha(FicheiroTXT, strLinha)
                Next
            Else
                CZKEM1.GetLastError(lngLastError)
            End If
        End If

    End Function
    ''' <summary>
    ''' Builds a time-zone string from the lines of FicheiroTXT and sends it to the clock. It
    ''' returns 1 on success, -1 if the connection fails, and 0 if there is no database, the file
    ''' yields no hours, or the clock rejects the data.
    ''' </summary>
    Public Function EnviarHorarioAcessoParaRelogio(strEndereco As String, Num_Relogio As Byte, intBaud_Rate As Int64) As Int64

        Dim bIsCorreto As Boolean
        Dim lngLastError As Long
        Dim lngHorarioAcesso As Long
        Dim strLinha2 As String
        Dim strLista() As String
        Dim strDivisor As String
        Dim strHoras As String

        strHoras = ""

        ' inicializacao
        EnviarHorarioAcessoParaRelogio = 0

        ' Conecta ao relógio?
        If Not iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then
            EnviarHorarioAcessoParaRelogio = -1
            Exit Function
        End If


        If BaseAccessCronos <> "" Or BaseSqlCronos <> "" Then

            If FicheiroTXT <> "" Then
                ' Abrir ficheiro
                lngHorarioAcesso = Principal.lngHorarioAcesso
                strDivisor = "-"
                Dim strMyLine As String
                ' Using closes the reader even if a line raises an error.
                Using MyStreamReader As New IO.StreamReader(FicheiroTXT)

                    Do While Not MyStreamReader.EndOfStream
                        strMyLine = MyStreamReader.ReadLine
                        strLinha2 = strMyLine
                        If strLinha2 > "" Then
                            ' tratar linha
                            strLinha2 = Mid(strLinha2, 5)
                            If strLinha2 > "" And InStr(1, strLinha2, strDivisor) <> 0 Then
                                strLista = Split(strLinha2, strDivisor)
                                ' Removes the colons and spaces from each side of the "-" and
                                ' appends both parts. "08:00 - 17:30" adds "08001730", so seven
                                ' lines rebuild the 56-character string that GetTZInfo returns.
                                strHoras = strHoras & LTrim(Trim(Replace(strLista(0), ":", ""))) & LTrim(Trim(Replace(strLista(1), ":", "")))
                            End If
                        End If
                    Loop
                End Using
            End If

            If strHoras <> "" Then
                ' lngHorarioAcesso is assigned only inside the FicheiroTXT branch; the call is
                ' reached only when that branch produced hours.
                bIsCorreto = CZKEM1.SetTZInfo(Num_Relogio, lngHorarioAcesso, strHoras)
                If bIsCorreto Then
                    EnviarHorarioAcessoParaRelogio = 1
                Else
                    CZKEM1.GetLastError(lngLastError)
                End If
            End If
        Else
            ' Without a database nothing is sent, and the function keeps the value 0.
            If MsgOk = 2 Then MsgBox("Erro ao ligar a base de dados: " & IIf(BaseAccessCronos <> "", BaseAccessCronos, IIf(BaseSqlCronos <> "", BaseSqlCronos, "")))
            Exit Function
        End If

    End Function
    ''' <summary>
    ''' Copies the clock's group time zones and unlock combinations into the sisConfiguracaoRelogios
    ''' row for intIdRelogio. It returns 0 when nothing was read or no database is set, 1 when only
    ''' the group read succeeded, 2 when the unlock read succeeded, and -1 on any runtime error.
    ''' </summary>
    Public Function LerGrupoAcessoHorarios(strEndereco As String, Num_Relogio As Byte, intBaud_Rate As Int64) As Integer
        On Error GoTo TrataErro

        Dim lngGrupoHorarioAcesso As Long

        Dim bIsCorreto As Boolean
        Dim strHOrariosAcesso As String
        Dim strHorariosDesbloqueados As String

        strHOrariosAcesso = ""
        strHorariosDesbloqueados = ""

        ' inicializacao
        LerGrupoAcessoHorarios = 0

        ' Conecta ao relógio
        If Not iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then Exit Function

        '------------------------------leitura---------------------------------
        ' Reading group timezones
        ' GetGroupTZStr(ByVal iMachineNumber As Long, ByVal iGrpID As Long, ByRef sValue As String) As Boolean
        ' iMachineNumber --the serial number of the Access Control device ;
        ' iGrpID --the trigger group<1-99>;
        ' sValue --the  timezone 1 to timezone 5.Each timezone value corresponds to the index (decimal) of its table.
        If BaseAccessCronos <> "" Or BaseSqlCronos <> "" Then
            ' The group number comes from the configuration row whose TipoRelogio equals
            ' intIdRelogio.
            lngGrupoHorarioAcesso = LerCampoTabela("sisConfiguracaoRelogios", "GrupoHorarioAcesso", "TipoRelogio=" & intIdRelogio, 1)
            bIsCorreto = CZKEM1.GetGroupTZStr(Num_Relogio, lngGrupoHorarioAcesso, strHOrariosAcesso)
            If bIsCorreto Then
                LerGrupoAcessoHorarios = 1
                ' Stores the string exactly as the clock returned it, in the column that
                ' EnviarGrupoAcessoHorarios later sends back.
                AlteraCampoTabela("sisConfiguracaoRelogios", "HorariosAcesso", strHOrariosAcesso, "TipoRelogio=" & intIdRelogio)
            End If

            '------------------------------leitura---------------------------------
            ' Reading trigger groups combinations
            ' GetUnlockGroups(ByVal iMachineNumber As Long, ByRef sGroup As String) As Boolean
            ' iMachineNumber --the serial number of the Access Control device ;
            ' sValue --the trigger groups combinations(decimal),For instance: sValue = "12" ,meaning
            '	combine group1 and group2 to be unlocked at the same time,other combination are similar.
            '	If sValue="0", to delete the combination of  unlock.
            ' The value of 1-9 represents 1-9 groups,The values of 10-11 represent opening auxiliary output 1-2.
            bIsCorreto = CZKEM1.GetUnlockGroups(Num_Relogio, strHorariosDesbloqueados)
            If bIsCorreto Then
                ' This value replaces 1, so 2 does not show whether the group time-zone read
                ' succeeded.
                LerGrupoAcessoHorarios = 2
                AlteraCampoTabela("sisConfiguracaoRelogios", "HorariosDesbloqueados", strHorariosDesbloqueados, "TipoRelogio=" & intIdRelogio)
            End If
        End If
        Exit Function
TrataErro:

        LerGrupoAcessoHorarios = -1
    End Function
    ''' <summary>
    ''' Sends the group time zones and unlock combinations stored for intIdRelogio to the clock.
    ''' Return values follow the same pattern as LerGrupoAcessoHorarios: 2 when the unlock set
    ''' succeeds, 1 when only the group set succeeds, 0 otherwise, and -1 on a runtime error.
    ''' </summary>
    Public Function EnviarGrupoAcessoHorarios(strEndereco As String, Num_Relogio As Byte, intBaud_Rate As Int64) As Integer
        On Error GoTo TrataErro

        Dim lngGrupoHorarioAcesso As Long

        Dim bIsCorreto As Boolean
        Dim strHorariosAcesso As String
        Dim strHorariosDesbloqueados As String

        ' inicializacao
        EnviarGrupoAcessoHorarios = 0

        ' Conecta ao relógio
        If Not iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then Exit Function


        If BaseAccessCronos <> "" Or BaseSqlCronos <> "" Then
            lngGrupoHorarioAcesso = LerCampoTabela("sisConfiguracaoRelogios", "GrupoHorarioAcesso", "TipoRelogio=" & intIdRelogio, 1)
            ' Reads the same columns that LerGrupoAcessoHorarios writes, so reading from one clock
            ' and sending to another copies its configuration.
            strHorariosAcesso = LerCampoTabela("sisConfiguracaoRelogios", "HorariosAcesso", "TipoRelogio=" & intIdRelogio, "")

            'ZKC400 ZKICE100 must be set SetGroupTZStr first then SetUserTZStr
            bIsCorreto = CZKEM1.SetGroupTZStr(Num_Relogio, lngGrupoHorarioAcesso, strHorariosAcesso)
            If bIsCorreto Then
                EnviarGrupoAcessoHorarios = 1
            End If
            '------------------------------escrita---------------------------------
            'SetUnlockGroups
            '
            'Summary: Set trigger groups combinations
            '
            'Parameters:
            '	iMachineNumber -- the serial number of the Access Control device ;
            '	sValue -- the trigger groups combinations(decimal),For instance: sValue = "12" ,meaning
            '		combine group1 and group2 to be unlocked at the same time,other combination are similar.
            '		If sValue="0", to delete the combination of  unlock.
            '
            'The value of 1-9 represents 1-9 groups,The values of 10-11 represent opening auxiliary output 1-2.
            '
            'Returns:
            '	value is True if succeed,otherwise it is False.
            strHorariosDesbloqueados = LerCampoTabela("sisConfiguracaoRelogios", "HorariosDesbloqueados", "TipoRelogio=" & intIdRelogio, "")
            bIsCorreto = CZKEM1.SetUnlockGroups(Num_Relogio, strHorariosDesbloqueados)
            If bIsCorreto Then
                EnviarGrupoAcessoHorarios = 2
            End If
            ' Runs after both set calls whether or not either one succeeded.
            CZKEM1.RefreshData(Num_Relogio)
        End If
        Exit Function
TrataErro:

        ' Errors here return -1 without writing to the error log.
        EnviarGrupoAcessoHorarios = -1
    End Function
    ''' <summary>
    ''' Saves a clock user into the database. If the employee already exists on this clock, it
    ''' updates the object's name and inserts or updates the card row; otherwise it creates the
    ''' employee, the object and the card row. It returns True on success; an error is logged, and
    ''' the result is left at the default for a function with no declared type, which is Nothing.
    ''' </summary>
    Public Function gravarDadosUtilizador(intNumeroRelogio As Integer, lngNumeroEmpregado As Long, strNome As String, strPassWord As String, lngTipoUtilizador As Long, dblActivo As Boolean, strCodigoTag As String, _
                                          lngGrupoHorarioAcesso As Long, strHorariosAcesso As String)
        On Error GoTo TrataErro

        Dim strSQL As String
        Dim rsDados As New DataTable
        Dim strMatriz(8, 8) As String
        Dim lngResposta As Long
        Dim lngIdObjecto As Long
        Dim MachineNumber As Long

        strSQL = "" & _
        "SELECT Pessoal.NumeroEmpregado, Pessoal.IdObjecto, Objectos.Descricao As NomeAbreviado, ConversaoNumCartaoNumEmp.NumeroRelogio, ConversaoNumCartaoNumEmp.NumeroCartaoPonto, ConversaoNumCartaoNumEmp.CodigoCartao, ConversaoNumCartaoNumEmp.SenhaRelogio, ConversaoNumCartaoNumEmp.SenhaNumCartaoRelogio, ConversaoNumCartaoNumEmp.TipoUtilizador, ConversaoNumCartaoNumEmp.Activo, ConversaoNumCartaoNumEmp.GrupoHorarioAcesso, ConversaoNumCartaoNumEmp.HorariosAcesso " & _
        "FROM (Pessoal INNER JOIN Objectos ON Pessoal.IdObjecto = Objectos.IdObjecto) INNER JOIN ConversaoNumCartaoNumEmp ON Pessoal.NumeroEmpregado = ConversaoNumCartaoNumEmp.NumeroEmpregado " & _
        "Where Objectos.TipoObjecto=" & 40 & " And ConversaoNumCartaoNumEmp.NumeroRelogio=" & intNumeroRelogio & " And (Pessoal.NumeroEmpregado=" & lngNumeroEmpregado & " Or ConversaoNumCartaoNumEmp.NumeroCartaoPonto=" & lngNumeroEmpregado & ") " & _
        "ORDER BY Pessoal.NumeroEmpregado"

        ' The query matches lngNumeroEmpregado against both the employee number and the card
        ' number on the given clock, so it can return more than one row. Only the first row is
        ' used.
        rsDados = FastExecReader(strSQL)

        ' pode resultar no mesmo utilizador com mais que um NumeroCartaoPonto
        If rsDados.Rows.Count > 0 Then

            lngIdObjecto = rsDados.Rows(0)("IdObjecto")

            ' When the matched row has no card number, the employee number is used as the card
            ' key.
            If IsDBNull(rsDados.Rows(0)("NumeroCartaoPonto")) Then
                MachineNumber = lngNumeroEmpregado
            Else
                MachineNumber = rsDados.Rows(0)("NumeroCartaoPonto")
            End If

            ' modificar nome do objecto, se necessário
            strSQL = "Update Objectos Set Objectos.Descricao='" & Replace(strNome, "'", "''") & "' Where Objectos.TipoObjecto=" & 40 & " And Objectos.IdObjecto=" & lngIdObjecto
            lngResposta = FastExecNonQuery(strSQL)

            ' introduzir registo em ConversaoNumCartaoNumEmp
            strSQL = "Select ConversaoNumCartaoNumEmp.NumeroCartaoPonto From ConversaoNumCartaoNumEmp Where ConversaoNumCartaoNumEmp.NumeroCartaoPonto=" & MachineNumber
            ' Inserts the card row when no row with this card number exists yet; otherwise it
            ' updates that row.
            If (FastExecScalar(strSQL) & "") = "" Then
                ' The password column is included only when a password is given, and the tag
                ' column only when the tag is not "0". Activo is stored as -1 or 0, so an active
                ' user with password "12" and tag "0" writes SenhaRelogio but not CodigoCartao.
                strSQL = "Insert Into ConversaoNumCartaoNumEmp(NumeroCartaoPonto, TipoUtilizador, Activo" & IIf(strPassWord <> "", ", SenhaRelogio", "") & IIf(strCodigoTag <> "0", ", CodigoCartao", "") & ") Values(" & MachineNumber & ", " & lngTipoUtilizador & ", " & IIf(dblActivo, -1, 0) & IIf(strPassWord <> "", ", '" & Replace(strPassWord, "'", "''") & "'", "") & IIf(strCodigoTag <> "0", ", '" & Replace(strCodigoTag, "'", "''") & "'", "") & ")"
                lngResposta = FastExecNonQuery(strSQL)
            Else
                strSQL = "Update ConversaoNumCartaoNumEmp Set TipoUtilizador=" & lngTipoUtilizador & ", Activo=" & IIf(dblActivo, -1, 0) & IIf(strPassWord <> "", ", SenhaRelogio='" & Replace(strPassWord, "'", "''") & "'", "") & IIf(strCodigoTag <> "0", ", CodigoCartao='" & Replace(strCodigoTag, "'", "''") & "'", "") & " Where ConversaoNumCartaoNumEmp.NumeroCartaoPonto=" & MachineNumber
                lngResposta = FastExecNonQuery(strSQL)
            End If
        Else
            ' introduzir novo empregado e novo cartão
            strMatriz(0, 0) = "NumeroEmpregado"
            strMatriz(0, 1) = lngNumeroEmpregado
            strMatriz(1, 0) = "Nome"
            ' An empty name is replaced by the number followed by " N/Definido". LTrim removes the
            ' space that Str adds, so 57 gives "57 N/Definido".
            strMatriz(1, 1) = "'" & IIf(strNome <> "", Replace(strNome, "'", "''"), LTrim(Str(lngNumeroEmpregado)) & " N/Definido") & "'"
            ' Pessoal is inserted only when the employee number is not already there; the object
            ' is created in either case.
            If FastExecScalar("Select Pessoal.NumeroEmpregado From Pessoal Where Pessoal.NumeroEmpregado=" & lngNumeroEmpregado) & "" = "" Then
                Call LordaVex.FuncoesWeb.InserirNovoRegisto("Pessoal", strMatriz, False, False)
            End If

            ' modificar directório, configuração (verificação necessária 29/07/2010)
            Call FuncoesWeb.CriaObjecto(40, strNome, "Pessoal", "NumeroEmpregado=" & lngNumeroEmpregado, "", 0, True)

            ' Rows 0 and 1 of strMatriz are overwritten for the card row, and the card number is
            ' set equal to the employee number.
            strMatriz(0, 0) = "NumeroRelogio"
            strMatriz(0, 1) = intNumeroRelogio
            strMatriz(1, 0) = "NumeroCartaoPonto"
            strMatriz(1, 1) = lngNumeroEmpregado
            strMatriz(2, 0) = "NumeroEmpregado"
            strMatriz(2, 1) = lngNumeroEmpregado
            strMatriz(3, 0) = "SenhaRelogio"
            strMatriz(3, 1) = "'" & Replace(strPassWord, "'", "''") & "'"
            strMatriz(4, 0) = "TipoUtilizador"
            strMatriz(4, 1) = lngTipoUtilizador
            strMatriz(5, 0) = "Activo"
            strMatriz(5, 1) = IIf(dblActivo, -1, 0)
            strMatriz(6, 0) = "CodigoCartao"
            strMatriz(6, 1) = "'" & Replace(strCodigoTag, "'", "''") & "'"
            ' The group and schedule parameters are used only in this new-employee branch. Rows 7
            ' and 8 stay empty when the group is 0 or the schedules string is empty.
            If lngGrupoHorarioAcesso <> 0 Then
                strMatriz(7, 0) = "GrupoHorarioAcesso"
                strMatriz(7, 1) = lngGrupoHorarioAcesso
            End If
            If strHorariosAcesso <> "" Then
                strMatriz(8, 0) = "HorariosAcesso"
                strMatriz(8, 1) = "'" & Replace(strHorariosAcesso, "'", "''") & "'"
            End If

            Call LordaVex.FuncoesWeb.InserirNovoRegisto("ConversaoNumCartaoNumEmp", strMatriz, False, False)

        End If

        Return True
TrataErro:
        ' This log path is relative, so it resolves against the current directory and not against
        ' Principal.DirectoriaAplicacao, which EliminarUtilizadorRelogioZK uses.
        Call GravaLinha(".\ErrosWS.txt", "Erro ao gravar dados utilizador na base dados Cronos")
    End Function
End Class
