<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRelogiosDimep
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRelogiosDimep))
        Me.RotuloCodigo = New System.Windows.Forms.Label
        Me.RotuloData = New System.Windows.Forms.Label
        Me.RotuloHora = New System.Windows.Forms.Label
        Me.RotuloUtente = New System.Windows.Forms.Label
        Me.RotuloProxRef = New System.Windows.Forms.Label
        Me.RotuloRefActual = New System.Windows.Forms.Label
        Me.Dados = New System.Windows.Forms.RichTextBox
        Me.SuspendLayout()
        '
        'RotuloCodigo
        '
        Me.RotuloCodigo.AutoSize = True
        Me.RotuloCodigo.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RotuloCodigo.Location = New System.Drawing.Point(48, 8)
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
        Me.RotuloUtente.Size = New System.Drawing.Size(107, 20)
        Me.RotuloUtente.TabIndex = 3
        Me.RotuloUtente.Text = "Nome Utente"
        '
        'RotuloProxRef
        '
        Me.RotuloProxRef.AutoSize = True
        Me.RotuloProxRef.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RotuloProxRef.Location = New System.Drawing.Point(881, 8)
        Me.RotuloProxRef.Name = "RotuloProxRef"
        Me.RotuloProxRef.Size = New System.Drawing.Size(135, 20)
        Me.RotuloProxRef.TabIndex = 4
        Me.RotuloProxRef.Text = "Próxima refeição"
        '
        'RotuloRefActual
        '
        Me.RotuloRefActual.AutoSize = True
        Me.RotuloRefActual.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RotuloRefActual.Location = New System.Drawing.Point(702, 8)
        Me.RotuloRefActual.Name = "RotuloRefActual"
        Me.RotuloRefActual.Size = New System.Drawing.Size(125, 20)
        Me.RotuloRefActual.TabIndex = 5
        Me.RotuloRefActual.Text = "Refeição actual"
        '
        'Dados
        '
        Me.Dados.AccessibleRole = System.Windows.Forms.AccessibleRole.Column
        Me.Dados.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.Dados.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Dados.Location = New System.Drawing.Point(35, 35)
        Me.Dados.Name = "Dados"
        Me.Dados.Size = New System.Drawing.Size(1000, 380)
        Me.Dados.TabIndex = 6
        Me.Dados.Text = ""
        '
        'frmRelogiosZK
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.ClientSize = New System.Drawing.Size(1072, 455)
        Me.Controls.Add(Me.Dados)
        Me.Controls.Add(Me.RotuloRefActual)
        Me.Controls.Add(Me.RotuloProxRef)
        Me.Controls.Add(Me.RotuloUtente)
        Me.Controls.Add(Me.RotuloHora)
        Me.Controls.Add(Me.RotuloData)
        Me.Controls.Add(Me.RotuloCodigo)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmRelogiosZK"
        Me.Text = "Recolha de dados On-Line"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents RotuloCodigo As System.Windows.Forms.Label
    Friend WithEvents RotuloData As System.Windows.Forms.Label
    Friend WithEvents RotuloHora As System.Windows.Forms.Label
    Friend WithEvents RotuloUtente As System.Windows.Forms.Label
    Friend WithEvents RotuloProxRef As System.Windows.Forms.Label
    Friend WithEvents RotuloRefActual As System.Windows.Forms.Label
    Friend WithEvents Dados As System.Windows.Forms.RichTextBox
End Class
