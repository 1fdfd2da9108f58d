''' <summary>
''' Shows a page that lists the machine's setup counters in a scrolling list and lets the operator
''' reset a counter or type a new value for it. The host calls uContatori_Automa again and again
''' with a mode (start, reset state, button, key). Within one call it moves on to the next state
''' only while the current state asks it to continue. The layout state calls CtlSetup to build the
''' title, buttons and list, then SetupPage to copy each counter's name and value into auCounters,
''' then GetCounters to turn those into list rows in aulstMdata. The module-level il carries the
''' chosen counter from the F7 press to the later value entry, and each change is sent through
''' io_SetData and also saved to R1234YF_values.ini.
''' </summary>
Module uContatori
    ''' <summary>
    ''' Indexes of this page's controls in gCtl; last is used as the number of controls, so a new
    ''' control must be added before it.
    ''' </summary>
    Private Enum CTL
        LBLTITLE = 0
        BTNOK
        BTNESC
        last
    End Enum

    'STATI MACCHINA A STATI
    Private Enum STS
        init = 0
        LAYOUT
        USERINPUT
        WAIT_VALUE
        done
    End Enum

    ''' <summary>
    ''' One slot per IOSETUPVAL value, indexed directly by the enum, so entries below
    ''' fCompressorRunTime are never filled by SetupPage.
    ''' </summary>
    Private auCounters(modIo.IOSETUPVAL.Last - 1) As UDT_COUNTERS
    Private intSts As STS
    ''' <summary>
    ''' Created by CtlSetup on each layout and disposed in STS.done, so it is valid only between
    ''' those two states.
    ''' </summary>
    Private lstM As clsLstMobile
    ''' <summary>
    ''' List rows rebuilt by GetCounters; intdat in each row holds the IOSETUPVAL that the row
    ''' shows.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM
    ''' <summary>
    ''' Counter chosen by the operator; it must survive from the F7 press in USERINPUT to the OK
    ''' press in WAIT_VALUE, which happen in separate calls.
    ''' </summary>
    Private il As modIo.IOSETUPVAL

    Private Structure UDT_COUNTERS
        Dim des As String
        Dim val As String
        Dim nf As String
    End Structure

    ''' <summary>
    ''' Refills auCounters with the enum name as description and the current value, which is
    ''' converted from Single to the String field.
    ''' </summary>
    Private Sub SetupPage()

        Dim il As modIo.IOSETUPVAL
        Dim d1 As Single
        Dim d2 As Integer

        For il = modIo.IOSETUPVAL.fCompressorRunTime To modIo.IOSETUPVAL.Last - 1
            auCounters(il).des = il.ToString
            modIo.io_GetData(0, il, d1, d2)
            auCounters(il).val = d1
        Next
    End Sub

    ''' <summary>
    ''' Registers the title and the two buttons in gCtl, creates the hidden list, and adds
    ''' everything to fMain in one layout pass.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim il As Integer

        app_InitCtls(CTL.last - 1)

        il = CTL.LBLTITLE : With gCtl
            .Ctl(il).Text = lng_Gets(IDS.Manutenzione_contatori)
            app_LayoutAndSetCtl(il, CTLLAYOUTTYPE.MSG, 10, 38, -1, 35, BTNHORMAP.last, CODCOLOR.BLUE, -1, "", ContentAlignment.TopRight)
        End With

        il = CTL.BTNOK : With gCtl
            .Ctl(il).Text = lng_Gets(IDS.Ok)
            app_LayoutAndSetCtl(il, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        End With

        il = CTL.BTNESC : With gCtl
            .Ctl(il).Text = lng_Gets(IDS.Esc)
            app_LayoutAndSetCtl(il, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        End With

        ' The list starts hidden and with no selection; STS.LAYOUT shows it and selects a row only
        ' after GetCounters has filled it.
        lstM = New clsLstMobile
        With lstM
            .BackColor = System.Drawing.Color.White
            .ColFrame = Color.White
            .Font = New System.Drawing.Font(gstrFontUsed, 9, FontStyle.Bold)
            .FontMini = New System.Drawing.Font(gstrFontUsed, 9, FontStyle.Regular)
            .ForeColor = Color.Black
            .ForecolorMini = Color.Blue
            .ColorBackSel = gColBackButtonSelected
            .Grid = True
            .HeightItem = 20
            .LeftTextItem = 1
            .Location = New System.Drawing.Point(5, 65)
            .Name = "lstM"
            .ScrollVerticalVisible = True
            .SelectedIndex = -1
            .Size = New Size(310, 135)
            .Text = ""
            .TopTextItem = 0
            .Visible = False
        End With

        With fMain
            .SuspendLayout()
            .Controls.Add(lstM)
            For il = 0 To CTL.last - 1
                gCtl.Ctl(il).ctl.Visible = True
                .Controls.Add(gCtl.Ctl(il).ctl)
            Next il
            .ResumeLayout(False)
        End With

    End Function

    ''' <summary>
    ''' intMode chooses how intParam is read: a new state for RESETSTS, a button code for BUTTON, a
    ''' key for KEY (with intOption as its parameter).
    ''' </summary>
    Public Sub uContatori_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Last state written to the debug log; kept between calls so each state change is logged
        ' only once.
        Static st As Integer = -2

        Dim blnRitorno As Boolean

        Dim ilstmodx As Integer
        Dim d1 As Single
        Dim d2 As Integer

        Dim strTemp As String
        Dim strDes As String
        Dim sngval As Single

        Dim eventogen As PAG = PAG.init
        Dim btn As Integer = -1
        Dim key As IOMSG = -1
        Dim Param As Integer = -1

        If intMode = Automa.STARTSTS Then
            intSts = STS.init
        End If

        If intMode = Automa.RESETSTS Then intSts = intParam
        If intMode = Automa.BUTTON Then btn = intParam
        If intMode = Automa.KEY Then : key = intParam : Param = intOption : End If

        ' Each pass handles one state; a state sets blnRitorno to run the next state right away in
        ' the same call, otherwise control goes back to the caller to wait for the next event.
        Do
            blnRitorno = False
            ' Lets the form process pending events between chained states.
            Application.DoEvents()
            If intSts <> st Then st = intSts : io_DebugString("   #app STS: " & intSts.ToString, False)

            Select Case intSts
                Case STS.init
                    app_TogliControlli(fMain, False)
                    blnRitorno = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    CtlSetup()
                    gblnOnChangePag = False

                    SetupPage()
                    ' il is passed as the selection target; on the service menu the first row is
                    ' chosen instead, since that list holds only four counters.
                    If GetCounters(il) Then
                        lstM.Visible = True
                        If gPagp = PAG.MENUSERVICE Then
                            lstM.SelectedIndex = 0
                        Else
                            lstM.SelectedIndex = il
                        End If
                        lstM.ItemVisible(lstM.SelectedIndex)
                        lstM.Focus()
                        intSts = STS.USERINPUT

                    Else
                        app_MsgBox(True, MSGBOXTYP.ALARM, _
                                    lng_Gets(IDS.Item_non_disponibile), 2000, False, "")
                        blnRitorno = True
                        intSts = STS.done
                        eventogen = app_GotoPag(gPagp)
                    End If


                Case STS.USERINPUT
                    If btn > -1 Then
                        ' A visible message box takes the first button press, which only closes
                        ' it; the press is not handled further.
                        If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "") : Return
                        Select Case btn

                            Case CTL.BTNOK
                                ' Counters cannot be changed from the service menu; OK and F7 do
                                ' nothing there.
                                If gPagp = PAG.MENUSERVICE Then Return
                                ilstmodx = lstM.SelectedIndex
                                If aulstMdata(ilstmodx).itemtype = LSTITEM.STANDARD Then
                                    il = aulstMdata(ilstmodx).intdat
                                    ' Reset copies the counter's TYPEDATA.UNIT value into
                                    ' TYPEDATA.VALUE and then saves it with two decimals, for
                                    ' example 12.5 is stored as "12.50" under the counter's enum
                                    ' name.
                                    modIo.io_GetData(TYPEDATA.UNIT, il, d1, d2)
                                    modIo.io_SetData(TYPEDATA.VALUE, il, d1, d2)
                                    strTemp = String.Format("{0:F2}", d1)
                                    io_IniWriteValueString("R1234YF_values.ini", Nothing, CType(il, modIo.IOSETUPVAL).ToString, strTemp)
                                    aulstMdata(il).dat = d1
                                    lstM.ItemDoppioModify(il, aulstMdata(il).dat, aulstMdata(il).itemtype)
                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Valore_reimpostato) & vbLf & aulstMdata(ilstmodx).des, 2000, False, "")
                                    lstM.Refresh()
                                End If

                            Case CTL.BTNESC
                                blnRitorno = True
                                intSts = STS.done
                                eventogen = app_GotoPag(gPagp) 'Ritorno alla pagina chiamante

                            ' The button code is compared with the F7 key code, so the host must
                            ' pass F7 as a button to open value entry.
                            Case Keys.F7
                                If gPagp = PAG.MENUSERVICE Then Return
                                ilstmodx = lstM.SelectedIndex
                                il = aulstMdata(ilstmodx).intdat
                                app_InputBox(True, INPUTBOXTYP.ALFANUMERIC, lng_Gets(IDS.Inserire_il_valore), 6, False, "")
                                ' il now holds the counter picked for editing and is read again
                                ' when OK arrives in WAIT_VALUE.
                                intSts = STS.WAIT_VALUE
                        End Select
                    End If


                Case STS.WAIT_VALUE
                    If btn > -1 Then
                        Select Case btn
                            Case CTL.BTNOK
                                If gPagp = PAG.MENUSERVICE Then Return
                                strDes = txtMobInput.Text
                                app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "", -1, False, "")
                                lstM.Focus()
                                ' Text that is not numeric is dropped without a message, and the
                                ' page still goes back to USERINPUT.
                                If app_IsNumericString(strDes) Then
                                    ' The implicit String to Single conversion depends on the
                                    ' current culture's decimal separator.
                                    sngval = strDes
                                    modIo.io_SetData(TYPEDATA.VALUE, il, sngval, d2)
                                    'MODIFICA 17.3 : salvataggio del valore
                                    strDes = String.Format("{0:F2}", sngval)
                                    io_IniWriteValueString("R1234YF_values.ini", Nothing, CType(il, modIo.IOSETUPVAL).ToString, strDes)
                                    aulstMdata(il).dat = sngval
                                    lstM.ItemDoppioModify(il, aulstMdata(il).dat, aulstMdata(il).itemtype)
                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Valore_reimpostato) & vbLf & aulstMdata(il).des, 1000, False, "")
                                    lstM.Refresh()
                                End If
                                intSts = STS.USERINPUT

                            Case CTL.BTNESC
                                app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "", -1, False, "")
                                lstM.Focus()
                                intSts = STS.USERINPUT
                        End Select

                    End If

                Case STS.done
                    ' The list is removed from the form before it is disposed, so the next page
                    ' does not keep a disposed control.
                    fMain.Controls.Remove(lstM)
                    lstM.Dispose()
                    blnRitorno = False
                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    ' -1 matches no state, so later calls do nothing until a start or reset; st is
                    ' set back so the next entry is logged again.
                    intSts = -1
                    st = -2 'buffer per la visualizzazione del debug automa

                    app_StartPag(gPag, -1, eventogen)
            End Select

            If Not blnRitorno Then Exit Do
            ' Clears the button so that the next state in the same loop does not handle the same
            ' press a second time.
            btn = -1
        Loop
    End Sub

    ''' <summary>
    ''' Builds one list row per shown counter and loads the rows into lstM; idselect is not changed,
    ''' and the function returns True once the list is filled.
    ''' </summary>
    Private Function GetCounters(ByRef idselect As LNGG) As Boolean
        Dim c As Char
        Dim x As Integer
        Dim nx As Integer
        Dim str, strTmin As String
        Dim ore As String
        Dim min As Integer
        Dim nfiltrx As Single
        Dim numfiltri As Integer
        Dim il As modIo.IOSETUPVAL

        GetCounters = False

        ' The list and aulstMdata are rebuilt from scratch; the first ReDim Preserve to index 0
        ' drops any rows from an earlier call.
        lstM.ItemsClear()


        nx = -1
        For il = modIo.IOSETUPVAL.fCompressorRunTime To modIo.IOSETUPVAL.Last - 1
            str = auCounters(il).des
            'Trasformazione dell' IOSETUPVAL in header del menu
            c = str.Chars(0)
            ' Turns an enum name into a heading: the lowercase prefix is dropped and a space goes
            ' before each capital that starts a word, so "fCompressorRunTime" becomes "Compressor
            ' Run Time" and "fABCValue" becomes "ABC Value".
            If Char.IsLower(str.Chars(0)) Then
                str = str.Remove(0, 1)
                strTmin = str.Chars(0)
                For x = 1 To str.Length - 1
                    ' A capital followed by another capital gets no space, which keeps acronyms
                    ' together; the last character never gets a space before it.
                    If Char.IsUpper(str.Chars(x)) AndAlso x < str.Length - 1 AndAlso Not Char.IsUpper(str.Chars(x + 1)) Then
                        strTmin &= " "
                    End If
                    strTmin &= str.Chars(x)
                Next x
                str = strTmin
            End If

            str = str.Replace("_", "")
            ' Headings are cut to their first 38 characters.
            If str.Length > 38 Then str = str.Remove(38, str.Length - 38)

            ' The service menu shows only four counters, with translated headings and formatted
            ' values; any other calling page lists every counter with its enum-based heading and
            ' raw value.
            If gPagp = PAG.MENUSERVICE Then

                Select Case il
                    Case modIo.IOSETUPVAL.fCompressorRunTime : str = lng_Gets(IDS.Compressor_Run_Time)
                    Case modIo.IOSETUPVAL.fFilterWeight : str = lng_Gets(IDS.Filter_weight)
                    Case modIo.IOSETUPVAL.fVacuumOilTime : str = lng_Gets(IDS.Vacuum_Oil_Time)
                    Case modIo.IOSETUPVAL.fVacuumRunTime : str = lng_Gets(IDS.Vacuum_Run_Time)

                End Select

                If il = modIo.IOSETUPVAL.fCompressorRunTime Or il = modIo.IOSETUPVAL.fFilterWeight Or _
                    il = modIo.IOSETUPVAL.fVacuumOilTime Or il = modIo.IOSETUPVAL.fVacuumRunTime Then
                    nx += 1

                    'ridimensionamento dell'array per aggiungere un'item in lista
                    ReDim Preserve aulstMdata(nx)

                    'Settings array lista
                    With aulstMdata(nx)
                        .itemtype = LSTITEM.STANDARD
                        .des = str

                        nfiltrx = auCounters(il).val
                        If il = modIo.IOSETUPVAL.fFilterWeight Then
                            strTmin = app_ValVideo(DIMENSION.PESOK, nfiltrx, False, -1, 0, -1)
                            .dat = strTmin & " " & app_GetsUdm(DIMENSION.PESOK)
                        Else
                            ' Times are stored in minutes and shown as hours and minutes, for
                            ' example 135 gives 2 hours and 15 minutes, shown as "02:15 hh:mm".
                            numfiltri = nfiltrx \ 60                                        'totale ore
                            min = nfiltrx Mod 60                                            'totale minuti
                            ore = numfiltri.ToString("D2")                                  'totale ore in formato stringa
                            strTmin = min.ToString("D2")                                    'totale minuti in formato stringa
                            .dat = ore & ":" & strTmin & " " & "hh:mm"    ' inserimento ore e minuti in formato stringa
                        End If
                        ' Links the row back to the counter so that OK and F7 can find it again
                        ' from the selected row.
                        .intdat = il


                    End With

                End If


            Else
                ' Caso pagina utente
                nx += 1

                'ridimensionamento dell'array per aggiungere un'item in lista
                ReDim Preserve aulstMdata(nx)

                'Settings array lista
                With aulstMdata(nx)
                    .itemtype = LSTITEM.STANDARD
                    .des = str
                    .dat = auCounters(il).val
                    .intdat = il

                End With
            End If
        Next


        ' Rows are added in enum order, so a row's position matches the loop order and not the
        ' enum value.
        lstM.ItemsAdd(aulstMdata)
        GetCounters = True
    End Function
End Module
