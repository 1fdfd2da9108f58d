<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMsgBox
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

    Friend WithEvents pnlMsgBox As System.Windows.Forms.Panel
    Friend WithEvents lblMsgBox As System.Windows.Forms.Label
    Friend WithEvents lblMsgBox0 As System.Windows.Forms.Label
    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnlMsgBox = New System.Windows.Forms.Panel
        Me.lblMsgBox0 = New System.Windows.Forms.Label
        Me.lblMsgBox = New System.Windows.Forms.Label
        Me.pnlMsgBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlMsgBox
        '
        Me.pnlMsgBox.BackColor = System.Drawing.SystemColors.Window
        Me.pnlMsgBox.Controls.Add(Me.lblMsgBox0)
        Me.pnlMsgBox.Controls.Add(Me.lblMsgBox)
        Me.pnlMsgBox.Location = New System.Drawing.Point(0, 0)
        Me.pnlMsgBox.Name = "pnlMsgBox"
        Me.pnlMsgBox.Size = New System.Drawing.Size(237, 118)
        Me.pnlMsgBox.Tag = "-11"
        '
        'lblMsgBox0
        '
        Me.lblMsgBox0.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblMsgBox0.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lblMsgBox0.Location = New System.Drawing.Point(3, 74)
        Me.lblMsgBox0.Name = "lblMsgBox0"
        Me.lblMsgBox0.Size = New System.Drawing.Size(231, 18)
        Me.lblMsgBox0.Tag = "-14"
        Me.lblMsgBox0.Text = "[msg]"
        Me.lblMsgBox0.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblMsgBox
        '
        Me.lblMsgBox.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.lblMsgBox.ForeColor = System.Drawing.Color.Blue
        Me.lblMsgBox.Location = New System.Drawing.Point(3, 50)
        Me.lblMsgBox.Name = "lblMsgBox"
        Me.lblMsgBox.Size = New System.Drawing.Size(231, 23)
        Me.lblMsgBox.Tag = "-14"
        Me.lblMsgBox.Text = "[msg]"
        Me.lblMsgBox.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'frmMsgBox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(237, 118)
        Me.ControlBox = False
        Me.Controls.Add(Me.pnlMsgBox)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(42, 72)
        Me.Name = "frmMsgBox"
        Me.pnlMsgBox.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
