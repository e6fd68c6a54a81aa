Imports ZipLogs

''' <summary>The CAN layer that the modules and alarms are read through, on the simulated bus.</summary>
Public Class CanTests
    Inherits ZipLogsFixture

    <Fact>
    Public Sub ModuleAtANodeAbove64GivesItsName()
        DeclareBus("100 1008 0 str Far Module")
        Assert.Equal("Far Module", New CanModule(100).nodeName)
    End Sub

    ''' <summary>
    ''' A FIFO record: subindex at byte 2, the arguments from byte 4, the time in tenths of a second
    ''' at bytes 8 to 11 (1000 s, the node's time now).
    ''' </summary>
    <Fact>
    Public Sub AlarmFromFifoGivesItsTextWithEachArgument()
        DeclareBus("5 2008 0 bin 00 00 03 00 2A 00 07 00 10 27 00 00", "5 2002 2 f32 1000",
                   "5 2007 3 s8 2", "5 2004 3 str {32,3000} Heater at %d mA, limit %d mA")
        Dim alarm As EmergencyReader.Emergency = EmergencyReader.ReadFirstAlarmFromFIFO(5)
        Assert.Equal("Node 5: {32, 3000} Heater at 42 mA, limit 7 mA", alarm.ToString())
        Assert.Equal({2, "F"}, {CInt(alarm.Severity), alarm.Source})
    End Sub
End Class
