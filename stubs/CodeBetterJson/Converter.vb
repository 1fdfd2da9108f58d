' Stand-in for the CodeBetter.Json library (a Compact Framework JSON library): Converter.Deserialize,
' handing on to Newtonsoft.Json. The data classes it fills are the app's own (001 CodeBetterJson.vb).
Namespace CodeBetter.Json

    Public Class Converter

        ''' <summary>
        ''' Reads the JSON text into a new T: object members into the public fields and properties
        ''' of the same name; members T does not have are skipped.
        ''' </summary>
        Public Shared Function Deserialize(Of T)(ByVal json As String) As T
            Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(json)
        End Function

    End Class

End Namespace
