Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text

Public Class HelpAndUpdateTests
    Implements IDisposable

    Private Shared ReadOnly Property Settings As Global.MiriLor.My.MySettings
        Get
            Return Global.MiriLor.My.MySettings.Default
        End Get
    End Property

    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static

    ' The help tests pick the UI language; each test gives back the one it found.
    Private ReadOnly uiLanguageBefore As String = Settings.UILanguage

    Public Sub Dispose() Implements IDisposable.Dispose
        Settings.UILanguage = uiLanguageBefore
    End Sub

    ' ---------------------------------------------------------------- Help

    <Fact>
    Public Sub HelpListsShippedTopicsShowsTextSearchesAndWalksHits()
        ' "es" has no folder of its own: the code's fallback serves Docs/it to it.
        Settings.UILanguage = "es"
        Using help As New FormHelp()
            Assert.Empty(AnsweringDialogs(AddressOf help.Show))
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
            Run(help, "TxtSearch_KeyDown", search, New KeyEventArgs(Keys.Enter))
            Assert.Equal("Musica di sottofondo", list.SelectedItem.ToString())
            Assert.Contains("Ctrl+B", content.Text)
            Run(help, "FormHelp_KeyDown", help, New KeyEventArgs(Keys.F3))
            Assert.Equal("Formati e modalità di salvataggio", list.SelectedItem.ToString())
            Run(help, "FormHelp_KeyDown", help, New KeyEventArgs(Keys.F3 Or Keys.Shift))
            Assert.Equal("Musica di sottofondo", list.SelectedItem.ToString())

            search.Text = "recupera"
            Run(help, "BtnSearch_Click", Nothing, EventArgs.Empty)
            Assert.Equal("Recupero dopo un arresto", list.SelectedItem.ToString())

            Run(help, "FormHelp_KeyDown", help, New KeyEventArgs(Keys.Escape))
            Assert.False(help.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub HelpSearchWithoutHitSaysNoResultsAndF3StaysPut()
        Settings.UILanguage = "it"
        Using help As New FormHelp()
            Assert.Empty(AnsweringDialogs(AddressOf help.Show))
            Application.DoEvents()
            Dim list = Field(Of ListBox)(help, "lstTopics")
            list.SelectedIndex = 3
            Field(Of TextBox)(help, "txtSearch").Text = "zzqqxx"
            Dim said = AnsweringDialogs(Sub() Run(help, "BtnSearch_Click", Nothing, EventArgs.Empty))
            Assert.Equal({Localization.T("Help_NoResults")}, said.ToArray())
            Run(help, "FormHelp_KeyDown", help, New KeyEventArgs(Keys.F3))
            Assert.Equal(3, list.SelectedIndex)
        End Using
    End Sub

    <Fact>
    Public Sub LanguageSwitchReloadsIndexOfNewLanguage()
        Dim enFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Docs", "en")
        Try
            Directory.CreateDirectory(enFolder)
            File.WriteAllText(Path.Combine(enFolder, "index.hidx"), "10;registrazione;rec.txt;Recording" & vbLf)
            File.WriteAllText(Path.Combine(enFolder, "rec.txt"), "Press Ctrl+R.")
            Settings.UILanguage = "it"
            Using help As New FormHelp()
                Assert.Empty(AnsweringDialogs(AddressOf help.Show))
                Application.DoEvents()
                Dim list = Field(Of ListBox)(help, "lstTopics")
                Assert.Equal(8, list.Items.Count)

                Settings.UILanguage = "en"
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
        Dim dir = Path.Combine(Path.GetTempPath(), "help-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            For Each name In {"a.txt", "b.txt", "c.txt"}
                File.WriteAllText(Path.Combine(dir, name), name)
            Next
            File.WriteAllText(Path.Combine(dir, "index.hidx"), String.Join(vbLf,
                "# 5;x;a.txt;Commented",
                "",
                "20;b;b.txt;Second;extra;ignored",
                "5;a;a.txt;First",
                "7;short;a.txt",
                "8;gone;missing.txt;Missing",
                "9;A;c.txt;Same id again",
                "x;c;c.txt;Order not a number"), Encoding.UTF8)
            Using help As New FormHelp()
                Run(help, "LoadIndex", Path.Combine(dir, "index.hidx"))
                Run(help, "PopulateTopicsList")
                Dim list = Field(Of ListBox)(help, "lstTopics")
                Assert.Equal({"Order not a number", "First", "Second"},
                             list.Items.Cast(Of Object).Select(Function(x) x.ToString()).ToArray())
            End Using
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    ' ---------------------------------------------------------------- Update check

    <Fact>
    Public Sub NewerReleaseOpensDialogAndYesUnpacksZipBesideExe()
        Dim zip = Convert.FromBase64String(NewsZipBase64)
        Dim release = ReleaseJson("v1.6.0", "## Novità" & "\n" & "- **Monitor** più stabile", "2025-03-01T10:00:00Z", "{0}/MiriLor-1.6.0.zip", 1572864)
        Dim updateDir = Path.Combine(Application.StartupPath, "dorralix_update_temp")
        Dim updateBat = Path.Combine(Application.StartupPath, "update.bat")
        Using server As New LocalServer(release, zip), owner As New Form()
            owner.Show()
            Dim shown As New List(Of String)
            Try
                Dim said = AnsweringDialogs(
                    Sub() RunCheck(server.LatestUrl, owner),
                    Function(f)
                        If TypeOf f IsNot FormUpdateAvailable Then Return False
                        shown.Add(Field(Of Label)(f, "lblTitle").Text)
                        shown.Add(Field(Of Label)(f, "lblInfo").Text)
                        shown.Add(Field(Of TextBox)(f, "txtReleaseNotes").Text)
                        Run(f, "BtnYes_Click", Nothing, EventArgs.Empty)
                        Return True
                    End Function)

                Assert.Equal(Localization.T("Update_NewVersionTitle", "1.6.0"), shown(0))
                Assert.Equal(Localization.T("Update_InfoText", New Date(2025, 3, 1).ToString("dd/MM/yyyy"), (1.5).ToString("F2")), shown(1))
                Assert.Equal("Novità" & vbLf & "- Monitor più stabile", shown(2))
                ' Downloaded and unpacked beside the exe, with the Windows script that copies it over.
                Assert.Equal("update payload 1.6.0" & vbLf, File.ReadAllText(Path.Combine(updateDir, "NEWS.txt")))
                Assert.True(File.Exists(Path.Combine(updateDir, "update.zip")))
                Assert.Contains("xcopy /s /y ""dorralix_update_temp\*.*""", File.ReadAllText(updateBat))
                ' Here a .bat cannot start: the code's own catch says so.
                Assert.Single(said)
                Assert.StartsWith(Localization.T("Update_InstallError", ChrW(1)).Split(ChrW(1))(0), said(0))
            Finally
                If Directory.Exists(updateDir) Then Directory.Delete(updateDir, True)
                If File.Exists(updateBat) Then File.Delete(updateBat)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub EqualRelease404AndServerDownEachGiveTheirMessage()
        Dim zip = Convert.FromBase64String(NewsZipBase64)
        Using owner As New Form()
            owner.Show()
            Dim current = CStr(GetType(GitHubUpdater).GetField("CURRENT_VERSION", Flags).GetValue(Nothing))
            Using server As New LocalServer(ReleaseJson("v" & current, "", "2025-03-01T10:00:00Z", "{0}/a.zip", 10), zip)
                Assert.Equal({Localization.T("Update_AlreadyLatest")}, AnsweringDialogs(Sub() RunCheck(server.LatestUrl, owner)).ToArray())
            End Using
            Using server As New LocalServer(Nothing, zip)
                Assert.Equal({Localization.T("Update_NoUpdateAvailable")}, AnsweringDialogs(Sub() RunCheck(server.LatestUrl, owner)).ToArray())
            End Using
            Dim downUrl = $"http://127.0.0.1:{FreePort()}/repos/example-dev/MiriLor/releases/latest"
            Dim said = AnsweringDialogs(Sub() RunCheck(downUrl, owner))
            Dim prefix = Localization.T("Update_CheckError", ChrW(1)).Split(ChrW(1))(0)
            Assert.Single(said)
            Assert.StartsWith(prefix, said(0))
        End Using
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

    <Fact>
    Public Sub ReleaseJsonGivesVersionWithoutVDateAndSizeAndNeedsZipAsset()
        Dim updater As New GitHubUpdater()
        Dim info = Run(updater, "ParseGitHubRelease", ReleaseJson("v2.0.1", "notes", "2025-12-31T23:00:00Z", "http://x/r.zip", 2048))
        Dim prop = Function(name As String) info.GetType().GetProperty(name).GetValue(info)
        Assert.Equal("2.0.1", prop("Version"))
        Assert.Equal(New Date(2025, 12, 31).ToString("dd/MM/yyyy"), prop("PublishedDate"))
        Assert.Equal(2048L, prop("AssetSize"))
        Assert.Equal("http://x/r.zip", prop("DownloadUrl"))

        Dim noZip = "{""tag_name"":""v9.0"",""body"":"""",""published_at"":""2025-01-01T00:00:00Z"",""assets"":[{""name"":""setup.exe"",""browser_download_url"":""http://x/setup.exe"",""size"":1}]}"
        Assert.Null(Run(updater, "ParseGitHubRelease", noZip))
    End Sub

    ' ---------------------------------------------------------------- helpers

    ' A zip holding NEWS.txt ("update payload 1.6.0\n").
    Private Const NewsZipBase64 As String =
        "UEsDBBQAAAAAAABQYVpbCSw+FQAAABUAAAAIAAAATkVXUy50eHR1cGRhdGUgcGF5bG9hZCAxLjYuMApQSwECFAMUAAAAAAAAUGFaWwksPhUAAAAVAAAACAAAAAAAAAAAAAAAgAEAAAAATkVXUy50eHRQSwUGAAAAAAEAAQA2AAAAOwAAAAAA"

    Private Shared Function ReleaseJson(tag As String, body As String, published As String, assetUrl As String, size As Long) As String
        Return "{""tag_name"":""" & tag & """,""body"":""" & body & """,""published_at"":""" & published &
               """,""assets"":[{""name"":""MiriLor.zip"",""browser_download_url"":""" & assetUrl & """,""size"":" & size & "}]}"
    End Function

    ' What Form1.CheckForUpdates does, with the setting pointed at the given address; the check's
    ' continuations run on this thread's WinForms context, so messages are pumped until it ends.
    Private Shared Sub RunCheck(url As String, owner As Form)
        Dim before = Settings.LatestReleaseUrl
        Settings.LatestReleaseUrl = url
        Try
            Dim check = New GitHubUpdater().CheckForUpdatesAsync(owner)
            Dim limit = Date.Now.AddSeconds(20)
            While Not check.IsCompleted AndAlso Date.Now < limit
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While
            Assert.True(check.IsCompleted)
        Finally
            Settings.LatestReleaseUrl = before
        End Try
    End Sub

    ' Runs work while a timer answers each modal window it opens: forms the handler takes are
    ' left to it, message boxes are closed and their text returned.
    Private Shared Function AnsweringDialogs(work As Action, Optional handler As Func(Of Form, Boolean) = Nothing) As List(Of String)
        Dim said As New List(Of String)
        Dim seen As New HashSet(Of Form)
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick,
                Sub()
                    For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                        If Not f.Visible OrElse Not f.Modal OrElse seen.Contains(f) Then Continue For
                        seen.Add(f)
                        If handler IsNot Nothing AndAlso handler(f) Then Continue For
                        ' Mono's message box keeps its text in msgbox_text.
                        said.Add(CStr(f.GetType().GetField("msgbox_text", Flags)?.GetValue(f)))
                        f.Close()
                    Next
                End Sub
            timer.Start()
            work()
        End Using
        Return said
    End Function

    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ' Serves on 127.0.0.1 the given release JSON ({0} = this server's address) at
    ' .../releases/latest, or 404 when it is Nothing, and the zip at any .zip path.
    Private NotInheritable Class LocalServer
        Implements IDisposable

        Private ReadOnly listener As New HttpListener()
        Public ReadOnly LatestUrl As String

        Public Sub New(releaseJson As String, zip As Byte())
            Dim baseUrl = $"http://127.0.0.1:{FreePort()}"
            LatestUrl = baseUrl & "/repos/example-dev/MiriLor/releases/latest"
            listener.Prefixes.Add(baseUrl & "/")
            listener.Start()
            Dim json = If(releaseJson Is Nothing, Nothing, Encoding.UTF8.GetBytes(releaseJson.Replace("{0}", baseUrl)))
            Dim t As New Threading.Thread(
                Sub()
                    Try
                        Do
                            Dim ctx = listener.GetContext()
                            Dim body As Byte() = Nothing
                            If ctx.Request.Url.AbsolutePath.EndsWith("/releases/latest") Then body = json
                            If ctx.Request.Url.AbsolutePath.EndsWith(".zip") Then body = zip
                            If body Is Nothing Then
                                ctx.Response.StatusCode = 404
                            Else
                                ctx.Response.ContentLength64 = body.Length
                                ctx.Response.OutputStream.Write(body, 0, body.Length)
                            End If
                            ctx.Response.Close()
                        Loop
                    Catch
                        ' Stopped.
                    End Try
                End Sub) With {.IsBackground = True}
            t.Start()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            listener.Close()
        End Sub
    End Class

End Class
