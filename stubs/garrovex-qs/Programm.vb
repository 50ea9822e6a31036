' Stand-in for the remote-support program garrovex-qs.exe, which can't be had here.
' When started, it writes one line with the time into garrovex-qs.log beside its own exe and ends.
Module Programm
    Sub Main()
        Dim sVerzeichnis As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        IO.File.AppendAllText(IO.Path.Combine(sVerzeichnis, "garrovex-qs.log"), "gestartet " & DateTime.Now.ToString("O") & Environment.NewLine)
    End Sub
End Module
