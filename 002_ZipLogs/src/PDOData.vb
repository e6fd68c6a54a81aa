' Holds one PDO's identity (node and PDO number) together with its last read payload, timestamp
' and fresh flag. It also converts between that identity and a CAN identifier.
' COBIDFromNodeAndPDONum adds the node to a base taken from a per-PDO table.
' NodeAndPDONumFromCOBID reverses this, using the identifier's low six bits as the node and its
' upper bits as a table index. Node 8 is encoded differently: its PDOs 5 to 8 go out under node
' 40, and its PDOs 9 to 12 reuse the bases of PDOs 5 to 8.
Option Strict On
Option Explicit On
Option Infer Off

Friend Class PDOData
    Friend nodeID As Byte
    Friend pdoNum As Byte
    Friend length As Byte
    Friend byteData() As Byte
    Friend TimeStamp As Double
    Friend fresh As Boolean
    ''' <summary>
    ''' Indexed by PDO number minus one.
    ''' </summary>
    Private Shared ReadOnly PDONumToCOBID() As Short = New Short() {384, 640, 896, 1152, 448, 704, 960, 1216, 576, 832, 1088, 1344}
    ''' <summary>
    ''' Indexed by (COBID &gt;&gt; 6) - 6. The zero entries mark identifier ranges that have no PDO.
    ''' </summary>
    Private Shared ReadOnly COBIDToPDONum() As Byte = New Byte() {1, 5, 0, 9, 2, 6, 0, 10, 3, 7, 0, 11, 4, 8, 0, 12}

    Public Sub New()
        InitializeInternals()
    End Sub

    Public Sub New(ByVal inNode As Byte, ByVal inPDONum As Byte)
        InitializeInternals()
        nodeID = inNode
        pdoNum = inPDONum
    End Sub

    ''' <summary>
    ''' Both constructors allocate an 8-byte payload buffer.
    ''' </summary>
    Private Sub InitializeInternals()
        'these are really just output variables for COM code
        ReDim byteData(7)
        fresh = False
    End Sub

    ''' <summary>
    ''' Copies only the read results and leaves nodeID and pdoNum unchanged. The payload is cloned
    ''' so the two objects do not share one buffer.
    ''' </summary>
    Friend Sub SetReadValuesFromPDO(ByRef pdoToSetValuesFrom As PDOData)
        length = pdoToSetValuesFrom.length
        TimeStamp = pdoToSetValuesFrom.TimeStamp
        byteData = CType(pdoToSetValuesFrom.byteData.Clone, Byte())
        fresh = pdoToSetValuesFrom.fresh
    End Sub

    Friend Sub SetAllValuesFromPDO(ByRef pdoToSetValuesFrom As PDOData)
        nodeID = pdoToSetValuesFrom.nodeID
        pdoNum = pdoToSetValuesFrom.pdoNum
        SetReadValuesFromPDO(pdoToSetValuesFrom)
    End Sub


    Friend ReadOnly Property description() As String
        Get
            Return DescriptionFromNodeAndPDONum(nodeID, pdoNum)
        End Get
    End Property

    Friend ReadOnly Property COBID() As Short
        Get
            COBID = COBIDFromNodeAndPDONum(nodeID, pdoNum)
        End Get
    End Property

    Friend Shared Function DescriptionFromNodeAndPDONum(ByVal inNode As Byte, ByVal inPDONum As Byte) As String
        Return inNode & "," & inPDONum
    End Function
    Friend Shared Function COBIDFromNodeAndPDONum(ByVal inNode As Byte, ByVal inPDONum As Byte) As Short
        Dim outVal As Short
        Dim outNode As Short

        outNode = inNode
        Select Case outNode
            Case 8
                ' Node 8, PDO 6: outNode becomes -24, giving 704 - 24 = 680. PDO 10 becomes PDO 6,
                ' giving 704 + 8 = 712.
                If inPDONum >= 5 And inPDONum <= 8 Then outNode -= 32S
                If inPDONum >= 9 And inPDONum <= 12 Then inPDONum -= CType(4, Byte)
        End Select
        ' A PDO number outside 1 to 12 yields 0. Example: node 3, PDO 2 gives 640 + 3 = 643.
        If inPDONum < 1 Or inPDONum > 12 Then
            outVal = 0
        Else
            outVal = PDONumToCOBID(inPDONum - 1)
            outVal += outNode
        End If

        Return outVal
    End Function
    Friend Shared Sub NodeAndPDONumFromCOBID(ByVal COBID As Short, ByRef outNode As Byte, ByRef outPDONum As Byte)
        outNode = CType(COBID And &H3F, Byte)
        Try
            ' Any identifier below 384 makes the shifted value negative. The checked Byte
            ' conversion then throws, and both outputs are returned as 0.
            outPDONum = CType((COBID >> 6) - 6, Byte)
        Catch ex As OverflowException
            outPDONum = 0
            outNode = 0
            Return
        End Try
        ' For 643: node 3, index 10 - 6 = 4, table value 2, so PDO 2.
        If outPDONum >= 0 And outPDONum <= 15 Then
            outPDONum = COBIDToPDONum(outPDONum)
        Else
            outPDONum = 0
        End If
        If outNode = 8 Then
            If outPDONum > 4 Then outPDONum += CType(4, Byte)
        End If
        ' For 680: node 40, index 4 gives PDO 2, which is remapped to node 8, PDO 6. For 712: node
        ' 8, index 5 gives PDO 6, which the step above raises to 10.
        If outNode = 40 Then
            outNode = 8
            outPDONum += CType(4, Byte)
        End If
    End Sub
End Class
