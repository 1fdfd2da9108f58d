Imports System.Windows.Forms
Imports updR1234YF

' U8 Date/time: key 4 asks the password (34847 or 12345); OK in the next box sets the unit's clock, Esc the
' factory date in the EEPROM, which also clears the product registration. A wrong password does nothing.
Public Class DateTimeTests
    <Fact>
    Public Sub FactoryDateIsWrittenBehindThePassword()
        Using k As New Keypad()
            IO.File.AppendAllText(k.U.Host("eeprom.txt"), "product_registered=1" & vbLf)
            k.Start()

            k.Press(Keys.D4, "54321")
            Assert.False(fMain.txtmDD.Visible)

            k.Press(Keys.D4, "12345", "ESC")
            fMain.txtmDD.Text = "15" : fMain.txtmMO.Text = "06" : fMain.txtmYY.Text = "2025"
            fMain.txtmHH.Text = "10" : fMain.txtmMM.Text = "30"
            k.Press(Keys.Enter)

            Assert.Contains(k.Boxes, Function(b) b.StartsWith("Set Date/Time" & vbCrLf & "OK"))
            Assert.Equal("2025 6 0 15 10 30 0 0", k.Stored("eeprom.txt", "factory_time"))
            Assert.Equal("0", k.Stored("eeprom.txt", "product_registered"))
        End Using
    End Sub
End Class
