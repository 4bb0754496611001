' Stand-in for the ZK clock SDK COM class zkemkeeper.CZKEM (a device library, not available here).
' Only the members frmRelogiosZK calls, written from those calls.
'
' A simulated clock per address. Its content is a plain text file in the current directory:
'   network address 10.1.2.3 -> ZK_10.1.2.3.txt   (Connect_Net; the port is not used)
'   COM port 3               -> ZK_COM3.txt        (Connect_Com; machine number and baud rate not used)
'   USB                      -> ZK_USB.txt         (Connect_USB)
' Connect_* succeed when that file exists and fail otherwise: an unreachable clock is a missing file.
' The machine number the calls take is not used (one clock per connection).
'
' One record per line, fields separated by "|"; empty lines and lines starting with "#" are kept
' and ignored; missing trailing fields read as empty.
'   DEVICE|serial|firmware|mac|cardfun           device info (GetSerialNumber, GetFirmwareVersion, GetDeviceMAC, GetCardFun)
'   PARAM|n|value                                device parameter n (GetDeviceInfo/SetDeviceInfo; missing reads 0)
'   TIME|yyyy-MM-dd HH:mm:ss                     time last set by SetDeviceTime2
'   USER|id|name|password|privilege|enabled(1/0)|card|group|tz
'   FP|id|index|flag|template                    fingerprint template
'   FACE|id|index|template                       face template (one per user: the index is kept, not matched)
'   LOG|enroll|verify|inout|yyyy-MM-dd HH:mm:ss|workcode      attendance record
'   TZ|n|string       GROUPTZ|group|string       UNLOCK|string
'   WORKCODE|n|name   SHORTKEY|id|fun|state|name|autochange|autotime
' Ids are compared as text, trimmed. The file is read again on connect, on each Read* call, before
' each write (which saves it at once) and on each event poll, so a run or a test can change it by hand.
'
' Read calls walk the content: ReadAllGLogData/ReadSuperLogData load the log, then each
' GetGeneralLogDataStr / GetGeneralExtLogData / SSR_GetGeneralLogData call returns the next record
' and False at the end. SSR_GetAllUserInfo/GetAllUserInfo return the next user (False at the end,
' the next call starts again); ReadAllUserID and connecting start the walk again. GetStrCardNumber
' gives the card of the user read last; SetStrCardNumber sets the card the next SSR_SetUserInfo or
' SetUserInfo stores (otherwise the user keeps its card; a new user gets group 1).
' SSR_DeleteEnrollData/DeleteEnrollData with backup 12 delete the user with its templates and face,
' with another value that finger template. GetDeviceStatus answers status 3: the template count.
' GetLastError: 0 no error, -1 not connected (no file), -2 no such record or end of data.
' Events: RegEvent with bit 1 of the mask and an open connection polls the file every 500 ms with a
' System.Windows.Forms.Timer (so on the thread that called RegEvent, within its message loop) and
' raises OnAttTransactionEx once per LOG line added since (IsInValid 0). Disconnect stops it.
Imports System.IO
Imports System.Collections.Generic
Imports System.Globalization

