''' <summary>
''' These can be set alongside jobcard.customer and jobcard.vehicle; nothing here keeps the two in
''' step.
''' </summary>
Public Class CoWoTasks
    Inherits List(Of CoWoTask)
End Class

Public Class CoWoTask
    Public id As String 'GUID
    ''' <remarks>
    ''' offen, wartet, iSi = in Arbeit, iSt = in Arbeit gestoppt, fertig
    ''' </remarks>
    Public state As String
    Public user As String 'E-Mail oder Google-Conto
    Public taskInfo As String

    Public customer As CoWoCustomer
    Public vehicle As CoWoVehicle
    Public jobcard As CoWoJobcard

    'TaskLogic
    Public linkToFinish As String
    Public linkToCancel As String

End Class

Public Class CoWoJobcard
    Public id As String
    ''' <remarks>
    ''' Zurzeit Geöffnet, Offen, In Arbeit, Arbeit gestoppt, Geschlossen, Fertig
    ''' </remarks>
    Public state As String
    Public customer As CoWoCustomer
    Public vehicle As CoWoVehicle
    Public created As Date
    ''' <summary>
    ''' Unset numbers read 0 and an unset created date reads Date.MinValue, so 0 cannot be told
    ''' apart from a missing value.
    ''' </summary>
    Public orderNr As Int32
    Public mileage As Int32
    'JobLogic
    Public linkToFinish As String
    Public linkToClose As String
End Class

Public Class CoWoVehicles : Inherits List(Of CoWoVehicle) : End Class

Public Class CoWoVehicle
    Public id As String

    ''' <remarks>
    ''' 0 = Auto, 1 = LKW, 2 = Motor, 3 = Anhänger
    ''' </remarks>
    Public modeltype As String
    Public make As String
    Public model As String

    Public tecdocKeys() As String
    Public rbKeys() As String

    'ExtraInput
    Public licensePlate As String
    Public vin As String

    Public created As Date

End Class

Public Class CoWoWorkshop
    Public company As String
    Public addition As String
    Public address As String
    Public postalCode As String
    Public city As String

    Public state As String
    Public phone As String
    Public phoneMobile As String
    Public fax As String
    Public email As String
    Public internetAdress As String
    Public taxNumber As String
End Class
