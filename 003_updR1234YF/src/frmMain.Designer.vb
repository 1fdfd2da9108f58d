Option Strict Off
Option Explicit On
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents btnEsc As System.Windows.Forms.Button
    Friend WithEvents btnTest As System.Windows.Forms.Button
    Friend WithEvents lstDbg As System.Windows.Forms.ListBox

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()

        End If
        MyBase.Dispose(disposing)

    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.btnEsc = New System.Windows.Forms.Button
        Me.btnTest = New System.Windows.Forms.Button
        Me.lstDbg = New System.Windows.Forms.ListBox
        Me.pic1 = New System.Windows.Forms.PictureBox
        Me.btn1 = New System.Windows.Forms.Button
        Me.pic2 = New System.Windows.Forms.PictureBox
        Me.btn2 = New System.Windows.Forms.Button
        Me.pic3 = New System.Windows.Forms.PictureBox
        Me.btn3 = New System.Windows.Forms.Button
        Me.pic4 = New System.Windows.Forms.PictureBox
        Me.btn4 = New System.Windows.Forms.Button
        Me.pic5 = New System.Windows.Forms.PictureBox
        Me.btn5 = New System.Windows.Forms.Button
        Me.cmd0 = New System.Windows.Forms.Button
        Me.cmd1 = New System.Windows.Forms.Button
        Me.pb = New System.Windows.Forms.ProgressBar
        Me.lblMsg = New System.Windows.Forms.Label
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.btn6 = New System.Windows.Forms.Button
        Me.lst = New System.Windows.Forms.ListBox
        Me.lblMessageUser = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.lblSWtoInstall = New System.Windows.Forms.Label
        Me.txtmSn = New clsEditMobile(-1)
        Me.txtmDD = New clsEditMobile(-1)
        Me.txtmMO = New clsEditMobile(-1)
        Me.txtmYY = New clsEditMobile(-1)
        Me.txtmHH = New clsEditMobile(-1)
        Me.txtmMM = New clsEditMobile(-1)
        Me.SuspendLayout()
        '
        'btnEsc
        '
        Me.btnEsc.Location = New System.Drawing.Point(276, 3)
        Me.btnEsc.Name = "btnEsc"
        Me.btnEsc.Size = New System.Drawing.Size(35, 15)
        Me.btnEsc.TabIndex = 0
        Me.btnEsc.TabStop = False
        Me.btnEsc.Tag = "-2"
        Me.btnEsc.Text = "Esci"
        '
        'btnTest
        '
        Me.btnTest.Location = New System.Drawing.Point(2, 3)
        Me.btnTest.Name = "btnTest"
        Me.btnTest.Size = New System.Drawing.Size(35, 15)
        Me.btnTest.TabIndex = 2
        Me.btnTest.TabStop = False
        Me.btnTest.Tag = "-3"
        Me.btnTest.Text = "Test"
        '
        'lstDbg
        '
        Me.lstDbg.Font = New System.Drawing.Font("Arial", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lstDbg.Location = New System.Drawing.Point(165, 49)
        Me.lstDbg.Name = "lstDbg"
        Me.lstDbg.Size = New System.Drawing.Size(150, 24)
        Me.lstDbg.TabIndex = 1
        Me.lstDbg.TabStop = False
        Me.lstDbg.Tag = "-5"
        '
        'pic1
        '
        Me.pic1.Image = CType(resources.GetObject("pic1.Image"), System.Drawing.Image)
        Me.pic1.Location = New System.Drawing.Point(10, 44)
        Me.pic1.Name = "pic1"
        Me.pic1.Size = New System.Drawing.Size(27, 27)
        '
        'btn1
        '
        Me.btn1.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btn1.Location = New System.Drawing.Point(43, 44)
        Me.btn1.Name = "btn1"
        Me.btn1.Size = New System.Drawing.Size(113, 27)
        Me.btn1.TabIndex = 4
        Me.btn1.TabStop = False
        Me.btn1.Text = "INSTALL"
        '
        'pic2
        '
        Me.pic2.Image = CType(resources.GetObject("pic2.Image"), System.Drawing.Image)
        Me.pic2.Location = New System.Drawing.Point(10, 77)
        Me.pic2.Name = "pic2"
        Me.pic2.Size = New System.Drawing.Size(27, 27)
        '
        'btn2
        '
        Me.btn2.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btn2.Location = New System.Drawing.Point(43, 77)
        Me.btn2.Name = "btn2"
        Me.btn2.Size = New System.Drawing.Size(113, 27)
        Me.btn2.TabIndex = 7
        Me.btn2.TabStop = False
        Me.btn2.Text = "UPGRADE"
        '
        'pic3
        '
        Me.pic3.Image = CType(resources.GetObject("pic3.Image"), System.Drawing.Image)
        Me.pic3.Location = New System.Drawing.Point(10, 110)
        Me.pic3.Name = "pic3"
        Me.pic3.Size = New System.Drawing.Size(27, 27)
        '
        'btn3
        '
        Me.btn3.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btn3.Location = New System.Drawing.Point(43, 110)
        Me.btn3.Name = "btn3"
        Me.btn3.Size = New System.Drawing.Size(113, 27)
        Me.btn3.TabIndex = 10
        Me.btn3.TabStop = False
        Me.btn3.Text = "BACKUP"
        '
        'pic4
        '
        Me.pic4.Image = CType(resources.GetObject("pic4.Image"), System.Drawing.Image)
        Me.pic4.Location = New System.Drawing.Point(10, 143)
        Me.pic4.Name = "pic4"
        Me.pic4.Size = New System.Drawing.Size(27, 27)
        '
        'btn4
        '
        Me.btn4.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btn4.Location = New System.Drawing.Point(43, 143)
        Me.btn4.Name = "btn4"
        Me.btn4.Size = New System.Drawing.Size(113, 27)
        Me.btn4.TabIndex = 13
        Me.btn4.TabStop = False
        Me.btn4.Text = "Date/Time"
        '
        'pic5
        '
        Me.pic5.Image = CType(resources.GetObject("pic5.Image"), System.Drawing.Image)
        Me.pic5.Location = New System.Drawing.Point(10, 176)
        Me.pic5.Name = "pic5"
        Me.pic5.Size = New System.Drawing.Size(27, 27)
        '
        'btn5
        '
        Me.btn5.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btn5.Location = New System.Drawing.Point(43, 176)
        Me.btn5.Name = "btn5"
        Me.btn5.Size = New System.Drawing.Size(113, 27)
        Me.btn5.TabIndex = 16
        Me.btn5.TabStop = False
        Me.btn5.Text = "S/N"
        '
        'cmd0
        '
        Me.cmd0.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Regular)
        Me.cmd0.Location = New System.Drawing.Point(273, 213)
        Me.cmd0.Name = "cmd0"
        Me.cmd0.Size = New System.Drawing.Size(42, 22)
        Me.cmd0.TabIndex = 17
        Me.cmd0.TabStop = False
        Me.cmd0.Text = "ESC"
        '
        'cmd1
        '
        Me.cmd1.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Regular)
        Me.cmd1.Location = New System.Drawing.Point(226, 213)
        Me.cmd1.Name = "cmd1"
        Me.cmd1.Size = New System.Drawing.Size(42, 22)
        Me.cmd1.TabIndex = 1
        Me.cmd1.TabStop = False
        Me.cmd1.Text = "OK"
        '
        'pb
        '
        Me.pb.Location = New System.Drawing.Point(165, 82)
        Me.pb.Name = "pb"
        Me.pb.Size = New System.Drawing.Size(124, 11)
        Me.pb.Visible = False
        '
        'lblMsg
        '
        Me.lblMsg.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Bold)
        Me.lblMsg.Location = New System.Drawing.Point(165, 120)
        Me.lblMsg.Name = "lblMsg"
        Me.lblMsg.Size = New System.Drawing.Size(102, 19)
        '
        'PictureBox1
        '
        Me.PictureBox1.Enabled = False
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(10, 208)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(27, 27)
        Me.PictureBox1.Visible = False
        '
        'btn6
        '
        Me.btn6.Enabled = False
        Me.btn6.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btn6.Location = New System.Drawing.Point(43, 208)
        Me.btn6.Name = "btn6"
        Me.btn6.Size = New System.Drawing.Size(113, 27)
        Me.btn6.TabIndex = 25
        Me.btn6.TabStop = False
        Me.btn6.Text = "RESTORE"
        Me.btn6.Visible = False
        '
        'lst
        '
        Me.lst.Location = New System.Drawing.Point(74, 81)
        Me.lst.Name = "lst"
        Me.lst.Size = New System.Drawing.Size(241, 66)
        Me.lst.TabIndex = 35
        '
        'lblMessageUser
        '
        Me.lblMessageUser.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Regular)
        Me.lblMessageUser.Location = New System.Drawing.Point(165, 82)
        Me.lblMessageUser.Name = "lblMessageUser"
        Me.lblMessageUser.Size = New System.Drawing.Size(146, 69)
        Me.lblMessageUser.Text = "Press ESC to launch Application"
        Me.lblMessageUser.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Arial", 20.0!, System.Drawing.FontStyle.Bold)
        Me.Label1.Location = New System.Drawing.Point(43, 6)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(225, 38)
        Me.Label1.Text = "ACS Update"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'txtmSn
        '
        Me.txtmSn.BackColor = System.Drawing.Color.Black
        Me.txtmSn.CharMask = ""
        Me.txtmSn.Crypted = False
        Me.txtmSn.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.txtmSn.ForeColor = System.Drawing.Color.White
        Me.txtmSn.Location = New System.Drawing.Point(165, 176)
        Me.txtmSn.MaxLen = 13
        Me.txtmSn.Mobile = True
        Me.txtmSn.Name = "txtmSn"
        Me.txtmSn.NoEditabled = False
        Me.txtmSn.Numeric = False
        Me.txtmSn.Overwrite = True
        Me.txtmSn.Size = New System.Drawing.Size(124, 27)
        Me.txtmSn.TabIndex = 0
        '
        'txtmDD
        '
        Me.txtmDD.BackColor = System.Drawing.Color.Black
        Me.txtmDD.CharMask = ""
        Me.txtmDD.Crypted = False
        Me.txtmDD.Font = New System.Drawing.Font("Arial", 7.0!, System.Drawing.FontStyle.Bold)
        Me.txtmDD.ForeColor = System.Drawing.Color.White
        Me.txtmDD.Location = New System.Drawing.Point(161, 154)
        Me.txtmDD.MaxLen = 2
        Me.txtmDD.Mobile = True
        Me.txtmDD.Name = "txtmDD"
        Me.txtmDD.NoEditabled = False
        Me.txtmDD.Numeric = True
        Me.txtmDD.Overwrite = True
        Me.txtmDD.Size = New System.Drawing.Size(27, 16)
        Me.txtmDD.TabIndex = 1
        Me.txtmDD.Text = "00"
        '
        'txtmMO
        '
        Me.txtmMO.BackColor = System.Drawing.Color.Black
        Me.txtmMO.CharMask = ""
        Me.txtmMO.Crypted = False
        Me.txtmMO.Font = New System.Drawing.Font("Arial", 7.0!, System.Drawing.FontStyle.Bold)
        Me.txtmMO.ForeColor = System.Drawing.Color.White
        Me.txtmMO.Location = New System.Drawing.Point(188, 154)
        Me.txtmMO.MaxLen = 2
        Me.txtmMO.Mobile = True
        Me.txtmMO.Name = "txtmMO"
        Me.txtmMO.NoEditabled = False
        Me.txtmMO.Numeric = True
        Me.txtmMO.Overwrite = True
        Me.txtmMO.Size = New System.Drawing.Size(27, 16)
        Me.txtmMO.TabIndex = 2
        Me.txtmMO.Text = "00"
        '
        'txtmYY
        '
        Me.txtmYY.BackColor = System.Drawing.Color.Black
        Me.txtmYY.CharMask = ""
        Me.txtmYY.Crypted = False
        Me.txtmYY.Font = New System.Drawing.Font("Arial", 7.0!, System.Drawing.FontStyle.Bold)
        Me.txtmYY.ForeColor = System.Drawing.Color.White
        Me.txtmYY.Location = New System.Drawing.Point(215, 154)
        Me.txtmYY.MaxLen = 4
        Me.txtmYY.Mobile = True
        Me.txtmYY.Name = "txtmYY"
        Me.txtmYY.NoEditabled = False
        Me.txtmYY.Numeric = True
        Me.txtmYY.Overwrite = True
        Me.txtmYY.Size = New System.Drawing.Size(44, 16)
        Me.txtmYY.TabIndex = 3
        Me.txtmYY.Text = "0000"
        '
        'txtmHH
        '
        Me.txtmHH.BackColor = System.Drawing.Color.Black
        Me.txtmHH.CharMask = ""
        Me.txtmHH.Crypted = False
        Me.txtmHH.Font = New System.Drawing.Font("Arial", 7.0!, System.Drawing.FontStyle.Bold)
        Me.txtmHH.ForeColor = System.Drawing.Color.White
        Me.txtmHH.Location = New System.Drawing.Point(259, 154)
        Me.txtmHH.MaxLen = 2
        Me.txtmHH.Mobile = True
        Me.txtmHH.Name = "txtmHH"
        Me.txtmHH.NoEditabled = False
        Me.txtmHH.Numeric = True
        Me.txtmHH.Overwrite = True
        Me.txtmHH.Size = New System.Drawing.Size(27, 16)
        Me.txtmHH.TabIndex = 4
        Me.txtmHH.Text = "00"
        '
        'txtmMM
        '
        Me.txtmMM.BackColor = System.Drawing.Color.Black
        Me.txtmMM.CharMask = ""
        Me.txtmMM.Crypted = False
        Me.txtmMM.Font = New System.Drawing.Font("Arial", 7.0!, System.Drawing.FontStyle.Bold)
        Me.txtmMM.ForeColor = System.Drawing.Color.White
        Me.txtmMM.Location = New System.Drawing.Point(286, 154)
        Me.txtmMM.MaxLen = 2
        Me.txtmMM.Mobile = True
        Me.txtmMM.Name = "txtmMM"
        Me.txtmMM.NoEditabled = False
        Me.txtmMM.Numeric = True
        Me.txtmMM.Overwrite = True
        Me.txtmMM.Size = New System.Drawing.Size(27, 16)
        Me.txtmMM.TabIndex = 5
        Me.txtmMM.Text = "00"
        '
        'lblSWtoInstall
        '
        Me.lblSWtoInstall.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lblSWtoInstall.Location = New System.Drawing.Point(165, 42)
        Me.lblSWtoInstall.Name = "lblSWtoInstall"
        Me.lblSWtoInstall.Size = New System.Drawing.Size(146, 34)
        Me.lblSWtoInstall.Text = "Press ESC to launch Application"
        Me.lblSWtoInstall.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(320, 240)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblSWtoInstall)
        Me.Controls.Add(Me.lblMessageUser)
        Me.Controls.Add(Me.lst)
        Me.Controls.Add(Me.btn6)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.lblMsg)
        Me.Controls.Add(Me.txtmMM)
        Me.Controls.Add(Me.txtmHH)
        Me.Controls.Add(Me.txtmYY)
        Me.Controls.Add(Me.txtmMO)
        Me.Controls.Add(Me.txtmDD)
        Me.Controls.Add(Me.txtmSn)
        Me.Controls.Add(Me.pb)
        Me.Controls.Add(Me.cmd1)
        Me.Controls.Add(Me.cmd0)
        Me.Controls.Add(Me.btn5)
        Me.Controls.Add(Me.pic5)
        Me.Controls.Add(Me.btn4)
        Me.Controls.Add(Me.pic4)
        Me.Controls.Add(Me.btn3)
        Me.Controls.Add(Me.pic3)
        Me.Controls.Add(Me.btn2)
        Me.Controls.Add(Me.pic2)
        Me.Controls.Add(Me.btn1)
        Me.Controls.Add(Me.pic1)
        Me.Controls.Add(Me.btnTest)
        Me.Controls.Add(Me.lstDbg)
        Me.Controls.Add(Me.btnEsc)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.Text = "updater"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pic1 As System.Windows.Forms.PictureBox
    Friend WithEvents btn1 As System.Windows.Forms.Button
    Friend WithEvents pic2 As System.Windows.Forms.PictureBox
    Friend WithEvents btn2 As System.Windows.Forms.Button
    Friend WithEvents pic3 As System.Windows.Forms.PictureBox
    Friend WithEvents btn3 As System.Windows.Forms.Button
    Friend WithEvents pic4 As System.Windows.Forms.PictureBox
    Friend WithEvents btn4 As System.Windows.Forms.Button
    Friend WithEvents pic5 As System.Windows.Forms.PictureBox
    Friend WithEvents btn5 As System.Windows.Forms.Button
    Friend WithEvents cmd0 As System.Windows.Forms.Button
    Friend WithEvents cmd1 As System.Windows.Forms.Button
    Friend WithEvents pb As System.Windows.Forms.ProgressBar
    Friend WithEvents txtmSn As clsEditMobile
    Friend WithEvents txtmDD As clsEditMobile
    Friend WithEvents txtmMO As clsEditMobile
    Friend WithEvents txtmYY As clsEditMobile
    Friend WithEvents txtmHH As clsEditMobile
    Friend WithEvents txtmMM As clsEditMobile
    Friend WithEvents lblMsg As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents btn6 As System.Windows.Forms.Button
    Friend WithEvents lst As System.Windows.Forms.ListBox
    Friend WithEvents lblMessageUser As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblSWtoInstall As System.Windows.Forms.Label
    Friend WithEvents tmr As System.Windows.Forms.Timer

End Class
