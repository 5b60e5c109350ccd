''' <summary>
''' Named result codes for a command: -1 timeout, 0 success, 1 to 7 specific errors.
''' </summary>
Public Enum CommCommandExceptionMeaning As Int32
    ERR_TIMEOUT = -1
    OK = 0
    ERR_WRONG = 1
    ERR_DATAWRONG = 2
    ERR_NOT_ALLOWED = 3
    ERR_UNKNOWN = 4
    ERR_SERIAL = 5
    ERR_CHECKSUM = 6
    ERR_PASSWORD = 7
End Enum
