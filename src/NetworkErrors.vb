''' <summary>
''' Result codes of the netapi32 calls that the library tells apart, at their Windows values.
''' </summary>
Public Enum NetworkErrors
    NERR_Success = 0
    ERROR_ACCESS_DENIED = 5
    ERROR_NOT_ENOUGH_MEMORY = 8
    ERROR_INVALID_PARAMETER = 87
    ERROR_INVALID_NAME = 123
    ERROR_INVALID_LEVEL = 124
    NERR_UnknownDevDir = 2116
    NERR_RedirectedPath = 2117
    NERR_DuplicateShare = 2118
    NERR_NetNameNotFound = 2310
End Enum
