' S1, bootstrap: what frmTcpCE reads at start.
<Collection("Server")>
Public Class BootstrapTests
    Private ReadOnly unit As ServerUnit

    Public Sub New(ByVal unit As ServerUnit)
        Me.unit = unit
    End Sub

    <Fact>
    Public Sub UnitInfoWithThreeLinesGivesTheSerialNumber()
        Dim strFile As String = unit.U.Host("Server/unitinfo.txt")
        Dim strKeep As String() = File.ReadAllLines(strFile)
        Try
            File.WriteAllLines(strFile, New String() {"SN3LINES", "OS", "HW"})
            Dim sn As String = "", hw As String = "", os As String = "", app As String = "x"
            app_GetInfoUnit(sn, hw, os, app, False)
            Assert.Equal("SN3LINES", sn)
            Assert.Equal("OS", os)
            Assert.Equal("HW", hw)
            Assert.Equal("", app)
        Finally
            File.WriteAllLines(strFile, strKeep)
        End Try
    End Sub

    <Fact>
    Public Sub PortsComeFromFEC1cfgElseTheDefaults()
        Assert.Equal(ServerUnit.PORT_ASANET_TCP, app_ReadPortSetting("AsanetTcp", 3026))
        Assert.Equal(3999, app_ReadPortSetting("NoSuchPort", 3999))
    End Sub

End Class
