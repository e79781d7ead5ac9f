Imports ScreenReaderAPIWrapper
Imports System.Speech.Synthesis
Imports System.Runtime.InteropServices

''' <summary>
''' Gestore centralizzato per screen reader con rilevamento automatico del lettore attivo.
''' Utilizza ScreenReaderAPIWrapper per JAWS e NVDA, System.Speech.Synthesis per Narrator e fallback.
''' </summary>
Public Class ScreenReaderManager

    ''' <summary>
    ''' The wrapper is used only when JAWS or NVDA is detected; everything else goes through SAPI.
    ''' </summary>
    Private ReadOnly _voce As New ScreenReader()
    Private ReadOnly _speechSynthesizer As SpeechSynthesizer
    Private _attivo As Boolean = True

#Region "Rilevamento Screen Reader"

    ''' <summary>
    ''' Enumera i tipi di screen reader supportati
    ''' </summary>
    Private Enum ScreenReaderType
        None
        JAWS
        NVDA
        Narrator
    End Enum

    ''' <summary>
    ''' Rileva automaticamente quale screen reader è attualmente attivo
    ''' </summary>
    ''' <returns>Screen reader attivo o None se non ne viene rilevato nessuno</returns>
    Private Function DetectActiveScreenReader() As ScreenReaderType
        ' Controllo JAWS - cerca la finestra di JAWS
        If FindWindow("JFWUI2", Nothing) <> IntPtr.Zero Then
            ' Checks run in this order and the first match wins, so JAWS beats NVDA and both beat
            ' Narrator.
            Return ScreenReaderType.JAWS
        End If

        ' Controllo NVDA - cerca la finestra di NVDA
        If FindWindow("wxWindowClassNR", "NVDA") <> IntPtr.Zero Then
            Return ScreenReaderType.NVDA
        End If

        ' Controllo Narrator - controlla se il processo è in esecuzione
        Try
            ' Narrator is detected only by process name. If the process list cannot be read, the
            ' result falls through to None, which still speaks through SAPI.
            Dim narratorProcesses = Process.GetProcessesByName("Narrator")
            If narratorProcesses.Length > 0 Then
                Return ScreenReaderType.Narrator
            End If
        Catch
            ' Ignora errori durante la ricerca del processo
        End Try

        ' Nessuno screen reader rilevato - SAPI disponibile come fallback
        Return ScreenReaderType.None
    End Function

#End Region

#Region "P/Invoke per Rilevamento"

    ''' <summary>
    ''' FindWindow returns zero when no top-level window matches the class and title.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function FindWindow(lpClassName As String, lpWindowName As String) As IntPtr
    End Function

#End Region

#Region "Inizializzazione"

    Public Sub New()
        ' Imposta modalità automatica screen reader
        _voce.ScreenReaderNumber = 1

        ' Inizializza SAPI come fallback
        Try
            ' If creation fails the synthesizer stays Nothing, and every SAPI path checks for
            ' that. Only JAWS and NVDA can then speak.
            _speechSynthesizer = New SpeechSynthesizer()
            _speechSynthesizer.Rate = 0
            _speechSynthesizer.Volume = 100
        Catch
            ' Se SAPI non è disponibile, il sintetizzatore resta Nothing
        End Try
    End Sub

#End Region

