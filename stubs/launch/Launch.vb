' Stand-in for the unit's \Windows\launch.exe, the Windows CE shell's launcher that the application starts
' when it ends for an update (SHUTDOWN.UPDATE): it runs the updater from the card, \SDMemory\updR1234YF.exe,
' and when the updater ends ("Press ESC to launch Application") the application, \NANDFlash\ac\R1234YFapp.exe.
' Here each program is started where it lies in the unit's folder (UNIT_ROOT), which is also its current
' directory, as unit.sh starts them.
Module Launch
    Sub Main()
        Dim root As String = Environment.GetEnvironmentVariable("UNIT_ROOT")
        For Each exe In {"SDMemory/updR1234YF.exe", "NANDFlash/ac/R1234YFapp.exe"}
            Dim path As String = IO.Path.Combine(root, exe)
            If IO.File.Exists(path) Then
                Dim p As New ProcessStartInfo(path)
                p.UseShellExecute = False
                p.WorkingDirectory = root
                Process.Start(p).WaitForExit()
            End If
        Next
    End Sub
End Module
