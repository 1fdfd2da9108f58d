' Prompts for a password. Load builds a masked edit field limited to five characters and positions
' the form. KeyDown writes the typed text to the shared gstrPsw on Enter, or an empty string on
' Escape, and then closes the form. Callers read gstrPsw after the form closes. An empty value
' means the prompt was cancelled or nothing was typed.
Imports System.Drawing.Imaging
Public Class frmPsw
    Private txtPSW As clsEditMobile

    Private Sub frmPsw_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            ' Clearing gstrPsw means a cancel never leaves an earlier password behind.
            gstrPsw = ""
            Me.Close()
            Exit Sub
        End If
        If e.KeyCode = Keys.Enter Then
            gstrPsw = txtPSW.Text
            Me.Close()
        End If
    End Sub

    Private Sub frmPsw_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '----------------------------------------
        'PASSWORD
        '----------------------------------------
        txtPSW = New clsEditMobile(-1)
        txtPSW.Mobile = True
        txtPSW.Crypted = True
        txtPSW.Numeric = False
        txtPSW.NoEditabled = False
        txtPSW.TabStop = True
        txtPSW.MaxLen = 5
        txtPSW.CharMask = ""
        txtPSW.Overwrite = True
        txtPSW.BackColor = Color.PaleGreen
        txtPSW.Font = New Font("Arial", 11.0!, System.Drawing.FontStyle.Bold)
        txtPSW.ForeColor = Color.Black
        ' This position uses the form's size before the form is moved below.
        txtPSW.Location = New Point(Me.Width \ 2 - 40, Me.Height \ 2 - 10)
        txtPSW.Size = New Size(68, 20)
        txtPSW.Frame = True
        txtPSW.Frame3D = False
        txtPSW.FrameColor = Color.Black
        txtPSW.FrameWidth = 1
        txtPSW.Text = ""
        Me.Controls.Add(txtPSW)
        ' With the 68×20 field, Left = 110-34 = 76 and Top = 85-10 = 75.
        Me.Left = CInt(110 - txtPSW.Width / 2)
        Me.Top = CInt(85 - txtPSW.Height / 2)
        ' Focus goes to the form, whose KeyDown handles Enter and Escape.
        Me.Focus()
    End Sub


    ''' <summary>
    ''' Shrinking by one keeps the frame inside the client area.
    ''' </summary>
    Private Sub frmPsw_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Dim rc As Rectangle = Me.ClientRectangle
        Dim p As New Pen(Color.Black)
        rc.Width -= 1 : rc.Height -= 1
        e.Graphics.DrawRectangle(p, rc)
        p.Dispose()
    End Sub
End Class
