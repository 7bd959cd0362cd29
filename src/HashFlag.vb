''' <summary>
''' Byte-sized flags numbered from NO_INFO as 0 to HASH_NULL as 4.
''' </summary>
Friend Enum HashFlag As Byte
    NO_INFO
    HASH_EXACT
    HASH_LOWER
    HASH_UPPER
    HASH_NULL
End Enum
