''' <summary>
''' Members count up from 0, so inserting one renumbers every later member.
''' </summary>
Public Enum TCanType
    unknown
    S8 'SByte
    U8 'Byte
    S16 'SInt16
    U16 'UInt16
    S32 'Int32
    U32 'UInt32
    S64 '64bits
    U64 '64bits
    F32
    F64
    STR
    Bin
End Enum
