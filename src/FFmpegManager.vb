' Finds a working FFmpeg executable and reports the outcome as an FFmpegValidationResult.
' ValidateFFmpeg checks the candidates from GetPossibleFFmpegPaths in order. It runs each existing
' file with "-version" through TestFFmpegExecutable, which parses the banner with
' ExtractVersionFromOutput and checks it with IsVersionSupported. Nothing is cached, so each call
' repeats the whole search, and GetFFmpegPath turns a failed search into an FFmpegException.
Imports System.IO

Public Class FFmpegValidationResult

    Public Property IsValid As Boolean
    Public Property ErrorMessage As String
    Public Property FoundPath As String
    Public Property Version As String

    ''' <summary>
    ''' FoundPath and Version stay empty when the executable could not be run, while a too-old
    ''' version fills both.
    ''' </summary>
    Public Sub New(isValid As Boolean, errorMessage As String, Optional foundPath As String = "", Optional version As String = "")
        Me.IsValid = isValid
        Me.ErrorMessage = errorMessage
        Me.FoundPath = foundPath
        Me.Version = version
    End Sub

End Class

Public NotInheritable Class FFmpegManager

    Private Sub New()
    End Sub

    Public Shared Function ValidateFFmpeg() As FFmpegValidationResult
        Dim possiblePaths = GetPossibleFFmpegPaths()

        ' A failing candidate does not end the loop, so a broken copy in the application folder
        ' still lets a later path succeed.
        For Each candidatePath In possiblePaths
            If File.Exists(candidatePath) Then
                Dim validation = TestFFmpegExecutable(candidatePath)
                If validation.IsValid Then
                    Return validation
                End If
            End If
        Next

        ' The reasons from individual candidates, such as a version that is too old, are dropped
        ' here, and the message only lists the paths that were searched.
        Return New FFmpegValidationResult(False, "FFmpeg non trovato. Installa FFmpeg o copialo nella cartella dell'applicazione." & vbCrLf &
                                         "Percorsi cercati:" & vbCrLf & String.Join(vbCrLf, possiblePaths))
    End Function

    Public Shared Function GetFFmpegPath() As String
        Dim validation = ValidateFFmpeg()
        If validation.IsValid Then
            Return validation.FoundPath
        Else
            Throw New FFmpegException($"FFmpeg non disponibile: {validation.ErrorMessage}", "", -1)
        End If
    End Function

    Private Shared Function GetPossibleFFmpegPaths() As String()
        Dim appDir = AppDomain.CurrentDomain.BaseDirectory

        ' The bare "ffmpeg.exe" is a relative path, so File.Exists looks for it in the current
        ' working directory and not on the system PATH.
        Return {
            Path.Combine(appDir, "FFmpeg", "bin", "ffmpeg.exe"),
            Path.Combine(appDir, "ffmpeg.exe"),
            "ffmpeg.exe"
        }
    End Function

    Private Shared Function TestFFmpegExecutable(ffmpegPath As String) As FFmpegValidationResult
        Try
            Dim processInfo As New ProcessStartInfo() With {
                .FileName = ffmpegPath,
                .Arguments = "-version",
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True
            }

            Using ffmpegProcess = Process.Start(processInfo)
                ' A process still running after five seconds fails the HasExited test below and is
                ' reported as not responding.
                ffmpegProcess.WaitForExit(5000)

                If ffmpegProcess.HasExited AndAlso ffmpegProcess.ExitCode = 0 Then
                    Dim version = ExtractVersionFromOutput(ffmpegProcess.StandardOutput.ReadToEnd())

                    If IsVersionSupported(version) Then
                        Return New FFmpegValidationResult(True, "", ffmpegPath, version)
                    Else
                        Return New FFmpegValidationResult(False, $"Versione FFmpeg troppo vecchia: {version}. Richiesta 4.0 o superiore.", ffmpegPath, version)
                    End If
                Else
                    Return New FFmpegValidationResult(False, "FFmpeg non risponde correttamente.")
                End If
            End Using

        Catch ex As Exception
            Return New FFmpegValidationResult(False, $"Errore test FFmpeg: {ex.Message}")
        End Try
    End Function

    Private Shared Function ExtractVersionFromOutput(output As String) As String
        Try
            Dim lines = output.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            For Each line In lines
                If line.ToLower().Contains("ffmpeg version") Then
                    Dim parts = line.Split(" "c)
                    If parts.Length >= 3 Then
                        Return parts(2).Split("-"c)(0)
                    End If
                End If
            Next
            Return "unknown"
        Catch
            Return "unknown"
        End Try
    End Function

    Private Shared Function IsVersionSupported(version As String) As Boolean
        Try
            If version = "unknown" Then Return True

            ' Only the major number decides, so "3.4" fails and "4.0" passes. A single part such
            ' as "7" skips the check and passes, and a token like "n4" makes Integer.Parse throw,
            ' which the Catch also treats as supported.
            Dim versionParts = version.Split("."c)
            If versionParts.Length >= 2 Then
                Dim major = Integer.Parse(versionParts(0))
                Dim minor = Integer.Parse(versionParts(1))

                Return major >= 4
            End If

            Return True
        Catch
            Return True
        End Try
    End Function

End Class
