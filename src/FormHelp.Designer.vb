Partial Class FormHelp

#Region "Controlli UI"
    Private panelTop As Panel
    Private txtSearch As TextBox
    Private btnSearch As Button
    Private lstTopics As ListBox
    Private txtContent As RichTextBox
    Private btnClose As Button
#End Region

End Class