Namespace Global.zkemkeeper

    Public Class CZKEM

        Public Event OnAttTransactionEx(ByVal EnrollNumber As String, ByVal IsInValid As Integer, ByVal AttState As Integer, ByVal VerifyMethod As Integer, ByVal Year As Integer, ByVal Month As Integer, ByVal Day As Integer, ByVal Hour As Integer, ByVal Minute As Integer, ByVal Second As Integer, ByVal WorkCode As Integer)
        Public Event OnAttTransaction(ByVal iEnrollNumber As Integer, ByVal iIsInValid As Integer, ByVal iAttState As Integer, ByVal iVerifyMethod As Integer, ByVal iYear As Integer, ByVal iMonth As Integer, ByVal iDay As Integer, ByVal iHour As Integer, ByVal iMinute As Integer, ByVal iSecond As Integer)
        Public Event OnFinger()
        Public Event OnVerify(ByVal iUserID As Integer)
        Public Event OnFingerFeature(ByVal iScore As Integer)
        Public Event OnEnrollFinger(ByVal iEnrollNumber As Integer, ByVal iFingerIndex As Integer, ByVal iActionResult As Integer, ByVal iTemplateLength As Integer)
        Public Event OnKeyPress(ByVal iKey As Integer)
        Public Event OnDeleteTemplate(ByVal iEnrollNumber As Integer, ByVal iFingerIndex As Integer)
        Public Event OnNewUser(ByVal iEnrollNumber As Integer)
        Public Event OnHIDNum(ByVal iCardNumber As Integer)
        Public Event OnAlarm(ByVal iAlarmType As Integer, ByVal iEnrollNumber As Integer, ByVal iVerified As Integer)
        Public Event OnDoor(ByVal iEventType As Integer)
        Public Event OnEmptyCard(ByVal iActionResult As Integer)
        Public Event OnWriteCard(ByVal iEnrollNumber As Integer, ByVal iActionResult As Integer, ByVal iLength As Integer)

        Private Const FormatoData As String = "yyyy-MM-dd HH:mm:ss"
        Private Ficheiro As String = ""                 ' file of the connected clock; "" = not connected
        Private Linhas As New List(Of String)
        Private Erro As Integer
        Private Registos As List(Of String())           ' log loaded by ReadAllGLogData
        Private PosRegisto As Integer
        Private Utilizadores As List(Of String())       ' users being walked
        Private PosUtilizador As Integer
        Private CartaoLido As String = ""
        Private CartaoNovo As String = Nothing
        Private WithEvents Temporizador As System.Windows.Forms.Timer
        Private RegistosVistos As Integer

#Region "Ficheiro"
        Private Function Ligar(ByVal nome As String) As Boolean
            Disconnect()
            If Not File.Exists(nome) Then Erro = -1 : Return False
            Ficheiro = nome : Erro = 0 : Utilizadores = Nothing : CartaoNovo = Nothing
            Carregar()
            Return True
        End Function

        Private Sub Carregar()
            If File.Exists(Ficheiro) Then Linhas = New List(Of String)(File.ReadAllLines(Ficheiro))
        End Sub

        Private Sub Gravar()
            File.WriteAllLines(Ficheiro, Linhas)
        End Sub

        Private Function Ok() As Boolean
            Erro = If(Ficheiro = "", -1, 0)
            Return Ficheiro <> ""
        End Function

        Private Shared Function Prefixo(ByVal tipo As String, ByVal chave() As String) As String
            Dim p As String = tipo & "|"
            For Each c As String In chave
                p &= Trim(c) & "|"
            Next
            Return p
        End Function

        Private Shared Function Campos(ByVal linha As String) As String()
            Dim f() As String = linha.Split("|"c)
            If f.Length < 9 Then ReDim Preserve f(8)
            For i As Integer = 0 To 8
                If f(i) Is Nothing Then f(i) = ""
            Next
            Return f
        End Function

        Private Function Todos(ByVal tipo As String) As List(Of String())
            Dim r As New List(Of String())
            For Each l As String In Linhas
                If l.StartsWith(tipo & "|") Then r.Add(Campos(l))
            Next
            Return r
        End Function

        Private Function Indice(ByVal tipo As String, ByVal ParamArray chave() As String) As Integer
            Dim p As String = Prefixo(tipo, chave)
            Return Linhas.FindIndex(Function(l) l.StartsWith(p))
        End Function

        ' The record of that type and key, or Nothing (error -2).
        Private Function Ler(ByVal tipo As String, ByVal ParamArray chave() As String) As String()
            If Not Ok() Then Return Nothing
            Dim i As Integer = Indice(tipo, chave)
            If i < 0 Then Erro = -2 : Return Nothing
            Return Campos(Linhas(i))
        End Function

        ' Writes a record (type first), replacing the one with the same type and first nChave fields.
        Private Function Escrever(ByVal nChave As Integer, ByVal ParamArray valores() As Object) As Boolean
            If Not Ok() Then Return False
            Carregar()
            Dim f(valores.Length - 1) As String
            For i As Integer = 0 To valores.Length - 1
                f(i) = Trim(CStr(valores(i)))
            Next
            Dim chave(nChave - 1) As String
            Array.Copy(f, 1, chave, 0, nChave)
            Dim n As Integer = Indice(f(0), chave)
            If n >= 0 Then Linhas(n) = String.Join("|", f) Else Linhas.Add(String.Join("|", f))
            Gravar()
            Return True
        End Function

        ' Changes one field of an existing record.
        Private Function Alterar(ByVal tipo As String, ByVal chave As String, ByVal campo As Integer, ByVal valor As Object) As Boolean
            If Not Ok() Then Return False
            Carregar()
            Dim n As Integer = Indice(tipo, chave)
            If n < 0 Then Erro = -2 : Return False
            Dim f() As String = Linhas(n).Split("|"c)
            If f.Length <= campo Then ReDim Preserve f(campo)
            f(campo) = Trim(CStr(valor))
            Linhas(n) = String.Join("|", f)
            Gravar()
            Return True
        End Function

        ' Deletes the records starting with each of the given prefixes.
        Private Function Apagar(ByVal ParamArray prefixos() As String) As Boolean
            If Not Ok() Then Return False
            Carregar()
            Dim n As Integer = 0
            For Each p As String In prefixos
                n += Linhas.RemoveAll(Function(l) l.StartsWith(p))
            Next
            If n = 0 Then Erro = -2 : Return False
            Gravar()
            Return True
        End Function
