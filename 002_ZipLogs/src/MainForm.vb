' Gathers diagnostic files from whichever supported instrument installation is found on disk into
' one zip archive, from a Windows form that drives two background workers. Load finds
' installations by their fixed install directories, and SetupForSystemType fills the shared path,
' name and prefix fields that later steps read. Shown then checks the CAN bus and fixes the
' temporary directory. The zip button copies the checkbox states and starts the SROM reader and
' the zip builder at the same time. The builder collects version listings, event log errors, the
' task list and log files, waits for the SROM reader, saves the archive and removes its temporary
' files, and both workers report progress through updateStatusText.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection

Public Class MainForm
    ''' <summary>
    ''' Path for output file.
    ''' </summary>
    Const OUTPUT_PATH = "C:\QDLogs\ZipLogs\"

    ''' <summary>
    ''' Full path of the archive, set by the zip worker on each run and read later by the explore
    ''' button.
    ''' </summary>
    Dim FileName As String
    ''' <summary>
    ''' Root install directory of the selected system, ending in a backslash so that subfolder names
    ''' can be appended directly; it stays unset when no installation is found.
    ''' </summary>
    Dim SystemPath As String
    ''' <summary>
    ''' Short system tag that starts the archive name, set by SetupForSystemType.
    ''' </summary>
    Dim ZipFilePrefix As String
    ''' <summary>
    ''' Folder holding the VSM files for the selected system; one system type uses an SVSM subfolder
    ''' instead of VSM.
    ''' </summary>
    Private Property VSMDirectoryPath As String

    Private Property systemType As systemTypes

