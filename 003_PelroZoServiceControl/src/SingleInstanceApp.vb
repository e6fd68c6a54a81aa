''' <summary>
''' Lets one copy of Service Control run at a time. The first copy locks a file in the temp folder
''' until StopApp. A later copy creates a second file instead; the first copy watches for it, removes
''' it and passes ShowFirstInstanceMsg to the WndProc of its open windows, so Form1 shows itself.
''' </summary>
Public Class SingleInstanceApp
  Private Shared ReadOnly TheInstance As New SingleInstanceApp
  Private ReadOnly LockFileName As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), GetType(SingleInstanceApp).Assembly.GetName().Name & ".lock")
  Private ReadOnly ShowFileName As String = LockFileName & ".show"
  Private LockFile As System.IO.FileStream
  Private WithEvents ShowTimer As Timer

  ' WM_APP + 1: a private message number no window message uses.
  Public ReadOnly ShowFirstInstanceMsg As Integer = &H8001

  Public Shared ReadOnly Property Instance() As SingleInstanceApp
    Get
      Return TheInstance
    End Get
  End Property

  ''' <summary>
  ''' True when no other copy holds the lock; this copy then holds it until StopApp.
  ''' </summary>
  Public Function Start() As Boolean
    Dim stream As New System.IO.FileStream(LockFileName, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.ReadWrite, System.IO.FileShare.ReadWrite)
    Try
      stream.Lock(0, 1)
    Catch ex As System.IO.IOException
      stream.Dispose()
      Return False
    End Try
    LockFile = stream
    System.IO.File.Delete(ShowFileName)
    ShowTimer = New Timer()
    ShowTimer.Interval = 250
    ShowTimer.Start()
    Return True
  End Function

  Public Sub ShowFirstInstance()
    System.IO.File.WriteAllText(ShowFileName, "")
  End Sub

  Public Sub StopApp()
    ShowTimer.Dispose()
    LockFile.Dispose()
  End Sub

  Private Sub ShowTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ShowTimer.Tick
    If System.IO.File.Exists(ShowFileName) Then
      System.IO.File.Delete(ShowFileName)
      For Each openForm As Form In Application.OpenForms
        openForm.WindowTarget.OnMessage(Message.Create(openForm.Handle, ShowFirstInstanceMsg, System.IntPtr.Zero, System.IntPtr.Zero))
      Next
    End If
  End Sub
End Class
