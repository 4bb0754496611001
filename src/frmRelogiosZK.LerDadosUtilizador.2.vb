' Reads and writes ZK time-clock data through the shared CZKEM1 SDK object: it connects to a
' clock, reads its users into the database or a text file, writes users back to the clock from the
' database or from such files, and stores fingerprint templates. Each transfer method first calls
' iniciarComunicacaoRelogioZK and then branches on the shared strModeloRelogio, because ZK_C and
' ZK_Face clocks use the SSR_ calls with text user ids. The text line written by
' LerDadosUtilizadorRelogioZK (clock, employee, name, type, active, card) is the layout the file
' branch of enviarDadosUtilizadorRelogioZK splits back apart. When a pending import event exists,
' each transferred employee is linked to it and the event is closed at the end.
Imports System.IO
Imports zkemkeeper
Imports WelnoLia.LordaVex.FuncoesWeb
Imports WelnoLia.LordaVex.DAL.OLEDB.LigacaoFastOLEDB

Partial Public Class frmRelogiosZK
    Inherits System.Windows.Forms.Form

    Public Function numeroDigitais(ByVal Num_Relogio As Byte) As Long
        Dim lngDigitaisDefinidas As Long

        ' Asks the device for status item 3 and returns whatever value the SDK writes into the
        ' output argument; the call's own success flag is ignored, so a failed call returns 0.
        CZKEM1.GetDeviceStatus(Num_Relogio, 3, lngDigitaisDefinidas)
        Return lngDigitaisDefinidas

    End Function

	Public Function numero_Digitais(ByVal lngDigitalDim As Long) As Long

		'ALGORITMO
		'Numero de digitais ZK
		'1800 	- 1
		'3600	- 2
		'5400	- 3

		'3349 (35 Utilizadores) - 2
		'49822	- (411 Utilizadores) 28
		'39341	- (401 Utilizadores) 22
		'22664	- (200 Utilizadores) 13
		'4656		- (46 Utilizadores) 3
		'3441		- (36 Utilizadores) 2

		Dim intDigitais As Integer

		' Returns the smallest count n for which the size divided by n is no longer above 1800.
		' For example, 3349 gives 3349/1 > 1800 and then 3349/2 = 1674.5, so the result is 2. A
		' size of zero or less returns 1.
		intDigitais = 1

		' The / operator does floating-point division, so 3601 gives 3 rather than stopping at 2.
		Do While lngDigitalDim / intDigitais > 1800
			intDigitais = intDigitais + 1
		Loop

		Return intDigitais

	End Function

	Public Function iniciarComunicacaoRelogioZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long) As Boolean
		' Any runtime error jumps to the label at the end and falls out of the function, which
		' returns the Boolean default False.
		On Error GoTo ProcError

		'ENTRADA:
		'strEndereco - Porta de comunicação ou endereço ip do dispositivo  
		'Num_Relogio - Número de identificação do relógio
		'intBaud_Rate - Velocidade de comunicação do relógio. Normalmente 115200.
		'RETORNO: Verdadeiro ou Falso

		'Descrição -->	Inicia a comunicação com um relógio ZK

		Dim strMsg As String
		Dim RetBool As Boolean = False
		Dim RetVal As Integer

		' MsgOk = 2 acts as a verbose mode that shows a message box at each main step of these
		' routines.
		If MsgOk = 2 Then
			strMsg = "Iniciar comunicação com relógio nº " & Num_Relogio
			MsgBox(strMsg)
		End If

		' The comparison is exact and case-sensitive, so only "Usb" selects the USB connection.
		If strEndereco = "Usb" Then 'Ligação via USB
			RetVal = CZKEM1.Connect_USB(Num_Relogio)
		Else
			' An address of one or two characters is read as a serial port number. For example,
			' "3" becomes COM port 3 through Val. Anything longer is treated as a network address.
			If Len(strEndereco) <= 2 Then 'Ligação via Porta Série
				RetVal = CZKEM1.Connect_Com(Val(strEndereco), Num_Relogio, intBaud_Rate)
			Else 'Ligação via Endereço IP
				Dim intPorta As Long = 4370 'Por defeito o valor da porta de comunicação é 4370
				RetVal = CZKEM1.Connect_Net(strEndereco, intPorta)
			End If
		End If

		' A nonzero result counts as a connection. The serial number is cleared and the MAC
		' address is read into the shared strDeviceMac for later use by other code.
		If RetVal Then
			strNumeroSerie = ""
			CZKEM1.GetDeviceMAC(Num_Relogio, strDeviceMac)
			Return True
		End If

		Return RetBool