#End Region

#Region "Ligação e dispositivo"
        Public Function Connect_Net(ByVal IPAdd As String, ByVal Portl As Integer) As Boolean
            Return Ligar("ZK_" & Trim(IPAdd) & ".txt")
        End Function

        Public Function Connect_Com(ByVal ComPort As Integer, ByVal dwMachineNumber As Integer, ByVal BaudRate As Integer) As Boolean
            Return Ligar("ZK_COM" & ComPort & ".txt")
        End Function

        Public Function Connect_USB(ByVal dwMachineNumber As Integer) As Boolean
            Return Ligar("ZK_USB.txt")
        End Function

        Public Sub Disconnect()
            If Temporizador IsNot Nothing Then Temporizador.Stop()
            Ficheiro = "" : Registos = Nothing : Utilizadores = Nothing
        End Sub

        Public Function GetLastError(ByRef dwErrorCode As Integer) As Boolean
            dwErrorCode = Erro
            Return True
        End Function

        Public Function EnableDevice(ByVal dwMachineNumber As Integer, ByVal bFlag As Boolean) As Boolean
            Return Ok()
        End Function

        Public Function RefreshData(ByVal dwMachineNumber As Integer) As Boolean
            Return Ok()
        End Function

        Public Function RestartDevice(ByVal dwMachineNumber As Integer) As Boolean
            Return Ok()
        End Function

        Private Function Dispositivo(ByVal campo As Integer, ByRef valor As String) As Boolean
            Dim f() As String = Ler("DEVICE")
            If f Is Nothing Then Return False
            valor = f(campo)
            Return True
        End Function

        Public Function GetSerialNumber(ByVal dwMachineNumber As Integer, ByRef dwSerialNumber As String) As Boolean
            Return Dispositivo(1, dwSerialNumber)
        End Function

        Public Function GetFirmwareVersion(ByVal dwMachineNumber As Integer, ByRef strVersion As String) As Boolean
            Return Dispositivo(2, strVersion)
        End Function

        Public Function GetDeviceMAC(ByVal dwMachineNumber As Integer, ByRef sMAC As String) As Boolean
            Return Dispositivo(3, sMAC)
        End Function

        Public Function GetCardFun(ByVal dwMachineNumber As Integer, ByRef CardFun As Integer) As Boolean
            Dim s As String = ""
            If Not Dispositivo(4, s) Then Return False
            CardFun = CInt(Val(s))
            Return True
        End Function

        Public Function GetDeviceStatus(ByVal dwMachineNumber As Integer, ByVal dwStatus As Integer, ByRef dwValue As Integer) As Boolean
            If Not Ok() Then Return False
            If dwStatus <> 3 Then Erro = -2 : Return False
            dwValue = Todos("FP").Count
            Return True
        End Function

        Public Function GetDeviceInfo(ByVal dwMachineNumber As Integer, ByVal dwInfo As Integer, ByRef dwValue As Integer) As Boolean
            If Not Ok() Then Return False
            Dim f() As String = Ler("PARAM", CStr(dwInfo))
            dwValue = If(f Is Nothing, 0, CInt(Val(f(2))))
            Return Ok()
        End Function

        Public Function SetDeviceInfo(ByVal dwMachineNumber As Integer, ByVal dwInfo As Integer, ByVal dwValue As Integer) As Boolean
            Return Escrever(1, "PARAM", dwInfo, dwValue)
        End Function

        Public Function SetDeviceTime2(ByVal dwMachineNumber As Integer, ByVal dwYear As Integer, ByVal dwMonth As Integer, ByVal dwDay As Integer, ByVal dwHour As Integer, ByVal dwMinute As Integer, ByVal dwSecond As Integer) As Boolean
            Dim d As New Date(dwYear, dwMonth, dwDay, dwHour, dwMinute, dwSecond)
            Return Escrever(0, "TIME", d.ToString(FormatoData, CultureInfo.InvariantCulture))
        End Function
