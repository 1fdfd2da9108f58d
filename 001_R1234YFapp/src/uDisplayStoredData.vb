' Lets the user pick a stored VIN from a list and then either delete all of its records or print
' its saved report. Both public automata run the same states. init clears the form, LAYOUT
' rebuilds the list through DisplayVins and then CtlSetup, USERINPUT handles ESC/OK, and done
' removes the list and starts the next page. A first OK stores the selected VIN in the shared vin
' field and opens a confirmation box; an OK pressed while the box is shown deletes or prints that
' VIN. The two automata share intSts, vin and vinEntryList.
Imports StoreDataModule

Module uDisplayStoredData

    Private Enum STS
        init
        LAYOUT
        USERINPUT
        done
    End Enum
    ''' <summary>
    ''' One state shared by both automata; whichever is entered with mode 1 drives it until done
    ''' sets it to -1.
    ''' </summary>
    Private intSts As STS

    ''' <summary>
    ''' Recreated by DisplayVins on every LAYOUT and added to fMain directly rather than through
    ''' gCtl, so done has to remove and dispose it separately.
    ''' </summary>
    Private vinEntryList As clsLstMobile

    Private aulstMdata() As UDT_LSTCOLITEM

    ''' <summary>
    ''' VIN captured when the confirmation box opens; the confirming OK acts on this value, not on
    ''' whatever the list shows at that moment.
    ''' </summary>
    Private vin As String

    Private Enum CTL
        LBLTITLE
        BTNESC
        BTNOK
        last
    End Enum

    ''' <summary>
    ''' Builds the title, ESC and OK controls through gCtl and styles the list; DisplayVins must run
    ''' first, because this method configures the list object that DisplayVins creates.
    ''' </summary>
    Private Sub CtlSetup(ByVal titleId As IDS)

        'ver 1.0.0  26-09-2007

        app_InitCtls(CTL.last - 1)

        Dim i As Integer = CTL.LBLTITLE

        ''titolo
        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(titleId)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, 38, -1, -1, _
                                    BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, _
                                  BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, _
                                    BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        vinEntryList.Standard = True
        vinEntryList.StandardTextAlignHor = StringAlignment.Center
        vinEntryList.StandardTextAlignVer = StringAlignment.Center
        vinEntryList.BackColor = Color.White
        vinEntryList.ColFrame = Color.Black
        ' A new Font is made on every layout; RemoveVinEntryList disposes it together with the
        ' list.
        vinEntryList.Font = New Font(gstrFontUsed, 16, FontStyle.Bold)
        vinEntryList.ForeColor = Color.Black
        vinEntryList.ColorBackSel = gColBackButton
        vinEntryList.Grid = True
        vinEntryList.HeightItem = 28
        vinEntryList.LeftTextItem = 1
        vinEntryList.Location = New System.Drawing.Point(16, 70)
        vinEntryList.Name = "vinEntryList"
        vinEntryList.ScrollVerticalVisible = True
        vinEntryList.SelectedIndex = -1
        vinEntryList.Size = New System.Drawing.Size(293, 120)
        vinEntryList.Text = ""

        vinEntryList.TopTextItem = 0

        ' Added hidden; the LAYOUT state makes it visible only after all controls are in place.
        vinEntryList.Visible = False

        fMain.SuspendLayout()
        fMain.Controls.Add(vinEntryList)

        For i = CTL.LBLTITLE To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next i

        fMain.ResumeLayout(False)

    End Sub

    ''' <summary>
    ''' Builds a brand-new list with one item per VIN returned by the data store; an empty result
    ''' gives an empty list, on which OK does nothing.
    ''' </summary>
    Private Sub DisplayVins()
        Dim dataStore As DataStoreManager = DatastoreAccess.DataStore
        Dim vins As List(Of String) = dataStore.GetVinEntries
        Dim vinItem As UDT_LSTCOLITEM
        vinEntryList = New clsLstMobile
        ' The loop declares its own vin, so the module's vin field is left untouched here.
        For Each vin As String In vins
            vinItem = New UDT_LSTCOLITEM
            vinItem.des = vin
            vinEntryList.ItemAdd(vinItem, -1)
        Next
    End Sub

    'Used to delete stored data from menu.
    Public Sub uDeleteStoredData_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)

        Dim sTastoSelez As Integer = -1
        Dim sioMsg As IOMSG = -1
        Dim siMsgPar As Integer = -1
        Dim iret As PAG = PAG.init

        ' Mode 1 restarts, mode 2 sets the state from intParam, and mode 3 delivers a
        ' pressed-control index; indices follow this module's CTL, so ESC is 1 and OK is 2 here.
        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = intParam

        If intMode = 3 Then sTastoSelez = intParam
        If intMode = 4 Then
            sioMsg = intParam
            siMsgPar = intOption
        End If

        Dim blnExit As Boolean
        Dim i As Integer

        Do

            blnExit = False

            Application.DoEvents()

            ' Static per method, so each automaton tracks its own last-logged state even though
            ' intSts is shared.
            Static pEn As STS = -2
            If intSts <> pEn Then
                pEn = intSts
                io_DebugString("   #app STS: " & CType(intSts, STS).ToString, False)
            End If

            Select Case intSts

                Case STS.init
                    app_TogliControlli(fMain, False)
                    blnExit = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    DisplayVins()
                    CtlSetup(IDS.SData_Delete_Data_Records)
                    gblnOnChangePag = False
                    vinEntryList.Visible = True
                    ' Starts with the first VIN selected and focused, so OK can act on it without
                    ' any navigation.
                    vinEntryList.SelectedIndex = 0
                    vinEntryList.Focus()
                    intSts = STS.USERINPUT

                Case STS.USERINPUT

                    If sTastoSelez > -1 Then

                        ' While the confirmation box is shown, keys answer the box; otherwise they
                        ' act on the page itself.
                        If gblnMsgBoxView Then
                            Select Case sTastoSelez
                                Case CTL.BTNESC
                                    app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                Case CTL.BTNOK
                                    'User pressed yes from confirm prompt
                                    Dim dataStore As DataStoreManager
                                    dataStore = DataStoreAccess.DataStore
                                    ' Deletes all stored data for the VIN captured at the first
                                    ' OK, then removes the selected row and resets the selection
                                    ' to 0.
                                    dataStore.DeleteData(vin)
                                    vinEntryList.ItemRemove((vinEntryList.SelectedIndex))
                                    app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                    ' Restores the height set in CtlSetup before redrawing.
                                    vinEntryList.Height = 120
                                    vinEntryList.SelectedIndex = 0
                                    vinEntryList.Refresh()
                            End Select

                        Else
                            Select Case sTastoSelez

                                Case CTL.BTNESC

                                    blnExit = True
                                    intSts = STS.done
                                    iret = app_GotoPag(gPagp)


                                Case CTL.BTNOK
                                    ' With no VINs, OK opens no box and vin keeps its earlier
                                    ' value.
                                    If (vinEntryList.Items.Count > 0) Then
                                        Dim vinItem As UDT_LSTCOLITEM = vinEntryList.Items(vinEntryList.SelectedIndex)
                                        vin = vinItem.des
                                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                        Dim txt As String = lng_Gets(IDS.SData_Delete_Data_Records)
                                        txt += vbLf
                                        txt += lng_Gets(IDS.Attention) + vbLf
                                        txt += lng_Gets(IDS.SData_All_records_for_current_VIN_will_be_permanently_deleted) + vbLf
                                        txt += lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire) + vbLf
                                        ' The next key goes to the branch above as long as
                                        ' gblnMsgBoxView reports this box as shown.
                                        app_MsgBox(True, MSGBOXTYP.INFO, txt, -1, False, "")
                                    End If
                            End Select
                        End If
                    End If

                Case STS.done

                    ' The list lives outside gCtl, so it is removed and disposed here before the
                    ' next page starts.
                    RemoveVinEntryList()
                    blnExit = False

                    If gblnMsgBoxView Then
                        app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    End If
                    If gblnPrgBarView Then
                        app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    End If

                    intSts = -1
                    pEn = -2
                    ' intSts -1 and pEn -2 leave the automaton idle until the next mode 1 call;
                    ' iret is the page returned by app_GotoPag on ESC.
                    app_StartPag(gPag, -1, iret)

            End Select
            If Not blnExit Then Exit Do
            sTastoSelez = -1
        Loop

    End Sub

    Public Sub uPrintStoredData_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)

        'ver 1.0.0  26-09-2007

        Dim sTastoSelez As Integer = -1
        Dim sioMsg As IOMSG = -1
        Dim siMsgPar As Integer = -1
        Dim iret As PAG = PAG.init

        If intMode = 1 Then intSts = STS.init

        If intMode = 2 Then intSts = intParam

        If intMode = 3 Then sTastoSelez = intParam

        If intMode = 4 Then
            sioMsg = intParam
            siMsgPar = intOption
        End If


        Dim blnExit As Boolean
        Dim i As Integer

        ''inizio MAIN LOOP automa -------------------------------------
        Do

            blnExit = False

            Application.DoEvents()

            Static pEn As STS = -2
            If intSts <> pEn Then
                pEn = intSts
                io_DebugString("   #app STS: " & CType(intSts, STS).ToString, False)
            End If

            Select Case intSts

                Case STS.init

                    app_TogliControlli(fMain, False)

                    blnExit = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    DisplayVins()
                    CtlSetup(IDS.SData_Print_Data_Record)

                    gblnOnChangePag = False
                    vinEntryList.Visible = True
                    vinEntryList.SelectedIndex = 0
                    vinEntryList.Focus()

                    intSts = STS.USERINPUT

                Case STS.USERINPUT
                    If sTastoSelez > -1 Then

                        If gblnMsgBoxView Then
                            Select Case sTastoSelez
                                Case CTL.BTNESC
                                    app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                Case CTL.BTNOK
                                    ''User pressed yes from confirm prompt
                                    ''Print Data
                                    Dim dataStore As DataStoreManager
                                    dataStore = DataStoreAccess.DataStore
                                    ' Loads the saved report for the VIN captured when the box was
                                    ' opened.
                                    Dim storedReport As ReportData = dataStore.LoadData(vin)
                                    ' IIf returns an Object that is converted to Boolean here;
                                    ' TalvedexMode is True only when gUnitConfiguration equals
                                    ' TALVEDEX.
                                    storedReport.TalvedexMode = IIf(gUnitConfiguration = UNITCONFIGRATION.TALVEDEX, True, False)
                                    PrintStoredReport(storedReport)
                                    app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            End Select

                        Else
                            Select Case sTastoSelez

                                Case CTL.BTNESC

                                    blnExit = True
                                    intSts = STS.done
                                    iret = app_GotoPag(gPagp)


                                Case CTL.BTNOK
                                    ' Same guard as in the delete page: an empty list opens no
                                    ' prompt, so nothing can be printed.
                                    If (vinEntryList.Items.Count > 0) Then
                                        Dim vinItem As UDT_LSTCOLITEM = vinEntryList.Items(vinEntryList.SelectedIndex)
                                        vin = vinItem.des
                                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                        Dim txt As String = lng_Gets(IDS.SData_Print_Data_Record) + vbLf
                                        txt += lng_Gets(IDS.Premere_Ok_per_stampare) + vbLf
                                        txt += lng_Gets(IDS.Press_ESC_to_Quit) + vbLf
                                        app_MsgBox(True, MSGBOXTYP.INFO, txt, -1, True, " ")
                                    End If
                            End Select
                        End If
                    End If

                Case STS.done

                    ' Removal comes first so the list and its font are released before
                    ' app_StartPag builds the next page.
                    RemoveVinEntryList()

                    blnExit = False

                    If gblnMsgBoxView Then
                        app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    End If
                    If gblnPrgBarView Then
                        app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    End If

                    intSts = -1
                    pEn = -2
                    app_StartPag(gPag, -1, iret)

            End Select
            If Not blnExit Then Exit Do
            sTastoSelez = -1
        Loop
        ''end MAIN LOOP automa -------------------------------------------------------
    End Sub


    ''' <summary>
    ''' The warranty code is generated from the loaded report and stored on it before printing, so
    ''' the printout includes it.
    ''' </summary>
    ''' <summary>
    ''' Removes the list, which is added outside gCtl, and releases it with its font; each layout
    ''' makes a new one.
    ''' </summary>
    Private Sub RemoveVinEntryList()
        ' Detached from the form first; the font is read before Dispose because CtlSetup created
        ' it for this list and it is released along with it.
        fMain.Controls.Remove(vinEntryList)
        If vinEntryList IsNot Nothing Then
            Dim listFont As Font = vinEntryList.Font
            vinEntryList.Dispose()
            listFont.Dispose()
        End If
    End Sub

    Private Sub PrintStoredReport(ByVal report As ReportData)

        Dim wc As New WarrantyCode
        report.WarrantyCode = wc.GenerateWarrantyCode(report)
        prn_PrintSavedReport(report, True)

    End Sub



End Module
