' ACSPC TCP channel: the PC service tool sets the clock, reads and writes the unit's ini files, resets the
' unit and moves files to and from it.
'
' Port: [Ports] ACSPCTcp of \Server\FEC1.cfg, default 3016 (found over UDP 3014/3015, UDPTestBroadcastACSPC;
' a discovery request drops this session unless a keep-alive or a file download is running).
' One client at a time; a new connection replaces the old one. Text lines in UTF-8, fields separated by ";".
' A client line ends with LF (a CR before it is dropped); the server's lines end with CR LF.
' Files are named without a folder and lie in NANDFlash\ac\. A file on the wire is "signed": it starts with
' the unit's serial number (first line of \Server\unitinfo.txt).
' Client -> server, and the reply:
'   KA                                   keep-alive (for 5 s)                    -> KA;<serial number>
'   SETDATETIME;<dd>;<mm>;<yyyy>;<hh>;<mi>   sets the unit's clock              -> SETDATETIME;OK | ERROR
'   READINI;<file>;<section>;<key>                                              -> READINI;<value>
'   WRITEINI;<file>;<section>;<key>;<value>   an existing key only              -> WRITEINI;OK | ERROR
'   RESET;<mode>    mode 0 also empties NANDFlash\ac\; always empties NANDFlash\ -> RESET;<Ok|Errore|...>
'   GETFILE;<file>                       -> GETFILE;<file>;<n> and the n bytes of the signed file, or GETFILE;ERROR
'   PUTFILE;<file>;<n> and then n bytes of a file signed for this unit (app download)
'                                        -> PUTFILE;OK, or PUTFILE;ERROR if the signature is not this unit's
'   Any other line: ERROR
' Try it: socat - TCP:127.0.0.1:3016   then type KA   or   READINI;R1234YFapp.ini;LAYOUT;acname
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class ACSPCSocketListener
    Private Shared ReadOnly PORT_TCP_ACSPC As Integer = app_ReadPortSetting("ACSPCTcp", 3016)
    Private Const KA_TIMEOUT_S As Integer = 5

    Public Shared listener As Socket
    ' The connected PC, if any.
    Public Shared handler As Socket
    ' A keep-alive came in the last KA_TIMEOUT_S seconds.
    Public Shared blnKAInterface As Boolean = False
    ' A file (the application) is being downloaded to the unit.
    Public Shared blnComunicationAppDownload As Boolean = False

    ' Every second: ends the keep-alive after KA_TIMEOUT_S seconds without one, and listens again if the port
    ' could not be bound.
    Public Shared WithEvents tmrKAInterface As System.Windows.Forms.Timer

    Private Shared decoder As Decoder = Encoding.UTF8.GetDecoder()
    Private Shared datLastKA As DateTime
    ' File being received: its name, the temporary copy and the bytes still to come.
    Private Shared strDownloadName As String = ""
    Private Shared fsDownload As FileStream = Nothing
    Private Shared lngDownloadLeft As Long = 0

    Public Shared Sub LaunchListeningInterface()
        If listener IsNot Nothing Then Exit Sub
        Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            s.Bind(New IPEndPoint(IPAddress.Any, PORT_TCP_ACSPC))
            s.Listen(1)
            listener = s
            listener.BeginAccept(New AsyncCallback(AddressOf AcceptCallback), listener)
        Catch ex As Exception
            s.Close()
            listener = Nothing
        End Try
    End Sub

    Private Shared Sub AcceptCallback(ByVal ar As IAsyncResult)
        Dim lsn As Socket = CType(ar.AsyncState, Socket)
        Dim s As Socket
        Try
            s = lsn.EndAccept(ar)
        Catch ex As Exception
            ' The listener was closed.
            Exit Sub
        End Try
        Try
            If handler IsNot Nothing Then handler.Close()
            handler = s
            decoder.Reset()
            Dim state As New StateObjectSelterix
            state.workSocketSelterix = s
            s.BeginReceive(state.bufferSelterix, 0, StateObjectSelterix.BufferSizeSelterix, SocketFlags.None, New AsyncCallback(AddressOf ReadCallback), state)
        Catch ex As Exception
        End Try
        Try
            lsn.BeginAccept(New AsyncCallback(AddressOf AcceptCallback), lsn)
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Sub ReadCallback(ByVal ar As IAsyncResult)
        Dim state As StateObjectSelterix = CType(ar.AsyncState, StateObjectSelterix)
        Dim s As Socket = state.workSocketSelterix
        Dim bytesRead As Integer = 0
        Try
            bytesRead = s.EndReceive(ar)
        Catch ex As Exception
        End Try
        If bytesRead <= 0 Then
            CloseSession(s)
            Exit Sub
        End If

        Try
            Dim i As Integer = 0
            Do While i < bytesRead
                If lngDownloadLeft > 0 Then
                    ' Bytes of the file announced by PUTFILE.
                    Dim k As Integer = CInt(Math.Min(lngDownloadLeft, bytesRead - i))
                    fsDownload.Write(state.bufferSelterix, i, k)
                    lngDownloadLeft -= k
                    i += k
                    If lngDownloadLeft = 0 Then EndDownload(s)
                    Continue Do
                End If
                Dim j As Integer = Array.IndexOf(state.bufferSelterix, CByte(10), i, bytesRead - i)
                Dim intEnd As Integer = If(j < 0, bytesRead, j)
                Dim c(intEnd - i) As Char
                Dim n As Integer = decoder.GetChars(state.bufferSelterix, i, intEnd - i, c, 0)
                state.sbSelterix.Append(c, 0, n)
                If j < 0 Then Exit Do
                Dim strLine As String = state.sbSelterix.ToString().TrimEnd(ChrW(13))
                state.sbSelterix.Length = 0
                ManageCommand(s, strLine)
                i = j + 1
            Loop
            s.BeginReceive(state.bufferSelterix, 0, StateObjectSelterix.BufferSizeSelterix, SocketFlags.None, New AsyncCallback(AddressOf ReadCallback), state)
        Catch ex As Exception
            CloseSession(s)
        End Try
    End Sub

    Private Shared Sub CloseSession(ByVal s As Socket)
        s.Close()
        If handler Is s Then handler = Nothing
        If fsDownload IsNot Nothing Then
            ' An interrupted download leaves nothing behind.
            fsDownload.Close()
            fsDownload = Nothing
            File.Delete(PATH_TEMP & strDownloadName)
            lngDownloadLeft = 0
            blnComunicationAppDownload = False
        End If
    End Sub

    ' The file name without any folder.
    Private Shared Function FileName(ByVal strName As String) As String
        Return strName.Substring(strName.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
    End Function

    Private Shared Sub ManageCommand(ByVal s As Socket, ByVal strLine As String)
        Dim astr() As String = strLine.Split(";"c)
        Select Case astr(0)
            Case "KA"
                datLastKA = Now
                blnKAInterface = True
                Send(s, "KA;" & gstrSN)

            Case "SETDATETIME"
                If astr.Length >= 6 AndAlso SetDateTime(astr(1), astr(2), astr(3), astr(4), astr(5)) Then
                    Send(s, "SETDATETIME;OK")
                Else
                    Send(s, "SETDATETIME;ERROR")
                End If

            Case "READINI"
                If astr.Length >= 4 Then
                    Send(s, "READINI;" & app_ReadIni(PATH_APPLICATION & FileName(astr(1)), astr(2), astr(3)))
                Else
                    Send(s, "ERROR")
                End If

            Case "WRITEINI"
                If astr.Length >= 5 Then
                    Dim strF As String = PATH_APPLICATION & FileName(astr(1))
                    app_WriteIni(strF, astr(2), astr(3), astr(4))
                    Send(s, "WRITEINI;" & If(app_ReadIni(strF, astr(2), astr(3)) = astr(4), "OK", "ERROR"))
                Else
                    Send(s, "ERROR")
                End If

            Case "RESET"
                If astr.Length >= 2 AndAlso IsNumeric(astr(1)) Then
                    Send(s, "RESET;" & app_Reset(CInt(astr(1))).ToString())
                Else
                    Send(s, "ERROR")
                End If

            Case "GETFILE"
                Dim strName As String = If(astr.Length >= 2, FileName(astr(1)), "")
                If strName = "" OrElse Not File.Exists(PATH_APPLICATION & strName) Then
                    Send(s, "GETFILE;ERROR")
                    Exit Sub
                End If
                If Not Directory.Exists(PATH_TEMP) Then Directory.CreateDirectory(PATH_TEMP)
                CreateFileSigned(PATH_APPLICATION & strName, PATH_TEMP & strName, gstrSN)
                Dim byteFile As Byte() = File.ReadAllBytes(PATH_TEMP & strName)
                File.Delete(PATH_TEMP & strName)
                Dim byteHead As Byte() = Encoding.UTF8.GetBytes("GETFILE;" & strName & ";" & byteFile.Length & vbCrLf)
                SyncLock s
                    s.Send(byteHead)
                    s.Send(byteFile)
                End SyncLock

            Case "PUTFILE"
                If astr.Length < 3 OrElse Not IsNumeric(astr(2)) OrElse FileName(astr(1)) = "" OrElse CLng(astr(2)) <= 0 Then
                    Send(s, "PUTFILE;ERROR")
                    Exit Sub
                End If
                strDownloadName = FileName(astr(1))
                If Not Directory.Exists(PATH_TEMP) Then Directory.CreateDirectory(PATH_TEMP)
                fsDownload = File.Open(PATH_TEMP & strDownloadName, FileMode.Create, FileAccess.Write)
                lngDownloadLeft = CLng(astr(2))
                blnComunicationAppDownload = True

            Case ""

            Case Else
                Send(s, "ERROR")
        End Select
    End Sub

    ' The whole file came: it is kept, without its signature, only if it was signed for this unit.
    Private Shared Sub EndDownload(ByVal s As Socket)
        fsDownload.Close()
        fsDownload = Nothing
        Dim strTemp As String = PATH_TEMP & strDownloadName
        Dim byteSign As Byte() = Encoding.UTF8.GetBytes(gstrSN)
        Dim byteHead(byteSign.Length - 1) As Byte
        Using fs As FileStream = File.OpenRead(strTemp)
            fs.Read(byteHead, 0, byteHead.Length)
        End Using
        If Encoding.UTF8.GetString(byteHead) = gstrSN Then
            CreateFileNotSigned(strTemp, PATH_APPLICATION & strDownloadName, gstrSN, True)
            blnComunicationAppDownload = False
            Send(s, "PUTFILE;OK")
        Else
            File.Delete(strTemp)
            blnComunicationAppDownload = False
            Send(s, "PUTFILE;ERROR")
        End If
    End Sub

    Private Shared Sub Send(ByVal s As Socket, ByVal strData As String)
        Dim byteData As Byte() = Encoding.UTF8.GetBytes(strData & vbCrLf)
        Try
            SyncLock s
                s.Send(byteData)
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Sub tmrKAInterface_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrKAInterface.Tick
        If blnKAInterface AndAlso (Now - datLastKA).TotalSeconds > KA_TIMEOUT_S Then blnKAInterface = False
        If listener Is Nothing Then LaunchListeningInterface()
    End Sub

End Class
