Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Public Class GitHubUpdater

    ' CONFIGURAZIONE
    Private Const GITHUB_USER As String = "example-dev" ' Username GitHub
    Private Const GITHUB_REPO As String = "MiriLor" ' Il repository pubblico dove caricare le release
    Private Const CURRENT_VERSION As String = "1.5.6" ' Versione attuale dell'app (così lo sa sempre)
    Private Const UPDATE_FOLDER As String = "dorralix_update_temp" ' Cartella temporanea per il download

    Private ReadOnly Property LatestReleaseUrl As String
        Get
            ' The setting, empty by default, points the check at another server.
            If My.Settings.LatestReleaseUrl <> "" Then Return My.Settings.LatestReleaseUrl
            Return $"https://api.github.com/repos/{GITHUB_USER}/{GITHUB_REPO}/releases/latest"
        End Get
    End Property

    ' Struttura per le informazioni sulla release
    Private Class ReleaseInfo
        Public Property Version As String
        Public Property DownloadUrl As String
        Public Property ReleaseNotes As String
        Public Property PublishedDate As String
        Public Property AssetSize As Long
    End Class

    ' Funzione per parsare la risposta JSON di GitHub
    Private Function ParseGitHubRelease(jsonResponse As String) As ReleaseInfo
        Try
            Dim json = JObject.Parse(jsonResponse)
            Dim assets = CType(json("assets"), JArray)

            If assets Is Nothing OrElse assets.Count = 0 Then
                Return Nothing
            End If

            ' Cerca il file .zip negli assets
            Dim releaseAsset As JToken = Nothing
            For Each asset As JToken In assets
                If asset("name").ToString().ToLower().EndsWith(".zip") Then
                    releaseAsset = asset
                    Exit For
                End If
            Next

            If releaseAsset Is Nothing Then
                Return Nothing
            End If

            ' Estrae la versione dal tag_name (rimuove eventuale "v" iniziale)
            Dim versionTag = json("tag_name").ToString()
            Dim version = versionTag.TrimStart("v"c)

            Return New ReleaseInfo() With {
                .Version = version,
                .DownloadUrl = releaseAsset("browser_download_url").ToString(),
                .ReleaseNotes = json("body").ToString(),
                .PublishedDate = Convert.ToDateTime(json("published_at")).ToString("dd/MM/yyyy"),
                .AssetSize = CLng(releaseAsset("size"))
            }
        Catch ex As Exception
            Logger.Error($"Errore parsing release: {ex.Message}", "Updater")
            Return Nothing
        End Try
    End Function

    Private Function CleanMarkdown(markdown As String) As String
        If String.IsNullOrEmpty(markdown) Then Return ""

        ' Step 1: Rimuove i surrogati Unicode (emoji) e i caratteri non stampabili
        Dim result As String = markdown
        Dim cleaned As New System.Text.StringBuilder()
        Dim i As Integer = 0
        While i < result.Length
            Dim c As Char = result(i)
            If Char.IsSurrogate(c) Then
                If Char.IsHighSurrogate(c) AndAlso i + 1 < result.Length AndAlso Char.IsLowSurrogate(result(i + 1)) Then
                    i += 2  ' Coppia valida (emoji completa) - scarta
                Else
                    i += 1  ' Surrogato orfano - scarta
                End If
            Else
                ' BMP chars: esclude control chars eccetto newline/CR
                Select Case AscW(c)
                    Case 32 To 126, 128 To 65535, 10, 13  ' printable + newline + CR
                        cleaned.Append(c)
                End Select
                i += 1
            End If
        End While
        result = cleaned.ToString()

        ' Step 2: Rimuove markdown header ###, **grassetto**, elenchi, ecc.
        ' Rimuove header markdown (## Titolo)
        result = Regex.Replace(result, "^#{1,6}\s+", "", RegexOptions.Multiline)
        ' Rimuove **grassetto**
        result = Regex.Replace(result, "\*\*([^*]+)\*\*", "$1")
        ' Rimuove *corsivo*
        result = Regex.Replace(result, "\*([^*]+)\*", "$1")
        ' Rimuove __sottolineato__
        result = Regex.Replace(result, "__([^_]+)__", "$1")
        ' Rimuove _corsivo_
        result = Regex.Replace(result, "_([^_]+)_", "$1")
        ' Rimuove link [testo](url)
        result = Regex.Replace(result, "\[([^\]]+)\]\([^\)]+\)", "$1")
        ' Rimuove codice `inline`
        result = Regex.Replace(result, "`([^`]+)`", "$1")
        ' Rimuove linee orizzontali
        result = Regex.Replace(result, "^[-_*]{3,}$", "", RegexOptions.Multiline)
        ' Aggiunge newline prima delle sezioni importanti
        result = Regex.Replace(result, "(Download|Novità|Requisiti|Documentazione|Segnalazione)", vbCrLf & "$1")

        ' Step 3: Rimuove multipli spazi e newlines vuote
        result = Regex.Replace(result, "(\r?\n){3,}", vbCrLf & vbCrLf)
        result = Regex.Replace(result, " {2,}", " ")

        ' Step 4: Corregge unit errors comuni
        result = result.Replace("d B", "dB")           ' d B -> dB
        result = result.Replace("Git Hub", "GitHub")   ' Git Hub -> GitHub
        result = result.Replace(GITHUB_REPO, "DORRALIX Recorder")  ' Sostituisce repo name in DORRALIX Recorder

        Return result.Trim()
    End Function

    ' Rende sicuro un testo da scrivere dopo "echo" in un file batch
    Private Function EscapeBatchText(text As String) As String
        If text Is Nothing Then Return ""
        Return text.Replace("^", "^^").Replace("%", "%%").Replace("&", "^&").Replace("|", "^|").Replace("<", "^<").Replace(">", "^>")
    End Function

    Private Sub CreateUpdateBatch()
        Dim batchScript = "@echo off" & vbCrLf &
        "echo " & EscapeBatchText(Localization.T("Update_Installing")) & vbCrLf &
        "timeout /t 2 /nobreak > nul" & vbCrLf &
        "del /q ""dorralix_update_temp\update.zip""" & vbCrLf &
        "xcopy /s /y ""dorralix_update_temp\*.*"" """ & Application.StartupPath.Replace("%", "%%") & """" & vbCrLf &
        "rmdir /s /q ""dorralix_update_temp""" & vbCrLf &
        "start """" """ & Application.ExecutablePath.Replace("%", "%%") & """" & vbCrLf &
        "del ""%~f0"""

        File.WriteAllText(Path.Combine(Application.StartupPath, "update.bat"), batchScript)
    End Sub

    ' Funzione per confrontare le versioni in modo robusto (es. "1.2" vs "1.2.0")
    Private Function IsNewerVersion(remoteVersion As String, currentVersion As String) As Boolean
        Try
            ' Divide le versioni in array di numeri
            Dim remoteParts = remoteVersion.Split("."c).Select(Function(x) Integer.Parse(x)).ToArray()
            Dim currentParts = currentVersion.Split("."c).Select(Function(x) Integer.Parse(x)).ToArray()

            ' Confronta parte per parte
            For i = 0 To Math.Min(remoteParts.Length, currentParts.Length) - 1
                If remoteParts(i) > currentParts(i) Then Return True
                If remoteParts(i) < currentParts(i) Then Return False
            Next

            ' Se tutte le parti comuni sono uguali, allora è più nuova solo se ha più parti
            Return remoteParts.Length > currentParts.Length
        Catch
            ' Se il parsing fallisce, la versione non è considerata più nuova
            Return False
        End Try
    End Function

    Private Async Function DownloadAndInstallUpdateAsync(parentForm As System.Windows.Forms.Form, releaseInfo As ReleaseInfo) As Task(Of Boolean)
        Dim progressForm As System.Windows.Forms.Form = Nothing
        Dim progressBar As System.Windows.Forms.ProgressBar = Nothing
        Dim progressLabel As System.Windows.Forms.Label = Nothing

        Try
            ' Crea finestra di progresso semplice
            progressForm = New System.Windows.Forms.Form()
            progressForm.Text = Localization.T("Update_Title")
            progressForm.Width = 500
            progressForm.Height = 180
            progressForm.StartPosition = FormStartPosition.CenterParent
            progressForm.FormBorderStyle = FormBorderStyle.FixedDialog
            progressForm.MaximizeBox = False
            progressForm.MinimizeBox = False
            progressForm.ControlBox = False

            progressLabel = New System.Windows.Forms.Label()
            progressLabel.Text = Localization.T("Update_Downloading")
            progressLabel.Left = 20
            progressLabel.Top = 20
            progressLabel.Width = 460
            progressLabel.Height = 60
            progressLabel.TextAlign = ContentAlignment.MiddleLeft

            progressBar = New System.Windows.Forms.ProgressBar()
            progressBar.Left = 20
            progressBar.Top = 90
            progressBar.Width = 460
            progressBar.Height = 30
            progressBar.Style = ProgressBarStyle.Continuous

            progressForm.Controls.Add(progressLabel)
            progressForm.Controls.Add(progressBar)
            progressForm.Show(parentForm)
            System.Windows.Forms.Application.DoEvents()

            ' Prepara la cartella temporanea
            Dim tempFolder = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, UPDATE_FOLDER)
            If System.IO.Directory.Exists(tempFolder) Then
                System.IO.Directory.Delete(tempFolder, True)
            End If
            System.IO.Directory.CreateDirectory(tempFolder)

            ' Scarica il file zip con WebClient per evitare warning HttpWebRequest
            Using wc As New WebClient()
                wc.Headers.Add("User-Agent", "DORRALIX-Recorder-Updater")
                Dim zipPath = System.IO.Path.Combine(tempFolder, "update.zip")

                ' Event handler per il progresso - cattura le variabili in anonymous delegate
                AddHandler wc.DownloadProgressChanged, Sub(s, e)
                                                           If progressBar IsNot Nothing AndAlso progressLabel IsNot Nothing Then
                                                               Try
                                                                   progressBar.Value = e.ProgressPercentage
                                                                   Dim receivedMB = (e.BytesReceived / 1024 / 1024).ToString("F1")
                                                                   Dim totalMB = (e.TotalBytesToReceive / 1024 / 1024).ToString("F1")
                                                                   progressLabel.Text = Localization.T("Update_DownloadProgress", e.ProgressPercentage, receivedMB, totalMB)
                                                                   System.Windows.Forms.Application.DoEvents()
                                                               Catch
                                                               End Try
                                                           End If
                                                       End Sub

                Await wc.DownloadFileTaskAsync(New System.Uri(releaseInfo.DownloadUrl), zipPath)

                ' Estrai il file zip
                progressBar.Style = System.Windows.Forms.ProgressBarStyle.Marquee
                progressLabel.Text = Localization.T("Update_Extracting")
                System.Windows.Forms.Application.DoEvents()
                System.IO.Compression.ZipFile.ExtractToDirectory(zipPath, tempFolder)

                ' Crea il batch file per l'aggiornamento
                progressLabel.Text = Localization.T("Update_Preparing")
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(500)

                CreateUpdateBatch()

                ' Chiudi la finestra di progresso
                progressForm.Close()

                ' Avvia il batch file e chiudi l'applicazione
                Dim startInfo As New System.Diagnostics.ProcessStartInfo()
                startInfo.FileName = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "update.bat")
                startInfo.WorkingDirectory = System.Windows.Forms.Application.StartupPath
                startInfo.WindowStyle = ProcessWindowStyle.Hidden
                System.Diagnostics.Process.Start(startInfo)

                System.Windows.Forms.Application.Exit()
                Return True
            End Using

        Catch ex As Exception
            If progressForm IsNot Nothing Then
                Try
                    progressForm.Close()
                    progressForm.Dispose()
                Catch
                End Try
            End If
            Logger.Error($"Errore installazione aggiornamento: {ex.Message}", "Updater")
            System.Windows.Forms.MessageBox.Show(parentForm, Localization.T("Update_InstallError", ex.Message), Localization.T("App_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ' ==========================================
    ' FUNZIONE PRINCIPALE - CONTROLLO AGGIORNAMENTI
    ' ==========================================

    Public Async Function CheckForUpdatesAsync(parentForm As System.Windows.Forms.Form) As Task(Of Boolean)
        Try
            Using client As New System.Net.WebClient()
                client.Headers.Add("User-Agent", "DORRALIX-Recorder-Updater")
                client.Encoding = System.Text.Encoding.UTF8

                Dim jsonResponse As String = Await client.DownloadStringTaskAsync(LatestReleaseUrl)

                ' Parsing JSON
                Dim releaseInfo As ReleaseInfo = ParseGitHubRelease(jsonResponse)

                If releaseInfo Is Nothing Then
                    ' Nessuna release trovata o nessun asset disponibile
                    System.Windows.Forms.MessageBox.Show(parentForm, Localization.T("Update_NoUpdateAvailable"), Localization.T("App_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
                End If

                ' Confronto versioni robusto
                If IsNewerVersion(releaseInfo.Version, CURRENT_VERSION) Then
                    Dim sizeMB As String = (releaseInfo.AssetSize / 1024 / 1024).ToString("F2")

                    ' Pulisci il markdown e mostra una finestra personalizzata
                    Dim cleanNotes = CleanMarkdown(releaseInfo.ReleaseNotes)
                    Using updateForm As New FormUpdateAvailable(releaseInfo.Version, releaseInfo.PublishedDate, sizeMB, cleanNotes)
                        updateForm.ShowDialog(parentForm)

                        If updateForm.UserChoice = System.Windows.Forms.DialogResult.Yes Then
                            ' Download e installa automaticamente
                            Return Await DownloadAndInstallUpdateAsync(parentForm, releaseInfo)
                        End If
                    End Using

                Else
                    System.Windows.Forms.MessageBox.Show(parentForm, Localization.T("Update_AlreadyLatest"), Localization.T("App_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

                Return False

            End Using
        Catch webEx As Net.WebException
            If webEx.Response IsNot Nothing AndAlso CType(webEx.Response, Net.HttpWebResponse).StatusCode = Net.HttpStatusCode.NotFound Then
                System.Windows.Forms.MessageBox.Show(parentForm, Localization.T("Update_NoUpdateAvailable"), Localization.T("App_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
            Logger.Error($"Errore controllo aggiornamenti: {webEx.Message}", "Updater")
            System.Windows.Forms.MessageBox.Show(parentForm, Localization.T("Update_CheckError", webEx.Message), Localization.T("App_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Catch ex As Exception
            Logger.Error($"Errore controllo aggiornamenti: {ex.Message}", "Updater")
            System.Windows.Forms.MessageBox.Show(parentForm, Localization.T("Update_CheckError", ex.Message), Localization.T("App_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

End Class