#End Region

#Region "Registos de ponto"
        Public Function ReadAllGLogData(ByVal dwMachineNumber As Integer) As Boolean
            If Not Ok() Then Return False
            Carregar()
            Registos = Todos("LOG") : PosRegisto = 0
            If Registos.Count = 0 Then Erro = -2 : Return False
            Return True
        End Function

        Public Function ReadSuperLogData(ByVal dwMachineNumber As Integer) As Boolean
            ReadAllGLogData(dwMachineNumber)
            Return Ok()
        End Function

        Public Function ClearGLog(ByVal dwMachineNumber As Integer) As Boolean
            If Not Ok() Then Return False
            Carregar()
            Linhas.RemoveAll(Function(l) l.StartsWith("LOG|"))
            Gravar()
            Registos = Nothing
            Return True
        End Function

        ' The next log record loaded by ReadAllGLogData, and its date and time.
        Private Function Proximo(ByRef f() As String, ByRef d As Date) As Boolean
            If Not Ok() Then Return False
            If Registos Is Nothing OrElse PosRegisto >= Registos.Count Then Erro = -2 : Return False
            f = Registos(PosRegisto) : PosRegisto += 1
            d = Date.ParseExact(f(4), FormatoData, CultureInfo.InvariantCulture)
            Return True
        End Function

        Public Function GetGeneralLogDataStr(ByVal dwMachineNumber As Integer, ByRef dwEnrollNumber As Integer, ByRef dwVerifyMode As Integer, ByRef dwInOutMode As Integer, ByRef TimeStr As String) As Boolean
            Dim f() As String = Nothing, d As Date
            If Not Proximo(f, d) Then Return False
            dwEnrollNumber = CInt(Val(f(1))) : dwVerifyMode = CInt(Val(f(2))) : dwInOutMode = CInt(Val(f(3)))
            TimeStr = d.ToString(FormatoData, CultureInfo.InvariantCulture)
            Return True
        End Function

        Public Function SSR_GetGeneralLogData(ByVal dwMachineNumber As Integer, ByRef dwEnrollNumber As String, ByRef dwVerifyMode As Integer, ByRef dwInOutMode As Integer, ByRef dwYear As Integer, ByRef dwMonth As Integer, ByRef dwDay As Integer, ByRef dwHour As Integer, ByRef dwMinute As Integer, ByRef dwSecond As Integer, ByRef dwWorkCode As Integer) As Boolean
            Dim f() As String = Nothing, d As Date
            If Not Proximo(f, d) Then Return False
            dwEnrollNumber = f(1) : dwVerifyMode = CInt(Val(f(2))) : dwInOutMode = CInt(Val(f(3)))
            dwYear = d.Year : dwMonth = d.Month : dwDay = d.Day
            dwHour = d.Hour : dwMinute = d.Minute : dwSecond = d.Second
            dwWorkCode = CInt(Val(f(5)))
            Return True
        End Function

        Public Function GetGeneralExtLogData(ByVal dwMachineNumber As Integer, ByRef dwEnrollNumber As Integer, ByRef dwVerifyMode As Integer, ByRef dwInOutMode As Integer, ByRef dwYear As Integer, ByRef dwMonth As Integer, ByRef dwDay As Integer, ByRef dwHour As Integer, ByRef dwMinute As Integer, ByRef dwSecond As Integer, ByRef dwWorkCode As Integer, ByRef dwReserved As Integer) As Boolean
            Dim s As String = ""
            If Not SSR_GetGeneralLogData(dwMachineNumber, s, dwVerifyMode, dwInOutMode, dwYear, dwMonth, dwDay, dwHour, dwMinute, dwSecond, dwWorkCode) Then Return False
            dwEnrollNumber = CInt(Val(s)) : dwReserved = 0
            Return True
        End Function
