' Stand-in for OwnerDrawnListBox, the Compact Framework sample list control (with Italian-named
' extensions) that 001's clsLstMobile derives from. It keeps the items, the selected index, the
' vertical scroll bar and the off-screen bitmap; the derived class paints the rows into OffScreen.
Imports System.Collections
Imports System.Drawing
Imports System.Windows.Forms

Public Class OwnerDrawnListBox
    Inherits Control

    Private m_items As New ArrayList
    Private m_selectedIndex As Integer = -1
    Private m_itemHeight As Integer = 1
    Private m_offScreen As Bitmap

    ''' <summary>The vertical scroll bar; its Value is the first row shown.</summary>
    Protected vs As New VScrollBar
    ''' <summary>While True, a paint redraws only the rows marked as changed.</summary>
    Protected blnSingleItem As Boolean = False
    ''' <summary>Set through clsLstMobile.KeysEvent (uDbase); the list moves its selection with the
    ''' Up/Down keys whether it is set or not, as the sample does (uLingue, uSelOperator... rely on it).</summary>
    Protected blnKeysEvent As Boolean = False
    ''' <summary>When False, the scroll bar is never shown.</summary>
    Protected vsSetResetVisible As Boolean = True

    Public Sub New()
        vs.Parent = Me
        vs.Visible = False
        vs.SmallChange = 1
        vs.LargeChange = 1
        AddHandler vs.ValueChanged, AddressOf ScrollValueChanged
    End Sub

    Public ReadOnly Property Items() As ArrayList
        Get
            Return m_items
        End Get
    End Property

    ''' <summary>
    ''' Selecting a row scrolls it into view and repaints the list; -1 selects nothing. An index
    ''' past the rows is kept as it is (the pages set it before they fill the list or while the list
    ''' still holds another level, as uDbase does); no row is then shown selected.
    ''' </summary>
    Public Property SelectedIndex() As Integer
        Get
            Return m_selectedIndex
        End Get
        Set(ByVal value As Integer)
            m_selectedIndex = value
            If value < 0 OrElse Not EnsureVisible(value) Then Refresh()
        End Set
    End Property

    Protected Property ItemHeight() As Integer
        Get
            Return m_itemHeight
        End Get
        Set(ByVal value As Integer)
            m_itemHeight = Math.Max(1, value)
            Recalculate()
        End Set
    End Property

    Protected ReadOnly Property OffScreen() As Bitmap
        Get
            If m_offScreen Is Nothing Then Recalculate()
            Return m_offScreen
        End Get
    End Property

    ''' <summary>
    ''' How many rows are drawn from vs.Value on: the rows that fit, fewer at the end of the list.
    ''' </summary>
    Protected ReadOnly Property DrawCount() As Integer
        Get
            Dim n As Integer = Math.Min(ViewableCount(), m_items.Count - vs.Value)
            Return Math.Max(0, n)
        End Get
    End Property

    ''' <summary>True when the list holds more rows than it shows.</summary>
    Protected ReadOnly Property VsIsPresent() As Boolean
        Get
            Return m_items.Count > ViewableCount()
        End Get
    End Property

    ''' <summary>
    ''' Scrolls the row into view. Returns True if it scrolled (and repainted), False if the row
    ''' was already shown.
    ''' </summary>
    Protected Function EnsureVisible(ByVal index As Integer) As Boolean
        If index < 0 OrElse index >= m_items.Count Then Return False
        If index < vs.Value Then
            vs.Value = index
        ElseIf index >= vs.Value + ViewableCount() Then
            vs.Value = Math.Max(0, index - ViewableCount() + 1)
        Else
            Return False
        End If
        Refresh()
        Return True
    End Function

    ''' <summary>
    ''' Fits the scroll bar and the off-screen bitmap to the number of rows and the control's size.
    ''' Called after every change to the items.
    ''' </summary>
    Protected Sub Recalculate()
        Dim viewable As Integer = ViewableCount()
        Dim scroll As Boolean = m_items.Count > viewable
        vs.Bounds = New Rectangle(ClientSize.Width - vs.Width, 0, vs.Width, ClientSize.Height)
        vs.Minimum = 0
        vs.Maximum = Math.Max(0, m_items.Count - 1)
        vs.LargeChange = Math.Max(1, If(scroll, viewable, m_items.Count))
        If vs.Value > Math.Max(0, m_items.Count - viewable) Then vs.Value = Math.Max(0, m_items.Count - viewable)
        vs.Visible = scroll AndAlso vsSetResetVisible
        If m_selectedIndex >= m_items.Count Then m_selectedIndex = m_items.Count - 1

        Dim w As Integer = Math.Max(1, ClientSize.Width)
        Dim h As Integer = Math.Max(1, ClientSize.Height)
        If m_offScreen Is Nothing OrElse m_offScreen.Width <> w OrElse m_offScreen.Height <> h Then
            If m_offScreen IsNot Nothing Then m_offScreen.Dispose()
            m_offScreen = New Bitmap(w, h)
        End If
    End Sub

    ''' <summary>Removes every row and the selection.</summary>
    Protected Sub Svuota()
        m_items.Clear()
        m_selectedIndex = -1
        vs.Value = 0
        Recalculate()
    End Sub

    Private Function ViewableCount() As Integer
        Return Math.Max(1, ClientSize.Height \ m_itemHeight)
    End Function

    Private Sub ScrollValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        Refresh()
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        Recalculate()
        MyBase.OnResize(e)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        Dim index As Integer = vs.Value + e.Y \ m_itemHeight
        If index < m_items.Count Then SelectedIndex = index
        Focus()
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Down
                If m_selectedIndex < m_items.Count - 1 Then SelectedIndex = m_selectedIndex + 1
            Case Keys.Up
                If m_selectedIndex > 0 Then SelectedIndex = m_selectedIndex - 1
        End Select
        MyBase.OnKeyDown(e)
    End Sub

End Class
