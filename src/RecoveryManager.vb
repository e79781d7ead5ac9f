Imports System.IO
Imports Newtonsoft.Json

''' <summary>
''' Gestisce il sistema di recovery per sessioni di registrazione interrotte.
''' Permette di ripristinare registrazioni in caso di crash o chiusura inaspettata.
''' </summary>
Public Class RecoveryManager

    ''' <summary>
    ''' Percorso cartella recovery nella directory dell'app
    ''' </summary>
    Private Shared ReadOnly exeFolder As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Archived manifests go beside the executable, not in the temp folder where live session
    ''' manifests are kept.
    ''' </summary>
    Private Shared ReadOnly recoveryFolder As String = Path.Combine(exeFolder, "Recovery")

    ''' <summary>
    ''' Rappresenta il manifest di una sessione di registrazione
    ''' </summary>
    Public Class SessionManifest
        ''' <summary>
        ''' ID univoco della sessione (GUID)
        ''' </summary>
        Public Property SessionId As String

        ''' <summary>
        ''' Timestamp di inizio registrazione
        ''' </summary>
        Public Property StartTime As DateTime

        ''' <summary>
        ''' Percorso della directory temp della sessione
        ''' </summary>
        Public Property TempDirectory As String

        ''' <summary>
        ''' Percorso del file mic temporaneo
        ''' </summary>
        Public Property TempMicPath As String

        ''' <summary>
        ''' Percorso del file loopback temporaneo
        ''' </summary>
        Public Property TempLoopPath As String

        ''' <summary>
        ''' Percorsi dei file mic aggiuntivi temporanei
        ''' </summary>
        Public Property AdditionalMicPaths As New List(Of String)()

        ''' <summary>
        ''' Cartella di destinazione per i file finali
        ''' </summary>
        Public Property DestinationFolder As String

        ''' <summary>
        ''' Configurazione dei microfoni addizionali
        ''' </summary>
        Public Property AdditionalMicConfigs As New List(Of AdditionalMicRecoveryInfo)()

        ''' <summary>
        ''' Formato di output (WAV, MP3, OGG, WMA)
        ''' </summary>
        Public Property OutputFormat As String

        ''' <summary>
        ''' Bitrate in kbps
        ''' </summary>
        Public Property Bitrate As Integer

        ''' <summary>
        ''' Modalità di salvataggio (Merged o Separate)
        ''' </summary>
        Public Property SaveMode As String

        ''' <summary>
        ''' Gain del microfono principale in percentuale
        ''' </summary>
        Public Property RecMicGainPercent As Integer

        ''' <summary>
        ''' Gain del loopback in percentuale
        ''' </summary>
        Public Property RecLoopGainPercent As Integer

        ''' <summary>
        ''' Gain del background in percentuale
        ''' </summary>
        Public Property RecBgGainPercent As Integer

        ''' <summary>
        ''' Modalità input microfono (PTT, TOGGLE, VAD)
        ''' </summary>
        Public Property MicInputMode As String

        ''' <summary>
        ''' Stato corrente della sessione (RECORDING, STOPPED, SAVING, COMPLETED, ERROR)
        ''' </summary>
        Public Property State As String

        ''' <summary>
        ''' Flag per indicare se questa è una registrazione di test
        ''' </summary>
        Public Property IsTest As Boolean = False

        ''' <summary>
        ''' Frequenza di campionamento microfono principale (Hz)
        ''' </summary>
        Public Property MicSampleRate As Integer = 48000

        ''' <summary>
        ''' Frequenza di campionamento loopback (Hz)
        ''' </summary>
        Public Property LoopSampleRate As Integer = 48000

        ''' <summary>
        ''' Each new manifest gets a fresh GUID, the local start time and state RECORDING.
        ''' Deserialization also runs this constructor, and values present in the JSON then replace
        ''' these defaults.
        ''' </summary>
        Public Sub New()
            SessionId = Guid.NewGuid().ToString()
            StartTime = DateTime.Now
            State = "RECORDING"
        End Sub
    End Class

    ''' <summary>
    ''' Informazioni recovery per un microfono addizionale
    ''' </summary>
    Public Class AdditionalMicRecoveryInfo
        ''' <summary>
        ''' Percorso del file temporaneo
        ''' </summary>
        Public Property TempPath As String

        ''' <summary>
        ''' ID del dispositivo audio
        ''' </summary>
        Public Property DeviceId As String

        ''' <summary>
        ''' Nome del dispositivo audio
        ''' </summary>
        Public Property DeviceName As String

        ''' <summary>
        ''' Gain in percentuale
        ''' </summary>
        Public Property GainPercent As Integer = 100

        ''' <summary>
        ''' Compensazione latenza in millisecondi
        ''' </summary>
        Public Property LatencyCompensationMs As Integer = 0

        ''' <summary>
        ''' Stato mute del microfono
        ''' </summary>
        Public Property IsMuted As Boolean = False

        ''' <summary>
        ''' Frequenza di campionamento microfono (Hz)
        ''' </summary>
        Public Property SampleRate As Integer = 0
    End Class

    ''' <summary>
    ''' Crea un nuovo manifest di recovery per una sessione
    ''' </summary>
    Public Shared Function CreateManifest(tempDir As String, tempMicPath As String,
                                         tempLoopPath As String, destFolder As String,
                                         format As String, bitrate As Integer,
                                         mode As SaveMode, isTest As Boolean) As SessionManifest
        Try
            ' Gains and mic input mode are copied from the settings at creation time, so later
            ' settings changes are not reflected unless the manifest is updated.
            Dim manifest As New SessionManifest() With {
                .TempDirectory = tempDir,
                .TempMicPath = tempMicPath,
                .TempLoopPath = tempLoopPath,
                .DestinationFolder = destFolder,
                .OutputFormat = format,
                .Bitrate = bitrate,
                .SaveMode = If(mode = SaveMode.Merged, "Merged", "Separate"),
                .RecMicGainPercent = My.Settings.RecMicGainPercent,
                .RecLoopGainPercent = My.Settings.RecLoopGainPercent,
                .RecBgGainPercent = My.Settings.RecBgGainPercent,
                .MicInputMode = My.Settings.MicInputMode,
                .IsTest = isTest
            }

            ' SaveManifest only logs write failures, so a manifest is returned even if nothing
            ' reached disk. Nothing is returned only when building it throws.
            SaveManifest(manifest)
            Return manifest

        Catch ex As Exception
            Logger.Error($"Errore creazione manifest: {ex.Message}", "Recovery")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Salva il manifest su disco
    ''' </summary>
    Public Shared Sub SaveManifest(manifest As SessionManifest)
        If manifest Is Nothing Then Return

        Try
            ' The file name .recovery.json inside the session temp folder must match the one
            ' DeleteManifest and FindOrphanedSessions use, or sessions stop being found or
            ' removed.
            Dim manifestPath As String = Path.Combine(manifest.TempDirectory, ".recovery.json")
            Dim json As String = JsonConvert.SerializeObject(manifest, Formatting.Indented)
            ' Each save overwrites the whole file, so it always holds the last saved state.
            File.WriteAllText(manifestPath, json)
            Logger.Info($"Manifest salvato: {manifestPath}", "Recovery")
        Catch ex As Exception
            Logger.Error($"Errore salvataggio manifest: {ex.Message}", "Recovery")
        End Try
    End Sub

    ''' <summary>
    ''' Aggiorna lo stato del manifest
    ''' </summary>
    Public Shared Sub UpdateManifestState(manifest As SessionManifest, newState As String)
        If manifest Is Nothing Then Return

        ' The state changes in memory even if the save that follows fails.
        manifest.State = newState
        SaveManifest(manifest)
    End Sub

    ''' <summary>
    ''' Aggiunge un percorso mic addizionale al manifest
    ''' </summary>
    Public Shared Sub AddAdditionalMicPath(manifest As SessionManifest, micPath As String)
        If manifest Is Nothing OrElse String.IsNullOrEmpty(micPath) Then Return

        ' Duplicate paths are ignored, and the file is rewritten only when the list grows.
        If Not manifest.AdditionalMicPaths.Contains(micPath) Then
            manifest.AdditionalMicPaths.Add(micPath)
            SaveManifest(manifest)
        End If
    End Sub

    ''' <summary>
    ''' Elimina il manifest (usato dopo salvataggio completato o errore non recuperabile)
    ''' </summary>
    Public Shared Sub DeleteManifest(manifest As SessionManifest)
        If manifest Is Nothing Then Return

        Try
            ' Removing the manifest is what takes a session out of FindOrphanedSessions. The temp
            ' audio files and folder are not touched here.
            Dim manifestPath As String = Path.Combine(manifest.TempDirectory, ".recovery.json")
            If File.Exists(manifestPath) Then
                File.Delete(manifestPath)
                Logger.Info($"Manifest eliminato: {manifestPath}", "Recovery")
            End If
        Catch ex As Exception
            Logger.Error($"Errore eliminazione manifest: {ex.Message}", "Recovery")
        End Try
    End Sub

    ''' <summary>
    ''' Cerca sessioni orfane (manifest trovati ma non completati)
    ''' </summary>
    Public Shared Function FindOrphanedSessions() As List(Of SessionManifest)
        Dim orphaned As New List(Of SessionManifest)()

        Try
            ' Only temp subfolders whose name starts with MiriLor_ are scanned, so a session
            ' folder without that prefix is never found.
            Dim tempDirs = Directory.GetDirectories(Path.GetTempPath(), "MiriLor_*")

            For Each tempDir In tempDirs
                Dim manifestPath As String = Path.Combine(tempDir, ".recovery.json")

                If File.Exists(manifestPath) Then
                    ' An unreadable or corrupt manifest is logged and skipped so one bad folder
                    ' does not stop the scan.
                    Try
                        Dim json As String = File.ReadAllText(manifestPath)
                        Dim manifest As SessionManifest = JsonConvert.DeserializeObject(Of SessionManifest)(json)

                        ' Any state other than COMPLETED counts as orphaned, including STOPPED,
                        ' SAVING and ERROR.
                        If manifest IsNot Nothing AndAlso manifest.State <> "COMPLETED" Then
                            orphaned.Add(manifest)
                            Logger.Info($"Sessione orfana trovata: {manifest.SessionId} - Stato: {manifest.State}", "Recovery")
                        End If

                    Catch ex As Exception
                        Logger.Warning($"Manifest corrotto in {tempDir}: {ex.Message}", "Recovery")
                    End Try
                End If
            Next

        Catch ex As Exception
            ' If the directory scan itself fails, any sessions collected before the failure are
            ' still returned.
            Logger.Error($"Errore scansione sessioni orfane: {ex.Message}", "Recovery")
        End Try

        Return orphaned
    End Function

    ''' <summary>
    ''' Archivia un manifest orfano nella cartella Recovery
    ''' </summary>
    Public Shared Sub ArchiveOrphanedManifest(manifest As SessionManifest)
        If manifest Is Nothing Then Return

        Try
            ' Crea cartella Recovery se non esiste
            If Not Directory.Exists(recoveryFolder) Then
                Directory.CreateDirectory(recoveryFolder)
            End If

            ' Nome file: crash_YYYYMMDD_HHMMSS_sessionid.json
            Dim fileName As String = $"crash_{manifest.StartTime:yyyyMMdd_HHmmss}_{manifest.SessionId.Substring(0, 8)}.json"
            ' The name is crash_, eight date digits, an underscore, six time digits, an underscore
            ' and the first eight characters of the session id. An existing file with the same
            ' name is overwritten.
            Dim archivePath As String = Path.Combine(recoveryFolder, fileName)

            Dim json As String = JsonConvert.SerializeObject(manifest, Formatting.Indented)
            File.WriteAllText(archivePath, json)

            Logger.Info($"Manifest archiviato in: {archivePath}", "Recovery")

        Catch ex As Exception
            Logger.Error($"Errore archiviazione manifest: {ex.Message}", "Recovery")
        End Try
    End Sub

    ''' <summary>
    ''' Pulisce la cartella Recovery eliminando i file JSON
    ''' </summary>
    Public Shared Sub CleanupRecoveryFolder()
        Try
            If Directory.Exists(recoveryFolder) Then
                ' Elimina solo i manifest JSON, non le registrazioni
                Dim manifestFiles = Directory.GetFiles(recoveryFolder, "crash_*.json")

                ' Only crash_*.json files are removed; anything else in the Recovery folder stays.
                For Each manifestFile In manifestFiles
                    Try
                        ' A file that cannot be deleted is skipped, and the logged count is the
                        ' number of files found rather than the number deleted.
                        File.Delete(manifestFile)
                    Catch
                        ' Ignora errori di eliminazione
                    End Try
                Next

                Logger.Info($"Cartella Recovery pulita: {manifestFiles.Length} file eliminati", "Recovery")
            End If
        Catch ex As Exception
            Logger.Error($"Errore pulizia Recovery: {ex.Message}", "Recovery")
        End Try
    End Sub

    ''' <summary>
    ''' Valida l'esistenza dei file referenziati nel manifest
    ''' </summary>
    Public Shared Function ValidateSessionFiles(manifest As SessionManifest) As Boolean
        If manifest Is Nothing Then Return False

        Try
            ' Only the main mic and loopback files decide the result. A null or empty path counts
            ' as missing, since File.Exists returns False for it.
            Dim allExist = True

            ' Verifica file mic principale
            If Not File.Exists(manifest.TempMicPath) Then
                Logger.Warning($"File mic principale mancante: {manifest.TempMicPath}", "Recovery")
                allExist = False
            End If

            ' Verifica file loopback
            If Not File.Exists(manifest.TempLoopPath) Then
                Logger.Warning($"File loopback mancante: {manifest.TempLoopPath}", "Recovery")
                allExist = False
            End If

            ' Verifica file mic addizionali
            For Each micPath In manifest.AdditionalMicPaths
                If Not File.Exists(micPath) Then
                    Logger.Warning($"File mic aggiuntivo mancante: {micPath}", "Recovery")
                    ' Non consideriamo questo un errore fatale
                End If
            Next

            Return allExist

        Catch ex As Exception
            Logger.Error($"Errore validazione file: {ex.Message}", "Recovery")
            ' Any exception during the checks reports the session as invalid.
            Return False
        End Try
    End Function

End Class