ProcError:

	End Function

	'Coloquei esta linha porque quando estou a alterar o ficheiro de textbox
	'outro programa tenta ler como fazendo a textbox nao actualizar
	'esta linha obriga a actualizar a textbox
	Public Function MostrarEvolucao(ByVal Msg0 As String, ByVal Msg1 As String)
		' Returns an empty string. The real effect is on the two text boxes, which get the newest
		' message on top and the older text below it.
		MostrarEvolucao = ""

		Me.Dados0.Text = Msg0 & IIf(Me.Dados0.Text <> "", vbCrLf & Me.Dados0.Text, "")
		Me.Dados1.Text = Msg1 & IIf(Me.Dados1.Text <> "", vbCrLf & Me.Dados1.Text, "")

		' When MsgOk is 0, the caption also shows the latest message and the timer routine runs
		' once.
		If MsgOk = 0 Then
			Me.Text = Msg1
			Me.AutoSize = True
			Timer_Timer()
		End If

		' Processes pending window messages so the text boxes repaint during long loops.
		Application.DoEvents()
	End Function

    Public Function gravarDigitais(ByVal Num_Relogio As Byte, ByVal lngNumeroEmpregado As Long, ByVal strNome As String, ByVal lngIdDigital As Long, ByVal lngNumeroDigitais As Long, ByVal strDigital As String, ByVal FicheiroTXT As String, ByVal BaseCronosLigada As Boolean) As Boolean
        On Error GoTo error_desactivado_03_02_2014

        Dim rsAux As New DataTable
        Dim matrizFingerDevice(4, 4) As String
        Dim FocusControl As Boolean
        Dim strDadosDigitaisTXT As String
        Dim lngIdObjecto As Long
        Dim lngNumAfectados As Long
        Dim strDelimitador As String
        Dim RetVal As Boolean = False
        Dim strSql As String


        ' An empty file name skips the text export. Each line holds clock, employee number, finger
        ' index and template, separated by commas.
        If FicheiroTXT <> "" Then
            'Preparar a string com informação das digitais
            strDadosDigitaisTXT = Num_Relogio & "," & lngNumeroEmpregado & "," & lngIdDigital & "," & strDigital
            'Gravar a string das digitais para o ficheiro
            GravaLinha(FicheiroTXT, strDadosDigitaisTXT)
        End If

        If BaseCronosLigada Then
            ' An employee missing from Pessoal is inserted first, with quotes doubled in the name.
            ' A blank name is stored as the number followed by " N/Definido", so 57 becomes "57
            ' N/Definido".
            If LerCampoTabela("Pessoal", "Nome", "NumeroEmpregado=" & lngNumeroEmpregado, "Definido") = "" Then 'Ver se existe
                strSql = "INSERT INTO Pessoal (NumeroEmpregado, Nome) VALUES (" & lngNumeroEmpregado & ", '" & IIf(strNome <> "", Replace(strNome, "'", "''"), LTrim(Str(lngNumeroEmpregado)) & " N/Definido") & "')" 'Inserir na tabela Pessoal o NumeroEmpregado e o cNome
                FastExecNonQuery(strSql)
                CriaObjecto(40, strNome, "Pessoal", "NumeroEmpregado=" & lngNumeroEmpregado, "", 0, True)
            End If
            ' Reads the row back to get its object id. An object is created when the id is null,
            ' so the image row below always has an owner.
            rsAux = FastExecReader("select NumeroEmpregado, Nome, IdObjecto From Pessoal WHERE Pessoal.NumeroEmpregado=" & lngNumeroEmpregado)
            If IsDBNull(rsAux.Rows(0).Item(2)) Then
                lngIdObjecto = CriaObjecto(40, rsAux.Rows(0).Item(1), "Pessoal", "NumeroEmpregado=" & lngNumeroEmpregado, "", 0, True)
            Else
                lngIdObjecto = rsAux.Rows(0).Item(2)
            End If
            ' A SQL Server database takes the date in single quotes, and the other database
            ' (Access) takes it in # marks.
            If BaseSqlCronos <> "" Then
                strDelimitador = "'"
            Else
                strDelimitador = "#"
            End If
            ' The counter packs the clock and finger into one number: clock × 10 + finger count,
            ' or the finger index when the count is 0. For example, clock 2 with index 3 and count
            ' 0 gives 23.
            strSql = "INSERT INTO ObjectosImagens (IdObjecto, Contador, TipoImagem, Memo, Data) VALUES (" & lngIdObjecto & ", " & Num_Relogio * 10 + IIf(lngNumeroDigitais = 0, lngIdDigital, lngNumeroDigitais) & ", " & TipoImagem.Digital & ", '" & Replace(strDigital, "'", "''") & "', " & strDelimitador & Format(Now(), "yyyy-MM-dd HH:mm:ss") & strDelimitador & ")"
            lngNumAfectados = FastExecNonQuery(strSql)
        End If

        ' The result is True once the optional text line and database rows are written. After any
        ' runtime error the failure is logged and the function returns False.
        Return True

