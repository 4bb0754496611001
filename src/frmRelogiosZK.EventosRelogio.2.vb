' Reads access time zones from a ZK clock into local schedule tables, and turns each live
' attendance event into local, web-service and HTTP records. LerHorariosAcesso gathers the access
' numbers referenced in ConversaoNumCartaoNumEmp, reads each one from the clock through
' CZKEM1.GetTZInfo, and writes a Horarios row plus one HorariosPeriodos row per weekday.
' CZKEM1_OnAttTransactionEx runs in a fixed order. When CronosWeb is set it first resolves the
' employee through a SOAP client, then saves the punch locally according to IntOperacao, then
' forwards it to the service and to Enviar_obvolor, and finally appends a log line and updates the
' Dados0 and Dados1 boxes. The event handler and Enviar_obvolor show errors in a MsgBox only when
' MsgOk is 2, while Timer_Timer writes its error to ErrosWS.txt and sets sair.
Imports WelnoLia.LordaVex

Partial Public Class frmRelogiosZK
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns how many new schedules were created from the clock numbered Num_Relogio, or the
    ''' count reached so far if an error jumps to PROBLEMA.
    ''' </summary>
    Public Function LerHorariosAcesso(ByVal Num_Relogio As Byte) As Integer
        On Error GoTo PROBLEMA
        Dim j As Integer
        Dim ContPeriodo As Integer
        Dim VectorPeriodo() As String
        ' Slot n holds n when access number n is referenced by any employee; slots 1 to 20 are
        ' read later and slot 0 never is.
        Dim VectorHorarios(20) As String
        Dim HoraFim As String
        Dim HoraInicio As String
        Dim DiaSem As Integer
        Dim NumHorario As Integer
        Dim i As Integer
        Dim HorarioRegisto As Long
        Dim HorarioAcesso As Long
        Dim Dt As Date
        Dim q As String
        Dim buffer As String

        Dim rsHorariosAcesso As New DataTable
        LerHorariosAcesso = 0
        buffer = ""

        ' GROUP BY returns each distinct HorariosAcesso text once, so employees sharing the same
        ' list cost one pass.
        q = "SELECT ConversaoNumCartaoNumEmp.HorariosAcesso FROM ConversaoNumCartaoNumEmp Where Not ConversaoNumCartaoNumEmp.HorariosAcesso IS NUll Group BY ConversaoNumCartaoNumEmp.HorariosAcesso"
        rsHorariosAcesso = DAL.OLEDB.LigacaoFastOLEDB.FastExecReader(q)
        For i = 0 To rsHorariosAcesso.Rows.Count - 1
            ' A value such as "3:7" splits into "3" and "7" and marks slots 3 and 7; a number
            ' repeated across rows just rewrites the same slot. A number above 20 raises an
            ' out-of-range error, which ends the function through PROBLEMA with any rows already
            ' inserted left in place.
            VectorPeriodo = Split(rsHorariosAcesso.Rows(i)("HorariosAcesso"), ":")
            For ContPeriodo = 0 To UBound(VectorPeriodo)
                NumHorario = Val(VectorPeriodo(ContPeriodo))
                If NumHorario > 0 Then
                    VectorHorarios(NumHorario) = NumHorario
                End If
            Next
        Next
        rsHorariosAcesso.Clear()
        For i = 0 To 19
            ' i + 1 maps the loop 0 to 19 onto slots 1 to 20; unset slots convert to 0 and fail
            ' the next test.
            HorarioAcesso = VectorHorarios(i + 1)
            If HorarioAcesso > 0 Then
                ' Only access numbers with no Horarios row linked through IdHorarioAcesso are
                ' created, so running this again adds no duplicates. The row is written only after
                ' GetTZInfo succeeds, so if that read fails no row is created and a later run
                ' tries again.
                If WelnoLia.LordaVex.FuncoesWeb.LerCampoTabela("Horarios", "Horario", "IdHorarioAcesso=" & HorarioAcesso, 0) = 0 Then
                    If CZKEM1.GetTZInfo(Num_Relogio, HorarioAcesso, buffer) Then
                        ' The new schedule gets its own Horario key from ProximoNumero and keeps
                        ' the clock's number in IdHorarioAcesso, which is what the existence check
                        ' above looks up.
                        HorarioRegisto = WelnoLia.LordaVex.FuncoesWeb.ProximoNumero("Horario", "Horarios", 1, "", 0, 1)
                        q = "Insert Into Horarios(Horario, Descricao, TipoHorario, IdHorarioAcesso, Activo) Values(" & HorarioRegisto & ", 'Horário acesso nº " & HorarioAcesso & "', -2, " & HorarioAcesso & ", -1)"
                        DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(q)
                        For DiaSem = 0 To 6
                            j = DiaSem + 1
                            ' Each day uses 8 characters of buffer as two 4-character times, each
                            ' written as two characters, a colon and two more. For DiaSem 2 the
                            ' start is built from characters 17-18 and 19-20 and the end from
                            ' 21-22 and 23-24, and it is stored with DiaDeSemana 3 because j is
                            ' one-based.
                            HoraInicio = Mid(buffer, (DiaSem * 8) + 1, 2) & ":" & Mid(buffer, (DiaSem * 8) + 1 + 2, 2)
                            HoraFim = Mid(buffer, (DiaSem * 8) + 1 + 4, 2) & ":" & Mid(buffer, (DiaSem * 8) + 1 + 4 + 2, 2)
                            q = "Insert Into HorariosPeriodos(Horario, TipoPeriodo, " & _
                            "DiaDeSemana, HoraInicio, HoraFim) Values(" & HorarioRegisto & ", 1, " & j & ", '" & HoraInicio & "', '" & HoraFim & "')"
                            DAL.OLEDB.LigacaoFastOLEDB.FastExecNonQuery(q)
                        Next
                        LerHorariosAcesso = LerHorariosAcesso + 1
                    End If

                End If
            End If
        Next

        Exit Function
