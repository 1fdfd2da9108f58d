Imports updR1234YF

' U6 Backup: the application folder is copied to r\<S/N>_<date>_<time>\ on the card, the program
' signed with the serial number and the settings files in the CRYPT form.
Public Class BackupTests
    <Fact>
    Public Sub BackupSignsTheProgramAndCryptsTheSettings()
        Using u As New Unit()
            IO.File.WriteAllText(u.Host("NANDFlash/ac/R1234YFapp.exe"), "APP")
            IO.File.WriteAllText(u.Host("NANDFlash/ac/R1234YF_values.ini"), "[VALUES]" & vbCrLf & "a=1")
            IO.File.WriteAllText(u.Host("NANDFlash/ac/legal.txt"), "legal")
            IO.Directory.CreateDirectory(u.Host("SDMemory/r"))
            modMain.gstrSerialNumber = "AB12345678901"
            modMain.fMain = New frmMain()

            Assert.Equal(modApp.RETVAL.Ok, modApp.app_Backup())

            Dim folder = Assert.Single(IO.Directory.GetDirectories(u.Host("SDMemory/r")))
            Assert.StartsWith("AB12345678901_", IO.Path.GetFileName(folder))
            Assert.Equal("legal", IO.File.ReadAllText(IO.Path.Combine(folder, "legal.txt")))
            Assert.Contains("AB12345678901", IO.File.ReadAllText(IO.Path.Combine(folder, "R1234YFapp.exe")))
            Dim crypted = IO.File.ReadAllBytes(IO.Path.Combine(folder, "R1234YF_values.ini"))
            Assert.Equal("CRYPT", Text.Encoding.ASCII.GetString(crypted, 0, 5))
        End Using
    End Sub
End Class
