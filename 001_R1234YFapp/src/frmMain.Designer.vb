<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    Friend WithEvents pgb As System.Windows.Forms.ProgressBar
    Friend WithEvents pnlMsgBox As System.Windows.Forms.Panel
    Friend WithEvents lblMsgBox As System.Windows.Forms.Label
    Friend WithEvents btnEsc As System.Windows.Forms.Button
    Friend WithEvents btnTest As System.Windows.Forms.Button
    Friend WithEvents lblDbg As System.Windows.Forms.Label
    Friend WithEvents picLogo As System.Windows.Forms.PictureBox
    Friend WithEvents picLogoIXTEVIO As System.Windows.Forms.PictureBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents lblCount As System.Windows.Forms.Label
    Friend WithEvents lblMsgBox0 As System.Windows.Forms.Label
    Friend WithEvents lblDbg1 As System.Windows.Forms.Label
    Friend WithEvents lblDbg2 As System.Windows.Forms.Label
    Friend WithEvents lblDbgString As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.btnEsc = New System.Windows.Forms.Button
        Me.btnTest = New System.Windows.Forms.Button
        Me.lblDbg = New System.Windows.Forms.Label
        Me.picLogo = New System.Windows.Forms.PictureBox
        Me.Button1 = New System.Windows.Forms.Button
        Me.lblCount = New System.Windows.Forms.Label
        Me.pnlMsgBox = New System.Windows.Forms.Panel
        Me.lblMsgBoxST = New System.Windows.Forms.Label
        Me.lblMsgBoxMT = New System.Windows.Forms.Label
        Me.lblMsgBoxHelp = New System.Windows.Forms.Label
        Me.lblMsgBox0 = New System.Windows.Forms.Label
        Me.lblMsgBox = New System.Windows.Forms.Label
        Me.pgb = New System.Windows.Forms.ProgressBar
        Me.lblDbg1 = New System.Windows.Forms.Label
        Me.lblDbg2 = New System.Windows.Forms.Label
        Me.lblDbgString = New System.Windows.Forms.Label
        Me.lblMsgBottom = New System.Windows.Forms.Label
        Me.picLogoIXTEVIO = New System.Windows.Forms.PictureBox
        Me.picBottom = New System.Windows.Forms.PictureBox
        Me.picTop = New System.Windows.Forms.PictureBox
        Me.pnlMsgBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnEsc
        '
        Me.btnEsc.Location = New System.Drawing.Point(197, 6)
        Me.btnEsc.Name = "btnEsc"
        Me.btnEsc.Size = New System.Drawing.Size(35, 15)
        Me.btnEsc.TabIndex = 0
        Me.btnEsc.Tag = "-2"
        Me.btnEsc.Text = "Esci"
        '
        'btnTest
        '
        Me.btnTest.Location = New System.Drawing.Point(89, 6)
        Me.btnTest.Name = "btnTest"
        Me.btnTest.Size = New System.Drawing.Size(35, 15)
        Me.btnTest.TabIndex = 2
        Me.btnTest.Tag = "-3"
        Me.btnTest.Text = "Test"
        '
        'lblDbg
        '
        Me.lblDbg.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular)
        Me.lblDbg.Location = New System.Drawing.Point(5, 74)
        Me.lblDbg.Name = "lblDbg"
        Me.lblDbg.Size = New System.Drawing.Size(84, 12)
        Me.lblDbg.Tag = "-10"
        Me.lblDbg.Text = "DBG"
        '
        'picLogo
        '
        Me.picLogo.Location = New System.Drawing.Point(128, 4)
        Me.picLogo.Name = "picLogo"
        Me.picLogo.Size = New System.Drawing.Size(64, 32)
        Me.picLogo.Tag = "-1"
        Me.picLogo.Visible = False
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(238, 6)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(17, 15)
        Me.Button1.TabIndex = 3
        Me.Button1.Tag = "-6"
        Me.Button1.Text = "U"
        '
        'lblCount
        '
        Me.lblCount.BackColor = System.Drawing.Color.Gray
        Me.lblCount.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular)
        Me.lblCount.Location = New System.Drawing.Point(5, 88)
        Me.lblCount.Name = "lblCount"
        Me.lblCount.Size = New System.Drawing.Size(67, 12)
        Me.lblCount.Text = "CCC"
        '
        'pnlMsgBox
        '
        Me.pnlMsgBox.BackColor = System.Drawing.SystemColors.Window
        Me.pnlMsgBox.Controls.Add(Me.lblMsgBoxST)
        Me.pnlMsgBox.Controls.Add(Me.lblMsgBoxMT)
        Me.pnlMsgBox.Controls.Add(Me.lblMsgBoxHelp)
        Me.pnlMsgBox.Controls.Add(Me.lblMsgBox0)
        Me.pnlMsgBox.Controls.Add(Me.lblMsgBox)
        Me.pnlMsgBox.Location = New System.Drawing.Point(0, 72)
        Me.pnlMsgBox.Name = "pnlMsgBox"
        Me.pnlMsgBox.Size = New System.Drawing.Size(320, 96)
        Me.pnlMsgBox.Tag = "-11"
        '
        'lblMsgBoxST
        '
        Me.lblMsgBoxST.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblMsgBoxST.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblMsgBoxST.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lblMsgBoxST.Location = New System.Drawing.Point(187, 5)
        Me.lblMsgBoxST.Name = "lblMsgBoxST"
        Me.lblMsgBoxST.Size = New System.Drawing.Size(128, 18)
        Me.lblMsgBoxST.Tag = "-14"
        Me.lblMsgBoxST.Text = "[ST]"
        Me.lblMsgBoxST.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblMsgBoxST.Visible = False
        '
        'lblMsgBoxMT
        '
        Me.lblMsgBoxMT.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.lblMsgBoxMT.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lblMsgBoxMT.Location = New System.Drawing.Point(4, 5)
        Me.lblMsgBoxMT.Name = "lblMsgBoxMT"
        Me.lblMsgBoxMT.Size = New System.Drawing.Size(128, 18)
        Me.lblMsgBoxMT.Tag = "-14"
        Me.lblMsgBoxMT.Text = "[MT]"
        '
        'lblMsgBoxHelp
        '
        Me.lblMsgBoxHelp.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular)
        Me.lblMsgBoxHelp.ForeColor = System.Drawing.Color.Black
        Me.lblMsgBoxHelp.Location = New System.Drawing.Point(6, 99)
        Me.lblMsgBoxHelp.Name = "lblMsgBoxHelp"
        Me.lblMsgBoxHelp.Size = New System.Drawing.Size(311, 12)
        Me.lblMsgBoxHelp.Tag = "-14"
        Me.lblMsgBoxHelp.Text = "[hlp]"
        Me.lblMsgBoxHelp.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblMsgBox0
        '
        Me.lblMsgBox0.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblMsgBox0.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lblMsgBox0.Location = New System.Drawing.Point(3, 74)
        Me.lblMsgBox0.Name = "lblMsgBox0"
        Me.lblMsgBox0.Size = New System.Drawing.Size(314, 18)
        Me.lblMsgBox0.Tag = "-14"
        Me.lblMsgBox0.Text = "[msg]"
        Me.lblMsgBox0.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblMsgBox
        '
        Me.lblMsgBox.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Regular)
        Me.lblMsgBox.ForeColor = System.Drawing.Color.Black
        Me.lblMsgBox.Location = New System.Drawing.Point(3, 50)
        Me.lblMsgBox.Name = "lblMsgBox"
        Me.lblMsgBox.Size = New System.Drawing.Size(314, 23)
        Me.lblMsgBox.Tag = "-14"
        Me.lblMsgBox.Text = "[msg]"
        Me.lblMsgBox.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'pgb
        '
        Me.pgb.Location = New System.Drawing.Point(73, 174)
        Me.pgb.Name = "pgb"
        Me.pgb.Size = New System.Drawing.Size(175, 23)
        Me.pgb.Tag = "-15"
        '
        'lblDbg1
        '
        Me.lblDbg1.BackColor = System.Drawing.Color.Transparent
        Me.lblDbg1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular)
        Me.lblDbg1.ForeColor = System.Drawing.Color.Black
        Me.lblDbg1.Location = New System.Drawing.Point(5, 102)
        Me.lblDbg1.Name = "lblDbg1"
        Me.lblDbg1.Size = New System.Drawing.Size(67, 12)
        Me.lblDbg1.Tag = "-10"
        Me.lblDbg1.Text = "dbg1"
        '
        'lblDbg2
        '
        Me.lblDbg2.BackColor = System.Drawing.Color.Transparent
        Me.lblDbg2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular)
        Me.lblDbg2.ForeColor = System.Drawing.Color.Black
        Me.lblDbg2.Location = New System.Drawing.Point(252, 178)
        Me.lblDbg2.Name = "lblDbg2"
        Me.lblDbg2.Size = New System.Drawing.Size(33, 12)
        Me.lblDbg2.Tag = "-10"
        Me.lblDbg2.Text = "dbg2"
        '
        'lblDbgString
        '
        Me.lblDbgString.BackColor = System.Drawing.Color.White
        Me.lblDbgString.Font = New System.Drawing.Font("Arial", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblDbgString.Location = New System.Drawing.Point(3, 2)
        Me.lblDbgString.Name = "lblDbgString"
        Me.lblDbgString.Size = New System.Drawing.Size(282, 21)
        Me.lblDbgString.Tag = "-10"
        Me.lblDbgString.Text = "--"
        Me.lblDbgString.Visible = False
        '
        'lblMsgBottom
        '
        Me.lblMsgBottom.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblMsgBottom.ForeColor = System.Drawing.Color.White
        Me.lblMsgBottom.Location = New System.Drawing.Point(68, 217)
        Me.lblMsgBottom.Name = "lblMsgBottom"
        Me.lblMsgBottom.Size = New System.Drawing.Size(185, 18)
        Me.lblMsgBottom.Tag = "-14"
        Me.lblMsgBottom.Text = "[msg]"
        Me.lblMsgBottom.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'picLogoIXTEVIO
        '
        Me.picLogoIXTEVIO.Location = New System.Drawing.Point(6, 5)
        Me.picLogoIXTEVIO.Name = "picLogoIXTEVIO"
        Me.picLogoIXTEVIO.Size = New System.Drawing.Size(32, 32)
        Me.picLogoIXTEVIO.Tag = "-1"
        Me.picLogoIXTEVIO.Visible = False
        '
        'picBottom
        '
        Me.picBottom.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.picBottom.Location = New System.Drawing.Point(0, 167)
        Me.picBottom.Name = "picBottom"
        Me.picBottom.Size = New System.Drawing.Size(320, 30)
        Me.picBottom.Visible = False
        '
        'picTop
        '
        Me.picTop.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.picTop.Location = New System.Drawing.Point(0, 43)
        Me.picTop.Name = "picTop"
        Me.picTop.Size = New System.Drawing.Size(320, 30)
        Me.picTop.Visible = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(320, 240)
        Me.ControlBox = False
        Me.Controls.Add(Me.picBottom)
        Me.Controls.Add(Me.picTop)
        Me.Controls.Add(Me.picLogoIXTEVIO)
        Me.Controls.Add(Me.lblMsgBottom)
        Me.Controls.Add(Me.lblDbgString)
        Me.Controls.Add(Me.lblDbg2)
        Me.Controls.Add(Me.pgb)
        Me.Controls.Add(Me.pnlMsgBox)
        Me.Controls.Add(Me.lblDbg)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.picLogo)
        Me.Controls.Add(Me.lblCount)
        Me.Controls.Add(Me.btnTest)
        Me.Controls.Add(Me.btnEsc)
        Me.Controls.Add(Me.lblDbg1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.Text = "R1234YF"
        Me.pnlMsgBox.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblMsgBoxHelp As System.Windows.Forms.Label
    Friend WithEvents lblMsgBottom As System.Windows.Forms.Label
    Friend WithEvents lblMsgBoxMT As System.Windows.Forms.Label
    Friend WithEvents lblMsgBoxST As System.Windows.Forms.Label
    Friend WithEvents picBottom As System.Windows.Forms.PictureBox
    Friend WithEvents picTop As System.Windows.Forms.PictureBox
End Class
