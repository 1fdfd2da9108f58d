'****************************************************************************************************
'*                                      OBJECT LISTITEM
'****************************************************************************************************
Public Enum LSTITEM
    ''' <summary>
    ''' Values 0 to 5 pair an even standard item with its odd no-active form (plain, radio,
    ''' supplementare); MAGNIFY and CHANGEDES1 come after as 6 and 7.
    ''' </summary>
    STANDARD = 0
    NOACTIVE = 1
    STANDARD_RADIO = 2
    NOACTIVE_RADIO = 3
    STANDARD_SUPPLEMENTARE = 4
    NOACTIVE_SUPPLEMENTARE = 5
    MAGNIFY = 6
    CHANGEDES1 = 7
End Enum

''' <summary>
''' The last four fields form a separate group placed after the item's texts, type and magnify
''' state.
''' </summary>
Public Structure UDT_LSTCOLITEM
    Public des As String
    Public dat As String
    Public app As String
    Public intdat As Long
    Public itemtype As LSTITEM
    Public magnify As Boolean

    Public des1 As String
    Public dat1 As String
    Public dat2 As String
    Public des2 As String

    '--------------------------------------------
    Public iitemModify As Boolean
    Public itypeModify As Boolean
    Public imagnifyModify As Boolean
    Public itagd As Integer
End Structure
