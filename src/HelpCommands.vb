Module HelpCommands

    ' Apre l'help, opzionalmente da una sezione specifica
    Public Sub ShowHelp(owner As IWin32Window, Optional startId As String = Nothing)
        FormHelp.ShowHelp(owner, startId)
    End Sub

End Module
