' Routes every user input to the handler of the page named by gPag, and reads text files.
' app_OnKey turns a key code into a button index through the gCtl layout maps, then dispatches it
' as AUTOMA.KEYPC. app_BtnClick maps a clicked command label back to the key code for its slot and
' sends it to io_Notify as a keyboard notification. app_LanciaAutoma forwards mode, parameter and
' option to the page's automa routine, but swallows data and key events while gblnOnChangePag is
' set. The two file helpers return a file's text either as one string or as an array of lines.
Option Strict Off
Option Explicit On

Imports System.IO

Imports R1234YFapp.XmlParameters


Partial Module modApp

    ''' <summary>
    ''' While gblnOnChangePag is set, IOMESSAGE and KEYPC calls are dropped and counted: the first
    ''' sets blnEnter, and each later one raises intCount. Calls 1 to 4 leave blnEnter True and
    ''' intCount at 0, 1, 2 and 3, and the fourth clears the flag. Every other mode is dispatched at
    ''' once, even during a page change.
    ''' </summary>
    Public Sub app_LanciaAutoma(Optional ByVal intmode As AUTOMA = AUTOMA.none, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Routine di gestione loop di chiamate, che permette di limitare
        ' la ricorsione, cioè la conseguente saturazione della memoria dello stack. I parametri sono gli stessi
        ' delle chiamate ad automa
        Static blnEnter As Boolean = False
        ' Both statics keep their values between calls, so the counting spans successive events.
        Static intCount As Integer = 0

        If gblnOnChangePag Then
            If intmode = AUTOMA.IOMESSAGE Or intmode = AUTOMA.KEYPC Then
                ' intercetta solo la notifica di dato, con dato aggiornato
                If blnEnter Then
                    intCount += 1
                    If intCount > 2 Then
                        ' The call that clears the flag still exits below, so it is also dropped;
                        ' only the next event reaches the page handler.
                        gblnOnChangePag = False
                    End If
                Else
                    blnEnter = True
                End If
                ' No handler runs for a dropped event, and any data it carried is lost.
                Exit Sub
            End If
        End If

        ' The first call that gets through resets both counters, so the next page change counts
        ' again from zero.
        If blnEnter = True Then
            blnEnter = False
            intCount = 0
        End If

        ' A gPag value with no Case here, or PAG.init, produces no action at all.
        Select Case gPag
            Case PAG.init
            Case PAG.STBY
                wMain.wStby_Automa(intmode, intParam, intOption)
            Case PAG.R00
                wRecupero.wRecupero_Automa(intmode, intParam, intOption)
            Case PAG.S70
                wScaricoOlioManuale.wScaricoOlioManuale_Automa(intmode, intParam, intOption)
            Case PAG.SCA
                wScaricoOlio.wScaricoOlio_Automa(intmode, intParam, intOption)
            Case PAG.AIR
                wAirPurge.wAirPurge_Automa(intmode, intParam, intOption)
            Case PAG.I10
                uLingue.uLingue_Automa(intmode, intParam, intOption)
            Case PAG.I20
                uDataOra.uDataOra_Automa(intmode, intParam, intOption)
            Case PAG.I30
                uMetrica.uMetrica_Automa(intmode, intParam, intOption)
            Case PAG.I50
                uAnagrafica.uAnagrafica_Automa(intmode, intParam, intOption)
            Case PAG.I60
                uAbilitazioni.uAbilitazioni_Automa(intmode, intParam, intOption)
            Case PAG.I70
                uSerialN.uSerialN_Automa(intmode, intParam, intOption)
            Case PAG.I80
                uConfigurations.uConfigurations_Automa(intmode, intParam, intOption)
            Case PAG.I81
                uConfigurationsUserLevel.uConfigurationsUserLevel_Automa(intmode, intParam, intOption)
            Case PAG.I90
                uLanConfig.uLanConfig_Automa(intmode, intParam, intOption)
            Case PAG.D11
                uDbase.wDbase_Automa(intmode, intParam, intOption)
            ' Three database pages share one handler, which receives the same arguments whichever
            ' of them is active.
            Case PAG.D21, PAG.D22, PAG.D23
                uDbaseP.uDbaseP_Automa(intmode, intParam, intOption)
            Case PAG.U10
                wTestPressioni.wTestPressioni_Automa(intmode, intParam, intOption)
            Case PAG.U30
                wTankRefill.wTankRefill_Automa(intmode, intParam, intOption)
            Case PAG.U50
                wTaratureVeloci.wTaratureVeloci_Automa(intmode, intParam, intOption)
            Case PAG.U64
                uReports.uReports_Automa(intmode, intParam, intOption)
            Case PAG.CF0
                wCollaudi.wCollaudi_Automa(intmode, intParam, intOption)
            Case PAG.S50
                wTestElio.wTestElio_Automa(intmode, intParam, intOption)
            Case PAG.S80
                uLogo.uLogo_Automa(intmode, intParam, intOption)
            ' T10, T20, T30, T40 and T70 share one calibration handler; T50 and T60 have their own
            ' below.
            Case PAG.T10, PAG.T20, PAG.T30, PAG.T70, PAG.T40
                wTaratureIO.wTaratureTXX_Automa(intmode, intParam, intOption)
            Case PAG.T50, PAG.T60
                wTaratureTemperatura.wTaratureTemperatura_Automa(intmode, intParam, intOption)
            Case PAG.V00
                wVacuum.wVacuum_Automa(intmode, intParam, intOption)

            Case PAG.U80
                wChangeVacuumOil.wChangeVacuumOil_Automa(intmode, intParam, intOption)


            Case PAG.U90
                wReplaceFilter.wReplaceFilter_Automa(intmode, intParam, intOption)

            Case PAG.C00
                wCarica.wCarica_Automa(intmode, intParam, intOption)
            Case PAG.A00
                wAutomatica.wAutomatica_Automa(intmode, intParam, intOption)
            Case PAG.F00
                wFlush.wFlush_Automa(intmode, intParam, intOption)
            Case PAG.IUP
                wIntroproc.wIntroproc_Automa(intmode, intParam, intOption)
            Case PAG.ESI
                wEsiti.wEsiti_Automa(intmode, intParam, intOption)
            Case PAG.TT0
                wSetTankTare.wSetTankTare_Automa(intmode, intParam, intOption)
            Case PAG.UL0
                wSetUL.wCalUL_Automa(intmode, intParam, intOption)
            Case PAG.PV0
                wPreChargeVacuum.wPreChargeVacuum_Automa(intmode, intParam, intOption)
            Case PAG.VU0
                wVentUnit.wVentUnit_Automa(intmode, intParam, intOption)
            Case PAG.HT0
                wHPPressureTest.wHpPressureTest_Automa(intmode, intParam, intOption)
            Case PAG.CC0
                wCalibrationCheck.wCalibrationCheck_Automa(intmode, intParam, intOption)
            Case PAG.SV0
                wServiceVacuum.wServiceVacuum_Automa(intmode, intParam, intOption)
            Case PAG.SL0
                wServiceLeakTest.wServiceLeakTest_Automa(intmode, intParam, intOption)
            Case PAG.RECUPERO
                ' ReDim without Preserve allocates 124 cleared elements (0 to 123) on every event
                ' for this page, not only when the page is entered; the same applies to the next
                ' four pages.
                ReDim aKeySelected(123)
                wwRecovery.wwRecovery_Automa(intmode, intParam, intOption)
            Case PAG.CARICA
                ReDim aKeySelected(123)
                wwCharge.wwCharge_Automa(intmode, intParam, intOption)
            Case PAG.VUOTO
                ReDim aKeySelected(123)
                wwVacuum.wwVacuum_Automa(intmode, intParam, intOption)
            Case PAG.AUTOMATICA
                ReDim aKeySelected(123)
                wwAutomatic.wwAutomatic_Automa(intmode, intParam, intOption)
            Case PAG.FLUSHING
                ReDim aKeySelected(123)
                wwFlushing.wwFlushing_Automa(intmode, intParam, intOption)
            Case PAG.INSTALL
                wwInstall.wwInstall_Automa(intmode, intParam, intOption)

            Case PAG.PRODUCTIONTEST
                wwProductionTest.wwProductionTest_Automa(intmode, intParam, intOption)


            ' Every menu page except MENUWIFITEST goes to the same uMenu routine, with the active
            ' menu still given by gPag.
            Case PAG.MENUMAIN
                uMenu.wMenu_Automa(intmode, intParam, intOption)
            Case PAG.MENUFUNCTIONS
                uMenu.wMenu_Automa(intmode, intParam, intOption)
            Case PAG.MENUUPDATE
                uMenu.wMenu_Automa(intmode, intParam, intOption)
            Case PAG.MENURRR
                uMenu.wMenu_Automa(intmode, intParam, intOption)
            Case PAG.MENUREPORTS
                uMenu.wMenu_Automa(intmode, intParam, intOption)
            Case PAG.MENUSETUP
                uMenu.wMenu_Automa(intmode, intParam, intOption)
            Case PAG.MENUSERVICE
                uMenu.wMenu_Automa(intmode, intParam, intOption)
            Case PAG.MENUTARATURE
                uMenu.wMenu_Automa(intmode, intParam, intOption)
            Case PAG.MENUPRODUCTION
                uMenu.wMenu_Automa(intmode, intParam, intOption)
            Case PAG.MENUDBASE
                uMenu.wMenu_Automa(intmode, intParam, intOption)
            Case PAG.MENUETHERNET
                uMenu.wMenu_Automa(intmode, intParam, intOption)
            Case PAG.MENUBLUETOOTH
                uMenu.wMenu_Automa(intmode, intParam, intOption)
            Case PAG.MENUWIFI
                uMenu.wMenu_Automa(intmode, intParam, intOption)
            Case PAG.MENUSTOREDATA
                uMenu.wMenu_Automa(intmode, intParam, intOption)
            Case PAG.MENUNETWORKINFO
                uMenu.wMenu_Automa(intmode, intParam, intOption)
            ' The Wi-Fi test entry is the only menu value with its own handler.
            Case PAG.MENUWIFITEST
                uWiFiTest.uWiFiTest_Automa(intmode, intParam, intOption)
            Case PAG.MENUDBPERSONALE
                uMenu.wMenu_Automa(intmode, intParam, intOption)

            Case PAG.MARKET
                uMarket.uMarket_Automa(intmode, intParam, intOption)

            Case PAG.INSTALLVALIDATION
                wInstallValidation.wInstallValidation_Automa(intmode, intParam, intOption)

            Case PAG.BOARDTEST
                wBoardTest.wBoardTest_Automa(intmode, intParam, intOption)

            Case PAG.PRINTERTEST
                wPrinterTest.wPrinterTest_Automa(intmode, intParam, intOption)

            Case PAG.OUTTEST
                wTestOut.wTestOut_Automa(intmode, intParam, intOption)

            Case PAG.INTEST
                wTestIn.wTestIn_Automa(intmode, intParam, intOption)

            Case PAG.VERSION
                uVersioni.uVersioni_Automa(intmode, intParam, intOption)

            Case PAG.MANUALAIRPURGE
                wManualAirPurge.wManualAirPurge_Automa(intmode, intParam, intOption)

            Case PAG.COUNTERS
                uContatori.uContatori_Automa(intmode, intParam, intOption)

            Case PAG.GESTIONEREFRIGERANTE
                uGestioneRefrigerante.uGestioneRefrigerante_Automa(intmode, intParam, intOption)

            Case PAG.KEYPAD
                uKeypad.uKeypad_Automa(intmode, intParam, intOption)

            Case PAG.DISPLAY
                uDisplay.uDisplay_Automa(intmode, intParam, intOption)

            Case PAG.SERVICEDISPLAY
                wServiceDisplay.wServiceDisplay_Automa(intmode, intParam, intOption)

            Case PAG.BRAND
                uBrand.uBrand_Automa(intmode, intParam, intOption)

            Case PAG.LAN_INFO
                uLanInfo.uLanInfo_Automa(intmode, intParam, intOption)


            Case PAG.WIFI_INFO
                uWiFiInfo.uWiFiInfo_Automa(intmode, intParam, intOption)


            Case PAG.WIFI_SIGNAL_STRENGHT
                uWiFiSignalStrenght.uWiFiSignalStrenght_Automa(intmode, intParam, intOption)

            Case PAG.BACKLIGHT
                uBackLight.wBackLight_Automa(intmode, intParam, intOption)


            Case PAG.SNAPSHOT
                wSnapshot.wSnapshot_Automa(intmode, intParam, intOption)

            Case PAG.LEGAL
                uLegal.uLegal_Automa(intmode, intParam, intOption)

            Case PAG.INITPAGE
                uInitPage.wInitPage_Automa(intmode, intParam, intOption)

            Case PAG.HOSEFLUSH
                wHoseFlush.wHoseFlush_Automa(intmode, intParam, intOption)

            Case PAG.T80

                wTaraturaRPM.wTaraturaRPM_Automa(intmode, intParam, intOption)

            Case PAG.ADJUST_TANKFILL
                uAdjustTankFill.uAdjust_TankFill_Automa(intmode, intParam, intOption)

            Case PAG.TUVPOWERONLEAKTEST
                wTUVPowerOnLeakTest.wTUVPowerOnLeakTest_Automa(intmode, intParam, intOption)


            Case PAG.TUVFILTERLEAKCHECK
                wTUVFilterLeakCheck.wTUVFilterLeakCheck_Automa(intmode, intParam, intOption)

            Case PAG.GASANALYSER
                wGasAnalyser.wGasAnalyser_Automa(intmode, intParam, intOption)

            Case PAG.TUVPRESSUREDECAYLEAKCHECK
                wTUVPressureDeacyLeakCheck.wTUVPressureDeacyLeakCheck_Automa(intmode, intParam, intOption)


            Case PAG.VDAPRESSURETEST
                wVDAPressureTest.wVDAPressureTest_Automa(intmode, intParam, intOption)

            Case PAG.OILINJECTTEST
                wOilInjectTest.wOilInjectTest_Automa(intmode, intParam, intOption)

            Case PAG.STARTUPHOSECLEARING
                wStartupHoseClearing.wStartupHoseClearing_Automa(intmode, intParam, intOption)

            Case PAG.PRODUCTIONTESTLIST
                wProductionTestList.wProductionTestList_Automa(intmode, intParam, intOption)

            Case PAG.BLUETOOTH
                uBT.uBT_Automa(intmode, intParam, intOption)

                '**** Access Point page
            Case PAG.WIFI
                uWiFi.uWiFi_Automa(intmode, intParam, intOption)

            Case PAG.ASANET
                uAsanet.uAsanet_Automa(intmode, intParam, intOption)

            Case PAG.NEWOPERATOR
                uOperator.uOperator_Automa(intmode, intParam, intOption)


            Case PAG.SELOPERATOR
                uSelOperator.uSelOperatore_Automa(intmode, intParam, intOption)


            Case PAG.PRINTDATA
                uDisplayStoredData.uPrintStoredData_Automa(intmode, intParam, intOption)

            ' Printing and deleting stored data use two entry points in the same module.
            Case PAG.DELETEDATA
                uDisplayStoredData.uDeleteStoredData_Automa(intmode, intParam, intOption)

            Case PAG.COWO_CFG
                uCoWoConfig.uCoWoConfig_Automa(intmode, intParam, intOption)
            Case PAG.COWO
                uCoWo.uCoWo_Automa(intmode, intParam, intOption)

        End Select

    End Sub



    ''' <summary>
    ''' The result intButton is a button index or key code; -1 means nothing is dispatched. The only
    ''' case that returns early is Tab.
    ''' </summary>
    Public Sub app_OnKey(ByVal intKey As Integer)
        ' Gestione dei tasti.
        ' Qui vengono controllate le positioni delle label di comando
        ' per vedere se sono attive oppure no

        Dim intButton As Integer = -1
        Dim keyCompare As Integer

        ' o devono essere entrambe down oppure entrambe up altrimenti errore
        If intKey <> gLastKeyDown Then
            ' If the key now reported differs from the last key pressed, and that key was Enter,
            ' Enter is used instead. A press of Enter followed by another key's report therefore
            ' still acts as Enter.
            If gLastKeyDown = Keys.Enter Then
                intKey = gLastKeyDown
            End If
        End If

        ' The key kept here, after the Enter substitution, is what the KEYPAD page receives below.
        keyCompare = intKey

        ' Routine generiche di riorientamento del tasto inviato
        ' in funzione della riconfigurazione asincrona del layout (quindi della
        ' posizione fisica dei comandi), nella struttura gCtl
        ' (vedere inizializzazione con he.init(i,0,FRM.<pagina>) e voci di menu
        Select Case intKey
            ' Tab is ignored on every page, including KEYPAD, because the Sub exits before the
            ' keypad override.
            Case Keys.Tab
                intButton = -1
                Exit Sub
            Case Keys.Escape
                ' The comparisons run left to right, so this tests (gintProductionTest >= 0) =
                ' True. With a production test running, Escape also raises the user-abort flag.
                If gintProductionTest >= 0 = True Then
                    gblnAbortUser = True
                End If

                ' Slot 0 of the horizontal map holds the Escape button. A negative entry leaves
                ' intButton at -1.
                If gCtl.MapidBtnHor(0) > -1 Then
                    intButton = gCtl.MapidBtnHor(0)
                    ' Se è invisibile, esegue il tasto sottostante
                    If intButton < gCtl.Ctl.Length Then
                        If gCtl.Ctl(intButton).evnSet = False Then
                            intButton = -1
                        End If
                    Else
                        intButton = -1
                    End If
                End If
            Case Keys.Enter
                ' Enter uses horizontal slot 1, with the same bounds and evnSet checks as Escape.
                If gCtl.MapidBtnHor(1) > -1 Then
                    intButton = gCtl.MapidBtnHor(1)
                    ' Se è invisibile, esegue il tasto sottostante
                    If intButton < gCtl.Ctl.Length Then
                        If gCtl.Ctl(intButton).evnSet = False Then
                            intButton = -1
                        End If
                    Else
                        intButton = -1
                    End If
                End If
            Case Keys.D1 To Keys.D9
                ' With gblnOpenAllKeys the raw key code is passed on, instead of a slot index.
                If gblnOpenAllKeys Then
                    intButton = intKey
                Else
                    '69->4
                    intButton = intKey - Keys.D1
                    ' intButton becomes the zero-based position, so D1 gives 0 and D5 gives 4. If
                    ' MapidBtnVer at that position is not negative and the position is within
                    ' gCtl.Ctl, the position itself, not the id stored in the map, is dispatched.
                    If gCtl.MapidBtnVer(intButton) > -1 Then
                        If intButton < gCtl.Ctl.Length Then
                            If gCtl.Ctl(intButton).evnSet = True Then
                                ' default
                            End If
                        Else
                            intButton = -1
                        End If
                    Else
                        intButton = -1
                    End If
                End If

            Case Keys.F1 To Keys.F7
                ' F7 during a production test ends the test, in one of three ways that depend on
                ' the page; F1 to F6, or F7 outside a test, pass through unchanged.
                If gintProductionTest >= 0 And intKey = Keys.F7 Then
                    Select Case gPag
                        ' On these pages F7 is sent as the Escape button, horizontal slot 0, and
                        ' both abort and exit-test flags are raised.
                        Case PAG.I70, PAG.I20, PAG.MANUALAIRPURGE, PAG.SERVICEDISPLAY
                            'passa da D7 a D1
                            intButton = gCtl.MapidBtnHor(0)
                            gblnAbortUser = True
                            gblnExitProductionTest = True
                        ' The keypad keeps F7 as a plain key.
                        Case PAG.KEYPAD
                            'nessuna modifica
                            intButton = intKey

                        Case Else
                            ' On every other page F7 is dispatched as F8 and also reported to
                            ' io_Notify as a user event.
                            intButton = Keys.F8
                            gblnAbortUser = True
                            gblnExitProductionTest = True
                            io_Notify(IONOTIFY.USER, 0, 0, 0)

                    End Select

                Else
                    intButton = intKey
                End If

            ' F8 always raises the user-abort flag and notifies io_Notify, whether or not a
            ' production test is running.
            Case Keys.F8
                intButton = intKey
                gblnAbortUser = True
                io_Notify(IONOTIFY.USER, 0, 0, 0)

            Case Keys.F9 To Keys.F12
                intButton = intKey

            ' This range covers the four arrow keys, which are passed through as key codes.
            Case Keys.Left To Keys.Down
                intButton = intKey
        End Select


        ' On the keypad every key except Tab dispatches the key itself, including keys that
        ' matched no Case above and so had left intButton at -1.
        If gPag = PAG.KEYPAD Then
            intButton = keyCompare
        End If

        ' Only a non-negative result reaches the page automa.
        If intButton > -1 Then
            app_LanciaAutoma(AUTOMA.KEYPC, intButton, -1)
        End If
    End Sub
    ''' <summary>
    ''' The clicked label's Tag is taken as its control id and searched for in the horizontal map,
    ''' then in the vertical map. Its slot becomes the key code that app_OnKey expects, so a click
    ''' and a key press follow the same path.
    ''' </summary>
    Public Sub app_BtnClick(ByVal sender As Object, ByVal e As EventArgs)
        ' Analogo del vb6, reroute degli eventi click delle label comando
        ' con valutazione del tasto corrispondente, per fare agire dpCommandProcess
        Dim intId As Integer
        Dim intKeycode As Integer
        Dim intCont As Integer

        ' Nella versione .NET gli oggetti dentro layer devono gestishe il keycode in un modo leggermente diverso dal VB6
        intId = CType(sender, clsLblMobile).Tag

        ' Solo se l'evento deriva da un tasto evidenziato: in processing di codice, per evitare loop,
        ' questo flag viene messo externKeypressed = false
        If gblnInternalButton Then Exit Sub


        ' -1 marks that the clicked label occupies no command slot, so nothing is sent.
        intKeycode = -1

        ' Verifica che vi sia una hotlabel alle spalle della icolabel cliccata.
        ' A seconda se essa è equivalente a uno dei tasti ENTER o ESCAPE, marca il flag intKeycode
        For intCont = 0 To gCtl.MapidBtnHor.Length - 1
            ' A match in slot 0 gives Escape and in slot 1 gives Enter. A match in any other
            ' horizontal slot ends this search with -1, so the vertical map is searched next.
            If intId = gCtl.MapidBtnHor(intCont) Then
                Select Case intCont
                    Case 0
                        intKeycode = Keys.Escape
                    Case 1
                        intKeycode = Keys.Enter
                End Select
                Exit For
            End If

        Next

        If intKeycode = -1 Then
            ' Cerca tra i tasti funzione
            For intCont = 0 To gCtl.MapidBtnVer.Length - 1
                If intId = gCtl.MapidBtnVer(intCont) Then
                    ' Vertical slot n becomes key D1 + n, for example slot 2 gives D3; app_OnKey
                    ' reverses this by subtracting Keys.D1.
                    intKeycode = Keys.D1 + intCont
                    Exit For
                End If
            Next


        End If

        If intKeycode > -1 Then
            ' The click is sent as a keyboard notification with the derived key code, not handed
            ' to app_OnKey directly.
            io_Notify(IONOTIFY.KEYB, intKeycode, 0, 0)
        End If


    End Sub
    ''' <summary>
    ''' The function returns "" when the file does not exist, and also for an empty file.
    ''' </summary>
    Public Function app_ReadTextFile(ByVal strF As String, Optional ByVal blnWithCrlf As Boolean = True) As String

        ' Routine di lettura del contenuto di un file
        ' Aggiunge al file che legge il CrLf

        Dim objStream As StreamReader
        Dim strAtt As String

        strAtt = ""
        ' The return value is set to the empty string first, so the early Exit Function below
        ' returns "".
        app_ReadTextFile = strAtt


        If File.Exists(strF) = False Then
            Exit Function
        End If

        objStream = File.OpenText(strF)

        Do While objStream.Peek() >= 0
            ' ReadLine removes each line ending, whether CrLf, Lf or Cr, and vbCrLf is added back
            ' when blnWithCrlf is True. The last line therefore always ends with CrLf, and with
            ' False the lines are joined with no separator.
            strAtt &= objStream.ReadLine & IIf(blnWithCrlf, vbCrLf, "")
        Loop

        objStream.Close()

        Return strAtt

    End Function
    ''' <summary>
    ''' Returns -1 when the file is missing, otherwise the number of lines read. The lines go into
    ''' astr from index 0 upward.
    ''' </summary>
    Public Function app_ReadTextFileInLines(ByVal strF As String, ByRef astr() As String) As Integer

        ' **** Routine di lettura del contenuto di un file, ma 
        ' **** gestendolo for righe consecutive di stringa
        ' **** N.B. Le righe verranno inserite a partire dal pimo elemento utile dell'array,
        ' **** non residuali ad altri dati.

        Dim objStream As StreamReader
        Dim intRows As Integer
        Dim strAtt As String
        Dim intRC As Integer

        ' -1 is kept as the missing-file result, unlike the count of 0 that an empty file gives.
        intRC = -1

        If File.Exists(strF) = False Then
            Return intRC
        End If

        intRows = 0

        objStream = File.OpenText(strF)

        Do While objStream.Peek() >= 0
            strAtt = objStream.ReadLine

            ' The array grows by one element per line, so it ends with exactly intRows elements
            ' and any older elements past that are dropped. For an empty file there is no ReDim,
            ' so astr keeps its previous contents while 0 is returned.
            ReDim Preserve astr(intRows)
            astr(intRows) = strAtt
            intRows += 1
        Loop

        objStream.Close()

        ' The count equals the upper bound of astr plus one whenever at least one line was read.
        intRC = intRows

        Return intRC
    End Function

End Module
