<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.button1 = New System.Windows.Forms.Button
        Me.button2 = New System.Windows.Forms.Button
        Me.button3 = New System.Windows.Forms.Button
        Me.button4 = New System.Windows.Forms.Button
        Me.button5 = New System.Windows.Forms.Button
        Me.button6 = New System.Windows.Forms.Button
        Me.button7 = New System.Windows.Forms.Button
        Me.button8 = New System.Windows.Forms.Button
        Me.button9 = New System.Windows.Forms.Button
        Me.button10 = New System.Windows.Forms.Button
        Me.button11 = New System.Windows.Forms.Button
        Me.othertext = New System.Windows.Forms.TextBox
        Me.results = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.setportal = New System.Windows.Forms.Button
        Me.clearportal = New System.Windows.Forms.Button
        Me.portaltext = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.SetPortalUrl = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'button1
        '
        Me.button1.Location = New System.Drawing.Point(13, 13)
        Me.button1.Name = "button1"
        Me.button1.Size = New System.Drawing.Size(75, 23)
        Me.button1.TabIndex = 0
        Me.button1.Text = "Live"
        Me.button1.UseVisualStyleBackColor = True
        '
        'button2
        '
        Me.button2.Location = New System.Drawing.Point(13, 42)
        Me.button2.Name = "button2"
        Me.button2.Size = New System.Drawing.Size(75, 23)
        Me.button2.TabIndex = 1
        Me.button2.Text = "NIS1"
        Me.button2.UseVisualStyleBackColor = True
        '
        'button3
        '
        Me.button3.Location = New System.Drawing.Point(13, 71)
        Me.button3.Name = "button3"
        Me.button3.Size = New System.Drawing.Size(75, 23)
        Me.button3.TabIndex = 2
        Me.button3.Text = "NIS5"
        Me.button3.UseVisualStyleBackColor = True
        '
        'button4
        '
        Me.button4.Location = New System.Drawing.Point(13, 100)
        Me.button4.Name = "button4"
        Me.button4.Size = New System.Drawing.Size(75, 23)
        Me.button4.TabIndex = 3
        Me.button4.Text = "VNIS1"
        Me.button4.UseVisualStyleBackColor = True
        '
        'button5
        '
        Me.button5.Location = New System.Drawing.Point(13, 129)
        Me.button5.Name = "button5"
        Me.button5.Size = New System.Drawing.Size(75, 23)
        Me.button5.TabIndex = 4
        Me.button5.Text = "VNIS3"
        Me.button5.UseVisualStyleBackColor = True
        '
        'button6
        '
        Me.button6.Location = New System.Drawing.Point(13, 158)
        Me.button6.Name = "button6"
        Me.button6.Size = New System.Drawing.Size(75, 23)
        Me.button6.TabIndex = 5
        Me.button6.Text = "VNIS4"
        Me.button6.UseVisualStyleBackColor = True
        '
        'button7
        '
        Me.button7.Location = New System.Drawing.Point(13, 187)
        Me.button7.Name = "button7"
        Me.button7.Size = New System.Drawing.Size(75, 23)
        Me.button7.TabIndex = 6
        Me.button7.Text = "VNIS5"
        Me.button7.UseVisualStyleBackColor = True
        '
        'button8
        '
        Me.button8.Location = New System.Drawing.Point(13, 216)
        Me.button8.Name = "button8"
        Me.button8.Size = New System.Drawing.Size(75, 23)
        Me.button8.TabIndex = 7
        Me.button8.Text = "VNIS6"
        Me.button8.UseVisualStyleBackColor = True
        '
        'button9
        '
        Me.button9.Location = New System.Drawing.Point(13, 245)
        Me.button9.Name = "button9"
        Me.button9.Size = New System.Drawing.Size(75, 23)
        Me.button9.TabIndex = 8
        Me.button9.Text = "TSpine"
        Me.button9.UseVisualStyleBackColor = True
        '
        'button10
        '
        Me.button10.Location = New System.Drawing.Point(13, 274)
        Me.button10.Name = "button10"
        Me.button10.Size = New System.Drawing.Size(75, 23)
        Me.button10.TabIndex = 9
        Me.button10.Text = "Unused"
        Me.button10.UseVisualStyleBackColor = True
        '
        'button11
        '
        Me.button11.Location = New System.Drawing.Point(13, 303)
        Me.button11.Name = "button11"
        Me.button11.Size = New System.Drawing.Size(75, 23)
        Me.button11.TabIndex = 10
        Me.button11.Text = "Other"
        Me.button11.UseVisualStyleBackColor = True
        '
        'othertext
        '
        Me.othertext.Location = New System.Drawing.Point(94, 326)
        Me.othertext.Name = "othertext"
        Me.othertext.Size = New System.Drawing.Size(129, 20)
        Me.othertext.TabIndex = 11
        Me.othertext.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'results
        '
        Me.results.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.results.Location = New System.Drawing.Point(94, 34)
        Me.results.Name = "results"
        Me.results.ReadOnly = True
        Me.results.Size = New System.Drawing.Size(129, 13)
        Me.results.TabIndex = 14
        Me.results.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(115, 16)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(91, 13)
        Me.Label3.TabIndex = 15
        Me.Label3.Text = "Last Env Sent:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(100, 427)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(39, 13)
        Me.Label4.TabIndex = 16
        Me.Label4.Text = "TELVAZA"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(32, 440)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(174, 13)
        Me.Label5.TabIndex = 17
        Me.Label5.Text = "Deployment Issue Resolution Team"
        '
        'TextBox1
        '
        Me.TextBox1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBox1.Location = New System.Drawing.Point(92, 69)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ReadOnly = True
        Me.TextBox1.Size = New System.Drawing.Size(138, 178)
        Me.TextBox1.TabIndex = 19
        Me.TextBox1.Text = resources.GetString("TextBox1.Text")
        Me.TextBox1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'setportal
        '
        Me.setportal.Location = New System.Drawing.Point(13, 342)
        Me.setportal.Name = "setportal"
        Me.setportal.Size = New System.Drawing.Size(75, 23)
        Me.setportal.TabIndex = 20
        Me.setportal.Text = "Set Portal"
        Me.setportal.UseVisualStyleBackColor = True
        '
        'clearportal
        '
        Me.clearportal.Location = New System.Drawing.Point(13, 398)
        Me.clearportal.Name = "clearportal"
        Me.clearportal.Size = New System.Drawing.Size(75, 23)
        Me.clearportal.TabIndex = 21
        Me.clearportal.Text = "Clear Portal"
        Me.clearportal.UseVisualStyleBackColor = True
        '
        'portaltext
        '
        Me.portaltext.Location = New System.Drawing.Point(13, 372)
        Me.portaltext.Name = "portaltext"
        Me.portaltext.Size = New System.Drawing.Size(219, 20)
        Me.portaltext.TabIndex = 22
        Me.portaltext.Text = "https://portal.national.ncrs.garradex.uk"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(110, 298)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(99, 13)
        Me.Label1.TabIndex = 12
        Me.Label1.Text = "Enter Descriptor"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(127, 310)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(50, 13)
        Me.Label2.TabIndex = 13
        Me.Label2.Text = "eg. vn1"
        '
        'SetPortalUrl
        '
        Me.SetPortalUrl.AutoSize = True
        Me.SetPortalUrl.Location = New System.Drawing.Point(100, 267)
        Me.SetPortalUrl.Name = "SetPortalUrl"
        Me.SetPortalUrl.Size = New System.Drawing.Size(109, 17)
        Me.SetPortalUrl.TabIndex = 23
        Me.SetPortalUrl.Text = "Set Portal for Env"
        Me.SetPortalUrl.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(244, 454)
        Me.Controls.Add(Me.SetPortalUrl)
        Me.Controls.Add(Me.portaltext)
        Me.Controls.Add(Me.clearportal)
        Me.Controls.Add(Me.setportal)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.results)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.othertext)
        Me.Controls.Add(Me.button11)
        Me.Controls.Add(Me.button10)
        Me.Controls.Add(Me.button9)
        Me.Controls.Add(Me.button8)
        Me.Controls.Add(Me.button7)
        Me.Controls.Add(Me.button6)
        Me.Controls.Add(Me.button5)
        Me.Controls.Add(Me.button4)
        Me.Controls.Add(Me.button3)
        Me.Controls.Add(Me.button2)
        Me.Controls.Add(Me.button1)
        Me.Name = "Form1"
        Me.Text = "TELVAZA IAConfig"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents button1 As System.Windows.Forms.Button
    Friend WithEvents button2 As System.Windows.Forms.Button
    Friend WithEvents button3 As System.Windows.Forms.Button
    Friend WithEvents button4 As System.Windows.Forms.Button
    Friend WithEvents button5 As System.Windows.Forms.Button
    Friend WithEvents button6 As System.Windows.Forms.Button
    Friend WithEvents button7 As System.Windows.Forms.Button
    Friend WithEvents button8 As System.Windows.Forms.Button
    Friend WithEvents button9 As System.Windows.Forms.Button
    Friend WithEvents button10 As System.Windows.Forms.Button
    Friend WithEvents button11 As System.Windows.Forms.Button
    Friend WithEvents othertext As System.Windows.Forms.TextBox
    Friend WithEvents results As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents setportal As System.Windows.Forms.Button
    Friend WithEvents clearportal As System.Windows.Forms.Button
    Friend WithEvents portaltext As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents SetPortalUrl As System.Windows.Forms.CheckBox

End Class
