' Enumerates three secure protocol choices: none, SSL or TLS.
#Region "Enums"
''' <summary>
''' Byte backing keeps each value within one byte.
''' </summary>
Public Enum SecureProtocol As Byte
    ''' <summary>
    ''' Zero makes None the default of any unset variable of this type.
    ''' </summary>
    None = 0
    SSL = 1
    TLS = 2
End Enum
#End Region
