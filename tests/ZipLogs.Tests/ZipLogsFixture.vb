Imports System.Reflection
Imports ZipLogs

''' <summary>
''' Each test runs ZipLogs in its own working folder (where Mono keeps the program's C:\... names),
''' with the stand-in tools on PATH and its own simulated CAN bus, and drives MainForm as the
''' program's message loop would. Message boxes and other modal windows are closed as they open,
''' their texts kept in Messages.
''' </summary>
Public MustInherit Class ZipLogsFixture
    Implements IDisposable

    Protected Const DynaCool As String = "C:\QDDynaCool\"
    Protected Shared ReadOnly Tools As String = Path.Combine(RepoRoot(), "stubs", "tools")
    Protected ReadOnly Messages As New List(Of String)
    Private ReadOnly WorkDir As String = Path.Combine(Path.GetTempPath(), "ziplogs-tests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly StartDir As String = Directory.GetCurrentDirectory()
    Private ReadOnly Closer As New Timer With {.Interval = 100}
    Private Form As MainForm

    Shared Sub New()
        Environment.SetEnvironmentVariable("PATH", Tools & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    Protected Sub New()
        Directory.CreateDirectory(WorkDir)
        Directory.SetCurrentDirectory(WorkDir)
        Environment.SetEnvironmentVariable("CANCOMM_BUS", Nothing)
        GetType(QdCan).GetField("ThisInstance", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
        AddHandler Closer.Tick, AddressOf CloseModalWindows
        Closer.Start()
    End Sub

    Private Shared Function RepoRoot() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(dir, "All.slnx"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return dir
    End Function

    ''' <summary>Declares the simulated CAN bus, one object value a line (see stubs/cancomm/cancomm.c).</summary>
    Protected Sub DeclareBus(ParamArray lines() As String)
        File.WriteAllLines(Path.Combine(WorkDir, "bus.txt"), lines)
        Environment.SetEnvironmentVariable("CANCOMM_BUS", Path.Combine(WorkDir, "bus.txt"))
    End Sub

    Protected Shared Sub AddFile(folder As String, name As String, Optional text As String = "x")
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, name), text)
    End Sub

    ''' <summary>
    ''' Installs the stand-in Versions tool as systemPath &amp; "Tools\Versions.exe": Mono's Shell
    ''' wants that name and runs the file at the same path with slashes.
    ''' </summary>
    Protected Shared Sub AddVersionsTool(systemPath As String)
        Dim tree As String = systemPath.Replace("\", "/") & "Tools"
        Directory.CreateDirectory(tree)
        File.Copy(Path.Combine(Tools, "Versions.exe"), Path.Combine(tree, "Versions.exe"))
        File.Copy(Path.Combine(Tools, "Versions.exe"), systemPath & "Tools\Versions.exe")
    End Sub

    ''' <summary>Starts MainForm as the program does; the CAN driver opens anew at its first use in a test.</summary>
    Protected Function StartForm() As MainForm
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Form = New MainForm
        Form.Show()
        Pump(Function() Field("tempDir") IsNot Nothing)
        Return Form
    End Function

    ''' <summary>Clicks Zip Logs and runs the message loop until the run has ended.</summary>
    Protected Sub MakeZip()
        Form.btnMakeZip.PerformClick()
        Pump(Function() Form.btnMakeZip.Enabled)
    End Sub

    ''' <summary>The zip file that the last run named.</summary>
    Protected ReadOnly Property ZipName As String
        Get
            Return Field("FileName")
        End Get
    End Property

    Protected Function ZipText(entry As String) As String
        Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(ZipName), reader As New StreamReader(zip(entry).OpenReader())
            Return reader.ReadToEnd()
        End Using
    End Function

    Protected Function ZipEntries() As String()
        Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(ZipName)
            Return zip.EntryFileNames.OrderBy(Function(name) name).ToArray()
        End Using
    End Function

    ''' <summary>Runs the message loop until the condition holds (at most 60 s).</summary>
    Protected Shared Sub Pump(condition As Func(Of Boolean))
        Dim deadline As DateTime = DateTime.UtcNow.AddSeconds(60)
        Do Until condition()
            Assert.True(DateTime.UtcNow < deadline, "timed out")
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    Private Function Field(name As String) As Object
        Return GetType(MainForm).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form)
    End Function

    Private Sub CloseModalWindows(sender As Object, e As EventArgs)
        For Each open As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToList()
            Dim text As FieldInfo = open.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            Messages.Add(open.Text & If(text Is Nothing, "", ": " & text.GetValue(open)))
            open.Close()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Closer.Dispose()
        For Each open As Form In Application.OpenForms.Cast(Of Form).ToList()
            open.Dispose()
        Next
        Directory.SetCurrentDirectory(StartDir)
        Directory.Delete(WorkDir, True)
    End Sub
End Class
