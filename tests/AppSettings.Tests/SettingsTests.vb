Imports System.Windows.Forms
Imports R1234YFapp
Imports IDS = R1234YFapp.modLingue.IDS

' Settings pages (T01-T12), opened from Settings with the keypad as a user does (a list row by a tap on the
' touch screen); a change is read back from the unit's files the way the next start reads them; each test
' puts the unit back as it found it.
Public Class SettingsTests

    ' Settings, then the entry with this label.
    Private Shared Sub Settings(ByVal label As IDS)
        Menu(0)
        Station.WaitPage(PAG.MENUSETUP)
        Entry(label)
    End Sub

    ' The menu entries shown, by their place (digit keys 1 to 6).
    Private Shared Function Places() As String()
        Dim t(5) As String
        For i As Integer = 0 To Math.Min(5, gCtl.Ctl.Length - 1)
            Dim c As Control = gCtl.Ctl(i).ctl
            t(i) = If(c IsNot Nothing AndAlso c.Visible, c.Text, "")
        Next
        Return t
    End Function

    ' On the menu shown: the entry with this label (Left to the menu's first screen, then Right screen by screen).
    Private Shared Sub Entry(ByVal label As IDS)
        Dim text As String = lng_Gets(label)
        Station.Wait(Function() False, 0.5)
        For i As Integer = 1 To 4
            Station.Press(Keys.Left)
        Next
        For p As Integer = 0 To 6
            Dim place As Integer = Array.IndexOf(Places(), text)
            If place >= 0 Then
                Station.Press(Keys.D1 + place)
                Return
            End If
            Station.Press(Keys.Right)
        Next
        Throw New Exception("no menu entry " & text & ": " & Station.Shown())
    End Sub

    ' A tap on a row of the list shown (the unit's touch screen).
    Private Shared Sub Tap(ByVal row As Integer)
        For Each c As Control In fMain.Controls
            If TypeOf c Is clsLstMobile AndAlso c.Visible Then
                Dim l As clsLstMobile = CType(c, clsLstMobile)
                Dim e As New MouseEventArgs(MouseButtons.Left, 1, 10, row * l.HeightItem + l.HeightItem \ 2, 0)
                GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(l, {e})
            End If
        Next
    End Sub

    Private Shared Sub Pause(ByVal seconds As Double)
        Station.Wait(Function() False, seconds)
    End Sub

    ' Esc until the page is left (a page keeps its buttons off while it prints or scans).
    Private Shared Sub Leave(ByVal page As PAG, ByVal back As PAG)
        For i As Integer = 1 To 15
            If gPag <> page Then Exit For
            Station.Press(Keys.Escape)
            Pause(1.5)
        Next
        Station.WaitPage(back)
    End Sub

    Private Shared Function AppIni(ByVal section As String, ByVal key As String) As String
        Return app_ReadIni(gstrNfIni, section, key)
    End Function

    Private Shared Function Values(ByVal key As String) As String
        For Each l In IO.File.ReadAllLines(Station.Host("NANDFlash/ac/R1234YF_values.ini"))
            If l.StartsWith(key & "=") Then Return l.Substring(key.Length + 1)
        Next
        Return Nothing
    End Function

    Private Shared Function Setup(ByVal v As IOSETUPVAL) As Single
        Dim f As Single
        io_GetData(TYPEDATA.VALUE, v, f)
        Return f
    End Function

    ' The message box's last text (it stays in its labels when the box closes).
    Private Shared Function Msg() As String
        Return fMain.lblMsgBox.Text & vbLf & fMain.lblMsgBox0.Text
    End Function

    ' T01: Language lists the languages whose strings lie in the app's folder; OK saves the one tapped,
    ' loads its strings and sets the printer's code page for it.
    <Fact>
    Public Sub T01_Language()
        Station.Run(Sub()
                        Dim en As String = Station.Host("NANDFlash/ac/EN.dll")
                        IO.File.WriteAllText(Station.Host("NANDFlash/ac/RU.dll"), IO.File.ReadAllText(en).Replace("=Selezionare lingua" & vbLf, "=Vyberite yazyk" & vbLf))
                        Try
                            Settings(IDS.Selezione_lingue)
                            Station.WaitPage(PAG.I10)
                            Tap(1) ' EN, RU in LNGG order
                            Station.Press(Keys.Enter)
                            Station.WaitPage(PAG.MENUSETUP)
                            Assert.Equal("RU", AppIni("APPLICATION", "Language"))
                            Assert.Equal("Vyberite yazyk", lng_Gets(IDS.Selezionare_lingua))
                            Assert.Equal(CByte(46), gCodePage) ' PC866 on the unit's printer
                        Finally
                            Entry(IDS.Selezione_lingue)
                            Station.WaitPage(PAG.I10)
                            Tap(0)
                            Station.Press(Keys.Enter)
                            Station.WaitPage(PAG.MENUSETUP)
                            IO.File.Delete(Station.Host("NANDFlash/ac/RU.dll"))
                        End Try
                        Assert.Equal("EN", AppIni("APPLICATION", "Language"))
                        Assert.Equal("Selezionare lingua", lng_Gets(IDS.Selezionare_lingua))
                    End Sub)
    End Sub

    ' T02: Units saves metric or imperial.
    <Fact>
    Public Sub T02_Units()
        Station.Run(Sub()
                        Settings(IDS.Unita_di_misura)
                        Station.WaitPage(PAG.I30)
                        Tap(1)
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.MENUSETUP)
                        Assert.Equal("EN", AppIni("APPLICATION", "Udm"))
                        Assert.Equal(GMETRICA.EN, gidMetrica)
                        Entry(IDS.Unita_di_misura)
                        Station.WaitPage(PAG.I30)
                        Tap(0)
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.MENUSETUP)
                        Assert.Equal("EU", AppIni("APPLICATION", "Udm"))
                    End Sub)
    End Sub

    ' This machine's clock, read past the unit's (boot time and uptime of the kernel, not a clock call).
    Private Shared Function MachineNow() As Date
        Dim btime As Long = 0
        For Each l In IO.File.ReadAllLines("/proc/stat")
            If l.StartsWith("btime ") Then btime = CLng(l.Substring(6).Trim())
        Next
        Dim up As Double = Double.Parse(IO.File.ReadAllText("/proc/uptime").Split(" "c)(0), Globalization.CultureInfo.InvariantCulture)
        Return New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(btime + up)
    End Function

    Private Shared Function ClockOffset() As Long
        Dim f As String = Station.Host(".ce/clock")
        Return If(IO.File.Exists(f), CLng(IO.File.ReadAllText(f).Trim()), 0)
    End Function

    ' T03 (gate 6): Up shifts the hour; a user may shift the unit's clock by 48 h at most, and the shift goes to
    ' the EEPROM. The clock is the unit's (the Windows CE stand-in's offset), never this machine's.
    <Fact>
    Public Sub T03_DateTime48h()
        Station.Run(Sub()
                        Settings(IDS.Impostazione_data_ora)
                        Station.WaitPage(PAG.I20)
                        For i As Integer = 1 To 49
                            Station.Press(Keys.Up)
                        Next
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.MENUSETUP)
                        Assert.InRange(ClockOffset(), 48 * 3600L - 120, 48 * 3600L + 120) ' the 49th hour refused
                        Dim span As New SYSTEMTIME
                        eepromGetTimeSpan(span)
                        Assert.Equal(48S, span.Hour)
                        Assert.InRange((Date.UtcNow - MachineNow()).TotalHours, 47.9, 48.1) ' the unit's clock moved, not this machine's

                        Entry(IDS.Impostazione_data_ora)
                        Station.WaitPage(PAG.I20)
                        For i As Integer = 1 To 48
                            Station.Press(Keys.Down)
                        Next
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.MENUSETUP)
                        eepromGetTimeSpan(span)
                        Assert.Equal(0S, span.Hour)
                        Assert.InRange(ClockOffset(), -120, 120)
                    End Sub)
    End Sub

    ' T04: Backlight steps by 10 (saved, and sent to the board; Esc leaves it as it was); Set beeper asks,
    ' then turns the key beeper and the keyboard's repeat in the registry off or on.
    <Fact>
    Public Sub T04_BacklightAndBeeper()
        Station.Run(Sub()
                        Dim before As Integer = CInt(AppIni("APPLICATION", "Backlight"))
                        Settings(IDS.Retroilluminazione)
                        Station.WaitPage(PAG.BACKLIGHT)
                        Station.Press(Keys.Left)
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.MENUSETUP)
                        Assert.Equal(CStr(before - 10), AppIni("APPLICATION", "Backlight"))
                        Assert.Contains("backlight=" & (before - 10), IO.File.ReadAllText(Station.Host("board.txt")))
                        Entry(IDS.Retroilluminazione)
                        Station.WaitPage(PAG.BACKLIGHT)
                        Station.Press(Keys.Right)
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.MENUSETUP)
                        Assert.Equal(CStr(before), AppIni("APPLICATION", "Backlight"))
                        Entry(IDS.Retroilluminazione)
                        Station.WaitPage(PAG.BACKLIGHT)
                        Station.Press(Keys.Left)
                        Station.Press(Keys.Escape)
                        Station.WaitPage(PAG.MENUSETUP)
                        Assert.Equal(CStr(before), AppIni("APPLICATION", "Backlight"))
                        Assert.Contains("backlight=" & before, IO.File.ReadAllText(Station.Host("board.txt")))

                        Dim beep As String = AppIni("SERVICE", "Buzzer")
                        For Each turn In {If(beep = "0", "1", "0"), beep}
                            Entry(IDS.Set_beeper)
                            WaitText(lng_Gets(If(turn = "1", IDS.Abilitare_il_Beep_QUESTION, IDS.Disabilitare_il_Beep_QUESTION)))
                            Station.Press(Keys.Enter)
                            Pause(0.5)
                            Assert.Equal(turn, AppIni("SERVICE", "Buzzer"))
                            Dim k As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("ControlPanel\Keybd")
                            Assert.Equal(If(turn = "1", 20, 2), CInt(k.GetValue("RepeatRate")))
                        Next
                    End Sub)
    End Sub

    ' T05: Garage data saves the ticket header; unchanged, OK prints it.
    <Fact>
    Public Sub T05_Garage()
        Station.Run(Sub()
                        Settings(IDS.Dati_garage)
                        Station.WaitPage(PAG.I50)
                        Entered(1, "Officina Rossi")
                        Pause(3)
                        Assert.Equal("Officina Rossi", AppIni("GARAGE", "Name"))
                        Station.Press(Keys.Enter) ' nothing changed: OK prints
                        Pause(3)
                        Assert.Contains("Officina Rossi", Station.Printed())
                        Entered(1, "")
                        Pause(3)
                        Assert.Equal("", AppIni("GARAGE", "Name").Trim())
                        Leave(PAG.I50, PAG.MENUSETUP)
                    End Sub)
    End Sub

    ' T06 (gate 2): the refrigerant counters are reset only with the 4-digit password, the one chosen only.
    <Fact>
    Public Sub T06_CountersPassword()
        Station.Run(Sub()
                        io_SetData(TYPEDATA.VALUE, IOSETUPVAL.fRefrigerant_Recovered, 12.5F, -1)
                        Settings(IDS.Refrigerant_managment)
                        Station.WaitPage(PAG.GESTIONEREFRIGERANTE)
                        Station.Press(Keys.Enter)
                        Typed("1234")
                        Pause(1)
                        Assert.Null(txtMobInput) ' refused: back to the list
                        Assert.Equal(12.5F, Setup(IOSETUPVAL.fRefrigerant_Recovered))
                        Station.Press(Keys.Enter)
                        Typed("8635")
                        Pause(3)
                        Assert.Equal(0.0F, Setup(IOSETUPVAL.fRefrigerant_Recovered))
                        Assert.Equal("0.00", Values("fRefrigerant_Recovered"))
                        ' The list holds the four counters; the third row is the charged one.
                        io_SetData(TYPEDATA.VALUE, IOSETUPVAL.fRefrigerant_Charged, 3.5F, -1)
                        io_SetData(TYPEDATA.VALUE, IOSETUPVAL.fRefrigerant_Filtered, 2.5F, -1)
                        Tap(2)
                        Station.Press(Keys.Enter)
                        Typed("8635")
                        Pause(3)
                        Assert.Equal(0.0F, Setup(IOSETUPVAL.fRefrigerant_Charged))
                        Assert.Equal(2.5F, Setup(IOSETUPVAL.fRefrigerant_Filtered))
                        Leave(PAG.GESTIONEREFRIGERANTE, PAG.MENUSETUP)
                    End Sub)
    End Sub

    ' T07: Adjust tank fill takes a maximum fill within 1.8-6.1 kg (shown in lb with imperial units).
    <Fact>
    Public Sub T07_AdjustTankFill()
        Station.Run(Sub()
                        Dim before As String = Values("fAdjustFill_VDA")
                        Settings(IDS.Adjust_tank_fill)
                        Station.WaitPage(PAG.ADJUST_TANKFILL)
                        Entered(2, "09.000")
                        Pause(3)
                        Assert.Equal(PAG.ADJUST_TANKFILL, gPag) ' refused
                        Assert.Equal(before, Values("fAdjustFill_VDA"))
                        Entered(2, "04.000")
                        Station.WaitPage(PAG.MENUSETUP)
                        Assert.Equal("4.00", Values("fAdjustFill_VDA"))

                        gidMetrica = GMETRICA.EN
                        Try
                            Entry(IDS.Adjust_tank_fill)
                            Station.WaitPage(PAG.ADJUST_TANKFILL)
                            Entered(2, "11.023") ' lb: 5 kg
                            Station.WaitPage(PAG.MENUSETUP)
                            Assert.Equal("5.00", Values("fAdjustFill_VDA"))
                        Finally
                            gidMetrica = GMETRICA.EU
                        End Try
                    End Sub)
    End Sub

    ' T08: Configurations toggles the user flags (the Wi-Fi menu here), kept in the setup values.
    <Fact>
    Public Sub T08_Configurations()
        Station.Run(Sub()
                        Settings(IDS.Configurations)
                        Station.WaitPage(PAG.I81)
                        Tap(1)
                        Station.Press(Keys.Enter)
                        Assert.Equal("1.00", Values("bWIFIMenu"))
                        Assert.True(gblnWIFIMenu)
                        Station.Press(Keys.Enter)
                        Assert.Equal("0.00", Values("bWIFIMenu"))
                        Station.Press(Keys.Escape)
                        Station.WaitPage(PAG.MENUSETUP)
                    End Sub)
    End Sub

    Private Shared Function Fec1(ByVal key As String) As String
        Return app_ReadIni("\NANDFlash\ac\FEC1.cfg", If(key = "AddressType", "TYPE", "IPInformation"), key)
    End Function

    Private Shared Function TcpIp(ByVal name As String) As String
        Return CStr(Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Comm\FEC1\Parms\TcpIp").GetValue(name))
    End Function

    ' T09: Ethernet › Static IP writes the address to FEC1.cfg and the unit's registry (never this machine's
    ' network); DHCP switches back; Test network connection shows it and pings through
    ' FileDownloader.IsHostAccessible.
    <Fact>
    Public Sub T09_EthernetAndPing()
        Station.Run(Sub()
                        If Not IO.File.Exists(Station.Host("Server/FEC1.cfg")) Then app_controlServerCFG_file() ' as boot
                        gblnLanConfigEnable = True ' the flag boot reads (Service › Enablements)
                        Try
                            Settings(IDS.Ethernet_Configuration)
                            Station.WaitPage(PAG.MENUETHERNET)
                            Entry(IDS.Static_IP)
                            Station.WaitPage(PAG.I90)
                            Entered(1, "10.0.0.50")
                            Station.WaitPage(PAG.MENUSETUP)
                            Assert.Equal("Static", Fec1("AddressType"))
                            Assert.Equal("10.0.0.50", Fec1("Ip"))
                            Assert.Equal("10.0.0.50", TcpIp("IpAddress"))
                            Assert.Equal("0", TcpIp("EnableDHCP"))

                            Entry(IDS.Ethernet_Configuration)
                            Station.WaitPage(PAG.MENUETHERNET)
                            Entry(IDS.DHCP)
                            Station.WaitPage(PAG.MENUSETUP)
                            Assert.Equal("DHCP", Fec1("AddressType"))
                            Assert.Equal("1", TcpIp("EnableDHCP"))

                            Entry(IDS.NET_Test_Network_Connection)
                            Station.WaitPage(PAG.MENUNETWORKINFO)
                            Entry(IDS.NET_Ethernet_Status)
                            Station.WaitPage(PAG.LAN_INFO)
                            WaitText("10.0.0.50")
                            Station.Press(Keys.Escape)
                            Station.WaitPage(PAG.MENUNETWORKINFO)
                            Entry(IDS.NET_Ping)
                            Typed("127.000.000.001")
                            Pause(12)
                            Assert.Contains(lng_Gets(IDS.NET_received), Msg())
                            Station.Press(Keys.Escape)
                            Station.WaitPage(PAG.MENUSETUP)
                        Finally
                            gblnLanConfigEnable = False
                        End Try
                    End Sub)
    End Sub

    Private Shared wifiCallback As WF_READVALUES

    ' T10: Wi-Fi › Search networks lists what the card reports through the callback; a wrong passcode is
    ' refused, the right one connects (the card keeps the network).
    <Fact>
    Public Sub T10_WiFi()
        Station.Run(Sub()
                        Dim wifi As String = Station.Host("wifi.txt")
                        IO.File.WriteAllLines(wifi, {"card=WLAN1", "network=Officina;-55;4;4;segreta123;preferred", "network=Ospiti;-80;0;0;"})
                        ' As boot leaves a unit with 1234WFlib.dll in the app's folder: the library's callback set,
                        ' the menu shown.
                        wifiCallback = New WF_READVALUES(AddressOf WF_Callback)
                        WF_SetCallBack(wifiCallback)
                        gblnWIFIDllPresent = True
                        gblnWIFIMenu = True
                        Try
                            Settings(IDS.WIFI_wifi_configurations)
                            Station.WaitPage(PAG.MENUWIFI)
                            Entry(IDS.WIFI_search_networks)
                            ' A key pressed while the menu still settles after a page change is dropped, as on
                            ' the unit: pressed again, as a user would.
                            If Not Station.Wait(Function() gPag = PAG.WIFI, 5) Then Entry(IDS.WIFI_search_networks)
                            Station.WaitPage(PAG.WIFI)
                            Station.Wait(Function() fMain.lblMsgBottom.Visible, 30)
                            Station.Press(Keys.Enter)
                            Typed("sbagliata")
                            Pause(5)
                            Assert.Contains(lng_Gets(IDS.WIFI_Invalid_passcode), Msg())
                            Station.Wait(Function() fMain.lblMsgBottom.Visible, 30)
                            Station.Press(Keys.Enter)
                            Typed("segreta123")
                            WaitText(lng_Gets(IDS.WIFI_Unit_connected_to) & " Officina", 60)
                            Assert.Contains("connected=Officina", IO.File.ReadAllText(wifi))
                            Leave(PAG.WIFI, PAG.MENUWIFI)
                        Finally
                            IO.File.Delete(wifi)
                            gblnWIFIDllPresent = False
                            gblnWIFIMenu = False
                        End Try
                    End Sub)
    End Sub

    ' T11: Bluetooth › Enable/Disable keeps the choice in the setup values; Pair device searches and comes back.
    <Fact>
    Public Sub T11_Bluetooth()
        Station.Run(Sub()
                        gblnBTmenu = True
                        Try
                            Settings(IDS.BlueTooth_Configuration)
                            Station.WaitPage(PAG.MENUBLUETOOTH)
                            Entry(IDS.Enable_BlueTooh)
                            Station.WaitPage(PAG.MENUSETUP)
                            Assert.Equal("1.00", Values("bBTEnable"))
                            Assert.Contains(lng_Gets(IDS.Bluetooth_enabled), Msg())
                            Entry(IDS.BlueTooth_Configuration)
                            Station.WaitPage(PAG.MENUBLUETOOTH)
                            Entry(IDS.Disable_BlueTooth)
                            Station.WaitPage(PAG.MENUSETUP)
                            Assert.Equal("0.00", Values("bBTEnable"))
                            ' Pair device: the search finds no device, says so and goes back to the menu, where Esc works.
                            Entry(IDS.BlueTooth_Configuration)
                            Station.WaitPage(PAG.MENUBLUETOOTH)
                            Entry(IDS.Pair_Device)
                            Station.WaitPage(PAG.MENUBLUETOOTH, 90)
                            Assert.Contains(lng_Gets(IDS.Bluetooth_devices_not_found), Msg())
                            ' The search's nested calls may still hold the board's messages back (fmsgWindow): a key
                            ' dropped then is pressed again, as a user would.
                            Station.Press(Keys.Escape)
                            If Not Station.Wait(Function() gPag = PAG.MENUSETUP, 5) Then Station.Press(Keys.Escape)
                            Station.WaitPage(PAG.MENUSETUP)
                        Finally
                            gblnBTmenu = False
                        End Try
                    End Sub)
    End Sub

    ' T12: Calibration check: the board weighs the reference weight; 4 % off is a calibration error, within
    ' 1 % the check is complete.
    <Fact>
    Public Sub T12_CalibrationCheck()
        Station.Run(Sub()
                        For Each reading In {"5.2", "5.02"}
                            Station.Sensor("calibration_check_reading", reading)
                            Settings(IDS.Calibration_check)
                            Station.WaitPage(PAG.CC0)
                            WaitText(lng_Gets(IDS.Appoggiare_il_peso_di_riferimento_sulla_bilancia))
                            Station.Press(Keys.Enter)
                            If reading = "5.2" Then
                                WaitText(lng_Gets(IDS.Errore_di_calibrazione))
                                Station.Press(Keys.Enter)
                                WaitText(lng_Gets(IDS.Procedura_annullata))
                            Else
                                WaitText(lng_Gets(IDS.Procedura_completata))
                            End If
                            Station.Press(Keys.Enter)
                            Station.WaitPage(PAG.MENUSETUP)
                        Next
                    End Sub)
    End Sub
End Class
