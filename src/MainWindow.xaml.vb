''' <summary>
''' On load, the window prepares the remote-support exe on a worker thread and relays status texts
''' through the dispatcher. It then starts the exe or shows a download hint, and closes.
''' </summary>
Class MainWindow
    Private Async Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Title = Helpers.Anwendungstitel
        txtStatus.Text = Helpers.StatusPruefen

        Dim sPfad As String = Await Task.Run(Function() Helpers.FernwartungVorbereiten(Sub(sStatus) Dispatcher.Invoke(Sub() txtStatus.Text = sStatus)))
        If Not Helpers.StarteFernwartung(sPfad) Then Helpers.ZeigeDownloadHinweis()
        Close()
    End Sub
End Class
