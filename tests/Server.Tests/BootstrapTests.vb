' S1, bootstrap: what frmTcpCE reads at start.
<Collection("Server")>
Public Class BootstrapTests
    Private ReadOnly unit As ServerUnit

    Public Sub New(ByVal unit As ServerUnit)
        Me.unit = unit
    End Sub

    <Fact>
    Public Sub UnitInfoWithThreeLinesGivesTheSerialNumber()
        ' Saved and restored in Finally because the fixture writes this file once for every test,
        ' and the other channels reply with its serial number.
        Dim strFile As String = unit.U.Host("Server/unitinfo.txt")
        Dim strKeep As String() = File.ReadAllLines(strFile)
        Try
            ' With three lines the order is serial number, OS, HW; only a fourth line gives the
            ' application.
            File.WriteAllLines(strFile, New String() {"SN3LINES", "OS", "HW"})
            Dim sn As String = "", hw As String = "", os As String = "", app As String = "x"
            app_GetInfoUnit(sn, hw, os, app, False)
            Assert.Equal("SN3LINES", sn)
            Assert.Equal("OS", os)
            Assert.Equal("HW", hw)
            ' app starts as "x", so this proves the call sets it to empty when the fourth line is
            ' missing.
            Assert.Equal("", app)
        Finally
            File.WriteAllLines(strFile, strKeep)
        End Try
    End Sub

    <Fact>
    Public Sub NetworkSettingGoesToTheUnitsRegistry()
        ' The registry of the unit's system (the stand-in's), never this machine's network.
        Dim strFile As String = unit.U.Host("Server/FEC1.cfg")
        ' Restored afterwards because this file also holds the test ports the other channels read.
        Dim strKeep As String() = File.ReadAllLines(strFile)
        Try
            File.WriteAllLines(strFile, New String() {"[Type]", "AddressType = STATIC", "", "[IPInformation]",
                                                      "Ip = 192.168.1.111", "Subnet = 255.255.255.0", "Gateway = 192.168.1.1"})
            app_LoadNetworkSetting()
            Dim reg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Comm\FEC1\Parms\TcpIp")
            Assert.Equal("192.168.1.111", reg.GetValue("IpAddress"))
            Assert.Equal("255.255.255.0", reg.GetValue("Subnetmask"))
            Assert.Equal("192.168.1.1", reg.GetValue("DefaultGateway"))
            ' AddressType STATIC gives 0 here, next to the three addresses copied from
            ' [IPInformation].
            Assert.Equal(0, reg.GetValue("EnableDHCP"))
        Finally
            File.WriteAllLines(strFile, strKeep)
        End Try
    End Sub

    <Fact>
    Public Sub PortsComeFromFEC1cfgElseTheDefaults()
        ' A key present under [Ports] wins over the default: 23026, not 3026; a missing key gives
        ' back the default, 3999.
        Assert.Equal(ServerUnit.PORT_ASANET_TCP, app_ReadPortSetting("AsanetTcp", 3026))
        Assert.Equal(3999, app_ReadPortSetting("NoSuchPort", 3999))
    End Sub

End Class
