' S7, the ACSPC TCP channel of the PC service tool.
Public Class ACSPCTests

    Private Shared Function Client() As TcpClient
        TestUnit.Prepare()
        ACSPCSocketListener.LaunchListeningInterface()
        Return TestUnit.Connect(TestUnit.PORT_ACSPC_TCP, Function() ACSPCSocketListener.handler)
    End Function

    <Fact>
    Public Sub KeepAliveAnswersWithTheSerialNumber()
        Using cl As TcpClient = Client()
            TestUnit.SendLine(cl, "KA")
            Assert.Equal("KA;" & TestUnit.SN, TestUnit.ReadLine(cl))
            Assert.True(ACSPCSocketListener.blnKAInterface)
        End Using
    End Sub

    <Fact>
    Public Sub IniIsReadAndWritten()
        File.WriteAllLines(PATH_APPLICATION & "R1234YFapp.ini", New String() {"[LAYOUT]", "acname = AC1234", "lang = IT", ""})
        Using cl As TcpClient = Client()
            TestUnit.SendLine(cl, "READINI;R1234YFapp.ini;LAYOUT;acname")
            Assert.Equal("READINI;AC1234", TestUnit.ReadLine(cl))
            TestUnit.SendLine(cl, "WRITEINI;R1234YFapp.ini;LAYOUT;acname;AC1X34")
            Assert.Equal("WRITEINI;OK", TestUnit.ReadLine(cl))
            Assert.Equal("AC1X34", app_ReadIni(PATH_APPLICATION & "R1234YFapp.ini", "LAYOUT", "acname"))
            TestUnit.SendLine(cl, "WRITEINI;R1234YFapp.ini;LAYOUT;nokey;1")
            Assert.Equal("WRITEINI;ERROR", TestUnit.ReadLine(cl))
        End Using
    End Sub

    <Fact>
    Public Sub WrongDateIsRefused()
        ' A valid date would set the clock (on Mono the VB runtime refuses to, so this machine's clock is
        ' never changed); the test sends day 32, which SetDateTime refuses before that.
        Using cl As TcpClient = Client()
            TestUnit.SendLine(cl, "SETDATETIME;32;13;2024;10;30")
            Assert.Equal("SETDATETIME;ERROR", TestUnit.ReadLine(cl))
        End Using
    End Sub

    <Fact>
    Public Sub SignedFilesGoBothWays()
        Dim content As Byte() = Encoding.ASCII.GetBytes("R1234YF application")
        Dim signed As Byte() = Encoding.ASCII.GetBytes(TestUnit.SN & "R1234YF application")
        Using cl As TcpClient = Client()
            ' App download: announced, then its bytes; the flag holds while they come.
            TestUnit.SendLine(cl, "PUTFILE;newapp.exe;" & signed.Length)
            Assert.True(TestUnit.WaitFor(Function() ACSPCSocketListener.blnComunicationAppDownload))
            TestUnit.SendBytes(cl, signed)
            Assert.Equal("PUTFILE;OK", TestUnit.ReadLine(cl))
            Assert.False(ACSPCSocketListener.blnComunicationAppDownload)
            Assert.Equal(content, File.ReadAllBytes(PATH_APPLICATION & "newapp.exe"))

            TestUnit.SendLine(cl, "GETFILE;newapp.exe")
            Assert.Equal("GETFILE;newapp.exe;" & signed.Length, TestUnit.ReadLine(cl))
            Assert.Equal(signed, TestUnit.ReadBytes(cl, signed.Length))

            ' Signed for another unit: refused and not kept.
            Dim other As Byte() = Encoding.ASCII.GetBytes("AC1234OTHER99R1234YF application")
            TestUnit.SendLine(cl, "PUTFILE;other.exe;" & other.Length)
            TestUnit.SendBytes(cl, other)
            Assert.Equal("PUTFILE;ERROR", TestUnit.ReadLine(cl))
            Assert.False(File.Exists(PATH_APPLICATION & "other.exe"))
        End Using
    End Sub

    <Fact>
    Public Sub ResetEmptiesTheFlash()
        ' app_Reset lists folders, which needs the unit's file-system stand-in; without it only the answer is
        ' checked.
        Directory.CreateDirectory(PATH_FLASH)
        File.WriteAllText(PATH_FLASH & "R1234YF_values.iniupd", "x")
        File.WriteAllText(PATH_APPLICATION & "keep.txt", "x")
        Using cl As TcpClient = Client()
            TestUnit.SendLine(cl, "RESET;1")
            Assert.Equal("RESET;Ok", TestUnit.ReadLine(cl))
        End Using
        If TestUnit.MappedPaths Then
            Assert.False(File.Exists(PATH_FLASH & "R1234YF_values.iniupd"))
            Assert.True(File.Exists(PATH_APPLICATION & "keep.txt"))
        End If
    End Sub

End Class
