Option Strict On
Option Explicit On
Option Infer On

Imports System

Namespace AudioFx
Friend Module FxHelpers
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Function DbToLin(db As Single) As Single
        ' Converts decibels to a linear amplitude factor as 10^(db/20); for example, -6 dB gives
        ' about 0.501 and 0 dB gives exactly 1.
        Return CSng(Math.Pow(10.0, db / 20.0))
    End Function

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Function LinToDb(lin As Single) As Single
        ' Zero, negative and near-zero input return -120 instead of the infinite or NaN result of
        ' Log10.
        If lin <= 0.000000000001F Then Return -120.0F
        ' Computes the amplitude inverse of DbToLin, so 0.5 gives about -6.02 dB and 1 gives 0 dB.
        Return CSng(20.0 * Math.Log10(lin))
    End Function

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Function Clamp(value As Integer, lo As Integer, hi As Integer) As Integer
        ' The lower bound is tested first, so when lo exceeds hi, a value below lo returns lo.
        If value < lo Then Return lo
        If value > hi Then Return hi
        Return value
    End Function

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Function ClampF(value As Single, lo As Single, hi As Single) As Single
        ' A NaN value fails both comparisons and is returned unchanged.
        If value < lo Then Return lo
        If value > hi Then Return hi
        Return value
    End Function
End Module
End Namespace