#End Region

#Region "Utilizadores"
        Public Function ReadAllUserID(ByVal dwMachineNumber As Integer) As Boolean
            Utilizadores = Nothing
            Return Ok()
        End Function

        Public Function SSR_GetAllUserInfo(ByVal dwMachineNumber As Integer, ByRef dwEnrollNumber As String, ByRef Name As String, ByRef Password As String, ByRef Privilege As Integer, ByRef Enabled As Boolean) As Boolean
            If Not Ok() Then Return False
            If Utilizadores Is Nothing Then Carregar() : Utilizadores = Todos("USER") : PosUtilizador = 0
            If PosUtilizador >= Utilizadores.Count Then Utilizadores = Nothing : Erro = -2 : Return False
            Dim u() As String = Utilizadores(PosUtilizador)
            PosUtilizador += 1
            dwEnrollNumber = u(1) : Name = u(2) : Password = u(3)
            Privilege = CInt(Val(u(4))) : Enabled = (u(5) <> "0") : CartaoLido = u(6)
            Return True
        End Function

        Public Function GetAllUserInfo(ByVal dwMachineNumber As Integer, ByRef dwEnrollNumber As Integer, ByRef Name As String, ByRef Password As String, ByRef Privilege As Integer, ByRef Enabled As Boolean) As Boolean
            Dim s As String = ""
            If Not SSR_GetAllUserInfo(dwMachineNumber, s, Name, Password, Privilege, Enabled) Then Return False
            dwEnrollNumber = CInt(Val(s))
            Return True
        End Function

        Public Function SSR_GetUserInfo(ByVal dwMachineNumber As Integer, ByVal dwEnrollNumber As String, ByRef Name As String, ByRef Password As String, ByRef Privilege As Integer, ByRef Enabled As Boolean) As Boolean
            Dim u() As String = Ler("USER", dwEnrollNumber)
            If u Is Nothing Then Return False
            Name = u(2) : Password = u(3) : Privilege = CInt(Val(u(4))) : Enabled = (u(5) <> "0") : CartaoLido = u(6)
            Return True
        End Function

        Public Function GetUserInfo(ByVal dwMachineNumber As Integer, ByVal dwEnrollNumber As Integer, ByRef Name As String, ByRef Password As String, ByRef Privilege As Integer, ByRef Enabled As Boolean) As Boolean
            Return SSR_GetUserInfo(dwMachineNumber, CStr(dwEnrollNumber), Name, Password, Privilege, Enabled)
        End Function

        Public Function GetStrCardNumber(ByRef ACardNumber As String) As Boolean
            ACardNumber = CartaoLido
            Return Ok()
        End Function

        Public Function SetStrCardNumber(ByVal ACardNumber As String) As Boolean
            CartaoNovo = Trim(ACardNumber)
            Return True
        End Function

        Public Function SSR_SetUserInfo(ByVal dwMachineNumber As Integer, ByVal dwEnrollNumber As String, ByVal Name As String, ByVal Password As String, ByVal Privilege As Integer, ByVal Enabled As Boolean) As Boolean
            If Not Ok() Then Return False
            Carregar()
            Dim u() As String = Ler("USER", dwEnrollNumber)
            If u Is Nothing Then u = Campos("USER|||||||1|")
            If CartaoNovo IsNot Nothing Then u(6) = CartaoNovo : CartaoNovo = Nothing
            Return Escrever(1, "USER", dwEnrollNumber, Name, Password, Privilege, If(Enabled, 1, 0), u(6), u(7), u(8))
        End Function

        Public Function SetUserInfo(ByVal dwMachineNumber As Integer, ByVal dwEnrollNumber As Integer, ByVal Name As String, ByVal Password As String, ByVal Privilege As Integer, ByVal Enabled As Boolean) As Boolean
            Return SSR_SetUserInfo(dwMachineNumber, CStr(dwEnrollNumber), Name, Password, Privilege, Enabled)
        End Function

        Public Function GetUserGroup(ByVal dwMachineNumber As Integer, ByVal dwEnrollNumber As Integer, ByRef UserGrp As Integer) As Boolean
            Dim u() As String = Ler("USER", CStr(dwEnrollNumber))
            If u Is Nothing Then Return False
            UserGrp = CInt(Val(u(7)))
            Return True
        End Function

        Public Function SetUserGroup(ByVal dwMachineNumber As Integer, ByVal dwEnrollNumber As Integer, ByVal UserGrp As Integer) As Boolean
            Return Alterar("USER", CStr(dwEnrollNumber), 7, UserGrp)
        End Function

        Public Function GetUserTZStr(ByVal dwMachineNumber As Integer, ByVal dwEnrollNumber As Integer, ByRef TZs As String) As Boolean
            Dim u() As String = Ler("USER", CStr(dwEnrollNumber))
            If u Is Nothing Then Return False
            TZs = u(8)
            Return True
        End Function

        Public Function SetUserTZStr(ByVal dwMachineNumber As Integer, ByVal dwEnrollNumber As Integer, ByVal TZs As String) As Boolean
            Return Alterar("USER", CStr(dwEnrollNumber), 8, TZs)
        End Function

        Public Function SSR_DeleteEnrollData(ByVal dwMachineNumber As Integer, ByVal dwEnrollNumber As String, ByVal dwBackupNumber As Integer) As Boolean
            Dim id As String() = {dwEnrollNumber}
            If dwBackupNumber = 12 Then Return Apagar(Prefixo("USER", id), Prefixo("FP", id), Prefixo("FACE", id))
            Return SSR_DelUserTmp(dwMachineNumber, dwEnrollNumber, dwBackupNumber)
        End Function

        Public Function DeleteEnrollData(ByVal dwMachineNumber As Integer, ByVal dwEnrollNumber As Integer, ByVal dwEMachineNumber As Integer, ByVal dwBackupNumber As Integer) As Boolean
            Return SSR_DeleteEnrollData(dwMachineNumber, CStr(dwEnrollNumber), dwBackupNumber)
        End Function
