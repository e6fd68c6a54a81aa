''' <summary>
''' Callback signature that receives a queue number and a CAN line, each a Byte.
''' </summary>
Friend Delegate Sub COP_t_EventCallback(ByVal QueNum As Byte, ByVal CanLine As Byte)
