Public Class Localization
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return key
    End Function
    Public Shared Sub SetLanguage(code As String)
    End Sub
    Public Shared Sub ApplyToForm(f As Form, Optional useTagMap As Boolean = False)
    End Sub
End Class
Public Class LanguageManager
    Public Shared Event LanguageChanged()
    Public Shared Sub ChangeLanguage(code As String)
    End Sub
End Class
