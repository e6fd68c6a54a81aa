Option Explicit On
Option Strict Off
Option Infer Off

Imports ZipLogs.QdCan
Imports System.Text.RegularExpressions

Module EmergencyReader

    ''' <summary>
    ''' Read and del(ete) the first alarm from a NAxis controller.
    ''' </summary>
    Friend Function ReadFirstAlarmFromFIFO(ByVal node As Byte) As Emergency
        Dim can As QdCan
        Dim outVar As New Emergency
        Dim value() As Byte

        can = QdCan.Instance(False)

        value = CType(can.ReadSDO(node, &H2008, 0, TCanType.Bin, 0), Byte())
        GetEmergencyFromByteData(node, value, outVar)

        ' GetEmergencyFromByteData sets outVar to Nothing when the FIFO is empty, hence the check.
        If outVar IsNot Nothing Then outVar.Source = "F"

        Return outVar

    End Function

    ''' <summary>
    ''' Call ReadFirstAlarmFromFIFO multiple times until all alarms have been read.
    ''' </summary>
    Friend Function ReadAllAlarmsFromFIFO(ByVal node As Byte) As List(Of Emergency)
        Dim emcy As Emergency
        Dim rtnEmcy As New List(Of Emergency)

        ' There is no count limit. The only normal exit is a record whose subindex is 0.
        ' Exceptions from ReadSDO are not caught here and end the loop.
        While True
            emcy = ReadFirstAlarmFromFIFO(node)
            If emcy Is Nothing Then Return rtnEmcy
            rtnEmcy.Add(emcy)
        End While

    End Function

    '   take a normally formatted alarm byte array and get the nicely formatted structure from it
    Friend Sub GetEmergencyFromByteData(ByVal node As Byte, ByRef alarmData() As Byte, ByRef alarm As Emergency)

        Dim subIndex As Byte

        ' Subindex 0 means there is no alarm, and the caller gets Nothing. Otherwise alarm must
        ' already be an instance.
        subIndex = AlarmSubIndex(alarmData)
        If subIndex = 0 Then
            alarm = Nothing
            Return
        End If
        alarm.NodeID = node
        ParseEmergency(node, subIndex, alarmData, True, alarm)

    End Sub

    Friend Function AlarmSubIndex(ByRef data() As Byte) As Byte

        Dim can As QdCan
        Dim subIndex As Byte

        can = QdCan.Instance(False)

        Try
            ' A CANException is reported as subindex 0, so an undecodable record looks the same as
            ' an empty FIFO.
            subIndex = CType(can.GetValueFromDomain(data, 2, TCanType.U8, 0, False), Byte)
        Catch ex As CANException
            subIndex = 0
        End Try
        Return subIndex
    End Function
    ' Parse the specifically formatted string in the Emergency object.
    Friend Sub ParseEmergency(ByVal node As Byte, ByVal subIndex As Byte, ByRef data() As Byte, ByVal SourceIsFIFO As Boolean, ByRef emcy As Emergency)
        Dim can As QdCan
        Dim errString As String
        Dim words() As String
        Dim byteNum As Byte
        can = QdCan.Instance(False)

        Try
            If SourceIsFIFO Then
                With emcy
                    Dim alarmTime As Date
                    ' fifo emergency timestamp is in nodetime, so convert it to a 
                    ' normal time stamp as in the logfile.
                    alarmTime = Date.Now
                    ' Byte 8 holds the alarm time in tenths of a second, and object 0x2002
                    ' subindex 2 holds the node's current time in seconds. Their difference dates
                    ' the alarm relative to now. Example: 12000 tenths is 1200 s, the node is at
                    ' 1250 s, so the alarm was 50 s ago.
                    alarmTime = alarmTime.AddSeconds(CType(can.GetValueFromDomain(data, 8, TCanType.U32, 0, False) / 10 _
                                    - can.ReadSDO(node, &H2002S, 2, TCanType.F32, 0), Double))
                    ' Stored as seconds since QD_TIME_ORIGIN.
                    .TimeStamp = alarmTime.Subtract(can.QD_TIME_ORIGIN).TotalSeconds
                End With
            End If
            ' The subindex from the record selects this alarm's entry in both the severity table
            ' 0x2007 and the text table 0x2004.
            emcy.Severity = CType(can.ReadSDO(node, &H2007S, subIndex, TCanType.S8, 0), SByte)
            errString = CType(can.ReadSDO(node, &H2004S, subIndex, TCanType.STR, 0), String)
            '       Alarm Strings:  {subsystem,error number} error description.  The indicated number may be
            '       followed by an argument (when reading data in hex, it is formated as %x), or by a stream
            '       of data.
            words = errString.Split("}"c)
            If words.Length > 1 Then
                ' A header that is not numeric, or a subsystem above 255, throws. That falls to
                ' the general handler below and leaves the remaining fields as they were.
                emcy.Subsystem = CType(Replace(words(0).Split(","c)(0), "{", ""), Byte)
                emcy.ErrorNum = CType(words(0).Split(","c)(1), Short)
                emcy.ErrorString = words(1).Trim
            Else
                '           in case there is no subsystem and error number information
                emcy.Subsystem = 0
                emcy.ErrorNum = 0
                emcy.ErrorString = errString.Trim
            End If

            '       If this info was read out of the FIFO, there is a 2 byte direct digital value (HeatpackCurrent, FastADC),
            '       or a %g, %e, or %E with 4 bytes (ReadHighSpeedData), or a 4-byte value (HeatpackCurrent, UserADC), or 
            '       a %x 4 bytes (full precision).  If it was read as a variable, then the value is in its normal 
            '       PRECISION, which can also be 2 (Direct), 4 (Full), or 8 (Double Precision).
            If SourceIsFIFO Then
                ' Arguments start at byte 4 in a FIFO record and at byte 1 otherwise.
                byteNum = 4
            Else
                byteNum = 1
            End If
            ' Placeholders are consumed in text order, each from the next bytes: 2 for the short
            ' forms, 4 for the long and float forms, and each replaces only its own occurrence.
            ' For a FIFO text "%d then %f", %d reads bytes 4 to 5 and %f reads bytes 6 to 9.
            For Each matchStr As Match In Regex.Matches(emcy.ErrorString, "(%d|%u|%x|%ld|%lu|%lx|%f|%g|%e)")
                Select Case matchStr.Value
                    Case "%d", "%u", "%x"
                        emcy.ErrorString = New Regex(matchStr.Value).Replace(emcy.ErrorString, _
                                        Format(can.GetValueFromDomain(data, byteNum, If(matchStr.Value = "%d", TCanType.S16, TCanType.U16), 0, False), If(matchStr.Value = "%x", "x", "")), 1)
                        byteNum += 2
                    Case "%ld", "%lu", "%lx"
                        emcy.ErrorString = New Regex(matchStr.Value).Replace(emcy.ErrorString, _
                                        Format(can.GetValueFromDomain(data, byteNum, If(matchStr.Value = "%ld", TCanType.S32, TCanType.U32), 0, False), If(matchStr.Value = "%lx", "x", "")), 1)
                        byteNum += 4
                    Case "%f", "%g", "%e"
                        emcy.ErrorString = New Regex(matchStr.Value).Replace(emcy.ErrorString, _
                                        CType(can.GetValueFromDomain(data, byteNum, TCanType.F32, 0, False), String), 1)
                        byteNum += 4
                End Select
            Next
        Catch ex As CANException
            '       This handles normal conditions where we have read emergency codes on an node 
            '       which we have just found, but is not ready to talk yet.  It just creates an indication
            '       of that delay in the emergency data.
            emcy.ErrorString = "Failed to read alarm at subindex " & subIndex & ". Module may be offline."
            emcy.Subsystem = 0
            emcy.ErrorNum = 0
            emcy.Severity = 0
        Catch ex As Exception
            ' This is only logged. The caller still receives the alarm with whatever fields were
            ' filled before the failure.
            Console.WriteLine("Error reading alarm from node " & node & ".")
        End Try
    End Sub


    Friend Class Emergency

        Public NodeID As Byte
        Public Subsystem As Byte    '     i.e. with "{32,3000} this would be 32
        Public ErrorNum As Short    '     i.e. with "{32,3000} this would be 3000
        Public ErrorString As String = ""   '     The description of the alarm
        Public TimeStamp As Double
        Public Severity As SByte
        Public Source As String = ""  '    "F" when read from the alarm FIFO
        ''' <returns>a string containing node and error</returns>
        Public Overrides Function ToString() As String
            ' Example: "Node 5: {32, 3000} text".
            Return "Node " & NodeID & ": {" & Subsystem & ", " & ErrorNum & "} " & ErrorString
        End Function

    End Class

End Module
