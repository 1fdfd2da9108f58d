Imports System.Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports Ionic.Zip


Module modApp

#Region "Constants"
    ' api constants, variables, types ,declare

    Public NP_SDMEMORY As String = "\SDMemory\"
    ''' <summary>
    ''' Folder on internal flash that holds the installed application files. The install, backup,
    ''' recovery, upgrade and reset routines all read or rebuild its top-level files, and
    ''' app_Recovery deletes and recreates it.
    ''' </summary>
    Public Const PATH_APPLICATION = "NANDFlash\ac\"
    'SD Folder
    Public PATH_INSTALL As String = "SDMemory\i\"
    ''' <summary>
    ''' Folders on the removable card. i holds a new package plus any nk*.bin OS image and splash
    ''' bitmap, and u holds upgrade files. r holds one timestamped backup subfolder per backup run.
    ''' sw_updates holds zip packages and the os subfolder that app_SelectZIPPacket fills.
    ''' </summary>
    Public PATH_UPGRADE As String = "SDMemory\u\"
    Public PATH_RECOVERY As String = "SDMemory\r\"
    Public PATH_DOWNLOAD As String = "SDMemory\sw_updates\"

    ''' <summary>
    ''' Flash root. app_Install and app_Upgrade put configuration copies and decoded values files
    ''' here. app_Install first deletes every file directly under it, and app_Reset empties it.
    ''' </summary>
    Public Const PATH_FLASH = "NANDFlash\"

    'NandFlash: Application
    Public Const NF_LIB = "1234YFlib.dll"
    Public Const NF_LIBGPIO = "\Windows\1234YF_io.dll"

    Public Const NF_APPLICATION = "R1234YFapp.exe"
    ''' <summary>
    ''' The two values files and their two .fs companions are stored on the card XOR-encoded behind
    ''' the CRYPT marker. They are decoded when copied back to flash.
    ''' </summary>
    Public Const NF_INI_VALUES_APPLICATION = "R1234YF_values.ini"
    Public Const NF_INI_VALUES_GZ = "R1234YF_gz.ini"
    Public Const NF_INI_VALUES_APP = "R1234YFapp.ini"
    Public Const NF_INI_VALUES_APPLICATION_FS = "R1234YF_values.fs"
    Public Const NF_INI_VALUES_GZ_FS = "R1234YF_gz.fs"
    ''' <summary>
    ''' Its presence in the install folder, alone or with an OS image, drives the boot loader logo
    ''' update and the reboot prompt in app_NeedReboot.
    ''' </summary>
    Public Const NF_SPLASH_NEW = "splashnew.bmp"
    Public Const NF_PROD_TEST = "R1234YF_prod.ini"

    Public Const SYSTEM_PATH = "\Windows\"
    ''' <summary>
    ''' Library and driver are copied from the card root into the Windows folder before an OS image
    ''' is flashed, and only when the library file is not already there.
    ''' </summary>
    Public Const DLL_NAME_SYSUPD = "sysupdsdk.dll"
    Public Const DRIVER_NAME_SYSUPD = "SysUpdate.Dll"
    Public Const DLL_NAME_IOLIB = "1234yf_io.dll"

    Public Const SN_PRODUCTIONX = "XXXXXXXXXXXXX"
    Public Const SN_PRODUCTION_IXDALIN = "XXXXXXXXX"
    Public Const SN_PRODUCTIONX_2 = "?????????????"
    Public Const SN_PRODUCTION_IXDALIN_2 = "?????????"

    Public Const PRODUCTION_PSW = "54321"
    Public Const SERVICE_PSW = "12345"
    Public Const DEVELOPMENT_PSW = "34847"
    Public Const SPAREPART_PSW = "47273"
    Public gstrPsw As String
    ' forse non più usata...
    Public gblnWriteLOGVB As Boolean = False
    Public gblnInputBoxEnable As Boolean = True

    Public Enum DATETYPE
        APPLICATION = 0
        PRODUCTION = 1
    End Enum
    'Time
    Public uHead As UDT_DBHEADER
    Public gDateType As DATETYPE


    'esito generico delle funzioni
    Public Enum RETVAL
        ''' <summary>
        ''' Result codes shared by the file helpers and the install routines. app_ExistFile reports
        ''' a missing file as Dir_non_adatta. app_ExistFiles reports both an empty match and an
        ''' unreadable folder as Dir_inesistente.
        ''' </summary>
        Ok = 0
        Errore
        Operazione_terminata
        Operazione_non_possibile
        Dir_inesistente
        Non_esiste_Dir_Recovery
        Dir_non_adatta
    End Enum

    ''' <summary>
    ''' Receives the result of the restore that app_Install runs when it finds the OS.txt marker.
    ''' </summary>
    Public gidRetVal As RETVAL


    Public Enum UNITCONFIGRATION
        OTHER = 0
        MB = 100
        PSA = 200
    End Enum
    Public gUnitConfiguration As UNITCONFIGRATION


    Public gstrNfIni As String
    Public gblnIde As Boolean
    Public astr() As String
    Public ias As Integer = -1

    ''' <summary>
    ''' Record of application, OS and firmware version parts with descriptive strings; App is the
    ''' module-wide instance of it.
    ''' </summary>
    Public Structure UDT_APP

        Dim strPath As String
        Dim strName As String
        Dim strVersion As String
        ' versione dell'applicazione
        Dim intVersionMax As Integer
        Dim intVersionMin As Integer
        Dim intVersionRev As Integer
        Dim intVersionBld As Integer
        Dim intResX As Integer
        Dim intResY As Integer
        ' versione del OS
        Dim OsVersionMax As Integer
        Dim OsVersionMin As Integer
        Dim OsVersionRev As Integer
        Dim OsVersionBld As Integer
        Dim strOsVersion As String
        '////////// Fw ////////
        Dim FwVersionMax As Integer
        Dim FwVersionMin As Integer
        Dim FwVersionRev As Integer
        Dim FwVersionBld As Integer
        Dim strFwVersion As String
        '/////////////////////
        Dim Platform As Integer
        Dim strPlatform As String
        Dim strTitle As String
        Dim strCompany As String
        Dim strProduct As String
        Dim strCopyright As String
        Dim strTrademark As String
        Dim strGuid As String
        Dim strDesc As String

    End Structure

    Public Structure UDT_DBHEADER
        Dim TypeDB As UShort
        Dim VersioneDB As UShort
        Dim DimDB As UInteger
        Dim DimAreaPtr As UInteger
        Dim ptrAreaMSGValori As UInteger
        Dim ptrAreaSelezioneAuto As UInteger
        Dim ptrAreaDatiAuto As UInteger
        Dim ptrAreaDiagnostica_1105 As UInteger
        Dim ptrAreaDiagnostica As UInteger
        Dim ptrAreaEsiti As UInteger
        Dim ptrAreaMSGLingua As UInteger
        Dim ptrTblBlockMsg As UInteger
        Dim numLivelliSelAuto As Short
        Dim numLingue As UShort
        Dim ptrLingua As UInteger
    End Structure

    Public App As UDT_APP

