' Shows a borderless, fixed-size splash with the logo bitmap and a centred message label. Its
' background colour depends on whether the release string starts with "BAC". Static flags make the
' layout run only on the first Load and the cursor setup only on the first Paint. Every Paint sets
' gblnOkSplash, and hiding the form moves focus to fMain.
Partial Public Class frmSplash
    Private Const FORM_WIDTH As Integer = 320
    Private Const FORM_HEIGHT As Integer = 70

    Private Sub frmSplash_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Static blnOK As Boolean = True

        Dim w As Integer = FORM_WIDTH
        Dim h As Integer = FORM_HEIGHT
        If blnOK Then
            Cursor.Hide()
            blnOK = False
            Me.FormBorderStyle = FormBorderStyle.None
            Me.Height = h
            Me.Width = w
            ' Centres the form on a 240-pixel-high screen: (240 - 70) / 2 gives 85.
            Me.Top = (240 - h) / 2
            ' The width equals FORM_WIDTH, so the left edge works out to 0.
            Me.Left = (FORM_WIDTH - w) / 2
            Me.picLogo.Image = ce_GetBitmapFromFile(gstrNfBitmapLogo)
            Me.lblMsg.Top = h - Me.lblMsg.Height - 5
            Me.lblMsg.Left = (w - Me.lblMsg.Width) / 2
        End If
        If gstrRelApp.StartsWith("BAC") Then
            Me.BackColor = Color.FromArgb(0, 122, 122)
        Else
            Me.BackColor = Color.FromArgb(226, 0, 26)
        End If
        System.Threading.Thread.Sleep(100)
    End Sub

    Private Sub frmSplash_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Static blnOK As Boolean = True
        If blnOK Then
            SetCursorPos(400, 400)
            Cursor.Hide()
            blnOK = False
        End If
        gblnOkSplash = True
        System.Threading.Thread.Sleep(100)
    End Sub

    Private Sub frmSplash_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        ' Mono leaves the keyboard on a splash that hides (CE gives it back to the main window).
        If Not Me.Visible AndAlso fMain IsNot Nothing Then fMain.Focus()
    End Sub

    Private Sub frmSplash_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Cursor.Hide()
        System.Threading.Thread.Sleep(100)
    End Sub

End Class
