Public Class LocalizationTests

    <Fact>
    Public Sub TextIsFormattedOnlyWithArgumentsAndMissingKeyComesBack()
        Localization.SetLanguage("en")
        Dim template = Localization.T("Say_GainBg")
        Assert.Contains("{0}", template)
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