#End Region

#Region "Digitais e faces"
        Public Function SSR_GetUserTmpStr(ByVal dwMachineNumber As Integer, ByVal dwEnrollNumber As String, ByVal dwFingerIndex As Integer, ByRef TmpData As String, ByRef TmpLength As Integer) As Boolean
            Dim f() As String = Ler("FP", dwEnrollNumber, CStr(dwFingerIndex))
            If f Is Nothing Then Return False
            TmpData = f(4) : TmpLength = TmpData.Length
            Return True
        End Function

        Public Function GetUserTmpExStr(ByVal dwMachineNumber As Integer, ByVal dwEnrollNumber As String, ByVal dwFingerIndex As Integer, ByRef Flag As Integer, ByRef TmpData As String, ByRef TmpLength As Integer) As Boolean
            Dim f() As String = Ler("FP", dwEnrollNumber, CStr(dwFingerIndex))
            If f Is Nothing Then Return False
            Flag = CInt(Val(f(3))) : TmpData = f(4) : TmpLength = TmpData.Length
            Return True
        End Function

        Public Function SetUserTmpExStr(ByVal dwMachineNumber As Integer, ByVal dwEnrollNumber As String, ByVal dwFingerIndex As Integer, ByVal Flag As Integer, ByVal TmpData As String) As Boolean
            Return Escrever(2, "FP", dwEnrollNumber, dwFingerIndex, Flag, TmpData)
        End Function

        Public Function SSR_SetUserTmpStr(ByVal dwMachineNumber As Integer, ByVal dwEnrollNumber As String, ByVal dwFingerIndex As Integer, ByVal TmpData As String) As Boolean
            Return SetUserTmpExStr(dwMachineNumber, dwEnrollNumber, dwFingerIndex, 1, TmpData)
        End Function

        Public Function SSR_DelUserTmp(ByVal dwMachineNumber As Integer, ByVal dwEnrollNumber As String, ByVal dwFingerIndex As Integer) As Boolean
            Return Apagar(Prefixo("FP", {dwEnrollNumber, CStr(dwFingerIndex)}))
        End Function

        Public Function DelUserTmp(ByVal dwMachineNumber As Integer, ByVal dwEnrollNumber As Integer, ByVal dwFingerIndex As Integer) As Boolean
            Return SSR_DelUserTmp(dwMachineNumber, CStr(dwEnrollNumber), dwFingerIndex)
        End Function

        Public Function GetUserFaceStr(ByVal dwMachineNumber As Integer, ByVal dwEnrollNumber As String, ByVal dwFaceIndex As Integer, ByRef TmpData As String, ByRef TmpLength As Integer) As Boolean
            Dim f() As String = Ler("FACE", dwEnrollNumber)
            If f Is Nothing Then Return False
            TmpData = f(3) : TmpLength = TmpData.Length
            Return True
        End Function

        Public Function SetUserFaceStr(ByVal dwMachineNumber As Integer, ByVal dwEnrollNumber As String, ByVal dwFaceIndex As Integer, ByVal TmpData As String, ByVal TmpLength As Integer) As Boolean
            Return Escrever(1, "FACE", dwEnrollNumber, dwFaceIndex, TmpData)
        End Function
