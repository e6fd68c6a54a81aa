Imports ZipLogs

''' <summary>The CAN layer that the modules and alarms are read through, on the simulated bus.</summary>
Public Class CanTests
    Inherits ZipLogsFixture

    <Fact>
    Public Sub ModuleAtANodeAbove64GivesItsName()
        DeclareBus("100 1008 0 str Far Module")
        Assert.Equal("Far Module", New CanModule(100).nodeName)
    End Sub
End Class
