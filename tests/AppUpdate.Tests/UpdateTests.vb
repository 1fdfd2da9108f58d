Imports System.IO
Imports System.Reflection
Imports R1234YFapp

' The station's update jobs as its start-up runs them (modMain.main).
Public Class UpdateTests
    ' Each test runs in a unit of its own. The program's globals and the I/O library's configuration are
    ' the process's, shared with the station other tests bring up (Station.vb): they are put back after.
    Private Shared Sub OwnUnit(ByVal body As Action(Of Unit))
        Dim ini = If(gauIni Is Nothing, Nothing, CType(gauIni.Clone(), UDT_INI()))
        Dim nfIni = gstrNfIni, path = modApp.App.strPath, refrigerant = gblnRefrigerantType
        Dim dbs = gauDbIds, online = gblnDbOnLine, language = modLingue.gidLngg, codePage = gCodePage, splash = modMain.fSplash
        Try
            Using u As New Unit()
                body(u)
            End Using
        Finally
            gauIni = ini : gstrNfIni = nfIni : modApp.App.strPath = path : gblnRefrigerantType = refrigerant
            gauDbIds = dbs : gblnDbOnLine = online : modLingue.gidLngg = language : gCodePage = codePage
            modMain.fSplash = splash
            If Station.Root IsNot Nothing Then Station.Run(Sub()
                                                               io_Readconfiguration(0)
                                                               app_VerifyAndProgramPrinter_mPLUS2()
                                                           End Sub)
        End Try
    End Sub

    ''' <summary>
    ''' U03: the updater left a pending update in \NANDFlash\ (the unit's settings and calibration in clear,
    ''' the package's settings as .iniupd in the CRYPT form, another file) and a protected database (.dba).
    ''' At start the settings are decrypted and merged key by key into the files the library writes (kept,
    ''' then updated), the other file is put into the application folder, \NANDFlash\ is emptied and the
    ''' database is listed.
    ''' </summary>
    <Fact>
    Public Sub PendingUpdateIsMergedAtStart()
        OwnUnit(Sub(u)
            File.WriteAllText(u.Host("NANDFlash/R1234YF_values.ini"), "fTimeVacuum=20.00" & vbCrLf & "fTimeLeakTest=5.00" & vbCrLf)
            File.WriteAllText(u.Host("NANDFlash/R1234YF_gz.ini"), "P1_LP = -4.3125;0.00000263" & vbCrLf)
            File.WriteAllText(u.Host("NANDFlash/upd.plain"), "fAdjustFill=7.00" & vbCrLf)
            updR1234YF.modApp.CryptFile(u.Host("NANDFlash/upd.plain"), 55, u.Host("NANDFlash/R1234YF_values.iniupd"))
            File.Delete(u.Host("NANDFlash/upd.plain"))
            File.WriteAllText(u.Host("NANDFlash/newfile.txt"), "new")
            File.WriteAllText(u.Host("NANDFlash/ac/dbecold.dba"), "database")
            modApp.App.strPath = "\NANDFlash\ac\"
            gblnRefrigerantType = False

            ' As main: decrypt, settings table, the library's configuration (it writes the files the update
            ' moved away), the merge (update files present), the DB list.
            app_DecryptINIUpdates()
            app_IniSetup()
            gstrNfIni = modApp.App.strPath & "R1234YFapp.ini"
            io_Readconfiguration(0)
            modMain.fSplash = New frmSplash()
            GetType(frmMain).Assembly.GetType("R1234YFapp.modMain").GetMethod("RecoveryOldValues", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)
            Assert.True(db_GetDBList())

            Dim values As String = File.ReadAllText(u.Host("NANDFlash/ac/R1234YF_values.ini"))
            Assert.Contains("fTimeVacuum = 20.00", values)
            Assert.Contains("fAdjustFill = 7.00", values)
            Assert.Contains("fTimeLeakTest = 5.00", values)
            Assert.Contains("P1_LP = -4.3125;0.00000263", File.ReadAllText(u.Host("NANDFlash/ac/R1234YF_gz.ini")))
            Assert.Equal("new", File.ReadAllText(u.Host("NANDFlash/ac/newfile.txt")))
            Assert.Empty(Directory.GetFiles(u.Host("NANDFlash")))
            Assert.Equal("dbecold.db", gauDbIds(0).strNf)
            Assert.True(File.Exists(u.Host("NANDFlash/ac/dbecold.db")))
        End Sub)
    End Sub

    ''' <summary>
    ''' U04: at start the I/O library programs the power board when the firmware it carries differs from the
    ''' board's: CHANGE_POWER_BOARD, then PROGRAM_POWER_BOARD_LOOP until the progress is complete, as main
    ''' loops; the board then has the new version.
    ''' </summary>
    <Fact>
    Public Sub PowerBoardIsProgrammedWithTheLibrarysFirmware()
        OwnUnit(Sub(u)
            File.WriteAllText(u.Host("board.txt"), "power_board_firmware=1001" & vbLf)
            File.WriteAllText(u.Host("eeprom.txt"), "power_board_version=1000" & vbLf)
            Assert.Equal("1.0.0.0", io_getVersionPowerBoard())

            Dim total, done, stp As Integer, version As String = ""
            stp = 2
            io_IoUtility(IOUTILITY.CHANGE_POWER_BOARD, "", total, done, stp)
            Dim loops As Integer = 0
            Do
                io_IoUtility(IOUTILITY.PROGRAM_POWER_BOARD_LOOP, version, total, done, stp)
                loops += 1
            Loop Until stp = 0 Or (done >= total And stp = 1) Or loops > 10

            Assert.Equal(1, stp)
            Assert.Equal("1001", version)
            Assert.Equal("1.0.0.1", io_getVersionPowerBoard())
            ' At the next start there is nothing left to program.
            io_IoUtility(IOUTILITY.CHANGE_POWER_BOARD, "", total, done, stp)
            io_IoUtility(IOUTILITY.PROGRAM_POWER_BOARD_LOOP, version, total, done, stp)
            Assert.Equal(0, stp)
        End Sub)
    End Sub

    ''' <summary>U05: a language change gives the printer the code page of the language.</summary>
    <Fact>
    Public Sub PrinterGetsTheCodePageOfTheLanguage()
        OwnUnit(Sub(u)
            modLingue.gidLngg = modLingue.LNGG.RU
            Assert.Equal(0, app_VerifyAndProgramPrinter_mPLUS2())
            Assert.Contains("printer_codepage=46", File.ReadAllText(u.Host("board.txt")))
            modLingue.gidLngg = modLingue.LNGG.PL
            app_VerifyAndProgramPrinter_mPLUS2()
            Assert.Contains("printer_codepage=45", File.ReadAllText(u.Host("board.txt")))
        End Sub)
    End Sub
End Class
