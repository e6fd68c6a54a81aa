Imports System.Reflection
Imports PelroZo.ServiceControl

''' <summary>
''' Each service is a file whose first line is its status. A test writes that status, pumps the
''' message loop past the form's polls, and then reads back the labels, the buttons and the tray
''' icon.
''' </summary>
Public Class Form1Tests
  Inherits ServiceControlFixture

  Private Sub ThreeServices(ByVal ParamArray extraLines() As String)
    ' The three services are named TempSvc, MagSvc and CryoSvc in that order, and any extra ini
    ' lines are appended after them.
    WriteIni(New String() {"TemperatureService=TempSvc", "MagnetService=MagSvc", "CryostatService=CryoSvc"}.Concat(extraLines).ToArray())
  End Sub

  ''' <summary>
  ''' Reads one pixel on the diagonal of the tray icon. The tests use 2, 7 and 12 for the
  ''' temperature, magnet and cryostat squares.
  ''' </summary>
  Private Shared Function TraySquare(ByVal f As Form1, ByVal xy As Integer) As Color
    Return CType(Field(f, "TrayIcon"), NotifyIcon).Icon.ToBitmap().GetPixel(xy, xy)
  End Function

  <Fact>
  Public Sub EachServiceShowsItsStatusButtonsAndTraySquareAndFollowsChanges()
    ThreeServices()
    DeclareService("TempSvc", "Running")
    DeclareService("MagSvc", "Stopped")
    DeclareService("CryoSvc", "StopPending")
    Dim f As Form1 = StartForm()
    Poll()

    ' A StopPending file shows as "Stop Pending" on the label.
    Assert.Equal({"Running", "Stopped", "Stop Pending"}, {Ctl(f, "TemperatureLabel").Text, Ctl(f, "MagnetLabel").Text, Ctl(f, "CryostatLabel").Text})
    ' Only a Running service can be stopped and only a Stopped one can be started, so a pending
    ' service has both buttons off.
    Assert.Equal({False, True, True, False, False, False},
                 {Ctl(f, "TemperatureStartButton").Enabled, Ctl(f, "TemperatureStopButton").Enabled,
                  Ctl(f, "MagnetStartButton").Enabled, Ctl(f, "MagnetStopButton").Enabled,
                  Ctl(f, "CryostatStartButton").Enabled, Ctl(f, "CryostatStopButton").Enabled})
    Assert.Equal({Color.LimeGreen.ToArgb(), Color.Red.ToArgb(), Color.Yellow.ToArgb()},
                 {TraySquare(f, 2).ToArgb(), TraySquare(f, 7).ToArgb(), TraySquare(f, 12).ToArgb()})

    ' Changing the file alone is enough, because the next poll reads each status again.
    DeclareService("MagSvc", "Running")
    Poll()
    Assert.Equal("Running", Ctl(f, "MagnetLabel").Text)
    Assert.Equal(Color.LimeGreen.ToArgb(), TraySquare(f, 7).ToArgb())
  End Sub

  <Fact>
  Public Sub StartAndStopOneServicePassThroughPending()
    ThreeServices()
    DeclareService("TempSvc", "Stopped")
    DeclareService("MagSvc", "Stopped")
    DeclareService("CryoSvc", "Stopped")
    Dim f As Form1 = StartForm()
    f.Show()
    Poll()

    ' The click writes StartPending. FinishPending then backdates the file, so the next read
    ' completes the start and the label shows Running.
    CType(Ctl(f, "TemperatureStartButton"), Button).PerformClick()
    Poll()
    Assert.Equal("Start Pending", Ctl(f, "TemperatureLabel").Text)
    FinishPending("TempSvc")
    Poll()
    Assert.Equal("Running", Ctl(f, "TemperatureLabel").Text)

    ' The stop is finished without a poll in between, which shows that StopPending also completes
    ' when the file is read late.
    CType(Ctl(f, "TemperatureStopButton"), Button).PerformClick()
    FinishPending("TempSvc")
    Poll()
    Assert.Equal("Stopped", Ctl(f, "TemperatureLabel").Text)
    ' One service's buttons leave the other services' files untouched.
    Assert.Equal({"Stopped", "Stopped"}, {StatusOf("MagSvc"), StatusOf("CryoSvc")})
  End Sub

  <Fact>
  Public Sub StartAllAndStopAllGoInOrderAndHaltAtAccessDenied()
    ThreeServices()
    DeclareService("TempSvc", "Stopped", denied:=True)
    DeclareService("MagSvc", "Stopped")
    DeclareService("CryoSvc", "Stopped")
    Dim f As Form1 = StartForm()
    f.Show()
    Poll()

    ' Start All reaches CryoSvc first, which goes to StartPending. It then stops at TempSvc's
    ' access denial, shows one message, and leaves MagSvc Stopped; the expected order is cryostat,
    ' temperature, magnet.
    Dim message As Form = ClickThroughDialog(Sub() CType(Ctl(f, "StartAllButton"), Button).PerformClick())
    Assert.Equal("PelroZo Service Control", message.Text)
    Assert.Equal({"StartPending", "Stopped", "Stopped"}, {StatusOf("CryoSvc"), StatusOf("TempSvc"), StatusOf("MagSvc")})

    ' With TempSvc and CryoSvc Running, Stop All stops both without any message. MagSvc is already
    ' Stopped, so stopping it fails for another reason, and that failure is passed over without a
    ' dialog.
    DeclareService("TempSvc", "Running")
    FinishPending("CryoSvc")
    Poll()
    Assert.Null(ClickThroughDialog(Sub() CType(Ctl(f, "StopAllButton"), Button).PerformClick()))
    Assert.Equal({"StopPending", "StopPending", "Stopped"}, {StatusOf("CryoSvc"), StatusOf("TempSvc"), StatusOf("MagSvc")})
  End Sub

  <Fact>
  Public Sub StartAllGoesOnPastAServiceThatFailsForAnotherReason()
    ' CryoSvc has no file, so starting it fails with not found. Start All still goes on to start
    ' the other two services and opens no message.
    ThreeServices()
    DeclareService("TempSvc", "Stopped")
    DeclareService("MagSvc", "Stopped")
    Dim f As Form1 = StartForm()
    f.Show()
    Poll()

    Assert.Null(ClickThroughDialog(Sub() CType(Ctl(f, "StartAllButton"), Button).PerformClick()))
    Assert.Equal({"StartPending", "StartPending"}, {StatusOf("TempSvc"), StatusOf("MagSvc")})
  End Sub

  <Fact>
  Public Sub IniNamesServicesHidesUnusedAndNamesTheInstrument()
    ' "Unused" hides the magnet group. The cryostat group then sits 8 pixels right of TGroupBox,
    ' the form width follows its right edge plus 32, and with two services the button reads
    ' "Both".
    WriteIni("TemperatureService=TempSvc", "MagnetService=Unused", "CryostatService=CryoSvc", "InstrumentName=TestRig")
    DeclareService("TempSvc", "Running")
    DeclareService("CryoSvc", "Stopped")
    Dim f As Form1 = StartForm()

    Assert.Equal("TestRig Services", f.Text)
    Assert.Equal("TestRig Service Control", CType(Field(f, "TrayIcon"), NotifyIcon).Text)
    Assert.False(Ctl(f, "MagnetGroupBox").Visible)
    Assert.Equal(Ctl(f, "TGroupBox").Right + 8, Ctl(f, "CryostatGroupBox").Left)
    Assert.Equal(Ctl(f, "CryostatGroupBox").Right + 32, f.Width)
    Assert.Equal("Start Both Services", Ctl(f, "StartAllButton").Text)
    Poll()
    Assert.Equal({"Running", "Stopped"}, {Ctl(f, "TemperatureLabel").Text, Ctl(f, "CryostatLabel").Text})
  End Sub

  <Fact>
  Public Sub AllServicesUnusedShowsTheNoServicesNoteOnTheForm()
    ' When no service is used, the note is shown and both all-buttons are hidden.
    WriteIni("TemperatureService=Unused", "MagnetService=Unused", "CryostatService=Unused")
    Dim f As Form1 = StartForm()
    f.Show()

    Assert.True(Ctl(f, "lblNoServices").Visible)
    Assert.False(Ctl(f, "StartAllButton").Visible Or Ctl(f, "StopAllButton").Visible)
  End Sub

  <Fact>
  Public Sub WithoutIniTheBuiltInServicesAreUsed()
    ' There is no ini here, since the fixture deletes it. The three service names are read through
    ' reflection from each controller's private Name field, and must be distinct and non-empty.
    Dim f As Form1 = StartForm()
    Poll()

    Assert.EndsWith(" Services", f.Text)
    Assert.Equal("Start All Services", Ctl(f, "StartAllButton").Text)
    Dim names As String() = {"TemperatureSC", "MagnetSC", "CryostatSC"}.Select(Function(n) CStr(GetType(System.ServiceProcess.ServiceController).GetField("Name", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Field(f, n)))).ToArray()
    Assert.Equal(3, names.Distinct().Count())
    Assert.DoesNotContain("", names)
  End Sub

  <Fact>
  Public Sub ConfiguredServiceThatDoesNotExistShowsNotFound()
    ' MagSvc has no file, so the label reads "Service not found", both of its buttons are off and
    ' its tray square is black.
    ThreeServices()
    DeclareService("TempSvc", "Running")
    DeclareService("CryoSvc", "Running")
    Dim f As Form1 = StartForm()
    Poll()

    Assert.Equal("Service not found", Ctl(f, "MagnetLabel").Text)
    Assert.False(Ctl(f, "MagnetStartButton").Enabled Or Ctl(f, "MagnetStopButton").Enabled)
    Assert.Equal(Color.Black.ToArgb(), TraySquare(f, 7).ToArgb())
  End Sub

  <Fact>
  Public Sub TrayMenuDoubleClickMinimizeAndCloseBox()
    ThreeServices()
    Dim f As Form1 = StartForm()
    Dim menu As ContextMenu = Field(f, "CM")
    Assert.Equal({"Open Service Manager", "-", "About", "Exit"}, menu.MenuItems.Cast(Of MenuItem).Select(Function(m) m.Text))

    ' About opens as a modal window that has its details button shown.
    Dim about As Form = ClickThroughDialog(Sub() menu.MenuItems(2).PerformClick())
    Assert.IsType(Of AboutBox)(about)
    Assert.True(CType(about, AboutBox).AppDetailsButton)

    ' "Open Service Manager" shows the form and btnMinToTray hides it. A tray double click, raised
    ' through the protected OnDoubleClick, shows it again. Close only hides the form; only Exit
    ' disposes it.
    menu.MenuItems(0).PerformClick()
    Assert.True(f.Visible)
    CType(Ctl(f, "btnMinToTray"), Button).PerformClick()
    Assert.False(f.Visible)
    GetType(NotifyIcon).GetMethod("OnDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Field(f, "TrayIcon"), {EventArgs.Empty})
    Assert.True(f.Visible)
    f.Close()
    Assert.False(f.Visible)
    Assert.False(f.IsDisposed)

    menu.MenuItems(3).PerformClick()
    Assert.True(f.IsDisposed)
  End Sub

  <Fact>
  Public Sub ProgramStartedByMonoReadsItsIniAndPollsItsServices()
    Dim exe As String = GetType(Form1).Assembly.Location
    ' The ini is written beside the executable and names only TempSvc. That service is
    ' StartPending and already backdated, so the program's first read turns the file to Running,
    ' which proves it read the ini and polled. The Finally block ends the process and removes the
    ' ini.
    File.WriteAllLines(Path.Combine(Path.GetDirectoryName(exe), "ServiceControl.ini"), {"TemperatureService=TempSvc"})
    DeclareService("TempSvc", "StartPending")
    FinishPending("TempSvc")
    Using program As Process = Process.Start(New ProcessStartInfo("mono", """" & exe & """") With {.UseShellExecute = False})
      Try
        Pump(Function() StatusOf("TempSvc") = "Running")
      Finally
        program.Kill()
        program.WaitForExit()
        File.Delete(Path.Combine(Path.GetDirectoryName(exe), "ServiceControl.ini"))
      End Try
    End Using
  End Sub

  <Fact>
  Public Sub SecondCopyShowsTheFirstAndExits()
    Dim sia As SingleInstanceApp = SingleInstanceApp.Instance
    ' This process takes the lock first, so the started copy finds it held. The test expects that
    ' copy to exit with 0 and this hidden form to become visible. StopApp in Finally frees the
    ' lock.
    Assert.True(sia.Start())
    Try
      Dim f As Form1 = StartForm()
      Assert.False(f.Visible)
      Dim second As Process = Process.Start(New ProcessStartInfo("mono", """" & GetType(Form1).Assembly.Location & """") With {.UseShellExecute = False})
      Pump(Function() second.HasExited)
      Assert.Equal(0, second.ExitCode)
      Pump(Function() f.Visible)
    Finally
      sia.StopApp()
    End Try
  End Sub
End Class
