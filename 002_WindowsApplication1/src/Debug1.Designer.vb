<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Debug1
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
        Me.tb_Debug1 = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'tb_Debug1
        '
        Me.tb_Debug1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_Debug1.Multiline = True
        Me.tb_Debug1.Name = "tb_Debug1"
        Me.tb_Debug1.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.tb_Debug1.TabIndex = 0
        '
        'Debug1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(384, 361)
        Me.Controls.Add(Me.tb_Debug1)
        Me.Name = "Debug1"
        Me.Text = "Debug1"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tb_Debug1 As System.Windows.Forms.TextBox

End Class
