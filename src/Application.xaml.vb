''' <summary>
''' The application class adds no behaviour of its own.
''' </summary>
Class Application
End Class
