Namespace My
Partial Friend Class MyApplication
    ' determines whether the current instance of the application is the first running instance
    Dim thisIsTheFirstInstance As Boolean = False

    Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
        Dim sia As SingleInstanceApp = SingleInstanceApp.Instance

        If sia.Start() Then 'attempt to start a new SingleInstanceApp object
            thisIsTheFirstInstance = True
        Else 'no need to create a new SingleInstanceApp object
            sia.ShowFirstInstance() 'activate the original instance
            ' Cancelling startup ends this copy before its main window is created.
            e.Cancel = True 'kill this instance
        End If
    End Sub

    Private Sub MyApplication_Shutdown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shutdown
        Dim sia As SingleInstanceApp = SingleInstanceApp.Instance
        ' Only the copy whose Start succeeded releases the single-copy lock; a later copy must not
        ' free it.
        If thisIsTheFirstInstance Then 'only stop the first running instance
            sia.StopApp()
        End If
    End Sub

End Class
End Namespace