' Errors end the function silently, returning the count reached.
PROBLEMA:

    End Function

    Private Sub CZKEM1_OnFinger()

    End Sub

    Private Sub CZKEM1_OnVerify(ByVal iUserID As Integer)
        If iUserID <> -1 Then
        Else
        End If
    End Sub

    Private Sub CZKEM1_OnAttTransaction(ByVal iEnrollNumber As Integer, ByVal iIsInValid As Integer, ByVal iAttState As Integer, ByVal iVerifyMethod As Integer, ByVal iYear As Integer, ByVal iMonth As Integer, ByVal iDay As Integer, ByVal iHour As Integer, ByVal iMinute As Integer, ByVal iSecond As Integer)
    End Sub

''' <summary>
''' Handles one live punch from the clock. Any step may be skipped by configuration: web lookup and
''' sending need CronosWeb, local saving needs BaseAccessCronos, and the file log needs FicheiroTXT.
''' </summary>
Private Sub CZKEM1_OnAttTransactionEx(ByVal EnrollNumber As String, ByVal IsInValid As Long, ByVal AttState As Long, ByVal VerifyMethod As Long, ByVal Year As Long, ByVal Month As Long, ByVal Day As Long, ByVal Hour As Long, ByVal Minute As Long, ByVal Second As Long, ByVal WorkCode As Long)
        On Error GoTo PROBLEMA
        Dim strlog As String
        Dim VectorUser() As String
        Dim rsCursorR As New DataTable
        Dim strnomeuser As String
        Dim strUltimaRecolha As String
        Dim Dt As Date
        Dim rsDataHora As New DataTable
        Dim NewRow As DataRow
        Dim strNome As String = ""
        Dim strCampoInfo As String
        Dim strNumUserCronos As Long
        Dim flag_OnAttTransactionEx As Boolean
        Dim Find As Object = Nothing
        Dim ErrFind As Boolean
        Dim IdCliente As Integer
        Dim NumCampos As Integer = 40
        Dim strNumUser As Long
        Dim IsInValid1 As Long
        Dim AttState1 As Long
        Dim VerifyMethod1 As Long
        Dim WorkCode1 As Long
        Dim strNumCartao As String = ""
        Dim strCampoInfo0 As String
        Dim strCampoInfo1 As String
        Dim IdCliente_Refeicao As Integer
        Dim utenteRefeicao As Boolean
        Dim WorkCodeIni As Long
        Dim WorkCodeFim As Long
        Dim strObra As String
        Dim resultado_registo_refeicao As String
        Dim Url As String
        Dim resultado_registo As String = ""
        Dim EnviarPontoWeb As Boolean
        strUltimaRecolha = ""
        Find = Nothing
        ' Starts as the clock's enrollment number; a successful lookup replaces it with the
        ' employee number from NumeroEmpregado.
        strNumUser = EnrollNumber
        IsInValid1 = IsInValid
        AttState1 = AttState
        VerifyMethod1 = VerifyMethod
        WorkCode1 = WorkCode
        ' Seconds are fixed at 00, so the saved and sent time has minute precision, while the log
        ' and display text built later include Second.
        Dt = Year & "-" & FuncoesWeb.rshift(CStr(Month), "0", 2) & "-" & FuncoesWeb.rshift(CStr(Day), "0", 2) & " " & FuncoesWeb.rshift(CStr(Hour), "0", 2) & ":" & FuncoesWeb.rshift(CStr(Minute), "0", 2) & ":00"
        ' The service lookup runs only when CronosWeb is set. Any failure here goes to PROBLEMAWEB,
        ' which resumes at CONTINUARLOCAL, so that punch is still saved locally and logged.
        If CronosWeb <> "" Then
            On Error GoTo PROBLEMAWEB
            Url = CronosWeb & "/cronosservice.asmx?wsdl"
            Find = CreateObject("MSSOAP.SoapClient30")
            With Find
                .ClientProperty("ServerHTTPRequest") = True
                .mssoapinit(Url)
                .ConnectorProperty("EnableAutoProxy") = True
                strNumUser = .NumeroEmpregado(strNumUser)
                ' The reply is split on ";" with the external number first and the name second; a
                ' reply without a ";" raises an error that PROBLEMAWEB handles.
                strnomeuser = .LerCamposTabela("Pessoal", "NumeroExterno,Nome", "NumeroEmpregado=" & strNumUser)
                VectorUser = Split(strnomeuser, ";")
                strNumCartao = VectorUser(0)
                strNome = VectorUser(1)
                strUltimaRecolha = .LerCamposTabela("sisConfiguracaoGeral", "DataUltimaRecolha", "Codigo=1")
                ' Site module on and its card range: a work code in that range is a site punch.
                strObra = .LerCamposTabela("SisConfiguracaoGeral", "Aplicacao,NumeroCartaoObrasInicio,NumeroCartaoObrasFim", "Codigo=1")
                ' Without a clock id or site configuration, utenteRefeicao stays False and every
                ' punch is sent through InserirPonto.
                If intIdRelogio <> 0 And strObra <> "" Then
                    VectorUser = Split(strObra, ";")
                    utenteRefeicao = (InStr(VectorUser(0), "Obras") <> 0)
                    WorkCodeIni = Val(VectorUser(1))
                    WorkCodeFim = Val(VectorUser(2))
                End If
            End With
            ' dtDataUltimaRecolha changes only when the reply holds something besides separators.
            If Replace(strUltimaRecolha, ";", "") <> "" Then
                dtDataUltimaRecolha = FuncoesWeb.StrTran(strUltimaRecolha, ";", "", 0, 0)
            End If
            ' ErrFind is set only after every lookup call succeeded; it later chooses the display
            ' layout and whether the punch is sent.
            ErrFind = True
            On Error GoTo PROBLEMA
        End If
