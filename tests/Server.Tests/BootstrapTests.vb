' S1, bootstrap: what frmTcpCE reads at start.
Public Class BootstrapTests

    <Fact>
    Public Sub UnitInfoWithThreeLinesGivesTheSerialNumber()
        TestUnit.Prepare()
        Dim strKeep As String() = File.ReadAllLines("\Server\unitinfo.txt")
        Try
            File.WriteAllLines("\Server\unitinfo.txt", New String() {"SN3LINES", "OS", "HW"})
            Dim sn As String = "", hw As String = "", os As String = "", app As String = "x"
            app_GetInfoUnit(sn, hw, os, app, False)
            Assert.Equal("SN3LINES", sn)
            Assert.Equal("OS", os)
            Assert.Equal("HW", hw)
            Assert.Equal("", app)
        Finally
            File.WriteAllLines("\Server\unitinfo.txt", strKeep)
        End Try
    End Sub

    <Fact>
    Public Sub PortsComeFromFEC1cfgElseTheDefaults()
        TestUnit.Prepare()
        Assert.Equal(TestUnit.PORT_ASANET_TCP, app_ReadPortSetting("AsanetTcp", 3026))
        Assert.Equal(3999, app_ReadPortSetting("NoSuchPort", 3999))
    End Sub

End Class
