' Stand-in for NAudio's Media Foundation classes (mfplat.dll is Windows only). The reader
' decodes WAV (plain or WAVE_FORMAT_EXTENSIBLE) through NAudio.Core's WaveFileReader and MP3
' through the NLayer package; the resampler converts with NAudio.Core's sample providers.
Imports NAudio.Wave.SampleProviders

Namespace NAudio.MediaFoundation

    Public NotInheritable Class MediaFoundationApi
        ''' <summary>
        ''' This does nothing here. NAudio's Startup calls MFStartup.
        ''' </summary>
        Public Shared Sub Startup()
        End Sub

        Public Shared Sub Shutdown()
        End Sub
    End Class

End Namespace

Namespace NAudio.Wave

    Public Class MediaFoundationReader
        Inherits WaveStream

        Private ReadOnly _wav As WaveFileReader
        Private ReadOnly _mp3 As NLayer.MpegFile
        Private ReadOnly _format As WaveFormat

        Public Sub New(file As String)
            ' Only the .mp3 extension picks the MP3 path. Every other file is opened as WAV, so
            ' formats Media Foundation decodes, such as AAC or WMA, fail here.
            If IO.Path.GetExtension(file).Equals(".mp3", StringComparison.OrdinalIgnoreCase) Then
                _mp3 = New NLayer.MpegFile(file)
                ' MP3 comes out as 32-bit float here. NAudio's reader with default settings asks
                ' for PCM.
                _format = WaveFormat.CreateIeeeFloatWaveFormat(_mp3.SampleRate, _mp3.Channels)
            Else
                _wav = New WaveFileReader(file)
                _format = _wav.WaveFormat
                ' WAVE_FORMAT_EXTENSIBLE (24/32-bit or multichannel files): the same samples under
                ' the plain PCM or IEEE float tag named by the first bytes of its SubFormat GUID.
                If _format.Encoding = WaveFormatEncoding.Extensible Then
                    Dim subFormat = BitConverter.ToInt16(DirectCast(_format, WaveFormatExtraData).ExtraData, 6)
                    _format = If(subFormat = 3, WaveFormat.CreateIeeeFloatWaveFormat(_format.SampleRate, _format.Channels),
                                 New WaveFormat(_format.SampleRate, _format.BitsPerSample, _format.Channels))
                End If
            End If
        End Sub

        Public Overrides ReadOnly Property WaveFormat As WaveFormat
            Get
                Return _format
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Return If(_wav IsNot Nothing, _wav.Length, _mp3.Length)
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Return If(_wav IsNot Nothing, _wav.Position, _mp3.Position)
            End Get
            Set(value As Long)
                If _wav IsNot Nothing Then _wav.Position = value Else _mp3.Position = value
            End Set
        End Property

        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            If _wav IsNot Nothing Then Return _wav.Read(buffer, offset, count)
            Dim samples(count \ 4 - 1) As Single
            Dim got = _mp3.ReadSamples(samples, 0, samples.Length)
            System.Buffer.BlockCopy(samples, 0, buffer, offset, got * 4)
            Return got * 4
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                _wav?.Dispose()
                _mp3?.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public Class MediaFoundationResampler
        Implements IWaveProvider, IDisposable

        Private ReadOnly _output As IWaveProvider

        ''' <summary>
        ''' The value is stored but never read here. NAudio passes it to the Media Foundation
        ''' resampler, which takes 1 to 60.
        ''' </summary>
        Public Property ResamplerQuality As Integer = 60

        Public Sub New(sourceProvider As IWaveProvider, outputFormat As WaveFormat)
            Dim samples = sourceProvider.ToSampleProvider()
            If samples.WaveFormat.Channels = 1 AndAlso outputFormat.Channels = 2 Then samples = New MonoToStereoSampleProvider(samples)
            If samples.WaveFormat.SampleRate <> outputFormat.SampleRate Then samples = New WdlResamplingSampleProvider(samples, outputFormat.SampleRate)
            ' Any non-float output format becomes 16-bit PCM here, whatever bit depth outputFormat
            ' asks for, and stereo input is never mixed down to mono. NAudio's resampler produces
            ' the requested format.
            _output = If(outputFormat.Encoding = WaveFormatEncoding.IeeeFloat, New SampleToWaveProvider(samples), DirectCast(New SampleToWaveProvider16(samples), IWaveProvider))
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat Implements IWaveProvider.WaveFormat
            Get
                Return _output.WaveFormat
            End Get
        End Property

        Public Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer Implements IWaveProvider.Read
            Return _output.Read(buffer, offset, count)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
