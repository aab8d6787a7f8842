''' <summary>
''' The one-byte type flag that the Serializer writes before every value and reads back to choose
''' how the payload that follows is decoded.
''' </summary>
Public Enum ObjectFlag As Byte
    Null
    bool
    uint8
    int8
    int16
    uint16
    int32
    uint32
    int64
    uint64
    [single]
    [double]
    M_String
    M_Date
    M_Char
    M_Decimal
    M_Color
    Array
    BArray
    Ilist
    IDictionary
    BObject
    DataTable
    [Object]
End Enum
