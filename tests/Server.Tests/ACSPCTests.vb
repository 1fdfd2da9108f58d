' S7, the ACSPC TCP channel of the PC service tool.
<Collection("Server")>
Public Class ACSPCTests
    ''' <summary>
    ''' The fixture shared by the whole collection; its U maps unit paths such as NANDFlash/ac to
    ''' folders on this machine, so the tests can prepare and check the files the channel reads and
    ''' writes.
    ''' </summary>
    Private ReadOnly unit As ServerUnit

    Public Sub New(ByVal unit As ServerUnit)
        Me.unit = unit
    End Sub

    ''' <summary>
    ''' Each test starts the listener this way and gets a client only after
    ''' ACSPCSocketListener.handler shows this client's port as its remote end, so no command is
    ''' sent before the listener has taken the connection.
    ''' </summary>
    Private Shared Function Connect() As TcpClient
        ACSPCSocketListener.LaunchListeningInterface()
        Return Client.Connect(ServerUnit.PORT_ACSPC_TCP, Function() ACSPCSocketListener.handler)
    End Function

    <Fact>
    Public Sub KeepAliveAnswersWithTheSerialNumber()
        Using cl As TcpClient = Connect()
            Client.SendLine(cl, "KA")
            ' The serial number is the first line of unitinfo.txt, which the fixture writes, so
            ' the expected line is "KA;AC1234TEST001".
            Assert.Equal("KA;" & ServerUnit.SN, Client.ReadLine(cl))
            Assert.True(ACSPCSocketListener.blnKAInterface)
        End Using
    End Sub

    <Fact>
    Public Sub IniIsReadAndWritten()
        ' The commands below name the file alone, and the server finds it under NANDFlash/ac,
        ' where it is written here.
        File.WriteAllLines(unit.U.Host("NANDFlash/ac/R1234YFapp.ini"), New String() {"[LAYOUT]", "acname = AC1234", "lang = IT", ""})
        Using cl As TcpClient = Connect()
            Client.SendLine(cl, "READINI;R1234YFapp.ini;LAYOUT;acname")
            ' READINI answers with the value only, after the command name: AC1234, not "acname =
            ' AC1234".
            Assert.Equal("READINI;AC1234", Client.ReadLine(cl))
            Client.SendLine(cl, "WRITEINI;R1234YFapp.ini;LAYOUT;acname;AC1X34")
            Assert.Equal("WRITEINI;OK", Client.ReadLine(cl))
            ' The rewritten line keeps the "key = value" form with spaces around the equals sign,
            ' since the check matches whole lines.
            Assert.Contains("acname = AC1X34", File.ReadAllLines(unit.U.Host("NANDFlash/ac/R1234YFapp.ini")))
            ' A key missing from the section is refused with ERROR.
            Client.SendLine(cl, "WRITEINI;R1234YFapp.ini;LAYOUT;nokey;1")
            Assert.Equal("WRITEINI;ERROR", Client.ReadLine(cl))
        End Using
    End Sub

    <Fact>
    Public Sub DateAndTimeSetTheUnitsClock()
        ' The unit's clock, which the stand-ins keep apart from this machine's: two minutes on, then back.
        Dim d As Date = Now.AddMinutes(2)
        ' Seconds are dropped because SETDATETIME carries only day, month, year, hour and minute:
        ' 10:31:47 plus two minutes becomes 10:33:00.
        d = New Date(d.Year, d.Month, d.Day, d.Hour, d.Minute, 0)
        Try
            Using cl As TcpClient = Connect()
                ' Day 32 and month 13 are out of range, so the first request is refused.
                Client.SendLine(cl, "SETDATETIME;32;13;2030;10;30")
                Assert.Equal("SETDATETIME;ERROR", Client.ReadLine(cl))
                Client.SendLine(cl, "SETDATETIME;" & d.Day & ";" & d.Month & ";" & d.Year & ";" & d.Hour & ";" & d.Minute)
                Assert.Equal("SETDATETIME;OK", Client.ReadLine(cl))
                ' Now must come within 30 seconds of d; WaitFor times itself with a Stopwatch, so
                ' moving the clock doesn't cut or stretch its 10 s wait.
                Assert.True(Client.WaitFor(Function() Math.Abs((Now - d).TotalSeconds) < 30))
            End Using
        Finally
            ' Runs even when an assert fails, so the moved clock doesn't carry into later tests.
            File.Delete(unit.U.Host(".ce/clock"))
        End Try
    End Sub

    <Fact>
    Public Sub SignedFilesGoBothWays()
        Dim content As Byte() = Encoding.ASCII.GetBytes("R1234YF application")
        ' The signed form is the 13-character serial number followed by the 19-byte content, 32
        ' bytes in all; only the content is stored.
        Dim signed As Byte() = Encoding.ASCII.GetBytes(ServerUnit.SN & "R1234YF application")
        Using cl As TcpClient = Connect()
            ' App download: announced, then its bytes; the flag holds while they come.
            Client.SendLine(cl, "PUTFILE;newapp.exe;" & signed.Length)
            ' The flag has to be up after the announce line and before the bytes are sent.
            Assert.True(Client.WaitFor(Function() ACSPCSocketListener.blnComunicationAppDownload))
            Client.SendBytes(cl, signed)
            Assert.Equal("PUTFILE;OK", Client.ReadLine(cl))
            Assert.False(ACSPCSocketListener.blnComunicationAppDownload)
            Assert.Equal(content, File.ReadAllBytes(unit.U.Host("NANDFlash/ac/newapp.exe")))

            Client.SendLine(cl, "GETFILE;newapp.exe")
            ' GETFILE answers with the signed length, 32, and the signed bytes, so the serial
            ' number is put in front of the stored content again.
            Assert.Equal("GETFILE;newapp.exe;" & signed.Length, Client.ReadLine(cl))
            Assert.Equal(signed, Client.ReadBytes(cl, signed.Length))

            ' Signed for another unit: refused and not kept.
            Dim other As Byte() = Encoding.ASCII.GetBytes("AC1234OTHER99R1234YF application")
            ' The prefix has the serial number's 13 characters but not its value.
            Client.SendLine(cl, "PUTFILE;other.exe;" & other.Length)
            Client.SendBytes(cl, other)
            Assert.Equal("PUTFILE;ERROR", Client.ReadLine(cl))
            Assert.False(File.Exists(unit.U.Host("NANDFlash/ac/other.exe")))
        End Using
    End Sub

    <Fact>
    Public Sub ResetEmptiesTheFlash()
        ' Both files exist before the reset, so the asserts after it show which one RESET;1
        ' removes.
        File.WriteAllText(unit.U.Host("NANDFlash/R1234YF_values.iniupd"), "x")
        File.WriteAllText(unit.U.Host("NANDFlash/ac/keep.txt"), "x")
        Using cl As TcpClient = Connect()
            Client.SendLine(cl, "RESET;1")
            ' The reply is "Ok" in mixed case, not "OK" as in the other commands.
            Assert.Equal("RESET;Ok", Client.ReadLine(cl))
        End Using
        Assert.False(File.Exists(unit.U.Host("NANDFlash/R1234YF_values.iniupd")))
        Assert.True(File.Exists(unit.U.Host("NANDFlash/ac/keep.txt")))
    End Sub

End Class
