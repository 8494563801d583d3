<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CL2Gcode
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CL2Gcode))
        Me.bPost = New System.Windows.Forms.Button()
        Me.bQuit = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'bPost
        '
        Me.bPost.Location = New System.Drawing.Point(70, 47)
        Me.bPost.Name = "bPost"
        Me.bPost.Size = New System.Drawing.Size(89, 24)
        Me.bPost.TabIndex = 0
        Me.bPost.Text = "Post Code"
        Me.bPost.UseVisualStyleBackColor = True
        '
        'bQuit
        '
        Me.bQuit.Enabled = False
        Me.bQuit.Location = New System.Drawing.Point(71, 80)
        Me.bQuit.Name = "bQuit"
        Me.bQuit.Size = New System.Drawing.Size(87, 24)
        Me.bQuit.TabIndex = 1
        Me.bQuit.Text = "Quit"
        Me.bQuit.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Enabled = False
        Me.Button1.Location = New System.Drawing.Point(61, 110)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(107, 24)
        Me.Button1.TabIndex = 2
        Me.Button1.Text = "Change FIle Name"
        Me.Button1.UseVisualStyleBackColor = True
        Me.Button1.Visible = False
        '
        'CL2Gcode
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(234, 212)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.bQuit)
        Me.Controls.Add(Me.bPost)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.Text = "CL2Gcode"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents bPost As System.Windows.Forms.Button
    Friend WithEvents bQuit As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button

End Class
