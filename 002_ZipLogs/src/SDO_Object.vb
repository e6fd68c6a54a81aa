''' <summary>
''' Holds a node ID, an index and a subindex as Long values, plus a TCanType value type.
''' </summary>
Friend Structure SDO_Object
    Dim nodeID As Long
    Dim sdIndex As Long
    Dim sdSubIndex As Long
    Dim valType As TCanType
End Structure
