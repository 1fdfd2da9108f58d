''' <summary>
''' An owner-drawn list box that renders each item (cast to UDT_LSTCOLITEM) in one of three layouts,
''' selected by the Standard, Doppio and Triplo flags. Items and their text are added or changed
''' through the Item* methods. Those methods write the item back, set its modify flags and, when it
''' is in view, call Refresh with blnSingleItem set so that only the flagged rows are redrawn.
''' OnPaint draws into a Graphics over the inherited OffScreen image, copies that image to the
''' screen in one step, and then disposes every brush and pen collected in colGdi during the pass.
''' </summary>
Public Class clsLstMobile
    Inherits OwnerDrawnListBox


    ''' <summary>
    ''' Layout flags, with Doppio on by default. Each of the three mode setters below leaves exactly
    ''' one of them True. OnPaint tests Standard first, then Doppio, and otherwise draws Triplo.
    ''' </summary>
    Private blnStandard As Boolean = False, blnDoppio As Boolean = True, blnTriplo As Boolean = False, intLeftTextItem As Integer = 1, intTopTextItem As Integer = 0
    Private colBordo As Color = Color.Black
    Private blnGrid As Boolean = False
    ''' <summary>
    ''' Fill colour for the selected row in the Standard and Doppio layouts. Triplo marks the
    ''' selected row with a filled triangle instead.
    ''' </summary>
    Private colBackSel As Color = Color.LightGray
#Region "Stanard"
    Private m_saTextAlignHor As StringAlignment = StringAlignment.Near
    Private m_saTextAlignVer As StringAlignment = StringAlignment.Center
    ''' <summary>
    ''' Secondary font. Doppio uses it when a text does not fit in the main Font and for every
    ''' wrapped line. Triplo uses it for des1 on supplementary items.
    ''' </summary>
    Private fntMini As Font = New Font(gstrFontUsed, 10, FontStyle.Regular)
    Private colMini As Color = Color.Black
#End Region

#Region "Magnify"
    ''' <summary>
    ''' Replaces the foreground colour of items whose magnify flag is set. The magnify font is
    ''' applied only by the Standard and Triplo painters; Doppio keeps its normal fonts.
    ''' </summary>
    Private colMagnify As Color = Color.Red
    Private fntMagnify As Font = New Font(gstrFontUsed, 10, FontStyle.Bold)
#End Region

#Region "Triplo"
    ''' <summary>
    ''' Triplo column widths in pixels. Only the first two are settable. intWidth3 is recomputed on
    ''' every Triplo row paint as the width left over.
    ''' </summary>
    Private intWidth1 As Integer, intWidth2 As Integer, intWidth3 As Integer
    Private colFore2 As Color = Color.White, colFore3 As Color = Color.White
    Private colBack2 As Color = Color.Black, colBack3 As Color = Color.Black
    Private fnt2 As Font = New Font(gstrFontUsed, 10, FontStyle.Bold), fnt3 As Font = New Font(gstrFontUsed, 9, FontStyle.Regular)
#End Region

    Private gOffScreen As Graphics
    ''' <summary>
    ''' Collects each brush and pen made by NewBrush/NewPen during one paint pass so that OnPaint
    ''' can dispose them all at its end.
    ''' </summary>
    Private colGdi As New System.Collections.Generic.List(Of IDisposable)


    Public Sub New()

        ' The item height starts at 1 pixel and must be set through HeightItem before rows become
        ' readable. vs starts with width 15 and a zero range and value.
        ItemHeight = 1
        vs.Width = 15
        vs.Minimum = 0
        vs.Maximum = 0
        vs.Value = 0

    End Sub

    Public Property FontMini() As Font
        Get
            Return fntMini
        End Get
        Set(ByVal Value As Font)
            fntMini = Value
        End Set
    End Property

    Public Property ForecolorMini() As Color
        Get
            Return colMini
        End Get
        Set(ByVal Value As Color)
            colMini = Value
        End Set
    End Property

    Public Property ColorBackSel() As Color
        Get
            Return colBackSel
        End Get
        Set(ByVal Value As Color)
            colBackSel = Value
        End Set
    End Property

    Public Property Standard() As Boolean
        Get
            Return blnStandard
        End Get
        Set(ByVal Value As Boolean)

            ' Setting True switches the other two modes off. Setting False falls back to Doppio.
            ' Triplo is cleared either way.
            blnTriplo = False
            If Value = True Then
                blnDoppio = False
            Else
                blnDoppio = True
            End If
            blnStandard = Value

        End Set
    End Property
    Public Property Doppio() As Boolean
        Get
            Return blnDoppio
        End Get
        Set(ByVal Value As Boolean)

            ' Setting False falls back to Standard, not to Triplo.
            blnTriplo = False
            If Value = True Then
                blnStandard = False
            Else
                blnStandard = True
            End If
            blnDoppio = Value

        End Set
    End Property
    Public Property Triplo() As Boolean
        Get
            Return blnTriplo
        End Get
        Set(ByVal Value As Boolean)

            ' Setting False falls back to Doppio. Standard is cleared either way.
            blnStandard = False
            If Value = True Then
                blnDoppio = False
            Else
                blnDoppio = True
            End If
            blnTriplo = Value

        End Set
    End Property
    ''' <summary>
    ''' Width of the left Triplo column. The third column gets ClientSize.Width, minus the reserved
    ''' margin, minus the first two widths, and is skipped when that is zero or less.
    ''' </summary>
    Public Property TriploWidth1() As Integer
        Get
            Return intWidth1
        End Get
        Set(ByVal Value As Integer)
            intWidth1 = Value
        End Set
    End Property
    Public Property TriploWidth2() As Integer
        Get
            Return intWidth2
        End Get
        Set(ByVal Value As Integer)
            intWidth2 = Value
        End Set
    End Property
    Public Property TriploBackcolor2() As Color
        Get
            Return colBack2
        End Get
        Set(ByVal Value As Color)
            colBack2 = Value
        End Set
    End Property
    Public Property TriploBackcolor3() As Color
        Get
            Return colBack3
        End Get
        Set(ByVal Value As Color)
            colBack3 = Value
        End Set
    End Property
    Public Property TriploForecolor2() As Color
        Get
            Return colFore2
        End Get
        Set(ByVal Value As Color)
            colFore2 = Value
        End Set
    End Property
    Public Property TriploForecolor3() As Color
        Get
            Return colFore3
        End Get
        Set(ByVal Value As Color)
            colFore3 = Value
        End Set
    End Property
    Public Property TriploFont2() As Font
        Get
            Return fnt2
        End Get
        Set(ByVal Value As Font)
            fnt2 = Value
        End Set
    End Property
    Public Property TriploFont3() As Font
        Get
            Return fnt3
        End Get
        Set(ByVal Value As Font)
            fnt3 = Value
        End Set
    End Property

    Public Property MagnifyColor() As Color
        Get
            Return colMagnify
        End Get
        Set(ByVal Value As Color)
            colMagnify = Value
        End Set
    End Property

    Public Property MagnifyFont() As Font
        Get
            Return fntMagnify
        End Get
        Set(ByVal Value As Font)
            fntMagnify = Value
        End Set
    End Property
    Public Property KeysEvent() As Boolean
        Get
            Return blnKeysEvent
        End Get
        Set(ByVal Value As Boolean)
            blnKeysEvent = Value
        End Set
    End Property

