Class Application

    ' The calling program passes the logged-in handler as the first argument. MainWindow has no
    ' parameterless constructor, so it is created here instead of through StartupUri.
    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        Dim LoggedHandler As String = If(e.Args.Length > 0, e.Args(0), String.Empty)
        Dim oMainWindow As New MainWindow(LoggedHandler)
        oMainWindow.Show()
    End Sub

End Class
