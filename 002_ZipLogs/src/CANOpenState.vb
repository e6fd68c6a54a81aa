''' <summary>
''' Long-valued states: 0 to 5 in sequence, then COP_k_PREOPERATIONAL set apart at &amp;H7F.
''' </summary>
Friend Enum CANOpenState As Long
    COP_k_INITIALIZING = &H0&
    COP_k_DISCONNECTED = &H1&
    COP_k_CONNECTING = &H2&
    COP_k_PREPARING = &H3&
    COP_k_PREPARED = &H4&
    COP_k_OPERATIONAL = &H5&
    COP_k_PREOPERATIONAL = &H7F&
End Enum