CONTINUARLOCAL:
        On Error GoTo PROBLEMA
        ' Pads or cuts the name to exactly 40 characters so the display columns line up.
        strNome = Mid(strNome & Space(40), 1, 40)
        If ErrFind Then
            strCampoInfo0 = Space(4) & FuncoesWeb.rshift(Trim(strNumCartao), " ", 8) & Space(8) & strNome & Space(8)
            strCampoInfo1 = Space(4) & FuncoesWeb.rshift(CStr(Day), "0", 2) & "-" & FuncoesWeb.rshift(CStr(Month), "0", 2) & "-" & Year & "      " & FuncoesWeb.rshift(CStr(Hour), "0", 2) & ":" & FuncoesWeb.rshift(CStr(Minute), "0", 2) & ":" & FuncoesWeb.rshift(CStr(Second), "0", 2) & Space(8) & IsInValid1 & Space(8) & IIf(AttState1 = 0, "checkIn", "checkOut") & Space(8) & VerifyMethod1 & Space(8) & WorkCode1
        Else
            strCampoInfo0 = FuncoesWeb.rshift(Trim(Str(strNumUser)), " ", 8) & Space(8) & strNome
            strCampoInfo1 = Space(4) & FuncoesWeb.rshift(CStr(Day), "0", 2) & "-" & FuncoesWeb.rshift(CStr(Month), "0", 2) & "-" & Year & "      " & FuncoesWeb.rshift(CStr(Hour), "0", 2) & ":" & FuncoesWeb.rshift(CStr(Minute), "0", 2) & ":" & FuncoesWeb.rshift(CStr(Second), "0", 2)
        End If
        ' Comma-separated log line holding the clock, user, dd-MM-yyyy time with seconds,
        ' validity, checkIn when AttState is 0 and checkOut for any other value, verify method,
        ' work code and device MAC.
        strCampoInfo = numRelogio & "," & strNumUser & "," & FuncoesWeb.rshift(CStr(Day), "0", 2) & "-" & FuncoesWeb.rshift(CStr(Month), "0", 2) & "-" & Year & " " & FuncoesWeb.rshift(CStr(Hour), "0", 2) & ":" & FuncoesWeb.rshift(CStr(Minute), "0", 2) & ":" & FuncoesWeb.rshift(CStr(Second), "0", 2) & "," & IsInValid1 & "," & IIf(AttState1 = 0, "checkIn", "checkOut") & "," & VerifyMethod1 & "," & WorkCode1 & "," & strDeviceMac
        If BaseAccessCronos <> "" Then
            ' Operation 14 saves an attendance punch and 15 a meal, with the work code as the
            ' client id; any other value saves nothing locally.
            If IntOperacao = 14 Then
                FuncoesWeb.GravaTabelaPonto(Str(strNumUser), Dt, numRelogio, AttState1, 0, True, True)
            Else
                If IntOperacao = 15 Then
                    IdCliente_Refeicao = WorkCode1
                    Refeicoes.GravaTabelaRefeicoesUtente(Str(strNumUser), Dt, numRelogio, IdCliente_Refeicao, strCampoInfo0, strCampoInfo1, "")
                End If
            End If
        End If
        If ErrFind Then
            On Error GoTo PROBLEMAWEB
            ' The range is inclusive: with limits 100 and 199, work code 150 goes to
            ' InserirPontoObra and 200 to InserirPonto.
            If utenteRefeicao And WorkCode1 >= WorkCodeIni And WorkCode1 <= WorkCodeFim Then
                With Find
                    resultado_registo_refeicao = .InserirPontoObra(intIdRelogio, strNumUser, Format(Dt, "yyyy-MM-dd HH:mm"), numRelogio, IsInValid1, WorkCode1)
                End With
            Else
                With Find
                    resultado_registo_refeicao = .InserirPonto(strNumUser, Format(Dt, "yyyy-MM-dd HH:mm"), numRelogio, IsInValid1)
                End With
            End If
            ' The returned text is appended to the log line below; if Enviar_obvolor hits an error
            ' it returns Nothing, which joins as empty.
            resultado_registo = Enviar_obvolor(strDeviceMac, strNumCartao, RTrim(strNome), IIf(AttState1 = 0, "checkIn", "checkOut"), Dt)
            On Error GoTo PROBLEMA
        End If
        If FicheiroTXT = "" Then
        Else
            Call FuncoesWeb.GravaLinha(FicheiroTXT, strCampoInfo & " " & resultado_registo)
        End If
        strCampoInfo = strCampoInfo0 & vbNewLine
        ' The new line goes on top and the old text is cut to NumCampos times this line's length.
        ' With an 80-character line, 3200 characters are kept, about 40 earlier lines of that
        ' length.
        Dados0.Text = strCampoInfo & Mid(Dados0.Text, 1, Len(strCampoInfo) * NumCampos)
        strCampoInfo = strCampoInfo1 & vbNewLine
        Dados1.Text = strCampoInfo & Mid(Dados1.Text, 1, Len(strCampoInfo) * NumCampos)
        Exit Sub
