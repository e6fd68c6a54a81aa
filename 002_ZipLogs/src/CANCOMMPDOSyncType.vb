''' <summary>
''' Short codes for the two PDO modes: sync is 0, async is 1.
''' </summary>
Friend Enum CANCOMMPDOSyncType As Short
    R_PDO_MODE_SYNC = &H0S
    R_PDO_MODE_ASYNC = &H1S
End Enum