#Region "Standard"

    Public Property StandardTextAlignHor() As StringAlignment
        Get
            Return m_saTextAlignHor
        End Get
        Set(ByVal Value As StringAlignment)
            m_saTextAlignHor = Value
        End Set
    End Property

    Public Property StandardTextAlignVer() As StringAlignment
        Get
            Return m_saTextAlignVer
        End Get
        Set(ByVal Value As StringAlignment)
            m_saTextAlignVer = Value
        End Set
    End Property
#End Region

    Public Property ScrollVerticalVisible() As Boolean
        Get
            Return vsSetResetVisible
        End Get
        Set(ByVal Value As Boolean)
            vsSetResetVisible = Value
        End Set
    End Property

    Public ReadOnly Property ScrollVerticalPresent() As Boolean
        Get
            Return VsIsPresent
        End Get
    End Property

    Public Property LeftTextItem() As Integer
        Get
            Return intLeftTextItem
        End Get
        Set(ByVal Value As Integer)
            intLeftTextItem = Value
        End Set
    End Property

    Public Property TopTextItem() As Integer
        Get
            Return intTopTextItem
        End Get
        Set(ByVal Value As Integer)
            intTopTextItem = Value
        End Set
    End Property

    ''' <summary>
    ''' Row height. It sets each row's y offset and is the base for all the fractional text
    ''' positions in the painters.
    ''' </summary>
    Public Property HeightItem() As Integer
        Get
            Return ItemHeight
        End Get
        Set(ByVal Value As Integer)
            ItemHeight = Value
        End Set
    End Property
    Public Property ColFrame() As Color
        Get
            Return colBordo
        End Get
        Set(ByVal Value As Color)
            colBordo = Value
        End Set
    End Property
    Public Property Grid() As Boolean
        Get
            Return blnGrid
        End Get
        Set(ByVal Value As Boolean)
            ' When True, each painter draws a gray line at the top of every visible row except the
            ' first one (the row with y = 0).
            blnGrid = Value
        End Set
    End Property
    Public Sub ItemVisible(ByVal index As Integer)
        ' Forces a repaint only when EnsureVisible returns False.
        If EnsureVisible(index) = False Then
            Refresh()
        End If
    End Sub
    Public Sub ItemRemove(ByVal index As Integer)
        Items.RemoveAt(index)
        ' Recalculate follows every change to the item count in this class, so the painted range
        ' stays in step with Items.
        Recalculate()
    End Sub
    Public Sub ItemsClear()
        Dim visi As Boolean = Visible
        ' The control is hidden while it is emptied and refreshed. It is then restored to whatever
        ' visibility it had before, not forced visible.
        Visible = False
        Svuota()
        Refresh()
        Visible = visi
    End Sub
    Public Sub ItemAdd(ByVal o As Object, Optional ByVal index As Integer = -1)
        ' Any negative index, including the default -1, appends. Zero or more inserts before that
        ' position.
        If index > -1 Then
            Items.Insert(index, o)
        Else
            Items.Add(o)
        End If
        Recalculate()
    End Sub
    Public Sub ItemsAdd(ByVal c As Object)
        ' c goes straight to Items.AddRange, so it must be something AddRange accepts. One
        ' Recalculate covers the whole batch.
        Items.AddRange(c)
        Recalculate()
    End Sub

    Private Function CalcTextColor(ByVal backgroundColor As Color) As Color

        If backgroundColor.Equals(Color.Empty) Then
            Return Color.Black
        Else
            Dim bgLiteral As Long = CLng(backgroundColor.R) + CLng(backgroundColor.G) + CLng(backgroundColor.B)

            If bgLiteral > 256 Then
                Return Color.Black
            Else
                Return Color.White
            End If
        End If

    End Function
    ''' <summary>
    ''' Splits str into a first part that fits width w and a remainder. Each word is measured with
    ''' font f and charged its width plus one blank. Words go to str1 while the running total stays
    ''' below w, and to str2 after that. Both outputs get a trailing space per word, and both are
    ''' reset to empty first.
    ''' </summary>
    Private Sub Spezza(ByVal str As String, ByVal w As Integer, ByRef str1 As String, ByRef str2 As String, ByVal f As Font, ByVal g As Graphics)
        Dim strAr As String(), intBlank As Double, intSoFar As Double, sz As SizeF, i As Integer
        ' Split with no arguments breaks on whitespace. Consecutive blanks therefore give empty
        ' words, each still charged one blank width.
        str1 = "" : str2 = "" : strAr = str.Split()
        intBlank = g.MeasureString(" ", f).Width
        intSoFar = 0 : i = 0
        For i = 0 To strAr.Length - 1
            sz = g.MeasureString(strAr(i), f)
            intSoFar = intSoFar + sz.Width + intBlank
            ' The running total only grows, so once one word overflows, every later word goes to
            ' str2, even a short one. Example: w = 100, blank = 4, words 40 and 50 wide: 44 fits,
            ' 98 fits, and the next word of any width goes to str2.
            If intSoFar < w Then str1 &= strAr(i) & " " Else str2 &= strAr(i) & " "
        Next
    End Sub
    ''' <summary>
    ''' Per-text row mode in Doppio. R11 means the text fits on one line in the main Font. R12 means
    ''' it fits only in fntMini. R22 means it is wrapped onto two fntMini lines with Spezza.
    ''' </summary>
    Private Enum IDMODORIGA
        R11 = 0
        R12 = 1
        R22 = 2
    End Enum
    ''' <summary>
    ''' Combined Doppio drawing case. RV11 puts des and dat side by side on one line. R*_V* pairs
    ''' the des mode with the dat mode. RALLDAT is a continuation row that shows only dat, wrapped
    ''' over up to four lines.
    ''' </summary>
    Private Enum IDMODOTEXT
        RV11 = 0
        R11_V11 = 1
        R11_V12 = 2
        R11_V22 = 3
        R12_V11 = 4
        R12_V12 = 5
        R12_V22 = 6
        R22_V11 = 7
        R22_V12 = 8
        R22_V22 = 9
        RALLDAT = 10
    End Enum
    ''' <summary>
    ''' Paints one Doppio row: des (the caption) and dat (the value) stacked or side by side,
    ''' depending on measured widths. It may split an over-long dat into two list items before
    ''' drawing.
    ''' </summary>
    Private Sub PaintSingleItemDoppio(ByVal index As Integer)
        Dim intHalfDepth As Integer, intExtent1 As Integer, intW As Integer, itemo As UDT_LSTCOLITEM, intY As Integer, colFore As Color, colFore2 As Color, itmtype As LSTITEM, itmty As IDMODORIGA, itmty2 As IDMODORIGA, itmtx As IDMODOTEXT, strs As String, str1 As String, str2 As String, strB As String, stringformat As New StringFormat, strA1 As String, strB1 As String
        Dim strC As String = Nothing, strCA As String = Nothing, strCA1 As String = Nothing, strCB1 As String = Nothing
        str1 = Nothing : str2 = Nothing : strA1 = Nothing : strB1 = Nothing
        ' Row top relative to the client area: the index minus vs.Value, times ItemHeight.
        ' Example: index 7, vs.Value 5, height 40 gives y = 80.
        intY = (index - vs.Value) * ItemHeight
        itemo = CType(Items.Item(index), UDT_LSTCOLITEM)
        strs = itemo.des : strB = itemo.dat : itmtype = itemo.itemtype
        Dim Dim1, Dim2, Dim3, itmtxvs1 As SizeF
        Dim1 = gOffScreen.MeasureString(strs, Font)
        Dim2 = gOffScreen.MeasureString(strB, Font)
        Dim3 = gOffScreen.MeasureString(strs, fntMini)
        itmtxvs1 = gOffScreen.MeasureString(strB, fntMini)

        ' Usable text width. It is the client width minus vs.Width when vs is visible, otherwise
        ' minus 2.
        intW = CInt(ClientSize.Width - IIf(vs.Visible = True, vs.Width, 2))
        ' Despite its name, this holds the full row height. The draw cases below divide it into
        ' thirds, quarters or fifths.
        intHalfDepth = ItemHeight
        ' A dat wider than two full lines in fntMini is split into two list items. Example: intW
        ' 223 and dat measuring 500 (> 446). Rows that are already continuations (itagd = 1) are
        ' never split again.
        If itmtxvs1.Width > 2 * intW And itemo.itagd = 0 Then
            Spezza(strB, intW, str1, str2, fntMini, gOffScreen)
            Spezza(str2, intW, strA1, strB1, fntMini, gOffScreen)
            ' The continuation row (empty des, remainder in dat, itagd 1) is inserted first. The
            ' head row is then inserted at the same index, which pushes the continuation to index
            ' + 1. The head's dat keeps the first two wrapped lines.
            Items.RemoveAt(index)
            itemo.des = "" : itemo.dat = strB1 : itemo.itagd = 1
            Items.Insert(index, itemo)
            itemo.des = strs : itemo.dat = str1 & " " & strA1 : itemo.itagd = 0
            Items.Insert(index, itemo)
            ' After Recalculate, the head row's texts are measured again, so the mode choice below
            ' works on the shortened dat.
            Recalculate()
            strs = itemo.des
            strB = itemo.dat
            Dim1 = gOffScreen.MeasureString(strs, Font)
            Dim2 = gOffScreen.MeasureString(strB, Font)
            Dim3 = gOffScreen.MeasureString(strs, fntMini)
            itmtxvs1 = gOffScreen.MeasureString(strB, fntMini)
        End If

        ' The value -1 means "not chosen yet". itmtx stays -1 only when des and dat do not fit
        ' together on one line, and the nested Select further down then fills it from the two row
        ' modes.
        itmty2 = CType(-1, IDMODORIGA)
        itmty = CType(-1, IDMODORIGA)
        itmtx = CType(-1, IDMODOTEXT)

        If itemo.itagd = 1 Then 'allargo la destra su tutti e 2 i rig su 2 colonne
            itmtx = IDMODOTEXT.RALLDAT
            strC = "" : strCA = "" : strCA1 = "" : strCB1 = ""
            str1 = strB
            ' Each Spezza call peels off one line that fits into str2 and leaves the rest in
            ' strA1. It stops when nothing remains, so at most four lines (strC, strCA, strCA1,
            ' strCB1) are kept and any further text is not drawn.
            Spezza(str1, intW, str2, strA1, fntMini, gOffScreen)
            strC = str2
            If strA1 <> "" Then
                str1 = strA1
                Spezza(str1, intW, str2, strA1, fntMini, gOffScreen)
                strCA = str2
                If strA1 <> "" Then
                    str1 = strA1
                    Spezza(str1, intW, str2, strA1, fntMini, gOffScreen)
                    strCA1 = str2
                    If strA1 <> "" Then
                        str1 = strA1
                        Spezza(str1, intW, str2, strA1, fntMini, gOffScreen)
                        strCB1 = str2
                    End If
                End If

            End If
        Else
            ' Both texts fit side by side in the main Font, measured together against intW.
            If Dim1.Width + Dim2.Width < intW Then
                itmtx = IDMODOTEXT.RV11
            Else


                ' des is tried in the main Font, then in fntMini, and is otherwise wrapped into
                ' strC/strCA. dat is handled the same way below, into strCA1/strCB1.
                If Dim1.Width < intW Then
                    itmty = IDMODORIGA.R11
                ElseIf Dim3.Width < intW Then
                    itmty = IDMODORIGA.R12
                Else 'faccio lo split auotomatico qui x visualizzarle su due due righe
                    itmty = IDMODORIGA.R22
                    Spezza(strs, intW, strC, strCA, fntMini, gOffScreen)
                End If
                If Dim2.Width < intW Then
                    itmty2 = IDMODORIGA.R11
                ElseIf itmtxvs1.Width < intW Then
                    itmty2 = IDMODORIGA.R12
                Else 'faccio lo split auotomatico qui x visualizzarle su due due righe
                    itmty2 = IDMODORIGA.R22
                    Spezza(strB, intW, strCA1, strCB1, fntMini, gOffScreen)
                End If
            End If

            If itmtx = (-1) Then
                Select Case itmty
                    Case IDMODORIGA.R11
                        Select Case itmty2
                            Case IDMODORIGA.R11
                                itmtx = IDMODOTEXT.R11_V11
                            Case IDMODORIGA.R12
                                itmtx = IDMODOTEXT.R11_V12
                            Case IDMODORIGA.R22
                                itmtx = IDMODOTEXT.R11_V22
                        End Select
                    Case IDMODORIGA.R12
                        Select Case itmty2
                            Case IDMODORIGA.R11
                                itmtx = IDMODOTEXT.R12_V11
                            Case IDMODORIGA.R12
                                itmtx = IDMODOTEXT.R12_V12
                            Case IDMODORIGA.R22
                                itmtx = IDMODOTEXT.R12_V22
                        End Select
                    Case IDMODORIGA.R22
                        Select Case itmty2
                            Case IDMODORIGA.R11
                                itmtx = IDMODOTEXT.R22_V11
                            Case IDMODORIGA.R12
                                itmtx = IDMODOTEXT.R22_V12
                            Case IDMODORIGA.R22
                                itmtx = IDMODOTEXT.R22_V22
                        End Select
                End Select
            End If
        End If

        ' The selected row is always filled with colBackSel. Other rows are filled with BackColor
        ' only on a single-item repaint (iitemModify set), because a full repaint has already
        ' cleared the whole client area.
        If index = SelectedIndex Then
            ' The fill starts at (1, y + 1) so the frame and grid lines stay visible. It is 2
            ' pixels narrower while vs is visible.
            gOffScreen.FillRectangle(NewBrush(colBackSel), 1, intY + 1, CInt(IIf(vs.Visible = True, intW - 2, intW)), intHalfDepth - 1)
            colFore = ForeColor
            colFore2 = colMini
        Else
            If itemo.iitemModify = True Then
                gOffScreen.FillRectangle(NewBrush(BackColor), 1, intY + 1, CInt(IIf(vs.Visible = True, intW - 2, intW)), intHalfDepth - 1)
            End If
            colFore = ForeColor
            colFore2 = colMini
        End If

        If itmtype <> LSTITEM.STANDARD Then
            Select Case itmtype
                Case LSTITEM.NOACTIVE
                    ' Inactive items draw both texts in gray. Other item types keep ForeColor and
                    ' the fntMini colour.
                    colFore = Color.Gray : colFore2 = Color.Gray
            End Select
        End If
        ' Magnify recolours only des. The dat colour and all fonts stay the same.
        If itemo.magnify = True Then colFore = MagnifyColor
        Select Case itmtx

            Case IDMODOTEXT.RALLDAT
                ' Line k is drawn at y + k·H/5 − (H/5 + 1). Example: H = 40 gives an offset of 9
                ' and tops at y−1, y+7, y+15 and y+23. Each later line is drawn only if the line
                ' before it is non-empty.
                intExtent1 = CInt(intHalfDepth / 5 + 1)
                stringformat.Alignment = StringAlignment.Near
                gOffScreen.DrawString(strC, fntMini, NewBrush(colFore2), 2, intY + 1 * intHalfDepth / 5 - intExtent1, stringformat)
                If strCA <> "" Then
                    stringformat.Alignment = StringAlignment.Near
                    gOffScreen.DrawString(strCA, fntMini, NewBrush(colFore2), 2, intY + 2 * intHalfDepth / 5 - intExtent1, stringformat)
                    If strCA1 <> "" Then
                        stringformat.Alignment = StringAlignment.Near
                        gOffScreen.DrawString(strCA1, fntMini, NewBrush(colFore2), 2, intY + 3 * intHalfDepth / 5 - intExtent1, stringformat)
                        If strCB1 <> "" Then
                            stringformat.Alignment = StringAlignment.Near
                            gOffScreen.DrawString(strCB1, fntMini, NewBrush(colFore2), 2, intY + 4 * intHalfDepth / 5 - intExtent1, stringformat)
                        End If
                    End If
                End If
            Case IDMODOTEXT.RV11
                stringformat.Alignment = StringAlignment.Near
                ' Both texts are centred on the row's midline using des's height. Example: H 40
                ' and text height 16 give y + 12.
                gOffScreen.DrawString(strs, Font, NewBrush(colFore), 2, intY + intHalfDepth / 2 - Dim1.Height / 2, stringformat)
                stringformat.Alignment = StringAlignment.Far
                ' With Far alignment at x = intW − 2, dat ends 2 pixels before the usable edge.
                gOffScreen.DrawString(strB, Font, NewBrush(colFore2), intW - 2, intY + intHalfDepth / 2 - Dim1.Height / 2, stringformat)
            Case IDMODOTEXT.R11_V11
                'riga superiore
                stringformat.Alignment = StringAlignment.Near
                ' The two texts are centred on the lines at one third and two thirds of the row
                ' height.
                gOffScreen.DrawString(strs, Font, NewBrush(colFore), 2, intY + intHalfDepth / 3 - Dim1.Height / 2, stringformat)
                'riga inferiore
                stringformat.Alignment = StringAlignment.Near
                gOffScreen.DrawString(strB, Font, NewBrush(colFore2), 2, intY + 2 * intHalfDepth / 3 - Dim2.Height / 2, stringformat)
            Case IDMODOTEXT.R11_V12
                'riga superiore
                stringformat.Alignment = StringAlignment.Near
                gOffScreen.DrawString(strs, Font, NewBrush(colFore), 2, intY + intHalfDepth / 3 - Dim1.Height / 2, stringformat)
                'riga inferiore
                stringformat.Alignment = StringAlignment.Near
                gOffScreen.DrawString(strB, fntMini, NewBrush(colFore2), 2, intY + 2 * intHalfDepth / 3 - Dim2.Height / 2, stringformat)
            Case IDMODOTEXT.R11_V22
                'riga unica
                stringformat.Alignment = StringAlignment.Near
                gOffScreen.DrawString(strs, Font, NewBrush(colFore), 2, intY + intHalfDepth / 4 - Dim1.Height / 2, stringformat)
                ' des is centred on the quarter line. The two wrapped dat lines sit at 2/4 and 3/4
                ' of the row, less this offset. Example: H 40 and fntMini height 14 give 5 − 7 + 4
                ' = 2, so the lines start at y+18 and y+28.
                intExtent1 = CInt(intHalfDepth / 8 - Dim3.Height / 2 + intHalfDepth / 10)
                'riga 1 della descrizione su 2 righe
                stringformat.Alignment = StringAlignment.Near
                gOffScreen.DrawString(strCA1, fntMini, NewBrush(colFore2), 2, intY + 2 * intHalfDepth / 4 - intExtent1, stringformat)
                'riga 2 della descrizione su 2 righe
                stringformat.Alignment = StringAlignment.Near
                gOffScreen.DrawString(strCB1, fntMini, NewBrush(colFore2), 2, intY + 3 * intHalfDepth / 4 - intExtent1, stringformat)
            Case IDMODOTEXT.R12_V11
                'riga superiore
                stringformat.Alignment = StringAlignment.Near
                ' des is drawn in fntMini but keeps colFore, so selection, inactive grey and
                ' magnify colouring still apply to it.
                gOffScreen.DrawString(strs, fntMini, NewBrush(colFore), 2, intY + intHalfDepth / 3 - Dim1.Height / 2, stringformat)
                'riga inferiore
                stringformat.Alignment = StringAlignment.Near
                gOffScreen.DrawString(strB, fntMini, NewBrush(colFore2), 2, intY + 2 * intHalfDepth / 3 - Dim2.Height / 2, stringformat)
            Case IDMODOTEXT.R12_V12
                'riga superiore
                stringformat.Alignment = StringAlignment.Near
                gOffScreen.DrawString(strs, fntMini, NewBrush(colFore), 2, intY + intHalfDepth / 3 - Dim1.Height / 2, stringformat)
                'riga inferiore
                stringformat.Alignment = StringAlignment.Near
                gOffScreen.DrawString(strB, fntMini, NewBrush(colFore2), 2, intY + 2 * intHalfDepth / 3 - Dim2.Height / 2, stringformat)
            Case IDMODOTEXT.R12_V22
                'riga unica
                stringformat.Alignment = StringAlignment.Near
                gOffScreen.DrawString(strs, fntMini, NewBrush(colFore), 2, intY + intHalfDepth / 4 - Dim1.Height / 2, stringformat)
                intExtent1 = CInt(intHalfDepth / 8 - Dim3.Height / 2 + intHalfDepth / 10)
                'riga 1 della descrizione su 2 righe
                stringformat.Alignment = StringAlignment.Near
                gOffScreen.DrawString(strCA1, fntMini, NewBrush(colFore2), 2, intY + 2 * intHalfDepth / 4 - intExtent1, stringformat)
                'riga 2 della descrizione su 2 righe
                stringformat.Alignment = StringAlignment.Near
                gOffScreen.DrawString(strCB1, fntMini, NewBrush(colFore2), 2, intY + 3 * intHalfDepth / 4 - intExtent1, stringformat)
            Case IDMODOTEXT.R22_V11
                'riga 1 della descrizione su 2 righe
                stringformat.Alignment = StringAlignment.Near
                ' The two wrapped des lines and the single dat line are placed at the 1/4, 2/4 and
                ' 3/4 marks of the row.
                gOffScreen.DrawString(strC, fntMini, NewBrush(colFore), 2, intY + 1 * intHalfDepth / 4 - Dim1.Height / 2, stringformat)
                'riga 2 della descrizione su 2 righe
                stringformat.Alignment = StringAlignment.Near
                gOffScreen.DrawString(strCA, fntMini, NewBrush(colFore), 2, intY + 2 * intHalfDepth / 4 - Dim1.Height / 2, stringformat)
                'riga unica
                stringformat.Alignment = StringAlignment.Near
                gOffScreen.DrawString(strB, fntMini, NewBrush(colFore2), 2, intY + 3 * intHalfDepth / 4 - Dim2.Height / 2, stringformat)
            Case IDMODOTEXT.R22_V12
                'riga 1 della descrizione su 2 righe
                stringformat.Alignment = StringAlignment.Near
                gOffScreen.DrawString(strC, fntMini, NewBrush(colFore), 2, intY + 1 * intHalfDepth / 4 - Dim1.Height / 2, stringformat)
                'riga 2 della descrizione su 2 righe
                stringformat.Alignment = StringAlignment.Near
                gOffScreen.DrawString(strCA, fntMini, NewBrush(colFore), 2, intY + 2 * intHalfDepth / 4 - Dim1.Height / 2, stringformat)
                'riga unica
                stringformat.Alignment = StringAlignment.Near
                gOffScreen.DrawString(strB, fntMini, NewBrush(colFore2), 2, intY + 3 * intHalfDepth / 4 - Dim2.Height / 2, stringformat)
            Case IDMODOTEXT.R22_V22
                'riga 1 della descrizione su 2 righe
                stringformat.Alignment = StringAlignment.Near
                ' All four lines share the row in fifths. The two des lines are centred on the 1/5
                ' and 2/5 marks.
                gOffScreen.DrawString(strC, fntMini, NewBrush(colFore), 2, intY + intHalfDepth / 5 - Dim1.Height / 2, stringformat)
                'riga 2 della descrizione su 2 righe
                stringformat.Alignment = StringAlignment.Near
                gOffScreen.DrawString(strCA, fntMini, NewBrush(colFore), 2, intY + 2 * intHalfDepth / 5 - Dim1.Height / 2, stringformat)
                ' Offset for the two dat lines at the 3/5 and 4/5 marks. Example: H 40 and fntMini
                ' height 14 give 4 − 7 + 4 = 1.
                intExtent1 = CInt(intHalfDepth / 10 - Dim3.Height / 2 + intHalfDepth / 10)
                'riga 1 della descrizione su 2 righe
                stringformat.Alignment = StringAlignment.Near
                gOffScreen.DrawString(strCA1, fntMini, NewBrush(colFore2), 2, intY + 3 * intHalfDepth / 5 - intExtent1, stringformat)
                'riga 2 della descrizione su 2 righe
                stringformat.Alignment = StringAlignment.Near
                gOffScreen.DrawString(strCB1, fntMini, NewBrush(colFore2), 2, intY + 4 * intHalfDepth / 5 - intExtent1, stringformat)
        End Select


        If blnGrid = True Then
            If intY > 0 Then gOffScreen.DrawLine(NewPen(Color.Gray), 1, intY, intW, intY)
        End If

        ' All three change flags are cleared and the item is written back. The next single-item
        ' pass then skips this row until a Modify call flags it again.
        If itemo.iitemModify = True Or itemo.itypeModify = True Or itemo.imagnifyModify = True Then
            If itemo.iitemModify = True Then itemo.iitemModify = False
            If itemo.itypeModify = True Then itemo.itypeModify = False
            If itemo.imagnifyModify = True Then itemo.imagnifyModify = False
            Items.Item(index) = itemo
        End If

    End Sub
    ''' <summary>
    ''' Paints one Standard row: only des, in a rectangle that is always refilled, with the
    ''' selection colour if the row is selected.
    ''' </summary>
    Private Sub PaintSingleItemStandard(ByVal index As Integer)

        Dim itemo As UDT_LSTCOLITEM, intY As Integer, rec As Rectangle, strFormat As New StringFormat, fnt As Font = Font, c As SizeF, intW As Integer, intH As Integer, bg, fore As Color
        intY = (index - vs.Value) * ItemHeight
        itemo = CType(Items.Item(index), UDT_LSTCOLITEM)
        intW = CInt(ClientSize.Width - IIf(vs.Visible = True, vs.Width, 2))
        intH = ItemHeight
        bg = BackColor
        If index = SelectedIndex Then
            bg = Me.colBackSel
        End If
        fore = ForeColor
        ' Magnify swaps both the colour and the font for this row.
        If itemo.magnify = True Then fore = colMagnify : fnt = fntMagnify

        ' The rectangle is inset by 1 pixel at the top and left. It is 2 pixels narrower while vs
        ' is visible.
        rec = New Rectangle(1, intY + 1, CInt(IIf(vs.Visible = True, intW - 2, intW)), intH - 1)
        gOffScreen.FillRectangle(NewBrush(bg), rec)
        strFormat.Alignment = m_saTextAlignHor
        c = gOffScreen.MeasureString(itemo.des, fnt)
        ' Vertical alignment is applied only when des fits the width. Otherwise the default Near
        ' alignment is kept, so wrapped text starts at the row's top.
        If c.Width < rec.Width Then strFormat.LineAlignment = m_saTextAlignVer
        ' Any item type other than STANDARD is drawn in gray, whatever its magnify state.
        gOffScreen.DrawString(itemo.des, fnt, IIf(itemo.itemtype = LSTITEM.STANDARD, NewBrush(fore), NewBrush(Color.Gray)), rec, strFormat)

        If Me.blnGrid = True Then
            If intY > 0 Then gOffScreen.DrawLine(NewPen(Color.Gray), 1, intY, intW, intY)
        End If

        If itemo.iitemModify = True Or itemo.itypeModify = True Or itemo.imagnifyModify = True Then
            If itemo.iitemModify = True Then itemo.iitemModify = False
            If itemo.itypeModify = True Then itemo.itypeModify = False
            If itemo.imagnifyModify = True Then itemo.imagnifyModify = False
            Items.Item(index) = itemo
        End If

    End Sub
    ''' <summary>
    ''' Paints one Triplo row: des in the left column, dat (or a check box) in the middle column,
    ''' and app in an optional third column. A triangle marks the selected row.
    ''' </summary>
    Private Sub PaintSingleItemTriplo(ByVal index As Integer)

        Dim itemo As UDT_LSTCOLITEM, intY As Integer, intX As Integer, strFormat As New StringFormat, intDim1 As Integer, intDim2 As Integer, w1, w2, w3 As Integer, fontmain As Font, fore As Color, blnRadio As Boolean, blnSuppl As Boolean
        Dim recsx, rec1 As Rectangle, v As Integer, rdati As Rectangle, ForeColor2, ForeColor3 As Color
        Dim pn As Pen, rectang As Rectangle, p As Point() = Nothing, c0, c1, c4, c5 As Integer
        blnRadio = False : blnSuppl = False
        intY = (index - vs.Value) * ItemHeight
        itemo = CType(Items.Item(index), UDT_LSTCOLITEM)
        ' Right edge available to the columns. It is the client width minus (vs.Width + 2) when vs
        ' is visible, otherwise minus 2.
        intX = CInt(ClientSize.Width - IIf(vs.Visible = True, vs.Width + 2, 2))
        ' Example: width 240, vs visible at 15, intX 223, widths 80 and 100 give a third column of
        ' 43. intDim2 is the triangle height, 4 pixels less than the row.
        intDim1 = ItemHeight : intDim2 = intDim1 - 4 : intWidth3 = intX - intWidth1 - intWidth2
        ' When no third column remains, the middle column is narrowed by the same margin as intX.
        w1 = intWidth1 : w2 = CInt(IIf(intWidth3 > 0, intWidth2, intWidth2 - IIf(vs.Visible = True, vs.Width + 2, 2))) : w3 = intWidth3

        ' The SUPPLEMENTARE types add a second text line, the RADIO types draw a box instead of
        ' dat, and the NOACTIVE types grey every colour.
        Select Case CType(itemo.itemtype, LSTITEM)
            Case LSTITEM.STANDARD
                fore = ForeColor : ForeColor2 = colFore2 : ForeColor3 = colFore3
            Case LSTITEM.STANDARD_SUPPLEMENTARE
                blnSuppl = True : fore = ForeColor : ForeColor2 = colFore2 : ForeColor3 = colFore3
            Case LSTITEM.NOACTIVE
                fore = Color.Gray : ForeColor2 = Color.Gray : ForeColor3 = Color.Gray
            Case LSTITEM.NOACTIVE_SUPPLEMENTARE
                blnSuppl = True : fore = Color.Gray : ForeColor2 = Color.Gray : ForeColor3 = Color.Gray
            Case LSTITEM.STANDARD_RADIO
                blnRadio = True : fore = ForeColor : ForeColor2 = colFore2 : ForeColor3 = colFore3
            Case LSTITEM.NOACTIVE_RADIO
                blnRadio = True : fore = Color.Gray : ForeColor2 = Color.Gray : ForeColor3 = Color.Gray
        End Select

        ' The left and third columns are redrawn on a full repaint, or when the type or magnify
        ' state changed. A single-item repaint caused only by a dat change redraws just the middle
        ' column.
        If itemo.iitemModify = False Or itemo.itypeModify = True Or itemo.imagnifyModify = True Then
            fontmain = Me.Font
            ' These two flags are cleared and written back here. iitemModify is kept until the
            ' end, because the test above still depends on it.
            If itemo.itypeModify = True Or itemo.imagnifyModify = True Then
                itemo.itypeModify = False
                itemo.imagnifyModify = False
                Items.Item(index) = itemo
            End If
            If itemo.magnify = True Then fore = colMagnify : fontmain = fntMagnify

            recsx = New Rectangle(1, intY + 1, w1, intDim1 - 1)

            gOffScreen.FillRectangle(NewBrush(BackColor), recsx)
            ' The third column starts one pixel after the middle column and is filled with its own
            ' back colour.
            If w3 > 0 Then
                rec1 = New Rectangle((1) + w1 + 1 + w2 + 1, intY + 1, w3, intDim1 - 1)
                gOffScreen.FillRectangle(NewBrush(Me.colBack3), rec1)
            End If
            ' Text is shifted right to leave room for the selection triangle. Example: height 40
            ' gives intDim2 36 and a shift of 3 + 18 + 3 = 24 pixels.
            recsx.X = CInt(recsx.X + 3 + intDim2 / 2 + 3)
            recsx.Width = CInt(recsx.Width - (3 + intDim2 / 2 + 3))
            ' Supplementary items put des1 in fntMini at the top-right of the left column, before
            ' des is drawn with the configured alignment.
            If blnSuppl = True Then strFormat.Alignment = StringAlignment.Far : strFormat.LineAlignment = StringAlignment.Near : gOffScreen.DrawString(itemo.des1, fntMini, NewBrush(fore), recsx, strFormat)
            strFormat.Alignment = m_saTextAlignHor : strFormat.LineAlignment = m_saTextAlignVer : gOffScreen.DrawString(itemo.des, fontmain, NewBrush(fore), recsx, strFormat)


            ' app is centred horizontally. The vertical alignment left over from drawing des is
            ' kept.
            If w3 > 0 Then strFormat.Alignment = StringAlignment.Center : gOffScreen.DrawString(itemo.app, fnt3, NewBrush(ForeColor3), rec1, strFormat)

        End If

        ' The middle column is refilled and redrawn on every call, including single-item repaints.
        rdati = New Rectangle((1) + w1 + 1, intY + 1, w2 - 1, intDim1 - 1)
        gOffScreen.FillRectangle(NewBrush(Me.colBack2), rdati)
        If blnRadio = False Then
            If blnSuppl = True Then
                strFormat.LineAlignment = StringAlignment.Near : strFormat.Alignment = StringAlignment.Far
                ' Supplementary items show dat and dat1 on two lines, joined by a line feed and
                ' right-aligned from the top.
                gOffScreen.DrawString(itemo.dat & ControlChars.Lf & itemo.dat1, Me.fnt2, NewBrush(ForeColor2), rdati, strFormat)
            Else
                strFormat.LineAlignment = m_saTextAlignVer : strFormat.Alignment = StringAlignment.Far
                gOffScreen.DrawString(itemo.dat, Me.fnt2, NewBrush(ForeColor2), rdati, strFormat)
            End If
        Else
            pn = NewPen(ForeColor2)
            pn.Width = 2
            ' The box side is 7/12 of the row height, centred in the middle column. Example:
            ' height 40 gives CInt(23.33) = 23.
            c0 = CInt((intDim1 * 7) / 12)
            c1 = CInt((intDim1 - c0) / 2)
            rectang = New Rectangle(CInt(rdati.X + ((w2 - c0) / 2)), CInt(intY + ((intDim1 - c0) / 2)), c0, c0)
            gOffScreen.DrawRectangle(pn, rectang)
            ' Any dat other than "0" draws an X. Both diagonals are inset by the pen width plus 2
            ' on each side.
            If itemo.dat <> "0" Then
                c4 = CInt(rectang.X + pn.Width + 2) : c5 = CInt(rectang.Y + pn.Width + 2)
                gOffScreen.DrawLine(pn, c4, c5, CInt(c4 + (c0 - 4 - (2 * pn.Width))), CInt(c5 + (c0 - 4 - (2 * pn.Width))))
                gOffScreen.DrawLine(pn, CInt(c4 + (c0 - 4 - (2 * pn.Width))), c5, c4, CInt(c5 + (c0 - 4 - (2 * pn.Width))))
            End If

        End If

        If index = Me.SelectedIndex Then
            ' A right-pointing triangle at the left edge. Example: height 40 gives points (3,
            ' y+2), (21, y+20) and (3, y+38). It uses the control's ForeColor, not the item's
            ' colour.
            ReDim p(2) : v = 0 : p(v).X = 3 : p(v).Y = (intY + 2)
            v = v + 1 : p(v).X = CInt(3 + (intDim2 / 2)) : p(v).Y = CInt(intY + 2 + (intDim2 / 2))
            v = v + 1 : p(v).X = 3 : p(v).Y = intY + 2 + intDim2
            gOffScreen.DrawPolygon(NewPen(ForeColor), p)
            gOffScreen.FillPolygon(NewBrush(ForeColor), p)
        End If

        If Me.blnGrid = True Then
            If intY > 0 Then gOffScreen.DrawLine(NewPen(Color.Gray), 1, intY, intX, intY)
        End If
        If itemo.iitemModify = True Then itemo.iitemModify = False : Items.Item(index) = itemo


    End Sub
    Public Sub ItemStandardModify(ByVal index As Integer, ByVal strval As String, ByVal itemtype As LSTITEM)
        Dim itemo As UDT_LSTCOLITEM

        itemo = CType(Items.Item(index), UDT_LSTCOLITEM)
        itemo.des = strval
        ' Passing MAGNIFY does not store a type. It toggles the item's magnify flag and marks that
        ' change. Any other value replaces the type, and the type is flagged only when it actually
        ' changes.
        If itemtype <> LSTITEM.MAGNIFY Then
            If itemo.itemtype <> itemtype Then itemo.itemtype = itemtype : itemo.itypeModify = True
        Else
            itemo.imagnifyModify = True
            itemo.magnify = Not itemo.magnify
        End If
        Items.Item(index) = itemo
        ' Only rows in view, from vs.Value up to but not including vs.Value + DrawCount, are
        ' repainted now. Example: with vs.Value 10 and DrawCount 6, rows 10–15 repaint. Other rows
        ' are only stored and show the change on the next full repaint.
        If index >= vs.Value And index < (vs.Value + DrawCount) Then
            itemo.iitemModify = True : Items.Item(index) = itemo
            ' blnSingleItem is True only for the length of this Refresh, so the paint loops draw
            ' just the flagged rows without clearing the area.
            blnSingleItem = True : Refresh() : blnSingleItem = False
        End If


    End Sub
    ''' <summary>
    ''' The Doppio counterpart of ItemStandardModify. It replaces dat instead of des, with the same
    ''' type/magnify handling and the same in-view repaint.
    ''' </summary>
    Public Sub ItemDoppioModify(ByVal index As Integer, ByVal strval As String, ByVal itemtype As LSTITEM)
        Dim itemo As UDT_LSTCOLITEM
        itemo = CType(Items.Item(index), UDT_LSTCOLITEM)
        itemo.dat = strval
        If itemtype <> LSTITEM.MAGNIFY Then
            If itemo.itemtype <> itemtype Then itemo.itemtype = itemtype : itemo.itypeModify = True
        Else
            itemo.imagnifyModify = True
            itemo.magnify = Not itemo.magnify
        End If
        Items.Item(index) = itemo
        If index >= vs.Value And index < (vs.Value + DrawCount) Then
            itemo.iitemModify = True : Items.Item(index) = itemo
            blnSingleItem = True : Refresh() : blnSingleItem = False
        End If

    End Sub
    Public Sub ItemTriploModify(ByVal index As Integer, ByVal strval As String, ByVal itemtype As LSTITEM, Optional ByVal strval1 As String = "", Optional ByVal strapp1 As String = "")
        Dim itemo As UDT_LSTCOLITEM
        itemo = CType(Items.Item(index), UDT_LSTCOLITEM)
        itemo.dat = strval
        ' An empty strval1 leaves des, des1 and dat1 unchanged. On supplementary items it goes to
        ' des1 when CHANGEDES1 is passed, otherwise to dat1. On other items it replaces des.
        If strval1 <> "" Then
            If itemo.itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE Or itemo.itemtype = LSTITEM.STANDARD_SUPPLEMENTARE Then
                If itemtype = LSTITEM.CHANGEDES1 Then
                    ' itemtype is replaced with the item's own type, so CHANGEDES1 is never
                    ' stored. itypeModify forces the left column, where des1 is drawn, to repaint.
                    itemtype = itemo.itemtype : itemo.itypeModify = True : itemo.des1 = strval1
                Else
                    itemo.dat1 = strval1
                End If
            Else
                itemo.des = strval1
            End If
        End If
        ' A new app text is flagged as a type change so that the third column is redrawn on a
        ' single-item repaint.
        If strapp1 <> "" Then itemo.app = strapp1 : itemo.itypeModify = True
        If itemtype <> LSTITEM.MAGNIFY Then
            If itemo.itemtype <> itemtype Then itemo.itemtype = itemtype : itemo.itypeModify = True
        Else
            itemo.imagnifyModify = True
            itemo.magnify = Not itemo.magnify
        End If
        Items.Item(index) = itemo
        If index >= vs.Value And index < (vs.Value + DrawCount) Then
            itemo.iitemModify = True : Items.Item(index) = itemo
            blnSingleItem = True : Refresh() : blnSingleItem = False
        End If


    End Sub
    Private Sub PaintItemsStandard()
        Dim intN As Integer, itemo As UDT_LSTCOLITEM
        ' Single-item mode redraws only rows whose iitemModify is set, over what is already in the
        ' off-screen image.
        If blnSingleItem = True Then
            For intN = vs.Value To (vs.Value + DrawCount) - 1
                itemo = CType(Items.Item(intN), UDT_LSTCOLITEM)
                If itemo.iitemModify = True Then PaintSingleItemStandard(intN)
            Next
        Else
            ' A full repaint clears the client area, paints each visible row, and then draws the
            ' colBordo frame, stopping short of vs when vs is visible.
            gOffScreen.FillRectangle(NewBrush(BackColor), ClientRectangle)
            For intN = vs.Value To (vs.Value + DrawCount) - 1
                PaintSingleItemStandard(intN)
            Next
            gOffScreen.DrawRectangle(NewPen(colBordo), 0, 0, CInt(ClientSize.Width - IIf(vs.Visible = True, vs.Width + 1, 1)), ClientSize.Height - 1)
        End If

    End Sub
    Private Sub PaintItemsDoppio()
        Dim intN As Integer, itemo As UDT_LSTCOLITEM
        If blnSingleItem = True Then
            For intN = vs.Value To (vs.Value + DrawCount) - 1
                itemo = CType(Items.Item(intN), UDT_LSTCOLITEM)
                If itemo.iitemModify = True Then PaintSingleItemDoppio(intN)
            Next
        Else
            gOffScreen.FillRectangle(NewBrush(BackColor), ClientRectangle)
            For intN = vs.Value To (vs.Value + DrawCount) - 1
                PaintSingleItemDoppio(intN)
            Next
            gOffScreen.DrawRectangle(NewPen(colBordo), 0, 0, CInt(ClientSize.Width - IIf(vs.Visible = True, vs.Width + 1, 1)), ClientSize.Height - 1)
        End If

    End Sub
    Private Sub PaintItemsTriplo()
        Dim intN As Integer, itemo As UDT_LSTCOLITEM
        If blnSingleItem = True Then
            For intN = vs.Value To (vs.Value + DrawCount) - 1
                itemo = CType(Items.Item(intN), UDT_LSTCOLITEM)
                If itemo.iitemModify = True Then PaintSingleItemTriplo(intN)
            Next
        Else
            gOffScreen.FillRectangle(NewBrush(BackColor), ClientRectangle)
            For intN = vs.Value To (vs.Value + DrawCount) - 1
                PaintSingleItemTriplo(intN)
            Next
            gOffScreen.DrawRectangle(NewPen(colBordo), 0, 0, CInt(ClientSize.Width - IIf(vs.Visible = True, vs.Width + 1, 1)), ClientSize.Height - 1)
        End If

    End Sub

    ''' <summary>
    ''' The brush is registered in colGdi and disposed at the end of the current OnPaint, so it must
    ''' not be kept beyond the paint pass.
    ''' </summary>
    Private Function NewBrush(ByVal c As Color) As SolidBrush
        Dim b As New SolidBrush(c)
        colGdi.Add(b)
        Return b
    End Function

    ''' <summary>
    ''' Same lifetime as NewBrush: the pen is disposed when OnPaint finishes.
    ''' </summary>
    Private Function NewPen(ByVal c As Color) As Pen
        Dim p As New Pen(c)
        colGdi.Add(p)
        Return p
    End Function

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

        ' Graphics is opened over OffScreen, so rows left alone in single-item mode keep their
        ' earlier pixels.
        gOffScreen = System.Drawing.Graphics.FromImage(OffScreen)

        ' Standard takes precedence over Doppio, and Triplo is drawn only when neither of them is
        ' set.
        If blnStandard = True Then
            PaintItemsStandard()
        ElseIf blnDoppio = True Then
            PaintItemsDoppio()
        Else
            PaintItemsTriplo()
        End If

        ' The finished image is copied to the screen in one call. Only after that are the Graphics
        ' and every collected brush and pen disposed, and the list emptied for the next pass.
        e.Graphics.DrawImage(OffScreen, 0, 0)
        gOffScreen.Dispose()
        For Each d As IDisposable In colGdi
            d.Dispose()
        Next
        colGdi.Clear()
    End Sub
    ''' <summary>
    ''' Left empty so that no background erase runs. The whole visible area comes from the
    ''' off-screen image drawn in OnPaint.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
    End Sub


End Class
