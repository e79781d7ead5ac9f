''' <summary>
''' Checks the localization layer from three sides. The first test opens the settings window from
''' the main window's menu; its handler says Yes to each message box and, on the settings window,
''' picks the third language (English), applies it and closes. The test then checks both box texts,
''' the saved setting read back by a fresh MySettings, and that the settings label and the main
''' window's controls now carry English text. The second test checks T itself: an English template
''' with {0}, a different Italian text, an unsupported language falling back to English, formatting
''' with an argument, and a missing key returned as it is. The third checks that ApplyToForm
''' translates a tagged label inside a group box but not a tagged text box.
''' </summary>
Public Class LocalizationTests
    Inherits ProgramTest

    ''' <summary>Settings window, General tab: a language chosen and applied reaches the open windows and the next start.</summary>
    <Fact>
    Public Sub LanguageAppliedInSettingsWindowRetranslatesOpenWindowsAndIsSaved()
        settings.UILanguage = "it"
        settings.Save()
        Dim form = NewForm()
        Dim confirm = Localization.T("Msg_ConfirmChangeLanguage")
        Dim label As String = Nothing
        Dim boxes As New List(Of String)
        Answering(Sub() Field(Of ToolStripMenuItem)(form, "miPrefs").PerformClick(),
                  Sub(f)
                      If IsBox(f) Then
                          boxes.Add(BoxText(f))
                          f.DialogResult = DialogResult.Yes
                      Else
                          ' The choices are posted with BeginInvoke, so they run later on the
                          ' message loop, after this handler has returned.
                          f.BeginInvoke(Sub()
                                            Field(Of ComboBox)(f, "cboUILang").SelectedIndex = 2
                                            Field(Of Button)(f, "btnApplyLang").PerformClick()
                                            label = Field(Of Label)(f, "lblUILang").Text
                                            f.Close()
                                        End Sub)
                      End If
                  End Sub)

        Assert.Equal({confirm, Localization.T("Msg_LanguageApplied", "English")}, boxes.ToArray())
        Assert.Equal("en", New MiriLor.My.MySettings().UILanguage)
        Assert.Equal(Localization.T("Settings_Lbl_UILanguage"), label)
        Assert.Equal(Localization.T("Btn_StartTestRec"), Field(Of Button)(form, "btnTestRec").Text)
        Assert.Equal(Localization.T("Menu_Exit"), Field(Of ToolStripMenuItem)(form, "miExit").Text)
        ' The confirmation text captured in Italian before the switch no longer matches, which
        ' shows that T now serves English.
        Assert.NotEqual(confirm, Localization.T("Msg_ConfirmChangeLanguage"))
    End Sub

    <Fact>
    Public Sub TextIsFormattedOnlyWithArgumentsMissingKeyComesBackAndUnsupportedLanguageIsEnglish()
        Localization.SetLanguage("en")
        Dim template = Localization.T("Say_GainBg")
        Assert.Contains("{0}", template)
        Localization.SetLanguage("it")
        Assert.NotEqual(template, Localization.T("Say_GainBg"))
        Localization.SetLanguage("de")
        Assert.Equal(template, Localization.T("Say_GainBg"))
        Dim formatted = Localization.T("Say_GainBg", 75)
        Assert.Contains("75", formatted)
        Assert.DoesNotContain("{0}", formatted)
        Assert.Equal("No_Such_Key_Anywhere", Localization.T("No_Such_Key_Anywhere"))
    End Sub

    <Fact>
    Public Sub ApplyToFormSetsTaggedLabelAndLeavesTextBoxAlone()
        Localization.SetLanguage("en")
        Using form As New Form()
            Dim group As New GroupBox With {.Tag = "App_Title"}
            Dim label As New Label With {.Tag = "Tray_Exit", .Text = "x"}
            Dim box As New TextBox With {.Tag = "Tray_Exit", .Text = "typed by user"}
            group.Controls.Add(label)
            form.Controls.AddRange({group, box})
            Localization.ApplyToForm(form, True)
            Assert.Equal(Localization.T("Tray_Exit"), label.Text)
            Assert.NotEqual("Tray_Exit", label.Text)
            Assert.Equal("typed by user", box.Text)
        End Using
    End Sub

End Class