#End Region

    ''' <summary>
    ''' Wraps Directory.Exists so callers can compare against RETVAL.Ok instead of a Boolean.
    ''' </summary>
    Public Function app_ExistDir(ByVal strPath As String) As RETVAL
        Dim ris As Boolean
        Dim esito As RETVAL
        ris = Directory.Exists(strPath)
        esito = IIf(ris = True, RETVAL.Ok, RETVAL.Dir_inesistente)
        app_ExistDir = esito
    End Function
    ''' <summary>
    ''' Wraps File.Exists. A missing file yields Dir_non_adatta rather than Dir_inesistente, so
    ''' callers test only for RETVAL.Ok.
    ''' </summary>
    Public Function app_ExistFile(ByVal strPath As String) As RETVAL
        Dim ris As Boolean
        Dim esito As RETVAL
        ris = File.Exists(strPath)
        esito = IIf(ris = True, RETVAL.Ok, RETVAL.Dir_non_adatta)
        app_ExistFile = esito
    End Function

    ''' <summary>
    ''' Ok when at least one file matches the wildcard, e.g. "nk*.bin" in the install folder. A
    ''' missing folder makes GetFiles throw, which is caught and reported the same way as no match.
    ''' </summary>
    Public Function app_ExistFiles(ByVal strPath As String, ByVal strExt As String) As RETVAL
        Dim strFiles() As String
        Try
            strFiles = Directory.GetFiles(strPath, strExt)
            app_ExistFiles = IIf(strFiles.Length > 0, RETVAL.Ok, RETVAL.Dir_inesistente)
        Catch
            app_ExistFiles = RETVAL.Dir_inesistente
        End Try
    End Function


    ''' <summary>
    ''' Writes the serial number as a prefix followed by the whole source file. A 13-character ASCII
    ''' serial and a 1000-byte exe give a 1013-byte copy, and CreateFileNotSigned removes the prefix
    ''' again. The returned Boolean is never assigned.
    ''' </summary>
    Private Function CreateFileSigned(ByVal nfsource As String, ByVal nfdest As String, ByVal sign As String, Optional ByVal blnDeleteSource As Boolean = False) As Boolean
        Dim Functionres As Boolean ' returns False
        Dim FsTarget As FileStream
        Dim FsIn As FileStream
        Dim bFileContent() As Byte
        FsIn = File.Open(nfsource, FileMode.Open, FileAccess.Read)
        FsTarget = File.Open(nfdest, FileMode.Create, FileAccess.Write)
        ReDim bFileContent(CInt(FsIn.Length))
        Dim bSign() As Byte
        ' GetBytes does not emit the byte-order mark even though the encoding is built with it.
        ' The prefix is therefore exactly the encoded serial, one byte per ASCII character.
        bSign = New UTF8Encoding(True).GetBytes(sign)
        FsTarget.Write(bSign, 0, bSign.GetLength(0))
        FsIn.Read(bFileContent, 0, FsIn.Length)
        FsTarget.Write(bFileContent, 0, FsIn.Length)
        FsIn.Close()
        FsTarget.Close()
        If blnDeleteSource = True Then
            File.Delete(nfsource)
        End If
        Return Functionres
    End Function

    ''' <summary>
    ''' Reverses CreateFileSigned by reading the whole signed file and writing it back without its
    ''' first sign.Length bytes. The sign argument only supplies that length, so it must be as long
    ''' as the serial used when the copy was signed.
    ''' </summary>
    Private Function CreateFileNotSigned(ByVal nfsource As String, ByVal nfdest As String, ByVal sign As String, Optional ByVal blnDeleteSource As Boolean = False) As Boolean
        Dim Functionres As Boolean ' returns False
        Dim FsTarget As FileStream
        Dim FsIn As FileStream
        Dim bFileContent() As Byte
        FsIn = File.Open(nfsource, FileMode.Open, FileAccess.Read)
        FsTarget = File.Open(nfdest, FileMode.Create, FileAccess.Write)
        ReDim bFileContent(CInt(FsIn.Length))
        FsIn.Read(bFileContent, 0, FsIn.Length)
        ' For a 1013-byte signed file and a 13-character serial this writes bytes 13 to 1012,
        ' which are the original 1000 bytes.
        FsTarget.Write(bFileContent, sign.Length, (FsIn.Length - sign.Length))
        FsIn.Close()
        FsTarget.Close()
        If blnDeleteSource = True Then
            File.Delete(nfsource)
        End If
        Return Functionres
    End Function

    ''' <summary>
    ''' Copies the hardware clock into the system clock, so the backup folder timestamps built right
    ''' after it come from the RTC.
    ''' </summary>
    Public Sub app_SetDayTimeFromRTCtoWin()
        Dim giorno, ora, mese, anno, minuti, secondi As Integer
        Dim df As Date
        io_IoUtility(IOUTILITY.HSTSsReadRtcDay, 1, anno, mese, giorno)
        io_IoUtility(IOUTILITY.HSTSsReadRtcTime, 1, ora, minuti, secondi)
        Try
            ' New Date throws when the RTC returns an impossible value such as month 0, which
            ' sends control to the fallback below.
            df = New Date(anno, mese, giorno, ora, minuti, secondi)
            Today = df.Date
            TimeOfDay = df
        Catch
            ' The fallback rebuilds the date from the current system time, so the clock is set to
            ' the value it already has. The padded strings are converted back to Integer, so the
            ' padding has no effect.
            giorno = CStr(Now.Day).PadLeft(2, "0")
            mese = CStr(Now.Month).PadLeft(2, "0")
            anno = CStr(Now.Year).PadLeft(4, "0")
            ora = CStr(Now.Hour).PadLeft(2, "0")
            minuti = CStr(Now.Minute).PadLeft(2, "0")
            secondi = CStr(Now.Second).PadLeft(2, "0")
            df = New Date(anno, mese, giorno, ora, minuti, secondi)
            Today = df.Date
            TimeOfDay = df
        End Try

    End Sub

    '___________________________________________________________________
    'orders a unidimentional array
    Public Sub app_BubbleSort(ByVal arrayDaOrdinare() As Object)
        ' Sorts in place: the array is a reference, so ByVal still lets swaps reach the caller.
        ' Each outer pass moves the largest remaining element to the end. For example,
        ' {"c","a","b"} is ordered after two passes, and the remaining passes change nothing.
        Dim i, n As Integer
        For i = 0 To arrayDaOrdinare.GetUpperBound(0)
            For n = 0 To arrayDaOrdinare.GetUpperBound(0) - 1
                ' Comparison is late-bound on Object, so string arrays compare as strings. Backup
                ' folder names of the form serial_yyyy.MM.dd_HH.mm.ss therefore sort oldest first
                ' for the same serial, because every field is zero-padded and ordered from most to
                ' least significant.
                If arrayDaOrdinare(n) > arrayDaOrdinare(n + 1) Then scambiaValori(arrayDaOrdinare, n)
            Next n
        Next i
    End Sub

    '___________________________________________________________________
    Private Sub scambiaValori(ByVal arrayDaOrdinare() As Object, ByVal primo As Object)
        ' Swaps positions primo and primo+1; primo arrives as Object, so the index arithmetic is
        ' late-bound.
        Dim x As Object
        x = arrayDaOrdinare(primo)
        arrayDaOrdinare(primo) = arrayDaOrdinare(primo + 1)
        arrayDaOrdinare(primo + 1) = x
    End Sub

    ''' <summary>
    ''' Runs in two phases keyed on the OS.txt marker on the card. Without the marker it backs up
    ''' the application to a new recovery folder, then moves configuration files to the flash root
    ''' unless an OS image or splash waits. With the marker, written by app_Check_and_Update_Splash
    ''' before a reboot, it restores the newest backup and the saved EEPROM data. Either way it then
    ''' starts an OS flash or copies the install folder into place.
    ''' </summary>
    Public Function app_Install() As RETVAL

        Dim blnExistDir As Boolean
        Dim strPathSrc, strPathTrg, strName As String
        Dim i As Integer = 0
        app_Install = RETVAL.Ok
        Dim blnUpdate As Boolean
        Try

            ' test esistenza della directory per l'installazione del progetto
            blnExistDir = Directory.Exists(PATH_APPLICATION)
            ' Creates the application folder when absent, so the later file listings cannot fail
            ' on a missing folder.
            If blnExistDir = False Then
                Directory.CreateDirectory(PATH_APPLICATION)
                blnExistDir = Directory.Exists(PATH_APPLICATION)
            End If

            blnUpdate = False

            ' No marker means this start does not follow an OS/logo update.
            If Not File.Exists(NP_SDMEMORY & "OS.txt") Then
                If blnExistDir = True Then
                    blnExistDir = Directory.Exists(PATH_RECOVERY)
                    If blnExistDir = True Then
                        ' copiatura e cancellazione dei file
                        di = New DirectoryInfo(PATH_APPLICATION)
                        ' Snapshot of the installed files taken before anything is moved; the loop
                        ' below works from this array even as files are deleted.
                        aryFi = di.GetFiles("*.*")
                        If aryFi.Length > 0 Then
                            ' Sets the system clock from the RTC before Now is read for the folder
                            ' name.
                            app_SetDayTimeFromRTCtoWin()
                            ' The folder name is serial_yyyy.MM.dd_HH.mm.ss with two-digit fields,
                            ' e.g. hour 9 becomes 09. This lets app_BubbleSort later find the
                            ' newest backup as the last name.
                            strPathSrc = PATH_RECOVERY + gstrSerialNumber & "_" & String.Format("{0:00}.{1:00}.{2:00}", Now.Year, Now.Month, Now.Day) & "_" & String.Format("{0:00}.{1:00}.{2:00}", Now.Hour, Now.Minute, Now.Second)
                            Try
                                Directory.CreateDirectory(strPathSrc)
                                strPathSrc = strPathSrc & "\"
                            Catch ex As Exception
                                app_MsgBox(Err.Description, MSGBOXTYP.ALARM)
                                app_Install = RETVAL.Operazione_non_possibile
                                Exit Function
                            End Try

                            Dim astr() As String
                            ' Clears every file directly under the flash root before the loop
                            ' refills it with configuration copies from the application folder.
                            astr = Directory.GetFiles(PATH_FLASH)
                            If astr.Length > 0 Then
                                For i = 0 To astr.Length - 1
                                    File.Delete(astr(i))
                                Next
                            End If
                            ' aggiornamento applicazione
                            fMain.pb.Maximum = aryFi.Length + 1
                            ' The bar maximum is one above the file count and the value counts
                            ' from 1, so the bar stops one step short of full.
                            fMain.pb.Value = 0
                            fMain.pb.Visible = True
                            i = 1
                            For Each fi In aryFi

                                Select Case fi.Name.ToLower

                                    ' The executable is backed up with the serial number prefixed;
                                    ' app_Recovery strips it on restore.
                                    Case NF_APPLICATION.ToLower
                                        strPathTrg = strPathSrc & fi.Name
                                        CreateFileSigned(PATH_APPLICATION & fi.Name, strPathTrg, gstrSerialNumber, False)

                                    ' Values and .fs files are backed up XOR-encoded with key 55
                                    ' behind the CRYPT marker. CryptFile copies a file unchanged
                                    ' if it already carries the marker.
                                    Case NF_INI_VALUES_APPLICATION.ToLower, NF_INI_VALUES_GZ.ToLower, _
                                                    NF_INI_VALUES_APPLICATION_FS.ToLower, NF_INI_VALUES_GZ_FS.ToLower
                                        strPathTrg = strPathSrc & fi.Name
                                        CryptFile(PATH_APPLICATION & fi.Name, 55, strPathTrg)

                                    Case Else
                                        strPathTrg = strPathSrc & fi.Name
                                        File.Copy(PATH_APPLICATION & fi.Name, strPathTrg, True)
                                End Select

                                ' installazione del OS nel caso di aggiornamento
                                If app_ExistFiles(PATH_INSTALL, "nk*.bin") <> RETVAL.Ok And app_ExistFile(PATH_INSTALL & NF_SPLASH_NEW) <> RETVAL.Ok Then
                                    ' Only when no OS image and no splash wait in the install
                                    ' folder does each file leave the application folder. Files
                                    ' other than .exe and .dll are first copied to the flash root.
                                    ' With an update pending, the application folder is left
                                    ' intact.
                                    strName = fi.Name
                                    ' cancella eventuali file di configurazione 
                                    If strName.IndexOf(".exe", StringComparison.CurrentCultureIgnoreCase) = -1 And _
                                                  strName.IndexOf(".dll", StringComparison.CurrentCultureIgnoreCase) = -1 Then
                                        ' Any older copy at the flash root is deleted before the
                                        ' overwrite-copy.
                                        blnExistDir = File.Exists(PATH_FLASH & fi.Name)
                                        If blnExistDir = True Then
                                            File.Delete(PATH_FLASH & fi.Name)
                                        End If
                                        File.Copy((PATH_APPLICATION & fi.Name), (PATH_FLASH & fi.Name), True)
                                    End If
                                    File.Delete((PATH_APPLICATION & fi.Name))
                                End If
                                fMain.pb.Value = i
                                i = i + 1
                            Next
                        End If
                    Else
                        ' Without a recovery folder no backup can be made, so installation stops
                        ' before anything is changed.
                        app_Install = RETVAL.Non_esiste_Dir_Recovery
                        Exit Function
                    End If
                End If
            Else
                ' effettuare il ripristino e l'installazione nel caso di presenza di file di aggiornamento e OS e app
                ' ripristino
                Dim astr() As String
                ' Restores the newest backup: the folder names sort chronologically, so after
                ' sorting the last one is the most recent. Its result goes to gidRetVal and does
                ' not stop the install.
                astr = Directory.GetDirectories(PATH_RECOVERY)
                app_BubbleSort(astr)
                If astr.Length > 0 Then gidRetVal = app_Recovery(astr(astr.Length - 1) & "\")

                ' gestione della memorizzazione / ripristinodegli EEPROM
                app_CheckAndRestoreEEPROMData()

                ' installazione del OS nel caso di aggiornamento
                If app_ExistFiles(PATH_INSTALL, "nk*.bin") = RETVAL.Ok Or _
                    File.Exists(PATH_INSTALL & NF_SPLASH_NEW) Then

                    Dim af() As String
                    af = Directory.GetFiles(PATH_INSTALL)
                    ' An install folder with an OS image and/or splash and at most two files in
                    ' all, e.g. one nk*.bin and splashnew.bmp, is an OS/logo-only update. The
                    ' restored application is then left where it is; a third file means a full
                    ' package.
                    If af.Length <= 2 Then
                        blnUpdate = True
                    End If
                End If

                ' installazione del progetto se non installato o aggiornato il S.O
                If blnUpdate = False Then
                    ' Same move as in the first branch: configuration files go to the flash root
                    ' and everything leaves the application folder, which the install-folder copy
                    ' below repopulates.
                    di = New DirectoryInfo(PATH_APPLICATION)
                    aryFi = di.GetFiles("*.*")
                    If aryFi.Length > 0 Then
                        fMain.pb.Maximum = aryFi.Length + 1
                        fMain.pb.Value = 0
                        fMain.pb.Visible = True
                        i = 1
                        For Each fi In aryFi
                            strName = fi.Name
                            ' cancella eventuali file di configurazione 
                            If strName.IndexOf(".exe", StringComparison.CurrentCultureIgnoreCase) = -1 And _
                                          strName.IndexOf(".dll", StringComparison.CurrentCultureIgnoreCase) = -1 Then
                                blnExistDir = File.Exists(PATH_FLASH & fi.Name)
                                If blnExistDir = True Then
                                    File.Delete(PATH_FLASH & fi.Name)
                                End If
                                File.Copy((PATH_APPLICATION & fi.Name), (PATH_FLASH & fi.Name), True)
                            End If
                            File.Delete((PATH_APPLICATION & fi.Name))
                            fMain.pb.Value = i
                            i = i + 1
                        Next
                    End If
                End If
            End If

            ' installazione del OS o del logo nel caso di aggiornamento
            If app_Check_and_Update_OS() = False Then
                ' Reached when app_Check_and_Update_OS did not start an OS flash. If it did, this
                ' copy waits for the start after the reboot, when OS.txt exists and the call
                ' returns False.
                di = New DirectoryInfo(PATH_INSTALL)
                aryFi = di.GetFiles("*.*")
                If aryFi.Length > 0 Then
                    ' copiatura e cancellazione dei file
                    fMain.pb.Maximum = aryFi.Length + 1
                    fMain.pb.Value = 0
                    fMain.pb.Visible = True
                    i = 1
                    Dim strNKbin As String
                    ' Name of the OS image to skip when copying. The first nk*.bin found replaces
                    ' the default, so the image never lands in the application folder.
                    strNKbin = "nk.bin"

                    Dim astr() As String
                    astr = Directory.GetFiles(PATH_INSTALL, "nk*.bin")
                    If astr.Length > 0 Then
                        strNKbin = Path.GetFileName(astr(0))
                    End If

                    For Each fi In aryFi
                        Select Case fi.Name.ToLower
                            Case NF_INI_VALUES_APPLICATION.ToLower, _
                                    NF_INI_VALUES_GZ.ToLower, _
                                   NF_INI_VALUES_APP.ToLower
                                ' Decodes into a temporary name+"OK" file, then copies it to the
                                ' flash root with .ini replaced by .iniupd. For example,
                                ' R1234YF_values.ini becomes R1234YF_values.iniupd, the name
                                ' app_CheckUnitRefrigerant looks for. The temporary file is
                                ' deleted afterwards.
                                DecryptFile((PATH_INSTALL & fi.Name), 55, PATH_INSTALL & fi.Name & "OK")
                                ' cambiamento dell'estensione del file d init in eseguibile
                                strName = fi.Name
                                strName = strName.Replace(".ini", ".iniupd")
                                File.Copy((PATH_INSTALL & fi.Name & "OK"), PATH_FLASH & strName, True)
                                Application.DoEvents()
                                If File.Exists(PATH_INSTALL & fi.Name & "OK") Then
                                    File.Delete(PATH_INSTALL & fi.Name & "OK")
                                End If

                            ' The .fs files are decoded the same way but keep their names at the
                            ' flash root.
                            Case NF_INI_VALUES_APPLICATION_FS.ToLower, NF_INI_VALUES_GZ_FS.ToLower
                                DecryptFile((PATH_INSTALL & fi.Name), 55, PATH_INSTALL & fi.Name & "OK")
                                File.Copy((PATH_INSTALL & fi.Name & "OK"), PATH_FLASH & fi.Name, True)
                                If File.Exists(PATH_INSTALL & fi.Name & "OK") Then
                                    File.Delete(PATH_INSTALL & fi.Name & "OK")
                                End If

                            ' The splash bitmap reaches the application folder only on an empty
                            ' unit or when one was already installed, matching the rule in
                            ' app_Check_and_Update_Splash.
                            Case NF_SPLASH_NEW.ToLower
                                ' if unit is empty, splash must be installed
                                If gblnUnitEmpty Or gblnSplashPresent Then
                                    File.Copy((PATH_INSTALL & fi.Name), (PATH_APPLICATION & fi.Name), True)
                                End If

                            Case Else
                                ' The empty Then branch skips the OS image; every other file
                                ' overwrites its copy in the application folder.
                                If (fi.Name.ToLower = strNKbin.ToLower) Then
                                Else
                                    File.Copy((PATH_INSTALL & fi.Name), (PATH_APPLICATION & fi.Name), True)
                                End If

                        End Select
                        fMain.pb.Value = i
                        i = i + 1
                    Next
                End If

                ' cancellare il file OS.txt se non è stato ctoccato il S.O.
                If File.Exists(NP_SDMEMORY & "OS.txt") Then
                    'attenzione: bug nr.1026: quando c'è un OS non valido in memoria
                    'viene creato il file di blocco dello zoccolo SD
                    File.Delete(NP_SDMEMORY & "OS.txt")
                End If

                ' By here OS.txt has been deleted, so the next start takes the first branch again.
                ' blnUpdate is True only on an OS/logo-only update.
                If blnUpdate = True Then
                    app_MsgBox("OS/Splash update finished!" + vbLf + "Press ESC to launch Application", MSGBOXTYP.INFO)
                End If
                blnExistDir = True
            End If
        Catch ex As Exception
            ' On any failure the marker is removed, so the next start does not repeat the restore,
            ' and Errore is returned.
            If File.Exists(NP_SDMEMORY & "OS.txt") Then
                File.Delete(NP_SDMEMORY & "OS.txt")
            End If
            fMain.pb.Visible = False
            app_Install = RETVAL.Errore
        End Try
        fMain.pb.Visible = False

    End Function

    ''' <summary>
    ''' Returns True only when an OS image waits and OS.txt is absent. It then prepares the update
    ''' driver, arms the one-shot timer and blocks in a message box until the timer handler flashes
    ''' the image. With only a splash waiting it updates the logo directly and returns False.
    ''' </summary>
    Private Function app_Check_and_Update_OS() As Boolean

        Dim acExitFunct As Boolean = False

        If app_ExistFiles(PATH_INSTALL, "nk*.bin") = RETVAL.Ok And Not File.Exists(NP_SDMEMORY & "OS.txt") Then

            app_MsgBox("OS Update" + vbLf + "Don't turn the power off" + vbLf & _
                       "until the update procedure" & vbLf & _
                       "is completed." & vbLf & _
                       "Press OK to continue", MSGBOXTYP.INFO)

            Application.DoEvents()

            ' The driver file is copied together with the library, and only when the library is
            ' missing.
            If Not File.Exists(SYSTEM_PATH & DLL_NAME_SYSUPD) Then
                File.Copy(NP_SDMEMORY & DLL_NAME_SYSUPD, SYSTEM_PATH & DLL_NAME_SYSUPD)
                File.Copy(NP_SDMEMORY & DRIVER_NAME_SYSUPD, SYSTEM_PATH & DRIVER_NAME_SYSUPD)
            End If

            ' Assigning a new Timer to a WithEvents field re-attaches the Handles clause, so
            ' tmrProgramOS_Tick fires about 100 ms later.
            tmrProgramOS = New Timer
            tmrProgramOS.Interval = 100
            tmrProgramOS.Enabled = True

            ' ShowDialog keeps pumping messages, so the timer tick runs while this box is open;
            ' the tick closes it through fMsgBox.
            app_MsgBox("Waiting for OS update..." + vbLf + "Be sure to not turn off unit!", MSGBOXTYP.INFO)

            Application.DoEvents()

            acExitFunct = True

        ElseIf app_ExistFile(PATH_INSTALL & NF_SPLASH_NEW) = RETVAL.Ok And Not File.Exists(NP_SDMEMORY & "OS.txt") Then

            ' check if new logo presence
            If File.Exists(PATH_APPLICATION & NF_SPLASH_NEW) Then
                ' Records that a custom logo is already installed, which allows
                ' app_Check_and_Update_Splash to flash the new one.
                gblnSplashPresent = True
            End If

            'update logo app
            app_Check_and_Update_Splash()

        End If

        Return acExitFunct

    End Function

    ''' <summary>
    ''' One-shot timer that defers OS flashing until the waiting message box is on screen.
    ''' </summary>
    Friend WithEvents tmrProgramOS As Timer = New Timer

    ''' <summary>
    ''' Flashes the first nk*.bin from the install folder and sets gblnOSUpdated. It then closes the
    ''' waiting box and runs the logo step, which writes OS.txt and asks for a restart.
    ''' </summary>
    Private Sub tmrProgramOS_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrProgramOS.Tick

        Dim af() As String

        ' Disabled first so the handler runs once, even though the message boxes below keep
        ' pumping timer messages.
        tmrProgramOS.Enabled = False

        af = Directory.GetFiles(PATH_INSTALL, "nk*.bin")
        If af.Length > 0 Then

            ' Only the first matching image is used when several exist.
            _1234yfUpdateOS(af(0), False)

            gblnOSUpdated = True

            ' Closing the waiting box lets the ShowDialog in app_Check_and_Update_OS return.
            If Not fMsgBox Is Nothing Then fMsgBox.Close()

            app_MsgBox("OS update completed" + vbLf + "succesfully!" + vbLf + "Press OK to continue", MSGBOXTYP.INFO)

            Application.DoEvents()

            ' check if new logo presence
            If File.Exists(PATH_APPLICATION & NF_SPLASH_NEW) Then
                gblnSplashPresent = True
            End If

            'update logo app
            app_Check_and_Update_Splash()


        Else
            app_MsgBox("OS update error" + vbLf + "Reboot unit to retry", MSGBOXTYP.ALARM)
        End If
    End Sub

    ''' <summary>
    ''' Returns True once when an OS image or splash waits in the install folder. The OS2.txt marker
    ''' it creates makes later calls return False until app_Check_and_Update_Splash deletes it. It
    ''' also disables cmd0 and cmd1 so nothing else starts before the reboot.
    ''' </summary>
    Public Function app_NeedReboot() As Boolean

        Dim acExitFunction As Boolean = False

        If (File.Exists(PATH_INSTALL & NF_SPLASH_NEW) Or _
             app_ExistFiles(PATH_INSTALL, "nk*.bin") = RETVAL.Ok) AndAlso _
                      Not File.Exists(NP_SDMEMORY & "OS2.txt") Then

            If File.Exists(NP_SDMEMORY & "OS2.txt") Then
                File.Delete(NP_SDMEMORY & "OS2.txt")
            End If

            ' se c'è la bitmap di splash o il S.O due o tre volte per forzare il reboot
            ' scrivere in modificare la bitmap di SPLASH overo del S.O altrimenti gli aggirnamenti non saranno lanciati
            Dim swSplash As StreamWriter = File.CreateText(NP_SDMEMORY & "OS2.txt")
            ' Only the existence of OS2.txt is tested in this module; the line written into it is
            ' not read back here.
            swSplash.WriteLine(NF_SPLASH_NEW)
            swSplash.Close()

            fMain.cmd0.Enabled = False
            fMain.cmd1.Enabled = False

            app_MsgBox("YOU NEED REBOOT" & vbLf & _
                       "to perform OS/LOGO update." & vbLf & _
                       "Please Not Remove USB Removable Device" & vbLf, MSGBOXTYP.INFO)
            acExitFunction = True

        End If

        Return acExitFunction

    End Function

    ''' <summary>
    ''' Flashes the boot loader logo when allowed, then snapshots EEPROM values into an XOR-encoded
    ''' OS.txt. That file makes the next app_Install take its restore branch and lets
    ''' app_CheckAndRestoreEEPROMData write the values back.
    ''' </summary>
    Private Sub app_Check_and_Update_Splash()

        ' A new logo is flashed only on an empty unit or when a custom logo was already installed.
        If gblnUnitEmpty Or gblnSplashPresent Then
            If File.Exists(PATH_INSTALL & NF_SPLASH_NEW) Then
                app_MsgBox("Boot Loader Logo Update" + vbLf + "Don't turn the power off" + vbLf & _
                           "until the update procedure" & vbLf & _
                           "is completed." & vbLf & _
                           "Press OK to continue", MSGBOXTYP.INFO)

                Application.DoEvents()

                _1234yfUpdateBootLoaderLogo(PATH_INSTALL & NF_SPLASH_NEW)

                app_MsgBox("Logo update completed" + vbLf + "succesfully!" + vbLf + "Press OK to continue", MSGBOXTYP.INFO)

                Application.DoEvents()

            End If
        End If

        Dim strData As String
        strData = ""

        Try
            ' A failed read of the EEPROM values leaves an empty snapshot rather than aborting the
            ' update.
            strData = app_SaveEEPROMData()
        Catch ex As Exception
            strData = ""
        End Try

        Dim by() As Byte = System.Text.Encoding.ASCII.GetBytes(strData)

        ' Clearing OS2.txt re-arms the reboot prompt in app_NeedReboot for a later update. The old
        ' OS.txt is then replaced by the new snapshot.
        If File.Exists(NP_SDMEMORY & "OS2.txt") Then
            File.Delete(NP_SDMEMORY & "OS2.txt")
        End If

        If File.Exists(NP_SDMEMORY & "OS.txt") Then
            File.Delete(NP_SDMEMORY & "OS.txt")
        End If

        Dim swSplash As StreamWriter = File.CreateText(NP_SDMEMORY & "OS.txt")

        Dim strCrypt As String
        strCrypt = ""
        ' An empty snapshot still produces a file holding "CRYPT" plus CRLF. It decodes to an
        ' empty string, which splits into one field, so nothing is restored after the reboot.
        If strData <> "" Then
            strCrypt = XorCrypt(by, 55)
        End If
        swSplash.Write("CRYPT" & strCrypt & vbCrLf)
        swSplash.Close()

        ' After an OS flash the buttons stay disabled and a restart is demanded; after a logo-only
        ' step they are re-enabled.
        If gblnOSUpdated = True Then
            fMain.cmd0.Enabled = False
            fMain.cmd1.Enabled = False
            app_MsgBox("Restart AC unit" & vbLf & _
                       "to perform update" & vbLf & _
                       "and install Application Update." & vbLf & _
                       "PLEASE NOT REMOVE SD CARD", MSGBOXTYP.INFO)
        Else
            fMain.cmd0.Enabled = True
            fMain.cmd1.Enabled = True
            app_MsgBox("Press ESC" & vbLf & _
                       "to Finish Installation", MSGBOXTYP.INFO)
        End If

    End Sub

    ''' <summary>
    ''' Copies the application folder into a new timestamped recovery folder, signing the executable
    ''' and encoding the values and ini files. Returns Ok without copying when the application
    ''' folder does not exist. Returns Non_esiste_Dir_Recovery when the recovery folder is missing.
    ''' </summary>
    Public Function app_Backup() As RETVAL
        Dim i As Integer = 0
        Dim blnExistDir As Boolean
        Dim strPathSrc As String
        Dim strPathTrg As String
        ' se la variabile è falsa è da reinstallare l'applicazione
        blnExistDir = False

        app_Backup = RETVAL.Ok
        Try
            ' test esistenza della directory per l'installazione del progetto
            blnExistDir = Directory.Exists(PATH_APPLICATION)
            ' A missing application folder skips the whole backup and still reports Ok.
            If blnExistDir = True Then
                ' test esistenza dei file del progetto

                blnExistDir = Directory.Exists(PATH_RECOVERY)
                If blnExistDir = True Then
                    ' copiatura  file _4 applicazione
                    app_SetDayTimeFromRTCtoWin()
                    strPathSrc = PATH_RECOVERY & gstrSerialNumber & "_" & String.Format("{0:00}.{1:00}.{2:00}", Now.Year, Now.Month, Now.Day) & "_" & String.Format("{0:00}.{1:00}.{2:00}", Now.Hour, Now.Minute, Now.Second)
                    Try
                        Directory.CreateDirectory(strPathSrc)
                        strPathSrc = strPathSrc & "\"
                    Catch ex As Exception
                        app_MsgBox(Err.Description, MSGBOXTYP.ALARM)
                        app_Backup = RETVAL.Operazione_non_possibile
                        Exit Function
                    End Try

                    di = New DirectoryInfo(PATH_APPLICATION)
                    aryFi = di.GetFiles("*.*")
                    If aryFi.Length > 0 Then
                        fMain.pb.Maximum = aryFi.Length + 1
                        fMain.pb.Value = 0
                        fMain.pb.Visible = True
                        i = 1
                        For Each fi In aryFi
                            Select Case fi.Name.ToLower

                                Case NF_APPLICATION.ToLower
                                    strPathTrg = strPathSrc & fi.Name
                                    CreateFileSigned(PATH_APPLICATION & fi.Name, strPathTrg, gstrSerialNumber, False)

                                ' Unlike the backup inside app_Install, this list also encodes
                                ' R1234YFapp.ini.
                                Case NF_INI_VALUES_APPLICATION.ToLower, NF_INI_VALUES_GZ.ToLower, _
                                                NF_INI_VALUES_APP.ToLower, NF_INI_VALUES_APPLICATION_FS.ToLower, NF_INI_VALUES_GZ_FS.ToLower
                                    strPathTrg = strPathSrc & fi.Name
                                    CryptFile(PATH_APPLICATION & fi.Name, 55, strPathTrg)
                                Case Else
                                    strPathTrg = strPathSrc & fi.Name
                                    File.Copy(PATH_APPLICATION & fi.Name, strPathTrg, True)
                            End Select
                            fMain.pb.Value = i
                            i = i + 1
                        Next
                    End If
                Else
                    app_Backup = RETVAL.Non_esiste_Dir_Recovery
                    Exit Function
                End If
            End If
            blnExistDir = True

        Catch ex As Exception
            fMain.pb.Visible = False
            app_Backup = RETVAL.Errore
        End Try
        fMain.pb.Visible = False

    End Function

    ''' <summary>
    ''' Replaces the application folder with the contents of strPathFromRestore, which must end with
    ''' a backslash. The folder is emptied and recreated, the executable unsigned and the values and
    ''' .fs files decoded. Every other file is copied unchanged.
    ''' </summary>
    Public Function app_Recovery(ByVal strPathFromRestore As String) As RETVAL
        Dim i As Integer = 0
        Dim aryFilesToDelete() As String = Nothing
        Dim blnExistDir As Boolean

        ' se la variabile è falsa è da reinstallare l'applicazione
        blnExistDir = False
        app_Recovery = RETVAL.Ok
        Try
            ' cancella il progetto proprietario della load
            blnExistDir = Directory.Exists(PATH_APPLICATION)
            If blnExistDir = True Then
                aryFilesToDelete = Directory.GetFiles(PATH_APPLICATION)
                If Not IsNothing(aryFilesToDelete) AndAlso aryFilesToDelete.Length > 0 Then
                    fMain.pb.Maximum = aryFilesToDelete.Length + 1
                    fMain.pb.Value = 0
                    fMain.pb.Visible = True
                    i = 1
                    For j As Integer = 0 To aryFilesToDelete.Length - 1
                        File.Delete(aryFilesToDelete(j))
                        fMain.pb.Value = i
                        i = i + 1
                    Next
                    ' A folder that cannot be removed is ignored, because CreateDirectory below
                    ' accepts an existing one.
                    Try
                        Directory.Delete(PATH_APPLICATION)
                    Catch ex As Exception
                    End Try
                End If
            End If

            Directory.CreateDirectory(PATH_APPLICATION)
            ' controlo l'esistenza dai file per l'installazione del progetto 
            blnExistDir = Directory.Exists(PATH_APPLICATION)
            If blnExistDir = True Then
                ' installazione dei file dal recovery
                di = New DirectoryInfo(strPathFromRestore)
                aryFi = di.GetFiles("*.*")
                If aryFi.Length > 0 Then
                    fMain.pb.Maximum = aryFi.Length + 1
                    fMain.pb.Value = 0
                    fMain.pb.Visible = True
                    i = 1
                    For Each fi In aryFi
                        Select Case fi.Name.ToLower

                            Case NF_APPLICATION.ToLower
                                ' Removes as many leading bytes as the current serial number has
                                ' characters, so the backup must have been signed with a serial of
                                ' the same length.
                                CreateFileNotSigned(fi.FullName, (PATH_APPLICATION & fi.Name), gstrSerialNumber, False)

                            Case NF_INI_VALUES_APPLICATION.ToLower, NF_INI_VALUES_GZ.ToLower, _
                                            NF_INI_VALUES_APPLICATION_FS.ToLower, NF_INI_VALUES_GZ_FS.ToLower
                                ' Decoded files are written with WriteLine, so each ends with a
                                ' newline.
                                DecryptFile((strPathFromRestore & fi.Name), 55, (PATH_APPLICATION & fi.Name))
                            Case Else
                                ' Files outside the two lists above are copied byte for byte.
                                File.Copy((strPathFromRestore & fi.Name), (PATH_APPLICATION & fi.Name), True)
                        End Select
                        fMain.pb.Value = i
                        i = i + 1
                    Next
                End If
            End If
            blnExistDir = True

        Catch ex As Exception
            fMain.pb.Visible = False
            app_Recovery = RETVAL.Errore
        End Try
        fMain.pb.Visible = False
    End Function

    ''' <summary>
    ''' Backs up the application folder like app_Backup, then installs the upgrade folder. Values
    ''' and ini files are decoded to the flash root under their own names, and everything else goes
    ''' into the application folder. Returns Operazione_non_possibile when the application folder is
    ''' missing.
    ''' </summary>
    Public Function app_Upgrade() As RETVAL

        Dim i As Integer = 0
        Dim blnExistDir As Boolean
        Dim strPathSrc As String
        Dim aryFilesToDelete() As String = Nothing
        app_Upgrade = RETVAL.Ok
        Try
            ' test esistenza della directory per l'installazione del progetto
            blnExistDir = Directory.Exists(PATH_APPLICATION)

            If blnExistDir = True Then
                ' test esistenza dei file del progetto
                ' scano la sottodirectory di installazione

                blnExistDir = Directory.Exists(PATH_RECOVERY)
                If blnExistDir = True Then
                    ' copiatura dei file di recovery
                    di = New DirectoryInfo(PATH_APPLICATION)
                    aryFi = di.GetFiles("*.*")
                    ' The backup happens only if the application folder has files, but the upgrade
                    ' below runs either way.
                    If aryFi.Length > 0 Then
                        app_SetDayTimeFromRTCtoWin()
                        strPathSrc = PATH_RECOVERY & gstrSerialNumber & "_" & String.Format("{0:00}.{1:00}.{2:00}", Now.Year, Now.Month, Now.Day) & "_" & String.Format("{0:00}.{1:00}.{2:00}", Now.Hour, Now.Minute, Now.Second)
                        Try
                            Directory.CreateDirectory(strPathSrc)
                            strPathSrc = strPathSrc & "\"
                        Catch ex As Exception
                            app_MsgBox(Err.Description, MSGBOXTYP.ALARM)
                            app_Upgrade = RETVAL.Operazione_non_possibile
                            Exit Function
                        End Try
                        fMain.pb.Maximum = aryFi.Length + 1
                        fMain.pb.Value = 0
                        fMain.pb.Visible = True
                        i = 1
                        For Each fi In aryFi

                            Select Case fi.Name.ToLower

                                Case NF_APPLICATION.ToLower
                                    CreateFileSigned(PATH_APPLICATION & fi.Name, strPathSrc & fi.Name, gstrSerialNumber, False)

                                Case NF_INI_VALUES_APPLICATION.ToLower, NF_INI_VALUES_GZ.ToLower, _
                                                NF_INI_VALUES_APP.ToLower, NF_INI_VALUES_APPLICATION_FS.ToLower, NF_INI_VALUES_GZ_FS.ToLower
                                    CryptFile(PATH_APPLICATION & fi.Name, 55, strPathSrc & fi.Name)
                                Case Else
                                    File.Copy(PATH_APPLICATION & fi.Name, strPathSrc & fi.Name, True)
                            End Select

                            fMain.pb.Value = i
                            i = i + 1
                        Next
                    End If
                Else
                    app_Upgrade = RETVAL.Non_esiste_Dir_Recovery
                    Exit Function
                End If

                ' installazione del progetto
                di = New DirectoryInfo(PATH_UPGRADE)
                aryFi = di.GetFiles("*.*")
                If aryFi.Length > 0 Then
                    ' copiatura e cancellazione dei file
                    fMain.pb.Maximum = aryFi.Length + 1
                    fMain.pb.Value = 0
                    fMain.pb.Visible = True
                    i = 1
                    For Each fi In aryFi

                        Select Case fi.Name.ToLower

                            Case NF_INI_VALUES_APPLICATION.ToLower, NF_INI_VALUES_GZ.ToLower, _
                                             NF_INI_VALUES_APP.ToLower, NF_INI_VALUES_APPLICATION_FS.ToLower, NF_INI_VALUES_GZ_FS.ToLower
                                ' Decodes into a temporary name+"OK" file and copies that to the
                                ' flash root. Here the .ini extension is kept, unlike the .iniupd
                                ' renaming in app_Install.
                                DecryptFile((PATH_UPGRADE & fi.Name), 55, (PATH_UPGRADE & fi.Name & "OK"))
                                File.Copy((PATH_UPGRADE & fi.Name & "OK"), PATH_FLASH & fi.Name, True)
                                If File.Exists(PATH_UPGRADE & fi.Name & "OK") Then
                                    File.Delete(PATH_UPGRADE & fi.Name & "OK")
                                End If
                            Case Else
                                File.Copy((PATH_UPGRADE & fi.Name), (PATH_APPLICATION & fi.Name), True)
                        End Select

                        fMain.pb.Value = i
                        i = i + 1
                    Next
                End If
            End If
            ' blnExistDir is False here only when the application folder was missing; a missing
            ' recovery folder has already returned above.
            If blnExistDir = False Then
                app_Upgrade = RETVAL.Operazione_non_possibile
            End If
        Catch ex As Exception
            fMain.pb.Visible = False
            app_Upgrade = RETVAL.Errore
        End Try
        fMain.pb.Visible = False
    End Function

    ''' <summary>
    ''' Deletes every top-level file in the application folder and in the flash root; subfolders are
    ''' untouched. The application folder is created first if missing, so its listing cannot fail.
    ''' </summary>
    Public Function app_Reset() As RETVAL
        Dim i As Integer = 0
        Dim blnExistDir As Boolean
        Dim aryFilesToDelete() As String = Nothing
        app_Reset = RETVAL.Ok
        Try
            ' test esistenza della directory per l'installazione dell'applicazione
            blnExistDir = Directory.Exists(PATH_APPLICATION)
            If blnExistDir = False Then
                Directory.CreateDirectory(PATH_APPLICATION)
                ' test esistenza dei file del progetto
                blnExistDir = Directory.Exists(PATH_APPLICATION)
            End If

            If blnExistDir = True Then
                ' test esistenza dei file del progetto
                ' scano la sottodirectory di installazione

                di = New DirectoryInfo(PATH_APPLICATION)
                aryFi = di.GetFiles("*.*")
                If aryFi.Length > 0 Then
                    ' copiatura e cancellazione dei file
                    fMain.pb.Maximum = aryFi.Length + 1
                    fMain.pb.Value = 0
                    fMain.pb.Visible = True
                    i = 1
                    For Each fi In aryFi
                        File.Delete((PATH_APPLICATION & fi.Name))
                        fMain.pb.Value = i
                        i = i + 1
                    Next
                End If
                i = 0
                di = New DirectoryInfo(PATH_FLASH)
                aryFi = di.GetFiles("*.*")
                If aryFi.Length > 0 Then
                    ' copiatura e cancellazione dei file
                    fMain.pb.Maximum = aryFi.Length + 1
                    fMain.pb.Value = 0
                    fMain.pb.Visible = True
                    i = 1
                    For Each fi In aryFi
                        File.Delete((PATH_FLASH & fi.Name))
                        fMain.pb.Value = i
                        i = i + 1
                    Next
                End If
            End If
            If blnExistDir = False Then
                app_Reset = RETVAL.Operazione_non_possibile
            End If
        Catch ex As Exception
            fMain.pb.Visible = False
            app_Reset = RETVAL.Errore
        End Try
        fMain.pb.Visible = False
    End Function

    ''' <summary>
    ''' Batch check driven by a CSV on the card. For each row it temporarily sets the EEPROM serial
    ''' to the row's serial, reads the resulting personal code and tests the row's RAC. Results go
    ''' to a .val file with the CSV's base name, and the unit's own serial is written back at the
    ''' end.
    ''' </summary>
    Public Sub app_TestActivation()
        Dim strInput As String = Nothing
        Dim strNf As String = Nothing
        Dim strbuffer() As String = Nothing
        Dim blnExistDir As Boolean = False
        Dim astrF As String()
        Dim srF As StreamReader
        Dim fsTarget As FileStream
        Dim i As Integer
        Dim bData As Byte()
        Dim bData1 As Byte()
        Dim bResult As Boolean
        Dim astrS As String()
        Dim bDataS As Byte()
        Dim bTarget As Byte()
        Dim strString As String

        ' Picks the first CSV whose first line starts with "SerialNumber"; other CSV files are
        ' ignored.
        astrF = Directory.GetFiles(NP_SDMEMORY, "*.csv")
        If astrF.Length > 0 Then
            For i = 0 To astrF.Length - 1
                If File.Exists(astrF(i)) Then
                    srF = File.OpenText(astrF(i))
                    strInput = srF.ReadLine
                    srF.Close()
                    If strInput.StartsWith("SerialNumber") Then
                        blnExistDir = True
                        strNf = astrF(i)
                        Exit For
                    End If
                End If
            Next
        End If

        ' strNf stays Nothing when no CSV qualified; File.Exists returns False for it, and only
        ' the not-found message is shown.
        If File.Exists(strNf) Then

            srF = File.OpenText(strNf)
            i = 0
            Do
                strInput = srF.ReadLine
                ' Keeps data lines longer than 13 characters, skipping the header and short or
                ' blank lines.
                If strInput.Length > 13 And Not strInput.StartsWith("Serial") Then
                    ReDim Preserve strbuffer(i)
                    strbuffer(i) = strInput
                    i = i + 1
                End If
            Loop Until srF.EndOfStream

            srF.Close()
            Application.DoEvents()

            ' messaggio di attività degli sportelli
            fMain.pb.Maximum = strbuffer.Length
            fMain.pb.Value = 0
            fMain.pb.Visible = True

            ' The result file sits beside the CSV on the card root; its header row and every data
            ' row end with bytes 13 and 10.
            fsTarget = File.OpenWrite(NP_SDMEMORY & Path.GetFileNameWithoutExtension(strNf) & ".val")
            bDataS = System.Text.Encoding.ASCII.GetBytes("SerialNumber,PersonalCode,RAC,Status")
            fsTarget.Write(bDataS, 0, bDataS.Length)
            fsTarget.WriteByte(13)
            fsTarget.WriteByte(10)
            bResult = False
            For i = 0 To strbuffer.Length - 1
                ' A row needs at least three comma-separated fields: field 0 is the serial, field
                ' 2 the RAC, and field 1 is not used.
                astrS = strbuffer(i).Split(",")
                If astrS.Length > 2 Then
                    bTarget = System.Text.Encoding.ASCII.GetBytes(astrS(0))
                    ' Setting the serial first makes eepromGetPersonalCode report the code
                    ' belonging to this row.
                    eepromSetSerialNumber(bTarget)
                    ' A 15-byte buffer whose first 14 bytes become the personal code text.
                    ReDim bData(14)
                    eepromGetPersonalCode(bData)
                    strString = System.Text.Encoding.ASCII.GetString(bData, 0, 14)
                    ' bResult receives the RAC test outcome and is written into the row as True or
                    ' False.
                    eepromIsRacValid(astrS(2), bResult)
                    bData1 = System.Text.Encoding.ASCII.GetBytes(astrS(0) & "," & strString & "," & astrS(2) & "," & bResult.ToString)
                    fsTarget.Write(bData1, 0, bData1.Length)
                    fsTarget.WriteByte(13)
                    fsTarget.WriteByte(10)

                    fMain.pb.Value = i
                    fMain.pb.Refresh()
                    System.Windows.Forms.Application.DoEvents()

                End If
            Next
            fsTarget.Close()
            ' Writes gstrSerialNumber back so the unit keeps its own identity after the batch.
            bData1 = System.Text.Encoding.ASCII.GetBytes(gstrSerialNumber)
            eepromSetSerialNumber(bData1)

            app_MsgBox("TEST OK!" & vbLf & "Result File created succesfully!" & vbLf & "Close application before" & vbLf & _
                       "extract SDCard or USB FlashPen", MSGBOXTYP.INFO)
            fMain.pb.Visible = False

        End If

        If blnExistDir = False Then
            app_MsgBox("File not found!", MSGBOXTYP.ALARM)
        End If

    End Sub

    ''' <summary>
    ''' Windows CE GDI functions from coredll.dll, used to copy a form's pixels into a bitmap.
    ''' </summary>
    <DllImport("coredll.dll")> _
    Public Function BitBlt(ByVal hdcDest As IntPtr, ByVal nXDest As Int32, ByVal nYDest As Int32, ByVal nWidth As Int32, ByVal nHeight As Int32, _
     ByVal hdcSrc As IntPtr, ByVal nXSrc As Int32, ByVal nYSrc As Int32, ByVal dwRop As Int32) As Boolean
    End Function
    ''' <summary>
    ''' Raster operation that copies source pixels unchanged.
    ''' </summary>
    Public Const SRCCOPY As UInteger = &HCC0020UI

    <DllImport("coredll.dll")> _
    Public Function GetDC(ByVal hWnd As IntPtr) As IntPtr
    End Function

    <DllImport("coredll.dll")> _
    Public Function ReleaseDC(ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As Int32
    End Function

    ''' <summary>
    ''' Saves a screenshot of form f as strnf plus ".jpg", optionally confirming with a message box.
    ''' </summary>
    Public Sub app_CatturaForm(ByVal f As Form, ByVal strnf As String, Optional ByVal blnmsgbox As Boolean = False)
        Dim hDCScreen As IntPtr = GetDC(f.Handle)
        ' Height is capped at 240 pixels, so a taller form is cut off at the bottom.
        Dim bm As New System.Drawing.Bitmap(f.Width, IIf(f.Height > 240, 240, f.Height))
        Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bm)
        Dim hDC As IntPtr = g.GetHdc
        BitBlt(hDC, 0, 0, bm.Width, bm.Height, hDCScreen, 0, 0, SRCCOPY)
        ' The screen DC is released and the bitmap's DC handed back before the bitmap is saved.
        Call ReleaseDC(f.Handle, hDCScreen)
        g.ReleaseHdc(hDC)
        g.Dispose()

        bm.Save(strnf & ".jpg", System.Drawing.Imaging.ImageFormat.Jpeg)
        If blnmsgbox = True Then
            app_MsgBox("saved image: " & vbCrLf & _
                          strnf, MSGBOXTYP.INFO)
        End If
    End Sub

    ''' <summary>
    ''' Returns the value of key strK in section strS of a plain-text ini file, or "" when the file
    ''' or key is missing. Section and key match case-insensitively while the value keeps its case.
    ''' An empty section searches the whole file and returns the first match.
    ''' </summary>
    Public Function app_ReadIni(ByVal strF As String, ByVal strS As String, ByVal strK As String) As String

        Dim strX As String = ""
        Dim blnRead As Boolean
        Dim blnAny As Boolean

        ' se non esiste il file
        If Not File.Exists(strF) Then
            Return strX
        End If

        blnAny = False
        ' legge tutto il file indipendentemente dalla sezione
        If strS = "" Then blnAny = True

        ' The header is normalized to lower case with brackets, e.g. "SERVICE" becomes
        ' "[service]", for comparison with trimmed, lowered lines.
        strS = "[" & strS.ToLower & "]"
        strK = strK.ToLower
        Dim lenK As Integer = Len(strK)

        Dim swReader As StreamReader
        swReader = File.OpenText(strF)

        Do While swReader.Peek() >= 0

            ' read a line from the file
            Dim inputString As String = swReader.ReadLine()
            Dim strP As String = inputString

            ' A line followed by a NUL character is skipped entirely.
            If swReader.Peek() = 0 Then

            Else
                ' se segue un'intestazione
                If InStr(inputString, "[") > 0 And InStr(inputString, "]") > 0 Then
                    ' Any line containing both brackets ends the current section, so keys after a
                    ' different header are not read.
                    blnRead = False
                End If

                strP = inputString
                inputString = inputString.ToLower
                inputString = inputString.TrimEnd()
                inputString = inputString.TrimStart()

                ' se è l'intestazione cercata
                If inputString = strS Then
                    blnRead = True
                End If

                If blnRead = True Or blnAny = True Then
                    'legge se la chiave cercata è presente
                    Dim inputStr As String = ""

                    If inputString.Length > 0 Then
                        ' The search starts at index 1, so a line beginning with "=" yields no
                        ' key.
                        Dim idx As Integer = inputString.IndexOf("="c, 1)
                        ' se trova il carattere ini
                        If idx > -1 Then
                            inputStr = inputString.Substring(0, idx)
                            inputStr = inputStr.Trim
                        End If
                    End If
                    ' se la chiave cercata è stata trovata
                    If inputStr = strK Then

                        strP = strP.TrimEnd()
                        strP = strP.TrimStart()
                        ' Takes what follows the key plus one more character. For "Speed = 12" (10
                        ' characters, key length 5), Right keeps the 4 characters "= 12", and
                        ' stripping the "=" and trimming gives "12". For "Speed=12", Right keeps
                        ' "12" directly.
                        Dim strD As String = Trim(Right(strP, Len(strP) - lenK - 1))

                        If strD.StartsWith("=") Then
                            strD = strD.Remove(0, 1)
                        End If
                        strX = strD.Trim
                        Exit Do
                    End If
                End If
            End If

        Loop
        swReader.Close()
        Return strX

    End Function

    ''' <summary>
    ''' Reads a numeric value from a CRYPT-marked file by decoding it in memory. If the file is not
    ''' encoded or the key yields nothing, it falls back to app_ReadIni on the same file. strS is
    ''' used only in that fallback.
    ''' </summary>
    Public Function app_ReadIniInMemory(ByVal strFileInMemory As String, ByVal strS As String, ByVal strK As String) As String
        Dim strString, strData As String
        Dim strClearFile As String

        strData = ""
        strString = ""
        strClearFile = DecryptFileInMemory(strFileInMemory, 55)

        If strClearFile <> "" Then
            strClearFile = strClearFile.TrimEnd()
            strClearFile = strClearFile.TrimStart()
            ' The key search is case-sensitive and ignores sections; a match at position 0 counts
            ' as not found.
            If strClearFile.IndexOf(strK) > 0 Then
                ' Mid is 1-based, so IndexOf plus key length plus 1 is the first character after
                ' the key. Up to 9 characters are taken, then spaces and "=" are removed, e.g. " =
                ' 1" gives "1".
                strData = Trim(Mid(strClearFile, strClearFile.IndexOf(strK) + strK.Length + 1, 9))
                strData = strData.Replace(" ", "")
                strData = strData.Replace("=", "")
                If Not IsNumeric(strData) Then
                    ' cancella i caratteri seguenti
                    Dim strDataClear As String
                    Dim i As Integer
                    strDataClear = strData
                    For i = 0 To strData.Length - 1
                        ' Drops 1, 2, 3 and more characters from the end until the rest is
                        ' numeric. For example, "12abc" becomes "12ab", then "12a", then "12". If
                        ' nothing numeric remains, the last, empty attempt is kept.
                        strDataClear = strData.Remove(strData.Length - (i + 1), i + 1)
                        If IsNumeric(strDataClear) Then
                            Exit For
                        End If
                    Next
                    strData = strDataClear
                End If

            End If
        End If
        ' An empty result, including one from an unencoded file, falls back to the plain-text
        ' reader.
        If strData.Trim = "" Then
            strData = app_ReadIni(strFileInMemory, strS, strK)
        End If

        strString = strData.Trim
        Return strString

    End Function

    ''' <summary>
    ''' Replaces every in-scope line whose key matches strK with "strK = strV", keeping the caller's
    ''' spelling of the key. The file is rewritten only if at least one line matched, and an absent
    ''' key is not added.
    ''' </summary>
    Public Sub app_WriteIni(ByVal strF As String, ByVal strS As String, ByVal strK As String, ByVal strV As String)
        ' se non esiste il file
        If Not File.Exists(strF) Then
            Exit Sub
        End If

        Dim blnWrite As Boolean = False
        Dim blnRead As Boolean
        Dim blnAny As Boolean
        Dim out As String = ""
        blnAny = False
        ' se sezione nulla legge tutto il file indipendentemente dalla sezione
        If strS = "" Then blnAny = True

        strS = "[" & strS.ToLower & "]"
        Dim strIniKey As String = strK
        strK = strK.ToLower
        Dim lenK As Integer = Len(strK)
        Dim swReader As StreamReader
        swReader = File.OpenText(strF)

        Do While swReader.Peek() >= 0

            ' read a line from the file
            Dim inputString As String = swReader.ReadLine()
            Dim strP As String = inputString

            ' Lines followed by a NUL are skipped and so are dropped from the rewritten file.
            If swReader.Peek() = 0 Then

            Else
                ' se segue un'intestazione
                If InStr(inputString, "[") > 0 And InStr(inputString, "]") > 0 Then
                    blnRead = False
                End If

                strP = inputString
                inputString = inputString.ToLower
                inputString = inputString.TrimEnd()
                inputString = inputString.TrimStart()

                ' se è l'intestazione cercata
                If inputString = strS Then
                    blnRead = True
                End If

                If blnRead = True Or blnAny = True Then
                    'legge se la chiave cercata è presente
                    Dim inputStr As String = ""
                    Dim strIni As String
                    If inputString.Length > 0 Then
                        Dim idx As Integer = inputString.IndexOf("="c, 1)
                        ' se trova il carattere ini
                        If idx > -1 Then
                            inputStr = inputString.Substring(0, idx)
                            inputStr = inputStr.Trim
                        End If
                    End If
                    ' se la chiave cercata è stata trovata
                    If inputStr = strK Then
                        strIni = strIniKey & " = " & strV
                        blnWrite = True
                        strP = strIni
                    End If
                End If
                ' Lines are rejoined with CRLF, whatever separator the file used.
                out = IIf(out = "", strP, out & vbCrLf & strP)
            End If
        Loop
        swReader.Close()
        If blnWrite = True Then
            ' Delete and recreate. The whole content is held in out, followed by one final CRLF.
            File.Delete(strF)
            Dim swWriter As StreamWriter = File.CreateText(strF)
            swWriter.Write(out & vbCrLf)
            swWriter.Close()
        End If
    End Sub

    ' MESSAGGI SULLO SCHERMO
    Public gMsgBoxTyp As MSGBOXTYP = MSGBOXTYP.none
    ''' <summary>
    ''' Hand-off between app_MsgBox and the message form: text and type are set before the form
    ''' opens, and gMsgBoxKey holds the key read afterwards, starting as OK.
    ''' </summary>
    Public gMsgBoxStr As String
    Public gMsgBoxKey As KEY_MSGBOX = KEY_MSGBOX.OK

    Public Enum MSGBOXTYP
        none = 0
        INFO
        ALARM
        INPUT
    End Enum

    Public Enum KEY_MSGBOX
        OK = 0
        ESC
    End Enum

    Public Structure UDT_MSGBOX
        Dim quale As MSGBOXTYP
        Dim bmp As Bitmap
        Dim Leftbmp As Integer
        Dim Topbmp As Integer
    End Structure

    ' GESTIONE DELLO SFONDO DEL FORM ATTIVO
    ' struttura che contine un bitmap dello
    'generico messaggio
    Public Function app_MsgBox(ByVal str As String, ByVal typ As MSGBOXTYP) As KEY_MSGBOX

        gMsgBoxStr = str
        gMsgBoxTyp = typ

        fMsgBox = New frmMsgBox
        ' Modal, so callers block until the box closes. gMsgBoxKey is not reset here, so the
        ' returned key is whatever it holds after the dialog.
        fMsgBox.ShowDialog()

        Return gMsgBoxKey

    End Function

    ''' <summary>
    ''' Returns True when the package in strPath may be installed with respect to refrigerant type.
    ''' Acceptance requires that the package's type equal the unit's, or that the unit have no
    ''' values file, or that the install folder hold only an OS/logo update.
    ''' </summary>
    Public Function app_CheckUnitRefrigerant(ByVal strPath As String, Optional ByVal blnUpdate As Boolean = False) As Boolean

        Dim blnEsito As Boolean = False
        Dim blnUpdateInstall As Boolean = False

        app_CheckUnitRefrigerant = False

        ' The skip flag accepts every package without any file checks.
        If gblnInstallSkipControls = True Then
            app_CheckUnitRefrigerant = True
            Exit Function
        End If

        If blnUpdate = True Then

            If File.Exists(strPath & NF_APPLICATION) Then
                blnUpdateInstall = True
            End If

            If File.Exists(strPath & NF_LIB) Then
                blnUpdateInstall = True
            End If

            If File.Exists(strPath & NF_INI_VALUES_APPLICATION) And _
                Not File.Exists(strPath & NF_APPLICATION) And _
                 (Not File.Exists(strPath & NF_LIB)) Then
                Dim strIniValuesVersion As String = app_ReadIniInMemory(strPath & NF_INI_VALUES_APPLICATION, "", "bRefrigerantType")
                If strIniValuesVersion = "" Then
                    blnUpdateInstall = False
                Else
                    blnUpdateInstall = True
                End If
            End If

            ' With blnUpdate, a package with no executable, no library and no refrigerant setting
            ' is accepted without comparison.
            If blnUpdateInstall = False Then
                app_CheckUnitRefrigerant = True
                Exit Function
            End If
        Else
            ' Without blnUpdate every package goes through the comparison below.
            blnUpdateInstall = True
        End If

        If blnUpdateInstall = True Then
            If File.Exists(strPath & NF_INI_VALUES_APPLICATION) Then

                ' confrontare la versione del package con quella già installata sullo strumento
                If File.Exists(PATH_APPLICATION & NF_INI_VALUES_APPLICATION) Then
                    Dim strIniValuesVersion As String = app_ReadIniInMemory(strPath & NF_INI_VALUES_APPLICATION, "", "bRefrigerantType")
                    Dim strUnitIniValuesVersion As String = app_ReadIni(PATH_APPLICATION & NF_INI_VALUES_APPLICATION, "", "bRefrigerantType")
                    ' Both values are compared as numbers, e.g. "1" in the package and "1"
                    ' installed are accepted. A differing type falls through and ends as False
                    ' unless the OS-only test below applies.
                    If CSng(strIniValuesVersion) = CSng(strUnitIniValuesVersion) Then
                        app_CheckUnitRefrigerant = True
                        Exit Function
                    End If
                Else
                    'if file ini versione 3.x no check version
                    If (Not File.Exists(PATH_FLASH & NF_INI_VALUES_APPLICATION)) And _
                       (Not File.Exists(PATH_FLASH & NF_INI_VALUES_APPLICATION & "upd")) Then
                        ' No values file in the application folder, and none at the flash root as
                        ' .ini or as the .iniupd copy from app_Install, leaves nothing to compare,
                        ' so the package is accepted.
                        app_CheckUnitRefrigerant = True
                        Exit Function
                    End If
                End If

            End If

            ' test to control if the unit is empty 
            If app_ExistFiles(PATH_INSTALL, "nk*.bin") = RETVAL.Ok Or _
                       File.Exists(PATH_INSTALL & NF_SPLASH_NEW) Then
                Dim af() As String
                af = Directory.GetFiles(PATH_INSTALL)
                '30/11/2013 look if 2 files or 3 (2 nk.bin, if Boot loader is greater than 1: splash)
                If af.Length <= 2 Then
                    ' At most two files with an OS image or splash among them is an OS/logo-only
                    ' update, which is accepted.
                    app_CheckUnitRefrigerant = True
                    Exit Function
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Always returns True; it sets strRefrType from bRefrigerantType in the package's values file.
    ''' strRefrType is left unchanged when the file or key is missing.
    ''' </summary>
    Public Function app_CheckSettingsRefrigerant(ByVal strPath As String, ByRef strRefrType As String) As Boolean

        Dim blnCheck As Boolean

        Dim strRefrValues As String = ""
        Dim strEnablePreChargeValues As String = ""
        Dim strTUVPressDecayValues As String = ""
        Dim strAirFlowEnableValues As String = ""
        Dim strRecPressRisValues As String = ""


        strEnablePreChargeValues = ""
        strTUVPressDecayValues = ""
        strAirFlowEnableValues = ""

        blnCheck = True

        If File.Exists(strPath & NF_INI_VALUES_APPLICATION) Then
            ' carica le variabili per gestire il test TUV con il flag di inserimento delle funzioni
            strRefrValues = app_ReadIniInMemory(strPath & NF_INI_VALUES_APPLICATION, "", "bRefrigerantType")
            If strRefrValues = "" Then
                blnCheck = True
            Else
                strEnablePreChargeValues = app_ReadIniInMemory(strPath & NF_INI_VALUES_APPLICATION, "", "bEnablePreCharge")
                strTUVPressDecayValues = app_ReadIniInMemory(strPath & NF_INI_VALUES_APPLICATION, "", "bEnableTUVPressureDecayTest")
                strRecPressRisValues = app_ReadIniInMemory(strPath & NF_INI_VALUES_APPLICATION, "", "bRecoveryPressureRiseTestEnable")
                strAirFlowEnableValues = app_ReadIniInMemory(strPath & NF_INI_VALUES_APPLICATION, "", "bAirFlowEnable")
                ' Any value above zero selects "HFO-1234yf"; zero or below selects "R134a".
                If CSng(strRefrValues) > 0 Then
                    strRefrType = "HFO-1234yf"
                Else
                    strRefrType = "R134a"
                End If
            End If
        End If

        Return blnCheck

    End Function


    ''' <summary>
    ''' Stores a file XOR-encoded behind the "CRYPT" marker, to strNewNf or in place, and returns
    ''' the encoded text. Files of 5 bytes or less are left alone and "" is returned. An already
    ''' marked file is copied unchanged to strNewNf.
    ''' </summary>
    Public Function CryptFile(ByVal strNf As String, ByVal intKey As Integer, Optional ByVal strNewNf As String = Nothing) As String

        Dim bR As BinaryReader
        Dim bFileBuff() As Byte
        Dim fs As FileStream


        Dim swStream As StreamWriter
        Dim strCrypt As String
        Dim strClearNf As String

        strClearNf = Nothing
        strCrypt = ""

        fs = File.Open(strNf, FileMode.Open, FileAccess.Read)
        bR = New BinaryReader(fs)
        bFileBuff = bR.ReadBytes(CInt(fs.Length))
        bR.Close()
        fs.Close()

        If bFileBuff.Length > 5 Then
            If System.Text.Encoding.ASCII.GetString(bFileBuff, 0, 5) <> "CRYPT" Then
                If strNewNf <> Nothing Then
                    swStream = File.CreateText(strNewNf)
                Else
                    File.Delete(strNf)
                    swStream = File.CreateText(strNf)
                End If

                strCrypt = XorCrypt(bFileBuff, intKey)

                swStream.Write("CRYPT" & strCrypt & vbCrLf)
                swStream.Close()
            Else
                File.Copy(strNf, strNewNf, True)
            End If
        End If

        Return strCrypt

    End Function

    ''' <summary>
    ''' Encodes bytes by XOR with intKey into a String of one character per byte. A trailing CRLF is
    ''' excluded, so the newline added by DecryptFile does not pile up across cycles.
    ''' </summary>
    Private Function XorCrypt(ByVal aByte() As Byte, ByVal intKey As Integer) As String

        Dim intLen As Integer
        Dim aByteClear() As Object
        Dim i As Integer
        Dim strClearNf As String

        intLen = aByte.Length
        strClearNf = ""
        ' core della codifica xor
        If aByte(intLen - 2) = 13 And aByte(intLen - 1) = 10 Then intLen = intLen - 2

        ' The CRLF test needs at least two bytes; every caller here passes more than five.
        ReDim aByteClear(intLen)
        For i = 0 To intLen - 1
            ' With key 55 (hex 37) the byte hex 41 becomes hex 76, and applying the same XOR again
            ' restores hex 41.
            aByteClear(i) = aByte(i) Xor intKey
        Next
        For i = 0 To intLen - 1
            strClearNf = strClearNf & Convert.ToChar(aByteClear(i))
        Next

        Return strClearNf

    End Function

    ''' <summary>
    ''' Reverses CryptFile: a file starting with "CRYPT" is decoded to strNewNf or in place, and the
    ''' clear text is returned. An unmarked file is copied to strNewNf if given, and "" is returned.
    ''' </summary>
    Public Function DecryptFile(ByVal strNf As String, ByVal intKey As Integer, Optional ByVal strNewNf As String = Nothing) As String

        Dim bR As BinaryReader
        Dim bFileBuff() As Byte
        Dim fs As FileStream
        Dim swStream As StreamWriter
        Dim strCrypt As String
        Dim strClearNf As String
        strClearNf = Nothing
        strCrypt = ""

        fs = File.Open(strNf, FileMode.Open, FileAccess.Read)
        bR = New BinaryReader(fs)
        bFileBuff = bR.ReadBytes(CInt(fs.Length))
        bR.Close()
        fs.Close()

        If bFileBuff.Length > 5 Then
            If System.Text.Encoding.ASCII.GetString(bFileBuff, 0, 5) = "CRYPT" Then

                If strNewNf <> Nothing Then
                    swStream = File.CreateText(strNewNf)
                Else
                    File.Delete(strNf)
                    swStream = File.CreateText(strNf)
                End If
                strCrypt = XorDecrypt(bFileBuff, intKey)
                ' WriteLine appends a newline after the clear text.
                swStream.WriteLine(strCrypt)
                swStream.Close()
            Else
                If strNewNf <> Nothing Then
                    File.Copy(strNf, strNewNf, True)
                End If
            End If
        End If
        Return strCrypt
    End Function


    ''' <summary>
    ''' Decodes the bytes after the five-byte "CRYPT" marker, excluding a trailing CRLF.
    ''' </summary>
    Private Function XorDecrypt(ByVal aByte() As Byte, ByVal intKey As Integer) As String

        Dim intLen As Integer
        Dim aByteClear() As Object
        Dim i As Integer
        Dim j As Integer
        Dim strClearNf As String
        strClearNf = ""
        ' core della codifica xor
        intLen = aByte.Length()

        If aByte(intLen - 2) = 13 And aByte(intLen - 1) = 10 Then intLen = intLen - 2
        ReDim aByteClear(intLen)
        j = 0
        ' A 10-byte input of "CRYPT", three encoded bytes and CRLF gives intLen 8. Indices 5 to 7
        ' are decoded, yielding three characters.
        For i = 5 To intLen - 1
            aByteClear(j) = aByte(i) Xor intKey
            j = j + 1
        Next
        j = 0
        For i = 5 To intLen - 1
            strClearNf = strClearNf & Convert.ToChar(aByteClear(j))
            j = j + 1
        Next
        Return strClearNf

    End Function
    ''' <summary>
    ''' Same decoding as DecryptFile but nothing is written. It returns "" for an unmarked or short
    ''' file, which app_ReadIniInMemory uses as its signal to fall back.
    ''' </summary>
    Public Function DecryptFileInMemory(ByVal strNf As String, ByVal intKey As Integer) As String
        Dim bR As BinaryReader
        Dim bFileBuff() As Byte
        Dim fs As FileStream
        Dim strCrypt As String
        Dim strClearNf As String
        strClearNf = Nothing
        strCrypt = ""

        fs = File.Open(strNf, FileMode.Open, FileAccess.Read)
        bR = New BinaryReader(fs)
        bFileBuff = bR.ReadBytes(CInt(fs.Length))
        bR.Close()
        fs.Close()

        If bFileBuff.Length > 5 Then
            If System.Text.Encoding.ASCII.GetString(bFileBuff, 0, 5) = "CRYPT" Then
                strCrypt = XorDecrypt(bFileBuff, intKey)
            End If
        End If

        Return strCrypt

    End Function

    ''' <summary>
    ''' Builds the seven-line snapshot stored in OS.txt: serial number, factory time, time span,
    ''' product registration, DB version, DB software id and DB registration, each ending in LF. An
    ''' unreadable value becomes an empty line, keeping later lines at the positions
    ''' app_CheckAndRestoreEEPROMData expects.
    ''' </summary>
    Public Function app_SaveEEPROMData() As String

        Dim abData As Byte()
        Dim strEepromData As String
        Dim strData As String
        Dim blnResult As Boolean
        Dim strNanoDevices As String
        Dim strTitle As String
        Dim strApp As String
        Dim bSwId As Byte
        Dim SystemTime As SYSTEMTIME

        Dim uwDBVers As UInt16
        Dim SystemTime1 As SYSTEMTIME

        strEepromData = ""

        ' mettere qui le copiature dei dati in memoria
        strData = ""

        strData = ""
        ' A 14-byte buffer of which 13 bytes are decoded, with NUL padding removed.
        abData = New Byte(13) {}
        If eepromGetSerialNumber(abData) Then
            strData = System.Text.Encoding.ASCII.GetString(abData, 0, 13)
            strData = strData.Replace(Chr(0), "")
        End If
        strEepromData = strEepromData & strData & Chr(10)

        strData = ""
        If eepromGetFactoryTime(SystemTime) Then
            ' Factory time is stored as day;month;year;hour;minute without padding.
            strData = SystemTime.Day & ";" & SystemTime.Month & ";" & SystemTime.Year & ";" & SystemTime.Hour & ";" & SystemTime.Minute
        End If
        strEepromData = strEepromData & strData & Chr(10)

        strData = ""
        If eepromGetTimeSpan(SystemTime1) Then
            ' Time span is stored as hour;minute, e.g. 2 hours 30 minutes gives "2;30".
            strData = SystemTime1.Hour & ";" & SystemTime1.Minute
        End If
        strEepromData = strEepromData & strData & Chr(10)

        strData = ""
        blnResult = False
        eepromIsProductRegistered(blnResult)
        If blnResult = True Then
            strData = "1"
        Else
            strData = "0"
        End If
        strEepromData = strEepromData & strData & Chr(10)

        strNanoDevices = ""
        strTitle = ""
        strApp = ""
        ' Arguments are positional hw, os, app with the hardware read skipped. strApp therefore
        ' receives the OS version text, and the year test below applies to it.
        app_GetInfoUnit(strTitle, strApp, strNanoDevices, True)

        strData = ""
        ' The three DB values are read only when the OS text contains a year from 2013 to 2020;
        ' otherwise their lines stay empty.
        If strApp.IndexOf("2013") > -1 Or strApp.IndexOf("2014") > -1 Or _
            strApp.IndexOf("2015") > -1 Or strApp.IndexOf("2016") > -1 Or _
            strApp.IndexOf("2017") > -1 Or strApp.IndexOf("2018") > -1 Or _
            strApp.IndexOf("2019") > -1 Or strApp.IndexOf("2020") > -1 Then
            eepromGetDbVersion(uwDBVers)
            strData = uwDBVers.ToString
        End If
        strEepromData = strEepromData & strData & Chr(10)

        strData = ""
        If strApp.IndexOf("2013") > -1 Or strApp.IndexOf("2014") > -1 Or _
            strApp.IndexOf("2015") > -1 Or strApp.IndexOf("2016") > -1 Or _
            strApp.IndexOf("2017") > -1 Or strApp.IndexOf("2018") > -1 Or _
            strApp.IndexOf("2019") > -1 Or strApp.IndexOf("2020") > -1 Then
            eepromGetDbSwId(bSwId)
            strData = bSwId.ToString
        End If
        strEepromData = strEepromData & strData & Chr(10)

        strData = ""
        If strApp.IndexOf("2013") > -1 Or strApp.IndexOf("2014") > -1 Or _
            strApp.IndexOf("2015") > -1 Or strApp.IndexOf("2016") > -1 Or _
            strApp.IndexOf("2017") > -1 Or strApp.IndexOf("2018") > -1 Or _
            strApp.IndexOf("2019") > -1 Or strApp.IndexOf("2020") > -1 Then
            blnResult = False
            eepromIsDBRegistered(blnResult)
            If blnResult = True Then
                strData = "1"
            Else
                strData = "0"
            End If
        End If
        strEepromData = strEepromData & strData & Chr(10)

        ' The trailing LF after the seventh line means Split later yields eight elements.
        app_SaveEEPROMData = strEepromData

    End Function

    ''' <summary>
    ''' Reads the snapshot from OS.txt and writes back each EEPROM value that is non-empty and
    ''' differs from the current one, alerting on each failed write. It needs at least seven lines,
    ''' otherwise nothing is written.
    ''' </summary>
    Public Sub app_CheckAndRestoreEEPROMData()

        Dim strClearData As String
        Dim astr As String()
        Dim strData As String
        strClearData = ""
        astr = Nothing

        strData = ""

        If File.Exists(NP_SDMEMORY & "OS.txt") Then
            strClearData = DecryptFileInMemory(NP_SDMEMORY & "OS.txt", 55)
            astr = strClearData.Split(Chr(10))

            Dim abData As Byte()
            Dim dataTime As SYSTEMTIME
            Dim blnResult As Boolean
            Dim strNanoDevices As String
            Dim strArr() As String
            Dim strTitle As String
            Dim strApp As String
            Dim bSwId As Byte
            Dim uwDBVers As UInt16
            Dim SystemTime1 As SYSTEMTIME
            If astr.Length >= 7 Then
                ' mettere qui le copiature dei dati che devono essere riscritti in memoria
                strData = ""
                abData = New Byte(13) {}
                If eepromGetSerialNumber(abData) Then
                    strData = System.Text.Encoding.ASCII.GetString(abData, 0, 13)
                    strData = strData.Replace(Chr(0), "")
                End If
                ' Empty snapshot fields are never written back, so a value unreadable at save time
                ' cannot overwrite the current one.
                If astr(0) <> "" Then
                    If strData <> astr(0) Then
                        abData = System.Text.Encoding.ASCII.GetBytes(astr(0))
                        If eepromSetSerialNumber(abData) = False Then
                            app_MsgBox("Set SN Error", MSGBOXTYP.ALARM)
                        End If
                    End If
                End If

                strData = ""
                If eepromGetFactoryTime(dataTime) Then
                    strData = dataTime.Day & ";" & dataTime.Month & ";" & dataTime.Year & ";" & dataTime.Hour & ";" & dataTime.Minute
                End If
                If astr(1) <> "" Then
                    If strData <> astr(1) Then
                        strArr = astr(1).Split(";")
                        ' A factory time with fewer than five fields is not parsed, and the time
                        ' just read from EEPROM is written back as it is.
                        If strArr.Length >= 5 Then
                            dataTime.Day = strArr(0)
                            dataTime.Month = strArr(1)
                            dataTime.Year = strArr(2)
                            dataTime.Hour = strArr(3)
                            dataTime.Minute = strArr(4)
                        End If
                        If eepromSetFactoryTime(dataTime) = False Then
                            app_MsgBox("Set Date/Time Error", MSGBOXTYP.ALARM)
                        End If
                    End If
                End If

                strData = ""
                If eepromGetTimeSpan(SystemTime1) Then
                    strData = SystemTime1.Hour & ";" & SystemTime1.Minute
                End If
                If astr(2) <> "" Then
                    If strData <> astr(2) Then
                        strArr = astr(2).Split(";")
                        If strArr.Length >= 2 Then
                            SystemTime1.Hour = strArr(0)
                            SystemTime1.Minute = strArr(1)
                            If eepromSetTimeSpan(SystemTime1) = False Then
                                app_MsgBox("Set TimeSpan Error", MSGBOXTYP.ALARM)
                            End If
                        End If
                    End If
                End If

                strData = ""
                blnResult = False
                eepromIsProductRegistered(blnResult)
                If blnResult = True Then
                    strData = "1"
                Else
                    strData = "0"
                End If
                If astr(3) <> "" Then
                    If strData <> astr(3) Then
                        ' "0" clears the registration; any other non-empty value sets it.
                        If eepromSetProductRegistration(IIf(astr(3) = "0", False, True)) = False Then
                            app_MsgBox("Set Product Registration Error", MSGBOXTYP.ALARM)
                        End If
                    End If
                End If

                strNanoDevices = ""
                strTitle = ""
                strApp = ""
                ' The year test is evaluated on the OS text of the system now running, and the DB
                ' fields are restored only when it passes.
                app_GetInfoUnit(strTitle, strApp, strNanoDevices, True)

                If strApp.IndexOf("2013") > -1 Or strApp.IndexOf("2014") > -1 Or _
                    strApp.IndexOf("2015") > -1 Or strApp.IndexOf("2016") > -1 Or _
                    strApp.IndexOf("2017") > -1 Or strApp.IndexOf("2018") > -1 Or _
                    strApp.IndexOf("2019") > -1 Or strApp.IndexOf("2020") > -1 Then

                    strData = ""
                    eepromGetDbVersion(uwDBVers)
                    strData = uwDBVers.ToString
                    If astr(4) <> "" Then
                        If strData <> astr(4) Then
                            If eepromSetDbVersion(astr(4)) = False Then
                                app_MsgBox("Set DB Version Error", MSGBOXTYP.ALARM)
                            End If
                        End If
                    End If

                    strData = ""
                    eepromGetDbSwId(bSwId)
                    strData = bSwId.ToString
                    If astr(5) <> "" Then
                        If strData <> astr(5) Then
                            If eepromSetDbSwId(astr(5)) = False Then
                                app_MsgBox("Set DB ID Error", MSGBOXTYP.ALARM)
                            End If
                        End If
                    End If

                    strData = ""
                    blnResult = False
                    eepromIsDBRegistered(blnResult)
                    If blnResult = True Then
                        strData = "1"
                    Else
                        strData = "0"
                    End If
                    If astr(6) <> "" Then
                        If strData <> astr(6) Then
                            If eepromSetDBRegistration(IIf(astr(6) = "0", False, True)) = False Then
                                app_MsgBox("Set DB Registration Error", MSGBOXTYP.ALARM)
                            End If
                        End If
                    End If

                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Reads a text file into astr, one line per element, and returns the line count, or -1 when
    ''' the file is missing. For an empty file it returns 0 and astr keeps whatever it held.
    ''' </summary>
    Public Function app_ReadTextFileInLines(ByVal strF As String, ByRef astr() As String) As Integer
        app_ReadTextFileInLines = -1

        ' se non esiste il file
        If Not File.Exists(strF) Then
            Exit Function
        End If
        Dim j As Integer = 0
        Dim swReader As StreamReader
        swReader = File.OpenText(strF)

        Do While swReader.Peek() >= 0

            ' read a line from the file
            Dim inputString As String = swReader.ReadLine()

            ' The array grows by one element per line with ReDim Preserve.
            ReDim Preserve astr(j)
            astr(j) = inputString

            j = j + 1

        Loop
        swReader.Close()
        app_ReadTextFileInLines = j
    End Function

    Public Function app_GetProductVersion(ByRef major As Integer, ByRef minor As Integer) As String


        Dim astr() As String = Nothing
        Dim fi As Integer
        Dim i As Integer
        Dim strUff As String
        Dim strVers As String
        strUff = ""
        major = -1
        minor = -1

        If File.Exists(PATH_APPLICATION & "FullPackageVers.txt") Then
            'lettura file di produzione; considero solo l'ultima coppia vers, rev
            fi = app_ReadTextFileInLines(PATH_APPLICATION & "FullPackageVers.txt", astr)
            If fi >= 1 Then
                strUff = ""
                For i = 0 To fi - 1
                    strUff = strUff & " " & astr(i)
                Next
                strUff = strUff.TrimEnd
                strVers = astr(fi - 1)
                astr = strVers.Split(".")

                If astr.Length > 1 Then
                    If app_IsNumericString(astr(0)) Then major = astr(0)
                    If app_IsNumericString(astr(1)) Then minor = astr(1)
                End If

            End If

        End If

        app_GetProductVersion = strUff.Trim

    End Function

    ''' <summary>
    ''' Fills hw from the device unless blnNoHW is set, os from the lines of \Windows\osversion
    ''' joined by spaces, and app from app_GetProductVersion.
    ''' </summary>
    Public Sub app_GetInfoUnit(ByRef hw As String, ByRef os As String, ByRef app As String, Optional ByVal blnNoHW As Boolean = False)
        Dim infoHW As String = ""
        Dim strVers As String
        Dim vers As Version
        Dim i As Integer
        Dim minor As Integer
        Dim major As Integer

        If Not blnNoHW Then
            io_IoUtility(IOUTILITY.HSTSsReadDevice, infoHW, 1, 1, 1)
            hw = (infoHW)
        End If

        strVers = Nothing
        vers = ce_GetOSVersion()
        strVers = vers.Major.ToString & "." & vers.Minor.ToString & "." & vers.Build.ToString & "." & vers.Revision.ToString

        ' recupero dei file di versione del OS e della Compagnia
        If File.Exists("\Windows\osversion") Then
            Dim app0() As String = Nothing
            Dim j As Integer = app_ReadTextFileInLines("\Windows\osversion", app0)
            If j > 0 Then
                For i = 0 To j - 1
                    ' Lines are appended to whatever os already holds, so callers pass it empty or
                    ' Nothing.
                    os = os & app0(i).TrimEnd(" ") & " "
                Next
                os = os.TrimEnd(" "c)
            End If
        End If

        Dim strApp As String = app_GetProductVersion(major, minor)
        app = strApp

    End Sub

    ''' <summary>
    ''' Results of app_Control_Packet_Versions: success, hardware mismatch, OS not matched,
    ''' application not matched, both, or descriptor missing.
    ''' </summary>
    Public Enum ERR_CONTROL_VERSIONS
        OK = 0
        ERR_WRONG_HW = -1
        ERR_WRONG_OS = -2
        ERR_WRONG_APP = -3
        ERR_WRONG_APP_OS = -4
        ERR_GENERAL = -5
    End Enum

    Public ProcEndBeepJustPerformed As Boolean = False

    ''' <summary>
    ''' Scratch listing shared by the install, backup, recovery, upgrade and reset routines. Each
    ''' call reassigns these fields, so a routine must re-read them after calling another, as
    ''' app_Install does after app_Recovery.
    ''' </summary>
    Dim di As DirectoryInfo
    Dim aryFi As FileInfo()
    Dim fi As FileInfo

    ''' <summary>
    ''' The unit's OS date reformatted by app_SelectZIPPacket or app_Control_Packet_Versions,
    ''' matched against entries in a package's OS list.
    ''' </summary>
    Public gstrCurrentOSFormatted As String = ""
    ''' <summary>
    ''' First eight characters of the OS entry marked with "*", slashes removed;
    ''' app_Add_OS_to_Install compares it as a string with the current and packaged OS.
    ''' </summary>
    Public gstrOSMandatory As String = ""

    ''' <summary>
    ''' Chooses the installation source: 1 keeps what is in the install folder, -1 means no usable
    ''' package, and 0 means fMain.lst was filled with compatible zips. While scanning, OS images
    ''' are extracted into sw_updates\os and removed from their zips. Each zip's desc_pack.xml is
    ''' tested against the unit's hardware, application and OS.
    ''' </summary>
    Public Function app_SelectZIPPacket() As Integer
        Dim i As Integer
        Dim astrpack() As String = Directory.GetFiles(PATH_INSTALL, "*.*")
        Dim astrfiles() As String
        Dim patchlist() As String
        Dim blnOK As Boolean
        Dim blnOkOs As Boolean
        Dim blnOsMandatory As Boolean
        Dim iSel As Integer = 0
        Dim StrHW As String = Nothing
        Dim StrSO As String = Nothing
        Dim StrApp As String = Nothing

        If astrpack.Length > 0 Then
            ' Files already in the install folder and no download folder means the existing
            ' installation is used without asking.
            If app_ExistDir(PATH_DOWNLOAD) <> RETVAL.Ok Then Return 1 'installation
            Dim btn As KEY_MSGBOX
            btn = app_MsgBox("Install" & vbLf & _
                             "Installation already present" & vbLf & _
                             "Select installation" & vbLf & _
                             "OK=Old Install  ESC=New Install", MSGBOXTYP.INFO)

            ' OK keeps the existing installation; ESC goes on to scan the zip packages.
            If btn = KEY_MSGBOX.OK Then Return 1
        End If

        If app_ExistDir(PATH_DOWNLOAD) <> RETVAL.Ok Then
            app_MsgBox("There is no package" & vbLf & "to install or upgrade", MSGBOXTYP.ALARM)
            Return -1
        End If

        If app_ExistFiles(PATH_DOWNLOAD, "*.zip") <> RETVAL.Ok Then
            app_MsgBox("There is no package" & vbLf & "to install or upgrade", MSGBOXTYP.ALARM)
            Return -1
        End If

        ' Reset so values from an earlier scan do not carry into this one.
        gstrCurrentOSFormatted = ""
        gstrOSMandatory = ""

        astrfiles = Directory.GetFiles(PATH_DOWNLOAD, "*.zip")

        Dim strNewList() As String = Nothing

        ' desc_pack.xml format:
        '<HW>
        '5.0
        '5.2
        '6.0
        '<OS>
        'winceR6_r1234YF_15.09.29_2.1.31
        'winceR6_r1234YF_15.09.29_2.1.32
        '<APP>
        '1.97.3.116
        '2.02
        '2.02.1.0
        '2.02.1.4
        '2.0_SCSI

        blnOK = False
        blnOkOs = False
        blnOsMandatory = False
        patchlist = Nothing
        StrHW = Nothing
        StrSO = Nothing
        StrApp = Nothing

        ' read version from unit
        app_GetInfoUnit(StrHW, StrSO, StrApp, False)
        Dim appPath() As String
        Dim osPath() As String = Nothing
        ' The OS text's second space-separated token is split on "/", and its parts are reversed
        ' below.
        If StrSO.IndexOf("/"c) > 0 Then
            appPath = StrSO.Split(" ")
            If appPath.Length > 1 Then
                osPath = appPath(1).Trim(" ").Split("/")
            End If
        End If

        ' acquisizione solo numerico data image
        If osPath.Length > 2 Then
            ' Reversal, e.g. "a/b/c" becomes "c/b/a", for comparison with entries in the packages'
            ' OS lists.
            gstrCurrentOSFormatted = osPath(2) & "/" & osPath(1) & "/" & osPath(0)
        End If

        fMain.pb.Maximum = astrfiles.Length
        fMain.pb.Value = 0
        fMain.pb.Visible = True
        For i = 0 To astrfiles.Length - 1
            ' loop of all installation packages
            fMain.pb.Value = i + 1
            Dim toBeRemoved As Boolean = False
            ' Using disposes the zip even when an exception leaves the loop.
            Using zf As ZipFile = ZipFile.Read(astrfiles(i))
                Dim entriesToRemove As New List(Of ZipEntry)
                Dim osName As String = ""
                For Each e As ZipEntry In zf
                    ' loop of all files of installation package
                    osName = e.FileName.Replace("i/", "")
                    ' OS image entries are stored under "i/"; osName is the name without that
                    ' folder.
                    If (osName.ToLower.StartsWith("nk_") And osName.ToLower.EndsWith(".bin")) Then

                        ' extract file if not present or with a not equal size
                        If File.Exists(PATH_DOWNLOAD & "os\" & osName) Then
                            File.Delete(PATH_DOWNLOAD & "os\" & osName)
                        End If

                        ' extract file in path os and delete directory i wich is contained in zip file
                        e.Extract(PATH_DOWNLOAD & "os\", ExtractExistingFileAction.OverwriteSilently)
                        ' Extraction recreates the i folder under os, so the image is moved up a
                        ' level and the emptied folder deleted.
                        File.Move(PATH_DOWNLOAD & "os\" & e.FileName, PATH_DOWNLOAD & "os\" & osName)
                        System.IO.Directory.Delete(PATH_DOWNLOAD + "os\i")
                        ' entry to be removed from zip
                        entriesToRemove.Add(e)
                        ' there is S.O.
                        toBeRemoved = True
                    End If

                    ' The descriptor is extracted, parsed and deleted. Because of Exit For below,
                    ' the zip's entries after it are not visited.
                    If osName.ToLower = "desc_pack.xml" Then
                        ' extract file if not present or with a not equal size
                        If File.Exists(PATH_DOWNLOAD & osName) Then
                            File.Delete(PATH_DOWNLOAD & osName)
                        End If
                        e.Extract(PATH_DOWNLOAD, ExtractExistingFileAction.OverwriteSilently)

                        ' lettura del file di versione
                        Dim astrLines() As String = Nothing
                        Dim strModelloHW As String = ""
                        Dim strOSVer As String = ""
                        Dim strAppVer As String = ""
                        Dim strTitle As String = ""
                        ' controllo della piattaforma hardware
                        If File.Exists(PATH_DOWNLOAD & osName) Then
                            'lettura file di produzione; considero solo l'ultima coppia vers, rev
                            strTitle = ""
                            strModelloHW = ""
                            strOSVer = ""
                            strAppVer = ""
                            app_ReadTextFileInLines(PATH_DOWNLOAD & osName, astrLines)
                            If astrLines.Length > 0 Then
                                Dim k = 0
                                Dim j = 0
                                For k = 0 To astrLines.Length - 1
                                    ' Lines <HW>, <OS> and <APP> switch the list that following
                                    ' lines go into. Any other tag line becomes strTitle, and each
                                    ' non-empty line is appended with ";".
                                    If astrLines(k).TrimStart(" ") = "<HW>" Then
                                        j = 1
                                    ElseIf astrLines(k).TrimStart(" ") = "<OS>" Then
                                        j = 2
                                    ElseIf astrLines(k).TrimStart(" ") = "<APP>" Then
                                        j = 3
                                    ElseIf astrLines(k).TrimStart(" ").StartsWith("<") Then
                                        strTitle = astrLines(k).TrimStart(" ").Replace("<", "").Replace(">", "")
                                    ElseIf astrLines(k).Trim(" ") <> "" Then
                                        Select Case j
                                            Case 1
                                                strModelloHW = strModelloHW & astrLines(k).TrimStart(" ") & ";"
                                            Case 2
                                                strOSVer = strOSVer & astrLines(k).TrimStart(" ") & ";"
                                            Case 3
                                                strAppVer = strAppVer & astrLines(k).TrimStart(" ") & ";"
                                            Case Else
                                        End Select
                                    End If
                                Next
                            End If
                            ' cancellazione del file temporaneo
                            File.Delete(PATH_DOWNLOAD & osName)
                        End If


                        ' controllo di conformità
                        blnOK = False
                        blnOkOs = False
                        blnOsMandatory = False
                        If strModelloHW <> "" Then
                            patchlist = strModelloHW.Split(";")
                            If patchlist.Length > 0 Then
                                Dim k As Integer
                                For k = 0 To patchlist.Length - 1
                                    ' Each hardware entry is cut at its first dot. With list
                                    ' "5.0;5.2;6.0;" and hardware "5", the first entry cut to "5"
                                    ' matches.
                                    If patchlist(k).IndexOf(".") > 0 Then
                                        patchlist(k) = Mid(patchlist(k), 1, patchlist(k).IndexOf("."))
                                    End If
                                    If patchlist(k) = StrHW Then
                                        blnOK = True
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                        If blnOK = True Then
                            If strAppVer <> "" Then
                                patchlist = strAppVer.Split(";")
                                If patchlist.Length > 0 Then
                                    Dim k As Integer
                                    For k = 0 To patchlist.Length - 1
                                        ' An application entry matches when its first two
                                        ' space-separated tokens equal those of the unit's product
                                        ' text.
                                        If patchlist(k).IndexOf(" ") > -1 And StrApp.IndexOf(" ") > -1 Then
                                            Dim ossplt1() As String = patchlist(k).Split(" ")
                                            Dim ossplt2() As String = StrApp.Split(" ")
                                            If ossplt2.Length > 1 And ossplt1.Length > 1 Then
                                                If ossplt2(0) = ossplt1(0) Then
                                                    If ossplt2(1) = ossplt1(1) Then
                                                        blnOkOs = True
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                            If strTitle = StrApp Then blnOkOs = True

                            ' If the package's app ini Unitstatus reads below 2 (an absent value
                            ' gives 0) and the unit has no product text, the application test
                            ' passes.
                            If Val(app_ReadIni(PATH_INSTALL & NF_INI_VALUES_APP, "SERVICE", "Unitstatus")) < 2 AndAlso StrApp = "" Then blnOkOs = True

                            ' test obbligo OS
                            If strOSVer <> "" Then
                                patchlist = strOSVer.Split(";")
                                If patchlist.Length > 0 Then
                                    Dim k As Integer
                                    For k = 0 To patchlist.Length - 1
                                        ' An OS entry containing the current formatted OS sets
                                        ' blnOsMandatory, the flag that, together with the
                                        ' application test, accepts the package.
                                        If patchlist(k).IndexOf(gstrCurrentOSFormatted) > -1 Then
                                            'found currentOs INTO "mandatory" list: means current Os is already "mandatory"
                                            blnOsMandatory = True
                                        End If
                                        ' Entries containing "*" set gstrOSMandatory, e.g.
                                        ' "11/22/33*" becomes "112233*"; the last such entry wins.
                                        If patchlist(k).IndexOf("*") > -1 Then
                                            ' lettura del OS obbligatorio per l'aggiornamento
                                            Dim strOs As String = patchlist(k).Replace("/", "").TrimStart(" "c)
                                            gstrOSMandatory = Mid(strOs, 1, 8)
                                        End If
                                    Next
                                End If
                            End If

                            'Update rule
                            'Application update
                            'If any zip has an Os in the accepted list, recognized inside the zip packet
                            'by the tag <os> into the desc_pack.xml file,
                            'then all thos applications will be accepted.

                            'OS Update
                            'Given an application:
                            'if into the desc_pack.xml files there is at least
                            'an Os tagged with the * symbol, all zip will contain that os
                            'Those patch will be considered os patch and will be accepted only if the 
                            'Unit Os is lower
                            'than this; if the own unit os is equal or more recent than the OS in the
                            'patch list than this version will not be accepted even if present in other
                            'so that the unit will never perform so called "Down Grade Updates"

                            If blnOkOs And blnOsMandatory Then
                                ' if it is an accepted and mandatory OS
                                ReDim Preserve strNewList(iSel)
                                ' A zip is listed only when both the application test and the
                                ' OS-list test pass.
                                strNewList(iSel) = astrfiles(i)
                                iSel = iSel + 1
                            End If

                        End If

                        Exit For
                    End If
                Next
                ' remove ota of list to be updated
                If toBeRemoved Then
                    ' Removing the extracted OS entries and saving shrinks the zip, so the image
                    ' is not extracted again on the next scan.
                    For Each en As ZipEntry In entriesToRemove
                        zf.RemoveEntry(en)
                    Next
                    zf.Save()
                End If
            End Using

            Application.DoEvents()

        Next
        fMain.pb.Visible = False

        If Not IsNothing(strNewList) Then
            app_BubbleSort(strNewList)
            fMain.lst.Items.Clear()
            For i = 0 To strNewList.Length - 1
                ' Shown names drop the download path and ".zip", e.g.
                ' "SDMemory\sw_updates\pkgA.zip" becomes "pkgA".
                fMain.lst.Items.Add(strNewList(i).Substring(PATH_DOWNLOAD.Length).Replace(".zip", ""))
            Next
            If strNewList.Length > 0 Then
                fMain.lst.SelectedIndex = 0
                fMain.cmd1.Visible = True
            End If
            fMain.lst.Visible = True
            fMain.lst.BringToFront()
            fMain.lst.Focus()
        Else
            app_MsgBox("There is no package" & vbLf & "compatible with this installation", MSGBOXTYP.ALARM)
            Return -1
        End If

        Return 0

    End Function


    ''' <summary>
    ''' Decides whether the newest OS image in sw_updates\os goes to the install folder. It returns
    ''' False when a required mandatory OS cannot be met by the image and is newer than the current
    ''' OS. Otherwise it returns True, copying the image when it is newer than the current OS and
    ''' either mandatory or confirmed by the user.
    ''' </summary>
    Public Function app_Add_OS_to_Install(ByVal strCurretOSVersion As String) As Boolean

        Dim strFileLoadedInDevice() As String = Directory.GetFiles(PATH_DOWNLOAD & "os\", "*.bin")
        Dim strOS As String
        Dim blnCopy As Boolean

        strOS = ""
        blnCopy = False

        Dim strOSFormatted As String
        strOSFormatted = strCurretOSVersion.Replace("/", "")

        If strFileLoadedInDevice.Length > 0 Then

            ' Names sort as strings, and the last one is taken as the newest.
            Array.Sort(Of String)(strFileLoadedInDevice)
            Dim osName As String
            osName = Path.GetFileName(strFileLoadedInDevice(strFileLoadedInDevice.Length - 1))
            osName = osName.ToLower
            osName = osName.Replace("nk_", "")
            osName = osName.Replace("_", "")
            ' "nk_11_22_33_44.bin" loses "nk_" and the underscores to give "11223344.bin", and its
            ' first eight characters "11223344" are compared. That compares above "112033" because
            ' the fourth character 2 exceeds 0.
            strOS = Mid(osName, 1, 8)

            ' controllo del verso della maggiore o minore versione del OS
            If strOS > strOSFormatted Then
                ' controllo limite minimo
                If gstrOSMandatory <> "" Then
                    ' A mandatory OS newer than the image cannot be reached with this package, so
                    ' the install is refused.
                    If gstrOSMandatory > strOS Then
                        ' OS hw
                        Return False
                    ElseIf gstrOSMandatory > strOSFormatted Then
                        ' A mandatory OS newer than the current one makes the copy automatic,
                        ' without asking.
                        blnCopy = True
                    Else

                        ' inserire il controllo del consenso all'aggiornamento del S.O
                        Dim key As KEY_MSGBOX
                        key = app_MsgBox("Boot Loader Update" + vbLf + "Update OS/LOGO?" + vbLf + "OK=YES  ESC=NO", MSGBOXTYP.INFO)
                        If (key = KEY_MSGBOX.OK) Then
                            blnCopy = True
                        End If

                    End If
                Else
                    ' inserire il controllo del consenso all'aggiornamento del S.O
                    Dim key As KEY_MSGBOX
                    key = app_MsgBox("Boot Loader Update" + vbLf + "Update OS/LOGO?" + vbLf + "OK=YES  ESC=NO", MSGBOXTYP.INFO)
                    If (key = KEY_MSGBOX.OK) Then
                        blnCopy = True
                    End If
                End If

                If blnCopy Then
                    ' The image keeps its file name in the install folder, where
                    ' app_Check_and_Update_OS finds it by the nk*.bin pattern.
                    File.Copy(strFileLoadedInDevice(strFileLoadedInDevice.Length - 1), PATH_INSTALL & Path.GetFileName(strFileLoadedInDevice(strFileLoadedInDevice.Length - 1)), True)
                End If
            ElseIf gstrOSMandatory <> "" AndAlso gstrOSMandatory > strOSFormatted Then
                ' The image is not newer, but a mandatory OS newer than the current one is
                ' required, so the install is refused.
                Return False
            End If
        ElseIf gstrOSMandatory <> "" AndAlso gstrOSMandatory > strOSFormatted Then
            ' No image was downloaded at all; the install is refused only when a newer mandatory
            ' OS is required.
            Return False
        End If

        Application.DoEvents()

        Return True
    End Function

    ''' <summary>
    ''' Checks desc_pack.xml at the card root against the unit before installing from the install
    ''' folder. It returns OK when hardware, application and OS all match, otherwise the
    ''' ERR_CONTROL_VERSIONS code naming what failed. An OS/logo-only install folder returns 0, and
    ''' a missing descriptor returns ERR_GENERAL.
    ''' </summary>
    Public Function app_Control_Packet_Versions() As Integer

        Dim patchlist() As String
        Dim blnOK As Boolean
        Dim blnOkOs As Boolean
        Dim blnOsMandatory As Boolean
        Dim StrHW, StrSO, StrApp As String
        Dim strAppVer As String = ""
        Dim strOsVer As String = ""
        Dim strModelloHW As String = ""
        Dim strTitle As String = ""

        blnOK = False
        blnOkOs = False
        blnOsMandatory = False
        patchlist = Nothing
        StrHW = Nothing
        StrSO = Nothing
        StrApp = Nothing
        app_Control_Packet_Versions = ERR_CONTROL_VERSIONS.OK

        ' lettura del file di versione
        Dim astrLines() As String = Nothing

        If app_ExistFiles(PATH_INSTALL, "nk*.bin") = RETVAL.Ok Or _
          File.Exists(PATH_INSTALL & NF_SPLASH_NEW) Then

            Dim af() As String
            af = Directory.GetFiles(PATH_INSTALL)
            ' At most two files with an OS image or splash means only an OS/logo update waits,
            ' which needs no package check.
            If af.Length <= 2 Then
                ' empty Device presence of only boot loader logo
                Return 0
            End If
        End If


        ' read version from unit
        app_GetInfoUnit(StrHW, StrSO, StrApp)

        Dim appPath() As String
        Dim osPath() As String = Nothing

        If StrSO.IndexOf("/"c) > 0 Then
            appPath = StrSO.Split(" ")
            If appPath.Length > 1 Then
                osPath = appPath(1).Trim(" ").Split("/")
            End If
        End If

        ' acquisizione solo numerico data image
        If osPath.Length > 2 Then
            gstrCurrentOSFormatted = osPath(2) & "/" & osPath(1) & "/" & osPath(0)
        End If


        ' Same descriptor parsing as in app_SelectZIPPacket, but read from the card root.
        If File.Exists(NP_SDMEMORY & "desc_pack.xml") Then


            app_ReadTextFileInLines(NP_SDMEMORY & "desc_pack.xml", astrLines)
            If astrLines.Length > 0 Then
                Dim k = 0
                Dim j = 0
                For k = 0 To astrLines.Length - 1
                    If astrLines(k).TrimStart(" ") = "<HW>" Then
                        j = 1
                    ElseIf astrLines(k).TrimStart(" ") = "<OS>" Then
                        j = 2
                    ElseIf astrLines(k).TrimStart(" ") = "<APP>" Then
                        j = 3
                    ElseIf astrLines(k).TrimStart(" ").StartsWith("<") Then
                        strTitle = astrLines(k).TrimStart(" ").Replace("<", "").Replace(">", "")
                    ElseIf astrLines(k).Trim(" ") <> "" Then
                        Select Case j
                            Case 1
                                strModelloHW = strModelloHW & astrLines(k).TrimStart(" ") & ";"
                            Case 2
                                strOsVer = strOsVer & astrLines(k).TrimStart(" ") & ";"
                            Case 3
                                strAppVer = strAppVer & astrLines(k).TrimStart(" ") & ";"
                            Case Else
                        End Select
                    End If
                Next
            End If
        Else
            Return ERR_CONTROL_VERSIONS.ERR_GENERAL
        End If

        ' controllo di conformità
        blnOK = False
        blnOkOs = False
        blnOsMandatory = False
        If strModelloHW <> "" Then
            patchlist = strModelloHW.Split(";")
            If patchlist.Length > 0 Then
                Dim k As Integer
                For k = 0 To patchlist.Length - 1
                    If patchlist(k).IndexOf(".") > 0 Then
                        patchlist(k) = Mid(patchlist(k), 1, patchlist(k).IndexOf("."))
                    End If
                    If patchlist(k) = StrHW Then
                        blnOK = True
                        Exit For
                    End If
                Next
            End If
        End If
        Dim strOSAccetted As String

        If blnOK = True Then
            If strAppVer <> "" Then
                patchlist = strAppVer.Split(";")
                If patchlist.Length > 0 Then
                    Dim k As Integer
                    For k = 0 To patchlist.Length - 1
                        If patchlist(k).IndexOf(" ") > -1 And StrApp.IndexOf(" ") > -1 Then
                            Dim ossplt1() As String = patchlist(k).Split(" ")
                            Dim ossplt2() As String = StrApp.Split(" ")
                            If ossplt2.Length > 1 And ossplt1.Length > 1 Then
                                If ossplt2(0) = ossplt1(0) Then
                                    If ossplt2(1) = ossplt1(1) Then
                                        blnOkOs = True
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            If strTitle = StrApp Then blnOkOs = True

            If Val(app_ReadIni(PATH_INSTALL & NF_INI_VALUES_APP, "SERVICE", "Unitstatus")) < 2 AndAlso StrApp = "" Then blnOkOs = True

            strOSAccetted = "NO_CONVERSION"
            Try
                ' Takes the text from the last "_" up to the first space: for "abc_CnvTool 1.0"
                ' that is Substring(3, 8) = "_CnvTool", which passes the application test. If the
                ' last "_" lies after the first space, the length is negative, the call throws and
                ' NO_CONVERSION is kept.
                Dim intLastindexOf As Integer = StrApp.LastIndexOf("_")
                Dim intIndexOfAny As Integer = StrApp.IndexOfAny(" ")
                If intLastindexOf <> -1 And intIndexOfAny <> -1 Then
                    Dim strSubstring As String = StrApp.Substring(intLastindexOf, intIndexOfAny - intLastindexOf)
                    strOSAccetted = strSubstring
                Else
                    strOSAccetted = "NO_CONVERSION"
                End If
            Catch ex As Exception
                strOSAccetted = "NO_CONVERSION"
            End Try
            If strOSAccetted = "_CnvTool" Then blnOkOs = True

            ' test obbligo OS
            If strOsVer <> "" Then
                patchlist = strOsVer.Split(";")
                If patchlist.Length > 0 Then
                    Dim k As Integer
                    For k = 0 To patchlist.Length - 1
                        If patchlist(k).IndexOf(gstrCurrentOSFormatted) > -1 Then
                            'trovata LA corrente alla fine della lista: significa che la corrente è già "mandatory"
                            blnOsMandatory = True
                        End If
                        If patchlist(k).IndexOf("*") > -1 Then
                            ' lettura del OS obbligatorio per l'aggiornamento
                            Dim strOs As String = patchlist(k).Replace("/", "").TrimStart(" "c)
                            gstrOSMandatory = Mid(strOs, 1, 8)
                        End If
                    Next
                End If
            End If

            ' Both flags set gives OK. Application match only gives ERR_WRONG_OS, OS match only
            ' gives ERR_WRONG_APP, and neither gives ERR_WRONG_APP_OS.
            If blnOkOs And blnOsMandatory Then
                app_Control_Packet_Versions = ERR_CONTROL_VERSIONS.OK
            ElseIf blnOkOs And Not blnOsMandatory Then
                app_Control_Packet_Versions = ERR_CONTROL_VERSIONS.ERR_WRONG_OS
            ElseIf Not blnOkOs And blnOsMandatory Then
                app_Control_Packet_Versions = ERR_CONTROL_VERSIONS.ERR_WRONG_APP
            ElseIf Not blnOkOs And Not blnOsMandatory Then
                app_Control_Packet_Versions = ERR_CONTROL_VERSIONS.ERR_WRONG_APP_OS
            End If

        Else

            app_Control_Packet_Versions = ERR_CONTROL_VERSIONS.ERR_WRONG_HW

        End If

    End Function

End Module
