Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text

''' <summary>
''' Tests the help window and the update check through the program's own forms, calling their
''' handlers by name; the update tests run a separate release-server process over a temporary
''' releases folder.
''' </summary>
Public Class HelpAndUpdateTests
    Inherits ProgramTest

    ''' <summary>
    ''' Each subfolder made by Release is one tag; StartReleaseServer passes this folder to the
    ''' server, and deleting it leaves the server with no release to serve.
    ''' </summary>
    Private ReadOnly releases As String = Path.Combine(work, "releases")
    Private server As Process

    ''' <summary>
    ''' The server is killed here so that a test which fails before its end does not leave it
    ''' running; HasExited is checked because EqualRelease404AndServerDownEachGiveTheirMessage kills
    ''' it itself.
    ''' </summary>
    Public Overrides Sub Dispose()
        If server IsNot Nothing AndAlso Not server.HasExited Then server.Kill()
        MyBase.Dispose()
    End Sub

    ' ---------------------------------------------------------------- Help

    <Fact>
    Public Sub HelpListsShippedTopicsShowsTextSearchesAndWalksHits()
        ' "es" has no folder of its own: the code's fallback serves Docs/it to it.
        settings.UILanguage = "es"
        ' With UILanguage "es" the window shows the eight Italian topics, and the first one
        ' carries the Italian title asserted below.
        Using help As New FormHelp()
            ' Answering returns the windows that opened while the call ran, so an empty result
            ' means showing help raised no message box.
            Assert.Empty(Answering(AddressOf help.Show))
            Application.DoEvents()
            Dim list = Field(Of ListBox)(help, "lstTopics")
            Dim content = Field(Of RichTextBox)(help, "txtContent")
            Dim search = Field(Of TextBox)(help, "txtSearch")
            Assert.Equal(8, list.Items.Count)
            Assert.True(content.Left >= list.Right, "the text box lies under the topic list")
            Assert.Equal("Registrare ed esportare", list.Items(0).ToString())
            Assert.Contains("Ctrl+R", content.Text)

            ' Enter in the search box: title hits first, then text hits; F3 / Shift+F3 walk them.
            search.Text = "sottofondo"
            ' The handler is called directly with an Enter key; the first hit, a title match, is
            ' selected and its text is loaded, as the Ctrl+B check shows.
            Run(help, "TxtSearch_KeyDown", search, New KeyEventArgs(Keys.Enter))
            Assert.Equal("Musica di sottofondo", list.SelectedItem.ToString())
            Assert.Contains("Ctrl+B", content.Text)
            ' Here the second hit is the saving-formats topic, found by its text; Shift+F3 then
            ' steps back to the first hit.
            Run(help, "FormHelp_KeyDown", help, New KeyEventArgs(Keys.F3))
            Assert.Equal("Formati e modalità di salvataggio", list.SelectedItem.ToString())
            Run(help, "FormHelp_KeyDown", help, New KeyEventArgs(Keys.F3 Or Keys.Shift))
            Assert.Equal("Musica di sottofondo", list.SelectedItem.ToString())

            search.Text = "recupera"
            ' The search button gives the same first-hit selection as Enter, and it is called with
            ' a null sender.
            Run(help, "BtnSearch_Click", Nothing, EventArgs.Empty)
            Assert.Equal("Recupero dopo un arresto", list.SelectedItem.ToString())

            ' Escape hides the window, so Visible turns False while the Using block still owns it.
            Run(help, "FormHelp_KeyDown", help, New KeyEventArgs(Keys.Escape))
            Assert.False(help.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub HelpSearchWithoutHitSaysNoResultsAndF3StaysPut()
        settings.UILanguage = "it"
        Using help As New FormHelp()
            Assert.Empty(Answering(AddressOf help.Show))
            Application.DoEvents()
            Dim list = Field(Of ListBox)(help, "lstTopics")
            ' A selection is made first so the test can tell that neither the failed search nor F3
            ' moves it.
            list.SelectedIndex = 3
            Field(Of TextBox)(help, "txtSearch").Text = "zzqqxx"
            ' The only window the failed search opens is the message box with the Help_NoResults
            ' text.
            Dim said = Answering(Sub() Run(help, "BtnSearch_Click", Nothing, EventArgs.Empty))
            Assert.Equal({Localization.T("Help_NoResults")}, said.Select(AddressOf BoxText))
            ' With no hits stored, F3 has nothing to walk to and index 3 stays selected.
            Run(help, "FormHelp_KeyDown", help, New KeyEventArgs(Keys.F3))
            Assert.Equal(3, list.SelectedIndex)
        End Using
    End Sub

    <Fact>
    Public Sub LanguageSwitchReloadsIndexOfNewLanguage()
        ' Docs/en is written into the test output folder, where the help window finds its
        ' documents; the Finally removes it so other tests see the Italian fallback again.
        Dim enFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Docs", "en")
        Try
            Directory.CreateDirectory(enFolder)
            ' One index line with semicolon-separated fields: order 10, an id, the text file, and
            ' the title shown in the list.
            File.WriteAllText(Path.Combine(enFolder, "index.hidx"), "10;registrazione;rec.txt;Recording" & vbLf)
            File.WriteAllText(Path.Combine(enFolder, "rec.txt"), "Press Ctrl+R.")
            settings.UILanguage = "it"
            Using help As New FormHelp()
                Assert.Empty(Answering(AddressOf help.Show))
                Application.DoEvents()
                Dim list = Field(Of ListBox)(help, "lstTopics")
                Assert.Equal(8, list.Items.Count)

                settings.UILanguage = "en"
                ' OnLanguageChanged reloads the index of the new language, so the eight Italian
                ' topics give way to the single English one, whose text is then shown.
                help.OnLanguageChanged()
                Assert.Equal({"Recording"}, list.Items.Cast(Of Object).Select(Function(x) x.ToString()).ToArray())
                Assert.Equal("Press Ctrl+R.", Field(Of RichTextBox)(help, "txtContent").Text)
            End Using
        Finally
            Directory.Delete(enFolder, True)
        End Try
    End Sub

    <Fact>
    Public Sub IndexSkipsCommentsShortLinesMissingFilesAndRepeatedIdsAndSortsByOrder()
        For Each name In {"a.txt", "b.txt", "c.txt"}
            File.WriteAllText(Path.Combine(work, name), name)
        Next
        ' Traced line by line: the # line and the empty line are skipped; Second keeps only its
        ' first four fields; the three-field line is dropped; the line naming a missing file is
        ' dropped; id A repeats a and is dropped, so ids compare without case; and the line whose
        ' order is x is kept and sorts ahead of order 5.
        File.WriteAllText(Path.Combine(work, "index.hidx"), String.Join(vbLf,
            "# 5;x;a.txt;Commented",
            "",
            "20;b;b.txt;Second;extra;ignored",
            "5;a;a.txt;First",
            "7;short;a.txt",
            "8;gone;missing.txt;Missing",
            "9;A;c.txt;Same id again",
            "x;c;c.txt;Order not a number"), Encoding.UTF8)
        Using help As New FormHelp()
            ' LoadIndex and PopulateTopicsList are called without showing the form, and the files
            ' named in the index were written beside it.
            Run(help, "LoadIndex", Path.Combine(work, "index.hidx"))
            Run(help, "PopulateTopicsList")
            Dim list = Field(Of ListBox)(help, "lstTopics")
            Assert.Equal({"Order not a number", "First", "Second"},
                         list.Items.Cast(Of Object).Select(Function(x) x.ToString()).ToArray())
        End Using
    End Sub

    ' ---------------------------------------------------------------- Update check

    <Fact>
    Public Sub NewerReleaseOpensDialogAndYesUnpacksZipBesideExe()
        ' The body goes into release.json unescaped, so the two characters \n become a JSON
        ' newline escape; the dialog must show the notes with the heading marks and the bold stars
        ' removed.
        Dim zip = Release("v1.6.0", "## Novità\n- **Monitor** più stabile")
        Dim updateDir = Path.Combine(Application.StartupPath, "dorralix_update_temp")
        Dim updateBat = Path.Combine(Application.StartupPath, "update.bat")
        Dim form = NewForm()
        StartReleaseServer()
        Dim shown As New List(Of String)
        Try
            ' Two windows are expected: the update dialog and then the message that the install
            ' script could not start; any other window is closed unanswered.
            Dim opened = CheckForUpdates(form, 2,
                Sub(f)
                    If TypeOf f IsNot FormUpdateAvailable Then CloseIt(f) : Return
                    shown.Add(Field(Of Label)(f, "lblTitle").Text)
                    shown.Add(Field(Of Label)(f, "lblInfo").Text)
                    shown.Add(Field(Of TextBox)(f, "txtReleaseNotes").Text)
                    ' Yes starts the download and the unpacking checked below.
                    Run(f, "BtnYes_Click", Nothing, EventArgs.Empty)
                End Sub)

            ' The title carries the version without the leading v of the tag.
            Assert.Equal(Localization.T("Update_NewVersionTitle", "1.6.0"), shown(0))
            ' The info line joins the publish date from release.json, as day/month/year, with the
            ' zip's size in MiB to two decimals, taken from the file the server serves.
            Assert.Equal(Localization.T("Update_InfoText", New Date(2025, 3, 1).ToString("dd/MM/yyyy"), (New FileInfo(zip).Length / 1024 / 1024).ToString("F2")), shown(1))
            Assert.Equal("Novità" & vbLf & "- Monitor più stabile", shown(2))
            ' Downloaded and unpacked beside the exe, with the Windows script that copies it over.
            Assert.Equal("update payload 1.6.0" & vbLf, File.ReadAllText(Path.Combine(updateDir, "NEWS.txt")))
            Assert.True(File.Exists(Path.Combine(updateDir, "update.zip")))
            ' Only the script's xcopy line is checked, which copies everything from the update
            ' folder.
            Assert.Contains("xcopy /s /y ""dorralix_update_temp\*.*""", File.ReadAllText(updateBat))
            ' Here a .bat cannot start: the code's own catch says so.
            Assert.StartsWith(Localization.T("Update_InstallError", ChrW(1)).Split(ChrW(1))(0), BoxText(opened(1)))
        Finally
            If Directory.Exists(updateDir) Then Directory.Delete(updateDir, True)
            If File.Exists(updateBat) Then File.Delete(updateBat)
        End Try
    End Sub

    <Fact>
    Public Sub EqualRelease404AndServerDownEachGiveTheirMessage()
        ' CURRENT_VERSION is read by reflection so that the only release on the server has exactly
        ' the running version, which must not count as newer.
        Release("v" & CStr(GetType(GitHubUpdater).GetField("CURRENT_VERSION", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)), "")
        Dim form = NewForm()
        StartReleaseServer()
        Assert.Equal({Localization.T("Update_AlreadyLatest")}, CheckForUpdates(form, 1).Select(AddressOf BoxText))
        ' With the releases folder gone the server has no latest release (a 404, as the test name
        ' says), and the check reports that no update is available.
        Directory.Delete(releases, True)
        Assert.Equal({Localization.T("Update_NoUpdateAvailable")}, CheckForUpdates(form, 1).Select(AddressOf BoxText))
        ' WaitForExit makes sure the port is closed before the next check, so the request cannot
        ' connect and the check-error message appears, matched by its text before the placeholder.
        server.Kill()
        server.WaitForExit()
        Dim said = BoxText(Assert.Single(CheckForUpdates(form, 1)))
        Assert.StartsWith(Localization.T("Update_CheckError", ChrW(1)).Split(ChrW(1))(0), said)
    End Sub

    <Fact>
    Public Sub VersionsCompareNumericallyPartByPart()
        Dim updater As New GitHubUpdater()
        Dim newer = Function(remote As String, current As String) CBool(Run(updater, "IsNewerVersion", remote, current))
        Assert.True(newer("1.10.0", "1.9.9"))
        Assert.True(newer("1.6", "1.5.6"))
        Assert.True(newer("1.5.6.1", "1.5.6"))
        Assert.False(newer("1.5.6", "1.5.6"))
        Assert.False(newer("1.5.5.9", "1.5.6"))
        Assert.False(newer("1.6-beta", "1.5.6"))
    End Sub

    ''' <summary>A release whose assets hold no zip is no release (the stand-in server lists zips only).</summary>
    <Fact>
    Public Sub ReleaseJsonWithoutZipAssetGivesNoRelease()
        Dim noZip = "{""tag_name"":""v9.0"",""body"":"""",""published_at"":""2025-01-01T00:00:00Z"",""assets"":[{""name"":""setup.exe"",""browser_download_url"":""http://x/setup.exe"",""size"":1}]}"
        Assert.Null(Run(New GitHubUpdater(), "ParseGitHubRelease", noZip))
    End Sub

    ' ---------------------------------------------------------------- helpers

    ''' <summary>
    ''' A release folder for the server: release.json, published 1 March 2025, and a zip holding
    ''' NEWS.txt ("update payload 1.6.0\n"). Returns the zip.
    ''' </summary>
    Private Function Release(tag As String, body As String) As String
        ' CreateDirectory also makes the releases folder when it is missing, and it returns the
        ' tag folder's full path.
        Dim folder = Directory.CreateDirectory(Path.Combine(releases, tag)).FullName
        ' The doubled braces give literal JSON braces; tag and body are spliced in raw, so a body
        ' must already be valid JSON string content.
        File.WriteAllText(Path.Combine(folder, "release.json"), $"{{""tag_name"": ""{tag}"", ""body"": ""{body}"", ""published_at"": ""2025-03-01T10:00:00Z""}}")
        Dim zip = Path.Combine(folder, "MiriLor.zip")
        File.WriteAllBytes(zip, Convert.FromBase64String(
            "UEsDBBQAAAAAAABQYVpbCSw+FQAAABUAAAAIAAAATkVXUy50eHR1cGRhdGUgcGF5bG9hZCAxLjYuMApQSwECFAMUAAAAAAAAUGFaWwksPhUAAAAVAAAACAAAAAAAAAAAAAAAgAEAAAAATkVXUy50eHRQSwUGAAAAAAEAAQA2AAAAOwAAAAAA"))
        Return zip
    End Function

    ''' <summary>Starts stubs/ReleaseServer on a free loopback port over the releases folder and points the update check at it.</summary>
    Private Sub StartReleaseServer()
        ' Listening on port 0 lets the system pick a free loopback port, which is read and then
        ' released at once so the server can bind it.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        ' The server executable is taken from the first build output found anywhere under its bin
        ' folder.
        Dim exe = Directory.GetFiles(Path.Combine(RepoRoot(), "stubs", "ReleaseServer", "bin"), "ReleaseServer.exe", SearchOption.AllDirectories).First()
        ' The server runs under mono with the port and the releases folder as arguments; standard
        ' output is redirected so its first line can be awaited.
        server = Process.Start(New ProcessStartInfo("mono", $"""{exe}"" {port} ""{releases}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        server.StandardOutput.ReadLine()   ' "Release server on ...": it listens
        ' The URL keeps the shape of GitHub's API path for the latest release but points at the
        ' local server.
        settings.LatestReleaseUrl = $"http://127.0.0.1:{port}/repos/example-dev/MiriLor/releases/latest"
    End Sub

    ''' <summary>
    ''' Menu -> Check for updates. The check goes on in the background; messages are pumped until
    ''' count windows it opened have been answered (default CloseIt). Returns them.
    ''' </summary>
    Private Shared Function CheckForUpdates(form As Form1, count As Integer, Optional answer As Action(Of Form) = Nothing) As List(Of Form)
        ' answered is shared by the two lambdas: the window handler counts each window it answers,
        ' and Pump keeps pumping messages, with 20000 as its limit, until the count is reached.
        Dim answered = 0
        Return Answering(Sub()
                             Field(Of ToolStripMenuItem)(form, "miCheckUpdates").PerformClick()
                             Pump(20000, Function() answered = count)
                         End Sub,
                         Sub(f)
                             answered += 1
                             ' Without an answer action, each window is simply closed.
                             If answer Is Nothing Then CloseIt(f) Else answer(f)
                         End Sub)
    End Function

End Class
