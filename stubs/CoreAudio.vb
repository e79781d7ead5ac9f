' Stand-in for Windows Core Audio (NAudio.CoreAudioApi over COM), which this machine lacks.
' It offers two capture endpoints ("microphones") and one render endpoint ("speakers");
' only the members the program calls are here.
Imports System.Collections.Generic

Namespace NAudio.CoreAudioApi

    Public Enum DataFlow
        Render
        Capture
    End Enum

    Public Enum DeviceState
        Active = 1
    End Enum

    Public Enum Role
        Multimedia
    End Enum

    Public Enum AudioClientShareMode
        [Shared]
    End Enum

    Public Class MMDevice
        Public ReadOnly Property ID As String
        Public ReadOnly Property FriendlyName As String
        Public ReadOnly Property DataFlow As DataFlow
        ''' <summary>Environment variable naming the WAV file this endpoint captures.</summary>
        Friend ReadOnly Property SourceVariable As String

        Friend Sub New(id As String, name As String, flow As DataFlow, sourceVariable As String)
            Me.ID = id
            FriendlyName = name
            DataFlow = flow
            Me.SourceVariable = sourceVariable
        End Sub
    End Class

    Public Class MMDeviceEnumerator
        Implements IDisposable

        Friend Shared ReadOnly Devices As MMDevice() = {
            New MMDevice("{0.0.1.00000000}.{standin-mic-1}", "Microphone 1 (stand-in)", DataFlow.Capture, "STANDIN_MIC1_WAV"),
            New MMDevice("{0.0.1.00000000}.{standin-mic-2}", "Microphone 2 (stand-in)", DataFlow.Capture, "STANDIN_MIC2_WAV"),
            New MMDevice("{0.0.0.00000000}.{standin-speakers}", "Speakers (stand-in)", DataFlow.Render, "STANDIN_LOOPBACK_WAV")}

        ''' <summary>
        ''' The stateMask argument is ignored here, so every endpoint of the flow is returned.
        ''' NAudio passes it to Windows, which returns only endpoints in those states.
        ''' </summary>
        Public Function EnumerateAudioEndPoints(flow As DataFlow, stateMask As DeviceState) As List(Of MMDevice)
            Return Devices.Where(Function(d) d.DataFlow = flow).ToList()
        End Function

        ''' <summary>
        ''' Role is ignored here and the first endpoint of the flow is returned. Windows returns the
        ''' default endpoint set for that role.
        ''' </summary>
        Public Function GetDefaultAudioEndpoint(flow As DataFlow, role As Role) As MMDevice
            Return Devices.First(Function(d) d.DataFlow = flow)
        End Function

        Public Function GetDevice(id As String) As MMDevice
            Dim found = Devices.FirstOrDefault(Function(d) d.ID = id)
            If found Is Nothing Then Throw New ArgumentException("Element not found: " & id)
            Return found
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
