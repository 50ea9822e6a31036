<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' These tests use the real per-user settings store, the real application data folder and the temp
''' folder. Each test removes what it writes in Finally, and the shared paths below must match those
''' the helpers use.
''' </summary>
Public Class HelpersTests
    Private Const Firma As String = "Lantelix EDV - Dienstleistungen"
    Private Shared ReadOnly Inhalt As Byte() = {1, 2, 3}
    ''' <summary>
    ''' The fake download server sends this fixed modification time, so the date file can be
    ''' compared with it exactly.
    ''' </summary>
    Private Shared ReadOnly ServerDatum As New DateTimeOffset(2026, 11, 2, 8, 30, 0, TimeSpan.Zero)

    ''' <summary>
    ''' The preparation step puts its local copy and date file here, as the assertions below show.
    ''' Tests delete both because they sit in the real user profile.
    ''' </summary>
    Private Shared ReadOnly FernwartungVerzeichnis As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "emis", "Fernwartung")
    Private Shared ReadOnly LokaleExe As String = Path.Combine(FernwartungVerzeichnis, Helpers.FernwartungDateiname)
    Private Shared ReadOnly Datumsdatei As String = Path.Combine(FernwartungVerzeichnis, "letztes_aenderungsdatum.txt")

    Private Shared Function NeuesVerzeichnis() As String
        ' Each call makes a new, uniquely named temp folder, which keeps file tests apart. Callers
        ' delete it recursively.
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
    End Function

    <Fact>
    Public Sub Einstellungen_WerdenGespeichertUndGelesen()
        Try
            Helpers.WriteReg("GarroVexTest", "Wert 1")
            Assert.Equal("Wert 1", Helpers.GetReg("GarroVexTest", ""))
            Assert.Equal("Vorgabe", Helpers.GetReg("GarroVexTestFehlt", "Vorgabe"))
        Finally
            ' The value outlives the process, so it is removed even if an assertion fails.
            DeleteSetting(Firma, "EMIS", "GarroVexTest")
        End Try
    End Sub

    <Fact>
    Public Sub IsVerzeichnisBeschreibbar_PrueftDasVerzeichnis()
        Assert.True(Helpers.IsVerzeichnisBeschreibbar(Path.GetTempPath()))
        ' A folder that doesn't exist and an empty path both count as not writable.
        Assert.False(Helpers.IsVerzeichnisBeschreibbar(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))))
        Assert.False(Helpers.IsVerzeichnisBeschreibbar(""))
    End Sub

    <Fact>
    Public Sub FernwartungLokalAktualisieren_KopiertNurBeiAbweichenderZeit()
        Dim sVerzeichnis As String = NeuesVerzeichnis()
        Dim sServerExe As String = Path.Combine(sVerzeichnis, "server.exe")
        Dim sLokaleExe As String = Path.Combine(sVerzeichnis, "lokal.exe")
        Try
            ' With no server file, nothing is copied and nothing is thrown.
            Helpers.FernwartungLokalAktualisieren(sServerExe, sLokaleExe)
            Assert.False(File.Exists(sLokaleExe))

            File.WriteAllBytes(sServerExe, New Byte() {1})
            Helpers.FernwartungLokalAktualisieren(sServerExe, sLokaleExe)
            Assert.Equal(New Byte() {1}, File.ReadAllBytes(sLokaleExe))

            File.WriteAllBytes(sServerExe, New Byte() {2})
            ' A local copy 20 minutes older still counts as current, so content 1 stays. At 40
            ' minutes older it is replaced, so the tolerance lies between those two values.
            File.SetLastWriteTime(sLokaleExe, File.GetLastWriteTime(sServerExe).AddMinutes(-20))
            Helpers.FernwartungLokalAktualisieren(sServerExe, sLokaleExe)
            Assert.Equal(New Byte() {1}, File.ReadAllBytes(sLokaleExe))

            ' This is the first gap beyond the tolerance, so content 2 is copied.
            File.SetLastWriteTime(sLokaleExe, File.GetLastWriteTime(sServerExe).AddMinutes(-40))
            Helpers.FernwartungLokalAktualisieren(sServerExe, sLokaleExe)
            Assert.Equal(New Byte() {2}, File.ReadAllBytes(sLokaleExe))
        Finally
            Directory.Delete(sVerzeichnis, True)
        End Try
    End Sub

    <Fact>
    Public Sub ShouldUpdate_FolgtDenRegeln()
        Dim sVerzeichnis As String = NeuesVerzeichnis()
        Dim sLokaleExe As String = Path.Combine(sVerzeichnis, Helpers.FernwartungDateiname)
        Dim sDatumsdatei As String = Path.Combine(sVerzeichnis, "letztes_aenderungsdatum.txt")
        Try
            ' Without a local exe, an update is due.
            Assert.True(Helpers.ShouldUpdate(sLokaleExe, sDatumsdatei, ServerDatum))
            File.WriteAllBytes(sLokaleExe, Inhalt)
            ' With a local exe, an unknown server date (Nothing) keeps the copy. A known date with
            ' no date file forces an update.
            Assert.False(Helpers.ShouldUpdate(sLokaleExe, sDatumsdatei, Nothing))
            Assert.True(Helpers.ShouldUpdate(sLokaleExe, sDatumsdatei, ServerDatum))

            File.WriteAllText(sDatumsdatei, ServerDatum.ToString("O", CultureInfo.InvariantCulture))
            ' A date file equal to the server date means no update. A server date two minutes
            ' newer means update.
            Assert.False(Helpers.ShouldUpdate(sLokaleExe, sDatumsdatei, ServerDatum))
            Assert.True(Helpers.ShouldUpdate(sLokaleExe, sDatumsdatei, ServerDatum.AddMinutes(2)))

            File.WriteAllText(sDatumsdatei, "kein Datum")
            ' An unparseable date file is treated like a missing one.
            Assert.True(Helpers.ShouldUpdate(sLokaleExe, sDatumsdatei, ServerDatum))
        Finally
            Directory.Delete(sVerzeichnis, True)
        End Try
    End Sub

    <Fact>
    Public Sub Texte_FolgenDerSpracheDerOberflaeche()
        Dim oKultur As CultureInfo = Thread.CurrentThread.CurrentUICulture
        Try
            Thread.CurrentThread.CurrentUICulture = New CultureInfo("de-DE")
            Assert.Equal("GarroVex", Helpers.Anwendungstitel)
            Assert.Equal("Fernwartung wird geprüft...", Helpers.StatusPruefen)
            Thread.CurrentThread.CurrentUICulture = New CultureInfo("en-US")
            Assert.Equal("Lantelix Remote Support", Helpers.Anwendungstitel)
            Assert.Equal("Checking remote support...", Helpers.StatusPruefen)
        Finally
            ' Restores the thread's UI culture so later tests see the original texts.
            Thread.CurrentThread.CurrentUICulture = oKultur
        End Try
    End Sub

    <Fact>
    Public Sub FernwartungVorbereiten_KopiertVomServerpfad()
        Dim sServerpfad As String = NeuesVerzeichnis()
        File.WriteAllBytes(Path.Combine(sServerpfad, Helpers.FernwartungDateiname), Inhalt)
        ' With a server path set, preparation copies the exe from that folder and returns the
        ' local path. A Nothing status callback must be accepted.
        Helpers.WriteReg("Serverpfad", sServerpfad)
        Try
            Assert.Equal(LokaleExe, Helpers.FernwartungVorbereiten(Nothing))
            Assert.Equal(Inhalt, File.ReadAllBytes(LokaleExe))
        Finally
            DeleteSetting(Firma, "EMIS", "Serverpfad")
            Directory.Delete(sServerpfad, True)
            File.Delete(LokaleExe)
        End Try
    End Sub

    <Fact>
    Public Sub FernwartungVorbereiten_LaedtAusDemInternet()
        ' Port 0 lets the system choose a free loopback port. The port is released and then reused
        ' by the HttpListener.
        Dim oPortsuche As New Sockets.TcpListener(IPAddress.Loopback, 0)
        oPortsuche.Start()
        Dim sAdresse As String = "http://127.0.0.1:" & CType(oPortsuche.LocalEndpoint, IPEndPoint).Port & "/"
        oPortsuche.Stop()

        Dim oListener As New HttpListener()
        oListener.Prefixes.Add(sAdresse)
        oListener.Start()
        Dim nStatus As Integer = 200, nDownloads As Integer = 0
        ' Every response carries the same Last-Modified header. Only a successful GET sends and
        ' counts the body, so nDownloads shows real fetches.
        Task.Run(Sub()
                     While oListener.IsListening
                         Dim oKontext As HttpListenerContext = oListener.GetContext()
                         oKontext.Response.StatusCode = nStatus
                         oKontext.Response.AddHeader("Last-Modified", ServerDatum.ToString("R"))
                         If nStatus = 200 AndAlso oKontext.Request.HttpMethod = "GET" Then
                             nDownloads += 1
                             oKontext.Response.OutputStream.Write(Inhalt, 0, Inhalt.Length)
                         End If
                         oKontext.Response.Close()
                     End While
                 End Sub)

        Helpers.WriteReg("DownloadUrl", sAdresse & Helpers.FernwartungDateiname)
        Try
            Dim oStatus As New List(Of String)
            ' The first call downloads the file, reports exactly one status text and stores the
            ' server's Last-Modified value in the date file.
            Assert.Equal(LokaleExe, Helpers.FernwartungVorbereiten(AddressOf oStatus.Add))
            Assert.Equal(Inhalt, File.ReadAllBytes(LokaleExe))
            Assert.Equal({Helpers.StatusHerunterladen}, oStatus)
            Assert.Equal(ServerDatum, DateTimeOffset.Parse(File.ReadAllText(Datumsdatei), CultureInfo.InvariantCulture))

            Assert.Equal(LokaleExe, Helpers.FernwartungVorbereiten(Nothing))
            ' With Last-Modified unchanged, the second call must not fetch the body again.
            Assert.Equal(1, nDownloads)

            File.Delete(LokaleExe)
            File.Delete(Datumsdatei)
            nStatus = 404
            ' After a 404 with no local copy, the result is an empty string. No file or partial
            ' download starting with the exe name may remain.
            Assert.Equal("", Helpers.FernwartungVorbereiten(Nothing))
            Assert.Empty(Directory.GetFiles(FernwartungVerzeichnis, Helpers.FernwartungDateiname & "*"))
        Finally
            oListener.Close()
            DeleteSetting(Firma, "EMIS", "DownloadUrl")
            File.Delete(LokaleExe)
            File.Delete(Datumsdatei)
        End Try
    End Sub

    <Fact>
    Public Sub StarteFernwartung_StartetDieKopieImTempOrdner()
        Dim sLog As String = Path.Combine(Path.GetTempPath(), "garrovex-qs.log")
        File.Delete(sLog)
        Try
            ' The stub writes its log beside the exe it runs from. A log in the temp folder
            ' therefore proves the exe was copied there and started from there.
            Assert.True(Helpers.StarteFernwartung(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Helpers.FernwartungDateiname)))
            Dim dBis As DateTime = DateTime.Now.AddSeconds(10)
            ' The started process runs on its own, so the test polls for up to 10 seconds.
            While Not File.Exists(sLog) AndAlso DateTime.Now < dBis
                Thread.Sleep(100)
            End While
            Assert.True(File.Exists(sLog))

            ' An empty path or a missing exe yields False.
            Assert.False(Helpers.StarteFernwartung(""))
            Assert.False(Helpers.StarteFernwartung(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".exe")))
        Finally
            File.Delete(sLog)
            ' Removes the copy that the start left in the temp folder.
            File.Delete(Path.Combine(Path.GetTempPath(), Helpers.FernwartungDateiname))
        End Try
    End Sub
End Class
