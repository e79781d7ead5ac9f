' Serves the application settings from a plain-text user.config in the startup folder instead of
' the default per-user store. The file is read once into a dictionary when the provider is
' created. GetPropertyValues answers from that dictionary and falls back to each property's
' default. SetPropertyValues updates the dictionary and rewrites the whole file.
Imports System.Configuration
Imports System.IO

Public Class PortableSettingsProvider
    Inherits SettingsProvider

    Private ReadOnly _settingsPath As String
    Private _settings As Dictionary(Of String, String)

    Public Sub New()
        ' Store settings in the application's directory (portable mode)
        _settingsPath = Path.Combine(Application.StartupPath, "user.config")
        ' The file is read only here, so changes made to it on disk later are not seen by this
        ' instance.
        LoadSettings()
    End Sub

    Public Overrides Property ApplicationName As String
        Get
            Return Application.ProductName
        End Get
        Set(value As String)
            ' Not needed for portable mode
        End Set
    End Property

    Public Overrides Sub Initialize(name As String, config As Specialized.NameValueCollection)
        MyBase.Initialize(ApplicationName, config)
    End Sub

    ''' <summary>
    ''' Values are returned in serialized form, and the settings framework converts them to each
    ''' property's type.
    ''' </summary>
    Public Overrides Function GetPropertyValues(context As SettingsContext, collection As SettingsPropertyCollection) As SettingsPropertyValueCollection
        Dim values As New SettingsPropertyValueCollection()

        For Each prop As SettingsProperty In collection
            Dim value As New SettingsPropertyValue(prop)

            ' Load saved value or use default
            If _settings.ContainsKey(prop.Name) Then
                value.SerializedValue = _settings(prop.Name)
            Else
                value.SerializedValue = prop.DefaultValue
            End If

            values.Add(value)
        Next

        Return values
    End Function

    Public Overrides Sub SetPropertyValues(context As SettingsContext, collection As SettingsPropertyValueCollection)
        For Each value As SettingsPropertyValue In collection
            If value.SerializedValue IsNot Nothing Then
                ' Keys that are not in this collection stay in the dictionary and are written back
                ' as well, so saving one group of settings does not erase the others.
                _settings(value.Name) = value.SerializedValue.ToString()
            Else
                _settings(value.Name) = ""
            End If
        Next

        SaveSettings()
    End Sub

    Private Sub LoadSettings()
        _settings = New Dictionary(Of String, String)

        If File.Exists(_settingsPath) Then
            Try
                Dim lines = File.ReadAllLines(_settingsPath)
                For Each line In lines
                    If line.Contains("=") Then
                        ' Splitting at the first "=" only lets a value contain "=", and lines with
                        ' no "=" are skipped.
                        Dim parts = line.Split({"="c}, 2)
                        If parts.Length = 2 Then
                            ' "%25" is decoded last so an escaped literal survives. For example,
                            ' the text "%0A" is stored as "%250A", which the first two
                            ' replacements leave alone before it turns back into "%0A".
                            _settings(parts(0)) = parts(1).Replace("%0A", vbLf).Replace("%0D", vbCr).Replace("%25", "%")
                        End If
                    End If
                Next
            Catch
                ' Se il file è corrotto, parte vuoto
            End Try
        End If
    End Sub

    Private Sub SaveSettings()
        Try
            Dim lines As New List(Of String)
            For Each kvp In _settings
                ' "%", CR and LF are written as %25, %0D and %0A, so a value with line breaks stays
                ' on its own line; LoadSettings turns them back.
                lines.Add($"{kvp.Key}={kvp.Value.Replace("%", "%25").Replace(vbCr, "%0D").Replace(vbLf, "%0A")}")
            Next
            ' If writing fails, the in-memory values are kept, so the session keeps using them
            ' while the file stays as it was.
            File.WriteAllLines(_settingsPath, lines)
        Catch ex As Exception
            ' Gli errori di scrittura (es. permessi di scrittura) sono registrati e mostrati all'utente
            Logger.Error($"Errore salvataggio impostazioni: {ex.Message}", "Settings")
            MessageBox.Show(Localization.T("Msg_ErrSaveSettings", ex.Message), Localization.T("App_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