error_desactivado_03_02_2014:
        GravaLinha(".\ErrosWS.txt", "Erro ao gravar digitais")

    End Function

	''' <summary>
	''' Returns -1 when the clock cannot be connected, otherwise the number of users saved. It
	''' returns 0 without reading anything when neither a database nor a text file is configured.
	''' </summary>
	Public Function LerDadosUtilizadorRelogioZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long) As Long
		On Error GoTo ProcError

		Dim BaseDados As Boolean
		Dim lngEvento As Long
		Dim rsEvento As DataTable
		Dim lngAfectados As Long
		Dim Resultado As Boolean
		Dim RetVal As Boolean
		Dim strCodigoCartao As String
		Dim lngGrupoAcesso As Long
		Dim lngNumEmp As Long
		Dim strNomeAbr As String
		Dim matrizRecolha(4, 4) As String
		Dim ContarDuplicados As Integer
		Dim ContadorUtilizadores As Long
		Dim strSql As String
		Dim TipoUtilizador As Long
		Dim strHorariosAcesso As String
		Dim strPassword As String
		Dim strPasswordCartao As String
		Dim Activo As Boolean
		Dim flgHorarios As Boolean
		Dim strCampo As String
		Dim NumEmpTrab As String = ""
		Dim intNumRelogio As Integer
		Dim strRecolhaDadosTXT As String

		strCodigoCartao = ""
		strPassword = ""
		strPasswordCartao = ""
		strHorariosAcesso = ""
		strNomeAbr = ""
		ContadorUtilizadores = 0

		flgHorarios = False

		If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then
			' The database path is used when either the Access or the SQL Server connection string
			' is set. The text file is used only when there is no database.
			BaseDados = (BaseAccessCronos <> "" Or BaseSqlCronos <> "")
			'Recolher a hora a que ocorreu o evento de importação no sistema
			If BaseDados Or FicheiroTXT <> "" Then
				If BaseDados Then
					' Looks up the open import event (type 20, status not 1). lngEvento stays 0
					' when no database is configured, which turns off all event bookkeeping below.
					strSql = "Select sisEventos.Contador From sisEventos Where sisEventos.TipoEvento=20 And (sisEventos.Status Is Null Or sisEventos.Status<>1)"
					lngEvento = FastExecScalar(strSql)
				End If

				If MsgOk = 2 Then
					strSql = "Início da leitura de dados do relógio nº " & Num_Relogio
					MsgBox(strSql)
				End If


				'Carregar os dados do utilizador
				CZKEM1.ReadAllUserID(Num_Relogio)
				' The SSR_ branch never reads the group or time zones from the device.
				' gravarDadosUtilizador therefore receives the initial group 0 and an empty
				' time-zone string for these models.
				If strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face" Then
					' The ZK_C and ZK_Face models return the employee number as text. A user
					' whose number is not numeric is skipped, and the loop goes on.
					Do While CZKEM1.SSR_GetAllUserInfo(Num_Relogio, NumEmpTrab, strNomeAbr, strPassword, TipoUtilizador, Activo)
						CZKEM1.GetStrCardNumber(strCodigoCartao)
						If Not IsNumeric(NumEmpTrab) Then Continue Do
						lngNumEmp = CLng(NumEmpTrab)
						intNumRelogio = Num_Relogio

						If BaseDados Then
							Resultado = gravarDadosUtilizador(intNumRelogio, lngNumEmp, strNomeAbr, strPassword, TipoUtilizador, Activo, strCodigoCartao, lngGrupoAcesso, strHorariosAcesso)
						Else
							' Active is written with &, so it appears as "True" or "False". That
							' is the exact text the upload routine compares against.
							strRecolhaDadosTXT = intNumRelogio & "," & lngNumEmp & "," & strNomeAbr & "," & TipoUtilizador & "," & Activo & "," & strCodigoCartao
							GravaLinha(FicheiroTXT, strRecolhaDadosTXT)
							Resultado = True
						End If

						'Registar na tabela de eventos do sistema a recolha dos dados do utilizador
						If Resultado Then
							ContadorUtilizadores = ContadorUtilizadores + 1
							If lngEvento > 0 Then
								strSql = "Insert Into sisEventosPessoal(Evento, NumeroEmpregado) Values(" & lngEvento & ", " & lngNumEmp & ")"
								lngAfectados = FastExecNonQuery(strSql)
							End If
						End If

					Loop
				Else

					Do While CZKEM1.GetAllUserInfo(Num_Relogio, lngNumEmp, strNomeAbr, strPassword, TipoUtilizador, Activo)
						CZKEM1.GetUserGroup(Num_Relogio, lngNumEmp, lngGrupoAcesso)
						CZKEM1.GetUserTZStr(Num_Relogio, lngNumEmp, strHorariosAcesso)
						' Flags time zones as soon as one user has a time-zone string with
						' something besides colons. The flag triggers the single LerHorariosAcesso
						' call after the loop.
						If Not flgHorarios And Replace(strHorariosAcesso, ":", "") <> "" Then
							flgHorarios = True
						End If
						CZKEM1.GetStrCardNumber(strCodigoCartao)
						intNumRelogio = Num_Relogio

						If BaseDados Then
							Resultado = gravarDadosUtilizador(intNumRelogio, lngNumEmp, strNomeAbr, strPassword, TipoUtilizador, Activo, strCodigoCartao, lngGrupoAcesso, strHorariosAcesso)
						Else
							strRecolhaDadosTXT = intNumRelogio & "," & lngNumEmp & "," & strNomeAbr & "," & TipoUtilizador & "," & Activo & "," & strCodigoCartao
							GravaLinha(FicheiroTXT, strRecolhaDadosTXT)
							Resultado = True
						End If

						'Registar na tabela de eventos do sistema a recolha dos dados do utilizador
						If Resultado Then
							ContadorUtilizadores = ContadorUtilizadores + 1
							If lngEvento > 0 Then
								strSql = "Insert Into sisEventosPessoal(Evento, NumeroEmpregado) Values(" & lngEvento & ", " & lngNumEmp & ")"
								lngAfectados = FastExecNonQuery(strSql)
							End If
						End If

					Loop

				End If

				' Access schedules are loaded only once, after all users, and only into a
				' database.
				If flgHorarios And BaseDados Then 'Se existirem Horarios Ler Dados
					LerHorariosAcesso(Num_Relogio)
				End If

				'Registar que terminou a recolha de dados do utilizador
				If lngEvento > 0 Then
					' Marking the event with status 1 stops the same event from being picked up
					' again by the next read or upload.
					strSql = "Update sisEventos Set sisEventos.Status=1 Where Contador=" & lngEvento
					lngAfectados = FastExecNonQuery(strSql)
				End If

			End If
		Else
			Return -1
		End If
		Return ContadorUtilizadores

