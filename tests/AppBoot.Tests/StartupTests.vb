Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports R1234YFapp

''' <summary>
''' The start-up jobs S01-S08: the program's own boot on the unit 001 ships, keys as the
''' keypad sends them.
''' </summary>
Public Class StartupTests

    ''' <summary>
    ''' Relative path shared by the setup helpers and S03, which reads the SERVICE section's
    ''' Unitstatus back from the same file after the EULA and install pages.
    ''' </summary>
    Private Const APPINI As String = "NANDFlash/ac/R1234YFapp.ini"

    ''' <summary>A unit still at the factory (status INIT) whose production test is done: boot goes to standby.</summary>
    Private Shared Sub AtFactory(ByVal u As BootUnit)
        ' Both writes land before BootUnit boots, so only the files decide the start. S01, S05's
        ' cylinder test and S06-S08 reuse this setup to reach standby.
        u.SetKey(APPINI, "Unitstatus", "1")
        ' Only the file's presence matters; it is written empty.
        File.WriteAllText(u.Host("NANDFlash/ac/R1234YF_prod.ini"), "")
    End Sub

    ''' <summary>A user's unit (after EULA and install) that left the factory the given days ago, not activated.</summary>
    Private Shared Function UserUnit(ByVal daysAgo As Integer) As Action(Of BootUnit)
        ' A lambda is returned so a test can pass UserUnit(n) straight to BootUnit, or call it
        ' inside a larger setup, as the TUV test does with UserUnit(10)(u).
        Return Sub(u)
                   u.SetKey(APPINI, "Unitstatus", CStr(GUNITSTATUS.USER))
                   ' The factory date is backdated from now. With 10 days S04 expects "20" days
                   ' remaining, a trial of 30 days counted from this date; 40 days lies past it.
                   Dim f As Date = Now.AddDays(-daysAgo)
                   ' Space-separated fields in the order year, month, 0, day, hour, minute, 0, 0.
                   ' S03 only checks that the value the program writes starts with the current
                   ' year and a space.
                   u.SetKey("eeprom.txt", "factory_time", String.Format("{0} {1} 0 {2} {3} {4} 0 0", f.Year, f.Month, f.Day, f.Hour, f.Minute))
               End Sub
    End Function

    ''' <summary>
    ''' Reads eeprom.txt as key=value lines and returns the text after the first '=' of the first
    ''' line starting with "key=". For example "product_registered=0" gives "0".
    ''' </summary>
    Private Shared Function EepromKey(ByVal u As BootUnit, ByVal key As String) As String
        For Each l In File.ReadAllLines(u.Host("eeprom.txt"))
            If l.StartsWith(key & "=") Then Return l.Substring(key.Length + 1)
        Next
        ' A missing key gives "", which fails both S03 checks that use this helper.
        Return ""
    End Function

    ''' <summary>
    ''' True only on the init page in its activation mode. It serves as a WaitFor condition and, in
    ''' the expired-trial test, as a direct check after a fixed pause.
    ''' </summary>
    Private Shared Function ActivationPage() As Boolean
        Return gPag = PAG.INITPAGE AndAlso uInitPage.gInitPageMode = uInitPage.INITPAGEMODE.ACTIVATION
    End Function

    ''' <summary>
    ''' Depth-first search for a visible control whose Text equals the given text exactly. The
    ''' recursion only descends through visible controls, so a hidden parent hides its whole
    ''' subtree.
    ''' </summary>
    Private Shared Function ShowsText(ByVal c As Control, ByVal text As String) As Boolean
        For Each x As Control In c.Controls
            If x.Visible AndAlso (x.Text = text OrElse ShowsText(x, text)) Then Return True
        Next
        Return False
    End Function

    <Fact>
    Public Sub S01_BootBringsTheUnitUp()
        Using b As New BootUnit(AddressOf AtFactory)
            Assert.True(b.InStandby())
            Assert.True(gblnIoOk)
            Assert.Equal("A15001001EU", gstrSerialNumber)
            Assert.Equal("Ok", lng_Gets(IDS.Ok))
            ' WaitFor polls because the ADC value arrives after standby is reached. The float is
            ' compared exactly with 10.0.
            Assert.True(b.WaitFor(Function() gauAdc(ADCVAL.B1_REFRIGERANTE).s = 10.0F), "tank weight from sensors.txt")
            Assert.True(File.Exists(b.Host("Server/unitinfo.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub S02_ChecksumErrorOpensCalibrationsThenShutsDown()
        ' The appended line changes the calibration file's contents, so its checksum no longer
        ' matches and boot stops on the CHKERROR init page.
        Using b As New BootUnit(Sub(u) File.AppendAllText(u.Host("NANDFlash/ac/R1234YF_gz.ini"), "T1_AMBIENT = 0;1" & vbCrLf))
            Assert.True(b.WaitFor(Function() gPag = PAG.INITPAGE AndAlso uInitPage.gInitPageMode = uInitPage.INITPAGEMODE.CHKERROR))
            b.Press(Keys.Escape)
            Assert.True(b.WaitFor(Function() gPag = PAG.MENUTARATURE), "calibrations, no password")
            b.Press(Keys.Escape)
            ' AndAlso keeps fSplash from being read before the splash form exists; the wait here
            ' allows 20 against the default.
            Assert.True(b.WaitFor(Function() fSplash IsNot Nothing AndAlso fSplash.lblMsg.Text = "ERROR_CHKSUM", 20), "reason on the splash")
            Assert.True(b.Ended(40))
        End Using
    End Sub

    <Fact>
    Public Sub S03_EulaAndInstallMakeAUserUnit()
        Using b As New BootUnit()
            ' The first-boot pages in the order they must appear. Each is awaited before Enter, so
            ' a key can't reach the previous page. The lambda captures p, which is safe because
            ' WaitFor returns before p changes.
            For Each p In {PAG.I10, PAG.INITPAGE, PAG.I30, PAG.I20, PAG.INSTALLVALIDATION, PAG.ADJUST_TANKFILL}
                Assert.True(b.WaitFor(Function() gPag = p), p.ToString)
                b.Press(Keys.Enter)
            Next
            Assert.True(b.WaitFor(Function() gPag = PAG.U30))
            ' On U30, F8 and then Escape lead to the activation page; the following asserts check
            ' what the install stored.
            b.Press(Keys.F8)
            b.Press(Keys.Escape)
            Assert.True(b.WaitFor(AddressOf ActivationPage))
            Assert.Equal(CStr(GUNITSTATUS.USER), app_ReadIni(b.Host(APPINI), "SERVICE", "Unitstatus"))
            Assert.StartsWith(Now.Year & " ", EepromKey(b, "factory_time"))
            Assert.Equal("0", EepromKey(b, "product_registered"))
            ' Remind me later: within its trial the unit goes on to standby.
            b.Press(Keys.Escape)
            b.Press(Keys.Enter)
            Assert.True(b.InStandby())
        End Using
    End Sub

    <Fact>
    Public Sub S04_TrialDaysShownAndActivationCodeRefused()
        Using b As New BootUnit(UserUnit(10))
            Assert.True(b.WaitFor(AddressOf ActivationPage))
            ' Passing the box's text as the message shows what appeared if the days count differs.
            Assert.True(b.WaitFor(Function() b.MsgBoxText().Contains("20 " & lng_Gets(IDS.days_remaining))), b.MsgBoxText())
            b.Press(Keys.Enter)
            Assert.True(b.WaitFor(Function() b.MsgBoxText().Contains(lng_Gets(IDS.Activation_Process))))
            b.Press(Keys.Enter)
            Assert.True(b.WaitFor(Function() TypeOf fMain.ActiveControl Is clsEditMobile), "code box")
            ' The code box is filled through b.UI. Returning 0 only fits the Function it takes.
            b.UI(Function()
                     fMain.ActiveControl.Text = "1234-5678-9012"
                     Return 0
                 End Function)
            b.Press(Keys.Enter)
            Assert.True(b.WaitFor(Function() b.MsgBoxText().Contains(lng_Gets(IDS.Registration_Code_Invalid))), b.MsgBoxText())
            ' The refusal hides itself, so the panel going invisible is awaited before reading the
            ' EEPROM flag.
            Assert.True(b.WaitFor(Function() Not fMain.pnlMsgBox.Visible), "the message goes after 2 s")
            Dim registered As Boolean
            ' The flag comes back through the ByRef argument.
            eepromIsProductRegistered(registered)
            Assert.False(registered)
            Assert.False(gblnUnitACActivated)
            ' Remind me later: the trial goes on to standby.
            b.Press(Keys.Escape)
            b.Press(Keys.Enter)
            Assert.True(b.InStandby(), "standby after the reminder: " & gPag.ToString & " " & b.MsgBoxText())
        End Using
    End Sub

    <Fact>
    Public Sub S04_ExpiredTrialKeepsTheActivationPage()
        Using b As New BootUnit(UserUnit(40))
            Assert.True(b.WaitFor(AddressOf ActivationPage))
            b.Press(Keys.Escape)
            b.Press(Keys.Enter)
            ' The page must still be there after the reminder, so the test waits a fixed 3 s and
            ' checks once rather than polling for a change.
            Threading.Thread.Sleep(3000)
            Assert.True(ActivationPage(), gPag.ToString)
            Assert.Contains(lng_Gets(IDS.days_remaining), b.MsgBoxText())
            Assert.False(gblnUnitACActivated)
        End Using
    End Sub

    <Fact>
    Public Sub S05_FullCylinderAtStartupTestLeadsToHoseClearing()
        Using b As New BootUnit(Sub(u)
                                    AtFactory(u)
                                    ' 7: wMain's Errori.err_startup_cylinderfull
                                    File.AppendAllText(u.Host("sensors.txt"), "startup_warnings=7" & vbLf)
                                End Sub)
            ' The full cylinder reported: hose clearing, which asks for the hoses off (OK), then standby.
            Assert.True(b.WaitFor(Function() gPag = PAG.STARTUPHOSECLEARING AndAlso gblnMsgBoxView), gPag.ToString & " " & gPagp.ToString)
            ' Enter answers the request to take the hoses off.
            b.Press(Keys.Enter)
            Assert.True(b.InStandby())
        End Using
    End Sub

    <Fact>
    Public Sub S05_TuvModeRunsTheFilterLeakCheckAtStart()
        Const VALUES As String = "NANDFlash/ac/R1234YF_values.ini"
        Using b As New BootUnit(Sub(u)
                                    UserUnit(10)(u)
                                    ' Values in this file are written with two decimals, matching
                                    ' the "0.00" form checked at the end.
                                    u.SetKey(VALUES, "bTUVmode", "1.00")
                                    u.SetKey(VALUES, "fTUVflag", "1.00")
                                End Sub)
            ' Remind me later: within its trial the unit goes on with its start-up checks.
            Assert.True(b.WaitFor(AddressOf ActivationPage))
            b.Press(Keys.Escape)
            b.Press(Keys.Enter)
            ' The filter holds its pressure: the check asks nothing, clears the flag and ends in standby.
            Assert.True(b.WaitFor(Function() gPag = PAG.TUVFILTERLEAKCHECK), gPag.ToString)
            Assert.True(b.InStandby(), gPag.ToString & " " & b.MsgBoxText())
            ' Contains on the array of lines needs a whole line equal to "fTUVflag=0.00".
            Assert.Contains("fTUVflag=0.00", File.ReadAllLines(b.Host(VALUES)))
        End Using
    End Sub

    <Fact>
    Public Sub S06_StandbyShowsTheTankAndItsKeysOpenTheirPages()
        Using b As New BootUnit(AddressOf AtFactory)
            Assert.True(b.InStandby())
            ' The 10.0 kg from the sensors is shown with three decimals.
            Assert.True(b.WaitFor(Function() ShowsText(fMain, "10.000")), "tank kg")
            b.Press(Keys.F7)
            Assert.True(b.WaitFor(Function() gPag = PAG.MENUMAIN))
            b.Press(Keys.Escape)
            Assert.True(b.InStandby())
            b.Press(Keys.F3)
            ' F3 opens IUP with RECUPERO as the previous page, gPagp.
            Assert.True(b.WaitFor(Function() gPag = PAG.IUP AndAlso gPagp = PAG.RECUPERO), gPag.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub S07_DebugExitClosesTheProgram()
        Using b As New BootUnit(AddressOf AtFactory)
            Assert.True(b.InStandby())
            b.TapLogo()
            Assert.True(b.Answer(DialogResult.OK), "Uscita")
            Assert.True(b.Ended(20))
            ' Exiting from the logo's dialog must record a normal shutdown, not an error.
            Assert.Equal(SHUTDOWN.NORMAL, gShutDown)
        End Using
    End Sub

    <Fact>
    Public Sub S08_CtrlF1SavesTheStandbyOnTheSdCard()
        Using b As New BootUnit(AddressOf AtFactory)
            Assert.True(b.InStandby())
            Assert.True(b.WaitFor(Function() ShowsText(fMain, "10.000")))
            ' Ctrl+F1 is sent as one combined Keys value.
            b.Press(Keys.Control Or Keys.F1)
            Assert.True(b.Answer(DialogResult.OK), "saved image")
            ' Using releases the bitmap so the file is not held after the check.
            Using jpg As New Bitmap(b.Host("SDMemory/STBY.jpg"))
                Dim bright As Integer = 0
                ' Every second pixel in each direction is sampled, a quarter of the image; a
                ' 320×240 picture would give 160×120 = 19,200 samples.
                For x = 0 To jpg.Width - 1 Step 2
                    For y = 0 To jpg.Height - 1 Step 2
                        If jpg.GetPixel(x, y).GetBrightness() > 0.5 Then bright += 1
                    Next
                Next
                ' More than 50 samples brighter than 0.5 counts as the standby's light texts being
                ' captured rather than a blank image.
                Assert.True(bright > 50, "the standby's white texts are in the picture")
            End Using
        End Using
    End Sub
End Class
