Imports System.Reflection
Imports PelroZo.ServiceControl

''' <summary>
''' Each test gets its own folder of stand-in services and its own ServiceControl.ini beside the
''' program (Application.StartupPath), and drives Form1 as the program's message loop would.
''' </summary>
Public MustInherit Class ServiceControlFixture
  Implements IDisposable

  Protected ReadOnly ServicesDir As String = Path.Combine(Path.GetTempPath(), "sc-tests-" & Guid.NewGuid().ToString("N"))
  Protected ReadOnly IniFile As String = Path.Combine(Application.StartupPath, "ServiceControl.ini")
  Private ReadOnly Forms As New List(Of Form1)

  Protected Sub New()
    Directory.CreateDirectory(ServicesDir)
    Environment.SetEnvironmentVariable("SERVICECONTROLLER_DIR", ServicesDir)
    File.Delete(IniFile)
  End Sub

  ''' <summary>Declares a stand-in service: its status, and optionally that it denies access.</summary>
  Protected Sub DeclareService(ByVal name As String, ByVal status As String, Optional ByVal denied As Boolean = False)
    File.WriteAllText(Path.Combine(ServicesDir, name), status & If(denied, vbLf & "AccessDenied", "") & vbLf)
  End Sub

  Protected Function StatusOf(ByVal name As String) As String
    Return File.ReadAllLines(Path.Combine(ServicesDir, name))(0)
  End Function

  ''' <summary>Lets a pending Start or Stop reach its end at the next poll.</summary>
  Protected Sub FinishPending(ByVal name As String)
    File.SetLastWriteTimeUtc(Path.Combine(ServicesDir, name), DateTime.UtcNow.AddMinutes(-1))
  End Sub

  Protected Sub WriteIni(ByVal ParamArray lines() As String)
    File.WriteAllLines(IniFile, lines)
  End Sub

  ''' <summary>Starts Form1 as the program does (shown, then hidden until its first tick has run).</summary>
  Protected Function StartForm() As Form1
    Dim f As New Form1
    Forms.Add(f)
    f.Show()
    Pump(Function() Field(f, "DoneLoading"))
    Return f
  End Function

  ''' <summary>Runs the message loop until the condition holds (at most 10 s).</summary>
  Protected Shared Sub Pump(ByVal condition As Func(Of Boolean))
    Dim deadline As DateTime = DateTime.UtcNow.AddSeconds(10)
    Do Until condition()
      Assert.True(DateTime.UtcNow < deadline, "timed out")
      Application.DoEvents()
      Threading.Thread.Sleep(20)
    Loop
  End Sub

  ''' <summary>Runs the message loop for two of Timer1's 300 ms polls.</summary>
  Protected Shared Sub Poll()
    Dim until As DateTime = DateTime.UtcNow.AddMilliseconds(700)
    Pump(Function() DateTime.UtcNow >= until)
  End Sub

  Protected Shared Function Ctl(ByVal f As Form, ByVal name As String) As Control
    Return f.Controls.Find(name, True)(0)
  End Function

  ''' <summary>A private field of Form1 (WithEvents fields are stored under "_" and their name).</summary>
  Protected Shared Function Field(ByVal f As Form1, ByVal name As String) As Object
    Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
    Return If(GetType(Form1).GetField(name, flags), GetType(Form1).GetField("_" & name, flags)).GetValue(f)
  End Function

  ''' <summary>
  ''' Clicks, and closes the modal window that the click opens, returning it (Nothing if none opened).
  ''' </summary>
  Protected Shared Function ClickThroughDialog(ByVal click As Action) As Form
    Dim dialog As Form = Nothing
    Dim closer As New Timer With {.Interval = 100}
    AddHandler closer.Tick, Sub()
                              Dim open As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Modal)
                              If open IsNot Nothing Then
                                dialog = open
                                open.Close()
                              End If
                            End Sub
    closer.Start()
    click()
    closer.Dispose()
    Return dialog
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    For Each f As Form1 In Forms
      CType(Field(f, "TrayIcon"), NotifyIcon)?.Dispose()
      f.Dispose()
    Next
    File.Delete(IniFile)
    Directory.Delete(ServicesDir, True)
  End Sub
End Class
