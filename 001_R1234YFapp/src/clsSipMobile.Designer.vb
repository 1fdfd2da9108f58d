Partial Class clsSipMobile

    Friend WithEvents tmr As System.Windows.Forms.Timer

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "Dispose")

        Me.tmr.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
