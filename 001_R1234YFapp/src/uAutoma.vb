''' <summary>
''' Modes of a page automa, as app_LanciaAutoma passes them (the AUTOMA values none, INIT,
''' GOTOSTS, KEYPC and IOMESSAGE).
''' </summary>
Module uAutoma

    Public Enum AUTOMAMODE
        iNormal = 0
        iINIT = 1
        iSETSTS = 2
        iMSGBOX = 3
        iMSGBOXOPTION = 4
    End Enum

End Module
