' Stand-in for Windows speech (System.Speech) and for the JAWS/NVDA client
' (ScreenReaderAPIWrapper): what they are asked to say goes out as one line
' "[speech] <text>" on standard output.
Namespace System.Speech.Synthesis

    Public Class SpeechSynthesizer
        Implements IDisposable

        Public Property Rate As Integer
        Public Property Volume As Integer = 100

        Public Sub Speak(textToSpeak As String)
            Console.WriteLine("[speech] " & textToSpeak)
        End Sub

        Public Sub SpeakAsync(textToSpeak As String)
            Speak(textToSpeak)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace ScreenReaderAPIWrapper

    Public Class ScreenReader
        Public Property ScreenReaderNumber As Integer

        Public Sub SayString(text As String)
            Console.WriteLine("[speech] " & text)
        End Sub
    End Class

End Namespace
