''' <summary>
''' Holds one customer's company, name, contact and address details as strings; company, title,
''' names and id start empty, and the other fields start as Nothing.
''' </summary>
Public Class CoWoCustomer
    Public company As String = ""
    Public title As String = ""
    Public firstName As String = ""
    Public lastName As String = ""
    Public address As String
    Public phone As String
    Public phoneMobile As String
    Public city As String
    Public postalCode As String
    Public email As String
    Public id As String = ""

End Class 'CoWoCustomer
