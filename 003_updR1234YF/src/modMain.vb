Imports updR1234YF.modApp
Imports Microsoft.WindowsCE.Forms
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Module modMain
#Region "variabili globali"
  Public gstrSerialNumber As String = ""
  Public gblnInstallSkipControls As Boolean = False
  Public gblnUnitEmpty As Boolean = False
  Public gblnSplashPresent As Boolean = False
  Public gstrRelDll As String 'release driver
  Public gstrRelApp As String 'release app
  Public gblnCloseApp As Boolean = False
  Public gblnOSUpdated As Boolean = False
  Public WithEvents fMain As frmMain
  Public WithEvents fPsw As frmPsw
  Public WithEvents fMsgBox As frmMsgBox
#End Region
#Region "ingresso programma"
  Public Sub main()
    'visualizzo eventuali eccezioni non gestite (prima dell'inizializzazione)
    AddHandler AppDomain.CurrentDomain.UnhandledException, _
                          AddressOf Application_EccezioniNonGestite
    SetCursorPos(400, 400)
    Cursor.Hide()
    
    'se c'è OS2.txt copio il driver
    Dim strFile As String
        strFile = NP_SDMEMORY + "OS2.txt"
        ' The driver copy runs only when both the marker file and the source DLL exist, and it
        ' overwrites any existing copy. It uses the original NP_SDMEMORY, before that root may be
        ' redirected below.
        If IO.File.Exists(strFile) AndAlso IO.File.Exists(NP_SDMEMORY + "dllio\1234yf_io.dll") Then
            IO.File.Copy(NP_SDMEMORY + "dllio\1234yf_io.dll", "\Windows\1234yf_io.dll", True)
      End If

    gblnIde = System.Diagnostics.Debugger.IsAttached ' livello 6.3
    ce_AppAttributi(GetType(frmMain).Assembly, Nothing)
'''''''''''''''
    If App.strPath <> NP_SDMEMORY Then
      PATH_INSTALL = "USBDisk\i\"
      PATH_UPGRADE = "USBDisk\u\"
      PATH_RECOVERY = "USBDisk\r\"
      NP_SDMEMORY = "\USBDisk\"
    End If
    '''''''''''''''
    gstrRelApp = App.strVersion
    gstrRelApp = "Rel. " & gstrRelApp

    'Inizializzo libreria
    Dim lResult As IntPtr
    lResult = io_InitLibrary(1, gintVerMajor, gintVerMinor)
    gstrRelDll = CStr(gintVerMinor)
    ' A three-digit minor version gets a leading zero, e.g. major 2 and minor 105 give "Rel.
    ' 2.0105".
    gstrRelDll = CStr(IIf(gstrRelDll.Length = 3, "0" & gstrRelDll, gstrRelDll))
    gstrRelDll = "Rel. " + CStr(gintVerMajor) + "." + gstrRelDll

    gblnIoOk = False
    ' gblnIoOk stays False unless io_InitLibrary returns something other than 1, and the serial
    ' number is read only in that case.
    If lResult <> 1 Then
      'ok, solo in questo caso (non nullo), non ci saranno errori
      gblnIoOk = True
      ' The buffer holds 14 bytes, but only the first 13 are decoded. Embedded null characters are
      ' then stripped.
      Dim b(13) As Byte
      gstrDbgLog = "get serial number ..."      'imposto log
      gstrSerialNumber = ""
      If eepromGetSerialNumber(b) Then
        gstrSerialNumber = System.Text.Encoding.ASCII.GetString(b, 0, 13)
        gstrSerialNumber = gstrSerialNumber.Replace(Chr(0), "")
      End If
    End If

    'avvio schermo full screen
#If (Not wm6) Then '(da 6.3)
      ce_FullScreenInit(App.intResX, App.intResY)
#End If
    System.Windows.Forms.Application.DoEvents()
    ce_FullScreen(True) 'passaggio in full screen

    'avvio applicazione vera e propria
    fMain = New frmMain
    System.Windows.Forms.Application.DoEvents()
    ' Run blocks until fMain closes, and only then is full screen switched off.
    System.Windows.Forms.Application.Run(fMain)

    'e chiudo...
    ce_FullScreen(False)
  End Sub
  ''' <summary>
  ''' Because str is ByRef, the caller's string keeps any commas turned into dots. Any mix of digits
  ''' and punctuation passes, e.g. "1,5" becomes "1.5" and returns True. Empty, "." and "," return
  ''' False.
  ''' </summary>
  Function app_IsNumericString(ByRef str As String) As Boolean
    Dim bln As Boolean = True
    If str.Length = 0 Then Return False
    str = str.Replace(",", ".")
    If str = "." Then Return False

    For i As Integer = 0 To str.Length - 1
      If Not Char.IsNumber(str, i) AndAlso Not Char.IsPunctuation(str, i) Then
        bln = False : Exit For
      End If
    Next
    Return bln
  End Function
#End Region
#Region "gestore eccezioni"
  'gestione eccezioni non gestite (del framework)
  Public Sub Application_EccezioniNonGestite(ByVal sender As Object, ByVal e As System.UnhandledExceptionEventArgs)
    'visualizza l'eccezione e chiude il prog.
    Try
      Dim str As String
      ' The text uses vbCr as the line separator.
      str = String.Format("An error has occurred:{0}{0}{1}{0}{0}{2}", vbCr, e.ExceptionObject.ToString, e.ExceptionObject.ToString)
      Dim p As DialogResult
      p = MessageBox.Show(str, App.strName, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)
      If p = DialogResult.Abort Then Application.Exit()
    Catch
      ' If building or showing the detailed message throws, a short fallback notice is shown, and
      ' the application exits even if that notice fails.
      Try 'chiude...
        MessageBox.Show("The application will be terminated", "Fatal Error", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
      Finally
        Application.Exit()
      End Try
    End Try
  End Sub
#End Region

End Module
