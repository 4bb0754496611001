' Sends employee user records to a ZK time clock and returns how many users the clock accepted.
' The records come from the database or from delimited text files. Communication is opened first.
' The database source is used when either database path is set, then the text file source, and
' otherwise the function returns -2. Each user is written with the SDK call that matches the clock
' model, and the card number is set just before that write. Successful database sends are recorded
' against a pending send event, which is closed at the end; the device is refreshed and enabled
' after either source and again in the error handler.
Imports WelnoLia.Principal
Imports WelnoLia.RecolhaDados
Imports WelnoLia.LordaVex.FuncoesWeb
Imports WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB

Partial Public Class frmRelogiosZK
    Inherits System.Windows.Forms.Form

#Region "Métodos Novos"


#Region "ZK"
    ''' <summary>
    ''' Returns -1 when communication cannot start, -2 when neither a database nor a text file is
    ''' configured, -3 when the text file path does not exist, and otherwise the number of users the
    ''' clock accepted; Num_Relogio is the device number passed to the SDK calls.
    ''' </summary>
    Function enviarDadosUtilizadorRelogioZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long) As Long
        ' Any runtime error jumps to TrataErro, which refreshes and enables the clock and returns
        ' the partial count.
        On Error GoTo TrataErro

        Dim ActivoA As Boolean
        Dim NumEmp As Long
        Dim Tuser As New DataTable
        Dim Record() As String

        Dim CodigoCartao As String
        Dim Horarios As String
        Dim TipoUtilizador As Long

        Dim Actualizado As Boolean
        Dim Nome As String = ""
        Dim pass As String = ""

        Dim Row As String

        Dim Var As String
        Dim Sql As String
        Dim Sql1 As String


        ' The short counters are reused: w holds the punch card number on the database path but
        ' the card-code column index on the file path, and T, H and o are column indices.
        Dim k As Long, l As Long, w As Long, p As Long, o As Long, grupo As Long
        Dim H As Long, T As Long

        Dim TrfEmp() As String
        Dim NumITrf As Long, NumLeitUt As Long

        Dim Evento As Long

        Const Tamanho = 100
        '// Rotina que permite o envio de dados do Pessoal(Utilizadores) para o Relógio
        CodigoCartao = ""
        Horarios = ""
        ' New String(Tamanho) gives 101 slots, indices 0 to 100; unfilled slots stay Nothing,
        ' which VB compares as equal to "" in the loop that walks them.
        TrfEmp = New String(Tamanho) {}

        Dim Sep As String = ","

        ' Only users written successfully are counted, and this count is the normal return value.
        NumLeitUt = 0
        l = Num_Relogio

        ' Log lines are written only when MsgLog is zero.
        If MsgLog = 0 Then
            GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", Now() & " Início Comunicação Relógio nº " & Num_Relogio & " IP: " & strEndereco)
        End If

        If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then
            If MsgLog = 0 Then
                GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", Now() & " Início Envio Dados p/ Relógio nº " & Num_Relogio & " IP: " & strEndereco)
            End If
            ' The database source takes priority whenever either the Access or the SQL Server path
            ' is set; the text file is read only when both are empty.
            If BaseAccessCronos <> "" Or BaseSqlCronos <> "" Then

                '// Selecciona Evento de envio de dados para identificar a operação e registar sucesso na tabela de eventos Pessoal já aprovados para envio
                Sql = "Select sisEventos.Contador From sisEventos Where sisEventos.TipoEvento=20 And (sisEventos.Status Is Null Or sisEventos.Status<>1)"
                ' Evento identifies the open send event (type 20, status not 1); when no positive
                ' value comes back, no per-employee rows are recorded and no event is closed.
                Evento = FastExecScalar(Sql)


                ' Only employees with a punch card number, marked for processing, and whose object
                ' has type 40 are selected, ordered by employee number.
                Sql = "SELECT Pessoal.NumeroEmpregado, Objectos.Descricao As NomeAbreviado, " & _
                "ConversaoNumCartaoNumEmp.NumeroRelogio, ConversaoNumCartaoNumEmp.NumeroCartaoPonto, " & _
                "ConversaoNumCartaoNumEmp.CodigoCartao, ConversaoNumCartaoNumEmp.SenhaRelogio, " & _
                "ConversaoNumCartaoNumEmp.SenhaNumCartaoRelogio, " & _
                "ConversaoNumCartaoNumEmp.TipoUtilizador, ConversaoNumCartaoNumEmp.Activo, " & _
                "ConversaoNumCartaoNumEmp.GrupoHorarioAcesso, ConversaoNumCartaoNumEmp.HorariosAcesso " & _
                "FROM (Pessoal INNER JOIN Objectos ON Pessoal.IdObjecto = Objectos.IdObjecto) INNER JOIN " & _
                "ConversaoNumCartaoNumEmp ON Pessoal.NumeroEmpregado = " & _
                "ConversaoNumCartaoNumEmp.NumeroEmpregado Where Not ConversaoNumCartaoNumEmp.NumeroCartaoPonto Is Null And Pessoal.Processar<>0 And Objectos.TipoObjecto=" & 40 & " ORDER BY Pessoal.NumeroEmpregado"

                Tuser = FastExecReader(Sql)

                ' Message boxes appear only when MsgOk is 2.
                If MsgOk = 2 Then
                    MsgBox("Início do envio de dados para o relógio nº " & Num_Relogio)
                End If

                NumEmp = 0
                For k = 0 To Tuser.Rows.Count - 1
                    '// Leio os dados dos utilizadores e envio para os relógio
                    NumEmp = Tuser.Rows(k)("NumeroEmpregado")
                    ' The punch card number, not the employee number, becomes the user ID on the
                    ' clock; the employee number is used only for the event log.
                    w = Tuser.Rows(k)("NumeroCartaoPonto")

                    If Not IsDBNull(Tuser.Rows(k)("NomeAbreviado")) Then
                        Nome = Tuser.Rows(k)("NomeAbreviado")
                    Else
                        Nome = ""
                    End If

                    If Not IsDBNull(Tuser.Rows(k)("SenhaRelogio")) Then
                        pass = Tuser.Rows(k)("SenhaRelogio")
                    Else
                        pass = ""
                    End If
                    If Not IsDBNull(Tuser.Rows(k)("TipoUtilizador")) Then
                        TipoUtilizador = Tuser.Rows(k)("TipoUtilizador")
                    Else
                        TipoUtilizador = 0
                    End If

                    If Not IsDBNull(Tuser.Rows(k)("Activo")) Then
                        ActivoA = Tuser.Rows(k)("Activo")
                    Else
                        ' A null Activo counts as enabled, while the other null fields fall back
                        ' to empty text or zero.
                        ActivoA = True
                    End If


                    If Not IsDBNull(Tuser.Rows(k)("CodigoCartao")) Then
                        CodigoCartao = Tuser.Rows(k)("CodigoCartao")
                    Else
                        CodigoCartao = ""
                    End If

                    If Not IsDBNull(Tuser.Rows(k)("GrupoHorarioAcesso")) Then
                        grupo = CLng(Tuser.Rows(k)("GrupoHorarioAcesso"))
                    Else
                        grupo = 0
                    End If

                    If Not IsDBNull(Tuser.Rows(k)("HorariosAcesso")) Then
                        Horarios = Tuser.Rows(k)("HorariosAcesso")
                    Else
                        Horarios = ""
                    End If


                    ' These three models take the user ID as text through SSR_SetUserInfo and
                    ' receive no group or time zone; other models use the numeric SetUserInfo
                    ' followed by group and time zone calls.
                    If strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face" Or strModeloRelogio = "ZK_EFace10" Then
                        ' The card number is set before the user write so that the following call
                        ' stores it with that user.
                        If CodigoCartao <> "" Then CZKEM1.SetStrCardNumber(CodigoCartao) '// Envio o número de Cartão, se o código de cartão é conhecido
                        ' Str on a positive number adds a leading space, which Trim removes; for w
                        ' = 123, Str gives " 123" and the ID sent is "123".
                        Actualizado = CZKEM1.SSR_SetUserInfo(Num_Relogio, Trim(Str(w)), Nome, pass, TipoUtilizador, ActivoA)
                    Else
                        '//Caso Contrário indico o Método antigo
                        If CodigoCartao <> "" Then CZKEM1.SetStrCardNumber(CodigoCartao) '// Envio o número de Cartão, se o código de cartão é conhecido

                        Actualizado = CZKEM1.SetUserInfo(Num_Relogio, w, Nome, pass, TipoUtilizador, ActivoA)
                        ' The group and the time zones are sent only when they are set, and their
                        ' results do not affect Actualizado.
                        If grupo <> 0 Then CZKEM1.SetUserGroup(Num_Relogio, w, grupo)
                        If Horarios <> "" Then CZKEM1.SetUserTZStr(Num_Relogio, w, Horarios)
                    End If

                    If Actualizado = True Then
                        '// Actualização com Sucesso
                        NumLeitUt = NumLeitUt + 1
                        '// Registo envio com Sucesso
                        If Evento > 0 Then
                            ' The existence check keeps a single row per event and employee, even
                            ' when the routine runs again while the same event is still open.
                            Sql1 = "Select sisEventosPessoal.NumeroEmpregado From sisEventosPessoal Where sisEventosPessoal.Evento=" & Evento & " And sisEventosPessoal.NumeroEmpregado=" + CStr(NumEmp)
                            If (FastExecScalar(Sql1) & "") = "" Then
                                Sql1 = "Insert Into sisEventosPessoal(Evento, NumeroEmpregado) Values(" & Evento & ", " & NumEmp & ")"
                                P = FastExecNonQuery(Sql1)
                            End If
                        End If
                    Else
                        '// Erro ao gravar no relógio
                        If MsgOk = 2 Then
                            MsgBox("Erro ao enviar dados do Empregado nº " & NumEmp & " para o relógio nº " & Num_Relogio)
                        End If
                    End If
                Next
                Tuser.Clear()

                ' After all writes the device data is refreshed and the device is enabled again;
                ' the file path does the same.
                CZKEM1.RefreshData(l)
                CZKEM1.EnableDevice(l, True)

                If Evento > 0 Then
                    ' Setting Status to 1 closes the event so the next run's query no longer
                    ' selects it; this happens even when some users failed.
                    Sql = "Update sisEventos Set sisEventos.Status=1 Where Contador=" & Evento
                    P = FastExecNonQuery(Sql)
                End If

                If MsgLog = 0 Then
                    GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", Now() & " Fim Envio Dados p/ Relógio nº " & Num_Relogio & " IP: " & strEndereco & " Utilizadores enviados: " & NumLeitUt & vbCrLf)
                End If
            Else
                If FicheiroTXT <> "" Then
                    '// Envia dados com base em informação guardada no ficheiro TXT.
                    NumITrf = 1 : T = 2 : H = 3 : o = 4 : w = 5

                    If FichSeparador <> "" Then
                        Sep = FichSeparador
                    Else
                        Sep = ","
                    End If

                    If Val(FichNumeroEmpregado) > 0 And Val(FichNome) > 0 And Val(FichCodigoCartao) > 0 And Val(FichTipoUtilizador) > 0 And Val(FichActivo) > 0 Then
                        ' The configured positions are one-based and are used only when all five
                        ' are set; for FichNumeroEmpregado = 1 the index becomes 0.
                        NumITrf = FichNumeroEmpregado - 1 : T = FichNome - 1 : H = FichTipoUtilizador - 1 : o = FichActivo - 1 : w = FichCodigoCartao - 1
                    End If

                    '// Lê o caminho do(s) Ficheiro(s) de Utilizadores
                    VerFicheiros(FicheiroTXT, TrfEmp, False)

                    ' The check runs against the configured path itself, after the file list was
                    ' read; a missing path makes the function return -3.
                    If Dir(FicheiroTXT) = "" Then
                        NumLeitUt = -3
                    Else
                        '// Processo cada ficheiro(s) separadamente
                        k = 0
                        ' Files are processed in list order until the first empty slot.
                        Do Until TrfEmp(k) = ""
                            Using objReader As New System.IO.StreamReader(TrfEmp(k))
                                Do While objReader.EndOfStream <> True
                                    Row = objReader.ReadLine()
                                    Var = Row
                                    ' Blank lines and lines without the separator are skipped.
                                    If Var > "" And InStr(1, Var, Sep) <> 0 Then
                                        Record = Split(Var, Sep)
                                        ' A line too short for the employee column, or with a
                                        ' non-numeric value there, gives NumEmp 0 and is skipped.
                                        If UBound(Record) >= NumITrf Then NumEmp = Val(Record(NumITrf)) Else NumEmp = 0
                                        If NumEmp > 0 And UBound(Record) >= T And UBound(Record) >= H And UBound(Record) >= o Then
                                            Nome = Record(T)
                                            TipoUtilizador = Val(Record(H))
                                            ' Only the exact text True or -1 marks the user
                                            ' active; any other value disables the user.
                                            If Record(o) = "True" Or Record(o) = "-1" Then ActivoA = True Else ActivoA = False
                                            ' The card code column is optional; a short line sends
                                            ' no card.
                                            If UBound(Record) >= w Then CodigoCartao = Record(w) Else CodigoCartao = ""

                                            ' On this path pass, grupo and Horarios keep their
                                            ' initial empty or zero values, so no password, group
                                            ' or time zone is sent; the employee number itself is
                                            ' the clock user ID.
                                            If strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face" Or strModeloRelogio = "ZK_EFace10" Then
                                                If CodigoCartao <> "" Then CZKEM1.SetStrCardNumber(CodigoCartao) '// Envio o número de Cartão, se o código de cartão é conhecido
                                                Actualizado = CZKEM1.SSR_SetUserInfo(Num_Relogio, Trim(Str(NumEmp)), Nome, pass, TipoUtilizador, ActivoA)
                                            Else
                                                '//Caso Contrário indico o Método antigo
                                                If CodigoCartao <> "" Then CZKEM1.SetStrCardNumber(CodigoCartao) '// Envio o número de Cartão, se o código de cartão é conhecido
                                                Actualizado = CZKEM1.SetUserInfo(Num_Relogio, NumEmp, Nome, pass, TipoUtilizador, ActivoA)
                                                If grupo <> 0 Then CZKEM1.SetUserGroup(Num_Relogio, NumEmp, grupo)
                                                If Horarios <> "" Then CZKEM1.SetUserTZStr(Num_Relogio, NumEmp, Horarios)
                                            End If

                                            ' Evento is never assigned on the file path, so it
                                            ' stays zero and no event rows are written.
                                            If Actualizado = True Then
                                                '// Actualização com Sucesso
                                                NumLeitUt = NumLeitUt + 1
                                                '// Registo envio com Sucesso
                                                If Evento > 0 Then
                                                    Sql1 = "Select sisEventosPessoal.NumeroEmpregado From sisEventosPessoal Where sisEventosPessoal.Evento=" & Evento & " And sisEventosPessoal.NumeroEmpregado=" + CStr(NumEmp)
                                                    If (FastExecScalar(Sql1) & "") = "" Then
                                                        Sql1 = "Insert Into sisEventosPessoal(Evento, NumeroEmpregado) Values(" & Evento & ", " & NumEmp & ")"
                                                        P = FastExecNonQuery(Sql1)
                                                    End If
                                                End If
                                            Else
                                                '// Erro ao gravar no relógio
                                                If MsgOk = 2 Then
                                                    MsgBox("Erro ao enviar dados do Empregado nº " & NumEmp & " para o relógio nº " & Num_Relogio)
                                                End If
                                            End If
                                        End If
                                    End If
                                Loop
                            End Using
                            k = k + 1
                        Loop
                    End If
                    CZKEM1.RefreshData(l)
                    CZKEM1.EnableDevice(l, True)
                    If MsgLog = 0 Then
                        GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", Now() & " Fim Envio Dados p/ Relógio nº " & Num_Relogio & " IP: " & strEndereco & " Utilizadores enviados: " & NumLeitUt & vbCrLf)
                    End If
                Else
                    Return -2
                End If
            End If
        Else
            enviarDadosUtilizadorRelogioZK = -1
            Exit Function
        End If

        ' A normal exit returns here, before the handler label.
        Return NumLeitUt
TrataErro:
        ' The handler writes to a file relative to the current directory, not to the application
        ' log.
        GravaLinha(".\ErrosWS.txt", "Erro ao enviar dados utilizador Relógio")
        ' Refresh and enable also run after an error, so users written before the failure are
        ' still applied.
        CZKEM1.RefreshData(Num_Relogio)
        CZKEM1.EnableDevice(Num_Relogio, True)

        ' The returned value counts users written before the error, so a caller cannot tell a
        ' failed run from a partial one by the value alone.
        Return NumLeitUt
    End Function

#End Region


#End Region


End Class
