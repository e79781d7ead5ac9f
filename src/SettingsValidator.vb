''' <summary>
''' Validatore per assicurare che le impostazioni siano sempre valide
''' </summary>
Public NotInheritable Class SettingsValidator
    ''' <summary>
    ''' The private constructor keeps the class from being instantiated, so callers use only its
    ''' Shared members.
    ''' </summary>
    Private Sub New()
    End Sub



    ''' <summary>
    ''' Valida e corregge le impostazioni della Channel Strip
    ''' </summary>

    Private Shared Sub ValidateChannelStripSettings()
        ' The clamp lambdas below capture this flag, so both the zero-default checks and the range
        ' clamps can mark the settings as changed.
        Dim corrected = False

        ' Helper function to clamp values
        Dim clampInt = Function(v As Integer, lo As Integer, hi As Integer) As Integer
                           ' Both bounds are inclusive. For example, an HPF of 500 Hz returns 200
                           ' and sets corrected, while 150 is returned unchanged.
                           If v < lo Then
                               corrected = True
                               Return lo
                           End If
                           If v > hi Then
                               corrected = True
                               Return hi
                           End If
                           Return v
                       End Function

        ' This is the same clamp for Decimal settings, used only for the compressor ratio.
        Dim clampDec = Function(v As Decimal, lo As Decimal, hi As Decimal) As Decimal
                           If v < lo Then
                               corrected = True
                               Return lo
                           End If
                           If v > hi Then
                               corrected = True
                               Return hi
                           End If
                           Return v
                       End Function

        ' HPF settings
        If My.MySettings.Default.Fx_Mic_Hpf_Hz = 0 Then
            ' A stored 0 is treated as unset and replaced with a default before clamping. The same
            ' rule applies to each setting checked this way, so 0 can never survive for them, even
            ' where 0 lies inside the allowed range.
            My.MySettings.Default.Fx_Mic_Hpf_Hz = 80
            corrected = True
        End If
        My.MySettings.Default.Fx_Mic_Hpf_Hz = clampInt(My.MySettings.Default.Fx_Mic_Hpf_Hz, 20, 200)

        ' Gate settings
        If My.MySettings.Default.Fx_Mic_Gate_ThresholdDb = 0 Then
            ' With the 0-means-unset rule, a gate threshold of 0 dB becomes -55 even though the
            ' clamp range -90 to 0 would accept 0.
            My.MySettings.Default.Fx_Mic_Gate_ThresholdDb = -55
            corrected = True
        End If
        My.MySettings.Default.Fx_Mic_Gate_ThresholdDb = clampInt(My.MySettings.Default.Fx_Mic_Gate_ThresholdDb, -90, 0)

        If My.MySettings.Default.Fx_Mic_Gate_ReleaseMs = 0 Then
            My.MySettings.Default.Fx_Mic_Gate_ReleaseMs = 120
            corrected = True
        End If
        My.MySettings.Default.Fx_Mic_Gate_ReleaseMs = clampInt(My.MySettings.Default.Fx_Mic_Gate_ReleaseMs, 10, 1000)

        ' Compressor settings
        If My.MySettings.Default.Fx_Mic_Comp_ThresholdDb = 0 Then
            My.MySettings.Default.Fx_Mic_Comp_ThresholdDb = -18
            corrected = True
        End If
        My.MySettings.Default.Fx_Mic_Comp_ThresholdDb = clampInt(My.MySettings.Default.Fx_Mic_Comp_ThresholdDb, -40, 0)

        If My.MySettings.Default.Fx_Mic_Comp_Ratio = 0 Then
            My.MySettings.Default.Fx_Mic_Comp_Ratio = 3
            corrected = True
        End If
        ' For example, a ratio of 20 is clamped to 12 and a ratio of 0.5 is raised to 1.
        My.MySettings.Default.Fx_Mic_Comp_Ratio = clampDec(My.MySettings.Default.Fx_Mic_Comp_Ratio, 1, 12)

        If My.MySettings.Default.Fx_Mic_Comp_AttackMs = 0 Then
            My.MySettings.Default.Fx_Mic_Comp_AttackMs = 10
            corrected = True
        End If
        My.MySettings.Default.Fx_Mic_Comp_AttackMs = clampInt(My.MySettings.Default.Fx_Mic_Comp_AttackMs, 0, 100)

        If My.MySettings.Default.Fx_Mic_Comp_ReleaseMs = 0 Then
            My.MySettings.Default.Fx_Mic_Comp_ReleaseMs = 120
            corrected = True
        End If
        My.MySettings.Default.Fx_Mic_Comp_ReleaseMs = clampInt(My.MySettings.Default.Fx_Mic_Comp_ReleaseMs, 20, 1000)

        ' Makeup gain has no zero default, so 0 dB stays valid and only values outside 0 to 24 are
        ' corrected.
        My.MySettings.Default.Fx_Mic_Comp_MakeupDb = clampInt(My.MySettings.Default.Fx_Mic_Comp_MakeupDb, 0, 24)

        ' Limiter settings
        If My.MySettings.Default.Fx_Master_Limiter_ThresholdDb = 0 Then
            My.MySettings.Default.Fx_Master_Limiter_ThresholdDb = -1
            corrected = True
        End If
        My.MySettings.Default.Fx_Master_Limiter_ThresholdDb = clampInt(My.MySettings.Default.Fx_Master_Limiter_ThresholdDb, -12, 0)

        ' Look-ahead likewise keeps 0 as a valid value and is only clamped to 0 to 10 ms.
        My.MySettings.Default.Fx_Master_Limiter_LookAheadMs = clampInt(My.MySettings.Default.Fx_Master_Limiter_LookAheadMs, 0, 10)

        ' Salva solo se ci sono state correzioni
        If corrected Then
            Try
                My.MySettings.Default.Save()
            Catch
                ' Ignora errori di salvataggio
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Valida tutte le impostazioni critiche
    ''' </summary>
    Public Shared Function ValidateAllSettings() As List(Of ValidationError)
        ' The settings are only read here and never changed, so the caller decides what to do with
        ' the returned list. An empty list means every check passed.
        Dim errors As New List(Of ValidationError)

        ' Any exception while reading settings is turned into a single "General" entry instead of
        ' being thrown to the caller.
        Try

            ' Valida guadagni (0-200%)
            If My.MySettings.Default.RecMicGainPercent < 0 OrElse My.MySettings.Default.RecMicGainPercent > 200 Then
                errors.Add(New ValidationError("RecMicGainPercent", "Guadagno microfono fuori range"))
            End If

            If My.MySettings.Default.RecLoopGainPercent < 0 OrElse My.MySettings.Default.RecLoopGainPercent > 200 Then
                errors.Add(New ValidationError("RecLoopGainPercent", "Guadagno loopback fuori range"))
            End If

            ' Verifica che il file di sottofondo esista se impostato
            If Not String.IsNullOrEmpty(My.MySettings.Default.BgFilePath) AndAlso
               Not IO.File.Exists(My.MySettings.Default.BgFilePath) Then
                errors.Add(New ValidationError("BgFilePath", "File sottofondo non trovato"))
            End If

        Catch ex As Exception
            errors.Add(New ValidationError("General", "Errore validazione: " & ex.Message))
        End Try

        Return errors
    End Function

    ''' <summary>
    ''' Corregge automaticamente problemi comuni nelle impostazioni
    ''' </summary>
    Public Shared Sub FixCommonIssues()
        ' These checks match the ones in ValidateAllSettings, but instead of reporting they reset
        ' out-of-range gains to 100 and clear a missing background path.
        Try

            ' Correggi limiti guadagno
            If My.MySettings.Default.RecMicGainPercent < 0 OrElse My.MySettings.Default.RecMicGainPercent > 200 Then
                My.MySettings.Default.RecMicGainPercent = 100
            End If

            If My.MySettings.Default.RecLoopGainPercent < 0 OrElse My.MySettings.Default.RecLoopGainPercent > 200 Then
                My.MySettings.Default.RecLoopGainPercent = 100
            End If

            If Not String.IsNullOrEmpty(My.MySettings.Default.BgFilePath) AndAlso
               Not IO.File.Exists(My.MySettings.Default.BgFilePath) Then
                My.MySettings.Default.BgFilePath = ""
            End If

            ' The settings are saved every time, whether or not anything was changed above.
            My.MySettings.Default.Save()

        Catch ex As Exception
            ' Ignora errori di correzione automatica
        End Try
    End Sub

    ''' <summary>
    ''' Valida le impostazioni al startup
    ''' </summary>
    Public Shared Sub ValidateAndFixOnStartup()
        Try
            ' Channel-strip validation runs only when this call throws, and it is not run after a
            ' successful call.
            FixCommonIssues()

        Catch ex As Exception
            ValidateChannelStripSettings() ' Fallback minimo
        End Try
    End Sub
End Class
