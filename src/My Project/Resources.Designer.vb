'------------------------------------------------------------------------------
' Risorse dell'applicazione (My.Resources): i suoni dell'interfaccia, incorporati
' dalla cartella Resources come file WAV.
'------------------------------------------------------------------------------
Option Strict On
Option Explicit On

Imports System.IO

Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private Function GetSound(name As String) As UnmanagedMemoryStream
            Return CType(GetType(Resources).Assembly.GetManifestResourceStream("MiriLor." & name & ".wav"), UnmanagedMemoryStream)
        End Function

        Friend ReadOnly Property StartAppSoft As UnmanagedMemoryStream
            Get
                Return GetSound("StartAppSoft")
            End Get
        End Property

        Friend ReadOnly Property StartRecording As UnmanagedMemoryStream
            Get
                Return GetSound("StartRecording")
            End Get
        End Property

        Friend ReadOnly Property StopRecording As UnmanagedMemoryStream
            Get
                Return GetSound("StopRecording")
            End Get
        End Property

        Friend ReadOnly Property ExitApp02 As UnmanagedMemoryStream
            Get
                Return GetSound("ExitApp02")
            End Get
        End Property

        Friend ReadOnly Property OpenMenu As UnmanagedMemoryStream
            Get
                Return GetSound("OpenMenu")
            End Get
        End Property

    End Module

End Namespace
