''' <summary>
''' Short error labels numbered -1 to 7, with the same values as CommCommandExceptionMeaning.
''' </summary>
Public Enum CommCommandExceptionType As Int32
    ERRM1 = -1
    ERR00 = 0
    ERR01 = 1
    ERR02 = 2
    ERR03 = 3
    ERR04 = 4
    ERR05 = 5
    ERR06 = 6
    ERR07 = 7
End Enum
