Imports System.Net
Imports Microsoft.Win32
Imports System.Globalization
Imports System.Windows
Imports System.IO
Imports System.Security.Principal


''' <summary>
''' Finds, refreshes and starts a remote support executable, using either a copy on a configured
''' server share or a download from the web. FernwartungVorbereiten reads the server path from the
''' per-user settings store. If the file exists on the share, it mirrors that file into a per-user
''' application data folder, or uses it in place when that folder is not writable. Otherwise
''' InternetFernwartungVorbereiten compares the HTTP Last-Modified date with a date stored in a side
''' file to decide whether to download again. The path that comes back is meant for
''' StarteFernwartung, which copies the file to the temp folder and starts it, elevated when the
''' user is an administrator. Most methods swallow errors and report them only as empty strings,
''' False or untouched files.
''' </summary>
Public Class Helpers
    Public Const FernwartungDateiname As String = "garrovex-qs.exe"
    Private Const DownloadUrl As String = "https://downloads.example/ftp/Fernwartung/garrovex-qs.exe"

    Public Shared ReadOnly Property Anwendungstitel As String
        Get
            Return LokalisierterText("GarroVex", "Lantelix Remote Support")
        End Get
    End Property

    Public Shared ReadOnly Property StatusPruefen As String
        Get
            Return LokalisierterText("Fernwartung wird geprüft...", "Checking remote support...")
        End Get
    End Property

    Public Shared ReadOnly Property StatusHerunterladen As String
        Get
            Return LokalisierterText("Fernwartung wird heruntergeladen...", "Downloading remote support...")
        End Get
    End Property


    ''' <summary>
    ''' Returns the German text only when the UI culture's two-letter language is "de". Every other
    ''' language, and any exception while reading the culture, gives the English text.
    ''' </summary>
    Private Shared Function LokalisierterText(sDeutsch As String, sEnglisch As String) As String
        Try
            If String.Equals(CultureInfo.CurrentUICulture.TwoLetterISOLanguageName, "de", StringComparison.OrdinalIgnoreCase) Then
                Return sDeutsch
            End If
        Catch ex As Exception
        End Try

        Return sEnglisch
    End Function

    ''' <summary>
    ''' Reads from the per-user Visual Basic settings store under a fixed application and section.
    ''' If GetSetting raises an error, the assignment is skipped and the value is set to "" rather
    ''' than DefaultVal. Callers therefore test the result with IsNullOrWhiteSpace.
    ''' </summary>
    Public Shared Function GetReg(Key As String, DefaultVal As String) As String
        On Error Resume Next
        Dim sWert As String = GetSetting("Lantelix EDV - Dienstleistungen", "EMIS", Key, DefaultVal)
        If sWert Is Nothing Then sWert = ""
        GetReg = sWert
    End Function

    ''' <summary>
    ''' Writes to the same application and section that GetReg reads, so values stored here are
    ''' returned there; errors are ignored.
    ''' </summary>
    Public Shared Sub WriteReg(Key As String, sWert As String)
        On Error Resume Next
        SaveSetting("Lantelix EDV - Dienstleistungen", "EMIS", Key, sWert)
    End Sub

    ''' <summary>
    ''' Looks for the built-in Administrators group SID among the current token's claims. Any
    ''' exception yields False.
    ''' </summary>
    Public Shared Function IsCurrentUserInAdminGroup() As Boolean
        Try
            Dim oIdentity As WindowsIdentity = WindowsIdentity.GetCurrent()
            Dim oWindowsPrincipal As New WindowsPrincipal(oIdentity)
            Return (oWindowsPrincipal.Claims.FirstOrDefault(Function(c) c.Value = "S-1-5-32-544") IsNot Nothing)
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' A blank or missing directory returns False without touching the disk; otherwise a uniquely
    ''' named probe file is created and deleted.
    ''' </summary>
    Public Shared Function IsVerzeichnisBeschreibbar(sVerzeichnis As String) As Boolean
        Dim sTestdatei As String = ""

        Try
            If String.IsNullOrWhiteSpace(sVerzeichnis) OrElse Not Directory.Exists(sVerzeichnis) Then
                Return False
            End If

            sTestdatei = Path.Combine(sVerzeichnis, ".garrovex-" & Guid.NewGuid().ToString("N") & ".tmp")
            Using oStream As FileStream = File.Create(sTestdatei)
                'Nur das Anlegen einer Datei ist ausreichend, um eine Schreibberechtigung zu prüfen.
            End Using

            File.Delete(sTestdatei)
            Return True
        Catch
        Finally
            ' Runs in both outcomes, removing the probe file when creation succeeded but the
            ' earlier delete threw.
            Try
                If Not String.IsNullOrWhiteSpace(sTestdatei) AndAlso File.Exists(sTestdatei) Then
                    File.Delete(sTestdatei)
                End If
            Catch
            End Try
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Copies when the local file is missing or the two write times differ by more than 30 minutes
    ''' in either direction. Example: server at 10:00 and local at 10:20 gives 20 minutes, so no
    ''' copy; local at 9:00 gives 60 minutes, so it copies. A missing server file returns silently.
    ''' </summary>
    Public Shared Sub FernwartungLokalAktualisieren(sServerExe As String, sLokaleExe As String)
        Try
            If Not File.Exists(sServerExe) Then Return

            Dim bSollAktualisiert As Boolean = Not File.Exists(sLokaleExe)
            If Not bSollAktualisiert Then
                Dim oLocalInfo As New FileInfo(sLokaleExe)
                Dim oServerInfo As New FileInfo(sServerExe)
                If Math.Abs((oServerInfo.LastWriteTime - oLocalInfo.LastWriteTime).TotalMinutes) > 30 Then
                    bSollAktualisiert = True
                End If
            End If

            If Not bSollAktualisiert Then Return

            ' File.Copy without the overwrite flag throws when the target exists, so the old copy
            ' is deleted first. If the copy then fails, no local file is left.
            If File.Exists(sLokaleExe) Then File.Delete(sLokaleExe)
            File.Copy(sServerExe, sLokaleExe)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function FernwartungVorbereiten(statusAktualisieren As Action(Of String)) As String
        Dim sServerpfad As String = GetReg("Serverpfad", "")
        Dim sServerExe As String = Path.Combine(sServerpfad, FernwartungDateiname)
        ' A blank setting would make Path.Combine produce a bare file name relative to the current
        ' directory, so blank settings go to the web path.
        If String.IsNullOrWhiteSpace(sServerpfad) OrElse Not File.Exists(sServerExe) Then
            Return InternetFernwartungVorbereiten(statusAktualisieren)
        End If

        Dim sVerzeichnis As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "emis", "Fernwartung")
        Try
            Directory.CreateDirectory(sVerzeichnis)
        Catch ex As Exception
        End Try
        ' An unwritable cache folder makes the caller run the share copy directly.
        If Not IsVerzeichnisBeschreibbar(sVerzeichnis) Then Return sServerExe

        Dim sLokaleExe As String = Path.Combine(sVerzeichnis, FernwartungDateiname)
        FernwartungLokalAktualisieren(sServerExe, sLokaleExe)
        Return sLokaleExe
    End Function

    Public Shared Function InternetFernwartungVorbereiten(statusAktualisieren As Action(Of String)) As String
        Try
            ' This setting is process-wide and affects every later ServicePointManager-based
            ' request in the process.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls13

            Dim sVerzeichnis As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "emis", "Fernwartung")
            Directory.CreateDirectory(sVerzeichnis)

            Dim sLokaleExe As String = Path.Combine(sVerzeichnis, FernwartungDateiname)
            Dim sDatumsdatei As String = Path.Combine(sVerzeichnis, "letztes_aenderungsdatum.txt")
            ' The settings value "DownloadUrl" overrides the built-in URL.
            Dim sDownloadUrl As String = GetReg("DownloadUrl", DownloadUrl)
            Dim serverDatum As Nullable(Of DateTimeOffset) = GetLastModifiedDate(sDownloadUrl)

            If ShouldUpdate(sLokaleExe, sDatumsdatei, serverDatum) Then
                statusAktualisieren?.Invoke(StatusHerunterladen)
                ' The date file is written only after a successful download with a known server
                ' date. A server that sends no Last-Modified header therefore never refreshes an
                ' existing executable.
                If Download(sDownloadUrl, sLokaleExe) AndAlso serverDatum.HasValue Then
                    Try
                        File.WriteAllText(sDatumsdatei, serverDatum.Value.ToString("O", CultureInfo.InvariantCulture))
                    Catch ex As Exception
                    End Try
                End If
            End If

            ' A failed download still returns an older executable if one exists; "" means no
            ' executable at all.
            If File.Exists(sLokaleExe) Then Return sLokaleExe
        Catch ex As Exception
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Sends a HEAD request with 15-second timeouts and follows redirects. It parses the header as
    ''' RFC 1123 first and then with a lenient parse. It returns Nothing for a missing header, an
    ''' unparsable header or any error.
    ''' </summary>
    Public Shared Function GetLastModifiedDate(sUrl As String) As Nullable(Of DateTimeOffset)
        Try
            Dim oRequest As HttpWebRequest = CType(WebRequest.Create(sUrl), HttpWebRequest)
            oRequest.Method = "HEAD"
            oRequest.Timeout = 15000
            oRequest.ReadWriteTimeout = 15000
            oRequest.AllowAutoRedirect = True

            Using oResponse As HttpWebResponse = CType(oRequest.GetResponse(), HttpWebResponse)
                Dim sLastModified As String = oResponse.Headers(HttpResponseHeader.LastModified)
                If String.IsNullOrWhiteSpace(sLastModified) Then Return Nothing

                Dim serverDatum As DateTimeOffset
                If DateTimeOffset.TryParseExact(sLastModified, "R", CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, serverDatum) Then
                    Return serverDatum
                End If

                If DateTimeOffset.TryParse(sLastModified, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, serverDatum) Then
                    Return serverDatum
                End If
            End Using
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' The checks run in this order: no executable means True; unknown server date means False,
    ''' keeping the current file; a missing, blank or unparsable date file means True. Otherwise it
    ''' returns True only for a gap of more than one minute. Example: stored 12:00:00Z and server
    ''' 12:00:45Z differ by 0.75 minutes, giving False. Exceptions give True.
    ''' </summary>
    Public Shared Function ShouldUpdate(sLokaleExe As String, sDatumsdatei As String, serverDatum As Nullable(Of DateTimeOffset)) As Boolean
        Try
            If Not File.Exists(sLokaleExe) Then Return True
            If Not serverDatum.HasValue Then Return False
            If Not File.Exists(sDatumsdatei) Then Return True

            Dim sLetzterDatum As String = File.ReadAllText(sDatumsdatei).Trim()
            If String.IsNullOrWhiteSpace(sLetzterDatum) Then Return True

            Dim letzterDatum As DateTimeOffset
            If Not DateTimeOffset.TryParseExact(sLetzterDatum, "O", CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, letzterDatum) Then
                Return True
            End If

            Return Math.Abs((serverDatum.Value - letzterDatum).TotalMinutes) > 1
        Catch ex As Exception
        End Try

        Return True
    End Function

    Public Shared Function Download(sUrl As String, sZielpfad As String) As Boolean
        Dim sTempPfad As String = ""

        Try
            Dim sVerzeichnis As String = Path.GetDirectoryName(sZielpfad)
            Directory.CreateDirectory(sVerzeichnis)

            ' The download goes to a unique temp file beside the target, so a partial download
            ' never sits under the target name.
            sTempPfad = Path.Combine(sVerzeichnis, Path.GetFileName(sZielpfad) & "." & Guid.NewGuid().ToString("N") & ".tmp")
            Using oWebClient As New WebClient()
                oWebClient.DownloadFile(sUrl, sTempPfad)
            End Using

            If File.Exists(sZielpfad) Then File.Delete(sZielpfad)
            File.Move(sTempPfad, sZielpfad)
            Return True
        Catch ex As Exception
        Finally
            ' Removes the temp file when the download or the move failed.
            Try
                If Not String.IsNullOrWhiteSpace(sTempPfad) AndAlso File.Exists(sTempPfad) Then
                    File.Delete(sTempPfad)
                End If
            Catch ex As Exception
            End Try
        End Try

        Return False
    End Function

    Public Shared Function StarteFernwartung(sPfad As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(sPfad) OrElse Not File.Exists(sPfad) Then Return False

            Try
                ' Starts a copy in the temp folder under the same file name unless the path
                ' already points there. If the copy fails, the original path is started instead.
                Dim sStartpfad As String = Path.Combine(Path.GetTempPath(), Path.GetFileName(sPfad))
                If Not String.Equals(Path.GetFullPath(sPfad), Path.GetFullPath(sStartpfad), StringComparison.OrdinalIgnoreCase) Then
                    If File.Exists(sStartpfad) Then File.Delete(sStartpfad)
                    File.Copy(sPfad, sStartpfad)
                    sPfad = sStartpfad
                End If
            Catch ex As Exception
            End Try

            ' Administrators get a shell "runas" start, which can show a UAC prompt. If that
            ' throws, for example because the prompt was cancelled, the file is started again
            ' without the verb.
            If IsCurrentUserInAdminGroup() Then
                Dim oProcessStartInfo As New ProcessStartInfo() With {
                    .FileName = sPfad,
                    .UseShellExecute = True,
                    .Verb = "runas"
                }
                Try
                    Process.Start(oProcessStartInfo)
                Catch ex As Exception
                    Process.Start(sPfad)
                End Try
            Else
                Process.Start(sPfad)
            End If

            ' True means only that Process.Start did not throw, not that the program ran
            ' successfully.
            Return True
        Catch ex As Exception
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Tells the user to download the tool manually. Any failure to show the box is ignored.
    ''' </summary>
    Public Shared Sub ZeigeDownloadHinweis()
        Try
            MessageBox.Show(LokalisierterText("Die GarroVex konnte nicht gestartet werden. Bitte laden Sie die Fernwartung manuell von https://downloads.example herunter.", "Lantelix Remote Support could not be started. Please download the remote support software manually from https://downloads.example."), Anwendungstitel, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
        End Try
    End Sub
End Class
