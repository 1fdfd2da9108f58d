' A fresh unit folder for a test: the unit's root (UNIT_ROOT, which the file-system stand-in follows)
' and the current directory, as unit.sh gives the programs.
Public Class Unit
    Implements IDisposable

    Public ReadOnly Root As String

    Public Sub New()
        Root = IO.Path.Combine(IO.Path.GetTempPath(), "unit-" & Guid.NewGuid().ToString("N"))
        For Each d In {"NANDFlash/ac", "SDMemory", "USBDisk", "Server", "Windows"}
            IO.Directory.CreateDirectory(IO.Path.Combine(Root, d))
        Next
        Environment.SetEnvironmentVariable("UNIT_ROOT", Root)
        Environment.CurrentDirectory = Root
    End Sub

    ''' <summary>A file of the unit by its path on this machine, relative to the root.</summary>
    Public Function Host(ByVal relative As String) As String
        Return IO.Path.Combine(Root, relative)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = IO.Path.GetTempPath()
        Try
            IO.Directory.Delete(Root, True)
        Catch
        End Try
    End Sub
End Class
