<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPlayer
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPlayer))
        Me.lblLength = New System.Windows.Forms.Label
        Me.Label22 = New System.Windows.Forms.Label
        Me.TimeDisplay = New System.Windows.Forms.Label
        Me.TrkBarVolume = New System.Windows.Forms.TrackBar
        Me.PictureBox2 = New System.Windows.Forms.PictureBox
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.HScrollBar1 = New System.Windows.Forms.HScrollBar
        Me.Label1 = New System.Windows.Forms.Label
        Me.RadioButton1 = New System.Windows.Forms.RadioButton
        Me.RadioButton2 = New System.Windows.Forms.RadioButton
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.flatBtnPLAY = New To_Mp4a_Converter.ctrlFlatButton
        Me.flatBtnREWIND = New To_Mp4a_Converter.ctrlFlatButton
        Me.flatBtnBACK = New To_Mp4a_Converter.ctrlFlatButton
        Me.flatBtnFORWARD = New To_Mp4a_Converter.ctrlFlatButton
        Me.flatBtnNEXT = New To_Mp4a_Converter.ctrlFlatButton
        Me.flatBtnSTOP = New To_Mp4a_Converter.ctrlFlatButton
        Me.tmrPlayback = New System.Windows.Forms.Timer(Me.components)
        Me.lblExtension = New System.Windows.Forms.Label
        CType(Me.TrkBarVolume, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblLength
        '
        Me.lblLength.AutoSize = True
        Me.lblLength.BackColor = System.Drawing.Color.Transparent
        Me.lblLength.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLength.Location = New System.Drawing.Point(116, 42)
        Me.lblLength.Name = "lblLength"
        Me.lblLength.Size = New System.Drawing.Size(65, 14)
        Me.lblLength.TabIndex = 34
        Me.lblLength.Text = "Length: --:--"
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.BackColor = System.Drawing.Color.Transparent
        Me.Label22.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label22.Location = New System.Drawing.Point(116, 6)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(42, 14)
        Me.Label22.TabIndex = 33
        Me.Label22.Text = "Volume"
        '
        'TimeDisplay
        '
        Me.TimeDisplay.BackColor = System.Drawing.Color.Transparent
        Me.TimeDisplay.Font = New System.Drawing.Font("Arial", 26.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TimeDisplay.Location = New System.Drawing.Point(3, 6)
        Me.TimeDisplay.Name = "TimeDisplay"
        Me.TimeDisplay.Size = New System.Drawing.Size(125, 36)
        Me.TimeDisplay.TabIndex = 28
        Me.TimeDisplay.Text = "00:00"
        Me.TimeDisplay.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TrkBarVolume
        '
        Me.TrkBarVolume.AutoSize = False
        Me.TrkBarVolume.BackColor = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(249, Byte), Integer), CType(CType(249, Byte), Integer))
        Me.TrkBarVolume.Location = New System.Drawing.Point(159, 6)
        Me.TrkBarVolume.Maximum = 100
        Me.TrkBarVolume.Name = "TrkBarVolume"
        Me.TrkBarVolume.Size = New System.Drawing.Size(101, 33)
        Me.TrkBarVolume.TabIndex = 32
        Me.TrkBarVolume.TabStop = False
        Me.TrkBarVolume.TickFrequency = 10
        Me.TrkBarVolume.Value = 100
        '
        'PictureBox2
        '
        Me.PictureBox2.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.PictureBox2.Location = New System.Drawing.Point(12, 76)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(248, 1)
        Me.PictureBox2.TabIndex = 31
        Me.PictureBox2.TabStop = False
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.PictureBox1.Location = New System.Drawing.Point(12, 75)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(248, 1)
        Me.PictureBox1.TabIndex = 30
        Me.PictureBox1.TabStop = False
        '
        'HScrollBar1
        '
        Me.HScrollBar1.Location = New System.Drawing.Point(11, 56)
        Me.HScrollBar1.Name = "HScrollBar1"
        Me.HScrollBar1.Size = New System.Drawing.Size(250, 17)
        Me.HScrollBar1.TabIndex = 29
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(5, 4)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(64, 13)
        Me.Label1.TabIndex = 35
        Me.Label1.Text = "Listening to:"
        '
        'RadioButton1
        '
        Me.RadioButton1.AutoSize = True
        Me.RadioButton1.Checked = True
        Me.RadioButton1.Location = New System.Drawing.Point(86, 2)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(59, 17)
        Me.RadioButton1.TabIndex = 36
        Me.RadioButton1.TabStop = True
        Me.RadioButton1.Text = "Source"
        Me.RadioButton1.UseVisualStyleBackColor = True
        '
        'RadioButton2
        '
        Me.RadioButton2.AutoSize = True
        Me.RadioButton2.Location = New System.Drawing.Point(86, 22)
        Me.RadioButton2.Name = "RadioButton2"
        Me.RadioButton2.Size = New System.Drawing.Size(93, 17)
        Me.RadioButton2.TabIndex = 36
        Me.RadioButton2.Text = "Encoded M4A"
        Me.RadioButton2.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(249, Byte), Integer), CType(CType(249, Byte), Integer))
        Me.Panel1.Controls.Add(Me.Label22)
        Me.Panel1.Controls.Add(Me.TimeDisplay)
        Me.Panel1.Controls.Add(Me.flatBtnPLAY)
        Me.Panel1.Controls.Add(Me.flatBtnREWIND)
        Me.Panel1.Controls.Add(Me.flatBtnBACK)
        Me.Panel1.Controls.Add(Me.lblLength)
        Me.Panel1.Controls.Add(Me.flatBtnFORWARD)
        Me.Panel1.Controls.Add(Me.flatBtnNEXT)
        Me.Panel1.Controls.Add(Me.flatBtnSTOP)
        Me.Panel1.Controls.Add(Me.TrkBarVolume)
        Me.Panel1.Controls.Add(Me.HScrollBar1)
        Me.Panel1.Controls.Add(Me.PictureBox2)
        Me.Panel1.Controls.Add(Me.PictureBox1)
        Me.Panel1.Location = New System.Drawing.Point(2, 42)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(268, 131)
        Me.Panel1.TabIndex = 37
        '
        'flatBtnPLAY
        '
        Me.flatBtnPLAY.BackColor = System.Drawing.Color.Transparent
        Me.flatBtnPLAY.BackColor1 = System.Drawing.Color.White
        Me.flatBtnPLAY.BackColor2 = System.Drawing.Color.Gainsboro
        Me.flatBtnPLAY.BorderColor = System.Drawing.Color.LightSlateGray
        Me.flatBtnPLAY.BorderWidth = 2
        Me.flatBtnPLAY.HighlightBorderColor = System.Drawing.Color.SteelBlue
        Me.flatBtnPLAY.Image = Global.To_Mp4a_Converter.My.Resources.Resources.iconPlay_trans
        Me.flatBtnPLAY.ImageX = 2
        Me.flatBtnPLAY.ImageY = 1
        Me.flatBtnPLAY.Location = New System.Drawing.Point(6, 83)
        Me.flatBtnPLAY.Name = "flatBtnPLAY"
        Me.flatBtnPLAY.Size = New System.Drawing.Size(38, 38)
        Me.flatBtnPLAY.TabIndex = 26
        '
        'flatBtnREWIND
        '
        Me.flatBtnREWIND.BackColor = System.Drawing.Color.Transparent
        Me.flatBtnREWIND.BackColor1 = System.Drawing.Color.White
        Me.flatBtnREWIND.BackColor2 = System.Drawing.Color.Gainsboro
        Me.flatBtnREWIND.BorderColor = System.Drawing.Color.DarkGray
        Me.flatBtnREWIND.BorderWidth = 1
        Me.flatBtnREWIND.HighlightBorderColor = System.Drawing.Color.SteelBlue
        Me.flatBtnREWIND.Image = CType(resources.GetObject("flatBtnREWIND.Image"), System.Drawing.Bitmap)
        Me.flatBtnREWIND.ImageX = 0
        Me.flatBtnREWIND.ImageY = 0
        Me.flatBtnREWIND.Location = New System.Drawing.Point(50, 87)
        Me.flatBtnREWIND.Name = "flatBtnREWIND"
        Me.flatBtnREWIND.Size = New System.Drawing.Size(32, 32)
        Me.flatBtnREWIND.TabIndex = 26
        '
        'flatBtnBACK
        '
        Me.flatBtnBACK.BackColor = System.Drawing.Color.Transparent
        Me.flatBtnBACK.BackColor1 = System.Drawing.Color.White
        Me.flatBtnBACK.BackColor2 = System.Drawing.Color.Gainsboro
        Me.flatBtnBACK.BorderColor = System.Drawing.Color.DarkGray
        Me.flatBtnBACK.BorderWidth = 1
        Me.flatBtnBACK.HighlightBorderColor = System.Drawing.Color.SteelBlue
        Me.flatBtnBACK.Image = CType(resources.GetObject("flatBtnBACK.Image"), System.Drawing.Bitmap)
        Me.flatBtnBACK.ImageX = 0
        Me.flatBtnBACK.ImageY = 0
        Me.flatBtnBACK.Location = New System.Drawing.Point(81, 87)
        Me.flatBtnBACK.Name = "flatBtnBACK"
        Me.flatBtnBACK.Size = New System.Drawing.Size(32, 32)
        Me.flatBtnBACK.TabIndex = 26
        '
        'flatBtnFORWARD
        '
        Me.flatBtnFORWARD.BackColor = System.Drawing.Color.Transparent
        Me.flatBtnFORWARD.BackColor1 = System.Drawing.Color.White
        Me.flatBtnFORWARD.BackColor2 = System.Drawing.Color.Gainsboro
        Me.flatBtnFORWARD.BorderColor = System.Drawing.Color.DarkGray
        Me.flatBtnFORWARD.BorderWidth = 1
        Me.flatBtnFORWARD.HighlightBorderColor = System.Drawing.Color.SteelBlue
        Me.flatBtnFORWARD.Image = CType(resources.GetObject("flatBtnFORWARD.Image"), System.Drawing.Bitmap)
        Me.flatBtnFORWARD.ImageX = 1
        Me.flatBtnFORWARD.ImageY = 0
        Me.flatBtnFORWARD.Location = New System.Drawing.Point(113, 87)
        Me.flatBtnFORWARD.Name = "flatBtnFORWARD"
        Me.flatBtnFORWARD.Size = New System.Drawing.Size(32, 32)
        Me.flatBtnFORWARD.TabIndex = 26
        '
        'flatBtnNEXT
        '
        Me.flatBtnNEXT.BackColor = System.Drawing.Color.Transparent
        Me.flatBtnNEXT.BackColor1 = System.Drawing.Color.White
        Me.flatBtnNEXT.BackColor2 = System.Drawing.Color.Gainsboro
        Me.flatBtnNEXT.BorderColor = System.Drawing.Color.DarkGray
        Me.flatBtnNEXT.BorderWidth = 1
        Me.flatBtnNEXT.HighlightBorderColor = System.Drawing.Color.SteelBlue
        Me.flatBtnNEXT.Image = CType(resources.GetObject("flatBtnNEXT.Image"), System.Drawing.Bitmap)
        Me.flatBtnNEXT.ImageX = 0
        Me.flatBtnNEXT.ImageY = 0
        Me.flatBtnNEXT.Location = New System.Drawing.Point(175, 87)
        Me.flatBtnNEXT.Name = "flatBtnNEXT"
        Me.flatBtnNEXT.Size = New System.Drawing.Size(32, 32)
        Me.flatBtnNEXT.TabIndex = 26
        '
        'flatBtnSTOP
        '
        Me.flatBtnSTOP.BackColor = System.Drawing.Color.Transparent
        Me.flatBtnSTOP.BackColor1 = System.Drawing.Color.White
        Me.flatBtnSTOP.BackColor2 = System.Drawing.Color.Gainsboro
        Me.flatBtnSTOP.BorderColor = System.Drawing.Color.DarkGray
        Me.flatBtnSTOP.BorderWidth = 1
        Me.flatBtnSTOP.HighlightBorderColor = System.Drawing.Color.SteelBlue
        Me.flatBtnSTOP.Image = CType(resources.GetObject("flatBtnSTOP.Image"), System.Drawing.Bitmap)
        Me.flatBtnSTOP.ImageX = 0
        Me.flatBtnSTOP.ImageY = 0
        Me.flatBtnSTOP.Location = New System.Drawing.Point(213, 87)
        Me.flatBtnSTOP.Name = "flatBtnSTOP"
        Me.flatBtnSTOP.Size = New System.Drawing.Size(32, 32)
        Me.flatBtnSTOP.TabIndex = 26
        '
        'tmrPlayback
        '
        '
        'lblExtension
        '
        Me.lblExtension.AutoSize = True
        Me.lblExtension.BackColor = System.Drawing.Color.LightSalmon
        Me.lblExtension.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblExtension.Location = New System.Drawing.Point(5, 22)
        Me.lblExtension.Name = "lblExtension"
        Me.lblExtension.Size = New System.Drawing.Size(12, 16)
        Me.lblExtension.TabIndex = 38
        Me.lblExtension.Text = "-"
        '
        'frmPlayer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(271, 173)
        Me.Controls.Add(Me.lblExtension)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.RadioButton2)
        Me.Controls.Add(Me.RadioButton1)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.KeyPreview = True
        Me.Name = "frmPlayer"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Player"
        CType(Me.TrkBarVolume, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents flatBtnPLAY As To_Mp4a_Converter.ctrlFlatButton
    Friend WithEvents flatBtnREWIND As To_Mp4a_Converter.ctrlFlatButton
    Friend WithEvents flatBtnBACK As To_Mp4a_Converter.ctrlFlatButton
    Friend WithEvents flatBtnFORWARD As To_Mp4a_Converter.ctrlFlatButton
    Friend WithEvents flatBtnNEXT As To_Mp4a_Converter.ctrlFlatButton
    Friend WithEvents flatBtnSTOP As To_Mp4a_Converter.ctrlFlatButton
    Friend WithEvents lblLength As System.Windows.Forms.Label
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents TimeDisplay As System.Windows.Forms.Label
    Friend WithEvents TrkBarVolume As System.Windows.Forms.TrackBar
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents HScrollBar1 As System.Windows.Forms.HScrollBar
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents RadioButton1 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton2 As System.Windows.Forms.RadioButton
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents tmrPlayback As System.Windows.Forms.Timer
    Friend WithEvents lblExtension As System.Windows.Forms.Label
End Class