#Region "Metodi di Parlato"

    ''' <summary>
    ''' Fa parlare lo screen reader.
    ''' Utilizza ScreenReaderAPIWrapper per JAWS/NVDA e System.Speech.Synthesis per Narrator/fallback.
    ''' </summary>
    ''' <param name="messaggio">Messaggio da parlare</param>
    Public Sub SayString(messaggio As String)
        If Not _attivo OrElse String.IsNullOrWhiteSpace(messaggio) Then
            Return
        End If

        ' Detection runs on every call, so starting or closing a screen reader takes effect on the
        ' next message.
        Dim activeScreenReader = DetectActiveScreenReader()
        Dim screenReaderParlato = False

        ' Prova prima con ScreenReaderAPIWrapper per JAWS/NVDA
        Try
            Select Case activeScreenReader
                Case ScreenReaderType.JAWS, ScreenReaderType.NVDA
                    _voce.SayString(messaggio)
                    ' Any exception leaves the flag False, so SAPI gets one more attempt below.
                    ' Without a synthesizer the message is dropped.
                    screenReaderParlato = True
                Case ScreenReaderType.None, ScreenReaderType.Narrator
                    ' Per Narrator e None usa SAPI fallback
                    If _speechSynthesizer IsNot Nothing Then
                        ' SpeakAsync returns at once and queues the text, so messages sent close
                        ' together are spoken one after another.
                        _speechSynthesizer.SpeakAsync(messaggio)
                        screenReaderParlato = True
                    End If
            End Select
        Catch ex As Exception
            ' In caso di errore, prova il fallback
            screenReaderParlato = False
        End Try

        ' Se lo screen reader non ha parlato, usa SAPI
        If Not screenReaderParlato AndAlso _speechSynthesizer IsNot Nothing Then
            Try
                _speechSynthesizer.SpeakAsync(messaggio)
            Catch
                ' Ignora errori nel fallback finale
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Parla sincrona con screen reader - aspetta che finisca
    ''' </summary>
    ''' <param name="messaggio">Messaggio da parlare</param>
    Public Sub SayStringSync(messaggio As String)
        If Not _attivo OrElse String.IsNullOrWhiteSpace(messaggio) Then
            Return
        End If

        Dim activeScreenReader = DetectActiveScreenReader()

        Try
            Select Case activeScreenReader
                Case ScreenReaderType.JAWS, ScreenReaderType.NVDA
                    ' For JAWS and NVDA this is the same call as SayString; only the SAPI branch
                    ' uses the blocking Speak.
                    _voce.SayString(messaggio)
                Case ScreenReaderType.None, ScreenReaderType.Narrator
                    If _speechSynthesizer IsNot Nothing Then
                        ' Speak blocks the calling thread until the text has been spoken.
                        _speechSynthesizer.Speak(messaggio)
                    End If
            End Select
        Catch
            ' Ignora errori
        End Try
    End Sub

#End Region

#Region "Proprietà"

    ''' <summary>
    ''' Controlla se la classe è abilitata
    ''' </summary>
    Public Property Attivo As Boolean
        Get
            Return _attivo
        End Get
        Set(value As Boolean)
            _attivo = value
            ' Disabling also sets the wrapper's reader number to 0, and enabling restores 1, the
            ' value set in the constructor.
            _voce.ScreenReaderNumber = If(value, 1, 0)
        End Set
    End Property

    ''' <summary>
    ''' Controlla la velocità di lettura per il fallback SAPI
    ''' </summary>
    Public Property SapiRate As Integer
        Get
            Return If(_speechSynthesizer?.Rate, 0)
        End Get
        Set(value As Integer)
            If _speechSynthesizer IsNot Nothing Then
                ' Clamped to SAPI's range of -10 to 10, so 15 becomes 10. Without a synthesizer
                ' the value is dropped and reads back as 0.
                _speechSynthesizer.Rate = Math.Max(-10, Math.Min(10, value))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Controlla il volume per il fallback SAPI
    ''' </summary>
    Public Property SapiVolume As Integer
        Get
            Return If(_speechSynthesizer?.Volume, 100)
        End Get
        Set(value As Integer)
            If _speechSynthesizer IsNot Nothing Then
                ' Clamped to 0 to 100. Without a synthesizer it reads back as 100.
                _speechSynthesizer.Volume = Math.Max(0, Math.Min(100, value))
            End If
        End Set
    End Property

#End Region

#Region "Metodi di Utilità"

    ''' <summary>
    ''' Ottiene informazioni sull'attuale screen reader attivo
    ''' </summary>
    ''' <returns>Informazioni sullo screen reader rilevato</returns>
    Public Function GetActiveScreenReaderInfo() As String
        Dim activeScreenReader = DetectActiveScreenReader()

        Select Case activeScreenReader
            Case ScreenReaderType.JAWS
                Return "JAWS rilevato - usando ScreenReaderAPIWrapper"
            Case ScreenReaderType.NVDA
                Return "NVDA rilevato - usando ScreenReaderAPIWrapper"
            Case ScreenReaderType.Narrator
                Return "Narrator rilevato - usando System.Speech.Synthesis"
            Case Else
                Return "Nessuno screen reader rilevato - usando SAPI fallback"
        End Select
    End Function

#End Region

#Region "Disposizione"

    Public Sub Dispose()
        Try
            ' Only the SAPI synthesizer is released here.
            _speechSynthesizer?.Dispose()
        Catch
            ' Ignora errori durante la disposizione
        End Try
    End Sub

#End Region

End Class