PROBLEMA:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (CZKEM1_OnAttTransactionEx): " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If
        Exit Sub
' Reached from either web phase. If the lookup failed, ErrFind is False, so the raw enrollment
' number is restored and the local save still runs. If sending failed, the sub ends here and the
' file log and display update are skipped.
PROBLEMAWEB:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (CZKEM1_OnAttTransactionEx) CronosWeb: " & CronosWeb & " " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If
        If Not ErrFind Then strNumUser = EnrollNumber : Resume CONTINUARLOCAL
    End Sub

    Private Sub CZKEM1_OnFingerFeature(ByVal iScore As Integer)
        If iScore < 0 Then
        Else
        End If
    End Sub

    Private Sub CZKEM1_OnEnrollFinger(ByVal iEnrollNumber As Integer, ByVal iFingerIndex As Integer, ByVal iActionResult As Integer, ByVal iTemplateLength As Integer)
        If iActionResult = 0 Then
        Else
        End If
    End Sub

    Private Sub CZKEM1_OnKeyPress(ByVal iKey As Integer)
    End Sub

    Private Sub CZKEM1_OnDeleteTemplate(ByVal iEnrollNumber As Integer, ByVal iFingerIndex As Integer)
    End Sub

    Private Sub CZKEM1_OnNewUser(ByVal iEnrollNumber As Integer)
    End Sub

    Private Sub CZKEM1_OnHIDNum(ByVal iCardNumber As Integer)
    End Sub

    Private Sub CZKEM1_OnAlarm(ByVal iAlarmType As Integer, ByVal iEnrollNumber As Integer, ByVal iVerified As Integer)
    End Sub

    Private Sub CZKEM1_OnDoor(ByVal iEventType As Integer)
    End Sub

    Private Sub CZKEM1_OnEmptyCard(ByVal iActionResult As Integer)
        If iActionResult = 0 Then
        Else
        End If
    End Sub

    Private Sub CZKEM1_OnWriteCard(ByVal iEnrollNumber As Integer, ByVal iActionResult As Integer, ByVal iLength As Integer)
        If iActionResult = 0 Then
        Else
        End If
    End Sub

    Private Sub Form_Unload(ByVal Cancel As Integer)
        On Error GoTo PROBLEMA
        ' Closing is allowed only once sair is True, which Timer_Timer sets after an error.
        If sair Then
            Cancel = 0
        Else
            Cancel = -1
        End If
        Exit Sub

