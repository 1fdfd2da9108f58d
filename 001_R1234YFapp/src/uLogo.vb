''' <summary>
''' Drives the logo-selection page as a state machine called repeatedly through uLogo_Automa, with
''' the same start, layout, user-input and done flow as the language page. Layout lists every .gif
''' file in the application folder in a ListBox and preselects the one stored in the ini logo entry.
''' On OK the chosen file name is saved to the ini and loaded as a bitmap, which, if the load
''' succeeds, is shown centred in the main form's picLogo. The done state removes and disposes the
''' list and its font, then starts the next page.
''' </summary>
Module uLogo

    ''' <summary>
    ''' Current state, kept across calls; it is -1 after done, so only a start call revives the
    ''' page.
    ''' </summary>
    Dim intSts As STS

    Private Enum STS
        init = 0
        LAYOUT
        USERINPUT
        done
    End Enum
    Private Enum CTL
        LBLTITLE
        BTNESC
        BTNOK
        last
    End Enum
    ' Values of intMode, the parameter markers and the switches used by this page's automa.
    Private Const FORCE_START As Integer = 1
    Private Const FORCE_GO As Integer = 2
    Private Const FORCE_USER As Integer = 3
    Private Const FORCE_TIMER As Integer = 4
    Private Const FORCE_NONE_UN As Integer = -1
    Private Const FORCE_NONE_DK As Integer = -1
    Private Const FORCE_NONEL As Integer = -1
    Private Const FORCE_UNDEFINED As Integer = -2
    Private Const FORCE_ON As Boolean = True
    Private Const FORCE_OFF As Boolean = False
    Private Const FORCE_FLDOFF As Boolean = False
    ''' <summary>
    ''' Index of the logo entry in gauIni, which holds the selected file name.
    ''' </summary>
    Private Const C_SECTION_KEY_LOGO As Integer = GINIKEY.LOGO

    ''' <summary>
    ''' Created by CtlSetup on each layout and disposed in done together with its font.
    ''' </summary>
    Friend WithEvents lstLoghi As System.Windows.Forms.ListBox

    ''' <summary>
    ''' intMode 1 restarts, 2 jumps to the state in intParam, 3 passes a button index (1 Esc, 2 OK,
    ''' equal to CTL.BTNESC and CTL.BTNOK), 4 records a message id. Each loop pass runs one state; a
    ''' state that sets blnExit to True chains to the next pass, otherwise the call returns and
    ''' waits.
    ''' </summary>
    Sub uLogo_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = FORCE_NONE_UN, Optional ByVal intOption As Integer = FORCE_NONE_UN)

        Dim idselect As Integer
        Dim blnRet As Boolean
        Dim blnExit As Boolean
        Dim intIndex As Integer
        Dim intIndexExit As Integer

        Static OldSts As Integer = FORCE_UNDEFINED

        Dim intIOMSG As IOMSG = FORCE_NONE_UN
        Dim intPage As PAG = PAG.init
        Dim intMsgOption As Integer = FORCE_NONE_UN

        intIndex = FORCE_NONE_UN

        If (intMode = FORCE_START) Then
            intSts = STS.init
        End If
        If (intMode = FORCE_GO) Then
            intSts = intParam
        End If

        If (intMode = FORCE_USER) Then
            intIndex = intParam
        End If

        If (intMode = FORCE_TIMER) Then
            intIOMSG = intParam
            intMsgOption = intOption
        End If


        Do


            blnExit = False

            Application.DoEvents()

            If (intSts <> OldSts) Then
                OldSts = intSts
                io_DebugString("   #app STS: " & intSts.ToString, False)
            End If


            Select Case intSts


                Case STS.init
                    app_TogliControlli(fMain, False)

                    blnExit = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    CtlSetup()
                    gblnOnChangePag = False

                    '#######################
                    '###   LOAD LOGHI   #
                    '#######################
                    blnRet = GetLoghi(idselect)

                    ' idselect is the row of the stored logo, or -1, which leaves the list with no
                    ' selection; the list is shown and the call waits for a button.
                    If (blnRet) Then

                        lstLoghi.SelectedIndex = idselect
                        lstLoghi.Visible = True
                        lstLoghi.Focus()

                        intSts = STS.USERINPUT
                    Else
                        app_MsgBox(FORCE_ON, MSGBOXTYP.ALARM, lng_Gets(IDS.Item_non_disponibile), 2000, False, "")
                        blnExit = True
                        intSts = STS.done
                        intPage = app_GotoPag(gPagp)
                    End If

                Case STS.USERINPUT

                    If (intIndex > FORCE_NONE_DK) Then

                        ' A press while a message box is shown only closes it.
                        If (gblnMsgBoxView) Then
                            app_MsgBox(FORCE_FLDOFF, MSGBOXTYP.INFO, "", -1, False, "")
                        Else

                            Select Case intIndex
                                Case 1
                                    '######
                                    '###   b1: Esc
                                    '######
                                    blnExit = True
                                    intSts = STS.done
                                    intPage = app_GotoPag(gPagp)


                                Case 2
                                    '######
                                    '###   b2: OK
                                    '######
                                    intIndexExit = lstLoghi.SelectedIndex
                                    ' With no row selected, OK is ignored: the inner Select is
                                    ' left, blnExit stays False and the page remains in USERINPUT.
                                    If (intIndexExit < 0) Then Exit Select
                                    Dim strFrame As String = CType(lstLoghi.Items(intIndexExit), UDT_LST).des
                                    ' The file name is stored before the bitmap is loaded, so it
                                    ' is saved whichever branch follows.
                                    gauIni(C_SECTION_KEY_LOGO).Val = strFrame
                                    app_IniWriteVal(C_SECTION_KEY_LOGO)

                                    Dim bmpLoghi As Bitmap = ce_GetBitmapFromFile(App.strPath & strFrame)

                                    If (Not IsNothing(bmpLoghi)) Then
                                        gstrNfBitmapLogo = strFrame
                                        ' Centres the picture horizontally, e.g. a 320-pixel form
                                        ' and a 200-pixel bitmap give Left = 60; gstrNfBitmapLogo
                                        ' is set only when the load returned a bitmap.
                                        fMain.picLogo.Left = (fMain.Width - bmpLoghi.Width) / 2
                                        fMain.picLogo.Width = bmpLoghi.Width
                                        fMain.picLogo.Image = bmpLoghi
                                        app_MsgBox(FORCE_ON, MSGBOXTYP.INFO, lng_Gets(IDS.Logo_impostato), 2500, False, "")
                                    Else
                                        app_MsgBox(FORCE_ON, MSGBOXTYP.INFO, lng_Gets(IDS.Logo) & vbLf & strFrame & vbLf & lng_Gets(IDS.Errore), 2500, False, "")
                                    End If

                                    blnExit = True
                                    intSts = STS.done
                                    intPage = app_GotoPag(gPagp)

                            End Select
                        End If

                    End If

                Case STS.done
                    fMain.Controls.Remove(lstLoghi)
                    ' The font is captured before the list is disposed so it can be released as
                    ' well; CtlSetup created it for this list alone.
                    If (Not IsNothing(lstLoghi)) Then
                        Dim fntLoghi As System.Drawing.Font = lstLoghi.Font
                        lstLoghi.Dispose()
                        fntLoghi.Dispose()
                    End If

                    blnExit = FORCE_OFF

                    If (gblnMsgBoxView) Then app_MsgBox(FORCE_FLDOFF, MSGBOXTYP.INFO, "", -1, False, "")
                    If (gblnPrgBarView) Then app_ProgressBar(FORCE_FLDOFF, PROGRESSTYP.SETUP, 0, 100)

                    ' -1 parks the page in no state, and -2 makes the next visit log its first
                    ' state again.
                    intSts = FORCE_NONE_UN
                    OldSts = FORCE_UNDEFINED

                    app_StartPag(gPag, FORCE_NONE_UN, intPage)

            End Select


            If (Not blnExit) Then Exit Do
            intIndex = FORCE_NONE_UN

        Loop

    End Sub

    ''' <summary>
    ''' Lists the .gif files of App.strPath in the order GetFiles returns them, each with its file
    ''' name and row number, and returns True if any file was found. idselect becomes the row whose
    ''' name equals the stored ini value, or -1 when none does; e.g. with a.gif and b.gif listed and
    ''' b.gif stored, idselect is 1.
    ''' </summary>
    Private Function GetLoghi(ByRef idselect As Integer) As Boolean

        Dim files() As System.IO.FileInfo
        Dim dirAppInfo As System.IO.DirectoryInfo
        Dim fLogo As System.IO.FileInfo

        GetLoghi = FORCE_OFF

        lstLoghi.Items.Clear()

        idselect = FORCE_NONEL

        dirAppInfo = New System.IO.DirectoryInfo(App.strPath)

        files = dirAppInfo.GetFiles("*.gif")

        Dim i As Integer = FORCE_NONE_UN
        For Each fLogo In files
            i += 1
            GetLoghi = FORCE_ON

            ' The name compared below is the bare file name without the folder, matching what OK
            ' stores in the ini.
            uLstLog.des = fLogo.Name
            uLstLog.val = i

            lstLoghi.Items.Add(uLstLog)

            If (gauIni(C_SECTION_KEY_LOGO).Val = uLstLog.des) Then
                idselect = i
            End If

        Next

    End Function


    ''' <summary>
    ''' Builds the title and the Esc and OK buttons through gCtl, then creates lstLoghi hidden with
    ''' a bold 14-point font; it is shown only once GetLoghi finds a file.
    ''' </summary>
    Private Function CtlSetup() As Integer

        Dim i As Integer

        app_InitCtls(CTL.last - 1)

        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Logo)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 38, _
                            -1, 35, BTNHORMAP.last, CODCOLOR.BLUE, -1, "", ContentAlignment.TopRight)

        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)

        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        lstLoghi = New System.Windows.Forms.ListBox()

        '
        'lstLoghi
        '
        lstLoghi.Font = New System.Drawing.Font(gstrFontUsed, 14.0!, System.Drawing.FontStyle.Bold)
        lstLoghi.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        lstLoghi.Location = New System.Drawing.Point(16, 65)
        lstLoghi.Name = "lstLoghi"
        lstLoghi.Size = New System.Drawing.Size(293, 140)
        lstLoghi.TabIndex = 0
        lstLoghi.DisplayMember = "Display"
        lstLoghi.ValueMember = "Value"
        lstLoghi.Visible = False

        fMain.SuspendLayout()

        ' Layout is suspended while the list and the three controls (indices 0 to 2) are added and
        ' made visible.
        fMain.Controls.Add(lstLoghi)

        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = FORCE_ON
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next

        fMain.ResumeLayout(False)

    End Function


End Module
