Imports ZipLogs

''' <summary>
''' Tests run MainForm against folders created at its fixed paths and a bus described by DeclareBus
''' lines. The fixture's MakeZip, ZipEntries, ZipText and Messages then read back the archive and
''' the message boxes.
''' </summary>
Public Class MainFormTests
    Inherits ZipLogsFixture

    ''' <summary>
    ''' Each folder the code collects from, a file it takes there, and the zip folder it goes to.
    ''' </summary>
    Private Shared ReadOnly NamedFiles As String(,) = {
        {"C:\QDDynaCool\MultiVu", "BRLog1.dat", "DynaCool"}, {"C:\QDDynaCool\MultiVu", "mv.log", "DynaCool"},
        {"C:\QDDynaCool\MultiVu", "mv.ini", "DynaCool"}, {"C:\QDDynaCool\MultiVu", "crash.dmp", "DynaCool"},
        {"C:\QDDynaCool\System", "sys.txt", "DynaCool"}, {"C:\QDDynaCool\Config", "config.ini", "DynaCool"},
        {"C:\QDDynaCool\Heat Capacity\LogFiles", "hc.txt", "Heat Capacity"},
        {"C:\QDDynaCool\TqMAG\LogFiles", "tq.txt", "TqMag"}, {"C:\QDDynaCool\TqMAG\LogFiles", "tq.dat", "TqMag"},
        {"C:\QDDynaCool\DROption\LogFiles", "dr.dat", "DROption"}, {"C:\QDDynaCool\DROption\LogFiles", "dr.txt", "DROption"},
        {"C:\QDDynaCool\He3Option\Log", "he3.dat", "He3Option"}, {"C:\QDDynaCool\He3Option\Log", "he3.txt", "He3Option"},
        {"C:\QDDynaCool\VSM\System", "vsm.ini", "VSM"}, {"C:\QDDynaCool\VSM\LogFiles", "vsm.txt", "VSM"},
        {"C:\QDDynaCool\VSM\LogFiles", "vsm.dat", "VSM"}, {"C:\QDDynaCool\VSM\Calibration", "vsm.cfg", "VSM"},
        {"C:\QDDynaCool\ThermalTransport\LogFiles", "tto.txt", "TTO"}, {"C:\QDDynaCool\Evercool", "ec.ini", "EverCool"},
        {"C:\QDDynaCool\SVsmULF", "ulf.log", "ULF"}, {"C:\QDDynaCool\RotatorMFP", "rot.ini", "Rotator"},
        {"C:\QDCan", "can.txt", "QDCan"}, {"C:\QDCan", "can.log", "QDCan"}}

    ''' <summary>Starts the program with DynaCool installed and an empty CAN bus.</summary>
    Private Function StartDynaCool() As MainForm
        ' DeclareBus with no lines gives a bus without modules that still starts; the test without
        ' it gets the CAN error instead.
        DeclareBus()
        Directory.CreateDirectory(DynaCool)
        Return StartForm()
    End Function

    <Fact>
    Public Sub NoSystemFoundGivesItsTextAndNoZipButton()
        ' With no system folder, the description says nothing can be collected and the zip button
        ' is disabled.
        DeclareBus()
        Dim f As MainForm = StartForm()
        Assert.Equal("Could not find valid MultiVu installation. Cannot collect information.", f.lblDescription.Text)
        Assert.False(f.btnMakeZip.Enabled)
    End Sub

    <Fact>
    Public Sub OneSystemFoundGivesItsDescription()
        DeclareBus()
        ' With one system, the choice box stays hidden and the description names that system.
        Directory.CreateDirectory("C:\QDVersaLab\")
        Dim f As MainForm = StartForm()
        Assert.StartsWith("Collect VersaLab log files", f.lblDescription.Text)
        Assert.False(f.cbSelectSystem.Visible)
        Assert.True(f.btnMakeZip.Enabled)
    End Sub

    <Fact>
    Public Sub SeveralSystemsShowTheSelectBoxAndTheChoiceSwitchesPathsAndPrefix()
        ' Both systems are listed. Choosing the second switches both the folder collected and the
        ' archive's name prefix. Software versions are turned off so the Versions tool is not
        ' needed.
        DeclareBus()
        Directory.CreateDirectory(DynaCool)
        Directory.CreateDirectory("C:\QDPPMS\")
        AddFile("C:\QDDynaCool\MultiVu", "dc.log")
        AddFile("C:\QDPPMS\MultiVu", "ppms.log")
        Dim f As MainForm = StartForm()
        Assert.True(f.cbSelectSystem.Visible)
        Assert.Equal({"DynaCool", "PPMS"}, f.cbSelectSystem.Items.Cast(Of String)())

        f.cbSelectSystem.SelectedItem = "PPMS"
        f.cbIncludeSW.Checked = False
        MakeZip()
        Assert.StartsWith("C:\QDLogs\ZipLogs\PPMS_Logs_", ZipName)
        Assert.Contains("PPMS/ppms.log", ZipEntries())
        Assert.DoesNotContain("DynaCool/dc.log", ZipEntries())
    End Sub

    <Fact>
    Public Sub CanStartFailureGivesItsMessageTurnsOffModuleOptionsAndStillZips()
        ' Without DeclareBus the CAN start fails: one message appears, both module options are
        ' unchecked and disabled, and the archive holds only the two System files.
        Directory.CreateDirectory(DynaCool)
        Dim f As MainForm = StartForm()
        Assert.Equal({"CAN Error: Failed to initialize CAN."}, Messages)
        Assert.Equal({False, False, False, False}, {f.cbIncludeSROMs.Checked, f.cbIncludeSROMs.Enabled, f.cbIncludeFW.Checked, f.cbIncludeFW.Enabled})

        f.cbIncludeSW.Checked = False
        MakeZip()
        Assert.Equal({"System/ApplicationErrors.txt", "System/TaskList.txt"}, ZipEntries())
    End Sub

    <Fact>
    Public Sub ZipLogsHoldsTheNamedFilesVersionsSystemInformationAndEachModule()
        ' Each line gives node, object index, subindex, type and value, and the "srom" lines give
        ' a node's SROM contents. Node 5 has a name and a software version; node 9 has only a
        ' name.
        DeclareBus("5 1008 0 str Heater Module", "5 100A 0 str 2.4.1", "5 srom str srom of node 5",
                   "9 1008 0 str Bridge", "9 srom bin 01 02")
        Directory.CreateDirectory(DynaCool)
        AddVersionsTool(DynaCool)
        AddFile("C:\QDLogs\PackageListings", "old.pkglist")
        ' A pkglist from a day earlier must not be the one taken. The archive's single pkglist
        ' must be new, and it carries the firmware line of each module.
        File.SetLastWriteTime("C:\QDLogs\PackageListings/old.pkglist", Now.AddDays(-1))
        For row As Integer = 0 To NamedFiles.GetLength(0) - 1
            AddFile(NamedFiles(row, 0), NamedFiles(row, 1))
        Next
        Dim f As MainForm = StartForm()
        MakeZip()

        Assert.Empty(Messages)
        Assert.Equal("Output written to " & vbNewLine & ZipName, f.status_Label.Text)
        Dim entries As String() = ZipEntries()
        Dim pkglist As String = entries.Single(Function(name) name.EndsWith(".pkglist"))
        Assert.NotEqual("DynaCool/old.pkglist", pkglist)
        Assert.Contains("Node 5" & vbTab & "Heater Module" & vbTab & "firmware 2.4.1", ZipText(pkglist))
        ' Expected entries are every named file under its zip folder, plus the pkglist, both
        ' System files, both SROMs and both module text files. They are compared in sorted order.
        Dim expected = Enumerable.Range(0, NamedFiles.GetLength(0)).Select(Function(row) NamedFiles(row, 2) & "/" & NamedFiles(row, 1)).Concat(
            {pkglist, "System/ApplicationErrors.txt", "System/TaskList.txt", "SROMs/Node5_Heater Module.srom", "SROMs/Node9_Bridge.srom",
             "DynaCool/Node5_Heater Module.txt", "DynaCool/Node9_Bridge.txt"})
        Assert.Equal(expected.OrderBy(Function(name) name), entries)
        Assert.Equal("srom of node 5", ZipText("SROMs/Node5_Heater Module.srom"))
        Assert.Contains("Software version: 2.4.1", ZipText("DynaCool/Node5_Heater Module.txt"))
        Assert.Contains("Image Name:", ZipText("System/TaskList.txt"))
        ' After zipping, the crash dump no longer exists at its source path.
        Assert.False(File.Exists("C:\QDDynaCool\MultiVu/crash.dmp"))
    End Sub

    <Fact>
    Public Sub ZipThatCannotBeWrittenGivesTheErrorAndNoBrowse()
        Dim f As MainForm = StartDynaCool()
        ' A file is placed at the output folder's path so the archive cannot be written. The
        ' status line then shows the error and browsing stays disabled.
        File.WriteAllText("C:\QDLogs\ZipLogs\", "")
        f.cbIncludeSW.Checked = False
        MakeZip()
        Assert.StartsWith("Failed to create zip file: ", f.status_Label.Text)
        Assert.False(f.btnExploreToFile.Enabled)
    End Sub

    <Fact>
    Public Sub FirmwareBoxFollowsSoftwareBox()
        Dim f As MainForm = StartDynaCool()
        f.cbIncludeSW.Checked = False
        Assert.False(f.cbIncludeFW.Enabled)
        f.cbIncludeSW.Checked = True
        Assert.True(f.cbIncludeFW.Enabled)
    End Sub

    <Fact>
    Public Sub WithoutVersionsToolItsMessageAndNoZip()
        ' Software versions are on by default. Without the Versions tool, its message appears and
        ' no archive is written.
        Dim f As MainForm = StartDynaCool()
        MakeZip()
        Assert.Equal({"Error: Failed to locate Versions tool. It should be located at C:\QDDynaCool\Tools\"}, Messages)
        Assert.False(File.Exists(ZipName))
    End Sub

    <Fact>
    Public Sub BrowseShowsTheZipInItsFolder()
        Dim f As MainForm = StartDynaCool()
        f.cbIncludeSW.Checked = False
        MakeZip()
        f.btnExploreToFile.PerformClick()

        ' The stand-in explorer.exe shows the folder in a window (xmessage) that names the selected file.
        Dim window As Process = Nothing
        ' Waits for a process whose command line names the archive as selected, then ends that
        ' process.
        Pump(Function()
                 window = Process.GetProcesses().FirstOrDefault(Function(p) CommandLine(p).Contains("Selected: " & ZipName))
                 Return window IsNot Nothing
             End Function)
        window.Kill()
    End Sub

    Private Shared Function CommandLine(p As Process) As String
        ' An IOException, such as from a process that ends between the listing and this read,
        ' counts as no match.
        Try
            Return File.ReadAllText($"/proc/{p.Id}/cmdline")
        Catch ex As IOException
            Return ""
        End Try
    End Function

    <Fact>
    Public Sub HelpWindowShowsHelpAtTheCursor()
        Dim f As MainForm = StartDynaCool()
        ' The cursor position is read before the click, because the help window opens 10 pixels
        ' right of it and 10 pixels below it.
        Dim cursor As Point = Control.MousePosition
        f.ZipLogsHelpToolStripMenuItem.PerformClick()
        Dim help As frmHelp = Application.OpenForms.OfType(Of frmHelp)().Single()
        Assert.True(help.Visible)
        Assert.Equal(New Point(cursor.X + 10, cursor.Y + 10), help.Location)
        Assert.Contains("Include Firmware Versions", help.txtHelp.Text)
    End Sub

    <Fact>
    Public Sub AboutBoxShowsTheProgram()
        Dim f As MainForm = StartDynaCool()
        f.AboutToolStripMenuItem.PerformClick()
        ' The About box is seen through Messages, and its title names the program.
        Assert.Equal({"About ZipLogs"}, Messages)
    End Sub
End Class
