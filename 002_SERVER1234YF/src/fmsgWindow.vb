' Receives WM_COPYDATA messages on a message window and turns each Unicode command string into a
' socket listener call or a stored global value. Exact command names are checked first, then
' prefixes, and any other text is read as a semicolon-separated order name and state. The frmTcpCE
' passed in is stored but not used here.
Imports System.Runtime.InteropServices

Public Class fmsgWindow
    Inherits Microsoft.WindowsCE.Forms.MessageWindow

    Dim msgform As frmTcpCE
    Public Sub New(ByVal f As frmTcpCE)
        msgform = f
        Me.Text = "SubClass Server 1234YF"
    End Sub


    'WM_COPYDATA
    Protected Overrides Sub WndProc(ByRef msg As Microsoft.WindowsCE.Forms.Message)
        Dim cdata As COPYDATASTRUCT
        Dim cmd As String
        Dim tabstr1() As String, tabstr2() As String, tabstr3() As String, tabstr4() As String

        Select Case msg.Msg
            'WM_COPYDATA
            Case 74
                ' LParam points to the sender's COPYDATASTRUCT, and lpData is read as a
                ' null-terminated UTF-16 string.
                cdata = Marshal.PtrToStructure(msg.LParam, GetType(COPYDATASTRUCT))
                cmd = Marshal.PtrToStringUni(cdata.lpData)
                If cmd = "ASANETLIST_REQUEST" Then
                    AsynchronousSocketListenerAsanet.SendRequestAsaList()
                ElseIf cmd = "ASANET_NOT_RUNNING" Then
                    AsynchronousSocketListenerAsanet.ManageSTOPEvent()
                ElseIf cmd = "ASANET_RUNNING" Then
                    AsynchronousSocketListenerAsanet.SendOrderACUnitState(gstrOrderTest, "START")
                ElseIf cmd.StartsWith("REMOTE_ASSISTANCE_START") Then
                    tabstr1 = cmd.Split(";"c)
                    ' The whole command is kept only when it has at least 15 fields, so
                    ' "REMOTE_ASSISTANCE_START;a;b" (3 fields) clears the stored data.
                    If tabstr1.Length >= 15 Then
                        gstrRemoteAssistanceData = cmd
                    Else
                        gstrRemoteAssistanceData = ""
                    End If
                ElseIf cmd.StartsWith("REMOTE_DESKTOP_START") Then
                    tabstr4 = cmd.Split(";"c)
                    If tabstr4.Length >= 4 Then
                        gstrRemoteDesktopData = cmd
                    Else
                        gstrRemoteDesktopData = ""
                    End If
                ElseIf cmd.StartsWith("TODXP_MESSAGE") Then
                    tabstr2 = cmd.Split(";"c)
                    If tabstr2.Length >= 3 Then
                        AsynchronousSocketListener.SendJobStatusToIXTEVIO(tabstr2(1), tabstr2(2))
                    End If
                Else
                    ' "ORDER1;START" records ORDER1 as the current test order and then reports its
                    ' state, while a command with one field is ignored.
                    tabstr3 = cmd.Split(";"c)
                    If tabstr3.Length >= 2 Then
                        If tabstr3(1) = "START" Then
                            gstrOrderTest = tabstr3(0)
                        End If
                        AsynchronousSocketListenerAsanet.SendOrderState(tabstr3(0), tabstr3(1))
                    End If
                End If
        End Select
        ' The base handler runs for every message, including handled WM_COPYDATA.
        MyBase.WndProc(msg)
    End Sub
End Class
