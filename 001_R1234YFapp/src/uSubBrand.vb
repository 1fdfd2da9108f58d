''' <summary>
''' Lets the operator pick a sub-brand from a list and saves the choice, driven like the other pages
''' by uSubBrand_Automa, which resets, sets or feeds a pressed control into intSts and loops while a
''' state sets loopastatus. In LAYOUT, SetupPage fills the description table, CtlSetup builds the
''' title, the ESC and OK buttons and a new clsLstMobile, and GetSubBrand loads the list and finds
''' the row to preselect. OK maps the selected row back to a GSUBBRAND value through aulstMdata,
''' stores it in the ini setting and gidSubBrand, and refreshes the splash screen and logo, while
''' ESC leaves without saving. The done state removes and disposes the list and starts the next
''' page.
''' </summary>
Module uSubBrand
    Private Enum CTL
        LBLTITLE
        BTNESC
        BTNOK
        last
    End Enum
    Private Enum STS
        init
        LAYOUT
        USERINPUT
        done
    End Enum
    ''' <summary>
    ''' intMode of the automa: 1 restarts, 2 sets the state, 3 passes a control, 4 an IO message.
    ''' </summary>
    Private Enum MODE
        init = 1
        [set] = 2
        cmd = 3
        iocmd = 4
    End Enum
    Private Const [ON] As Boolean = True
    Private Const OFF As Boolean = False
    ''' <summary>
    ''' Kept at module level between calls; done sets it to -1, which no case matches, so calls do
    ''' nothing until an init or set call.
    ''' </summary>
    Private intSts As STS
    ''' <summary>
    ''' Created anew by each CtlSetup and disposed in done, so it is only valid between LAYOUT and
    ''' done.
    ''' </summary>
    Private lstM As clsLstMobile

    ''' <summary>
    ''' Rows given to the list: des is the shown text and intdat the GSUBBRAND value; the array
    ''' index equals the list row, which is how OK gets the value back.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM
    ''' <summary>
    ''' One description per GSUBBRAND value below last, indexed by that value; filled by SetupPage
    ''' and read by GetSubBrand.
    ''' </summary>
    Private astrSubBrandDes(GSUBBRAND.last - 1) As String
    ''' <summary>
    ''' Only OPEL_VAUXHALL gets a description here; other entries stay Nothing.
    ''' </summary>
    Private Sub SetupPage()
        Dim id As GSUBBRAND
        id = GSUBBRAND.OPEL_VAUXHALL : astrSubBrandDes(id) = "OPEL VAUXHALL"

    End Sub
    ''' <summary>
    ''' SuspendLayout is called inside the With block and ResumeLayout only after the three gCtl
    ''' controls are added, so all four additions are laid out once. The list starts hidden, and the
    ''' LAYOUT state shows it only when GetSubBrand succeeds.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim c As Integer
        '-----------------------------------------------
        'gCtl inizialization
        '-----------------------------------------------
        Call app_InitCtls(CTL.last - 1)
        '-----------------------------------------------

        '-----------------------------------------------
        'set and layout controls for page
        c = CTL.LBLTITLE
        gCtl.Ctl(c).Text = lng_Gets(IDS.Brand)
        Call app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.MSG, 10, 38, -1, 35, BTNHORMAP.last, CODCOLOR.BLUE, , "")

        c = CTL.BTNESC
        gCtl.Ctl(c).Text = lng_Gets(IDS.Esc)
        Call app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

        c = CTL.BTNOK
        gCtl.Ctl(c).Text = lng_Gets(IDS.Ok)
        Call app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)
        '-----------------------------------------------

        '-----------------------------------------------
        lstM = New clsLstMobile
        With lstM
            .Standard = True
            .StandardTextAlignHor = StringAlignment.Center
            .StandardTextAlignVer = StringAlignment.Center
            .BackColor = Color.White
            .ColFrame = Color.Black
            .Font = New Font(gstrFontUsed, 16, FontStyle.Bold)
            .ForeColor = Color.Black
            .ColorBackSel = gColBackButtonSelected
            .Grid = True
            .HeightItem = 45
            .LeftTextItem = 1
            .Location = New Point(16, 80)
            .Name = "lstM"
            .ScrollVerticalVisible = True
            .SelectedIndex = -1
            .Size = New Size(293, 100)
            .Text = ""
            .TopTextItem = 0
            .Visible = False
            fMain.SuspendLayout()
            fMain.Controls.Add(lstM)
        End With
        '-----------------------------------------------
        Dim ic As Integer

        For ic = 0 To CTL.last - 1
            gCtl.Ctl(ic).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(ic).ctl)
        Next
        fMain.ResumeLayout(False)
        '-----------------------------------------------

    End Function
    ''' <summary>
    ''' Entry point for every event of this page; a call with mode 0 just runs the current state. id
    ''' is cleared after each pass, so a press is seen by only one state.
    ''' </summary>
    Sub uSubBrand_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        '----------------------- local variable
        Static intStsOld As Integer = -2
        Dim loopastatus As Boolean
        Dim esito As Boolean
        Dim intIdsel As Integer
        Dim intNewPag As PAG = PAG.init
        Dim id As Integer = -1
        Dim idio As IOMSG = -1
        Dim idioopt As Integer = -1
        Dim selectindex As GSUBBRAND
        '-----------------------------------------------
        'init local variable
        '-----------------------------------------------
        If intMode = MODE.init Then intSts = STS.init
        If intMode = MODE.set Then intSts = intParam
        If intMode = MODE.cmd Then id = intParam
        If intMode = MODE.iocmd Then idio = intParam : idioopt = intOption
        '-----------------------------------------------
        '-----------------------------------------------
        Do
            loopastatus = False
            Application.DoEvents()
            '---------------------------------------------
            'debug
            If intSts <> intStsOld Then
                intStsOld = intSts
                io_DebugString("   #app STS: " & intSts.ToString)
            End If
            '---------------------------------------------
            Select Case intSts
            Case STS.init
                app_TogliControlli(fMain)
                loopastatus = True
                intSts = STS.LAYOUT
            Case STS.LAYOUT
                SetupPage()
                CtlSetup()
                gblnOnChangePag = False
                ' selectindex receives a list row, not an enum value, and that row is preselected,
                ' scrolled into view and focused.
                esito = GetSubBrand(selectindex)
                If esito Then
                    lstM.Visible = True
                    lstM.SelectedIndex = selectindex
                    lstM.ItemVisible(lstM.SelectedIndex)
                    lstM.Focus()
                    intSts = STS.USERINPUT
                Else
                    ' Nothing to list: warn and leave at once through done.
                    app_MsgBox([ON], MSGBOXTYP.alarm, lng_Gets(IDS.Item_non_disponibile), 2000)
                    loopastatus = True
                    intSts = STS.done
                    intNewPag = app_GotoPag(gPagp)
                End If
            Case STS.USERINPUT
                If (id > -1) Then 'se è un id
                    '-----------------------------------------------
                    'sele as MessaggeBox is showing progress bar set not visible 
                    'another action is required
                    If gblnMsgBoxView = True Then
                        ' While a message box is open, a press only closes it and the call
                        ' returns.
                        app_MsgBox(OFF) : Exit Sub
                    Else
                        Select Case id
                        Case CTL.BTNESC
                            loopastatus = True
                            intSts = STS.done
                            intNewPag = app_GotoPag(gPagp)
                        Case CTL.BTNOK
                            ' Row to value: for example row 0 gives aulstMdata(0).intdat,
                            ' OPEL_VAUXHALL, whose ToString text is put into gauIni before
                            ' app_IniWriteVal is called.
                            intIdsel = lstM.SelectedIndex
                            selectindex = aulstMdata(intIdsel).intdat

                            gauIni(INI.subbrand).Val = selectindex.ToString

                            app_IniWriteVal(INI.subbrand)
                            ' gidSubBrand is set before ChangeSplashScreenAndAppLogo, so any use of
                            ' it there sees the new choice.
                            gidSubBrand = selectindex
                            ChangeSplashScreenAndAppLogo()

                            loopastatus = True
                            intSts = STS.done
                            intNewPag = app_GotoPag(gPagp)
                        End Select
                    End If
                End If

            Case STS.done
                ' Removed and disposed on every exit, since the next LAYOUT creates a new list.
                fMain.Controls.Remove(lstM) : lstM.Dispose()
                loopastatus = False
                If gblnMsgBoxView = True Then app_MsgBox(OFF)
                If gblnPrgBarView = True Then app_ProgressBar(OFF, PROGRESSTYP.setup)
                intSts = -1 : intStsOld = -2
                ' Starts the page chosen on leaving; loopastatus is False, so the loop then ends.
                app_StartPag(gPag, , intNewPag)
                '-----------------------------------------------
            End Select
            '-----------------------------------------------
            '-----------------------------------------------
            If loopastatus = False Then Exit Do
            id = -1
        Loop
        '-----------------------------------------------
    End Sub

    ''' <summary>
    ''' Clears the list and fills aulstMdata with rows numbered from 0, one per GSUBBRAND value from
    ''' OPEL_VAUXHALL to last - 1, then hands the array to the list. idselect starts at the ini
    ''' default IdDef and is replaced by the row whose value matches gidSubBrand, compared by
    ''' ToString text. Returns True only if the loop added at least one row.
    ''' </summary>
    Private Function GetSubBrand(ByRef idselect As GSUBBRAND) As Boolean
        Dim renvb As Boolean = False
        Dim id As Integer
        lstM.ItemsClear() : idselect = gauIni(INI.subbrand).IdDef
        ReDim aulstMdata(0)
        id = -1
        For ic As GSUBBRAND = GSUBBRAND.OPEL_VAUXHALL To GSUBBRAND.last - 1
            id += 1 : renvb = True : aulstMdata(id).des = astrSubBrandDes(ic) : aulstMdata(id).intdat = ic
            If ic.ToString = gidSubBrand.ToString Then idselect = id
        Next
        lstM.ItemsAdd(aulstMdata)

        GetSubBrand = renvb
    End Function
End Module
