' Reads ZK time clocks and sends attendance records kept in a local backup file to a web service
' over SOAP. When a CronosWeb address is set, LerRelogioZK builds a SOAP client, fetches the last
' collection date into dtDataUltimaRecolha and replays Backup.txt through ImportarFicheiroTxt. It
' then opens the clock and hands the reading to RecolhaPonto_ZK. AcertoDataHoraRelogioZK opens the
' clock the same way and copies the computer's time onto it through the shared CZKEM1 object.
' Errors are shown in message boxes only when msgOK is 2.
Imports zkemkeeper
Imports System.Data.OleDb

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmRelogiosZK
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' One SDK object shared by the whole form; the time adjustment calls SetDeviceTime2 on it once
    ''' iniciarComunicacaoRelogioZK has succeeded.
    ''' </summary>
    Public CZKEM1 As New CZKEM

    Private Declare Function GetTickCount Lib "kernel32" () As Long

    Public Sub New()
        InitializeComponent()
    End Sub

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' This runs in Finally so the base form is disposed even if disposing the components
            ' throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Exigido pelo Windows Form Designer

    'OBSERVAÇÃO: O procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRelogiosZK))
        Me.RotuloCodigo = New System.Windows.Forms.Label()
        Me.RotuloData = New System.Windows.Forms.Label()
        Me.RotuloHora = New System.Windows.Forms.Label()
        Me.RotuloUtente = New System.Windows.Forms.Label()
        Me.RotuloProxRef = New System.Windows.Forms.Label()
        Me.RotuloRefActual = New System.Windows.Forms.Label()
        Me.Dados0 = New System.Windows.Forms.RichTextBox()
        Me.Dados1 = New System.Windows.Forms.RichTextBox()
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
    ''' Returns whatever RecolhaPonto_ZK returns when the clock answers, or -1 when communication
    ''' cannot be started. The web steps before it never set the result, because their errors are
    ''' caught and execution resumes.
    ''' </summary>
    Public Function LerRelogioZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, strModeloRelogio As String, intBaud_Rate As Long, DataUltimaRecolha As Date, ByVal dblEliminar As Boolean) As Long
        On Error GoTo TrataErro
        ' iEr records the last step reached, so the error message can show where the SOAP setup
        ' failed.
        Dim iEr As Integer = 1
        Dim strUrl As String
        Dim objSClient As Object
        Dim ok As Boolean
        Dim strSql As String

        'Obter o enderero do serwer do croneyo
        If CronosWeb <> "" Then
            ' Errors from here until the handler is switched back are reported with a hint to
            ' install the SOAP toolkit, and are then skipped by Resume Next.
            On Error GoTo TrataSoapErro
            iEr = 2
            strUrl = CronosWeb & "/cronosservice.asmx?wsdl"
            objSClient = CreateObject("MSSOAP.SoapClient30")
            iEr = 3
            objSClient.ClientProperty("ServerHTTPRequest") = True
            iEr = 4
            objSClient.mssoapinit(strUrl)
            iEr = 5

            iEr = 6
            objSClient.ConnectorProperty("EnableAutoProxy") = True
            iEr = 7
            strSql = objSClient.LerCamposTabela("sisConfiguracaoGeral", "DataUltimaRecolha", "Codigo=1")
            If strSql <> "" Then
                ' The semicolons in the returned field text are removed before the text is stored
                ' in dtDataUltimaRecolha.
                dtDataUltimaRecolha = LordaVex.FuncoesWeb.StrTran(strSql, ";", "", 0, 0)
            End If

            ok = True

            On Error GoTo TrataErro
            ' Backup.txt is looked up in the current working directory. It is deleted only when
            ' the import returns True.
            If ok And Dir$(".\Backup.txt") = "Backup.txt" Then
                If ImportarFicheiroTxt(".\Backup.txt", objSClient) = True Then
                    Kill(".\Backup.txt")
                End If
            End If

        End If

        MostrarEvolucao("", "Iniciar comunicação com relógio nº " & Num_Relogio & " - Aguarde um pouco sff...")

        If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then
            LerRelogioZK = RecolhaPonto_ZK(Num_Relogio, strModeloRelogio, DataUltimaRecolha, dblEliminar, strEndereco)
            ' When intReset is 1, the clock is reinitialised after a collection.
            If intReset = 1 Then
                InicializarRelogio(Num_Relogio)
            End If

        Else
            LerRelogioZK = -1
        End If
        Exit Function

