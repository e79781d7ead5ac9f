' Modal prompt that summarises an unfinished recording session from its manifest: the start time,
' a duration estimated from the size of the temporary microphone file, and the recorded sources.
' It returns the user's choice as a DialogResult: Recover gives Yes, Delete gives No, and Ask
' later gives Cancel. The caller decides what happens to the session files. InitializeUI must run
' before LoadSessionInfo, because LoadSessionInfo writes into lblMessage.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.IO

Public Class FormRecovery

    ''' <summary>
    ''' Source of the summary; if it is Nothing, the message label stays empty.
    ''' </summary>
    Private manifest As RecoveryManager.SessionManifest

    Public Sub New(sessionManifest As RecoveryManager.SessionManifest)
        Me.manifest = sessionManifest
        InitializeUI()
        LoadSessionInfo()
    End Sub

    Private Sub InitializeUI()

        ' Form properties
        Me.Text = Localization.T("Recovery_Dialog_Title")
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Size = New Size(600, 350)
        Me.TopMost = True

        ' Message label (informazioni sessione)
        lblMessage = New Label With {
            .Left = 20,
            .Top = 20,
            .Width = 560,
            .Height = 180,
            .Font = New Font(Me.Font.FontFamily, 10),
            .AutoSize = False
        }

        ' Button: Recupera
        Dim btnRecover As New Button With {
            .Text = Localization.T("Recovery_Dialog_Recover"),
            .Left = 50,
            .Top = 220,
            .Width = 180,
            .Height = 50,
            .Font = New Font(Me.Font.FontFamily, 10, FontStyle.Bold)
        }
        ' Each button sets the form's DialogResult in its own Click handler and then closes; none
        ' of them uses the Button.DialogResult property.
        AddHandler btnRecover.Click, AddressOf BtnRecover_Click

        ' Button: Elimina
        Dim btnDelete As New Button With {
            .Text = Localization.T("Recovery_Dialog_Delete"),
            .Left = 250,
            .Top = 220,
            .Width = 120,
            .Height = 50
        }
        AddHandler btnDelete.Click, AddressOf BtnDelete_Click

        ' Button: Chiedi dopo
        Dim btnAskLater As New Button With {
            .Text = Localization.T("Recovery_Dialog_AskLater"),
            .Left = 390,
            .Top = 220,
            .Width = 140,
            .Height = 50
        }
        AddHandler btnAskLater.Click, AddressOf BtnAskLater_Click

        ' Add controls to form
        Me.Controls.AddRange(New Control() {
            lblMessage,
            btnRecover,
            btnDelete,
            btnAskLater
        })

    End Sub

    Private Sub LoadSessionInfo()
        ' Also guards against being called before InitializeUI has created the label.
        If manifest Is Nothing OrElse lblMessage Is Nothing Then Return

        ' Prepara messaggio con informazioni sessione
        Dim startTimeStr = manifest.StartTime.ToString("dd/MM/yyyy HH:mm")
        Dim durationStr = EstimateRecordingDuration()
        Dim micList = BuildMicrophoneList()

        ' The localized template takes the start time as {0}, the estimated duration as {1} and
        ' the source list as {2}.
        lblMessage.Text = String.Format(
            Localization.T("Recovery_Dialog_Message"),
            startTimeStr,
            durationStr,
            micList
        )
    End Sub

    ''' <summary>
    ''' Returns N/A when the temporary file is missing or any file access throws; durations under a
    ''' minute are shown in seconds only.
    ''' </summary>
    Private Function EstimateRecordingDuration() As String
        ' Prova a stimare la durata dal file temporaneo
        Try
            If Not File.Exists(manifest.TempMicPath) Then Return "N/A"

            Dim fileInfo As New FileInfo(manifest.TempMicPath)
            ' The temp file is in the capture format, 48 kHz stereo 32-bit float: 384000 bytes per
            ' second. For example, 23,040,000 bytes is 60 seconds and shows as "1 minuti e 0 secondi".
            ' CInt rounds halves to even, so 192,000 bytes (0.5 s) shows as 0.
            Dim estimatedSeconds As Integer = CInt(fileInfo.Length / 384000.0)

            If estimatedSeconds < 60 Then
                Return $"{estimatedSeconds} secondi"
            Else
                ' Integer division and Mod split the total; for example, 150 seconds gives 2
                ' minutes and 30 seconds.
                Dim minutes As Integer = estimatedSeconds \ 60
                Dim seconds As Integer = estimatedSeconds Mod 60
                Return $"{minutes} minuti e {seconds} secondi"
            End If

        Catch
            Return "N/A"
        End Try
    End Function

    ''' <summary>
    ''' The main microphone and the system loopback are always listed. Extra microphones appear as
    ''' one entry carrying their count, so two extra paths give three comma-separated items.
    ''' </summary>
    Private Function BuildMicrophoneList() As String
        Dim mics As New List(Of String)

        ' Aggiungi sempre microfono e sistema
        mics.Add(Localization.T("Recovery_MainMic"))
        mics.Add(Localization.T("Recovery_Loopback"))

        If manifest.AdditionalMicPaths IsNot Nothing AndAlso manifest.AdditionalMicPaths.Count > 0 Then
            mics.Add(String.Format(Localization.T("Recovery_AdditionalMics"), manifest.AdditionalMicPaths.Count))
        End If

        Return String.Join(", ", mics)
    End Function

    ''' <summary>
    ''' Yes, No and Cancel are the three answers the caller reads after ShowDialog. Closing with the
    ''' title bar button also returns Cancel, the same as Ask later.
    ''' </summary>
    Private Sub BtnRecover_Click(sender As Object, e As EventArgs)
        Me.DialogResult = DialogResult.Yes
        Me.Close()
    End Sub

    Private Sub BtnDelete_Click(sender As Object, e As EventArgs)
        Me.DialogResult = DialogResult.No
        Me.Close()
    End Sub

    Private Sub BtnAskLater_Click(sender As Object, e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class
