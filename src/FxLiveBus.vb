''' <summary>
''' Shared events, raised through public methods, notify subscribers of changed effect settings or
''' preview gains; the class cannot be instantiated.
''' </summary>
Public NotInheritable Class FxLiveBus
    Private Sub New()
    End Sub

    Public Shared Event FxSettingsChanged()
    Public Shared Sub RaiseFxSettingsChanged()
        RaiseEvent FxSettingsChanged()
    End Sub

    Public Shared Event PreviewGainsChanged()
    Public Shared Sub RaisePreviewGainsChanged()
        RaiseEvent PreviewGainsChanged()
    End Sub
End Class