TrataErro:
        If msgOK = 2 Then
            MsgBox("Erro imprevisto em (LerRelogioZK) Linha: " & iEr & " CronosWeb: " & CronosWeb & " " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If
        ok = False
        ' Resume Next continues with the statement after the failing one, so an error does not end
        ' the function by itself.
        Resume Next
TrataSoapErro:
        If msgOK = 2 Then
            MsgBox("Erro imprevisto em (LerRelogioZK) Linha: " & iEr & " CronosWeb: " & CronosWeb & " " & Err.Description & " Inatalar: soapsdk.exe", MsgBoxStyle.Critical, "Erro")
        End If
        ok = False
        Resume Next

    End Function

    Public Function ImportarFicheiroTxt(ByVal FileName As String, ByVal objSClient As Object) As Boolean
        On Error GoTo TrataErro
        Dim strLinha() As String
        Dim lngUser As Long
        Dim dtData As Date
        Dim intVerifyMode As Integer
        Dim lngDataMinima As Long
        Dim lngDataMaxima As Long
        Dim dt1 As Date
        Dim dt2 As Date
        Dim strResultado As String
        Dim strLinhaLida As String
        Dim strLinhaImportador As String

        ' Despite their names, these two track the lowest and highest user number imported.
        ' Starting at 99999999 and 0 lets the first accepted line set both.
        lngDataMinima = 99999999
        lngDataMaxima = 0
        dt1 = Now         'Data mais antiga
        ' Nothing for a Date is its minimum value, so any record date replaces it as the newest.
        dt2 = Nothing     'Data mais recente

        Dim wFile As Integer
        wFile = FreeFile

        Using lineReader As New System.IO.StreamReader(FileName)
            Do While (lineReader.EndOfStream = False)
                strLinhaLida = lineReader.ReadLine
                strLinhaImportador = strLinhaLida
                Select Case strLinhaImportador
                    Case ""
                    Case Else
                        ' Each non-empty line is read as verify mode, user number and date-time,
                        ' separated by commas. For example, accepted users 7 then 3 leave the
                        ' range at 3 to 7.
                        strLinha = Split(strLinhaImportador, ",")

                        intVerifyMode = Val(strLinha(0))
                        lngUser = Val(strLinha(1))
                        dtData = strLinha(2)

                        strResultado = objSClient.InserirPonto(lngUser, Format(dtData, "yyyy-MM-dd HH:mm"), intVerifyMode, 0)
                        ' Any reply that contains Ok counts as accepted. Any other reply stops the
                        ' import at once with False, which leaves the remaining lines and the file
                        ' in place for a later run.
                        If InStr(1, strResultado, "Ok") > 0 Then
                            ImportarFicheiroTxt = True

                            If lngDataMinima > lngUser Then
                                lngDataMinima = lngUser
                            End If

                            If lngDataMaxima < lngUser Then
                                lngDataMaxima = lngUser
                            End If

                            If dt1 > dtData Then
                                dt1 = dtData
                            End If
                            If dt2 < dtData Then
                                dt2 = dtData
                            End If
                        Else
                            ImportarFicheiroTxt = False
                            Exit Function
                        End If

                End Select
            Loop
        End Using

        ' The summary event, code 12, carries the user range and the oldest and newest dates. It
        ' is sent only if some accepted line had a user number above zero; an empty file still
        ' returns True.
        If lngDataMaxima > 0 Then
            strResultado = objSClient.inserirEvento(12, 0, Format(Now, "yyyy-MM-dd HH:mm"), lngDataMinima, lngDataMaxima, Format(dt1, "yyyy-MM-dd"), Format(dt2, "yyyy-MM-dd"))
        End If

        ImportarFicheiroTxt = True
        Exit Function
' On any error the import ends and returns False, so the file is kept.
TrataErro:
        Return False
        Resume Next
    End Function

    Public Function AcertoDataHoraRelogioZK(ByVal strEndereco As String, ByVal Num_Relogio As Byte, intBaud_Rate As Long) As Boolean
        On Error GoTo TrataErro

        AcertoDataHoraRelogioZK = False

        If iniciarComunicacaoRelogioZK(strEndereco, Num_Relogio, intBaud_Rate) Then

            If msgOK = 2 Then
                MsgBox("Iniciar acerto data hora do relógio nº " & Num_Relogio & " endereço = " & strEndereco, vbOKOnly)
            End If

            ' The clock is set from the computer's current time. Negating the Boolean result gives
            ' 1 or 0, which converts back to True or False.
            AcertoDataHoraRelogioZK = (-(CZKEM1.SetDeviceTime2(Num_Relogio, Year(Now), Month(Now), DatePart(DateInterval.Day, Now), Hour(Now), Minute(Now), Second(Now))))

        End If

        Exit Function
TrataErro:
        If msgOK = 2 Then
            MsgBox("Erro imprevisto em (AcertoDataHoraRelogioZK): " & Err.Description, MsgBoxStyle.Critical, "Erro")
        End If
        ' On a failure the result stays False as set at the start.
        Exit Function

    End Function

End Class
