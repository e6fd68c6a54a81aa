' Stand-in for System.ServiceProcess.ServiceController and ServiceControllerStatus (Windows' service
' manager, a host program not here; Mono's own class throws NotImplementedException). Built under
' another assembly name, with the same namespace and type names, and referenced instead of
' System.ServiceProcess.
'
' Each service is a text file named after the service in the folder that the environment variable
' SERVICECONTROLLER_DIR names (default: the folder "services" beside this assembly). Its first line is
' the status (Stopped, Running, StartPending, ...). A line "AccessDenied" makes Start and Stop fail as
' for a user without administrator rights. Start and Stop write StartPending / StopPending; the
' service reaches Running / Stopped once the file is PendingSeconds old.
Namespace System.ServiceProcess

  Public Enum ServiceControllerStatus
    Stopped = 1
    StartPending = 2
    StopPending = 3
    Running = 4
    ContinuePending = 5
    PausePending = 6
    Paused = 7
  End Enum

  Public Class ServiceController
    Public Const PendingSeconds As Integer = 2

    Private Const ERROR_ACCESS_DENIED As Integer = 5
    Private Const ERROR_SERVICE_ALREADY_RUNNING As Integer = 1056
    Private Const ERROR_SERVICE_DOES_NOT_EXIST As Integer = 1060
    Private Const ERROR_SERVICE_NOT_ACTIVE As Integer = 1062

    Private ReadOnly Name As String
    Private StatusKnown As Boolean
    Private CurrentStatus As ServiceControllerStatus

    Public Sub New(ByVal name As String)
      Me.Name = name
    End Sub

    Public ReadOnly Property Status() As ServiceControllerStatus
      Get
        If Not StatusKnown Then
          CurrentStatus = ReadStatus(ReadLines())
          StatusKnown = True
        End If
        Return CurrentStatus
      End Get
    End Property

    Public Sub Refresh()
      StatusKnown = False
    End Sub

    Public Sub Start()
      ChangeStatus(ServiceControllerStatus.Stopped, ServiceControllerStatus.StartPending, ERROR_SERVICE_ALREADY_RUNNING, "start")
    End Sub

    Public Sub [Stop]()
      ChangeStatus(ServiceControllerStatus.Running, ServiceControllerStatus.StopPending, ERROR_SERVICE_NOT_ACTIVE, "stop")
    End Sub

    Private Sub ChangeStatus(ByVal fromStatus As ServiceControllerStatus, ByVal pendingStatus As ServiceControllerStatus, ByVal wrongStateError As Integer, ByVal verb As String)
      Dim lines() As String = ReadLines()
      If Array.IndexOf(lines, "AccessDenied") > 0 Then
        Throw Failure("Cannot open " & Name & " service on computer '.'.", ERROR_ACCESS_DENIED)
      End If
      If ReadStatus(lines) <> fromStatus Then
        Throw Failure("Cannot " & verb & " service " & Name & " on computer '.'.", wrongStateError)
      End If
      lines(0) = pendingStatus.ToString()
      File.WriteAllLines(ServiceFile(), lines)
      StatusKnown = False
    End Sub

    ' Reads the service's file, first finishing a pending Start or Stop that has lasted PendingSeconds.
    Private Function ReadLines() As String()
      Dim path As String = ServiceFile()
      If Not File.Exists(path) Then
        Throw Failure("Service " & Name & " was not found on computer '.'.", ERROR_SERVICE_DOES_NOT_EXIST)
      End If
      Dim lines() As String = File.ReadAllLines(path)
      If lines.Length = 0 Then
        lines = New String() {ServiceControllerStatus.Stopped.ToString()}
      End If
      Dim pending As ServiceControllerStatus = ReadStatus(lines)
      If (pending = ServiceControllerStatus.StartPending OrElse pending = ServiceControllerStatus.StopPending) AndAlso
         File.GetLastWriteTimeUtc(path).AddSeconds(PendingSeconds) <= DateTime.UtcNow Then
        lines(0) = If(pending = ServiceControllerStatus.StartPending, ServiceControllerStatus.Running, ServiceControllerStatus.Stopped).ToString()
        File.WriteAllLines(path, lines)
      End If
      Return lines
    End Function

    Private Shared Function ReadStatus(ByVal lines() As String) As ServiceControllerStatus
      Return CType([Enum].Parse(GetType(ServiceControllerStatus), lines(0).Trim(), True), ServiceControllerStatus)
    End Function

    Private Function ServiceFile() As String
      Dim folder As String = Environment.GetEnvironmentVariable("SERVICECONTROLLER_DIR")
      If String.IsNullOrEmpty(folder) Then
        folder = Path.Combine(Path.GetDirectoryName(GetType(ServiceController).Assembly.Location), "services")
      End If
      Return Path.Combine(folder, Name)
    End Function

    Private Shared Function Failure(ByVal message As String, ByVal win32Error As Integer) As InvalidOperationException
      Return New InvalidOperationException(message, New Win32Exception(win32Error))
    End Function
  End Class

End Namespace
