' Runs a settings page where the user picks the target market, USA or EMEA, from a list, driven by
' the state machine uMarket_Automa. A mode 1 call clears the current controls. The LAYOUT step
' then fills the market names with SetupPage, builds the title, Esc and Ok controls and the list
' with CtlSetup, and loads the list with GetMarket. Ok stores the choice in the INI entry and
' gidMarket and rewrites the related oil and dye settings; both Esc and Ok then pass through done,
' which removes the list and starts the page returned by app_GotoPag(gPagp). The module fields are
' shared across all these steps and across calls.
Imports R1234YFapp.modApp
Imports R1234YFapp.modAppLayout
Imports R1234YFapp.modIo

Module uMarket

    ' Controls
    Private Enum CTL
        LBLTITLE
        BTNESC
        BTNOK
        ''' <summary>
        ''' last marks the end of the list: with three controls before it, last is 3 and the loops
        ''' over controls stop at 2.
        ''' </summary>
        last
    End Enum


    ' Status
    '**********************************
    Private Enum STS
        ''' <summary>
        ''' Steps run in the order init, LAYOUT, USERINPUT, done; done sets intSts to -1, outside
        ''' this enum, so a later call that is not mode 1 matches no case and returns.
        ''' </summary>
        init
        LAYOUT
        USERINPUT
        done
    End Enum


    ''' <summary>
    ''' Setting ids written with io_SetData(TYPEDATA.VALUE): the IOSETUPVAL ids of the same names.
    ''' </summary>
    Private Enum DEVVAL
        NoLoadCellOilOut = IOSETUPVAL.bNoLoadCellOilOut
        NoLoadCellDye = IOSETUPVAL.bNoLoadCellDye
        NoLoadCellOilIn = IOSETUPVAL.bNoLoadCellOilIn
        NoLoadCellOilIn2 = IOSETUPVAL.bNoLoadCellOilIn2
        ManualOilDye = IOSETUPVAL.bManualOilDye
    End Enum
    ''' <summary>
    ''' Kept between calls, so a later mode 3 call lands in USERINPUT where the previous call
    ''' stopped.
    ''' </summary>
    Private intSts As STS

    ''' <summary>
    ''' Built anew by each CtlSetup call and removed and disposed in done.
    ''' </summary>
    Private lstM As clsLstMobile

    ''' <summary>
    ''' One entry per list row: des is the shown text and intdat the GMARKET value, so Ok can map
    ''' SelectedIndex back to a market.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM

    ''' <summary>
    ''' Two descriptions indexed by GMARKET value, filled by SetupPage before GetMarket and the Ok
    ''' message read them.
    ''' </summary>
    Private astrMarketDes(1) As String


    '******************************************************************************************
    ' Funzioni e procedure
    '******************************************************************************************
    Private Sub SetupPage()

        astrMarketDes(modApp.GMARKET.USA) = lng_Gets(IDS.USA)
        astrMarketDes(modApp.GMARKET.EMEA) = lng_Gets(IDS.EMEA)

    End Sub


    Private Function CtlSetup() As Integer
        Dim intIndex As Integer

        ' Passes CTL.last - 1, which is 2, the highest control index used below.
        app_InitCtls(CTL.last - 1)

        intIndex = CTL.LBLTITLE
        gCtl.Ctl(intIndex).Text = lng_Gets(IDS.Market_target)
        ' The title uses MSG layout at fixed coordinates, unlike the buttons, which give -1
        ' coordinates and a BTNHORMAP slot.
        app_LayoutAndSetCtl(intIndex, CTLLAYOUTTYPE.MSG, 10, 38, -1, 35, BTNHORMAP.last, CODCOLOR.BLUE, -1, "", ContentAlignment.TopRight)


        intIndex = CTL.BTNESC
        gCtl.Ctl(intIndex).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(intIndex, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        intIndex = CTL.BTNOK
        gCtl.Ctl(intIndex).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(intIndex, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)


        ' The list is created hidden; the LAYOUT step shows it only after GetMarket has loaded the
        ' rows.
        lstM = New clsLstMobile
        lstM.Standard = True
        lstM.StandardTextAlignHor = StringAlignment.Center
        lstM.StandardTextAlignVer = StringAlignment.Center
        lstM.BackColor = Color.White
        lstM.ColFrame = Color.Black
        lstM.Font = New Font(gstrFontUsed, 16, FontStyle.Bold)
        lstM.ForeColor = Color.Black
        lstM.ColorBackSel = gColBackButtonSelected
        lstM.Grid = True
        lstM.HeightItem = 45
        lstM.LeftTextItem = 1
        lstM.Location = New System.Drawing.Point(16, 80)
        lstM.Name = "lstM"
        lstM.ScrollVerticalVisible = True
        lstM.SelectedIndex = -1
        lstM.Size = New System.Drawing.Size(293, 100)
        lstM.Text = ""
        lstM.TopTextItem = 0
        lstM.Visible = False


        ' Adding all controls between SuspendLayout and ResumeLayout(False) avoids a layout pass
        ' for each add.
        fMain.SuspendLayout()
        fMain.Controls.Add(lstM)
        For intIndex = 0 To CTL.last - 1
            gCtl.Ctl(intIndex).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(intIndex).ctl)
        Next
        fMain.ResumeLayout(False)

    End Function


    ''' <summary>
    ''' Mode 1 restarts at init, mode 2 jumps to intParam taken as a status, mode 3 passes a button
    ''' number in intParam; mode 0 reruns the current step with no input.
    ''' </summary>
    Public Sub uMarket_Automa(Optional ByVal intMode As Integer = 0, _
                             Optional ByVal intParam As Integer = -1, _
                             Optional ByVal intOption As Integer = -1)

        ' -2 differs from every STS value and from the -1 set in done, so the first pass after
        ' each start logs the state.
        Static intStsOld As Integer = -2

        Dim i As Integer
        Dim v As IOMSG
        Dim p As Integer
        Dim intSel As Integer

        Dim blnRipeti As Boolean
        Dim blnRet As Boolean

        Dim idselect As GMARKET
        Dim pagN As PAG

        Dim strF As String

        pagN = PAG.init
        i = -1
        v = -1
        p = -1

        If intMode = 1 Then
            ' *** Start automa ***
            intSts = STS.init
        End If

        If intMode = 2 Then
            ' *** Change status ***
            intSts = CType(intParam, STS)
        End If

        If intMode = 3 Then
            ' *** User input ***
            i = intParam
        End If

        If intMode = 4 Then
            ' *** User input from other automa ***
            v = intParam
            p = intOption
        End If

        ' The Select reruns only while a step sets blnRipeti, so init flows into LAYOUT within one
        ' call, while USERINPUT returns and waits for the next call.
        Do While True
            ' *** Reset the flag of running automa ***
            blnRipeti = False
            ' *** Give a time slice to the system ***
            System.Windows.Forms.Application.DoEvents()

            If intSts <> intStsOld Then
                intStsOld = intSts
                io_DebugString("   #app STS: " & intSts.ToString, False)
            End If

            Select Case intSts

                Case STS.init
                    ' *** Manage only current controls ***
                    app_TogliControlli(fMain, False)

                    blnRipeti = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    ' *** Setup Page ***
                    SetupPage()

                    ' *** Disegno la pagina
                    CtlSetup()

                    gblnOnChangePag = False

                    ' **** Cerco la navigazione
                    blnRet = GetMarket(idselect)
                    If blnRet = True Then
                        lstM.Visible = True
                        lstM.SelectedIndex = idselect
                        lstM.ItemVisible(lstM.SelectedIndex)
                        lstM.Focus()
                        intSts = STS.USERINPUT
                    Else
                        ' On failure an alarm shows for 2000 and the page leaves through done
                        ' toward the page from app_GotoPag(gPagp).
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Item_non_disponibile), 2000, False, "")

                        blnRipeti = True
                        intSts = STS.done
                        pagN = CType(app_GotoPag(gPagp), PAG)
                    End If

                Case STS.USERINPUT
                    ' -1 means no input; a button number arrives only with mode 3.
                    If i > -1 Then
                        ' While a message box is shown, any button only closes it and returns,
                        ' leaving the state at USERINPUT.
                        If gblnMsgBoxView = True Then
                            app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            Exit Sub
                        End If

                        ' 1 and 2 are the values of CTL.BTNESC and CTL.BTNOK.
                        Select Case i

                            Case 1
                                ' *** CMD: back ***
                                blnRipeti = True
                                intSts = STS.done
                                pagN = CType(app_GotoPag(gPagp), PAG)

                            Case 2
                                ' *** OK
                                intSel = lstM.SelectedIndex
                                ' Maps the row back to a GMARKET through aulstMdata, since row
                                ' numbers and market values are separate numbers.
                                idselect = aulstMdata(intSel).intdat
                                ' Stored as the enum name, for example USA, then written to the
                                ' INI file; gidMarket holds it for the running app.
                                gauIni(INI.MARKET).Val = idselect.ToString
                                app_IniWriteVal(INI.MARKET)
                                gidMarket = idselect
                                ' USA turns off the dye and three oil flags and writes 1.00 to
                                ' each of the four NoLoadCell settings and 0.00 to ManualOilDye;
                                ' each value goes to io_SetData and, as text, to
                                ' R1234YF_values.ini under its IOSETUPVAL name.
                                If gidMarket = GMARKET.USA Then
                                    Dim val As Single
                                    val = 1.0
                                    gblnDyeEnabled = False
                                    ' {0:F2} gives two decimals, so 1.0 becomes "1.00"; the
                                    ' decimal separator follows the current culture.
                                    strF = String.Format("{0:F2}", val)
                                    io_SetData(TYPEDATA.VALUE, DEVVAL.NoLoadCellDye, val, -1)
                                    io_IniWriteValueString("R1234YF_values.ini", Nothing, _
                                    IOSETUPVAL.bNoLoadCellDye.ToString, strF)

                                    gblnOilOutEnable = False
                                    strF = String.Format("{0:F2}", val)
                                    io_SetData(TYPEDATA.VALUE, DEVVAL.NoLoadCellOilOut, val, -1)
                                    io_IniWriteValueString("R1234YF_values.ini", Nothing, _
                                    IOSETUPVAL.bNoLoadCellOilOut.ToString, strF)

                                    gblnOilInEnable = False
                                    strF = String.Format("{0:F2}", val)
                                    io_SetData(TYPEDATA.VALUE, DEVVAL.NoLoadCellOilIn, val, -1)
                                    io_IniWriteValueString("R1234YF_values.ini", Nothing, _
                                    IOSETUPVAL.bNoLoadCellOilIn.ToString, strF)

                                    gblnOilIn2Enable = False
                                    strF = String.Format("{0:F2}", val)
                                    io_SetData(TYPEDATA.VALUE, DEVVAL.NoLoadCellOilIn2, val, -1)
                                    io_IniWriteValueString("R1234YF_values.ini", Nothing, _
                                    IOSETUPVAL.bNoLoadCellOilIn2.ToString, strF)

                                    ' val is reset before ManualOilDye so that setting gets 0.00,
                                    ' not the 1.00 written above.
                                    val = 0.0
                                    gblnManualOilDye = False
                                    strF = String.Format("{0:F2}", val)
                                    io_SetData(TYPEDATA.VALUE, DEVVAL.ManualOilDye, val, -1)
                                    io_IniWriteValueString("R1234YF_values.ini", Nothing, _
                                    IOSETUPVAL.bManualOilDye.ToString, strF)


                                Else
                                    ' Other markets enable the three oil flags and write 0.00 to
                                    ' their NoLoadCell settings; the dye and ManualOilDye settings
                                    ' are left unchanged.
                                    Dim val As Single
                                    val = 0.0
                                    gblnOilOutEnable = True
                                    strF = String.Format("{0:F2}", val)
                                    io_SetData(TYPEDATA.VALUE, DEVVAL.NoLoadCellOilOut, val, -1)
                                    io_IniWriteValueString("R1234YF_values.ini", Nothing, _
                                    IOSETUPVAL.bNoLoadCellOilOut.ToString, strF)

                                    gblnOilInEnable = True
                                    strF = String.Format("{0:F2}", val)
                                    io_SetData(TYPEDATA.VALUE, DEVVAL.NoLoadCellOilIn, val, -1)
                                    io_IniWriteValueString("R1234YF_values.ini", Nothing, _
                                    IOSETUPVAL.bNoLoadCellOilIn.ToString, strF)

                                    gblnOilIn2Enable = True
                                    strF = String.Format("{0:F2}", val)
                                    io_SetData(TYPEDATA.VALUE, DEVVAL.NoLoadCellOilIn2, val, -1)
                                    io_IniWriteValueString("R1234YF_values.ini", Nothing, _
                                    IOSETUPVAL.bNoLoadCellOilIn2.ToString, strF)
                                End If
                                ' idselect now holds the GMARKET value, so it indexes
                                ' astrMarketDes directly for the confirmation shown for 2500.
                                SetupPage()
                                app_MsgBox(True, MSGBOXTYP.INFO, astrMarketDes(idselect) & vbLf & lng_Gets(IDS.Impostata), 2500, False, "")

                                blnRipeti = True
                                intSts = STS.done
                                pagN = CType(app_GotoPag(gPagp), PAG)
                        End Select
                    End If

                Case STS.done
                    ' The list is removed and disposed here because CtlSetup creates a new one on
                    ' every LAYOUT.
                    fMain.Controls.Remove(lstM)
                    lstM.Dispose()
                    blnRipeti = False
                    ' *** Disabilito i msgbox ***
                    If gblnMsgBoxView = True Then
                        app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    End If
                    ' *** Disabilito progressbar ***
                    If gblnPrgBarView = True Then
                        app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    End If

                    ' These values leave the automa idle until the next mode 1 call, which then
                    ' logs its first state.
                    intSts = -1
                    intStsOld = -2

                    ' pagN stays PAG.init unless a step set it from app_GotoPag.
                    app_StartPag(gPag, -1, pagN)
                    Exit Sub
            End Select

            ' *** No more ripeti ***
            If blnRipeti = False Then Exit Do
            ' *** Reset user input ***
            i = -1
        Loop
    End Sub

    ''' <summary>
    ''' Reports through idselect the row holding gidMarket, falling back to the INI entry's IdDef
    ''' when no row matches; returns True only when the loop adds at least one row.
    ''' </summary>
    Private Function GetMarket(ByRef idselect As modApp.GMARKET) As Boolean
        Dim bln As Boolean = False

        ' *** Cancello la lista
        lstM.ItemsClear()
        ' *** Default item select
        idselect = gauIni(INI.MARKET).IdDef
        ' *** Book
        ReDim aulstMdata(1)
        ' *** Add
        Dim i As Integer = -1
        For idp As modApp.GMARKET = GMARKET.USA To GMARKET.EMEA
            i = i + 1
            bln = True
            aulstMdata(i).des = astrMarketDes(idp)
            aulstMdata(i).intdat = idp
            ' Compared by enum name; on a match idselect gets the row number i, so if gidMarket is
            ' EMEA the second pass sets idselect to 1.
            If idp.ToString = gidMarket.ToString Then
                idselect = i
            End If
        Next

        lstM.ItemsAdd(aulstMdata)

        GetMarket = bln
    End Function

End Module
