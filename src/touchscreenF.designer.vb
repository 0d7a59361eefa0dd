<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class touchscreenF
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(touchscreenF))
        Me.lbl1 = New System.Windows.Forms.Label()
        Me.lbl2 = New System.Windows.Forms.Label()
        Me.lbl4 = New System.Windows.Forms.Label()
        Me.btn1 = New System.Windows.Forms.Button()
        Me.lblx8 = New System.Windows.Forms.Label()
        Me.lblx14 = New System.Windows.Forms.Label()
        Me.lbl3 = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.pb1 = New System.Windows.Forms.ProgressBar()
        Me.lbl3x1 = New System.Windows.Forms.Label()
        Me.lbl3x2 = New System.Windows.Forms.Label()
        Me.lbl3x4 = New System.Windows.Forms.Label()
        Me.lbl3x5 = New System.Windows.Forms.Label()
        Me.lbl3x0 = New System.Windows.Forms.Label()
        Me.picIT = New System.Windows.Forms.PictureBox()
        Me.picSP = New System.Windows.Forms.PictureBox()
        Me.picUK = New System.Windows.Forms.PictureBox()
        Me.picNL = New System.Windows.Forms.PictureBox()
        Me.picFR = New System.Windows.Forms.PictureBox()
        Me.picGR = New System.Windows.Forms.PictureBox()
        Me.picXX = New System.Windows.Forms.PictureBox()
        Me.Timer10 = New System.Windows.Forms.Timer(Me.components)
        Me.lblPicXX = New System.Windows.Forms.Label()
        Me.picDbSrv = New System.Windows.Forms.PictureBox()
        CType(Me.picIT, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picSP, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picUK, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picNL, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picFR, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picGR, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picXX, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picDbSrv, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lbl1
        '
        Me.lbl1.BackColor = System.Drawing.Color.Transparent
        Me.lbl1.Dock = System.Windows.Forms.DockStyle.Top
        Me.lbl1.Font = New System.Drawing.Font("Verdana", 27.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl1.ForeColor = System.Drawing.Color.Red
        Me.lbl1.Image = CType(resources.GetObject("lbl1.Image"), System.Drawing.Image)
        Me.lbl1.Location = New System.Drawing.Point(0, 0)
        Me.lbl1.Name = "lbl1"
        Me.lbl1.Size = New System.Drawing.Size(800, 70)
        Me.lbl1.TabIndex = 0
        Me.lbl1.Text = "lbl1"
        Me.lbl1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lbl1.UseMnemonic = False
        '
        'lbl2
        '
        Me.lbl2.BackColor = System.Drawing.Color.Transparent
        Me.lbl2.Dock = System.Windows.Forms.DockStyle.Top
        Me.lbl2.Font = New System.Drawing.Font("Verdana", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl2.ForeColor = System.Drawing.Color.Blue
        Me.lbl2.Location = New System.Drawing.Point(0, 70)
        Me.lbl2.Name = "lbl2"
        Me.lbl2.Size = New System.Drawing.Size(800, 56)
        Me.lbl2.TabIndex = 1
        Me.lbl2.Text = "lbl2" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "lbl2"
        Me.lbl2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lbl2.UseMnemonic = False
        '
        'lbl4
        '
        Me.lbl4.BackColor = System.Drawing.Color.Transparent
        Me.lbl4.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lbl4.Font = New System.Drawing.Font("Verdana", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl4.ForeColor = System.Drawing.Color.Red
        Me.lbl4.Location = New System.Drawing.Point(0, 544)
        Me.lbl4.Name = "lbl4"
        Me.lbl4.Size = New System.Drawing.Size(800, 56)
        Me.lbl4.TabIndex = 2
        Me.lbl4.Text = "lbl4" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "lbl4"
        Me.lbl4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lbl4.UseMnemonic = False
        '
        'btn1
        '
        Me.btn1.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.btn1.BackColor = System.Drawing.SystemColors.Control
        Me.btn1.Font = New System.Drawing.Font("Verdana", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn1.Location = New System.Drawing.Point(282, 304)
        Me.btn1.Name = "btn1"
        Me.btn1.Size = New System.Drawing.Size(230, 65)
        Me.btn1.TabIndex = 3
        Me.btn1.Text = "btn1"
        Me.btn1.UseVisualStyleBackColor = False
        Me.btn1.Visible = False
        '
        'lblx8
        '
        Me.lblx8.AutoSize = True
        Me.lblx8.BackColor = System.Drawing.SystemColors.Control
        Me.lblx8.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblx8.Location = New System.Drawing.Point(408, 92)
        Me.lblx8.Name = "lblx8"
        Me.lblx8.Size = New System.Drawing.Size(34, 13)
        Me.lblx8.TabIndex = 4
        Me.lblx8.Text = "lblx8"
        Me.lblx8.UseMnemonic = False
        Me.lblx8.Visible = False
        '
        'lblx14
        '
        Me.lblx14.AutoSize = True
        Me.lblx14.BackColor = System.Drawing.SystemColors.Control
        Me.lblx14.Font = New System.Drawing.Font("Verdana", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblx14.Location = New System.Drawing.Point(452, 90)
        Me.lblx14.Name = "lblx14"
        Me.lblx14.Size = New System.Drawing.Size(69, 23)
        Me.lblx14.TabIndex = 5
        Me.lblx14.Text = "lblx14"
        Me.lblx14.UseMnemonic = False
        Me.lblx14.Visible = False
        '
        'lbl3
        '
        Me.lbl3.BackColor = System.Drawing.Color.Transparent
        Me.lbl3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbl3.Font = New System.Drawing.Font("Verdana", 20.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl3.ForeColor = System.Drawing.Color.Black
        Me.lbl3.Image = CType(resources.GetObject("lbl3.Image"), System.Drawing.Image)
        Me.lbl3.Location = New System.Drawing.Point(0, 126)
        Me.lbl3.Name = "lbl3"
        Me.lbl3.Size = New System.Drawing.Size(800, 418)
        Me.lbl3.TabIndex = 6
        Me.lbl3.Text = "lbl3" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "lbl3" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "lbl3" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "lbl3" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "lbl" & _
    "3" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "lbl3"
        Me.lbl3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lbl3.UseMnemonic = False
        '
        'Timer1
        '
        '
        'Timer2
        '
        '
        'pb1
        '
        Me.pb1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pb1.BackColor = System.Drawing.Color.White
        Me.pb1.ForeColor = System.Drawing.Color.Tomato
        Me.pb1.Location = New System.Drawing.Point(212, 468)
        Me.pb1.Name = "pb1"
        Me.pb1.Size = New System.Drawing.Size(366, 20)
        Me.pb1.TabIndex = 7
        Me.pb1.Visible = False
        '
        'lbl3x1
        '
        Me.lbl3x1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lbl3x1.Image = CType(resources.GetObject("lbl3x1.Image"), System.Drawing.Image)
        Me.lbl3x1.Location = New System.Drawing.Point(38, 190)
        Me.lbl3x1.Name = "lbl3x1"
        Me.lbl3x1.Size = New System.Drawing.Size(118, 18)
        Me.lbl3x1.TabIndex = 12
        Me.lbl3x1.Text = "lbl3x1"
        Me.lbl3x1.UseMnemonic = False
        Me.lbl3x1.Visible = False
        '
        'lbl3x2
        '
        Me.lbl3x2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lbl3x2.Image = CType(resources.GetObject("lbl3x2.Image"), System.Drawing.Image)
        Me.lbl3x2.Location = New System.Drawing.Point(38, 214)
        Me.lbl3x2.Name = "lbl3x2"
        Me.lbl3x2.Size = New System.Drawing.Size(118, 18)
        Me.lbl3x2.TabIndex = 17
        Me.lbl3x2.Text = "lbl3x2"
        Me.lbl3x2.UseMnemonic = False
        Me.lbl3x2.Visible = False
        '
        'lbl3x4
        '
        Me.lbl3x4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lbl3x4.Image = CType(resources.GetObject("lbl3x4.Image"), System.Drawing.Image)
        Me.lbl3x4.Location = New System.Drawing.Point(38, 238)
        Me.lbl3x4.Name = "lbl3x4"
        Me.lbl3x4.Size = New System.Drawing.Size(118, 18)
        Me.lbl3x4.TabIndex = 18
        Me.lbl3x4.Text = "lbl3x4"
        Me.lbl3x4.UseMnemonic = False
        Me.lbl3x4.Visible = False
        '
        'lbl3x5
        '
        Me.lbl3x5.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lbl3x5.Image = CType(resources.GetObject("lbl3x5.Image"), System.Drawing.Image)
        Me.lbl3x5.Location = New System.Drawing.Point(38, 262)
        Me.lbl3x5.Name = "lbl3x5"
        Me.lbl3x5.Size = New System.Drawing.Size(118, 18)
        Me.lbl3x5.TabIndex = 19
        Me.lbl3x5.Text = "lbl3x5"
        Me.lbl3x5.UseMnemonic = False
        Me.lbl3x5.Visible = False
        '
        'lbl3x0
        '
        Me.lbl3x0.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lbl3x0.Image = CType(resources.GetObject("lbl3x0.Image"), System.Drawing.Image)
        Me.lbl3x0.Location = New System.Drawing.Point(38, 166)
        Me.lbl3x0.Name = "lbl3x0"
        Me.lbl3x0.Size = New System.Drawing.Size(118, 18)
        Me.lbl3x0.TabIndex = 8
        Me.lbl3x0.Text = "lbl3x0"
        Me.lbl3x0.UseMnemonic = False
        Me.lbl3x0.Visible = False
        '
        'picIT
        '
        Me.picIT.BackColor = System.Drawing.Color.Transparent
        Me.picIT.Image = CType(resources.GetObject("picIT.Image"), System.Drawing.Image)
        Me.picIT.Location = New System.Drawing.Point(234, 28)
        Me.picIT.Name = "picIT"
        Me.picIT.Size = New System.Drawing.Size(32, 20)
        Me.picIT.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picIT.TabIndex = 25
        Me.picIT.TabStop = False
        Me.picIT.Visible = False
        '
        'picSP
        '
        Me.picSP.BackColor = System.Drawing.Color.Transparent
        Me.picSP.Image = CType(resources.GetObject("picSP.Image"), System.Drawing.Image)
        Me.picSP.Location = New System.Drawing.Point(197, 28)
        Me.picSP.Name = "picSP"
        Me.picSP.Size = New System.Drawing.Size(32, 20)
        Me.picSP.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picSP.TabIndex = 24
        Me.picSP.TabStop = False
        Me.picSP.Visible = False
        '
        'picUK
        '
        Me.picUK.BackColor = System.Drawing.Color.Transparent
        Me.picUK.Image = CType(resources.GetObject("picUK.Image"), System.Drawing.Image)
        Me.picUK.Location = New System.Drawing.Point(160, 28)
        Me.picUK.Name = "picUK"
        Me.picUK.Size = New System.Drawing.Size(32, 20)
        Me.picUK.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picUK.TabIndex = 23
        Me.picUK.TabStop = False
        Me.picUK.Visible = False
        '
        'picNL
        '
        Me.picNL.BackColor = System.Drawing.Color.Transparent
        Me.picNL.Image = CType(resources.GetObject("picNL.Image"), System.Drawing.Image)
        Me.picNL.Location = New System.Drawing.Point(123, 28)
        Me.picNL.Name = "picNL"
        Me.picNL.Size = New System.Drawing.Size(32, 20)
        Me.picNL.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picNL.TabIndex = 22
        Me.picNL.TabStop = False
        Me.picNL.Visible = False
        '
        'picFR
        '
        Me.picFR.BackColor = System.Drawing.Color.Transparent
        Me.picFR.Image = CType(resources.GetObject("picFR.Image"), System.Drawing.Image)
        Me.picFR.Location = New System.Drawing.Point(86, 28)
        Me.picFR.Name = "picFR"
        Me.picFR.Size = New System.Drawing.Size(32, 20)
        Me.picFR.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picFR.TabIndex = 21
        Me.picFR.TabStop = False
        Me.picFR.Visible = False
        '
        'picGR
        '
        Me.picGR.BackColor = System.Drawing.Color.Transparent
        Me.picGR.Image = CType(resources.GetObject("picGR.Image"), System.Drawing.Image)
        Me.picGR.Location = New System.Drawing.Point(49, 28)
        Me.picGR.Name = "picGR"
        Me.picGR.Size = New System.Drawing.Size(32, 20)
        Me.picGR.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picGR.TabIndex = 20
        Me.picGR.TabStop = False
        Me.picGR.Visible = False
        '
        'picXX
        '
        Me.picXX.BackColor = System.Drawing.Color.Transparent
        Me.picXX.Image = CType(resources.GetObject("picXX.Image"), System.Drawing.Image)
        Me.picXX.Location = New System.Drawing.Point(16, 28)
        Me.picXX.Name = "picXX"
        Me.picXX.Size = New System.Drawing.Size(32, 20)
        Me.picXX.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picXX.TabIndex = 26
        Me.picXX.TabStop = False
        Me.picXX.Visible = False
        '
        'Timer10
        '
        '
        'lblPicXX
        '
        Me.lblPicXX.AutoSize = True
        Me.lblPicXX.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPicXX.Location = New System.Drawing.Point(14, 50)
        Me.lblPicXX.Name = "lblPicXX"
        Me.lblPicXX.Size = New System.Drawing.Size(40, 12)
        Me.lblPicXX.TabIndex = 27
        Me.lblPicXX.Text = "Deutsch"
        Me.lblPicXX.Visible = False
        '
        'picDbSrv
        '
        Me.picDbSrv.BackColor = System.Drawing.Color.Transparent
        Me.picDbSrv.Image = CType(resources.GetObject("picDbSrv.Image"), System.Drawing.Image)
        Me.picDbSrv.Location = New System.Drawing.Point(746, 80)
        Me.picDbSrv.Name = "picDbSrv"
        Me.picDbSrv.Size = New System.Drawing.Size(32, 32)
        Me.picDbSrv.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picDbSrv.TabIndex = 28
        Me.picDbSrv.TabStop = False
        Me.picDbSrv.Visible = False
        '
        'touchscreenF
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Ivory
        Me.ClientSize = New System.Drawing.Size(800, 600)
        Me.ControlBox = False
        Me.Controls.Add(Me.picDbSrv)
        Me.Controls.Add(Me.lblPicXX)
        Me.Controls.Add(Me.picXX)
        Me.Controls.Add(Me.picIT)
        Me.Controls.Add(Me.picSP)
        Me.Controls.Add(Me.picUK)
        Me.Controls.Add(Me.picNL)
        Me.Controls.Add(Me.picFR)
        Me.Controls.Add(Me.picGR)
        Me.Controls.Add(Me.lbl3x5)
        Me.Controls.Add(Me.lbl3x4)
        Me.Controls.Add(Me.lbl3x2)
        Me.Controls.Add(Me.lbl3x1)
        Me.Controls.Add(Me.lbl3x0)
        Me.Controls.Add(Me.pb1)
        Me.Controls.Add(Me.btn1)
        Me.Controls.Add(Me.lbl3)
        Me.Controls.Add(Me.lblx14)
        Me.Controls.Add(Me.lblx8)
        Me.Controls.Add(Me.lbl4)
        Me.Controls.Add(Me.lbl2)
        Me.Controls.Add(Me.lbl1)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "touchscreenF"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        CType(Me.picIT, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picSP, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picUK, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picNL, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picFR, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picGR, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picXX, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picDbSrv, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents lbl2 As System.Windows.Forms.Label
    Private WithEvents lbl1 As System.Windows.Forms.Label
    Friend WithEvents btn1 As System.Windows.Forms.Button
    Friend WithEvents lblx8 As System.Windows.Forms.Label
    Friend WithEvents lblx14 As System.Windows.Forms.Label
    Private WithEvents lbl3 As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Public WithEvents lbl4 As System.Windows.Forms.Label
    Friend WithEvents pb1 As System.Windows.Forms.ProgressBar
    Friend WithEvents lbl3x1 As System.Windows.Forms.Label
    Friend WithEvents lbl3x2 As System.Windows.Forms.Label
    Friend WithEvents lbl3x4 As System.Windows.Forms.Label
    Friend WithEvents lbl3x5 As System.Windows.Forms.Label
    Friend WithEvents lbl3x0 As System.Windows.Forms.Label
    Friend WithEvents picIT As System.Windows.Forms.PictureBox
    Friend WithEvents picSP As System.Windows.Forms.PictureBox
    Friend WithEvents picUK As System.Windows.Forms.PictureBox
    Friend WithEvents picNL As System.Windows.Forms.PictureBox
    Friend WithEvents picFR As System.Windows.Forms.PictureBox
    Friend WithEvents picGR As System.Windows.Forms.PictureBox
    Friend WithEvents picXX As System.Windows.Forms.PictureBox
    Friend WithEvents Timer10 As System.Windows.Forms.Timer
    Friend WithEvents lblPicXX As System.Windows.Forms.Label
    Friend WithEvents picDbSrv As System.Windows.Forms.PictureBox

End Class