PROBLEMA:
        Resume Next
    End Sub

    Private Sub Timer_Timer()
        On Error GoTo PROBLEMA
        Dim horario As Long
        Dim dr As New DataTable
        Dim ContadorHorario As Integer
        Dim strLog As String
        Dim strListaComandos As String

        strListaComandos = ""
        strLog = ""

        ' If the system clock moved backwards, the reference is reset so the elapsed time cannot
        ' go negative.
        If Now < dtTime2 Then
            dtTime2 = Now
        End If

        horario = DateDiff(DateInterval.Second, dtTime2, Now)

        ContadorHorario = 1

        ' Second takes only the seconds part of dtPeriodicidadeEventos, so a value whose seconds
        ' part is 30 resets the reference after 30 seconds and any minutes part is ignored.
        If (horario >= Second(dtPeriodicidadeEventos)) Then
            dtTime2 = Now
        End If

        Exit Sub
PROBLEMA:
        Call FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", "WelnoLia, LogExecucao(" & ContadorHorario & ") " & strLog & Now & " " & Err.Description)
        sair = True
    End Sub

    ''' <summary>
    ''' Open with False makes Send block until the server answers. On status 200 it returns the sent
    ''' fields as text, on any other status a fixed error text. On an exception it returns Nothing,
    ''' which concatenates as empty.
    ''' </summary>
    Function Enviar_obvolor(ByVal strIdRelogio As String, ByVal strNumeroMecanografico As String, ByVal strNome As String, ByVal strEntradaSaida As String, dtDataHora As Date) As String
        On Error GoTo PROBLEMA
        Dim XMLHTTP As Object
        Dim json_string As String

        XMLHTTP = CreateObject("WinHttp.WinHttpRequest.5.1")

        XMLHTTP.Open("POST", "https://clockservice.example/api", False)
        XMLHTTP.setRequestHeader("Content-Type", "application/json")
        XMLHTTP.setRequestHeader("Authorization", "YOUR_AUTHORIZATION_KEY")
        ' Every value passes through JsonTexto so quotes and backslashes in names cannot break the
        ' JSON. DateTimeUTC converts dtDataHora treating it as local time.
        json_string = "{""ClockID"": " & JsonTexto(strIdRelogio) & ", ""ResourceID"": " & JsonTexto(strNumeroMecanografico) & ", ""ResourceName"": " & JsonTexto(strNome) & ", ""Action"": " & JsonTexto(strEntradaSaida) & ", ""DateTimeLocal"": " & JsonTexto(Format(dtDataHora, "yyyy-MM-dd HH:mm:ss")) & ", ""DateTimeUTC"": " & JsonTexto(Format(dtDataHora.ToUniversalTime(), "yyyy-MM-dd HH:mm:ss")) & "}"
        XMLHTTP.Send(json_string)

        If XMLHTTP.Status = 200 Then
            Enviar_obvolor = "ClockID: " & strIdRelogio & ", ResourceID: " & strNumeroMecanografico & ", ResourceName: " & strNome & ", Action: " & strEntradaSaida & ", DateTimeLocal: " & Format(dtDataHora, "yyyy-MM-dd HH:mm:ss") & ", DateTimeUTC: " & Format(dtDataHora, "yyyy-MM-dd HH:mm:ss")
        Else
            Enviar_obvolor = "Erro em Enviar_obvolor()"
        End If

        Exit Function
PROBLEMA:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em Enviar_obvolor: " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If
    End Function

    ''' <summary>
    ''' Backslashes are doubled before quotes are escaped. Otherwise the backslash added before each
    ''' quote would itself be doubled. For example, a"b\ becomes "a\"b\\".
    ''' </summary>
    Private Function JsonTexto(ByVal s As String) As String
        Return """" & Replace(Replace(s, "\", "\\"), """", "\""") & """"
    End Function

    Private Sub frmRelogiosZK_MinimumSizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MinimumSizeChanged
        Dim strCampoInfo As String = ""
        strCampoInfo = ""
    End Sub

End Class
