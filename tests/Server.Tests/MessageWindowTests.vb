' S8, the server's message window: the main application's events (WM_COPYDATA) reach the channels. The
' other tests send every kind; this one checks the window itself.
<Collection("Server")>
Public Class MessageWindowTests

    Public Sub New(ByVal unit As ServerUnit)
    End Sub

    <Fact>
    Public Sub RemoteAssistanceDataIsKept()
        MainAppWindow.SendEventData("REMOTE_DESKTOP_START;AUTOMATICA;PRC_BUSY;Recupero")
        Assert.True(Client.WaitFor(Function() gstrRemoteDesktopData = "REMOTE_DESKTOP_START;AUTOMATICA;PRC_BUSY;Recupero"))
        MainAppWindow.SendEventData("REMOTE_DESKTOP_START;short")
        Assert.True(Client.WaitFor(Function() gstrRemoteDesktopData = ""))
    End Sub

End Class
