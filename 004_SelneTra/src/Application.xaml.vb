Class Application

    ''' <summary>
    ''' Created at startup and never shown: it works through its printer event handlers, and the
    ''' application keeps running until it is shut down.
    ''' </summary>
    Private moRemoteForm As RemoteForm

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs)
        moRemoteForm = New RemoteForm()
    End Sub

End Class
