Imports System.ServiceProcess
Imports System.ComponentModel
Imports System.Text
Imports System.Text.RegularExpressions

Public Class Form1
  Dim TemperatureSC As ServiceController
  Dim MagnetSC As ServiceController
  Dim CryostatSC As ServiceController
  Dim TemperatureUnused As Boolean = False
  Dim MagnetUnused As Boolean = False
  Dim CryostatUnused As Boolean = False


  Private WithEvents CM As ContextMenu
  Private WithEvents TrayIcon As NotifyIcon
  ' MyApplication is a MyApplication object
  ' that has the StartupNextInstance and Startup 
  ' events
  Private WithEvents MyApplication As My.MyApplication

  Private ShowMsg As Integer
  Private InstrumentName As String = "DynaCool"
  Private DoneLoading As Boolean = False

  Private Const ERROR_ACCESS_DENIED As Integer = 5

  Private Const INI_FILE_NAME As String = "ServiceControl.ini"

  Private Const UNUSED_SERVICE_STRING As String = "Unused"

  Private Const X_LOCATION_DELTA As Integer = 8
  Private Const GROUP_WIDTH As Integer = 169
  Private Const EXTRA_WINDOW_WIDTH As Integer = 16
  Private Const MIN_WINDOW_WIDTH As Integer = 201

  ' Overrides the default "WndProc" method.
  ' This method listens to single instance messages from 
  '  duplicate instances 
  Protected Overrides Sub WndProc(ByRef recWinMessage As System.Windows.Forms.Message)
    'Checks to see if the message is a restore 
    ' message sent to the window
    If recWinMessage.Msg = ShowMsg Then
      RestoreAndShowServiceManager()
    End If

    ' Pass remaining messages to the base WndProc meathod.
    MyBase.WndProc(recWinMessage)
  End Sub

  ''' <summary>
  ''' Every show request is forced to hidden until Initialize finishes.
  ''' </summary>
  Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
    ' Override the set visibility method so that the Service Manager windows
    ' doesn't appear until everything is ready. This prevents a brief 
    ' resizing of the window from being visible.
    If DoneLoading Then
      MyBase.SetVisibleCore(value)
    Else
      ' Mono fires WinForms timers only once the main form has loaded, so it loads here and hides.
      MyBase.SetVisibleCore(value)
      MyBase.SetVisibleCore(False)
    End If
  End Sub

  ''' <summary>
  ''' Service names, the instrument name and the window layout are all fixed here once. Changing the
  ''' ini file needs a restart.
  ''' </summary>
  Private Sub Initialize()
    MyApplication = My.Application

    Dim TemperatureServiceName As String
    Dim MagnetServiceName As String
    Dim CryostatServiceName As String
    Dim IniFileName As String

    'Set the window icon
    ShowMsg = SingleInstanceApp.Instance.ShowFirstInstanceMsg


    Icon = My.Resources.ServiceIcon3

    TemperatureServiceName = "DynacoolTempCtrl"
    MagnetServiceName = "DynacoolMagnetCtrl"
    CryostatServiceName = "DynacoolCryostatCtrl"

    IniFileName = System.IO.Path.Combine(Application.StartupPath(), INI_FILE_NAME)
    ' Without the ini file the built-in service names and instrument name are used.
    If System.IO.File.Exists(IniFileName) Then
      Dim line_array() As String
      ' Open ini file.
      line_array = System.IO.File.ReadAllLines(IniFileName)
      ' Process the lines in the file.
      For Each LineInIniFile As String In line_array
        ' Check if the line has the temperature service.
        Dim stringToSearchFor As String = "TemperatureService="
        Dim result As Match = Regex.Match(LineInIniFile, stringToSearchFor)
        ' The pattern has no regex metacharacters, so this is a plain substring test anywhere on
        ' the line. Replace then removes every occurrence of the key and nothing else.
        ' "TemperatureService=Foo" gives "Foo", and surrounding spaces are kept as part of the
        ' name.
        If result.Success Then
          ' We found the temperature service.
          TemperatureServiceName = Replace(LineInIniFile, stringToSearchFor, "")
        End If

        ' Check if the line has the magnet service.
        stringToSearchFor = "MagnetService="
        result = Regex.Match(LineInIniFile, stringToSearchFor)
        If result.Success Then
          ' We found the magnet service.
          MagnetServiceName = Replace(LineInIniFile, stringToSearchFor, "")
        End If

        ' Check if the line has the cryostat service.
        stringToSearchFor = "CryostatService="
        result = Regex.Match(LineInIniFile, stringToSearchFor)
        If result.Success Then
          ' We found the cryostat service.
          CryostatServiceName = Replace(LineInIniFile, stringToSearchFor, "")
        End If

        ' Check if the line has the instrument name.
        stringToSearchFor = "InstrumentName="
        result = Regex.Match(LineInIniFile, stringToSearchFor)
        If result.Success Then
          ' We found the instrument name.
          InstrumentName = Replace(LineInIniFile, stringToSearchFor, "")
        End If
      Next
    End If
    ' This is set after the ini file is read, so an InstrumentName line overrides the "DynaCool"
    ' default.
    Text = InstrumentName & " Services"

    Try
      ' The comparison is exact and case-sensitive. Only "Unused" hides a service; any other text,
      ' including an empty value, is treated as a service name.
      If TemperatureServiceName <> UNUSED_SERVICE_STRING Then
        TemperatureSC = New ServiceController(TemperatureServiceName)
      Else
        TemperatureUnused = True
      End If
    Catch ex As Exception

    End Try

    Try
      If MagnetServiceName <> UNUSED_SERVICE_STRING Then
        MagnetSC = New ServiceController(MagnetServiceName)
      Else
        MagnetUnused = True
      End If
    Catch ex As Exception

    End Try

    Try
      If CryostatServiceName <> UNUSED_SERVICE_STRING Then
        CryostatSC = New ServiceController(CryostatServiceName)
      Else
        CryostatUnused = True
      End If
    Catch ex As Exception

    End Try

    ' Resize the form and reposition the controls based on how many valid services were 
    '  found.
    Dim NewX As Integer = X_LOCATION_DELTA
    ' Each shown box is placed 8 px right of the previous box's right edge, starting from 8. With
    ' all three 169 px boxes, Left is 16, 193 and 370 and the last Right is 539. Adding 32 gives a
    ' width of 571. One box gives 217. No boxes gives 40, which is raised to 201.
    Dim NumServices As Integer = 0
    If TemperatureUnused Then
      TGroupBox.Visible = False
    Else
      NumServices = NumServices + 1
      TGroupBox.Visible = True
      TGroupBox.Left = NewX + X_LOCATION_DELTA
      NewX = TGroupBox.Right
    End If

    If MagnetUnused Then
      MagnetGroupBox.Visible = False
    Else
      NumServices = NumServices + 1
      MagnetGroupBox.Visible = True
      MagnetGroupBox.Left = NewX + X_LOCATION_DELTA
      NewX = MagnetGroupBox.Right
    End If

    If CryostatUnused Then
      CryostatGroupBox.Visible = False
    Else
      NumServices = NumServices + 1
      CryostatGroupBox.Visible = True
      CryostatGroupBox.Left = NewX + X_LOCATION_DELTA
      NewX = CryostatGroupBox.Right
    End If

    NewX = NewX + EXTRA_WINDOW_WIDTH * 2
    If NewX < MIN_WINDOW_WIDTH Then
      NewX = MIN_WINDOW_WIDTH
    End If
    ' Minimum and maximum get the same width, so the operator cannot resize the window
    ' horizontally.
    MinimumSize = New System.Drawing.Size(NewX, MinimumSize.Height)
    MaximumSize = New System.Drawing.Size(NewX, MaximumSize.Height)
    Me.Width = NewX

    ' Adjust the window to better fit the number of services present.
    Select Case NumServices
      Case 0
        ' In the designer this label sits inside TGroupBox. That box is hidden when the
        ' temperature service is unused, so the label must be moved onto the form or it would stay
        ' invisible.
        lblNoServices.Parent = Me
        lblNoServices.Visible = True
        StartAllButton.Visible = False
        StopAllButton.Visible = False
      Case 1
        StartAllButton.Visible = False
        StopAllButton.Visible = False
      Case 2
        StartAllButton.Visible = True
        StopAllButton.Visible = True
        StartAllButton.Text = "Start Both Services"
        StopAllButton.Text = "Stop Both Services"
      Case 3
        StartAllButton.Visible = True
        StopAllButton.Visible = True
        StartAllButton.Text = "Start All Services"
        StopAllButton.Text = "Stop All Services"
    End Select

    Dim myMenuItem As MenuItem

    ' Initialize contextMenu1.
    CM = New ContextMenu()

    'Initialize menu.

    'Create each menu option and add it to the right-click menu(CM).
    myMenuItem = New MenuItem("Open Service Manager", AddressOf ShowServiceManager)
    myMenuItem.DefaultItem = True
    CM.MenuItems.Add(myMenuItem)

    CM.MenuItems.Add("-")

    CM.MenuItems.Add(New MenuItem("About", AddressOf ShowAboutBox))
    CM.MenuItems.Add(New MenuItem("Exit", AddressOf CloseApp))

    'Initialize our TrayIcon object.
    TrayIcon = New NotifyIcon()
    TrayIcon.Icon = My.Resources.ServiceIcon3
    TrayIcon.Visible = True
    TrayIcon.Text = InstrumentName & " Service Control"
    TrayIcon.ContextMenu = CM

    ' Flag that we finished loading.
    DoneLoading = True
  End Sub

  Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
    ' Static locals keep their values between ticks. This is how each tick compares against the
    ' previous one and skips redrawing when nothing changed.
    Static FirstPass As Boolean = True
    Static TemperatureServiceStatus As ServiceControllerStatus
    Static MagnetServiceStatus As ServiceControllerStatus
    Static CryostatServiceStatus As ServiceControllerStatus
    Static LastTemperatureServiceStatus As ServiceControllerStatus
    Static LastMagnetServiceStatus As ServiceControllerStatus
    Static LastCryostatServiceStatus As ServiceControllerStatus
    Static TemperatureServiceFound As Boolean = True
    Static MagnetServiceFound As Boolean = True
    Static CryostatServiceFound As Boolean = True
    Static TemperatureServiceLastFound As Boolean = True
    Static MagnetServiceLastFound As Boolean = True
    Static CryostatServiceLastFound As Boolean = True

    ' The first timer tick builds the form instead of polling. SetVisibleCore keeps the window
    ' hidden until this sets DoneLoading.
    If Not DoneLoading Then
      Initialize()
      Return
    End If

    ' Check if services are running with the TimeOut caught as these conditions are
    '   normal when stuff is rebooted due to a power failure.
    If Not TemperatureUnused Then
      Try
        TemperatureSC.Refresh()
        TemperatureServiceStatus = TemperatureSC.Status
        TemperatureServiceFound = True
      Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TemperatureSC Is Nothing
        TemperatureServiceFound = False
      Catch ex As Exception

      End Try
    End If

    If Not MagnetUnused Then
      Try
        MagnetSC.Refresh()
        MagnetServiceStatus = MagnetSC.Status
        MagnetServiceFound = True
      Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse MagnetSC Is Nothing
        MagnetServiceFound = False
      Catch ex As Exception

      End Try
    End If

    If Not CryostatUnused Then
      Try
        CryostatSC.Refresh()
        CryostatServiceStatus = CryostatSC.Status
        CryostatServiceFound = True
      Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse CryostatSC Is Nothing
        CryostatServiceFound = False
      Catch ex As Exception

      End Try
    End If

    ' If it is not the first pass and
    '  there has been no change in state since the last pass then return.
    If Not FirstPass Then
      ' Redraw only when a status or a found flag has changed since the last drawn state. The
      ' first pass always draws. If a refresh fails with anything other than
      ' InvalidOperationException, the previous status and found flag stay as they were.
      If (TemperatureServiceStatus = LastTemperatureServiceStatus) And (MagnetServiceStatus = LastMagnetServiceStatus) And (CryostatServiceStatus = LastCryostatServiceStatus) _
      And (TemperatureServiceFound = TemperatureServiceLastFound) And (MagnetServiceFound = MagnetServiceLastFound) And _
      (CryostatServiceFound = CryostatServiceLastFound) Then
        Return
      End If
    Else
      ' Set flag to false so future checks know that the first pass already occured.
      FirstPass = False
    End If

    ' Record keeping of last state.
    LastTemperatureServiceStatus = TemperatureServiceStatus
    LastMagnetServiceStatus = MagnetServiceStatus
    LastCryostatServiceStatus = CryostatServiceStatus
    TemperatureServiceLastFound = TemperatureServiceFound
    MagnetServiceLastFound = MagnetServiceFound
    CryostatServiceLastFound = CryostatServiceFound
    Static AllStartedOK As Boolean
    Static AllStoppedOK As Boolean
    Static ToolTipText As String


    ' Start All stays enabled while at least one service reports Stopped. Stop All stays enabled
    ' while at least one reports Running. Pending, paused and not-found services affect neither
    ' button.
    AllStartedOK = True
    AllStoppedOK = True
    ToolTipText = ""

    ' Draw the icon
    ' The tray icon is rebuilt on a 16x16 transparent bitmap. Each used service gets a 6x6 square
    ' at (0,0), (5,5) or (10,10). The squares overlap by one pixel, and later services draw on
    ' top.
    Dim MyBitmap As New Bitmap(My.Resources.Transparent16.ToBitmap)
    Dim g As Graphics = Graphics.FromImage(MyBitmap)

    Static ServiceState As String
    Dim MyBrush As System.Drawing.Brush

    If TemperatureUnused Then
      TemperatureLabel.Text = "Not used"
      TemperatureStopButton.Enabled = False
      MagnetStopButton.Enabled = False
    Else
      ' Update state of Temperature Service and the active buttons.
      ' I don't use my.computer.name here because that seems to terminate 
      ' the service when it shouldn't.
      If TemperatureServiceFound Then
        ServiceState = AddSpaceBeforeCapitals(TemperatureServiceStatus.ToString)
        TemperatureLabel.Text = ServiceState
        ToolTipText = "Temp: " & ServiceState
        If TemperatureServiceStatus.Equals(ServiceControllerStatus.Running) Then
          AllStoppedOK = False
          TemperatureStopButton.Enabled = True
          TemperatureStartButton.Enabled = False
          MyBrush = System.Drawing.Brushes.LimeGreen
        ElseIf TemperatureServiceStatus.Equals(ServiceControllerStatus.Stopped) Then
          AllStartedOK = False
          TemperatureStopButton.Enabled = False
          TemperatureStartButton.Enabled = True
          MyBrush = System.Drawing.Brushes.Red
        Else
          TemperatureStopButton.Enabled = False
          TemperatureStartButton.Enabled = False
          MyBrush = System.Drawing.Brushes.Yellow
        End If
      Else
        ToolTipText = "Temp: not found"
        TemperatureLabel.Text = "Service not found"
        TemperatureStopButton.Enabled = False
        TemperatureStartButton.Enabled = False
        MyBrush = System.Drawing.Brushes.Black
      End If

      ' Draw the Icon
      g.FillRectangle(MyBrush, 0, 0, 6, 6)
    End If


    If MagnetUnused Then
      MagnetLabel.Text = "Not used"
      MagnetStopButton.Enabled = False
      MagnetStartButton.Enabled = False
    Else
      ' Update state of Magnet Service and the active buttons.
      ' I don't use my.computer.name here because that seems to terminate 
      ' the service when it shouldn't.
      If MagnetServiceFound Then
        ServiceState = AddSpaceBeforeCapitals(MagnetServiceStatus.ToString)
        MagnetLabel.Text = ServiceState
        ToolTipText = ToolTipText & vbCrLf & "Mag: " & ServiceState
        If MagnetServiceStatus.Equals(ServiceControllerStatus.Running) Then
          AllStoppedOK = False
          MagnetStopButton.Enabled = True
          MagnetStartButton.Enabled = False
          MyBrush = System.Drawing.Brushes.LimeGreen
        ElseIf MagnetServiceStatus.Equals(ServiceControllerStatus.Stopped) Then
          AllStartedOK = False
          MagnetStopButton.Enabled = False
          MagnetStartButton.Enabled = True
          MyBrush = System.Drawing.Brushes.Red
        Else
          MagnetStopButton.Enabled = False
          MagnetStartButton.Enabled = False
          MyBrush = System.Drawing.Brushes.Yellow
        End If
      Else
        ToolTipText = ToolTipText & vbCrLf & "Mag: not found"
        MagnetLabel.Text = "Service not found"
        MagnetStopButton.Enabled = False
        MagnetStartButton.Enabled = False
        MyBrush = System.Drawing.Brushes.Black
      End If

      ' Draw the Icon
      g.FillRectangle(MyBrush, 5, 5, 6, 6)
    End If

    If CryostatUnused Then
      CryostatLabel.Text = "Not used"
      CryostatStopButton.Enabled = False
      CryostatStartButton.Enabled = False
    Else
      ' Update state of Cryostat Service and the active buttons.
      ' I don't use my.computer.name here because that seems to terminate 
      ' the service when it shouldn't.
      If CryostatServiceFound Then
        ServiceState = AddSpaceBeforeCapitals(CryostatServiceStatus.ToString)
        CryostatLabel.Text = ServiceState
        ToolTipText = ToolTipText & vbCrLf & "Crst: " & ServiceState
        If CryostatServiceStatus.Equals(ServiceControllerStatus.Running) Then
          AllStoppedOK = False
          CryostatStopButton.Enabled = True
          CryostatStartButton.Enabled = False
          MyBrush = System.Drawing.Brushes.LimeGreen
        ElseIf CryostatServiceStatus.Equals(ServiceControllerStatus.Stopped) Then
          AllStartedOK = False
          CryostatStopButton.Enabled = False
          CryostatStartButton.Enabled = True
          MyBrush = System.Drawing.Brushes.Red
        Else
          CryostatStopButton.Enabled = False
          CryostatStartButton.Enabled = False
          MyBrush = System.Drawing.Brushes.Yellow
        End If
      Else
        ToolTipText = ToolTipText & vbCrLf & "Crst: not found"
        CryostatLabel.Text = "Service not found"
        CryostatStopButton.Enabled = False
        CryostatStartButton.Enabled = False
        MyBrush = System.Drawing.Brushes.Black
      End If

      ' Draw the Icon
      g.FillRectangle(MyBrush, 10, 10, 6, 6)
    End If

    TrayIcon.Icon = System.Drawing.Icon.FromHandle(MyBitmap.GetHicon)
    g.Dispose()
    MyBitmap.Dispose()

    ' Set the tool tip text. If there are too many characters (> 63) then cause a Exception.
    '  When this Exception is raised clear the tool tip text.
    Try
      ' The tooltip can exceed the limit. "Temp: Continue Pending" (22) plus "Mag: Continue
      ' Pending" (21) plus "Crst: Continue Pending" (22) plus two line breaks is 69 characters, so
      ' the text is cleared. When the temperature service is unused, the text begins with a line
      ' break.
      TrayIcon.Text = ToolTipText
    Catch ex As ArgumentException
      TrayIcon.Text = ""
    End Try

    ' Set the enable state of the start all / stop all buttons.
    StartAllButton.Enabled = Not AllStartedOK
    StopAllButton.Enabled = Not AllStoppedOK
  End Sub

  Private Sub TemperatureStartButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TemperatureStartButton.Click
    StartTemperatureService()
  End Sub

  Private Sub TemperatureStopButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TemperatureStopButton.Click
    StopTemperatureService()
  End Sub

  Private Sub MagnetStartButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MagnetStartButton.Click
    StartMagnetService()
  End Sub

  Private Sub MagnetStopButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MagnetStopButton.Click
    StopMagnetService()
  End Sub

  Private Sub CryostatStartButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CryostatStartButton.Click
    StartCryostatService()
  End Sub

  Private Sub CryostatStopButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CryostatStopButton.Click
    StopCryostatService()
  End Sub

  ''' <summary>
  ''' Start order is cryostat, then temperature, then magnet. Stop All uses the same order. Start()
  ''' and Stop() return without waiting for the new state, so each later call can be issued while
  ''' earlier services are still pending.
  ''' </summary>
  Private Sub StartAllButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StartAllButton.Click
    ' Start the services in a particular order.
    If Not StartCryostatService() Then
      Return
    End If

    If Not StartTemperatureService() Then
      Return
    End If

    If Not StartMagnetService() Then
      Return
    End If
  End Sub

  Private Sub StopAllButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StopAllButton.Click
    ' Stop the services in a particular order.
    If Not StopCryostatService() Then
      Return
    End If

    If Not StopTemperatureService() Then
      Return
    End If

    If Not StopMagnetService() Then
      Return
    End If
  End Sub

  Private Function StartTemperatureService() As Boolean
    Return SetServiceToStatus(TemperatureSC, ServiceControllerStatus.Running)
  End Function

  Private Function StopTemperatureService() As Boolean
    Return SetServiceToStatus(TemperatureSC, ServiceControllerStatus.Stopped)
  End Function

  Private Function StartMagnetService() As Boolean
    Return SetServiceToStatus(MagnetSC, ServiceControllerStatus.Running)
  End Function

  Private Function StopMagnetService() As Boolean
    Return SetServiceToStatus(MagnetSC, ServiceControllerStatus.Stopped)
  End Function

  Private Function StartCryostatService() As Boolean
    Return SetServiceToStatus(CryostatSC, ServiceControllerStatus.Running)
  End Function

  Private Function StopCryostatService() As Boolean
    Return SetServiceToStatus(CryostatSC, ServiceControllerStatus.Stopped)
  End Function

  ''' <summary>
  ''' Returns False only when the inner Win32 error is access denied (code 5). In that case the
  ''' admin-rights message is shown and Start All / Stop All halt at that step. Any other outcome
  ''' returns True. Statuses other than Running and Stopped issue no call.
  ''' </summary>
  Private Function SetServiceToStatus(ByRef myServiceController As ServiceController, ByVal newStatus As ServiceControllerStatus) As Boolean
    Try
      ' Set status.
      If newStatus = ServiceControllerStatus.Running Then
        myServiceController.Start()
      End If
      If newStatus = ServiceControllerStatus.Stopped Then
        myServiceController.Stop()
      End If
    Catch ex As Exception
      ' ServiceController wraps the native failure in an InvalidOperationException, so the Win32
      ' error code is on InnerException, not on ex itself.
      If TypeOf ex.InnerException Is Win32Exception Then
        Dim MyWin32Exception As Win32Exception = CType(ex.InnerException, Win32Exception)
        If MyWin32Exception.NativeErrorCode = ERROR_ACCESS_DENIED Then
          ShowMessageNeedAdminRights()
          Return False
        End If
      End If
    End Try
    Return True
  End Function

  ''' <summary>
  ''' The icon is hidden before exiting. Otherwise it can stay in the notification area until the
  ''' mouse passes over it.
  ''' </summary>
  Private Sub CloseApp(ByVal sender As Object, ByVal e As EventArgs)
    'Set the TrayIcon's Visible property to False to
    'free process resources. Then call the Application
    'object's Exit method.
    TrayIcon.Visible = False
    TrayIcon.Dispose()
    Application.Exit()
  End Sub

  Private Sub ShowServiceManager(ByVal sender As Object, ByVal e As EventArgs)
    RestoreAndShowServiceManager()
  End Sub

  ' This code runs 
  ' when the user clicks the Close X on the form to exit 
  ' the application normally. It prevents the main form from 
  ' closing and hides it, so that the 
  ' application is still running.
  Private Sub FormClosingHandler(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
    ' Application.Exit reports a different CloseReason. Only a user close is turned into a hide,
    ' so exiting from the tray menu still closes the form.
    If e.CloseReason = CloseReason.UserClosing Then
      e.Cancel = True
      Me.Hide()
    End If
  End Sub

  ' Minimize to the toolbar instead of closing the form to remain resident.
  Private Sub btnMinToTray_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMinToTray.Click
    Me.Hide()
  End Sub

  ' The following Subroutine get run when a second instance of the 
  '   application is started.
  Public Sub Me_StartupNextInstance(ByVal sender As Object, ByVal e As ApplicationServices.StartupNextInstanceEventArgs) Handles MyApplication.StartupNextInstance
    RestoreAndShowServiceManager()
  End Sub


  Private Sub TrayIcon_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles TrayIcon.DoubleClick
    RestoreAndShowServiceManager()
  End Sub

  Private Sub RestoreAndShowServiceManager()
    ' Restore the service manager window to normal status.
    Me.Show()
    Me.WindowState = FormWindowState.Normal
    Me.Activate()
  End Sub

  Private Sub ShowAboutBox(ByVal sender As Object, ByVal e As EventArgs)
    Dim AboutBoxDialog As New AboutBox

    ' Set the properties that tell it to display the application details button.
    AboutBoxDialog.AppDetailsButton = True

    ' The AboutBox control will take care of the error message in case 
    ' something goes wrong.
    AboutBoxDialog.ShowDialog(Me)
    AboutBoxDialog = Nothing
  End Sub

  ''' <summary>
  ''' The input must be non-empty, because Substring(0, 1) throws on an empty string. "StartPending"
  ''' becomes "Start Pending".
  ''' </summary>
  Private Function AddSpaceBeforeCapitals(ByVal StringToSplit As String) As String
    Dim myStringBuilder As New StringBuilder(StringToSplit.Substring(0, 1))
    Dim i As Integer
    Dim nextChar As String

    For i = 1 To StringToSplit.Length() - 1
      nextChar = StringToSplit.Substring(i, 1)

      If IsCapital(nextChar) Then
        myStringBuilder.Append(" ")
      End If
      myStringBuilder.Append(nextChar)
    Next
    Return myStringBuilder.ToString()
  End Function

  ''' <summary>
  ''' Any character whose upper-case form equals itself counts, so digits and spaces also get a
  ''' space inserted before them.
  ''' </summary>
  Private Function IsCapital(ByVal s As String) As Boolean
    Return s.ToUpper().Equals(s)
  End Function

  Private Sub ShowMessageNeedAdminRights()
    ' vbCritical + vbOKOnly = 0 + 16
    MsgBox("Service Control does not have permission to start and stop services. Please restart Service Control with adminstrator permissions. To do this:" & vbCrLf & vbCrLf & _
           "Close Service Control by right-clicking its icon in the system tray and selecting ""Exit""." & vbCrLf & vbCrLf & _
           "In " + System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location()) & "\" & ", right click on ServiceControl.exe and select ""Run as administrator"".", vbCritical + vbOKOnly, "PelroZo Service Control")
  End Sub

End Class
