<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLigarBDSql
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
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
      Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmLigarBDSql))
      Me.lstFicheiros = New System.Windows.Forms.RichTextBox
      Me.RotuloCodigo = New System.Windows.Forms.Label
      Me.Label1 = New System.Windows.Forms.Label
      Me.Label2 = New System.Windows.Forms.Label
      Me.Label3 = New System.Windows.Forms.Label
      Me.Label4 = New System.Windows.Forms.Label
      Me.txtNomeServidor = New System.Windows.Forms.TextBox
      Me.txtNomeAdministrador = New System.Windows.Forms.TextBox
      Me.txtNomeBD = New System.Windows.Forms.TextBox
      Me.txtNomeUtilizador = New System.Windows.Forms.TextBox
      Me.txtPassWordUtilizador = New System.Windows.Forms.TextBox
      Me.Label5 = New System.Windows.Forms.Label
      Me.txtPassWordAdministrador = New System.Windows.Forms.TextBox
      Me.Label6 = New System.Windows.Forms.Label
      Me.txtNomeODBC = New System.Windows.Forms.TextBox
      Me.Label7 = New System.Windows.Forms.Label
      Me.txtCaminho = New System.Windows.Forms.TextBox
      Me.Label8 = New System.Windows.Forms.Label
      Me.DesligarBD = New System.Windows.Forms.Button
      Me.LigarBD = New System.Windows.Forms.Button
      Me.SuspendLayout()
      '
      'lstFicheiros
      '
      Me.lstFicheiros.AccessibleRole = System.Windows.Forms.AccessibleRole.Column
      Me.lstFicheiros.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
      Me.lstFicheiros.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.lstFicheiros.Location = New System.Drawing.Point(32, 321)
      Me.lstFicheiros.Name = "lstFicheiros"
      Me.lstFicheiros.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Vertical
      Me.lstFicheiros.Size = New System.Drawing.Size(686, 149)
      Me.lstFicheiros.TabIndex = 7
      Me.lstFicheiros.Text = ""
      '
      'RotuloCodigo
      '
      Me.RotuloCodigo.AutoSize = True
      Me.RotuloCodigo.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.RotuloCodigo.Location = New System.Drawing.Point(28, 24)
      Me.RotuloCodigo.Name = "RotuloCodigo"
      Me.RotuloCodigo.Size = New System.Drawing.Size(196, 20)
      Me.RotuloCodigo.TabIndex = 8
      Me.RotuloCodigo.Text = "Nome do Servidor de BD"
      '
      'Label1
      '
      Me.Label1.AutoSize = True
      Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.Label1.ForeColor = System.Drawing.SystemColors.Desktop
      Me.Label1.Location = New System.Drawing.Point(28, 64)
      Me.Label1.Name = "Label1"
      Me.Label1.Size = New System.Drawing.Size(215, 20)
      Me.Label1.TabIndex = 9
      Me.Label1.Text = "Nome Administrador de BD"
      '
      'Label2
      '
      Me.Label2.AutoSize = True
      Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.Label2.Location = New System.Drawing.Point(28, 100)
      Me.Label2.Name = "Label2"
      Me.Label2.Size = New System.Drawing.Size(106, 20)
      Me.Label2.TabIndex = 10
      Me.Label2.Text = "Nome da BD"
      '
      'Label3
      '
      Me.Label3.AutoSize = True
      Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.Label3.Location = New System.Drawing.Point(28, 138)
      Me.Label3.Name = "Label3"
      Me.Label3.Size = New System.Drawing.Size(205, 20)
      Me.Label3.TabIndex = 11
      Me.Label3.Text = "Nome do Utilizador da BD"
      '
      'Label4
      '
      Me.Label4.AutoSize = True
      Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.Label4.Location = New System.Drawing.Point(28, 288)
      Me.Label4.Name = "Label4"
      Me.Label4.Size = New System.Drawing.Size(296, 20)
      Me.Label4.TabIndex = 12
      Me.Label4.Text = "Ficheiros da BD (1º .MDF, 2º .LDF,...) "
      '
      'txtNomeServidor
      '
      Me.txtNomeServidor.Location = New System.Drawing.Point(249, 24)
      Me.txtNomeServidor.Name = "txtNomeServidor"
      Me.txtNomeServidor.Size = New System.Drawing.Size(469, 22)
      Me.txtNomeServidor.TabIndex = 13
      '
      'txtNomeAdministrador
      '
      Me.txtNomeAdministrador.Location = New System.Drawing.Point(249, 62)
      Me.txtNomeAdministrador.Name = "txtNomeAdministrador"
      Me.txtNomeAdministrador.Size = New System.Drawing.Size(112, 22)
      Me.txtNomeAdministrador.TabIndex = 14
      '
      'txtNomeBD
      '
      Me.txtNomeBD.Location = New System.Drawing.Point(249, 100)
      Me.txtNomeBD.Name = "txtNomeBD"
      Me.txtNomeBD.Size = New System.Drawing.Size(112, 22)
      Me.txtNomeBD.TabIndex = 15
      '
      'txtNomeUtilizador
      '
      Me.txtNomeUtilizador.Location = New System.Drawing.Point(249, 138)
      Me.txtNomeUtilizador.Name = "txtNomeUtilizador"
      Me.txtNomeUtilizador.Size = New System.Drawing.Size(112, 22)
      Me.txtNomeUtilizador.TabIndex = 16
      '
      'txtPassWordUtilizador
      '
      Me.txtPassWordUtilizador.Location = New System.Drawing.Point(606, 140)
      Me.txtPassWordUtilizador.Name = "txtPassWordUtilizador"
      Me.txtPassWordUtilizador.Size = New System.Drawing.Size(112, 22)
      Me.txtPassWordUtilizador.TabIndex = 18
      '
      'Label5
      '
      Me.Label5.AutoSize = True
      Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.Label5.Location = New System.Drawing.Point(370, 138)
      Me.Label5.Name = "Label5"
      Me.Label5.Size = New System.Drawing.Size(186, 20)
      Me.Label5.TabIndex = 17
      Me.Label5.Text = "PassWord do Utilizador"
      '
      'txtPassWordAdministrador
      '
      Me.txtPassWordAdministrador.Location = New System.Drawing.Point(606, 64)
      Me.txtPassWordAdministrador.Name = "txtPassWordAdministrador"
      Me.txtPassWordAdministrador.Size = New System.Drawing.Size(112, 22)
      Me.txtPassWordAdministrador.TabIndex = 20
      '
      'Label6
      '
      Me.Label6.AutoSize = True
      Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.Label6.Location = New System.Drawing.Point(370, 62)
      Me.Label6.Name = "Label6"
      Me.Label6.Size = New System.Drawing.Size(219, 20)
      Me.Label6.TabIndex = 19
      Me.Label6.Text = "PassWord do Administrador"
      '
      'txtNomeODBC
      '
      Me.txtNomeODBC.Location = New System.Drawing.Point(606, 104)
      Me.txtNomeODBC.Name = "txtNomeODBC"
      Me.txtNomeODBC.Size = New System.Drawing.Size(112, 22)
      Me.txtNomeODBC.TabIndex = 22
      Me.txtNomeODBC.Visible = False
      '
      'Label7
      '
      Me.Label7.AutoSize = True
      Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.Label7.Location = New System.Drawing.Point(370, 102)
      Me.Label7.Name = "Label7"
      Me.Label7.Size = New System.Drawing.Size(131, 20)
      Me.Label7.TabIndex = 21
      Me.Label7.Text = "Nome do ODBC"
      Me.Label7.Visible = False
      '
      'txtCaminho
      '
      Me.txtCaminho.Location = New System.Drawing.Point(249, 248)
      Me.txtCaminho.Name = "txtCaminho"
      Me.txtCaminho.Size = New System.Drawing.Size(469, 22)
      Me.txtCaminho.TabIndex = 24
      '
      'Label8
      '
      Me.Label8.AutoSize = True
      Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.Label8.Location = New System.Drawing.Point(28, 248)
      Me.Label8.Name = "Label8"
      Me.Label8.Size = New System.Drawing.Size(192, 20)
      Me.Label8.TabIndex = 23
      Me.Label8.Text = "Caminho da BD (MDF) :"
      '
      'DesligarBD
      '
      Me.DesligarBD.ForeColor = System.Drawing.SystemColors.Desktop
      Me.DesligarBD.Location = New System.Drawing.Point(551, 508)
      Me.DesligarBD.Name = "DesligarBD"
      Me.DesligarBD.Size = New System.Drawing.Size(167, 44)
      Me.DesligarBD.TabIndex = 25
      Me.DesligarBD.Text = "DesligarBD"
      Me.DesligarBD.UseVisualStyleBackColor = True
      '
      'LigarBD
      '
      Me.LigarBD.FlatAppearance.BorderColor = System.Drawing.Color.DarkBlue
      Me.LigarBD.ForeColor = System.Drawing.SystemColors.Desktop
      Me.LigarBD.Location = New System.Drawing.Point(32, 508)
      Me.LigarBD.Name = "LigarBD"
      Me.LigarBD.Size = New System.Drawing.Size(188, 44)
      Me.LigarBD.TabIndex = 26
      Me.LigarBD.Text = "LigarBD"
      Me.LigarBD.UseVisualStyleBackColor = True
      '
      'frmLigarBDSql
      '
      Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
      Me.ClientSize = New System.Drawing.Size(749, 578)
      Me.Controls.Add(Me.LigarBD)
      Me.Controls.Add(Me.DesligarBD)
      Me.Controls.Add(Me.txtCaminho)
      Me.Controls.Add(Me.Label8)
      Me.Controls.Add(Me.txtNomeODBC)
      Me.Controls.Add(Me.Label7)
      Me.Controls.Add(Me.txtPassWordAdministrador)
      Me.Controls.Add(Me.Label6)
      Me.Controls.Add(Me.txtPassWordUtilizador)
      Me.Controls.Add(Me.Label5)
      Me.Controls.Add(Me.txtNomeUtilizador)
      Me.Controls.Add(Me.txtNomeBD)
      Me.Controls.Add(Me.txtNomeAdministrador)
      Me.Controls.Add(Me.txtNomeServidor)
      Me.Controls.Add(Me.Label4)
      Me.Controls.Add(Me.Label3)
      Me.Controls.Add(Me.Label2)
      Me.Controls.Add(Me.Label1)
      Me.Controls.Add(Me.RotuloCodigo)
      Me.Controls.Add(Me.lstFicheiros)
      Me.Cursor = System.Windows.Forms.Cursors.Default
      Me.ForeColor = System.Drawing.SystemColors.Desktop
      Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
      Me.HelpButton = True
      Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
      Me.ImeMode = System.Windows.Forms.ImeMode.[On]
      Me.Name = "frmLigarBDSql"
      Me.Text = "Ligar Base Dados Sql"
      Me.ResumeLayout(False)
      Me.PerformLayout()

   End Sub
   Friend WithEvents lstFicheiros As System.Windows.Forms.RichTextBox
   Friend WithEvents RotuloCodigo As System.Windows.Forms.Label
   Friend WithEvents Label1 As System.Windows.Forms.Label
   Friend WithEvents Label2 As System.Windows.Forms.Label
   Friend WithEvents Label3 As System.Windows.Forms.Label
   Friend WithEvents Label4 As System.Windows.Forms.Label
   Friend WithEvents txtNomeServidor As System.Windows.Forms.TextBox
   Friend WithEvents txtNomeAdministrador As System.Windows.Forms.TextBox
   Friend WithEvents txtNomeBD As System.Windows.Forms.TextBox
   Friend WithEvents txtNomeUtilizador As System.Windows.Forms.TextBox
   Friend WithEvents txtPassWordUtilizador As System.Windows.Forms.TextBox
   Friend WithEvents Label5 As System.Windows.Forms.Label
   Friend WithEvents txtPassWordAdministrador As System.Windows.Forms.TextBox
   Friend WithEvents Label6 As System.Windows.Forms.Label
   Friend WithEvents txtNomeODBC As System.Windows.Forms.TextBox
   Friend WithEvents Label7 As System.Windows.Forms.Label
   Friend WithEvents txtCaminho As System.Windows.Forms.TextBox
   Friend WithEvents Label8 As System.Windows.Forms.Label
   Friend WithEvents DesligarBD As System.Windows.Forms.Button
   Friend WithEvents LigarBD As System.Windows.Forms.Button
End Class
