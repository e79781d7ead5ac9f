Imports System.IO
Imports NAudio.CoreAudioApi

Public Class StartupTests
    Inherits ProgramTest

    ''' <summary>What Form1's Load puts in its own controls from the devices and the settings, and what it writes back.</summary>
    <Fact>
    Public Sub MainFormLoadListsDevicesFormatsAndFolderAndWritesRepairedSettings()
        Dim devices As New MMDeviceEnumerator()
        Dim mics = devices.EnumerateAudioEndPoints(DataFlow.Capture, DeviceState.Active)
        settings.LastMicId = mics(1).ID
        settings.LastFormat = "MP3"
        settings.LastMode = "Separate"
        settings.LastFolder = Path.Combine(work, "gone")
        settings.MicInputMode = ""
        settings.Save()

        Dim form = NewForm()
        Dim ids = Function(combo As String) Field(Of ComboBox)(form, combo).Items.Cast(Of Object)().Select(Function(i) Field(Of String)(i, "Id"))
        Assert.Equal(mics.Select(Function(d) d.ID), ids("cboMic"))
        Assert.Equal(mics(1).ID, Field(Of String)(Field(Of ComboBox)(form, "cboMic").SelectedItem, "Id"))
        Assert.Equal(devices.EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active).Select(Function(d) d.ID), ids("cboOut"))
        Dim formats = Field(Of ComboBox)(form, "cboFormato")
        Assert.Equal(Localization.T("Formats_List").Split("|"c), formats.Items.Cast(Of String)())
        Assert.StartsWith("MP3", formats.Text)
        Assert.True(Field(Of RadioButton)(form, "optSeparato").Checked)
        ' A last folder that is gone gives the default one, made if missing.
        Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyMusic), "DORRALIX Recorder - Recording")
        Assert.Equal(folder, Field(Of TextBox)(form, "txtCartella").Text)
        Assert.True(Directory.Exists(folder))
        ' A missing input mode is repaired to Mono and written to user.config at once.
        Assert.Equal(0, Field(Of ComboBox)(form, "cboInputMode").SelectedIndex)
        Assert.Equal("Mono", New MiriLor.My.MySettings().MicInputMode)
    End Sub

End Class
