' Stand-in for Windows CE system behaviour that the three programs rely on (part of the Windows CE
' stand-in; compiled into each program, so it lies in the program's root namespace):
' - Today and TimeOfDay, when set, set the unit's clock as on CE. Here that moves the unit's clock through
'   the coredll stand-in (SetLocalTime), never this machine's clock. Read, they are VB's own.
' - ce_UnitPath turns a folder of this machine under the unit's root (UNIT_ROOT) into the unit's own form,
'   such as \NANDFlash\ac, which is what the running program's location reads on the unit.
Imports System.Runtime.InteropServices

Module CeSystem
    <StructLayout(LayoutKind.Sequential)>
    Private Structure CESYSTEMTIME
        Public wYear, wMonth, wDayOfWeek, wDay, wHour, wMinute, wSecond, wMilliseconds As UShort
    End Structure

    <DllImport("coredll")>
    Private Function SetLocalTime(ByRef t As CESYSTEMTIME) As Boolean
    End Function

    Public Property Today As Date
        Get
            Return DateAndTime.Today
        End Get
        Set(ByVal value As Date)
            SetUnitClock(value.Date + DateAndTime.TimeOfDay.TimeOfDay)
        End Set
    End Property

    Public Property TimeOfDay As Date
        Get
            Return DateAndTime.TimeOfDay
        End Get
        Set(ByVal value As Date)
            SetUnitClock(DateAndTime.Today + value.TimeOfDay)
        End Set
    End Property

    Private Sub SetUnitClock(ByVal d As Date)
        Dim t As New CESYSTEMTIME
        t.wYear = d.Year : t.wMonth = d.Month : t.wDay = d.Day
        t.wHour = d.Hour : t.wMinute = d.Minute : t.wSecond = d.Second
        If Not SetLocalTime(t) Then Throw New ArgumentOutOfRangeException("value")
    End Sub

    Public Function ce_UnitPath(ByVal folder As String) As String
        If folder.StartsWith("file:") Then folder = "/" & folder.Substring(5).TrimStart("/"c)
        Dim root As String = Environment.GetEnvironmentVariable("UNIT_ROOT")
        If String.IsNullOrEmpty(root) Then Return folder
        root = IO.Path.GetFullPath(root).TrimEnd("/"c)
        If folder = root Then Return ""
        If folder.StartsWith(root & "/") Then Return folder.Substring(root.Length).Replace("/"c, "\"c)
        Return folder
    End Function
End Module