#Region "Main"
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub AboutToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        Dim about As New AboutBox
        about.AppDetailsButton = True
        about.ShowDialog(Me)
    End Sub
    Private Sub ZipLogsHelpToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles ZipLogsHelpToolStripMenuItem.Click
        ' The help form's default instance opens modeless, beside the mouse pointer.
        ShowFormAtCursor(frmHelp)
    End Sub

    ''' <summary>
    ''' If checkbox for software versions is unchecked, disable the firmware checkbox
    ''' </summary>
    Private Sub cbIncludeSW_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles cbIncludeSW.CheckedChanged
        ' Keeps the firmware option in step with the software option.
        SetFWCheckBox()
    End Sub

    ''' <summary>
    ''' Firmware versions are read by the same Versions.exe run as software versions, which only
    ''' happens when software is included. Firmware is therefore only selectable while software is
    ''' checked.
    ''' </summary>
    Private Sub SetFWCheckBox()
        If cbIncludeSW.Checked Then
            cbIncludeFW.Enabled = True
        Else
            cbIncludeFW.Enabled = False
        End If
    End Sub

    Private Sub MainForm_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ZipIcon
        updateStatusText(" ")

        ' Add all installed systems to selection box
        Dim installedSystems As New List(Of systemTypes)
        ' Each system counts as installed if its fixed install directory exists, and more than one
        ' can be found.
        If Directory.Exists("C:\QDSquidVSM\") Then installedSystems.Add(systemTypes.MPMS3)
        If Directory.Exists("C:\QDDynaCool\") Then installedSystems.Add(systemTypes.DynaCool)
        If Directory.Exists("C:\QDVersaLab\") Then installedSystems.Add(systemTypes.VersaLab)
        If Directory.Exists("C:\QDPPMS\") Then installedSystems.Add(systemTypes.PPMS)

        ' Sorting uses the enum's underlying values, so the dropdown follows the enum declaration
        ' order. For example, if two systems are found, the one declared earlier becomes index 0
        ' and is preselected.
        installedSystems.Sort()

        Dim selectedSystem As String

        ' Give user choice of system if multiple are installed
        If installedSystems.Count > 1 Then
            lblSelectSystem.Visible = True
            cbSelectSystem.Visible = True
            ' Makes room for the extra label and dropdown that are shown only in this case.
            Me.Height += 30
            For Each system As systemTypes In installedSystems
                cbSelectSystem.Items.Add(system.ToString)
            Next

            cbSelectSystem.SelectedIndex = 0
            selectedSystem = cbSelectSystem.SelectedItem

        ElseIf installedSystems.Count = 1 Then
            selectedSystem = installedSystems.Item(0).ToString
        Else
            ' With nothing found, the method returns before enabling the zip controls and before
            ' SetupForSystemType, so no paths are set.
            lblDescription.Text = "Could not find valid MultiVu installation. Cannot collect information."
            Exit Sub
        End If

        gbZip.Enabled = True
        btnMakeZip.Enabled = True

        SetupForSystemType(selectedSystem)

        ' "Loading..." stays visible until Shown replaces it after the CAN check.
        updateStatusText("Loading...")
    End Sub

    ''' <summary>
    ''' Runs after the form is first displayed, so the CAN check happens with the window already on
    ''' screen.
    ''' </summary>
    Private Sub MainForm_Shown(sender As System.Object, e As System.EventArgs) Handles MyBase.Shown
        updateStatusText("Initializing CAN...")

        ' Get CAN
        Dim can As QdCan = QdCan.Instance(False)

        ' Determine if CAN is simulating, skip CAN if it is
        If can.IsSimulating = True Then
            MsgBox("Failed to initialize CAN.", MsgBoxStyle.Information, "CAN Error")

            ' A simulating bus has no real modules to query, so firmware and SROM collection are
            ' unchecked and disabled.
            cbIncludeFW.Checked = False
            cbIncludeSROMs.Checked = False
            cbIncludeSROMs.Enabled = False
            cbIncludeFW.Enabled = False
        End If

        ' Fixed once per session at minute resolution, so every zip run in the same session reuses
        ' this directory. The click handler clears it first.
        tempDir = Path.GetTempPath() & "ZipLogs_" & Now.ToString("yyyyMMdd-HHmm")
        updateStatusText(" ")
    End Sub

    Private Sub cbSelectSystem_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbSelectSystem.SelectedIndexChanged
        Dim selectedSystem As String = cbSelectSystem.SelectedItem
        SetupForSystemType(selectedSystem)
    End Sub

    Private Sub btnExploreToFile_Click(sender As System.Object, e As System.EventArgs) Handles btnExploreToFile.Click
        ' Opens Explorer with the archive selected.
        System.Diagnostics.Process.Start("explorer.exe", String.Format("/select, {0}", FileName))
    End Sub

#End Region

#Region "Background Worker Zip"

    ''' <summary>
    ''' Holds the checkbox states so the worker threads read plain fields rather than form controls.
    ''' </summary>
    Private Structure checkBoxes
        Public includeSROM As Boolean
        Public includeSoftware As Boolean
        Public includeFirmware As Boolean
    End Structure

    Private selectedItems As checkBoxes

    Private Sub btnMakeZip_Click(sender As System.Object, e As System.EventArgs) Handles btnMakeZip.Click
        ' Start zip building process
        gbZip.Enabled = False
        btnMakeZip.Enabled = False
        btnExploreToFile.Enabled = False

        selectedItems.includeFirmware = cbIncludeFW.Checked
        selectedItems.includeSoftware = cbIncludeSW.Checked
        selectedItems.includeSROM = cbIncludeSROMs.Checked

        ' Removes files left by an earlier run, for example one that stopped after a missing
        ' Versions tool, before the subfolders are created again.
        If Directory.Exists(tempDir) Then Directory.Delete(tempDir, True)

        ' Both subfolders must exist before the workers start: the SROM worker writes into one and
        ' the zip worker writes its text files into the other.
        Directory.CreateDirectory(tmpSROMDir)
        Directory.CreateDirectory(tmpSystemDir)

        ' Start SROM background worker as its own thread.
        If selectedItems.includeSROM Then bg_SROM.RunWorkerAsync()
        ' Both workers run at the same time; the zip worker waits for the SROM worker only just
        ' before it adds the SROM files.
        bwMakeZip.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Creates zipfile of all found items by running versions.exe utility and gathering
    ''' application event logs of system type.
    ''' </summary>
    ''' <remarks>The versions.exe is used to create the needed pkglist files as well
    ''' as firmware versions of modules on the CAN bus.</remarks>
    Private Sub bwMakeZip_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bwMakeZip.DoWork
        Dim zip As New Ionic.Zip.ZipFile   ' zip file Object

        ' The output folder is created on demand. The archive name that follows combines the
        ' system prefix with a minute-resolution timestamp.
        If Not Directory.Exists(OUTPUT_PATH) Then
            ' Output path did not exist, create it
            Directory.CreateDirectory(OUTPUT_PATH)
        End If

        'Create zip file string
        FileName = OUTPUT_PATH & ZipFilePrefix & "_Logs_" & Now.ToString("yyyyMMdd-HHmm") & ".zip"

        If selectedItems.includeSoftware Then
            updateStatusText(String.Format("Getting software{0} versions...", If(selectedItems.includeFirmware, " and firmware", "")))

            bwMakeZip.ReportProgress(0)
            ' Versions.exe writes package listings, and with -CANModules also module firmware,
            ' which the code then reads back from the listings folder.
            Dim cmd As String = SystemPath & "Tools\Versions.exe -GetVersionsAndQuit -WinWrapFiles"

            If selectedItems.includeFirmware Then
                cmd &= " -CANModules"
            End If

            Try
                ' Shell with Wait set to True and a timeout of -1 blocks this worker until
                ' Versions.exe exits. If the executable is missing, Shell raises
                ' FileNotFoundException.
                Shell(cmd, AppWinStyle.Hide, True, -1)

                'add these files to the zip
                AddNewestFileInDirectoryWithExtension("C:\QDLogs\PackageListings", "*.pkglist", zip, SystemName)
            Catch ex As FileNotFoundException
                ' Setting Cancel makes RunWorkerCompleted report the missing Versions tool instead
                ' of a result, and the partial archive is never saved.
                e.Cancel = True
                zip.Dispose()
                Exit Sub
            End Try
        End If

        updateStatusText("Getting application events...")

        'Read Windows Application Event log
        Using eventLog = New EventLog("Application")
            ' Write all error events to text file
            ' can not tell shift from cool based on event log
            Using myStream As New StreamWriter(Path.Combine(tmpSystemDir, "ApplicationErrors.txt"))
                ' Only entries whose Source is "Application Error" are written, each as a 12-hour
                ' timestamp with AM/PM, the message and a blank line.
                For Each logEntry As EventLogEntry In eventLog.Entries.Cast(Of Object)().Select(Function(entry) DirectCast(entry, EventLogEntry)).Where(Function(entry) entry.Source = "Application Error")
                    myStream.WriteLine(logEntry.TimeWritten.ToString("MM/dd/yyyy hh:mm:ss tt"))
                    myStream.WriteLine(logEntry.Message)

                    myStream.WriteLine()
                Next
            End Using
        End Using

        updateStatusText("Getting task information...")

        Dim tasklist As New System.Diagnostics.Process()
        ' /V /FO LIST gives verbose output with one property per line for each process.
        Dim startInfo As ProcessStartInfo = New ProcessStartInfo("tasklist.exe", "/V /FO LIST")

        startInfo.UseShellExecute = False
        startInfo.CreateNoWindow = True
        startInfo.RedirectStandardOutput = True

        tasklist.StartInfo = startInfo
        tasklist.Start()

        Using output As New StreamWriter(Path.Combine(tmpSystemDir, "TaskList.txt"))
            ' ReadToEnd reads until tasklist closes its output, so the text file holds the
            ' complete listing.
            output.Write(tasklist.StandardOutput.ReadToEnd())
        End Using

        ' All generated text files go under a "System" folder in the archive, separate from the
        ' SystemName folder.
        AddFilesInDirectoryWithExtension(tmpSystemDir, "*.txt", zip, "System")

        updateStatusText("Creating zip file...")
        bwMakeZip.ReportProgress(0)

        'Zip log files
        AddFilesInDirectoryWithExtension(SystemPath & "MultiVu", "BRLog*.dat", zip, SystemName)
        AddFilesInDirectoryWithExtension(SystemPath & "MultiVu", "*.log", zip, SystemName)
        AddFilesInDirectoryWithExtension(SystemPath & "MultiVu", "*.ini", zip, SystemName)
        ' Dump files are the only files here flagged for deletion, and they are removed after the
        ' archive is saved.
        AddFilesInDirectoryWithExtension(SystemPath & "MultiVu", "*.dmp", zip, SystemName, True)
        AddFilesInDirectoryWithExtension(SystemPath & "System", "*.txt", zip, SystemName)
        AddFilesInDirectoryWithExtension(SystemPath & "Config", "*.ini", zip, SystemName)

        updateStatusText("Zipping option files...")
        AddFilesInDirectoryWithExtension(SystemPath & "Heat Capacity\LogFiles", "*.txt", zip, "Heat Capacity")
        AddFilesInDirectoryWithExtension(SystemPath & "TqMAG\LogFiles", "*.txt", zip, "TqMag")
        AddFilesInDirectoryWithExtension(SystemPath & "TqMAG\LogFiles", "*.dat", zip, "TqMag")

        ' Only the newest .dat file is taken from these option folders, while every .txt file is
        ' included.
        AddNewestFileInDirectoryWithExtension(SystemPath & "DROption\LogFiles", "*.dat", zip, "DROption")
        AddFilesInDirectoryWithExtension(SystemPath & "DROption\LogFiles", "*.txt", zip, "DROption")

        AddNewestFileInDirectoryWithExtension(SystemPath & "He3Option\Log", "*.dat", zip, "He3Option")
        AddFilesInDirectoryWithExtension(SystemPath & "He3Option\Log", "*.txt", zip, "He3Option")

        ' VSM files come from VSMDirectoryPath, so the folder used depends on the selected system
        ' type.
        AddFilesInDirectoryWithExtension(VSMDirectoryPath & "System", "*.ini", zip, "VSM")
        AddFilesInDirectoryWithExtension(VSMDirectoryPath & "LogFiles", "*.txt", zip, "VSM")
        AddFilesInDirectoryWithExtension(VSMDirectoryPath & "LogFiles", "*.dat", zip, "VSM")
        AddFilesInDirectoryWithExtension(VSMDirectoryPath & "Calibration", "*.cfg", zip, "VSM")

        AddFilesInDirectoryWithExtension(SystemPath & "ThermalTransport\LogFiles", "*.txt", zip, "TTO")
        AddFilesInDirectoryWithExtension(SystemPath & "Evercool", "*.ini", zip, "EverCool")
        AddFilesInDirectoryWithExtension(SystemPath & "SVsmULF", "*.log", zip, "ULF")
        AddFilesInDirectoryWithExtension(SystemPath & "RotatorMFP", "*.ini", zip, "Rotator")
        updateStatusText("Zipping QDCan files...")
        AddFilesInDirectoryWithExtension("C:\QDCan", "*.txt", zip, "QDCan")

        AddFilesInDirectoryWithExtension("C:\QDCan", "*.log", zip, "QDCan")

        If selectedItems.includeSROM Then
            updateStatusText(" ")
            ' Polls every 200 ms until the SROM worker finishes, so all SROM files exist before
            ' they are added.
            While bg_SROM.IsBusy
                Threading.Thread.Sleep(200)
            End While

            updateStatusText("Zipping SROM files...")

            AddFilesInDirectoryWithExtension(tmpSROMDir, "*.srom", zip, "SROMs")
            AddFilesInDirectoryWithExtension(tmpSROMDir, "*.txt", zip, SystemName)
        End If

        ' DotNetZip reads the listed files during Save, which is why the dump deletion and the
        ' temp directory removal come after it.
        zip.Save(FileName)
        zip.Dispose()
        filesToDelete.ForEach(AddressOf File.Delete)
        filesToDelete.Clear()

        ' Temporary directory no longer needed
        If Directory.Exists(tempDir) Then Directory.Delete(tempDir, True)

        updateStatusText("Completed zipping files.")
    End Sub

    Private Sub bwMakeZip_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwMakeZip.RunWorkerCompleted
        ' Cancelled is set only by the missing Versions tool path in the zip worker.
        If e.Cancelled Then
            bg_SROM.CancelAsync()
            'File Not Found Exception Press OK To Exit
            MsgBox(String.Format("Failed to locate Versions tool. It should be located at {0}Tools\", SystemPath), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "Error")
            'reset the status labels
            updateStatusText(" ", " ")
        ElseIf e.Error IsNot Nothing Then
            ' A failed run (e.g. the zip could not be saved) wrote no output file: it stops the
            ' SROM worker as above and shows the error in place of the output file.
            bg_SROM.CancelAsync()
            ' Passing "none" hides the SROM line, and critical shows the message in red.
            updateStatusText("Failed to create zip file: " & e.Error.Message, "none", True)
        Else
            updateStatusText("Output written to " & vbNewLine & FileName, "none")
        End If

        btnMakeZip.Enabled = True
        gbZip.Enabled = True
        ' The explore button is enabled only when the worker raised no exception.
        btnExploreToFile.Enabled = e.Error Is Nothing
    End Sub
#End Region

#Region "Zipping Methods"
    ''' <summary>
    ''' ByRef is not needed for the zip object because only its methods are called; the file keeps
    ''' its own name inside the folder given by directoryInZipFile.
    ''' </summary>
    Private Sub AddNewestFileInDirectoryWithExtension(directoryToSearch As String, extension As String, ByRef zip As Ionic.Zip.ZipFile, directoryInZipFile As String)
        Dim searchDir As New DirectoryInfo(directoryToSearch)

        If Not searchDir.Exists Then Exit Sub

        Try
            'Select the most recently written file with the extension
            Dim latestFile As FileInfo = (From f In searchDir.GetFiles(extension) Order By f.LastWriteTime).Last()

            zip.AddFile(latestFile.FullName, directoryInZipFile)
        Catch ex As InvalidOperationException
            'Exception is empty, this is because there are no matching files
        End Try
    End Sub

    ''' <summary>
    ''' Paths of added files to delete once the archive is saved, filled during a zip run and
    ''' cleared at its end.
    ''' </summary>
    Private filesToDelete As New List(Of String)

    Private Sub AddFilesInDirectoryWithExtension(directoryToSearch As String, extension As String, ByRef zip As Ionic.Zip.ZipFile, directoryInZipFile As String, Optional deleteAfterAdding As Boolean = False)
        Dim searchDir As New DirectoryInfo(directoryToSearch)
        Dim filePaths As IEnumerable(Of String)

        ' A missing folder is skipped silently, since each system has only some of the optional
        ' folders.
        If Not searchDir.Exists Then Exit Sub

        Dim files As FileInfo() = searchDir.GetFiles(extension)
        ' filePaths is a lazy query over the files array; enumerating it again for the deletion
        ' list yields the same paths.
        filePaths = From eachFile In files Select eachFile.FullName

        zip.AddFiles(filePaths, directoryInZipFile)

        ' DotNetZip reads the files at Save, so they are deleted after it.
        If deleteAfterAdding Then filesToDelete.AddRange(filePaths)
    End Sub
#End Region

#Region "UI Functions"
    Private Sub ShowFormAtCursor(ByVal TheForm As Form)
        TheForm.MaximizeBox = False               ' Keep maximize disabled.
        TheForm.ShowInTaskbar = False             ' Keep shown in Taskbar disabled.
        ' Places the form 10 pixels right of and below the mouse pointer. Manual StartPosition
        ' makes Show keep that Location.
        TheForm.Location = New Point(MousePosition.X + 10, MousePosition.Y + 10)
        TheForm.StartPosition = FormStartPosition.Manual
        TheForm.Visible = False                   ' Hide it so we can move it.
        ' Show with an owner opens the form modeless and owned by this window.
        TheForm.Show(Me)                          ' Show it so that it gets size.
    End Sub

#End Region

#Region "Background Workers"
    Private tempDir As String
    ''' <summary>
    ''' Derived from tempDir on each access, so its value depends on Shown having set tempDir.
    ''' </summary>
    Private ReadOnly Property tmpSROMDir As String
        Get
            Return Path.Combine(tempDir, "SROM")
        End Get
    End Property
    Private ReadOnly Property tmpSystemDir As String
        Get
            Return Path.Combine(tempDir, "System")
        End Get
    End Property

    ''' <summary>
    ''' The SROM worker checks node numbers 1 through 64 in turn.
    ''' </summary>
    Const numberOfCanNodes = 64

#Region "Methods"
    ''' <summary>
    ''' Matches updateStatusText's signature so the call can be passed to Invoke.
    ''' </summary>
    Public Delegate Sub updateStatusTextCallback(mainStatus As String, sromStatus As String, critical As Boolean)
    ''' <summary>
    ''' Last main status line; an empty argument to updateStatusText keeps it.
    ''' </summary>
    Dim _mainStatus As String = ""
    ''' <summary>
    ''' Last SROM status line; the value "none" hides that line.
    ''' </summary>
    Dim _sromStatus As String = ""

#End Region


    Private Sub bg_SROM_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bg_SROM.DoWork
        Dim worker As BackgroundWorker = CType(sender, BackgroundWorker)

        For node As Integer = 1 To numberOfCanNodes
            ' Cancellation is checked once per node, so a cancel request takes effect before the
            ' next node is read.
            If worker.CancellationPending Then
                e.Cancel = True
                Exit Sub
            End If

            Dim nodeModule As New CanModule(node)

            updateStatusText("", $"Checking node {node}...")
            ' A node whose nodeName is empty or Nothing is treated as having no module, so nothing
            ' is written for it.
            If Not String.IsNullOrEmpty(nodeModule.nodeName) Then
                updateStatusText("", $"Reading SROM from node {node}...")
                nodeModule.printToDirectory(tmpSROMDir)
                updateStatusText("", $"SROM read from node {node}.")
            End If
        Next
        updateStatusText("", "Finished reading SROMs.")
    End Sub

#End Region

#Region "Dropdown box of system types"
    ''' <summary>
    ''' Used as the folder name inside the archive for the main system files.
    ''' </summary>
    Private Property SystemName As String

    ''' <summary>
    ''' Declaration order sets the dropdown order through the Sort call in Load.
    ''' </summary>
    Private Enum systemTypes
        DynaCool
        MPMS3
        VersaLab
        PPMS
    End Enum


    ''' <summary>
    ''' Matches the dropdown text against each enum name. A string that matches none leaves all path
    ''' fields at their previous values.
    ''' </summary>
    Private Sub SetupForSystemType(selectedSystem As String)
        Select Case selectedSystem
            Case systemTypes.MPMS3.ToString()
                SystemPath = "C:\QDSquidVSM\"
                SystemName = "MPMS3"
                VSMDirectoryPath = SystemPath & "SVSM\"
                ZipFilePrefix = "MPMS3"
            Case systemTypes.DynaCool.ToString()
                SystemPath = "C:\QDDynaCool\"
                SystemName = "DynaCool"
                VSMDirectoryPath = SystemPath & "VSM\"
                ZipFilePrefix = "DC"
            Case systemTypes.VersaLab.ToString()
                SystemPath = "C:\QDVersaLab\"
                SystemName = "VersaLab"
                VSMDirectoryPath = SystemPath & "VSM\"
                ZipFilePrefix = "VL"
            Case systemTypes.PPMS.ToString()
                SystemPath = "C:\QDPPMS\"
                SystemName = "PPMS"
                VSMDirectoryPath = SystemPath & "VSM\"
                ZipFilePrefix = "PPMS"
        End Select

        lblDescription.Text = $"Collect {SystemName} log files, software versions, module information, and module SROMs into a zip archive to send to PelroZo service."

    End Sub
#End Region


    ''' <summary>
    ''' Empty mainStatus or sromStatus keeps the stored text, so a worker can update one line
    ''' without clearing the other. From a worker thread the call is re-run on the UI thread through
    ''' Invoke. That re-run gets the raw mainStatus and sromStatus, so an empty value still means "keep". DoEvents
    ''' lets the label repaint while the UI thread is busy.
    ''' </summary>
    Sub updateStatusText(mainStatus As String, Optional sromStatus As String = "", Optional critical As Boolean = False)
        ' Example: a call with mainStatus "" and sromStatus "Checking node 3..." replaces only the
        ' SROM line.
        If Not mainStatus = "" Then
            _mainStatus = mainStatus
        End If
        If Not sromStatus = "" Then
            _sromStatus = sromStatus
        End If

        ' On a worker thread the stored fields are set here first, then set again with the same
        ' values when Invoke runs this method on the UI thread.
        If Me.InvokeRequired Then
            Dim d As New updateStatusTextCallback(AddressOf updateStatusText)
            Me.Invoke(d, New Object() {mainStatus, sromStatus, critical})
        Else
            status_Label.Text = _mainStatus
            ' With _sromStatus "none", the label shows only the main line.
            If _sromStatus <> "none" Then status_Label.Text &= vbNewLine & _sromStatus

            ' The color applies only to the current call, so the next call that is not critical
            ' turns the text back to the normal control color.
            status_Label.ForeColor = IIf(critical, Color.Red, SystemColors.ControlText)
            Application.DoEvents()
        End If
    End Sub


End Class
