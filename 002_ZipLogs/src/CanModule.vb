Imports System.IO

''' <summary>
''' A module on the CAN bus at one node. nodeName is the name the module reports at object 0x1008,
''' empty when no module answers at that node.
''' </summary>
Friend Class CanModule
    Private ReadOnly node As Integer
    Public ReadOnly nodeName As String = ""

    Public Sub New(node As Integer)
        Me.node = node
        Try
            nodeName = QdCan.Instance(False).ReadSDO(node, &H1008, 0, TCanType.STR)
        Catch ex As CANException
            ' No module at this node.
        End Try
    End Sub

    ''' <summary>
    ''' Writes the module's SROM (Node&lt;n&gt;_&lt;name&gt;.srom) and its module information
    ''' (.txt: name and versions) into dir.
    ''' </summary>
    Public Sub printToDirectory(dir As String)
        Dim can As QdCan = QdCan.Instance(False)
        Dim baseName As String = Path.Combine(dir, $"Node{node}_" & String.Join("_", nodeName.Split(Path.GetInvalidFileNameChars())))

        If SROMConfig.RequestLock(5000) Then
            Try
                If SROMConfig.SetNodeId(node) AndAlso SROMConfig.ReadSROM() Then SROMConfig.WriteSROMFile(baseName & ".srom")
            Finally
                SROMConfig.ReleaseLock()
            End Try
        End If

        Using info As New StreamWriter(baseName & ".txt")
            info.WriteLine($"Node: {node}")
            info.WriteLine($"Name: {nodeName}")
            For Each item In {(name:="Hardware version", index:=&H1009), (name:="Software version", index:=&H100A)}
                Try
                    info.WriteLine($"{item.name}: {can.ReadSDO(node, item.index, 0, TCanType.STR)}")
                Catch ex As CANException
                    info.WriteLine($"{item.name}: {ex.Message}")
                End Try
            Next
        End Using
    End Sub
End Class
