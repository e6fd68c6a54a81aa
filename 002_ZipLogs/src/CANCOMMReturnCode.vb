''' <summary>
''' Short-valued result codes: R_OK is zero, the other status codes run from 1 to 10, and the error
''' codes are negative, from -1 down to -41 with gaps, so the sign alone separates the two groups.
''' </summary>
Friend Enum CANCOMMReturnCode As Short

    R_SDO_TIMEOUT = 10S
    R_EMPTY = 9S
    R_NOT_READY = 8S
    R_INIT = 7S
    R_NOT_INIT = 6S
    R_NO_NODE = 5S
    R_ABORT = 4S
    R_IV = 3S
    R_CAL = 2S
    R_NO = 1S
    R_OK = 0S

    R_ERR = -1S
    R_IFERROR = -2S
    R_INVALID = -3S
    R_BUSY = -5S
    R_INVHNDL = -7S
    R_DISABLED = -8S
    R_NORESP = -27S
    R_INVPARAM = -28S
    R_COMMERR = -30S
    R_VERERR = -32S
    R_NOTFOUND = -34S
    R_INPROCESS = -35S
    R_NOREQUEST = -36S
    R_INUSE = -37S
    R_TIMEOUT = -38S
    R_NONEWDATA = -39S
    R_NOTSENT = -40S
    R_WRONGDIR = -41S

End Enum
