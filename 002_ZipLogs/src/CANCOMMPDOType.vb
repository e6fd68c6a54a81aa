''' <summary>
''' Short codes for the PDO direction type: RX is 0, TX is 1.
''' </summary>
Friend Enum CANCOMMPDOType As Short
    R_PDO_TYP_RX = &H0S
    R_PDO_TYP_TX = &H1S
End Enum
