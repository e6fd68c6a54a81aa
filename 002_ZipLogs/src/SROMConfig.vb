''' <summary>
''' Shared wrappers that pass each call straight to a native function in SROMConfig.dll and return
''' its Boolean result unchanged, keeping no state of their own. RequestLock's timeout and
''' SetNodeId's node ID cross to the DLL as UShort, so only 0 to 65535 fits. SetNodeId narrows its
''' Integer with CUShort, which under default overflow checking throws OverflowException for input
''' such as -1 or 70000 before the DLL is reached. WriteSROMFile passes its file name as an ANSI
''' string, the Declare default.
''' </summary>
Class SROMConfig

    Private Declare Function fnSromCfg_RequestLock Lib "SROMConfig.dll" _
            (ByVal timeout As UShort) As Boolean

    Private Declare Function fnSromCfg_ReleaseLock Lib "SROMConfig.dll" _
            () As Boolean

    Private Declare Function fnSromCfg_IHaveLock Lib "SROMConfig.dll" _
            () As Boolean

    Private Declare Function fnSromCfg_SetNodeId Lib "SROMConfig.dll" _
            (ByVal nodeId As UShort) As Boolean

    Private Declare Function fnSromCfg_WriteSROMFile Lib "SROMConfig.dll" _
            (ByVal fileName As String) As Boolean

    Private Declare Function fnSromCfg_ReadSROM Lib "SROMConfig.dll" _
            () As Boolean

    Private Declare Function fnSromCfg_Release Lib "SROMConfig.dll" _
            () As Boolean

    Public Shared Function RequestLock(ByVal timeout As UShort) As Boolean
        RequestLock = fnSromCfg_RequestLock(timeout)
    End Function

    Public Shared Function ReleaseLock() As Boolean
        ReleaseLock = fnSromCfg_ReleaseLock()
    End Function

    Public Shared Function HaveLock() As Boolean
        HaveLock = fnSromCfg_IHaveLock()
    End Function

    Public Shared Function SetNodeId(ByVal nodeId As Integer) As Boolean
        SetNodeId = fnSromCfg_SetNodeId(CUShort(nodeId))
    End Function

    Public Shared Function WriteSROMFile(ByVal fileName As String) As Boolean
        WriteSROMFile = fnSromCfg_WriteSROMFile(fileName)
    End Function

    Public Shared Function ReadSROM() As Boolean
        ReadSROM = fnSromCfg_ReadSROM()
    End Function

    Public Shared Function Release() As Boolean
        Release = fnSromCfg_Release()
    End Function

End Class