#End Region

#Region "Horários de acesso, códigos de trabalho e teclas"
        Private Function LerTexto(ByVal tipo As String, ByVal chave() As String, ByVal campo As Integer, ByRef valor As String) As Boolean
            Dim f() As String = Ler(tipo, chave)
            If f Is Nothing Then Return False
            valor = f(campo)
            Return True
        End Function

        Public Function GetTZInfo(ByVal dwMachineNumber As Integer, ByVal TZIndex As Integer, ByRef TZ As String) As Boolean
            Return LerTexto("TZ", {CStr(TZIndex)}, 2, TZ)
        End Function

        Public Function SetTZInfo(ByVal dwMachineNumber As Integer, ByVal TZIndex As Integer, ByVal TZ As String) As Boolean
            Return Escrever(1, "TZ", TZIndex, TZ)
        End Function

        Public Function GetGroupTZStr(ByVal dwMachineNumber As Integer, ByVal GroupIndex As Integer, ByRef TZs As String) As Boolean
            Return LerTexto("GROUPTZ", {CStr(GroupIndex)}, 2, TZs)
        End Function

        Public Function SetGroupTZStr(ByVal dwMachineNumber As Integer, ByVal GroupIndex As Integer, ByVal TZs As String) As Boolean
            Return Escrever(1, "GROUPTZ", GroupIndex, TZs)
        End Function

        Public Function GetUnlockGroups(ByVal dwMachineNumber As Integer, ByRef Grps As String) As Boolean
            Return LerTexto("UNLOCK", {}, 1, Grps)
        End Function

        Public Function SetUnlockGroups(ByVal dwMachineNumber As Integer, ByVal Grps As String) As Boolean
            Return Escrever(0, "UNLOCK", Grps)
        End Function

        Public Function SSR_GetWorkCode(ByVal AWorkCode As Integer, ByRef Name As String) As Boolean
            Return LerTexto("WORKCODE", {CStr(AWorkCode)}, 2, Name)
        End Function

        Public Function SSR_SetWorkCode(ByVal AWorkCode As Integer, ByVal Name As String) As Boolean
            Return Escrever(1, "WORKCODE", AWorkCode, Name)
        End Function

        Public Function SSR_DeleteWorkCode(ByVal PIN As Integer) As Boolean
            Return Apagar(Prefixo("WORKCODE", {CStr(PIN)}))
        End Function

        Public Function SSR_GetShortkey(ByVal ShortKeyID As Integer, ByRef ShortKeyFun As Integer, ByRef StateCode As Integer, ByRef StateName As String, ByRef AutoChange As Integer, ByRef AutoChangeTime As String) As Boolean
            Dim f() As String = Ler("SHORTKEY", CStr(ShortKeyID))
            If f Is Nothing Then Return False
            ShortKeyFun = CInt(Val(f(2))) : StateCode = CInt(Val(f(3))) : StateName = f(4)
            AutoChange = CInt(Val(f(5))) : AutoChangeTime = f(6)
            Return True
        End Function

        Public Function SSR_SetShortkey(ByVal ShortKeyID As Integer, ByVal ShortKeyFun As Integer, ByVal StateCode As Integer, ByVal StateName As String, ByVal AutoChange As Integer, ByVal AutoChangeTime As String) As Boolean
            Return Escrever(1, "SHORTKEY", ShortKeyID, ShortKeyFun, StateCode, StateName, AutoChange, AutoChangeTime)
        End Function
