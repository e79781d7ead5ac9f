Imports System.Reflection

Public Class StartupTests

    <Fact>
    Public Sub SettingSavedIsReadBackByNewSettingsObject()
        Dim first As New MiriLor.My.MySettings()
        Dim folder = "/tmp/rec-" & Guid.NewGuid().ToString("N")
        first.LastFolder = folder
        first.Fx_Mic_Comp_Ratio = 4.5D
        first.Save()

        Dim second As New MiriLor.My.MySettings()
        Assert.Equal(folder, second.LastFolder)
        Assert.Equal(4.5D, second.Fx_Mic_Comp_Ratio)
    End Sub

    <Fact>
    Public Sub MainFormLoadsWithStandInDevices()
        Using form As New Form1()
            form.Show()
            Application.DoEvents()
            Dim mics = DirectCast(GetType(Form1).GetField("cboMic", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), ComboBox)
            Dim outs = DirectCast(GetType(Form1).GetField("cboOut", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), ComboBox)
            Assert.Equal(2, mics.Items.Count)
            Assert.Equal(1, outs.Items.Count)
            Assert.Contains("Speakers", outs.Items(0).ToString())
        End Using
    End Sub

End Class
