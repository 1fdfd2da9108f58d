''' <summary>
''' A list of CoWoCustomer entries that also carries one href string.
''' </summary>
Public Class CoWoCustomers
    Inherits List(Of CoWoCustomer)

    Public href As String
End Class 'CoWoCustomers
