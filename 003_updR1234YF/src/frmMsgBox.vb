' Shows a modal message box whose text and kind come from the shared gMsgBoxStr and gMsgBoxTyp,
' and which reports the key that closed it in gMsgBoxKey. Callers therefore set the two inputs
' before showing the form and read gMsgBoxKey after it closes. Load splits the text on line feeds:
' the first line becomes the title, and any further lines go into a second label that makes the
' panel taller. The kind selects an alarm or info bitmap, which Paint draws centred at the top. An
' alarm also sends a sound-and-blink request through io_IoUtility.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Public Class frmMsgBox

    ''' <summary>
    ''' Base panel top, base panel height and title top, in pixels. Load adjusts the top and height
    ''' from these values for multi-line text.
    ''' </summary>
    Private Const GLAY_MSGBOXTOP As Integer = 110
    Private Const GLAY_MSGBOXH As Integer = 70
    Private Const GLAY_MSGBOX_TTITLE As Integer = 50

    Private Const NFR_ALARM As String = "alarm.gif"
    Private Const NFR_INFO As String = "info.gif"
    ''' <summary>
    ''' Holds the current kind, bitmap and bitmap position. Load fills it and Paint reads it.
    ''' </summary>
    Private uMsgBox As UDT_MSGBOX
    Private bmpMsgboxInfo As Bitmap
    Private bmpMsgboxAlarm As Bitmap
    Private v As Control
    ''' <summary>
    ''' Escape closes the form as ESC only while cmd0 on the main form is enabled, and Enter closes
    ''' it as OK only while cmd1 is enabled. Otherwise the key is ignored and the form stays open.
    ''' </summary>
    Private Sub frmMsgBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            If fMain.cmd0.Enabled Then
                gMsgBoxKey = KEY_MSGBOX.ESC
                Me.Close()
            End If
        End If
        If e.KeyCode = Keys.Enter Then
            If fMain.cmd1.Enabled Then
                gMsgBoxKey = KEY_MSGBOX.OK
                Me.Close()
            End If
        End If
    End Sub

    Private Sub frmMsgBox_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim s() As String
        Dim isPlurimsg As Boolean = False
        Dim k As Control
        Dim msg As String
        Dim K1 As Integer
        Dim incHRis As Integer
        Dim nMax As Integer = 0
        Dim msgStr As String = gMsgBoxStr
        Dim msgTyp As MSGBOXTYP = gMsgBoxTyp
        ' On the unit ShowDialog blocks the main form's input but leaves its Enabled state, which
        ' KeyDown reads through cmd0 and cmd1. Mono's ShowDialog clears it, so it is put back.
        fMain.Enabled = True
        bmpMsgboxInfo = ce_GetBitmap(NFR_INFO)
        bmpMsgboxAlarm = ce_GetBitmap(NFR_ALARM)
        ' Resetting the kind to none makes the Select below always assign a bitmap. A type that is
        ' neither alarm nor info leaves none set, so Paint draws no image.
        uMsgBox.quale = MSGBOXTYP.none
        If msgTyp = MSGBOXTYP.ALARM Then
            io_IoUtility(IOUTILITY.REQ_SND_BLINK, "", -1, -1, -1)
        End If
        pnlMsgBox.Top = GLAY_MSGBOXTOP
        pnlMsgBox.Height = GLAY_MSGBOXH
        lblMsgBox.Top = GLAY_MSGBOX_TTITLE
        lblMsgBox0.Visible = False
        lblMsgBox0.Text = ""
        ' For example, "Title" LF "A" LF "B" gives three parts. Part 0 becomes the title and parts
        ' 1 and 2 go into the second label.
        s = msgStr.Split(Chr(10))
        isPlurimsg = False
        If s.Length > 1 Then
            isPlurimsg = True
            msg = ""
            incHRis = 0
            ' Joins the extra lines with newlines and no trailing newline, adds 15 px per line,
            ' and tracks the longest line. With two extra lines, incHRis is 30, the panel top
            ' becomes 110-30=80, the height becomes 70+15+30=115, and the label height becomes 35.
            For K1 = 1 To s.Length - 1
                msg = msg & s(K1) & IIf(K1 <> s.Length - 1, vbNewLine, "")
                incHRis += 15
                If s(K1).Length > nMax Then nMax = s(K1).Length
            Next K1
            pnlMsgBox.Top -= incHRis
            pnlMsgBox.Height = pnlMsgBox.Height + 15 + incHRis
            lblMsgBox0.Height = incHRis + 5
            lblMsgBox0.Text = msg
            lblMsgBox0.Visible = True
            ' If the longest extra line is under 30 characters, it uses 10 pt. Longer lines drop
            ' to 8 pt.
            If nMax < 30 Then
                lblMsgBox0.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
            Else
                lblMsgBox0.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Bold)
            End If
        Else
            ' A single-line message still gets 10 px extra height.
            pnlMsgBox.Height = pnlMsgBox.Height + 10
        End If
        lblMsgBox.Text = s(0)
        Select Case msgTyp
            Case MSGBOXTYP.ALARM
                If uMsgBox.quale <> MSGBOXTYP.ALARM Then
                    uMsgBox.bmp = bmpMsgboxAlarm
                End If
                uMsgBox.quale = MSGBOXTYP.ALARM
                ' Centres the bitmap horizontally. For example, a 240 px panel and a 32 px bitmap
                ' give 120-16=104.
                uMsgBox.Leftbmp = CInt(pnlMsgBox.Width / 2 - uMsgBox.bmp.Width / 2)
                uMsgBox.Topbmp = 5
            Case MSGBOXTYP.INFO
                If uMsgBox.quale <> MSGBOXTYP.INFO Then
                    uMsgBox.bmp = bmpMsgboxInfo
                End If
                uMsgBox.quale = MSGBOXTYP.INFO
                uMsgBox.Leftbmp = CInt(pnlMsgBox.Width / 2 - uMsgBox.bmp.Width / 2)
                uMsgBox.Topbmp = 5
        End Select
        pnlMsgBox.Left = 0
        pnlMsgBox.Top = 0
        pnlMsgBox.BringToFront()
        pnlMsgBox.Visible = True
        pnlMsgBox.BringToFront()
        v = Nothing
        ' Stores a focused clsEditMobile on the main form in v, then pumps pending messages with
        ' DoEvents before leaving Load.
        For Each k In fMain.Controls
            If k.Focused Then
                If TypeOf k Is clsEditMobile Then
                    v = k
                    System.Windows.Forms.Application.DoEvents()
                    Exit Sub
                End If
            End If
        Next
    End Sub

    Private Sub pnlMsgBox_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlMsgBox.Paint
        Dim rc As Rectangle = pnlMsgBox.ClientRectangle
        Dim p As New Pen(Color.Black)
        ' Shrinking by one keeps the right and bottom edges inside the panel. The two lines
        ' below thicken those edges.
        rc.Width -= 1 : rc.Height -= 1
        e.Graphics.DrawRectangle(p, rc)
        p.Color = Color.Black
        e.Graphics.DrawLine(p, rc.X + 2, rc.Y + rc.Height - 1, rc.Width - 1, rc.Y + rc.Height - 1)
        e.Graphics.DrawLine(p, rc.X + rc.Width - 1, rc.Y + 2, rc.X + rc.Width - 1, rc.Y + rc.Height - 1)
        p.Dispose()
        ' The image is drawn only for the alarm or info kinds that Load set.
        If uMsgBox.quale = MSGBOXTYP.ALARM Or uMsgBox.quale = MSGBOXTYP.INFO Then
            Dim g As Graphics = e.Graphics
            Dim attr As ImageAttributes = New ImageAttributes
            Dim r As Rectangle
            r = New Rectangle(uMsgBox.Leftbmp, uMsgBox.Topbmp, uMsgBox.bmp.Width, uMsgBox.bmp.Height)
            ' With equal low and high keys, only pixels of exactly this one colour are drawn
            ' transparent.
            attr.SetColorKey(Color.FromArgb(252, 254, 252), Color.FromArgb(252, 254, 252))
            g.DrawImage(uMsgBox.bmp, r, 0, 0, uMsgBox.bmp.Width, uMsgBox.bmp.Height, GraphicsUnit.Pixel, attr)
            attr.Dispose()
        End If
    End Sub
End Class
