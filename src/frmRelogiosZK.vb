' Runs one ZK time clock operation, chosen by the shared IntOperacao value, as this window loads,
' and talks to the clock through the zkemkeeper CZKEM component. The load handler takes the clock
' address, number and baud from shared settings or from the Relogios table. It then calls the
' routines that start communication, collect punches, or move templates and users, and reports
' each returned count or negative code in a message box or a log line. For punch collection with a
' web service configured, LerRelogioZK first builds a SOAP client, reads the last collection date
' from the server and replays a pending backup file through ImportarFicheiroTxt, and only then
' contacts the clock.
Imports System.IO
Imports WelnoLia.LordaVex.FuncoesWeb

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmRelogiosZK
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Declared WithEvents so the form can handle events the clock raises; the load handler
    ''' registers for them only in operations 14 and 15.
    ''' </summary>
    Public WithEvents CZKEM1 As New zkemkeeper.CZKEM

    'Variáveis para o TimeOut da Leitura ver plRecolherPontos
    Public lerRelogioZK_Hide As Boolean
    Public OnFingerTime As Long
    Public VerifyTime As Long
    Public dtTime As DateTime
    Public dtTime2 As DateTime

    ''' <summary>
    ''' Reset to False each time the form loads.
    ''' </summary>
    Public sair As Boolean

    Public strNumeroSerie As String
    Public strCodigoProduto As String
    Public strDeviceMac As String
    Private dtPeriodicidadeEventos As Date

    Private Declare Function GetTickCount Lib "kernel32" () As Long

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Clean up any resources being used.
    ''' </summary>
    ''' <remarks></remarks>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base disposal run even if disposing the designer components
        ' throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRelogiosZK))
        Me.RotuloCodigo = New System.Windows.Forms.Label
        Me.RotuloData = New System.Windows.Forms.Label
        Me.RotuloHora = New System.Windows.Forms.Label
        Me.RotuloUtente = New System.Windows.Forms.Label
        Me.RotuloProxRef = New System.Windows.Forms.Label
        Me.RotuloRefActual = New System.Windows.Forms.Label
        Me.Dados0 = New System.Windows.Forms.RichTextBox
        Me.Dados1 = New System.Windows.Forms.RichTextBox
        Me.SuspendLayout()
        '
        'RotuloCodigo
        '
        Me.RotuloCodigo.AutoSize = True
        Me.RotuloCodigo.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RotuloCodigo.Location = New System.Drawing.Point(38, 8)
        Me.RotuloCodigo.Name = "RotuloCodigo"
        Me.RotuloCodigo.Size = New System.Drawing.Size(61, 20)
        Me.RotuloCodigo.TabIndex = 0
        Me.RotuloCodigo.Text = "Código"
        '
        'RotuloData
        '
        Me.RotuloData.AutoSize = True
        Me.RotuloData.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RotuloData.Location = New System.Drawing.Point(142, 8)
        Me.RotuloData.Name = "RotuloData"
        Me.RotuloData.Size = New System.Drawing.Size(45, 20)
        Me.RotuloData.TabIndex = 1
        Me.RotuloData.Text = "Data"
        '
        'RotuloHora
        '
        Me.RotuloHora.AutoSize = True
        Me.RotuloHora.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RotuloHora.Location = New System.Drawing.Point(268, 8)
        Me.RotuloHora.Name = "RotuloHora"
        Me.RotuloHora.Size = New System.Drawing.Size(46, 20)
        Me.RotuloHora.TabIndex = 2
        Me.RotuloHora.Text = "Hora"
        '
        'RotuloUtente
        '
        Me.RotuloUtente.AutoSize = True
        Me.RotuloUtente.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RotuloUtente.Location = New System.Drawing.Point(388, 8)
        Me.RotuloUtente.Name = "RotuloUtente"
        Me.RotuloUtente.Size = New System.Drawing.Size(58, 20)
        Me.RotuloUtente.TabIndex = 3
        Me.RotuloUtente.Text = "Nome "
        '
        'RotuloProxRef
        '
        Me.RotuloProxRef.AutoSize = True
        Me.RotuloProxRef.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RotuloProxRef.Location = New System.Drawing.Point(848, 8)
        Me.RotuloProxRef.Name = "RotuloProxRef"
        Me.RotuloProxRef.Size = New System.Drawing.Size(135, 20)
        Me.RotuloProxRef.TabIndex = 4
        Me.RotuloProxRef.Text = "Próxima refeição"
        Me.RotuloProxRef.Visible = False
        '
        'RotuloRefActual
        '
        Me.RotuloRefActual.AutoSize = True
        Me.RotuloRefActual.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RotuloRefActual.Location = New System.Drawing.Point(674, 8)
        Me.RotuloRefActual.Name = "RotuloRefActual"
        Me.RotuloRefActual.Size = New System.Drawing.Size(125, 20)
        Me.RotuloRefActual.TabIndex = 5
        Me.RotuloRefActual.Text = "Refeição actual"
        Me.RotuloRefActual.Visible = False
        '
        'Dados0
        '
        Me.Dados0.AccessibleRole = System.Windows.Forms.AccessibleRole.Column
        Me.Dados0.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.Dados0.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Dados0.Location = New System.Drawing.Point(16, 31)
        Me.Dados0.Name = "Dados0"
        Me.Dados0.Size = New System.Drawing.Size(600, 391)
        Me.Dados0.TabIndex = 10
        Me.Dados0.Text = ""
        '
        'Dados1
        '
        Me.Dados1.AccessibleRole = System.Windows.Forms.AccessibleRole.Column
        Me.Dados1.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.Dados1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Dados1.Location = New System.Drawing.Point(622, 31)
        Me.Dados1.Name = "Dados1"
        Me.Dados1.Size = New System.Drawing.Size(600, 391)
        Me.Dados1.TabIndex = 11
        Me.Dados1.Text = ""
        '
        'frmRelogiosZK
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(1234, 434)
        Me.Controls.Add(Me.Dados1)
        Me.Controls.Add(Me.Dados0)
        Me.Controls.Add(Me.RotuloRefActual)
        Me.Controls.Add(Me.RotuloProxRef)
        Me.Controls.Add(Me.RotuloUtente)
        Me.Controls.Add(Me.RotuloHora)
        Me.Controls.Add(Me.RotuloData)
        Me.Controls.Add(Me.RotuloCodigo)
        Me.HelpButton = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmRelogiosZK"
        Me.Text = "Recolha de dados"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    ''' <summary>
    ''' Declared WithEvents so event handlers can be attached to these controls with Handles
    ''' clauses.
    ''' </summary>
    Friend WithEvents RotuloCodigo As System.Windows.Forms.Label
    Friend WithEvents RotuloData As System.Windows.Forms.Label
    Friend WithEvents RotuloHora As System.Windows.Forms.Label
    Friend WithEvents RotuloUtente As System.Windows.Forms.Label
    Friend WithEvents RotuloProxRef As System.Windows.Forms.Label
    Friend WithEvents RotuloRefActual As System.Windows.Forms.Label
    Friend WithEvents Dados0 As System.Windows.Forms.RichTextBox
    Friend WithEvents Dados1 As System.Windows.Forms.RichTextBox

    ''' <summary>
    ''' Runs the operation in IntOperacao as the form loads, as frmRelogiosDimep_Load does for the
    ''' Dimep clocks: 1 and 33 collect punches from each clock in Relogios, 3, 4 and 5 read, send
    ''' and delete templates, 14 and 15 keep the connection open for online punches and meals, 16,
    ''' 17 and 18 read, send and delete users; the others do nothing.
    ''' </summary>
    Private Sub frmRelogiosZK_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim i As Integer
        Dim nuEnderecos As Long
        Dim Msg As String = ""
        Dim MsgNenhum As String = ""

        sair = False
        Me.Show()
        dtTime = Now

        ' With no address set but a positive nCom, the number becomes the address through implicit
        ' conversion, so nCom 3 gives the address "3".
        If strEndereco = "" And nCom > 0 Then strEndereco = nCom

        ' Collection runs only when at least one destination (Access base, text file or web
        ' service) is set. i starts at 0, and the loop ends at the first row whose column 0 is
        ' empty.
        If (IntOperacao = 1 Or IntOperacao = PrmOperaPEvExecGr) And (BaseAccessCronos <> "" Or FicheiroTXT <> "" Or CronosWeb <> "") Then
            ' An empty address, model or baud column keeps the value of the clock before.
            Do While Relogios(i, 0) <> ""
                numRelogio = Relogios(i, 0)
                If Relogios(i, 1) <> "" Then strEndereco = Relogios(i, 1)
                If Relogios(i, 2) <> "" Then strModeloRelogio = Relogios(i, 2)
                If Relogios(i, 3) <> "" Then intBaud_Rate = Relogios(i, 3)

                ' A negative result means a connection error and 0 means no records; otherwise it
                ' is the record count, so 1 gives "registo" and 2 gives "registos".
                nuEnderecos = LerRelogioZK(strEndereco, numRelogio, strModeloRelogio, intBaud_Rate, dtDataUltimaRecolha, dblEliminarAposRecolha)
                If nuEnderecos <= -1 Then
                    Msg = "Erro na ligação ao relógio nº " & Str(numRelogio)
                ElseIf nuEnderecos = 0 Then
                    Msg = "Não existem registos no relógio " & numRelogio & "."
                Else
                    Msg = "Recolha de (" & nuEnderecos & ") registo" & IIf(nuEnderecos >= 2, "s", "") & " do relógio " & numRelogio & ", efectuada com sucesso."
                End If
                i = i + 1

                ' Each clock is reported before the next one is read, so one message box per clock
                ' can pause the loop.
                If MsgOk = 1 Then MsgBox(Msg, MsgBoxStyle.Information, "Informação")
                If MsgLog = 1 Then GravaLinha(DirectoriaAplicacao & "\LigacaoEquip.Log", Now & " " & Msg)
            Loop

        ElseIf IntOperacao = 3 And (BaseAccessCronos <> "" Or FicheiroTXT <> "") And strEndereco <> "" Then
            ' Operations 3 to 5 need a non-empty address and an Access or text destination;
            ' otherwise nothing runs and MsgNenhum stays empty, so no message is shown.
            nuEnderecos = LerDigitaisRelogioZK(strEndereco, numRelogio, intBaud_Rate)
            Msg = "Leitura de (" & nuEnderecos & ") " & IIf(nuEnderecos >= 2, "digitais", "digital") & " do relógio " & numRelogio & ", efectuada com sucesso."
            MsgNenhum = "Nenhuma digital lida do relógio nº "

        ElseIf IntOperacao = 4 And (BaseAccessCronos <> "" Or FicheiroTXT <> "") And strEndereco <> "" Then
            nuEnderecos = enviarDigitaisRelogioZK(strEndereco, numRelogio, intBaud_Rate)
            Msg = "Envio de (" & nuEnderecos & ") " & IIf(nuEnderecos >= 2, "digitais", "digital") & " para o relógio " & numRelogio & ", efectuada com sucesso."
            MsgNenhum = "Nenhuma digital enviada para o relógio nº "

        ElseIf IntOperacao = 5 And (BaseAccessCronos <> "" Or FicheiroTXT <> "") And strEndereco <> "" Then
            nuEnderecos = EliminarDigitaisRelogioZK(strEndereco, numRelogio, intBaud_Rate)
            Msg = "(" & nuEnderecos & ") " & IIf(nuEnderecos >= 2, "digitais eliminadas ", "digital eliminada ") & " do relógio " & numRelogio & ", efectuada com sucesso."
            MsgNenhum = "Nenhuma digital eliminada do relógio nº "

        ElseIf IntOperacao = 14 Or IntOperacao = 15 Then
            ' The connection stays open: each punch the clock reports runs CZKEM1_OnAttTransactionEx
            ' until the form is closed.
            RotuloRefActual.Visible = (IntOperacao = 15)
            RotuloProxRef.Visible = (IntOperacao = 15)
            ' Events are registered only after communication starts; if it fails, the window stays
            ' open but receives no punches.
            If iniciarComunicacaoRelogioZK(strEndereco, numRelogio, intBaud_Rate) Then
                CZKEM1.RegEvent(numRelogio, 1)
            End If

        ElseIf IntOperacao = 16 Then
            nuEnderecos = LerDadosUtilizadorRelogioZK(strEndereco, numRelogio, intBaud_Rate)
            Msg = "Leitura de dados de (" & nuEnderecos & ") utilizador" & IIf(nuEnderecos >= 2, "es", "") & " lidos do relógio " & numRelogio & ", efectuada com sucesso."
            MsgNenhum = "Nenhum dado lido do relógio nº "

        ElseIf IntOperacao = 17 Then
            nuEnderecos = enviarDadosUtilizadorRelogioZK(strEndereco, numRelogio, intBaud_Rate)
            Msg = "Envio de dados de (" & nuEnderecos & ") utilizador" & IIf(nuEnderecos >= 2, "es", "") & " enviados para o relógio " & numRelogio & ", efectuada com sucesso."
            MsgNenhum = "Nenhum dado enviado para o relógio nº "

        ElseIf IntOperacao = 18 Then
            nuEnderecos = EliminarUtilizadorRelogioZK(strEndereco, numRelogio, intBaud_Rate)
            Msg = "Eliminação de (" & nuEnderecos & ") utilizador" & IIf(nuEnderecos >= 2, "es", "") & "  do relógio " & numRelogio & ", efectuada com sucesso."
            MsgNenhum = "Nenhum utilizador eliminado do relógio nº "
        End If

        ' Operations 3 to 5 and 16 to 18: a box only with MsgOk 1, none for other codes (-3, -9).
        If MsgOk = 1 And MsgNenhum <> "" Then
            ' For operations with no branch above, nuEnderecos stays 0 but MsgNenhum is empty, so
            ' the outer test shows nothing.
            If nuEnderecos > 0 Then
                MsgBox(Msg, MsgBoxStyle.Information, "Informação")
            ElseIf nuEnderecos = -1 Then
                MsgBox("Erro na ligação ao relógio nº " & Str(numRelogio), MsgBoxStyle.Information, "Informação")
            ElseIf nuEnderecos = -2 Then
                MsgBox("Erro na ligação da base de dados", MsgBoxStyle.Information, "Informação")
            ElseIf nuEnderecos = 0 Then
                MsgBox(MsgNenhum & Str(numRelogio), MsgBoxStyle.Information, "Informação")
            End If
        End If
    End Sub

    Public Function LerRelogioZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal strModeloRelogio As String, ByVal intBaud_Rate As Int64, ByVal DataUltimaRecolha As Date, ByVal dblEliminar As Boolean) As Int64

        Dim linha As Integer
        Dim ActualizarWeb As Boolean
        Dim resultado As String
        Dim objSClient As Object
        Dim urlPontos As String

        ' Both handlers end in Resume Next, so after an error the function goes on with the next
        ' statement. Clearing ActualizarWeb makes the later web steps skip.
        On Error GoTo ErrorHandler
        linha = 1

        '------------------
        'Actualizar Web
        '------------------
        If CronosWeb <> "" Then
            ' A separate handler covers the SOAP client setup, so a failure there adds the hint to
            ' install the SOAP toolkit.
            On Error GoTo ErrorHandlerWithActualizarWeb
            ActualizarWeb = True
            ' linha records the last step reached and appears in the error message, which shows
            ' where an error happened.
            linha = 2
            urlPontos = CronosWeb & "/cronosservice.asmx?wsdl"
            objSClient = CreateObject("MSSOAP.SoapClient30")
            linha = 3
            linha = 4
            objSClient.mssoapinit(urlPontos)

            linha = 5
            ' ActualizarWeb is tested again before each web step, because Resume Next continues
            ' even after the client failed to start.
            If ActualizarWeb = True Then
                linha = 6
                objSClient.ConnectorProperty("EnableAutoProxy") = True
            End If

            'Recolher a data de ultima recoha dos servidor (para o caso do utilizador ter apagado o ficheiro de backup e esteja a recolher
            'pontos que já foram recolhidos)
            If ActualizarWeb = True Then
                linha = 7
                resultado = objSClient.LerCamposTabela("sisConfiguracaoGeral", "DataUltimaRecolha", "Codigo=1")
                If resultado <> "" Then
                    ' The semicolons are removed from the server reply and the text is converted
                    ' implicitly to a date in the shared dtDataUltimaRecolha, not in the
                    ' DataUltimaRecolha parameter used below.
                    dtDataUltimaRecolha = StrTran(resultado, ";", "")
                End If
            End If

            On Error GoTo ErrorHandler

            'inserir pontos que ficaram pendentes em ficheiro de backup
            If ActualizarWeb And Dir(".\Backup.txt") = "Backup.txt" Then
                If ImportarFicheiroTxt(".\Backup.txt", objSClient) Then
                    Kill(".\Backup.txt")
                End If
            End If
        End If

        MostrarEvolucao("", "Iniciar comunicação com relógio nº " & Num_Relogio & " - Aguarde um pouco sff...")

        If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then
            ' The count returned by the collection becomes this function's result; the reset runs
            ' afterwards only when intReset is 1.
            LerRelogioZK = RecolhaPonto_ZK(Num_Relogio, strModeloRelogio, DataUltimaRecolha, dblEliminar, strEndereco)

            If intReset = 1 Then
                InicializarRelogio(Num_Relogio)
            End If
        Else
            ' -1 is the value the load handler treats as a connection error.
            LerRelogioZK = -1
        End If
        ' Exit Function keeps normal flow out of the error handlers below.
        Exit Function

ErrorHandler:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (LerRelogioZK) Linha: " & linha & " CronosWeb: " & CronosWeb & " " & Err.Description, vbCritical, "Erro")
        End If
        ActualizarWeb = False
        Resume Next

ErrorHandlerWithActualizarWeb:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (LerRelogioZK) Linha: " & linha & " CronosWeb: " & CronosWeb & " " & Err.Description & " Instalar: soapsdk.exe", vbCritical, "Erro")
        End If
        ActualizarWeb = False
        Resume Next
    End Function

    'Importar um ficheiro txt para o servidor
    'Utilizada para cancelar o upload para o servidor e depois recuperar os registos pendentes
    Public Function ImportarFicheiroTxt(ByVal FileName As String, ByVal objSClient As Object) As Boolean
        On Error GoTo ErrorHandler
        Dim lst() As String
        Dim Utilizador As Long
        Dim DataHora As Date
        Dim Cancelar As Boolean
        Dim minUtilizador As Long = 99999999
        Dim maxUtilizador As Long = 0
        Dim minData As Date = Now()
        Dim maxData As Date = Nothing
        Dim linha As String
        Dim resultado As String
        Dim Leitura As Integer

        'Importar ficheiro para o servidor
        Dim Fnum = FreeFile()

        ' Each non-empty line holds reading code, user number and date-time separated by commas; a
        ' line "2,57,<date time>" sends user 57 with reading code 2.
        Using objSReader As New StreamReader(FileName)
            Do While (objSReader.EndOfStream = False)
                linha = objSReader.ReadLine
                ' Blank lines are skipped without contacting the server.
                Select Case linha
                    Case ""
                        Continue Do
                    Case Else
                        '= Dividir Linha (Campos de channel)
                        lst = Split(linha, ",")
                        Leitura = Val(lst(0))
                        Utilizador = Val(lst(1))
                        DataHora = lst(2)

                        resultado = objSClient.InserirPonto(Utilizador, Format(DataHora, "yyyy-MM-dd HH:mm"), Leitura, 0)

                        ' Any reply containing "Ok" counts as success. The first other reply
                        ' returns False at once, so lines already sent are sent again on the next
                        ' replay.
                        If InStr(1, resultado, "Ok") > 0 Then
                            Cancelar = True

                            ' The range of users and dates accepted is kept for the summary event
                            ' sent after the loop.
                            If minUtilizador > Utilizador Then minUtilizador = Utilizador
                            If maxUtilizador < Utilizador Then maxUtilizador = Utilizador
                            If minData > DataHora Then minData = DataHora
                            If maxData < DataHora Then maxData = DataHora
                        Else
                            Cancelar = False
                            Return Cancelar
                        End If
                End Select
            Loop
        End Using

        ' minUtilizador starts at 99999999 and minData at Now, so they only narrow. The summary
        ' event is sent only when a user number above 0 was inserted.
        If maxUtilizador > 0 Then
            resultado = objSClient.inserirEvento(12, 0, Format(Now(), "yyyy-MM-dd HH:mm"), minUtilizador, maxUtilizador, Format(minData, "yyyy-MM-dd"), Format(maxData, "yyyy-MM-dd"))
        End If

        ImportarFicheiroTxt = True
        Exit Function

ErrorHandler:
        ' Any runtime error, such as a missing field or a date that won't convert, returns False
        ' and leaves the file in place.
        Return False
        Resume Next
    End Function


    Public Function AcertoDataHoraRelogioZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, ByVal intBaud_Rate As Int64) As Boolean
        On Error GoTo ErrorHandler
        ' Stays False when communication fails or an error occurs.
        Dim resultado As Boolean = False ' sem erro

        If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then
            If MsgOk = 2 Then
                MsgBox("Iniciar acerto data hora do relógio nº " & Num_Relogio & " endereço = " & strEndereco)
            End If
            ' The time is set from Now, with each part read by its own call; DatePart with
            ' DateInterval.Day gives the day of the month. A True reply becomes 1 through the
            ' unary minus, 1 = 0 is False, and Not gives True, so the function returns the call's
            ' own result.
            Return Not (-CZKEM1.SetDeviceTime2(Num_Relogio, Year(Now()), Month(Now()), DatePart(DateInterval.Day, Now(), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), Hour(Now()), Minute(Now()), Second(Now())) = 0)
        End If
        Return resultado

ErrorHandler:
        If MsgOk = 2 Then
            MsgBox("Erro imprevisto em (AcertoDataHoraRelogioZK): " & Err.Description, vbCritical, "Erro")
        End If
        Return resultado
    End Function

End Class
