' Stand-in for NAudio's WASAPI capture and playback (Windows only). A capture delivers 48 kHz
' stereo IEEE float at real-time pace, every half of its latency as NAudio's capture thread
' reads, from the WAV file named by its endpoint's environment variable (looped; silence when
' unset). WasapiOut pulls its provider at real-time pace, once per 10 ms device period as
' shared-mode WASAPI does (never more than its latency), and, when STANDIN_SPEAKERS_WAV is set,
' writes what it played to that file.
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Threading
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Namespace NAudio.CoreAudioApi

    Public Class WasapiCapture
        Implements IDisposable

        Private ReadOnly _device As MMDevice
        Private ReadOnly _bufferMs As Integer
        Private _samples As Single()
        Private _readPos As Integer
        Private _thread As Thread
        Private _stopRequested As Boolean

        Public Event DataAvailable As EventHandler(Of WaveInEventArgs)
        Public Event RecordingStopped As EventHandler(Of StoppedEventArgs)

        Public Property WaveFormat As WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)

        ''' <summary>
        ''' useEventSync is ignored in this stub, whereas NAudio's WasapiCapture uses it to choose
        ''' event-driven capture over the polling loop used here.
        ''' </summary>
        Public Sub New(captureDevice As MMDevice, useEventSync As Boolean, audioBufferMillisecondsLength As Integer)
            _device = captureDevice
            _bufferMs = Math.Max(1, audioBufferMillisecondsLength)
        End Sub

        Public Sub StartRecording()
            If _thread IsNot Nothing Then Throw New InvalidOperationException("Previous recording still in progress")
            _samples = LoadSource(Environment.GetEnvironmentVariable(_device.SourceVariable))
            _stopRequested = False
            Dim context = SynchronizationContext.Current
            _thread = New Thread(Sub() CaptureLoop(context)) With {.IsBackground = True}
            _thread.Start()
        End Sub

        Public Sub StopRecording()
            _stopRequested = True
        End Sub

        Private Sub CaptureLoop(context As SynchronizationContext)
            Dim clock = Stopwatch.StartNew()
            Dim framesSent As Long = 0
            Dim failure As Exception = Nothing
            Try
                While Not _stopRequested
                    Thread.Sleep(Math.Max(1, _bufferMs \ 2))
                    Dim frames = CInt(CLng(clock.Elapsed.TotalSeconds * 48000) - framesSent)
                    If frames <= 0 Then Continue While
                    Dim buffer(frames * 8 - 1) As Byte
                    If _samples.Length > 0 Then
                        Dim data(frames * 2 - 1) As Single
                        For i = 0 To data.Length - 1
                            data(i) = _samples(_readPos)
                            _readPos = (_readPos + 1) Mod _samples.Length
                        Next
                        System.Buffer.BlockCopy(data, 0, buffer, 0, buffer.Length)
                    End If
                    framesSent += frames
                    RaiseEvent DataAvailable(Me, New WaveInEventArgs(buffer, buffer.Length))
                End While
            Catch ex As Exception
                failure = ex
            End Try
            _thread = Nothing
            Dim args As New StoppedEventArgs(failure)
            If context Is Nothing Then
                RaiseEvent RecordingStopped(Me, args)
            Else
                context.Post(Sub(state) RaiseEvent RecordingStopped(Me, args), Nothing)
            End If
        End Sub

        ''' <summary>Reads a WAV file whole as 48 kHz stereo float; empty when no file is named.</summary>
        Friend Shared Function LoadSource(path As String) As Single()
            If String.IsNullOrEmpty(path) Then Return New Single() {}
            Using reader As New MediaFoundationReader(path)
                Dim source As ISampleProvider = reader.ToSampleProvider()
                If source.WaveFormat.SampleRate <> 48000 Then source = New WdlResamplingSampleProvider(source, 48000)
                If source.WaveFormat.Channels = 1 Then source = New MonoToStereoSampleProvider(source)
                Dim all As New List(Of Single)
                Dim chunk(9599) As Single
                Dim read = source.Read(chunk, 0, chunk.Length)
                While read > 0
                    all.AddRange(chunk.Take(read))
                    read = source.Read(chunk, 0, chunk.Length)
                End While
                Return all.ToArray()
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            StopRecording()
            _thread?.Join(2000)
        End Sub
    End Class

End Namespace

Namespace NAudio.Wave

    Public Class WasapiLoopbackCapture
        Inherits WasapiCapture

        Public Sub New()
            Me.New(New MMDeviceEnumerator().GetDefaultAudioEndpoint(DataFlow.Render, Role.Multimedia))
        End Sub

        Public Sub New(captureDevice As MMDevice)
            MyBase.New(captureDevice, False, 100)
        End Sub
    End Class

    Public Class WasapiOut
        Implements IDisposable

        Private ReadOnly _latencyMs As Integer
        Private _provider As IWaveProvider
        Private _thread As Thread
        Private _stopRequested As Boolean

        Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs)

        ''' <summary>
        ''' device, shareMode and useEventSync are ignored in this stub and only the latency is
        ''' kept, whereas NAudio's WasapiOut plays on the given device in the given share mode.
        ''' </summary>
        Public Sub New(device As MMDevice, shareMode As AudioClientShareMode, useEventSync As Boolean, latency As Integer)
            _latencyMs = Math.Max(1, latency)
        End Sub

        ''' <summary>
        ''' Init here only stores the provider, whereas NAudio's Init also initializes the audio
        ''' client for the provider's format.
        ''' </summary>
        Public Sub Init(waveProvider As IWaveProvider)
            _provider = waveProvider
        End Sub

        Public Sub Play()
            If _provider Is Nothing Then Throw New InvalidOperationException("Must call Init first")
            If _thread IsNot Nothing Then Return
            _stopRequested = False
            Dim context = SynchronizationContext.Current
            _thread = New Thread(Sub() PlayLoop(context)) With {.IsBackground = True}
            _thread.Start()
        End Sub

        Public Sub [Stop]()
            _stopRequested = True
        End Sub

        Private Sub PlayLoop(context As SynchronizationContext)
            Dim format = _provider.WaveFormat
            Dim clock = Stopwatch.StartNew()
            Dim framesPlayed As Long = 0
            Dim failure As Exception = Nothing
            Dim outPath = Environment.GetEnvironmentVariable("STANDIN_SPEAKERS_WAV")
            Dim writer As WaveFileWriter = Nothing
            Try
                If Not String.IsNullOrEmpty(outPath) Then writer = New WaveFileWriter(outPath, format)
                While Not _stopRequested
                    Thread.Sleep(Math.Min(_latencyMs, 10))
                    Dim frames = CInt(CLng(clock.Elapsed.TotalSeconds * format.SampleRate) - framesPlayed)
                    framesPlayed += frames
                    If frames <= 0 Then Continue While
                    Dim buffer(frames * format.BlockAlign - 1) As Byte
                    Dim read = _provider.Read(buffer, 0, buffer.Length)
                    If read <= 0 Then Exit While
                    writer?.Write(buffer, 0, read)
                End While
            Catch ex As Exception
                failure = ex
            Finally
                writer?.Dispose()
            End Try
            _thread = Nothing
            Dim args As New StoppedEventArgs(failure)
            If context Is Nothing Then
                RaiseEvent PlaybackStopped(Me, args)
            Else
                context.Post(Sub(state) RaiseEvent PlaybackStopped(Me, args), Nothing)
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
            _thread?.Join(2000)
        End Sub
    End Class

End Namespace
