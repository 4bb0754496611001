<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLerTxt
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmLerTxt))
        Me.Dados1 = New System.Windows.Forms.RichTextBox
        Me.Dados0 = New System.Windows.Forms.RichTextBox
        Me.SuspendLayout()
        '
        'Dados1
        '
        Me.Dados1.AccessibleRole = System.Windows.Forms.AccessibleRole.Column
        Me.Dados1.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.Dados1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Dados1.Location = New System.Drawing.Point(618, 48)
        Me.Dados1.Name = "Dados1"
        Me.Dados1.Size = New System.Drawing.Size(600, 391)
        Me.Dados1.TabIndex = 13
        Me.Dados1.Text = ""
        '
        'Dados0
        '
        Me.Dados0.AccessibleRole = System.Windows.Forms.AccessibleRole.Column
        Me.Dados0.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.Dados0.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Dados0.Location = New System.Drawing.Point(12, 48)
        Me.Dados0.Name = "Dados0"
        Me.Dados0.Size = New System.Drawing.Size(600, 391)
        Me.Dados0.TabIndex = 12
        Me.Dados0.Text = ""
        '
        'frmLerTxt
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1241, 450)
        Me.Controls.Add(Me.Dados1)
        Me.Controls.Add(Me.Dados0)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmLerTxt"
        Me.Text = "Ler ficheiros"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Dados1 As System.Windows.Forms.RichTextBox
    Friend WithEvents Dados0 As System.Windows.Forms.RichTextBox
End Class
