<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSplash
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form.
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblMsg = New System.Windows.Forms.Label
        Me.picLogo = New System.Windows.Forms.PictureBox
        Me.lblVer = New System.Windows.Forms.Label
        Me.pgb = New System.Windows.Forms.ProgressBar
        Me.SuspendLayout()
        '
        'lblMsg
        '
        Me.lblMsg.Font = New System.Drawing.Font("Arial", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblMsg.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.lblMsg.Location = New System.Drawing.Point(90, 36)
        Me.lblMsg.Name = "lblMsg"
        Me.lblMsg.Size = New System.Drawing.Size(138, 12)
        Me.lblMsg.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'picLogo
        '
        Me.picLogo.Location = New System.Drawing.Point(132, 3)
        Me.picLogo.Name = "picLogo"
        Me.picLogo.Size = New System.Drawing.Size(53, 16)
        Me.picLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picLogo.Visible = False
        '
        'lblVer
        '
        Me.lblVer.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.lblVer.ForeColor = System.Drawing.Color.White
        Me.lblVer.Location = New System.Drawing.Point(3, 10)
        Me.lblVer.Name = "lblVer"
        Me.lblVer.Size = New System.Drawing.Size(314, 20)
        Me.lblVer.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'pgb
        '
        Me.pgb.Location = New System.Drawing.Point(90, 56)
        Me.pgb.Name = "pgb"
        Me.pgb.Size = New System.Drawing.Size(138, 10)
        Me.pgb.Tag = "-15"
        Me.pgb.Visible = False
        '
        'frmSplash
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(320, 70)
        Me.ControlBox = False
        Me.Controls.Add(Me.pgb)
        Me.Controls.Add(Me.lblVer)
        Me.Controls.Add(Me.picLogo)
        Me.Controls.Add(Me.lblMsg)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSplash"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblMsg As System.Windows.Forms.Label
    Friend WithEvents picLogo As System.Windows.Forms.PictureBox

    Friend WithEvents lblVer As System.Windows.Forms.Label

    Friend WithEvents pgb As System.Windows.Forms.ProgressBar

End Class
