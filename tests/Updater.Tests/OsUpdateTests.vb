Imports System.IO
Imports System.Windows.Forms
Imports updR1234YF

' U3 OS update: a package with a newer nk_<date>.bin writes the operating system (the update drivers are
' copied from the card to \Windows\ first) and leaves <card>\OS.txt, the EEPROM data in the CRYPT form.
' U4 Resume: at the updater's next start OS.txt makes it go on: the unit is reset, the newest backup put
' back, the EEPROM data restored from OS.txt and the package installed; OS.txt is then deleted.
Public Class OsUpdateTests
    <Fact>
    Public Sub OperatingSystemIsWrittenThenTheInstallGoesOnAtTheNextStart()
        Using k As New Keypad()
            k.Package("AC1234-7_2.03", "1234YF", "winceR6_r1234YF 2016/02/01", "AC1234-7 2.02", New Dictionary(Of String, String) From {
                {"nk_20160512.bin", "OPERATING SYSTEM"},
                {"R1234YFapp.exe", "NEW APPLICATION"},
                {"R1234YF_values.ini", "[VALUES]" & vbCrLf & "bRefrigerantType = 1.00" & vbCrLf & "fNewKey = 7.00" & vbCrLf}})
            File.WriteAllText(k.U.Host("SDMemory/sysupdsdk.dll"), "driver")
            File.WriteAllText(k.U.Host("SDMemory/SysUpdate.Dll"), "driver")
            k.Start()

            k.Press(Keys.D1)
            k.Press(Keys.Enter)

            Assert.Contains(k.Boxes, Function(b) b.StartsWith("Boot Loader Update"))
            Assert.Contains(k.Boxes, Function(b) b.StartsWith("OS update completed"))
            Assert.StartsWith("SDMemory\i\", k.Stored("eeprom.txt", "os_update"))
            Assert.EndsWith("nk_20160512.bin;safe=0", k.Stored("eeprom.txt", "os_update"))
            Assert.True(File.Exists(k.U.Host("Windows/sysupdsdk.dll")))
            Assert.Equal("CRYPT", File.ReadAllText(k.U.Host("SDMemory/OS.txt")).Substring(0, 5))
            Assert.Equal("OLD APPLICATION", File.ReadAllText(k.U.Host("NANDFlash/ac/R1234YFapp.exe")))

            ' The unit restarts; its EEPROM has lost the S/N.
            File.WriteAllText(k.U.Host("eeprom.txt"), "serial_number=XXXXXXXXXXXXX" & vbLf)
            fMain.Dispose()
            k.Start()
            k.Wait(1500)

            Assert.Contains(k.Boxes, Function(b) b.StartsWith("Continue procedure"))
            Assert.Equal("AB12345678901", k.Stored("eeprom.txt", "serial_number"))
            Assert.Equal("NEW APPLICATION", File.ReadAllText(k.U.Host("NANDFlash/ac/R1234YFapp.exe")))
            Assert.Contains("fMaxCharge = 4.00", File.ReadAllText(k.U.Host("NANDFlash/R1234YF_values.ini")))
            Assert.Contains("fNewKey = 7.00", File.ReadAllText(k.U.Host("NANDFlash/R1234YF_values.iniupd")))
            Assert.False(File.Exists(k.U.Host("SDMemory/OS.txt")))
        End Using
    End Sub
End Class
