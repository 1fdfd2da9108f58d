''' <summary>
''' Holds a single Int32 id, which is 0 until it is set.
''' </summary>
Public Class CoWoInfo
  Public id As Int32

End Class 'CoWoInfo
