' Receives the application's custom window messages, sends value and logic messages to the
' automaton and keyboard messages to the key handler, and passes every other message to the base
' window procedure. Static counters persist across calls: cnt counts handlers still running, and
' cntDev counts those with WParam 3, which drives a flag that stops all dispatch until that
' backlog clears.
Imports System.Runtime.InteropServices
Imports Microsoft.WindowsCE.Forms

Public Class fmsgWindow
    Inherits MessageWindow

    Private msgform As frmMain
    Public Sub New(ByVal f As frmMain)
        MyBase.New()
        msgform = f
    End Sub
    Protected Overrides Sub WndProc( _
    ByRef msg As Microsoft.WindowsCE.Forms.Message)
        Static blnWkCard As Boolean = False
        Static cntDev As Integer = 0
        Static cnt As Integer
        Static i As Integer
        ' Only WParam 3 messages change the flag. It is set when 20 such handlers are still
        ' running, and cleared only when one arrives with none running, so it stays set while the
        ' count falls from 20.
        If msg.WParam = 3 Then
            If cntDev = 20 Then blnWkCard = True
            If blnWkCard Then
                If cntDev = 0 Then
                    blnWkCard = False
                End If
            End If
        End If
        ' While the flag is set, every message goes straight to the base procedure without being
        ' counted.
        If blnWkCard Then
            MyBase.WndProc(msg)
            Exit Sub
        End If
        Select Case msg.Msg
            Case guiIdMsg_Ac_Eu_Value
                cnt = cnt + 1
                If msg.WParam = 3 Then cntDev = cntDev + 1
                If gblnModeLayout Then
                    msgform.lblDbg.Text = "MV=" & msg.WParam.ToString & "," & msg.LParam.ToString & ":" & cnt & ":" & i
                    i = i + 1
                End If
                ' The counters drop only after this call returns, so any message handled during it
                ' sees them raised.
                app_LanciaAutoma(AUTOMA.IOMESSAGE, msg.WParam, msg.LParam)
                cnt = cnt - 1
                If (msg.WParam = 3) Then
                    cntDev = cntDev - 1
                End If
            Case guiIdMsg_Ac_Eu_Logic
                Select Case msg.WParam
                    ' This query is answered at once and returns before any counting, tracing or
                    ' dispatch.
                    Case 91 ' 30/11/2014
                        If Not gblnAsanetProcedure Then
                            ce_SendEventData("ASANET_NOT_RUNNING")
                        Else
                            ce_SendEventData("ASANET_RUNNING")
                        End If
                        Exit Sub
                End Select
                cnt = cnt + 1
                If msg.WParam = 3 Then cntDev = cntDev + 1
                If gblnModeLayout Then
                    msgform.lblDbg.Text = "ML=" & msg.WParam.ToString & "," & msg.LParam.ToString & ":" & cnt & ":" & i
                    i = i + 1
                End If
                ' Unless the current page is standby, these codes mark the procedure busy and
                ' notify the server app before dispatch.
                If msg.WParam = 95 _
                    Or msg.WParam = 97 Or msg.WParam = 98 Or msg.WParam = 96 Or msg.WParam = 99 Then
                    If gPag <> PAG.STBY Then
                        gstrPhaseProcedure = "PRC_BUSY"
                        app_SendIXTEVIOMessageToServerApp(True)
                    End If
                End If
                app_LanciaAutoma(AUTOMA.IOMESSAGE, msg.WParam, msg.LParam)
                cnt = cnt - 1
                If (msg.WParam = 3) Then
                    cntDev = cntDev - 1
                End If
            Case guiIdMsg_Ac_Eu_Keyb
                cnt = cnt + 1
                If msg.WParam = 3 Then cntDev = cntDev + 1
                If gblnModeLayout Then
                    msgform.lblDbg.Text = "MK=" & msg.WParam.ToString & "," & msg.LParam.ToString & ":" & cnt & ":" & i
                    i = i + 1
                End If
                app_OnKey(msg.WParam)
                cnt = cnt - 1
                If (msg.WParam = 3) Then
                    cntDev = cntDev - 1
                End If
            Case Else
                MyBase.WndProc(msg)
        End Select
    End Sub

End Class