#End Region

#Region "Eventos"
        Public Function RegEvent(ByVal dwMachineNumber As Integer, ByVal EventMask As Integer) As Boolean
            If Not Ok() Then Return False
            If Temporizador Is Nothing Then Temporizador = New System.Windows.Forms.Timer With {.Interval = 500}
            Carregar()
            RegistosVistos = Todos("LOG").Count
            Temporizador.Enabled = (EventMask And 1) <> 0
            Return True
        End Function

        ' One OnAttTransactionEx per LOG line added since the last poll. The timer is stopped while
        ' the handlers run, so a handler that opens a dialog gets no event twice.
        Private Sub Temporizador_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Temporizador.Tick
            Temporizador.Stop()
            Carregar()
            Dim r As List(Of String()) = Todos("LOG")
            If r.Count < RegistosVistos Then RegistosVistos = r.Count
            Do While RegistosVistos < r.Count And Ficheiro <> ""
                Dim f() As String = r(RegistosVistos)
                RegistosVistos += 1
                Dim d As Date = Date.ParseExact(f(4), FormatoData, CultureInfo.InvariantCulture)
                RaiseEvent OnAttTransactionEx(f(1), 0, CInt(Val(f(3))), CInt(Val(f(2))), d.Year, d.Month, d.Day, d.Hour, d.Minute, d.Second, CInt(Val(f(5))))
            Loop
            If Ficheiro <> "" Then Temporizador.Start()
        End Sub
#End Region

    End Class

End Namespace
