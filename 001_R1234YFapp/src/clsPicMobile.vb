Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Imaging

''' <summary>
''' Picture control of the layout pool (gpic). Draws Image over BackColor as SizeMode says: Normal
''' at the top-left corner, StretchImage over the whole control, CenterImage in the middle. With
''' Transparent the pixels of the image's top-left colour are left out, so the background shows.
''' </summary>
Public Class clsPicMobile
    Inherits Control

    Private m_Image As Image
    Private m_SizeMode As PictureBoxSizeMode = PictureBoxSizeMode.Normal
    Private m_blnTransparent As Boolean = False

    Public Sub New()
        Me.Size = New Size(1, 1)
    End Sub

    Public Property Image() As Image
        Get
            Return m_Image
        End Get
        Set(ByVal Value As Image)
            m_Image = Value
            Me.Invalidate()
        End Set
    End Property

    Public Property SizeMode() As PictureBoxSizeMode
        Get
            Return m_SizeMode
        End Get
        Set(ByVal Value As PictureBoxSizeMode)
            m_SizeMode = Value
            Me.Invalidate()
        End Set
    End Property

    Public Property Transparent() As Boolean
        Get
            Return m_blnTransparent
        End Get
        Set(ByVal Value As Boolean)
            m_blnTransparent = Value
            Me.Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        e.Graphics.Clear(Me.BackColor)
        If m_Image Is Nothing Then Exit Sub

        Dim rDest As Rectangle
        Select Case m_SizeMode
            Case PictureBoxSizeMode.StretchImage
                rDest = Me.ClientRectangle
            Case PictureBoxSizeMode.CenterImage
                rDest = New Rectangle((Me.ClientSize.Width - m_Image.Width) \ 2, (Me.ClientSize.Height - m_Image.Height) \ 2, m_Image.Width, m_Image.Height)
            Case Else
                rDest = New Rectangle(0, 0, m_Image.Width, m_Image.Height)
        End Select

        If m_blnTransparent AndAlso TypeOf m_Image Is Bitmap Then
            Dim key As Color = CType(m_Image, Bitmap).GetPixel(0, 0)
            Using ia As New ImageAttributes
                ia.SetColorKey(key, key)
                e.Graphics.DrawImage(m_Image, rDest, 0, 0, m_Image.Width, m_Image.Height, GraphicsUnit.Pixel, ia)
            End Using
        Else
            e.Graphics.DrawImage(m_Image, rDest, New Rectangle(0, 0, m_Image.Width, m_Image.Height), GraphicsUnit.Pixel)
        End If
    End Sub

    ''' <summary>
    ''' Left empty: OnPaint fills the background itself, so the control does not flicker.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
    End Sub

End Class
