' Data classes of the workshop (CoWo) REST answers, read with CodeBetter.Json.Converter.Deserialize.
' Field names are the JSON names; only the fields CoWoServer reads.
Namespace Global.CodeBetter.Json

    ''' <summary>
    ''' A link object whose href holds the target address, so each entry of a Links class is one of
    ''' these objects and not a bare string.
    ''' </summary>
    Public Class JsonLink
        Public href As String
    End Class

    Public Class JsonTask
        Public id As String
        Public state As String
        Public user As String
        ''' <summary>
        ''' _links and _embedded follow the HAL layout, in which links to related resources and
        ''' embedded lists sit under these underscore keys.
        ''' </summary>
        Public _links As Links

        ''' <summary>
        ''' Each nested Links class is a separate type. JsonTask.Links, JsonTaskJobcard.Links and
        ''' JsonJobcard.Links share a name but not their fields.
        ''' </summary>
        Public Class Links
            Public jobcard As JsonLink
            Public cancel As JsonLink
            Public finish As JsonLink
        End Class
    End Class

    Public Class JsonTasks
        Public _embedded As Embedded

        Public Class Embedded
            ''' <summary>
            ''' An array, so a JSON list of any length, including an empty one, maps to it.
            ''' </summary>
            Public tasks As TaskInfo()
        End Class

        Public Class TaskInfo
            Public id As String
            Public state As String
            ''' <summary>
            ''' The task type arrives as an object, and the type's name is in that object's own
            ''' taskType field, one level down.
            ''' </summary>
            Public taskType As TaskTypeInfo
        End Class

        Public Class TaskTypeInfo
            Public taskType As String
        End Class
    End Class

    Public Class JsonTaskJobcard
        Public _links As Links

        Public Class Links
            Public jobcard As JsonLink
        End Class
    End Class

    Public Class JsonJobcard
        Public id As String
        Public mileage As Integer
        Public state As String
        Public _links As Links

        Public Class Links
            Public customer As JsonLink
            Public vehicle As JsonLink
            Public finish As JsonLink
            Public close As JsonLink
        End Class
    End Class

    Public Class JsonJobcards
        Public _embedded As Embedded
        ''' <summary>
        ''' The list arrives in pages, and totalPages gives how many pages the whole result spans.
        ''' </summary>
        Public page As PageInfo

        Public Class Embedded
            Public jobcards As Jobcard()
        End Class

        Public Class Jobcard
            Public id As String
            ''' <summary>Milliseconds since 1970-01-01.</summary>
            Public created As Long
            Public mileage As Integer
            Public state As String
        End Class

        Public Class PageInfo
            Public totalPages As Integer
        End Class
    End Class

    Public Class Jsoncustomer
        Public title As String
        Public firstName As String
        Public lastName As String
        Public company As String
        Public address As String
        Public city As String
        Public postalCode As String
        Public phone As String
        Public phoneMobile As String
        Public email As String
    End Class

    Public Class JsonVehicle
        Public id As String
        ''' <summary>Milliseconds since 1970-01-01.</summary>
        Public created As Long
        Public vin As String
        Public make As String
        Public model As String
        Public modelType As String
        Public licensePlate As String
        ''' <summary>
        ''' rbKeys and tecdocKeys take JSON arrays of strings.
        ''' </summary>
        Public rbKeys As String()
        Public tecdocKeys As String()
    End Class

    Namespace CoWo
        ''' <summary>
        ''' Declared in the nested CoWo namespace, so its full name is
        ''' CodeBetter.Json.CoWo.JsonWorkshop, apart from the other classes.
        ''' </summary>
        Public Class JsonWorkshop
            Public company As String
            Public address As String
            Public addition As String
            Public city As String
            Public postalCode As String
            Public state As String
            Public phone As String
            Public phoneMobile As String
            Public fax As String
            Public email As String
            Public internetAdress As String
            Public taxNumber As String
        End Class
    End Namespace

End Namespace
