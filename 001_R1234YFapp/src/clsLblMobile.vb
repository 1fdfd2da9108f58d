' A control that paints itself as a button or label. It draws a framed background plus either its
' text or one or two triangle arrows onto an off-screen bitmap, then copies that bitmap to the
' screen in one step. The mouse and key handlers redraw it pressed, with fore and back colours
' swapped, and fire Click when Enter or Space is released; arrow keys move focus between siblings.
' OnResize recreates the bitmap, and Dispose releases it. OnPaint draws through the paint event's
' Graphics, while DrawButton(pressed) draws at once through CreateGraphics.
Option Strict On

Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D

Public Class clsLblMobile
    Inherits Control

    Private m_FrameColor As System.Drawing.Color = gColBackButton
    ''' <summary>
    ''' Off-screen buffer that every drawing pass targets; DoubleBufferImage creates it on first use
    ''' and replaces it on resize.
    ''' </summary>
    Private m_bmDoubleBuffer As Bitmap
    Private m_blnFrame As Boolean = False
    Private m_intFrameWidth As Integer = 1
    Private m_saTextAlignHor As StringAlignment = StringAlignment.Near
    Private m_saTextAlignVer As StringAlignment = StringAlignment.Center
    Private m_blnFrame3D As Boolean = False

    Public Sub New()

        ' Gives the control a non-zero client area from the start.
        Me.Size = New Size(1, 1)

    End Sub

    Public Property Frame3D() As Boolean
        Get
            Return m_blnFrame3D
        End Get
        Set(ByVal Value As Boolean)
            m_blnFrame3D = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property Frame() As Boolean
        Get
            Return m_blnFrame
        End Get
        Set(ByVal Value As Boolean)
            m_blnFrame = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property FrameWidth() As Integer
        Get
            Return m_intFrameWidth
        End Get
        Set(ByVal Value As Integer)
            m_intFrameWidth = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property FrameColor() As System.Drawing.Color
        Get
            Return m_FrameColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            m_FrameColor = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property TextAlignHor() As StringAlignment
        Get
            Return m_saTextAlignHor
        End Get
        Set(ByVal Value As StringAlignment)
            m_saTextAlignHor = Value
        End Set
    End Property
    Public Property TextAlignVer() As StringAlignment
        Get
            Return m_saTextAlignVer
        End Get
        Set(ByVal Value As StringAlignment)
            m_saTextAlignVer = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter lazily builds the buffer at the current client size. The setter disposes the old
    ''' bitmap before storing the new one, so assigning Nothing frees it.
    ''' </summary>
    Private Property DoubleBufferImage() As Bitmap
        Get
            If m_bmDoubleBuffer Is Nothing Then
                m_bmDoubleBuffer = New Bitmap(Me.ClientSize.Width, Me.ClientSize.Height)
            End If
            Return m_bmDoubleBuffer
        End Get
        Set(ByVal Value As Bitmap)
            If m_bmDoubleBuffer Is Nothing = False Then
                CType(m_bmDoubleBuffer, Image).Dispose()
            End If
            m_bmDoubleBuffer = Value
        End Set
    End Property

    Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
        MyBase.OnTextChanged(e)
        Me.Invalidate()
    End Sub
    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        ' Each side is clamped to at least 1 pixel because Bitmap rejects a zero width or height,
        ' which a minimized or collapsed control would otherwise give.
        Me.DoubleBufferImage = New Bitmap(Math.Max(1, Me.ClientSize.Width), Math.Max(1, Me.ClientSize.Height))
        MyBase.OnResize(e)
    End Sub
    Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
        MyBase.OnGotFocus(e)
        Me.Invalidate()
    End Sub
    Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
        ' Losing focus resets the background to gColBackButton, the same value FrameColor starts
        ' with, whatever BackColor was set to.
        Me.BackColor = gColBackButton
        MyBase.OnLostFocus(e)
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' Last pointer position seen while the mouse is captured. OnPaint also reads it, so a repaint
    ''' during a drag keeps the pressed look only if the pointer is still inside.
    ''' </summary>
    Private ptlastCursorCoordinates As System.Drawing.Point
    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim ptMousePosition As System.Drawing.Point
        If Me.Capture = True Then
            ptMousePosition = New Point(e.X, e.Y)
            ' Redraws only when the pointer crosses the client edge, so dragging out shows the
            ' button released and dragging back in shows it pressed, without a redraw on every
            ' move.
            If Me.ClientRectangle.Contains(ptMousePosition) <> Me.ClientRectangle.Contains(ptlastCursorCoordinates) Then
                Me.DrawButton(Me.ClientRectangle.Contains(ptMousePosition))
            End If
            ptlastCursorCoordinates = ptMousePosition
        End If
        MyBase.OnMouseMove(e)
    End Sub
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            Me.Capture = True
            Me.Focus()
            Me.DrawButton(True)
        End If
        MyBase.OnMouseDown(e)
    End Sub
    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Capture is released and the button drawn unpressed for any mouse button, not only the
        ' left one that started the press.
        Me.Capture = False
        Me.DrawButton(False)
        MyBase.OnMouseUp(e)
    End Sub

    ''' <summary>
    ''' Set only when Enter, Space or an arrow key reached OnKeyDown, so OnKeyUp fires Click only
    ''' for a key press that began on this control.
    ''' </summary>
    Private blnGotKeyDown As Boolean = False
    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        blnGotKeyDown = True
        If Me.Parent Is Nothing Then
            fMain.Focus()
            fMain.frmMain_KeyDown(Me, e)
        End If
        Select Case e.KeyCode
            Case Keys.Enter, Keys.Space
                Me.DrawButton(True)
            Case Keys.Left, Keys.Up
                ' Moves focus backwards among the parent's controls, ignoring TabStop, looking
                ' into nested containers and wrapping around at the end.
                Me.Parent.SelectNextControl(Me, False, False, True, True)
            Case Keys.Right, Keys.Down
                Me.Parent.SelectNextControl(Me, True, False, True, True)

            ' Unhandled keys clear the flag and go to the base class; handled keys skip it, so
            ' they raise no KeyDown event.
            Case Else
                blnGotKeyDown = False
                MyBase.OnKeyDown(e)
        End Select

    End Sub
    Protected Overrides Sub OnKeyUp(ByVal e As System.Windows.Forms.KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Enter, Keys.Space
                If blnGotKeyDown Then
                    Me.DrawButton(False)
                    ' Keyboard activation raises Click directly on Enter or Space release,
                    ' mirroring the mouse path.
                    Me.OnClick(EventArgs.Empty)
                    blnGotKeyDown = False
                End If
            Case Else
                MyBase.OnKeyUp(e)
        End Select

    End Sub
    ''' <summary>
    ''' Nothing is erased here because DrawButton fills the whole client area, which avoids the
    ''' flicker of a separate erase.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Do nothing (using double buffering)
    End Sub
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Me.DrawButton(e.Graphics, Me.Capture AndAlso Me.ClientRectangle.Contains(Me.ptlastCursorCoordinates))
    End Sub
    ''' <summary>
    ''' Paints immediately, outside the paint cycle, and disposes the Graphics it creates.
    ''' </summary>
    Public Sub DrawButton(ByVal pressed As Boolean)
        Dim gr As Graphics = Me.CreateGraphics

        Me.DrawButton(gr, pressed)
        gr.Dispose()
    End Sub
    ''' <summary>
    ''' Composes the whole image in the buffer, then copies it to gr. rectDraw shrinks through the
    ''' frame steps, and the arrows and text are laid out inside what remains.
    ''' </summary>
    Public Sub DrawButton(ByVal gr As Graphics, ByVal pressed As Boolean)

        Dim intPoint As Integer
        Dim grImage As Graphics
        Dim penFrame As System.Drawing.Pen
        Dim rectDraw As System.Drawing.Rectangle
        Dim sftxtForm As New StringFormat
        Dim blnText As Boolean = True

        penFrame = New System.Drawing.Pen(Me.m_FrameColor)
        grImage = Graphics.FromImage(Me.DoubleBufferImage)

        ' Background
        rectDraw = Me.ClientRectangle
        ' Pressed, the colours are swapped: back in the fore colour, text in the back colour.
        Using bruBack As New SolidBrush(If(pressed, Me.ForeColor, Me.BackColor))
            grImage.FillRectangle(bruBack, rectDraw)
        End Using

        ' The 3D frame and the plain frame can both be on; the plain frame is then drawn inside
        ' the area the 3D frame already reduced.
        If Me.m_blnFrame = True Or Me.m_blnFrame3D = True Then   ' Frame
            If Me.m_blnFrame3D = True Then
                penFrame.Width = 1
                ' Width and height drop by 1 so the right and bottom lines land on the last pixel
                ' row and column. For a 40x20 client they are drawn at x=39 and y=19.
                rectDraw.Width -= 1
                rectDraw.Height -= 1
                penFrame.Color = Color.Gray
                grImage.DrawLine(penFrame, 0, 0, rectDraw.Width, 0)
                grImage.DrawLine(penFrame, 0, 0, 0, rectDraw.Height)

                penFrame.Color = Color.Black
                grImage.DrawLine(penFrame, 0, rectDraw.Height, rectDraw.Width, rectDraw.Height)
                grImage.DrawLine(penFrame, rectDraw.Width, 0, rectDraw.Width, rectDraw.Height)

                ' The inner white top/left line and gray bottom/right line, inside the outer gray
                ' and black ones, give a raised bevel.
                penFrame.Color = Color.White
                grImage.DrawLine(penFrame, 1, 1, rectDraw.Width - 1, 1)
                grImage.DrawLine(penFrame, 1, 1, 1, rectDraw.Height - 1)

                penFrame.Color = Color.Gray
                grImage.DrawLine(penFrame, 1, rectDraw.Height - 1, rectDraw.Width - 1, rectDraw.Height - 1)
                grImage.DrawLine(penFrame, rectDraw.Width - 1, 1, rectDraw.Width - 1, rectDraw.Height - 1)
            End If

            If Me.m_blnFrame = True Then
                penFrame.Width = m_intFrameWidth
                ' CInt rounds halves to even: a width of 3 gives X = CInt(1.5) = 2, and a width of
                ' 1 gives CInt(0.5) = 0. The rectangle then shrinks by the full width so the pen's
                ' stroke stays inside.
                rectDraw.X = CInt(m_intFrameWidth / 2)
                rectDraw.Y = CInt(m_intFrameWidth / 2)
                rectDraw.Width -= m_intFrameWidth
                rectDraw.Height -= m_intFrameWidth
                grImage.DrawRectangle(penFrame, rectDraw)
            End If
        End If

        ' Only the exact texts ">", "<" and "<>" become arrows. Any other text under 3 characters
        ' falls through with blnText still True and is drawn as text.
        If Me.Text.Length < 3 Then
            Dim Points(2) As System.Drawing.Point

            Select Case Me.Text
                Case ">"

                    intPoint = 0
                    ' The right arrow spans from 3 pixels right of centre to three quarters of the
                    ' width. For a 40x20 area the points are (23,5), (30,10) and (23,15).
                    Points(intPoint).X = CInt(rectDraw.Width / 2 + 3)
                    Points(intPoint).Y = CInt(rectDraw.Height / 4)
                    intPoint += 1
                    Points(intPoint).X = CInt(3 * rectDraw.Width / 4)
                    Points(intPoint).Y = CInt(rectDraw.Height / 2)
                    intPoint += 1
                    Points(intPoint).X = CInt(rectDraw.Width / 2 + 3)
                    Points(intPoint).Y = CInt(3 * rectDraw.Height / 4)

                    penFrame.Color = Color.Black
                    grImage.DrawPolygon(penFrame, Points)
                    grImage.FillPolygon(gBruBlack, Points)
                    blnText = False

                Case "<"

                    intPoint = 0
                    ' The mirror image, pointing left: for 40x20 the points are (17,5), (10,10)
                    ' and (17,15).
                    Points(intPoint).X = CInt(rectDraw.Width / 2 - 3)
                    Points(intPoint).Y = CInt(rectDraw.Height / 4)
                    intPoint += 1
                    Points(intPoint).X = CInt(1 * rectDraw.Width / 4)
                    Points(intPoint).Y = CInt(rectDraw.Height / 2)
                    intPoint += 1
                    Points(intPoint).X = CInt(rectDraw.Width / 2 - 3)
                    Points(intPoint).Y = CInt(3 * rectDraw.Height / 4)

                    penFrame.Color = Color.Black
                    grImage.DrawPolygon(penFrame, Points)
                    grImage.FillPolygon(gBruBlack, Points)
                    blnText = False

                ' Both triangles are drawn from the same three-element array, refilled between the
                ' two draws.
                Case "<>"

                    intPoint = 0
                    penFrame.Color = Color.Black

                    Points(intPoint).X = CInt(rectDraw.Width / 2 + 3)
                    Points(intPoint).Y = CInt(rectDraw.Height / 4)
                    intPoint += 1
                    Points(intPoint).X = CInt(3 * rectDraw.Width / 4)
                    Points(intPoint).Y = CInt(rectDraw.Height / 2)
                    intPoint += 1
                    Points(intPoint).X = CInt(rectDraw.Width / 2 + 3)
                    Points(intPoint).Y = CInt(3 * rectDraw.Height / 4)
                    grImage.DrawPolygon(penFrame, Points)
                    grImage.FillPolygon(gBruBlack, Points)

                    intPoint = 0
                    Points(intPoint).X = CInt(rectDraw.Width / 2 - 3)
                    Points(intPoint).Y = CInt(rectDraw.Height / 4)
                    intPoint += 1
                    Points(intPoint).X = CInt(1 * rectDraw.Width / 4)
                    Points(intPoint).Y = CInt(rectDraw.Height / 2)
                    intPoint += 1
                    Points(intPoint).X = CInt(rectDraw.Width / 2 - 3)
                    Points(intPoint).Y = CInt(3 * rectDraw.Height / 4)
                    grImage.DrawPolygon(penFrame, Points)
                    grImage.FillPolygon(gBruBlack, Points)
                    blnText = False

            End Select
        End If

        If blnText = True Then
            sftxtForm.Alignment = Me.m_saTextAlignHor
            sftxtForm.LineAlignment = Me.m_saTextAlignVer
            If m_blnFrame3D Then
                ' With a 3D frame the text rectangle starts one pixel above the top, shifting the
                ' text up by one. This overrides any Y set by a plain frame.
                rectDraw.Y = -1
            End If
            ' Pressed text uses BackColor, matching the swapped background above, so the text
            ' stays readable.
            Using bruText As New SolidBrush(If(pressed, Me.BackColor, Me.ForeColor))
                grImage.DrawString(Me.Text, Me.Font, bruText, rectDraw, sftxtForm)
            End Using
        End If

        ' One copy of the finished buffer to the target is what keeps partial drawing from showing
        ' on screen.
        gr.DrawImage(Me.DoubleBufferImage, 0, 0)

        ' Dispose of objects
        penFrame.Dispose()
        grImage.Dispose()
        sftxtForm.Dispose()
    End Sub
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' Going through the property setter disposes the buffer bitmap along with the control.
            Me.DoubleBufferImage = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
