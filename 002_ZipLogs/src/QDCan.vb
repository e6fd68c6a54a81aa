''' <summary>
''' Wraps the CANCOMM board library as one shared CANopen master. Instance builds the object once,
''' opens the USB board, and falls back to a private simulating subclass when the board or its
''' library cannot be opened. ReadSDO and WriteSDO register the node once through AddNode, call the
''' board up to numAttempts times, and convert between typed values and byte arrays with
''' ByteArrayToData and DataToByteArray. ErrorString returns text and also sets the shared bRetry
''' field, so the retry loops call it on the CANCOMM error code first and read bRetry right after.
''' Other members handle NMT states, callbacks, PDOs, emergencies, domain byte arrays and board
''' timestamps.
''' </summary>
Friend Class QdCan
    ''' <summary>
    ''' Zero point for board timestamps: DateTimeFromQDTimeStamp adds seconds to it, and the
    ''' simulator's ReadTimeStamp counts seconds from it, so the two convert back and forth.
    ''' </summary>
    Public ReadOnly QD_TIME_ORIGIN As New Date(599264352000000000L)
    ''' <summary>
    ''' bRetry is written only by ErrorString and read by the retry loops in WriteSDO and ReadSDO.
    ''' numAttempts starts at 1, so each SDO call makes one bus attempt until a caller changes it.
    ''' </summary>
    Private i As Integer, bRetry As Boolean, numAttempts As Integer = 1
    ''' <summary>
    ''' Passed to QD_InitBoard and then, cast to UShort, used as the board handle in every later
    ''' CANCOMM call.
    ''' </summary>
    Public BrdHandle As Short
    ''' <summary>
    ''' SDO channel number passed to every QD_ReadSDO and QD_WriteSDO call.
    ''' </summary>
    Private Const CC_SDO_Num As Byte = 1
    ''' <summary>
    ''' The single instance handed out by Instance; it stays Nothing until the first call.
    ''' </summary>
    Private Shared ThisInstance As QdCan
    ''' <summary>
    ''' One flag per node ID; AddNode sets it after TestNode succeeds so that later SDO calls skip
    ''' the add-and-search step.
    ''' </summary>
    Private NodeAdded(127) As Boolean
    Public Delegate Sub MyDoEventsDelegate()
    ''' <summary>
    ''' When set, it is invoked before and after every board call in WriteSDO and ReadSDO and on
    ''' every poll in RebootModuleAndWaitForApplication; Nothing skips it.
    ''' </summary>
    Public MyDoEventsMethod As MyDoEventsDelegate = Nothing
    ''' <summary>
    ''' Set only in the SimulatingQDCan constructor.
    ''' </summary>
    Private iIsSimulating As Boolean = False
    ''' <summary>
    ''' Used for STR values in both directions, for decoding in ByteArrayToData and encoding in
    ''' DataToByteArray.
    ''' </summary>
    Private UTF8Enc As New System.Text.UTF8Encoding
    ''' <summary>
    ''' These fields hold the delegates last given to DefineCallbacks, keeping references to them
    ''' for as long as this instance exists.
    ''' </summary>
    Private iRxPDOCallback As COP_t_EventCallback
    Private iEmergencyCallback As COP_t_EventCallback
    Private iNetEventCallback As COP_t_EventCallback
    Private iSynchCallback As COP_t_EventCallback

    Public ReadOnly Property IsSimulating As Boolean
        Get
            Return iIsSimulating
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the same count as attempts, but stores the value exactly as given, without
    ''' the lower bound that attempts applies.
    ''' </summary>
    Public Property numberOfAttempts As Integer
        Get
            Return numAttempts
        End Get
        Set(ByVal value As Integer)
            numAttempts = value
        End Set
    End Property

    Public Shared Function Instance(Optional forceSimulationMode As Boolean = False) As QdCan
        ' forceSimulationMode only matters on the first call; later calls return the existing
        ' object whatever is passed.
        If ThisInstance Is Nothing Then
            If forceSimulationMode Then
                ThisInstance = New SimulatingQDCan
            Else
                ThisInstance = New QdCan
            End If

            ' InitializeCan runs even on a forced simulator, since SimulatingQDCan does not
            ' override it. If it fails, a fresh simulator replaces the object, so a missing board
            ' or library yields a simulating instance rather than an exception.
            If Not ThisInstance.InitializeCan() Then
                ThisInstance = New SimulatingQDCan
            End If
        End If
        Return ThisInstance

    End Function
    ''' <summary>
    ''' Returns False when QD_InitBoard reports a nonzero code or the native library cannot be
    ''' found. Instance then swaps in the simulator. The result of QD_InitInterface is not checked.
    ''' </summary>
    Protected Function InitializeCan() As Boolean
        'open CAN USB device
        Try
            If CANCOMM.QD_InitBoard(BrdHandle, Nothing, Nothing, Nothing, Nothing) <> 0 Then
                Return False
            End If

            CANCOMM.QD_InitInterface(CUShort(BrdHandle), Nothing, Nothing)
            Return True
        Catch eNDE As System.DllNotFoundException
            Return False
        End Try

    End Function
    ''' <summary>
    ''' NodeAdded has indexes 0 to 127, the CANopen node IDs. Because TestNode
    ''' throws instead of returning False, a node that fails is never marked and is tried again on
    ''' the next call.
    ''' </summary>
    Public Sub AddNode(ByVal NodeID As Integer)
        ' AndAlso stops the check here for a node already marked, so TestNode, and the bus traffic
        ' it causes, runs only for unmarked nodes.
        If Not NodeAdded(NodeID) AndAlso TestNode(NodeID) Then
            NodeAdded(NodeID) = True
        End If
    End Sub

    ''' <summary>
    ''' Adds the node to the board and then searches for it. Either failure throws a CANException
    ''' carrying the board code, so in this class the method returns True or throws. The simulator
    ''' overrides it to return True.
    ''' </summary>
    Public Overridable Function TestNode(ByVal NodeID As Integer) As Boolean
        'add and connect to sensor node
        Dim ErrCode As Long
        ErrCode = CANCOMM.QD_AddNode(CUShort(BrdHandle), CByte(NodeID), 401, 0, 500, 3)  'opens node tx and rx queues in PDOBuff, chan 0 is arbitrary, channel was in EPOS module
        If ErrCode = 0 Then
            ErrCode = CANCOMM.QD_SearchNode(CUShort(BrdHandle), CByte(NodeID))
            If ErrCode <> 0 Then
                Throw New CANException(String.Format("Failed to locate node {0}", NodeID), CInt(ErrCode))
            Else
                Return True
            End If
        Else
            Throw New CANException(String.Format("Failed to add node {0}", NodeID), CInt(ErrCode))
        End If
    End Function

    Public ReadOnly Property Version() As Long
        Get
            Return CType(Split("$Rev: 47728 $", ": ")(1), Long)
        End Get
    End Property

    ''' <summary>
    ''' Values below 1 are stored as 1, so WriteSDO and ReadSDO make at least one bus attempt;
    ''' setting 0 or -5 both give 1.
    ''' </summary>
    Public Property attempts() As Integer
        Get
            Return numAttempts
        End Get
        Set(ByVal value As Integer)
            numAttempts = value
            If numAttempts < 1 Then numAttempts = 1
        End Set
    End Property

    ''' <summary>
    ''' Maps a CANopen error code to text and, as a side effect, sets bRetry: True for transient or
    ''' unknown codes, False for access, range, type and mapping errors. bRead only changes the
    ''' wording for COP_k_LOAD_ERR.
    ''' </summary>
    Friend Function ErrorString(ByVal errNum As Long, Optional ByVal bRead As Boolean = False) As String
        Dim Result As String
        ' Cleared first so that a non-retryable code leaves bRetry False and does not keep the
        ' value from an earlier call.
        bRetry = False
        Select Case errNum
            Case CANOpenError.COP_k_WRONG_TOGGLEBIT : Result = "Toggle bit not attenuated" : bRetry = True
            Case CANOpenError.COP_k_UNKNOWN_SPECIFIER : Result = "client/server command specifier not valid or unknown" : bRetry = True
            Case CANOpenError.COP_k_OUT_OF_MEMORY : Result = "out of memory" : bRetry = True
            Case CANOpenError.COP_k_READ_WRITE_ONLY : Result = "unsupported access to an object"
            Case CANOpenError.COP_k_READ_WRITE_ONLY_READ : Result = "attempt to read a write only object"
            Case CANOpenError.COP_k_READ_WRITE_ONLY_WRITE : Result = "attempt to write a read only object"
            Case CANOpenError.COP_k_NO_SUBINDEX : Result = "subindex does not exist"
            Case CANOpenError.COP_k_RANGE_OVERFLOW : Result = "value of parameter too high"
            Case CANOpenError.COP_k_RANGE_UNDERFLOW : Result = "value of parameter too low"
            Case CANOpenError.COP_k_UNKNOWN_DATATYPE : Result = "datatype does not match, length of service parameter does not match"
            Case CANOpenError.COP_k_DATATYPE_LENGTH_TO_HIGH : Result = "datatype does not match, length of service parameter too high"
            Case CANOpenError.COP_k_DATATYPE_LENGTH_TO_LOW : Result = "datatype does not match, length of service parameter too low"
            Case CANOpenError.COP_k_NO_MAPPING : Result = "object cannot be mapped to the appeal"
            Case CANOpenError.COP_k_PDO_TOO_LONG : Result = "the number and length of the ojects to be mapped would exceed PDO length"
            Case CANOpenError.COP_k_INVALID_VALUE : Result = "general parameter incompatibility error"
            Case CANOpenError.COP_k_NO : Result = "CAN Open internal error"
            Case CANOpenError.COP_k_NO_OBJECT : Result = "object does not exist in object directory" : bRetry = True
            Case CANOpenError.COP_k_LOAD_ERR
                If bRead Then
                    Result = "load failed due to hardware error"
                Else
                    Result = "save failed due to hardware error"
                End If
                bRetry = True
            Case CANOpenError.COP_k_GEN_INT_ERR : Result = "general interrupt error" : bRetry = True
            Case CANOpenError.COP_k_RES_NOT_AVAIL : Result = "resource not available" : bRetry = True
            Case CANOpenError.COP_k_LOCAL_CONTROL
                Result = "data cannot be transferred of stored to the application because of local control" : bRetry = True
            Case CANOpenError.COP_k_PRESENT_DEVICE_STATE
                Result = "data cannot be transferred or stored to the application because of the present device state" : bRetry = True
            Case CANOpenError.COP_k_SERVICE_NOT_EXECUTED
                Result = "data cannot be transferred or stored to the application" : bRetry = True
            Case CANOpenError.COP_k_RANGE_EXCEEDED : Result = "value range of parameter exceeded" : bRetry = True
            Case CANOpenError.COP_k_INVALID_SEQ_NUM
                Result = "invalid sequence number" : bRetry = True
            Case CANOpenError.COP_k_INVALID_BLK_SIZE
                Result = "invalid block size" : bRetry = True
            Case CANOpenError.COP_k_CRC_ERR
                Result = "CRC checksum error" : bRetry = True
            Case Else
                ' Unknown codes are shown in hex and count as retryable; for example 4660 gives
                ' "error 0x1234".
                Result = String.Format("error 0x{0}", Hex(errNum))
                bRetry = True
        End Select
        ErrorString = Result
    End Function

    ''' <summary>
    ''' Plain lookup from CANCOMM return codes to text. It does not touch bRetry, so it plays no
    ''' part in retry decisions.
    ''' </summary>
    Friend Function CANCommErrorString(ByVal errNum As CANCOMMReturnCode) As String
        Dim Result As String
        Select Case errNum
            Case CANCOMMReturnCode.R_SDO_TIMEOUT : Result = "SDO timeout"
            Case CANCOMMReturnCode.R_EMPTY : Result = "The queue is empty"
            Case CANCOMMReturnCode.R_NOT_READY : Result = "The USB device is busy"
            Case CANCOMMReturnCode.R_INIT : Result = "The USB device is initialized"
            Case CANCOMMReturnCode.R_NOT_INIT : Result = "The USB device was not initialized"
            Case CANCOMMReturnCode.R_NO_NODE : Result = "Node was not found"
            Case CANCOMMReturnCode.R_ABORT : Result = "Command was aborted by module"
            Case CANCOMMReturnCode.R_IV : Result = "Invalid parameter"
            Case CANCOMMReturnCode.R_CAL : Result = "Cal error"
            Case CANCOMMReturnCode.R_NO : Result = "Unspecified error in call"
            Case CANCOMMReturnCode.R_OK : Result = "Call was successful"
            Case CANCOMMReturnCode.R_ERR : Result = "Unspecified error in call"
            Case CANCOMMReturnCode.R_IFERROR : Result = "Interface error"
            Case CANCOMMReturnCode.R_INVALID : Result = "Invalid Selection or length"
            Case CANCOMMReturnCode.R_BUSY : Result = "Another thread is using this routine"
            Case CANCOMMReturnCode.R_INVHNDL : Result = "Invalid handle passed"
            Case CANCOMMReturnCode.R_DISABLED : Result = "Device is disabled"
            Case CANCOMMReturnCode.R_NORESP : Result = "Device is not responding"
            Case CANCOMMReturnCode.R_INVPARAM : Result = "Invalid parameter value or null pointer"
            Case CANCOMMReturnCode.R_COMMERR : Result = "Communication error"
            Case CANCOMMReturnCode.R_VERERR : Result = "Unsuitable version of firmware"
            Case CANCOMMReturnCode.R_NOTFOUND : Result = "Node or device not found"
            Case CANCOMMReturnCode.R_INPROCESS : Result = "Previous resqust still processing"
            Case CANCOMMReturnCode.R_NOREQUEST : Result = "Data has not been requested"
            Case CANCOMMReturnCode.R_INUSE : Result = "Device already in use"
            Case CANCOMMReturnCode.R_TIMEOUT : Result = "Request has timed out"
            Case CANCOMMReturnCode.R_NONEWDATA : Result = "No new message"
            Case CANCOMMReturnCode.R_NOTSENT : Result = "Data or request was not sent"
            Case CANCOMMReturnCode.R_WRONGDIR : Result = "Indication has wrong transfer direction"
            Case Else : Result = "Unknown CANComm error"
        End Select
        CANCommErrorString = Result
    End Function


    Private Sub Wait(ByVal TimeSec As Double)
        ' Blocks the calling thread; for example 1 second becomes 1000 ms.
        Threading.Thread.Sleep(CInt(TimeSec * 1000))
    End Sub

    ''' <summary>
    ''' Returns the byte size of fixed-size types. It returns 0 for STR, Bin, unknown and any other
    ''' type, and callers read 0 as "variable length, do not check".
    ''' </summary>
    Private Function LengthOfCANType(ByVal type As TCanType) As Integer
        Select Case type
            Case TCanType.U32, TCanType.S32, TCanType.F32 : Return 4
            Case TCanType.U64, TCanType.S64, TCanType.F64 : Return 8
            Case TCanType.U16, TCanType.S16 : Return 2
            Case TCanType.U8, TCanType.S8 : Return 1
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>
    ''' Drops startOffset bytes, then optionally cuts the data to the type's size and reverses it.
    ''' After that, a fixed-size type must have exactly its size left, or a CANException is thrown.
    ''' Without swapByteOrder, a U16 read from a 4-byte buffer therefore fails as too long.
    ''' </summary>
    Friend Function ByteArrayToData(ByVal sdoData() As Byte, ByVal dataType As TCanType, _
                                    Optional ByVal startOffset As Integer = 0, Optional ByVal swapByteOrder As Boolean = False) As Object
        Dim Result As Object
        Dim dataLen As Integer = LengthOfCANType(dataType)

        If startOffset > 0 Then
            sdoData = sdoData.Skip(startOffset).ToArray
        End If
        If swapByteOrder Then
            'truncate sdo data to the length of type, then reverse bytes
            If dataLen > 0 And sdoData.Length > dataLen Then
                sdoData = sdoData.Take(dataLen).ToArray
            End If

            sdoData = Enumerable.Reverse(sdoData).ToArray
        End If

        ' These two length errors are thrown before the Try block, so they keep their CANopen
        ' codes instead of being rewrapped with only a message below.
        If sdoData.Length < dataLen Then
            Throw New CANException(String.Format("ByteArrayToData returned error: passed an insufficient number of bytes ({0}) for specified type ({1}, {2} bytes)", _
                                                   sdoData.Length, dataType.ToString, dataLen), 0, CANOpenError.COP_k_DATATYPE_LENGTH_TO_LOW)
        ElseIf dataLen > 0 AndAlso sdoData.Length > dataLen Then
            Throw New CANException(String.Format("ByteArrayToData returned error: passed an excessive number of bytes ({0}) for specified type ({1}, {2} bytes)", _
                                                   sdoData.Length, dataType.ToString, dataLen), 0, CANOpenError.COP_k_DATATYPE_LENGTH_TO_HIGH)
        End If
        Try
            Select Case dataType
                ' Sign-extends one byte. The byte is shifted into the upper half of a 16-bit
                ' value, and the arithmetic right shift brings it back with its sign. On a
                ' little-endian machine &HFF gives &HFF00 = -256, then -1.
                Case TCanType.S8 : Result = CShort(BitConverter.ToInt16(BitConverter.GetBytes(CInt(sdoData(0)) << 8), 0) >> 8)
                Case TCanType.U8 : Result = sdoData(0)
                Case TCanType.S16 : Result = BitConverter.ToInt16(sdoData, 0)
                Case TCanType.U16 : Result = BitConverter.ToUInt16(sdoData, 0)
                Case TCanType.S32 : Result = BitConverter.ToInt32(sdoData, 0)
                Case TCanType.U32 : Result = BitConverter.ToUInt32(sdoData, 0)
                Case TCanType.S64 : Result = BitConverter.ToInt64(sdoData, 0)
                Case TCanType.U64 : Result = BitConverter.ToUInt64(sdoData, 0)
                Case TCanType.F32 : Result = BitConverter.ToSingle(sdoData, 0)
                Case TCanType.F64 : Result = BitConverter.ToDouble(sdoData, 0)
                Case TCanType.STR
                    Dim strResult As String = UTF8Enc.GetString(sdoData)
                    ' Text ends at the first NUL character, so padding after a zero byte is
                    ' dropped.
                    If strResult.Contains(ChrW(0)) Then strResult = strResult.Substring(0, strResult.IndexOf(ChrW(0)))
                    Result = strResult

                ' Binary and unknown types return the array itself, after any offset and reversal,
                ' without copying it again.
                Case TCanType.unknown, TCanType.Bin : Result = sdoData
                Case Else : Result = Nothing
            End Select
        Catch ex As Exception
            ' Any conversion failure, such as an empty array for U8, is rethrown as a CANException
            ' with only the message kept.
            Throw New CANException(String.Format("ByteArrayToData returned error: {0}", ex.Message))
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Encodes a value using BitConverter in machine byte order. STR is UTF-8 with no terminator
    ''' added, and any other type must already be a Byte array.
    ''' </summary>
    Private Function DataToByteArray(ByVal data As Object, ByVal dataType As TCanType) As Byte()
        Dim Result() As Byte
        Select Case dataType
            ' One-byte types go through a 2-byte Short and keep element 0, which is the low byte
            ' on a little-endian machine.
            Case TCanType.U8 : Result = New Byte() {BitConverter.GetBytes(CShort(CByte(data)))(0)}
            Case TCanType.S8 : Result = New Byte() {BitConverter.GetBytes(CShort(CSByte(data)))(0)}
            Case TCanType.U16 : Result = BitConverter.GetBytes(CUShort(data))
            Case TCanType.S16 : Result = BitConverter.GetBytes(CShort(data))
            Case TCanType.U32 : Result = BitConverter.GetBytes(CUInt(data))
            Case TCanType.S32 : Result = BitConverter.GetBytes(CInt(data))
            Case TCanType.U64 : Result = BitConverter.GetBytes(CULng(data))
            Case TCanType.S64 : Result = BitConverter.GetBytes(CLng(data))
            Case TCanType.F32 : Result = BitConverter.GetBytes(CSng(data))
            Case TCanType.F64 : Result = BitConverter.GetBytes(CDbl(data))
            Case TCanType.STR : Result = UTF8Enc.GetBytes(CStr(data))
            Case Else : Result = CType(data, Byte())
        End Select
        Return Result

    End Function

    ''' <summary>
    ''' Bundles a node address, object index, subindex and value type so that ReadSDO_Obj and
    ''' WriteSDO_Obj can be called with a single argument.
    ''' </summary>
    Public Function BuildSDO(ByVal nodeID As Long, ByVal sdIndex As Long, ByVal sdSubIndex As Long, ByVal valType As TCanType) As SDO_Object
        Dim result As SDO_Object
        result.nodeID = nodeID
        result.sdIndex = sdIndex
        result.sdSubIndex = sdSubIndex
        result.valType = valType
        Return result
    End Function

    ''' <summary>
    ''' Encodes the value, adds the node if needed, and calls QD_WriteSDO up to numAttempts times.
    ''' The loop ends early on success, or on an error that ErrorString marks as not retryable. It
    ''' throws on the last attempt that fails.
    ''' </summary>
    Public Overridable Sub WriteSDO(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal value As Object, ByVal valType As TCanType)
        Dim iErrCode As Integer
        Dim sdData() As Byte = DataToByteArray(value, valType), sdReturnData(3) As Byte, sdReturnCode As UInt32 = 0
        Dim dataLen As Integer = sdData.Length
        Dim i As Integer
        ' Data longer than 240 bytes is cut to its first 240 bytes and sent without an error.
        If dataLen > 240 Then
            ReDim Preserve sdData(239)
            dataLen = 240
        End If
        ' An empty encoding, such as an empty string, sends nothing and does not add the node.
        If dataLen > 0 Then
            AddNode(nodeID)
            Dim [variant] As New Runtime.InteropServices.VariantWrapper(sdData)
            For i = 1 To numAttempts
                If MyDoEventsMethod IsNot Nothing Then MyDoEventsMethod.Invoke()
                iErrCode = CANCOMM.QD_WriteSDO(CUShort(BrdHandle), CInt(nodeID), CC_SDO_Num, CUShort(sdIndex), CUShort(sdSubIndex), CUShort(dataLen), sdData, sdReturnData)
                ' The four return bytes are decoded as a U32 abort code. It is used only for the
                ' error text and the exception, not for the retry decision.
                sdReturnCode = CUInt(ByteArrayToData(sdReturnData, TCanType.U32))
                If MyDoEventsMethod IsNot Nothing Then MyDoEventsMethod.Invoke()
                If iErrCode <> 0 Then
                    ' Called only to set bRetry from the board's error code. The second
                    ' ErrorString call below, for the message text, overwrites bRetry after it has
                    ' been read.
                    ErrorString(iErrCode)
                    Dim sTry As String
                    If bRetry Then
                        If i < numAttempts Then
                            sTry = " - retrying..."
                            ' With numAttempts = 3 and a retryable error every time, attempts 1
                            ' and 2 each wait one second, and attempt 3 throws with " - giving
                            ' up!".
                            Wait(1)
                        ElseIf numAttempts > 1 Then
                            sTry = " - giving up!"
                        Else
                            sTry = ""
                        End If
                    Else
                        sTry = ""
                        ' Setting i to the last attempt makes the check below throw right away,
                        ' and the For loop's step then ends the loop.
                        i = numAttempts
                    End If

                    Dim ErrMessage As String
                    If valType = TCanType.Bin Then
                        ErrMessage = String.Format("WriteSDO returned error ""{0}"" while writing binary data as {1} to {2}: 0x{3}, 0x{4}{5}", _
                            ErrorString(sdReturnCode), valType.ToString, nodeID, Hex(sdIndex), Hex(sdSubIndex), sTry)

                    Else
                        ErrMessage = String.Format("WriteSDO returned error ""{0}"" while writing ""{1}"" as {2} to {3}: 0x{4}, 0x{5}{6}", _
                                    ErrorString(sdReturnCode), value, valType.ToString, nodeID, Hex(sdIndex), Hex(sdSubIndex), sTry)
                    End If
                    If i = numAttempts Then
                        Throw New CANException(ErrMessage, iErrCode, sdReturnCode)
                    End If
                Else
                    ' On success, jumping i to the last attempt lets the For loop exit after this
                    ' pass.
                    i = numAttempts
                End If
            Next
        End If
    End Sub

    Public Sub WriteSDO_Obj(ByVal sdoObj As SDO_Object, ByVal value As Object)
        WriteSDO(CInt(sdoObj.nodeID), CInt(sdoObj.sdIndex), CInt(sdoObj.sdSubIndex), value, sdoObj.valType)
    End Sub

    ''' <summary>
    ''' Same retry pattern as WriteSDO. The board reports the received length in iSDOlen, the
    ''' 256-byte buffer is cut to that length, and ByteArrayToData decodes the result starting at
    ''' offset.
    ''' </summary>
    Public Overridable Function ReadSDO(ByVal nodeID As Long, ByVal sdIndex As Long, ByVal sdSubIndex As Long, _
                           ByVal valType As TCanType, Optional ByVal offset As Byte = 0) As Object
        Dim iSDOlen As Integer, sdData(255) As Byte, sdReturnData(3) As Byte, iErrCode As Integer, sdReturnCode As Integer = 0
        Dim i As Integer

        AddNode(nodeID)
        For i = 1 To numAttempts
            If MyDoEventsMethod IsNot Nothing Then MyDoEventsMethod.Invoke()
            iErrCode = CANCOMM.QD_ReadSDO(CUShort(BrdHandle), CByte(nodeID), CC_SDO_Num, CUShort(sdIndex), CUShort(sdSubIndex), iSDOlen, sdData, sdReturnData)
            ' The abort code is read into a signed Integer here and converted with CUInt when
            ' passed to the exception.
            sdReturnCode = CInt(ByteArrayToData(sdReturnData, TCanType.U32))
            If MyDoEventsMethod IsNot Nothing Then MyDoEventsMethod.Invoke()
            If iErrCode <> 0 Then
                ErrorString(iErrCode)
                Dim sTry As String
                If bRetry Then
                    If i < numAttempts Then
                        sTry = " - retrying..."
                        Wait(1)
                    ElseIf numAttempts > 1 Then
                        sTry = " - giving up!"
                    Else
                        sTry = ""
                    End If
                Else
                    sTry = ""
                    i = numAttempts
                End If
                Dim ErrMessage As String = String.Format("ReadSDO returned error ""{0}"" while reading {1}: 0x{2}, 0x{3}{4}", _
                                                         ErrorString(sdReturnCode, True), nodeID, Hex(sdIndex), Hex(sdSubIndex), sTry)
                If i = numAttempts Then
                    Throw New CANException(ErrMessage, iErrCode, CUInt(sdReturnCode))
                End If
            Else
                i = numAttempts
            End If
        Next
        ' Cuts the buffer to the length the board reported, so a fixed-size type must come back
        ' with exactly its size in bytes after the offset, or ByteArrayToData throws.
        Array.Resize(sdData, iSDOlen)
        Return ByteArrayToData(sdData, valType, offset)
    End Function

    Public Function ReadSDO_Obj(ByVal sdoObj As SDO_Object) As Object
        ' No offset is passed, so decoding starts at byte 0.
        Return ReadSDO(sdoObj.nodeID, sdoObj.sdIndex, sdoObj.sdSubIndex, sdoObj.valType)
    End Function


    '==================================== Node-related stuff =====================================

    Public Overridable Sub SetPreOperational(ByVal nodeID As Long)
        Dim ErrCode As Integer
        ' CANopen NMT command for one node; a nonzero board code becomes a CANException.
        ErrCode = CANCOMM.QD_SetPreOperational(CUShort(BrdHandle), CByte(nodeID))
        If ErrCode <> 0 Then
            Throw New CANException(String.Format("Error in SetPreOperational({0})", nodeID), ErrCode)
        End If
    End Sub

    Public Overridable Sub SetOperational(ByVal nodeID As Long)
        Dim ErrCode As Integer
        ' CANopen NMT command to start the node; a nonzero board code becomes a CANException.
        ErrCode = CANCOMM.QD_SetOperational(CUShort(BrdHandle), CByte(nodeID))
        If ErrCode <> 0 Then
            Throw New CANException(String.Format("Error in SetOperational({0})", nodeID), ErrCode)
        End If
    End Sub


    '============================= PDO-related stuff ================================
    Public Overridable Sub DefineCallbacks(ByRef RxPDOCallback As COP_t_EventCallback, ByRef EmergencyCallback As COP_t_EventCallback, _
                                ByRef NetEventCallback As COP_t_EventCallback, ByRef SynchCallback As COP_t_EventCallback)
        ' The delegates are stored before registration, so the fields are updated even if the
        ' board call then fails.
        iRxPDOCallback = RxPDOCallback
        iEmergencyCallback = EmergencyCallback
        iNetEventCallback = NetEventCallback
        iSynchCallback = SynchCallback
        Dim ErrCode As Integer
        ErrCode = CANCOMM.QD_DefineCallbacks(CUShort(BrdHandle), RxPDOCallback, EmergencyCallback, NetEventCallback, SynchCallback)
        If ErrCode <> 0 Then
            Throw New CANException("Error defining callbacks: " & CANCommErrorString(CType(ErrCode, CANCOMMReturnCode)), ErrCode)
        End If
    End Sub

    Public Overridable Sub CreatePDO(ByVal nodeID As Byte, ByVal pdoNumber As Byte, ByVal pdoType As CANCOMMPDOType, ByVal mode As CANCOMMPDOSyncType, ByVal length As UInt16, ByVal prio As UInt16, ByVal COP_ID As UInt16, ByVal inhibitTime As UInt16)
        ' The PDO type and sync mode enums are passed to the board as UShort values; a nonzero
        ' result is turned into text by CANCommErrorString.
        Dim ErrCode As Integer = CANCOMM.QD_CreatePDO(CUShort(BrdHandle), nodeID, pdoNumber, CUShort(pdoType), CUShort(mode), length, prio, COP_ID, inhibitTime)
        If ErrCode <> 0 Then
            Throw New CANException("Error creating PDO: " & CANCommErrorString(CType(ErrCode, CANCOMMReturnCode)), ErrCode)
        End If
    End Sub

    Public Overridable Function ReadPDOEx(ByRef data As PDOData) As Short
        Dim returnVal = CANCOMM.QD_ReadPDOEx(CUShort(BrdHandle), data.nodeID, data.pdoNum, data.length, data.byteData, data.TimeStamp)
        ' Only a zero result marks the data fresh. On other results fresh is left as it was, so
        ' the caller must clear it if it reuses the structure.
        If returnVal = 0 Then data.fresh = True

        Return returnVal
    End Function

    Public Overridable Function GetEmergencyObj(ByRef emcy As EmergencyReader.Emergency) As Short
        ''' <summary>
        '''    This function receives a emergency signal from Can-Bus, when a VI ends in an error and the
        '''    emergency signal is connected to the R3.
        ''' </summary>
        ''' <param name="emcy">contains the emergency</param>
        ''' <returns>Return: Error Code</returns>
        ''' <remarks></remarks>

        ' Generate local variables
        ' ---------------------
        Dim errValue As UInt16
        Dim errRegister As Byte
        Dim pEmergency(255) As Byte

        ' The timestamp is taken after the call whatever it returns, so on a nonzero code emcy
        ' keeps only its NodeID and a new TimeStamp.
        Dim iErrorCode As Short = CANCOMM.QD_GetEmergencyObj(CUShort(BrdHandle), emcy.NodeID, errValue, errRegister, pEmergency)
        emcy.TimeStamp = CANCOMM.QD_TimeStamp()

        If iErrorCode = 0 Then
            If errRegister = 0 Then
                ' A zero error register means no emergency is present; emcy is reset to its
                ' default and the success code is returned.
                emcy = Nothing
                Return iErrorCode
            Else
                EmergencyReader.ParseEmergency(emcy.NodeID, errRegister, pEmergency, False, emcy)
                ' Parsed emergencies are tagged with source "E".
                emcy.Source = "E"
            End If
        End If

        Return iErrorCode
    End Function


    Public Function GetValueFromDomain(ByVal sdoData() As Byte, ByVal startOffset As Integer, _
                                        ByVal valType As TCanType, Optional ByVal length As Integer = 0, _
                                        Optional ByVal swapBytes As Boolean = False) As Object
        ' Example: U32 at startOffset 2 in a 10-byte domain gives lenType 4; 2 + 4 = 6 is within
        ' 10, the copy is cut to 6 bytes, and ByteArrayToData skips 2 and decodes exactly 4. With
        ' startOffset 8 the sum is 12, so it throws.
        Dim lenType As Integer = LengthOfCANType(valType)

        If lenType = 0 And length > 0 Then
            'sz was unknown, set it to the default length if specified
            lenType = length
        End If
        If startOffset + lenType > sdoData.Length Then
            Throw New CANException( _
                        String.Format("GetValueFromDomain returned error: reading past end of data (offset: {0}, length: {1}, source data length: {2})", _
                                    startOffset, lenType, sdoData.Length))
        End If
        ' ReDim Preserve builds a new array, so the caller's array is unchanged. The data is cut
        ' to the value's end; a variable type with length 0 keeps all data after startOffset.
        If lenType > 0 Then
            'if type is band or unknown, copy data to new array
            'if unknown type, we want to preserve the size of the internal array data structure
            'otherwise the callor of Read_SDO might not get data total that they want
            ReDim Preserve sdoData(startOffset + lenType - 1)
        End If
        ' The swap flag is passed on, so the reversal applies only to the bytes of this one value.
        Return ByteArrayToData(sdoData, valType, startOffset, swapBytes)
    End Function

    ''' <summary>
    ''' Copies the bytes into unmanaged memory and lets the marshaller build the structure. The
    ''' domain may be longer than the structure, and only the leading bytes are read. The layout
    ''' check rejects Auto layout before any memory is allocated.
    ''' </summary>
    Public Function ConvertDomainToStructure(ByVal sdoData() As Byte, ByVal structType As Type) As Object
        ' Ensure correct declaration of structure: should use Sequential Layout

        If structType.StructLayoutAttribute.Value = Runtime.InteropServices.LayoutKind.Auto Then
            Throw New CANException( _
                    String.Format("ConvertDomainToStructure returned error: structure declaration " & _
                            "for {0} is using <StructLayout(LayoutKind.Auto)> rather than <StructLayout(LayoutKind.Sequential)> or <StructLayout(LayoutKind.Explicit)>", _
                            structType.Name))
        End If
        ' The size comes from marshalling a default instance, so structType must allow
        ' Activator.CreateInstance without arguments.
        If sdoData.Length < Runtime.InteropServices.Marshal.SizeOf(Activator.CreateInstance(structType)) Then
            Throw New CANException( _
                    String.Format("ConvertDomainToStructure returned error: domain too short ({0} bytes) for selected structure ({1}, {2} bytes)", _
                                            sdoData.Length, structType.Name, Runtime.InteropServices.Marshal.SizeOf(Activator.CreateInstance(structType))))
        End If
        Dim p As IntPtr
        Dim result As Object = Nothing
        Try
            p = Runtime.InteropServices.Marshal.AllocHGlobal(sdoData.Length)
            Runtime.InteropServices.Marshal.Copy(sdoData, 0, p, sdoData.Length)
            result = Runtime.InteropServices.Marshal.PtrToStructure(p, structType)
        Catch ex As Exception
            Throw New CANException(String.Format("ConvertDomainToStructure returned error: {0}", ex.Message))
        Finally
            ' Runs on both success and failure, so the buffer allocated for the copy is released
            ' either way.
            Runtime.InteropServices.Marshal.FreeHGlobal(p)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Splits the domain into equal elements and copies the raw bytes into a new array of
    ''' elementType. For example, 12 bytes with Int32 give 3 elements, while 10 bytes throw because
    ''' 10 Mod 4 = 2.
    ''' </summary>
    Public Function ConvertDomainToArray(ByVal sdoData() As Byte, ByVal elementType As Type) As Object
        ' Ensure that domain size is an integer multiple of the specified element size
        If sdoData.Length Mod Runtime.InteropServices.Marshal.SizeOf(Activator.CreateInstance(elementType)) > 0 Then
            Throw New CANException( _
                    String.Format("ConvertDomainToArray returned error: domain size ({0} bytes) not an integer multiple of the specified element size ({1}, {2} bytes)", _
                                    sdoData.Length, elementType.Name, Runtime.InteropServices.Marshal.SizeOf(Activator.CreateInstance(elementType))))
        End If
        Dim result As Object = Array.CreateInstance(elementType, _
                                sdoData.Length \ Runtime.InteropServices.Marshal.SizeOf(Activator.CreateInstance(elementType)))
        Try
            ' BlockCopy copies bytes in machine order. Element types it does not accept raise an
            ' exception, which is rethrown below as a CANException.
            Buffer.BlockCopy(sdoData, 0, result, 0, sdoData.Length)
        Catch ex As Exception
            Throw New CANException(String.Format("ConvertDomainToArray returned error: {0}", ex.Message))
        End Try
        Return result
    End Function

    Public Function DateTimeFromQDTimeStamp(ByVal TimeStamp As Double) As Date
        ' The timestamp counts seconds after QD_TIME_ORIGIN and may include fractions.
        Return QD_TIME_ORIGIN.AddSeconds(TimeStamp)
    End Function

    ''' <summary>
    ''' Sends a reboot write, then polls object &amp;H1008 subindex 0 (the CANopen device name)
    ''' every 100 ms. It first waits until the name reads "CanLoader", then until it reads anything
    ''' else. Both phases share one deadline measured from the reboot.
    ''' </summary>
    Public Overridable Sub RebootModuleAndWaitForApplication(ByVal nodeID As Long, Optional ByVal timeoutSec As Double = 120)

        ' send the reboot command over can bus
        Try
            WriteSDO(CInt(nodeID), &H5FFF, 1, 1234, TCanType.U32)
        Catch ex As CANException
            ' The original exception is replaced, so the board code and abort code are not passed
            ' on.
            Throw New CANException(String.Format("Failed to reboot module at node {0}.", nodeID))
        End Try

        ' start a timeout timer
        Dim reconnectTimeout As Date = Date.Now.AddSeconds(timeoutSec)

        Dim success = False

        ' wait for canloader to start
        While Not success

            ' The deadline is checked only between polls, and each ReadSDO may itself retry with
            ' one-second waits, so the method can run somewhat past timeoutSec.
            If Date.Compare(Date.Now, reconnectTimeout) > 0 Then
                Throw New CANException(String.Format("Timed out while waiting for node {0} to reboot.", nodeID))
            End If

            If MyDoEventsMethod IsNot Nothing Then MyDoEventsMethod.Invoke()

            System.Threading.Thread.Sleep(100)

            ' Read failures are expected while the node restarts and are ignored; only the
            ' deadline ends the loop.
            Try
                If ReadSDO(nodeID, &H1008, 0, TCanType.STR) = "CanLoader" Then
                    success = True
                End If
            Catch ex As CANException

            End Try
        End While

        ' wait for the application firmware to start back up
        success = False
        While Not success

            If Date.Compare(Date.Now, reconnectTimeout) > 0 Then
                Throw New CANException(String.Format("Timed out while waiting for node {0} to run application firmware.", nodeID))
            End If

            If MyDoEventsMethod IsNot Nothing Then MyDoEventsMethod.Invoke()

            System.Threading.Thread.Sleep(100)

            Try
                ' A successful read of any name other than "CanLoader" counts as the application
                ' running; failed reads keep the loop polling.
                If ReadSDO(nodeID, &H1008, 0, TCanType.STR) <> "CanLoader" Then
                    success = True
                End If
            Catch ex As CANException

            End Try

        End While
    End Sub

    Friend Overridable Function ReadTimeStamp() As Double
        Return CANCOMM.QD_TimeStamp()
    End Function

    ''' <summary>
    ''' Replaces bus calls with no-ops or fixed results so callers can run without hardware. Members
    ''' that are not overridden, such as GetEmergencyObj, still call CANCOMM directly.
    ''' </summary>
    Private Class SimulatingQDCan : Inherits QdCan

        Public Sub New()
            ' The only place the flag is set, so IsSimulating is True exactly for this subclass.
            Me.iIsSimulating = True
        End Sub

        Public Overrides Function TestNode(ByVal NodeID As Integer) As Boolean
            Return True
        End Function

        Public Overrides Function ReadSDO(ByVal nodeID As Long, ByVal sdIndex As Long, ByVal sdSubIndex As Long, _
                               ByVal valType As TCanType, Optional ByVal offset As Byte = 0) As Object
            Select Case valType
                Case TCanType.S8, TCanType.U8, TCanType.S16, TCanType.U16, TCanType.S32, TCanType.U32, TCanType.S64, TCanType.U64, TCanType.F32, TCanType.F64
                    ' Returns an Integer 0 for every numeric type, not a value of the requested
                    ' type.
                    Return 0
                Case TCanType.Bin, TCanType.unknown
                    ' A one-element zero byte array stands in for binary and unknown data.
                    Return New Byte(0) {}
                Case TCanType.STR
                    Return ""
                Case Else
                    Return "Unexpected data type for SDORead"
            End Select

        End Function

        Public Overrides Sub WriteSDO(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal value As Object, ByVal valType As TCanType)

        End Sub

        Public Overrides Sub SetPreOperational(ByVal nodeID As Long)

        End Sub

        Public Overrides Sub SetOperational(ByVal nodeID As Long)

        End Sub

        Public Overrides Sub DefineCallbacks(ByRef RxPDOCallback As COP_t_EventCallback, ByRef EmergencyCallback As COP_t_EventCallback, ByRef NetEventCallback As COP_t_EventCallback, ByRef SynchCallback As COP_t_EventCallback)

        End Sub

        Public Overrides Sub CreatePDO(ByVal nodeID As Byte, ByVal pdoNumber As Byte, ByVal pdoType As CANCOMMPDOType, ByVal mode As CANCOMMPDOSyncType, ByVal length As UShort, ByVal prio As UShort, ByVal COP_ID As UShort, ByVal inhibitTime As UShort)

        End Sub

        Public Overrides Function ReadPDOEx(ByRef data As PDOData) As Short
            ' Reports success without changing data, so its fresh flag is not set.
            Return 0
        End Function

        Public Overrides Sub RebootModuleAndWaitForApplication(ByVal nodeID As Long, Optional ByVal timeoutSec As Double = 120)

        End Sub

        Friend Overrides Function ReadTimeStamp() As Double
            ' Seconds from QD_TIME_ORIGIN to the current local time, so DateTimeFromQDTimeStamp
            ' turns it back into roughly the present moment.
            Return Now.Subtract(QD_TIME_ORIGIN).TotalSeconds
        End Function

    End Class
End Class
