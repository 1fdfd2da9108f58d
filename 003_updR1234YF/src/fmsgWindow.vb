' Wraps a Windows CE message window that keeps a reference to the main form and passes every
' message to the base handler.
Imports Microsoft.WindowsCE.Forms

Public Class fmsgWindow
    Inherits MessageWindow

    Private msgform As frmMain
    Public Sub New(ByVal f As frmMain)
        MyBase.New()
        msgform = f
    End Sub

    Protected Overrides Sub WndProc(ByRef msg As Microsoft.WindowsCE.Forms.Message)

        Dim n As Integer = msg.Msg
        MyBase.WndProc(msg)

    End Sub
End Class