ProcError:
        ' After an error, the users already saved are still counted and returned.
        GravaLinha(".\ErrosWS.txt", "Erro ao ler dados utilizador Relógio")
        Return ContadorUtilizadores
    End Function

	''' <summary>
	''' Returns -1 when the connection fails and -2 when neither a database nor a text file is
	''' available. Otherwise it returns the number of users that the clock accepted.
	''' </summary>
	Public Function enviarDadosUtilizadorRelogioZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Long) As Long
        On Error GoTo error_desactivado_03_02_2014

        Dim rsAuxi As New DataTable
        Dim matrizDados(4, 4) As String
		Dim BaseDados As Boolean
		Dim lngEvento As Long
		Dim rsEvento As DataTable
		Dim lngAfectados As Long
        Dim RetVal As Boolean
        Dim strCodigoCartao As String
        Dim lngGrupoAcesso As Long
        Dim matrizRecolha(100) As String
        Dim strSeparador As String = ","
        Dim lngTotalUtilizadores, lngIdUtilizador As Long
        Dim ActivoW As Boolean
		Dim strNomeAbr As String = ""
		Dim strPassword As String = ""
		Dim TipoUtilizador As Long
		Dim strSql As String
		Dim Resultado As Long
		Dim strCampos As String
		Dim NumEmpregado As Long
		Dim strHorariosAcesso As String
		Dim strPasswordCartao As String
		Dim RetValCadUt As Boolean
		Dim lngNumEmp As Long

		strCodigoCartao = ""
        strPasswordCartao = ""
        strHorariosAcesso = ""

		lngTotalUtilizadores = 0
		' The clock number is kept in a Long so it can be passed to RefreshData and EnableDevice
		' after the upload.
		Resultado = Num_Relogio

		If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then
			BaseDados = (BaseAccessCronos <> "" Or BaseSqlCronos <> "")
			'Preparar a recolha da hora a que ocorreu o evento de importação no sistema
			If BaseDados Then
				strSql = "Select sisEventos.Contador From sisEventos Where sisEventos.TipoEvento=20 And (sisEventos.Status Is Null Or sisEventos.Status<>1)"
				lngEvento = FastExecScalar(strSql)
				' Selects only employees marked for processing that have a clock card number,
				' ordered by employee number, so users are sent in ascending order.
				strCampos = "SELECT Pessoal.NumeroEmpregado, Objectos.Descricao As NomeAbreviado, " &
				"ConversaoNumCartaoNumEmp.NumeroRelogio, ConversaoNumCartaoNumEmp.NumeroCartaoPonto, ConversaoNumCartaoNumEmp.CodigoCartao, ConversaoNumCartaoNumEmp.SenhaRelogio, ConversaoNumCartaoNumEmp.SenhaNumCartaoRelogio, " &
				"ConversaoNumCartaoNumEmp.TipoUtilizador, ConversaoNumCartaoNumEmp.Activo, ConversaoNumCartaoNumEmp.GrupoHorarioAcesso, ConversaoNumCartaoNumEmp.HorariosAcesso FROM " &
				"(Pessoal INNER JOIN Objectos ON Pessoal.IdObjecto = Objectos.IdObjecto) INNER JOIN ConversaoNumCartaoNumEmp ON Pessoal.NumeroEmpregado = ConversaoNumCartaoNumEmp.NumeroEmpregado " &
				"Where Not ConversaoNumCartaoNumEmp.NumeroCartaoPonto Is Null And Pessoal.Processar<>0 And Objectos.TipoObjecto=" & TipoObjecto.Pessoal & " ORDER BY Pessoal.NumeroEmpregado"
				rsAuxi = FastExecReader(strCampos)

				If MsgOk = 2 Then
					strSql = "Início do envio de dados para o relógio nº " & Num_Relogio
					MsgBox(strSql)
				End If

				lngIdUtilizador = 0

				'Enviar os dados para o Terminal
				Dim j As Integer = 0
				If strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face" Then
					Do While Not j > rsAuxi.Rows.Count - 1

						lngIdUtilizador = rsAuxi.Rows(j)("NumeroEmpregado")
						' A null column falls back to a default: an empty string, type 0, or
						' active.
						If Not IsDBNull(rsAuxi.Rows(j).Item("NomeAbreviado")) Then strNomeAbr = rsAuxi.Rows(j)("NomeAbreviado") Else strNomeAbr = "" 'Tamanho 16
						If Not IsDBNull(rsAuxi.Rows(j).Item("SenhaRelogio")) Then strPassword = rsAuxi.Rows(j)("SenhaRelogio") Else strPassword = "" 'Tamanho 2
						If Not IsDBNull(rsAuxi.Rows(j).Item("TipoUtilizador")) Then TipoUtilizador = rsAuxi.Rows(j)("TipoUtilizador") Else TipoUtilizador = 0
						If Not IsDBNull(rsAuxi.Rows(j).Item("Activo")) Then ActivoW = rsAuxi.Rows(j)("Activo") Else ActivoW = True
						If Not IsDBNull(rsAuxi.Rows(j).Item("CodigoCartao")) Then strCodigoCartao = rsAuxi.Rows(j)("CodigoCartao") Else strCodigoCartao = ""
						If Not IsDBNull(rsAuxi.Rows(j).Item("GrupoHorarioAcesso")) Then lngGrupoAcesso = rsAuxi.Rows(j)("GrupoHorarioAcesso") Else lngGrupoAcesso = 0
						If Not IsDBNull(rsAuxi.Rows(j).Item("HorariosAcesso")) Then strHorariosAcesso = rsAuxi.Rows(j)("HorariosAcesso") Else strHorariosAcesso = ""

						' The card is staged with SetStrCardNumber just before the user record is
						' written.
						If strCodigoCartao <> "" Then CZKEM1.SetStrCardNumber(strCodigoCartao)
						' SSR models take the user id as text. Trim removes the leading space that
						' Str adds to positive numbers.
						RetValCadUt = CZKEM1.SSR_SetUserInfo(Num_Relogio, Trim(Str(lngIdUtilizador)), strNomeAbr, strPassword, TipoUtilizador, ActivoW)
						If RetValCadUt Then
							lngTotalUtilizadores = lngTotalUtilizadores + 1
							If lngEvento > 0 Then
								strSql = "Insert Into sisEventosPessoal(Evento, NumeroEmpregado) Values(" & lngEvento & ", " & lngIdUtilizador & ")"
								lngAfectados = FastExecNonQuery(strSql)
							End If
						Else
							If MsgOk = 2 Then
								strSql = "Erro ao enviar dados do Empregado nº " & lngIdUtilizador & " para o relógio nº " & Num_Relogio
								MsgBox(strSql)
							End If

						End If
						j = j + 1
					Loop
				Else
					Do While Not j > rsAuxi.Rows.Count - 1
						lngIdUtilizador = rsAuxi.Rows(j)("NumeroEmpregado")
						If Not IsDBNull(rsAuxi.Rows(j).Item("NomeAbreviado")) Then strNomeAbr = rsAuxi.Rows(j)("NomeAbreviado") Else strNomeAbr = "" 'Tamanho 16
						If Not IsDBNull(rsAuxi.Rows(j).Item("SenhaRelogio")) Then strPassword = rsAuxi.Rows(j)("SenhaRelogio") Else strPassword = "" 'Tamanho 2
						If Not IsDBNull(rsAuxi.Rows(j).Item("TipoUtilizador")) Then TipoUtilizador = rsAuxi.Rows(j)("TipoUtilizador") Else TipoUtilizador = 0
						If Not IsDBNull(rsAuxi.Rows(j).Item("Activo")) Then ActivoW = rsAuxi.Rows(j)("Activo") Else ActivoW = True
						If Not IsDBNull(rsAuxi.Rows(j).Item("CodigoCartao")) Then strCodigoCartao = rsAuxi.Rows(j)("CodigoCartao") Else strCodigoCartao = ""
						If Not IsDBNull(rsAuxi.Rows(j).Item("GrupoHorarioAcesso")) Then lngGrupoAcesso = rsAuxi.Rows(j)("GrupoHorarioAcesso") Else lngGrupoAcesso = 0
						If Not IsDBNull(rsAuxi.Rows(j).Item("HorariosAcesso")) Then strHorariosAcesso = rsAuxi.Rows(j)("HorariosAcesso") Else strHorariosAcesso = ""

						If strCodigoCartao <> "" Then CZKEM1.SetStrCardNumber(strCodigoCartao)
						RetValCadUt = CZKEM1.SetUserInfo(Num_Relogio, lngIdUtilizador, strNomeAbr, strPassword, TipoUtilizador, ActivoW)
						' The group and time zones are sent only when set. Their results do not
						' affect the count, which depends only on SetUserInfo.
						If lngGrupoAcesso <> 0 Then CZKEM1.SetUserGroup(Num_Relogio, lngIdUtilizador, lngGrupoAcesso)
						If strHorariosAcesso <> "" Then CZKEM1.SetUserTZStr(Num_Relogio, lngIdUtilizador, strHorariosAcesso)
						If RetValCadUt Then
							lngTotalUtilizadores = lngTotalUtilizadores + 1
							If lngEvento > 0 Then
								strSql = "Insert Into sisEventosPessoal(Evento, NumeroEmpregado) Values(" & lngEvento & ", " & lngIdUtilizador & ")"
								lngAfectados = FastExecNonQuery(strSql)
							End If
						Else
							If MsgOk = 2 Then
								strSql = "Erro ao enviar dados do Empregado nº " & lngIdUtilizador & " para o relógio nº " & Num_Relogio
								MsgBox(strSql)
							End If

						End If

						j = j + 1
					Loop
				End If

				rsAuxi.Clear()
				' The clock refreshes its data and is enabled again only in the database branch.
				' The file branch does not make these calls.
				CZKEM1.RefreshData(Resultado)
				CZKEM1.EnableDevice(Resultado, True)

				If lngEvento > 0 Then
					strSql = "Update sisEventos Set sisEventos.Status=1 Where Contador=" & lngEvento
					lngAfectados = FastExecNonQuery(strSql)
				End If

			ElseIf FicheiroTXT <> "" Then
				' The array is filled with file paths, and the loop reads them in order until it
				' reaches the first empty entry.
				VerFicheiros(FicheiroTXT, matrizRecolha, False)
				Dim s As Integer = 0
				Do While matrizRecolha(s) <> ""
					Using sr As StreamReader = New StreamReader(matrizRecolha(s))
						Do While (sr.EndOfStream <> True)

							Dim linha As String = sr.ReadLine()
							Dim ss As String = linha
							RetValCadUt = False
							' Lines without a comma are not sent but still reach the failure
							' branch below, which shows a message box in verbose mode.
							If ss > "" And InStr(1, ss, strSeparador) <> 0 Then
								Dim Dados() As String = Split(ss, strSeparador)

								' Fields 1 to 5 follow the layout written by the read routine, and
								' field 0 (the source clock) is ignored. The password is never
								' read from the file, so it stays empty.
								lngIdUtilizador = Val(Dados(1))
								strNomeAbr = Dados(2) 'Tamanho 16
								TipoUtilizador = Val(Dados(3))
								If Dados(4) = "True" Then ActivoW = True Else ActivoW = False
								If UBound(Dados) >= 5 Then strCodigoCartao = Dados(5) Else strCodigoCartao = ""

								If strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_Face" Then
									If strCodigoCartao <> "" Then CZKEM1.SetStrCardNumber(strCodigoCartao)
									RetValCadUt = CZKEM1.SSR_SetUserInfo(Num_Relogio, Trim(Str(lngIdUtilizador)), strNomeAbr, strPassword, TipoUtilizador, ActivoW)
								Else
									If strCodigoCartao <> "" Then CZKEM1.SetStrCardNumber(strCodigoCartao)
									RetValCadUt = CZKEM1.SetUserInfo(Num_Relogio, lngIdUtilizador, strNomeAbr, strPassword, TipoUtilizador, ActivoW)
									' In this branch the group and time-zone variables keep their
									' initial 0 and empty values, so these two calls are skipped.
									If lngGrupoAcesso <> 0 Then CZKEM1.SetUserGroup(Num_Relogio, lngIdUtilizador, lngGrupoAcesso)
									If strHorariosAcesso <> "" Then CZKEM1.SetUserTZStr(Num_Relogio, lngIdUtilizador, strHorariosAcesso)
								End If
							End If
							If RetValCadUt Then
								lngTotalUtilizadores = lngTotalUtilizadores + 1
								' lngEvento is always 0 here, since the event is only looked up
								' when a database exists, so no event rows are written for file
								' uploads.
								If lngEvento > 0 Then
									strSql = "Insert Into sisEventosPessoal(Evento, NumeroEmpregado) Values(" & lngEvento & ", " & lngIdUtilizador & ")"
									lngAfectados = FastExecNonQuery(strSql)
								End If
							Else
								If MsgOk = 2 Then
									strSql = "Erro ao enviar dados do Empregado nº " & lngIdUtilizador & " para o relógio nº " & Num_Relogio
									MsgBox(strSql)
								End If
							End If
						Loop
					End Using
					s = s + 1
				Loop

			Else
				Return -2

			End If
        Else
            Return -1
        End If

		Return lngTotalUtilizadores

error_desactivado_03_02_2014:
        GravaLinha(".\ErrosWS.txt", "Erro ao enviar dados utilizador Relógio")
        Return lngTotalUtilizadores

	End Function

End Class
