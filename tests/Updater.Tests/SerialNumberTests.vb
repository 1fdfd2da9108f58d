Imports System.Windows.Forms
Imports updR1234YF

' U9 Serial number: key 5 asks the password (a unit with an S/N takes only 34847), then the S/N typed is
' written to the EEPROM and read back; U0 Startup: the updater's next start reads it from the EEPROM.
Public Class SerialNumberTests
    <Fact>
    Public Sub SerialNumberIsWrittenAndReadAtTheNextStart()
        Using k As New Keypad()
            k.Start()

            k.Press(Keys.D5, "47273")
            Assert.NotEqual(Drawing.Color.Black, fMain.txtmSN.BackColor)

            k.Press(Keys.D5, "34847")
            fMain.txtmSN.Text = "CD98765432101"
            k.Press(Keys.Enter)
            Assert.Contains(k.Boxes, Function(b) b.StartsWith("Set S/N " & vbCrLf & "CD98765432101"))
            Assert.Equal("CD98765432101", k.Stored("eeprom.txt", "serial_number"))

            fMain.Dispose()
            modMain.gstrSerialNumber = ""
            k.ExitWhenIdle = True
            modMain.main()
            Assert.Equal("CD98765432101", modMain.gstrSerialNumber)
        End Using
    End Sub
End Class
