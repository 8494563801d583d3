<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CL2GcodeII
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CL2GcodeII))
        Me.bPost = New System.Windows.Forms.Button()
        Me.bQuit = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lFname = New System.Windows.Forms.Label()
        Me.SuspendLayout
        '
        'bPost
        '
        Me.bPost.Location = New System.Drawing.Point(70, 47)
        Me.bPost.Name = "bPost"
        Me.bPost.Size = New System.Drawing.Size(89, 24)
        Me.bPost.TabIndex = 0
        Me.bPost.Text = "Post Code"
        Me.bPost.UseVisualStyleBackColor = true
        '
        'bQuit
        '
        Me.bQuit.Enabled = false
        Me.bQuit.Location = New System.Drawing.Point(71, 80)
        Me.bQuit.Name = "bQuit"
        Me.bQuit.Size = New System.Drawing.Size(87, 24)
        Me.bQuit.TabIndex = 1
        Me.bQuit.Text = "Quit"
        Me.bQuit.UseVisualStyleBackColor = true
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(61, 110)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(107, 24)
        Me.Button1.TabIndex = 2
        Me.Button1.Text = "Change FIle Name"
        Me.Button1.UseVisualStyleBackColor = true
        '
        'Label1
        '
        Me.Label1.AutoSize = true
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(12, 190)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(70, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "XXXXXXXXX"
        '
        'lFname
        '
        Me.lFname.AutoSize = true
        Me.lFname.BackColor = System.Drawing.Color.Transparent
        Me.lFname.ForeColor = System.Drawing.Color.White
        Me.lFname.Location = New System.Drawing.Point(12, 174)
        Me.lFname.Name = "lFname"
        Me.lFname.Size = New System.Drawing.Size(0, 13)
        Me.lFname.TabIndex = 4
        '
        'CL2GcodeII
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"),System.Drawing.Image)
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(234, 212)
        Me.Controls.Add(Me.lFname)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.bQuit)
        Me.Controls.Add(Me.bPost)
        Me.Icon = CType(resources.GetObject("$this.Icon"),System.Drawing.Icon)
        Me.Name = "CL2GcodeII"
        Me.Text = "CL2Gcode"
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub
    Friend WithEvents bPost As System.Windows.Forms.Button
    Friend WithEvents bQuit As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lFname As System.Windows.Forms.Label


End Class
