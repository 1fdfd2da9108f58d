''' <summary>
''' Holds one set of readings as plain Single values: humidity, high and low side pressure,
''' temperature, one value per named refrigerant kind, plus other and air. Each public property
''' reads or writes its backing field directly, with no validation, conversion or range check. Any
''' Single, including a negative value or NaN, is stored as given, and a value never set reads as 0.
''' </summary>
Public Class RefrigerantData
    Private _humidity As Single

    Private _highSidePressure As Single
    Private _lowSidePressure As Single
    Private _temperature As Single


    ''' <summary>
    ''' Each named refrigerant has its own value, and the class keeps no rule linking them, so they
    ''' need not add up to any total.
    ''' </summary>
    Private _r1234yf As Single
    Private _r134a As Single
    Private _R152a_HC As Single
    Private _r22 As Single

    ''' <summary>
    ''' Other and air are stored apart from the named refrigerants and from each other, and nothing
    ''' here combines them.
    ''' </summary>
    Private _other As Single
    Private _air As Single

    ''' <summary>
    ''' Every property below follows this same direct get/set pattern, so changing one accessor
    ''' affects only that property.
    ''' </summary>
    Public Property Humidity() As Single
        Get
            Return _humidity
        End Get
        Set(ByVal value As Single)
            _humidity = value
        End Set
    End Property

    Public Property HighSidePressure() As Single
        Get
            Return _highSidePressure
        End Get
        Set(ByVal value As Single)
            _highSidePressure = value
        End Set
    End Property

    Public Property LowSidePressure() As Single
        Get
            Return _lowSidePressure
        End Get
        Set(ByVal value As Single)
            _lowSidePressure = value
        End Set
    End Property

    Public Property Temperature() As Single
        Get
            Return _temperature
        End Get
        Set(ByVal value As Single)
            _temperature = value
        End Set
    End Property


    Public Property R1234yf() As Single
        Get
            Return _r1234yf
        End Get
        Set(ByVal value As Single)
            _r1234yf = value
        End Set
    End Property

    Public Property R134a() As Single
        Get
            Return _r134a
        End Get
        Set(ByVal value As Single)
            _r134a = value
        End Set
    End Property

    Public Property R152a_HC() As Single
        Get
            Return _R152a_HC
        End Get
        Set(ByVal value As Single)
            _R152a_HC = value
        End Set
    End Property

    Public Property R22() As Single
        Get
            Return _r22
        End Get
        Set(ByVal value As Single)
            _r22 = value
        End Set
    End Property

    Public Property Other() As Single
        Get
            Return _other
        End Get
        Set(ByVal value As Single)
            _other = value
        End Set
    End Property

    Public Property Air() As Single
        Get
            Return _air
        End Get
        Set(ByVal value As Single)
            _air = value
        End Set
    End Property

End Class
