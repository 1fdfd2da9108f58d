Imports System.Windows.Forms
Imports R1234YFapp
Imports R1234YFapp.modApp
Imports R1234YFapp.modIo
Imports IDS = R1234YFapp.modLingue.IDS

' Settings pages (T01-T12), opened from Settings with the keypad as a user does; a change is read back from
' the unit's files the way the next start reads them; each test puts the unit back as it found it.
<Collection("Station")>
Public Class SettingsTests
    Private ReadOnly S As Station

    Public Sub New(ByVal s As Station)
        Me.S = s
    End Sub

    ' Settings, then the entry with this label: Right pages on through the menu, its digit key opens it.
    Private Sub Settings(ByVal label As IDS)
        ' The trial reminder of the unit's start may still be up: Esc (remind me later), then OK.
        For i As Integer = 1 To 10
            If gPag <> PAG.INITPAGE Then Exit For
            S.Key(If(S.Screen().Contains(modLingue.lng_Gets(IDS.Esc)), Keys.Escape, Keys.Enter), 1500)
        Next
        S.Home()
        S.Menu(0)
        S.WaitPag(PAG.MENUSETUP)
        Entry(label)
    End Sub

    ' The menu entries shown, by their place (digit key 1 to 6).
    Private Function Shown() As String()
        Dim t(5) As String
        S.Ui(Sub()
                 For i As Integer = 0 To Math.Min(5, gCtl.Ctl.Length - 1)
                     Dim c As Control = gCtl.Ctl(i).ctl
                     t(i) = If(c IsNot Nothing AndAlso c.Visible, c.Text, "")
                 Next
             End Sub)
        Return t
    End Function

    ' On the menu shown: the entry with this label (Left to the menu's first page, then Right page by page).
    Private Sub Entry(ByVal label As IDS)
        Dim text As String = modLingue.lng_Gets(label)
        Dim before As String = String.Join("|", Shown())
        For i As Integer = 1 To 5
            If Array.IndexOf(Shown(), text) >= 0 Then Exit For
            S.Key(Keys.Left)
            Dim now As String = String.Join("|", Shown())
            If now = before Then Exit For
            before = now
        Next
        For p As Integer = 0 To 6
            Dim place As Integer = Array.IndexOf(Shown(), text)
            If place >= 0 Then
                S.Key(Keys.D1 + place)
                Return
            End If
            S.Key(Keys.Right)
        Next
        Throw New Exception("no menu entry " & text & ": " & S.Screen())
    End Sub

    ' Esc until the page is left (a page keeps its buttons off while it prints or scans).
    Private Sub Leave(ByVal page As PAG, ByVal back As PAG)
        For i As Integer = 1 To 15
            If gPag <> page Then Exit For
            S.Key(Keys.Escape, 1500)
        Next
        S.WaitPag(back)
    End Sub

    ' A tap on a row of the list shown (the unit's touch screen).
    Private Sub Tap(ByVal row As Integer)
        S.Ui(Sub()
                 For Each c As Control In modMain.fMain.Controls
                     If TypeOf c Is clsLstMobile AndAlso c.Visible Then
                         Dim l As clsLstMobile = CType(c, clsLstMobile)
                         Dim e As New MouseEventArgs(MouseButtons.Left, 1, 10, row * l.HeightItem + l.HeightItem \ 2, 0)
                         GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(l, {e})
                     End If
                 Next
             End Sub)
        Threading.Thread.Sleep(300)
    End Sub

    Private Function AppIni(ByVal section As String, ByVal key As String) As String
        Return app_ReadIni(gstrNfIni, section, key)
    End Function

    Private Function Values(ByVal key As String) As String
        For Each l In IO.File.ReadAllLines(S.Host("NANDFlash/ac/R1234YF_values.ini"))
            If l.StartsWith(key & "=") Then Return l.Substring(key.Length + 1)
        Next
        Return Nothing
    End Function

    Private Function Setup(ByVal v As IOSETUPVAL) As Single
        Dim f As Single
        S.Ui(Sub() io_GetData(TYPEDATA.VALUE, v, f))
        Return f
    End Function

    Private Function Msg() As String
        Dim t As String = ""
        S.Ui(Sub() t = modMain.fMain.lblMsgBox.Text & vbLf & modMain.fMain.lblMsgBox0.Text)
        Return t
    End Function

    ' T01: Language lists the languages whose strings lie in the app's folder; OK saves the one tapped,
    ' loads its strings and reprograms the printer's code page for it.
    <Fact>
    Public Sub T01_Language()
        Dim en As String = S.Host("NANDFlash/ac/EN.dll")
        IO.File.WriteAllText(S.Host("NANDFlash/ac/RU.dll"), IO.File.ReadAllText(en).Replace("=Selezionare lingua" & vbLf, "=Vyberite yazyk" & vbLf))
        Try
            Settings(IDS.Selezione_lingue)
            S.WaitPag(PAG.I10)
            Tap(1) ' EN, RU in LNGG order
            S.Key(Keys.Enter)
            S.WaitUntil(Function() gPag = PAG.MENUSETUP, 20)
            Assert.Equal("RU", AppIni("APPLICATION", "Language"))
            Assert.Equal("Vyberite yazyk", modLingue.lng_Gets(IDS.Selezionare_lingua))
            Assert.Equal(CByte(46), gCodePage) ' PC866 on the unit's printer
        Finally
            Settings(IDS.Selezione_lingue)
            S.WaitPag(PAG.I10)
            Tap(0)
            S.Key(Keys.Enter)
            S.WaitUntil(Function() gPag = PAG.MENUSETUP, 20)
            IO.File.Delete(S.Host("NANDFlash/ac/RU.dll"))
        End Try
        Assert.Equal("EN", AppIni("APPLICATION", "Language"))
        Assert.Equal("Selezionare lingua", modLingue.lng_Gets(IDS.Selezionare_lingua))
    End Sub

    ' T02: Units saves metric or imperial.
    <Fact>
    Public Sub T02_Units()
        Settings(IDS.Unita_di_misura)
        S.WaitPag(PAG.I30)
        Tap(1)
        S.Key(Keys.Enter)
        S.WaitPag(PAG.MENUSETUP)
        Assert.Equal("EN", AppIni("APPLICATION", "Udm"))
        Assert.Equal(GMETRICA.EN, gidMetrica)
        Entry(IDS.Unita_di_misura)
        S.WaitPag(PAG.I30)
        Tap(0)
        S.Key(Keys.Enter)
        S.WaitPag(PAG.MENUSETUP)
        Assert.Equal("EU", AppIni("APPLICATION", "Udm"))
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

    Private Function ClockOffset() As Long
        Dim f As String = S.Host(".ce/clock")
        Return If(IO.File.Exists(f), CLng(IO.File.ReadAllText(f).Trim()), 0)
    End Function

    ' T03 (gate 6): Up shifts the hour; a user may shift the unit's clock by 48 h at most, and the shift goes to
    ' the EEPROM. The clock is the unit's (the Windows CE stand-in's offset), never this machine's.
    <Fact>
    Public Sub T03_DateTime48h()
        IO.File.Delete(S.Host(".ce/clock")) ' the unit's clock as it left the factory, as its EEPROM (no shift)
        Settings(IDS.Impostazione_data_ora)
        S.WaitPag(PAG.I20)
        For i As Integer = 1 To 49
            S.Key(Keys.Up, 150)
        Next
        S.Key(Keys.Enter)
        S.WaitPag(PAG.MENUSETUP)
        Assert.InRange(ClockOffset(), 48 * 3600L - 120, 48 * 3600L + 120) ' the 49th hour refused
        Dim span As New SYSTEMTIME
        eepromGetTimeSpan(span)
        Assert.Equal(48S, span.Hour)
        Assert.InRange((Date.UtcNow - MachineNow()).TotalHours, 47.9, 48.1) ' the unit's clock moved, not this machine's

        Entry(IDS.Impostazione_data_ora)
        S.WaitPag(PAG.I20)
        For i As Integer = 1 To 48
            S.Key(Keys.Down, 150)
        Next
        S.Key(Keys.Enter)
        S.WaitPag(PAG.MENUSETUP)
        eepromGetTimeSpan(span)
        Assert.Equal(0S, span.Hour)
        Assert.InRange(ClockOffset(), -120, 120)
    End Sub

    ' T04: Backlight steps by 10 (saved, and sent to the board); Set beeper asks, then turns the key beeper
    ' and the keyboard's repeat in the registry off or on.
    <Fact>
    Public Sub T04_BacklightAndBeeper()
        Dim before As Integer = CInt(AppIni("APPLICATION", "Backlight"))
        Settings(IDS.Retroilluminazione)
        S.WaitPag(PAG.BACKLIGHT)
        S.Key(Keys.Left)
        S.Key(Keys.Enter)
        S.WaitPag(PAG.MENUSETUP)
        Assert.Equal(CStr(before - 10), AppIni("APPLICATION", "Backlight"))
        Assert.Contains("backlight=" & (before - 10), IO.File.ReadAllText(S.Host("board.txt")))
        Entry(IDS.Retroilluminazione)
        S.WaitPag(PAG.BACKLIGHT)
        S.Key(Keys.Right)
        S.Key(Keys.Enter)
        S.WaitPag(PAG.MENUSETUP)
        Assert.Equal(CStr(before), AppIni("APPLICATION", "Backlight"))

        Dim beep As String = AppIni("SERVICE", "Buzzer")
        For Each turn In {If(beep = "0", "1", "0"), beep}
            Entry(IDS.Set_beeper)
            S.WaitText(modLingue.lng_Gets(If(turn = "1", IDS.Abilitare_il_Beep_QUESTION, IDS.Disabilitare_il_Beep_QUESTION)))
            S.Key(Keys.Enter)
            Assert.Equal(turn, AppIni("SERVICE", "Buzzer"))
            Dim k As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("ControlPanel\Keybd")
            Assert.Equal(If(turn = "1", 20, 2), CInt(k.GetValue("RepeatRate")))
        Next
    End Sub

    ' T05: Garage data saves the ticket header; unchanged, OK prints it.
    <Fact>
    Public Sub T05_Garage()
        Settings(IDS.Dati_garage)
        S.WaitPag(PAG.I50)
        S.Type("Officina Rossi")
        S.Key(Keys.Enter)
        Assert.Equal("Officina Rossi", AppIni("GARAGE", "Name"))
        S.Key(Keys.Enter, 3000) ' nothing changed: OK prints
        Assert.Contains("Officina Rossi", IO.File.ReadAllText(S.Host("printer.txt")))
        S.Ui(Sub() gCtl.Ctl(1).ctl.Focus())
        S.Type("")
        S.Key(Keys.Enter, 4000)
        Assert.Equal("", AppIni("GARAGE", "Name").Trim())
        Leave(PAG.I50, PAG.MENUSETUP)
    End Sub

    ' T06 (gate 2): the refrigerant counters are reset only with the 4-digit password.
    <Fact>
    Public Sub T06_CountersPassword()
        S.Ui(Sub() io_SetData(TYPEDATA.VALUE, IOSETUPVAL.fRefrigerant_Recovered, 12.5F, -1))
        Settings(IDS.Refrigerant_managment)
        S.WaitPag(PAG.GESTIONEREFRIGERANTE)
        S.Key(Keys.Enter)
        S.WaitText(modLingue.lng_Gets(IDS.Inserire_password))
        S.Type("1234") ' the page checks four digits as they are in
        Threading.Thread.Sleep(2000)
        Assert.Equal(12.5F, Setup(IOSETUPVAL.fRefrigerant_Recovered))
        S.Key(Keys.Enter)
        S.WaitText(modLingue.lng_Gets(IDS.Inserire_password))
        S.Type("8635")
        Threading.Thread.Sleep(4000)
        Assert.Equal(0.0F, Setup(IOSETUPVAL.fRefrigerant_Recovered))
        Assert.Equal("0.00", Values("fRefrigerant_Recovered"))
        S.Key(Keys.Escape)
        S.WaitPag(PAG.MENUSETUP)
    End Sub

    ' T07: Adjust tank fill takes a maximum fill within 1.8-6.1 kg (shown in lb with imperial units).
    <Fact>
    Public Sub T07_AdjustTankFill()
        Dim before As String = Values("fAdjustFill_VDA")
        Settings(IDS.Adjust_tank_fill)
        S.WaitPag(PAG.ADJUST_TANKFILL)
        S.Type("09.000")
        S.Key(Keys.Enter, 2500)
        Assert.Equal(PAG.ADJUST_TANKFILL, gPag) ' refused
        Assert.Equal(before, Values("fAdjustFill_VDA"))
        S.Type("04.000")
        S.Key(Keys.Enter, 2500)
        S.WaitPag(PAG.MENUSETUP)
        Assert.Equal("4.00", Values("fAdjustFill_VDA"))

        S.Ui(Sub() gidMetrica = GMETRICA.EN)
        Try
            Entry(IDS.Adjust_tank_fill)
            S.WaitPag(PAG.ADJUST_TANKFILL)
            S.Type("11.023") ' lb: 5 kg
            S.Key(Keys.Enter, 2500)
            S.WaitPag(PAG.MENUSETUP)
            Assert.Equal("5.00", Values("fAdjustFill_VDA"))
        Finally
            S.Ui(Sub() gidMetrica = GMETRICA.EU)
        End Try
    End Sub

    ' T08: Configurations toggles the user flags (the Wi-Fi menu here), kept in the setup values.
    <Fact>
    Public Sub T08_Configurations()
        Settings(IDS.Configurations)
        S.WaitPag(PAG.I81)
        Tap(1)
        S.Key(Keys.Enter)
        Assert.Equal("1.00", Values("bWIFIMenu"))
        Assert.True(gblnWIFIMenu)
        S.Key(Keys.Enter)
        Assert.Equal("0.00", Values("bWIFIMenu"))
        S.Key(Keys.Escape)
        S.WaitPag(PAG.MENUSETUP)
    End Sub
    Private Function Fec1(ByVal key As String) As String
        Return app_ReadIni("\NANDFlash\ac\FEC1.cfg", If(key = "AddressType", "TYPE", "IPInformation"), key)
    End Function

    Private Function TcpIp(ByVal name As String) As String
        Return CStr(Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Comm\FEC1\Parms\TcpIp").GetValue(name))
    End Function

    ' T09: Ethernet › Static IP writes the address to FEC1.cfg and the unit's registry (never this machine's
    ' network); DHCP switches back; Test network connection › Ping pings through FileDownloader.IsHostAccessible.
    <Fact>
    Public Sub T09_EthernetAndPing()
        S.Ui(Sub() gblnLanConfigEnable = True) ' the flag boot reads (Service › Enablements)
        Settings(IDS.Ethernet_Configuration)
        S.WaitPag(PAG.MENUETHERNET)
        Entry(IDS.Static_IP)
        S.WaitPag(PAG.I90)
        S.Type("10.0.0.50")
        S.Key(Keys.Enter)
        S.WaitPag(PAG.MENUSETUP, 30)
        Assert.Equal("Static", Fec1("AddressType"))
        Assert.Equal("10.0.0.50", Fec1("Ip"))
        Assert.Equal("10.0.0.50", TcpIp("IpAddress"))
        Assert.Equal("0", TcpIp("EnableDHCP"))

        Entry(IDS.Ethernet_Configuration)
        S.WaitPag(PAG.MENUETHERNET)
        Entry(IDS.DHCP)
        S.WaitPag(PAG.MENUSETUP, 30)
        Assert.Equal("DHCP", Fec1("AddressType"))
        Assert.Equal("1", TcpIp("EnableDHCP"))

        Entry(IDS.NET_Test_Network_Connection)
        S.WaitPag(PAG.MENUNETWORKINFO)
        Entry(IDS.NET_Ethernet_Status)
        S.WaitPag(PAG.LAN_INFO)
        S.WaitText("10.0.0.50")
        S.Key(Keys.Escape)
        S.WaitPag(PAG.MENUNETWORKINFO)
        Entry(IDS.NET_Ping)
        S.Type("127.000.000.001")
        S.Key(Keys.Enter, 12000)
        Assert.Contains(modLingue.lng_Gets(IDS.NET_received), Msg())
        S.Key(Keys.Escape)
        S.WaitPag(PAG.MENUSETUP)
        S.Ui(Sub() gblnLanConfigEnable = False)
    End Sub

    Private Shared wifiCallback As WF_READVALUES

    ' T10: Wi-Fi › Search networks lists what the card reports through the callback; a wrong passcode is
    ' refused, the right one connects (the card keeps the network).
    <Fact>
    Public Sub T10_WiFi()
        Dim wifi As String = S.Host("wifi.txt")
        IO.File.WriteAllLines(wifi, {"card=WLAN1", "network=Officina;-55;4;4;segreta123;preferred", "network=Ospiti;-80;0;0;"})
        ' As boot leaves a unit with 1234WFlib.dll in the app's folder: the library's callback set, the menu shown.
        S.Ui(Sub()
                 wifiCallback = New WF_READVALUES(AddressOf WF_Callback)
                 WF_SetCallBack(wifiCallback)
                 gblnWIFIDllPresent = True
                 gblnWIFIMenu = True
             End Sub)
        Try
            Settings(IDS.WIFI_wifi_configurations)
            S.WaitPag(PAG.MENUWIFI)
            Entry(IDS.WIFI_search_networks)
            S.WaitPag(PAG.WIFI)
            S.WaitText("Press HELP", 30)
            S.Key(Keys.Enter)
            S.Type("sbagliata")
            S.Key(Keys.Enter, 5000)
            Assert.Contains(modLingue.lng_Gets(IDS.WIFI_Invalid_passcode), Msg())
            S.WaitText("Press HELP", 30)
            S.Key(Keys.Enter)
            S.Type("segreta123")
            S.Key(Keys.Enter)
            S.WaitText(modLingue.lng_Gets(IDS.WIFI_Unit_connected_to) & " Officina", 60)
            Assert.Contains("connected=Officina", IO.File.ReadAllText(wifi))
            Leave(PAG.WIFI, PAG.MENUWIFI)
        Finally
            IO.File.Delete(wifi)
            S.Ui(Sub()
                     gblnWIFIDllPresent = False
                     gblnWIFIMenu = False
                 End Sub)
        End Try
    End Sub

    ' T11: Bluetooth › Enable/Disable keeps the choice in the setup values.
    <Fact>
    Public Sub T11_Bluetooth()
        S.Ui(Sub() gblnBTmenu = True)
        Settings(IDS.BlueTooth_Configuration)
        S.WaitPag(PAG.MENUBLUETOOTH)
        Entry(IDS.Enable_BlueTooh)
        S.WaitPag(PAG.MENUSETUP)
        Assert.Equal("1.00", Values("bBTEnable"))
        Assert.Contains(modLingue.lng_Gets(IDS.Bluetooth_enabled), Msg())
        Entry(IDS.BlueTooth_Configuration)
        S.WaitPag(PAG.MENUBLUETOOTH)
        Entry(IDS.Disable_BlueTooth)
        S.WaitPag(PAG.MENUSETUP)
        Assert.Equal("0.00", Values("bBTEnable"))
        S.Ui(Sub() gblnBTmenu = False)
    End Sub

    ' T12: Calibration check: the board weighs the reference weight; 4 % off is a calibration error, within
    ' 1 % the check is complete.
    <Fact>
    Public Sub T12_CalibrationCheck()
        For Each reading In {"5.2", "5.02"}
            S.Sensor("calibration_check_reading", reading)
            Settings(IDS.Calibration_check)
            S.WaitPag(PAG.CC0)
            S.WaitText(modLingue.lng_Gets(IDS.Appoggiare_il_peso_di_riferimento_sulla_bilancia), 20)
            S.Key(Keys.Enter)
            If reading = "5.2" Then
                S.WaitText(modLingue.lng_Gets(IDS.Errore_di_calibrazione), 20)
                S.Key(Keys.Enter)
                S.WaitText(modLingue.lng_Gets(IDS.Procedura_annullata), 20)
            Else
                S.WaitText(modLingue.lng_Gets(IDS.Procedura_completata), 20)
            End If
            S.Key(Keys.Enter)
            S.WaitPag(PAG.MENUSETUP, 20)
        Next
    End Sub
End Class
