Imports System.Windows.Forms
Imports R1234YFapp

' Helpers for the database, operator, service history, report and printer pages on the station of the
' tests (Station.vb): a page opened as its menu entry opens it, a tap on a list row, what the message box
' says, what was printed since a point.
Friend Module Pages
    ''' <summary>Opens a page from the page given (as that page's menu entry does) and waits for it.</summary>
    Public Sub Open(ByVal from As modApp.PAG, ByVal pag As modApp.PAG)
        Station.Standby()
        modAppLayout.gblnOpenAllKeys = False ' as standby does when it hands over to a menu
        modApp.SetPag(from)
        modApp.app_StartPag(modApp.gPag, -1, pag)
        Station.WaitPage(pag)
        Station.Wait(Function() False, 0.5)
    End Sub

    ''' <summary>A tap on a row of a page's list (a list the page keeps to itself).</summary>
    Public Sub Tap(ByVal page As String, ByVal list As String, ByVal row As Integer)
        Dim f = GetType(modApp).Assembly.GetType("R1234YFapp." & page).GetField(list, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        CType(f.GetValue(Nothing), OwnerDrawnListBox).SelectedIndex = row
    End Sub

    ''' <summary>The message or input box's text, "" when none is shown.</summary>
    Public Function Message() As String
        If Not modAppLayout.gblnMsgBoxView AndAlso Not modAppLayout.gblnInputBoxView Then Return ""
        Return modMain.fMain.lblMsgBox.Text & vbLf & modMain.fMain.lblMsgBox0.Text
    End Function

    ''' <summary>What the ticket printer printed after the given length of its file.</summary>
    Public Function PrintedSince(ByVal mark As Integer) As String
        Return Station.Printed().Substring(mark)
    End Function
End Module
