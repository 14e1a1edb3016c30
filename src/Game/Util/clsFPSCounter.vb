Imports System.Runtime.CompilerServices

Namespace Game.Util
Public Class clsFPSCounter

    Public count As Integer
    Public curr As Integer
    Public start As Integer
    Public gFPS As Integer

    ''' <summary>
    ''' Call this once per frame. Once 1000 ms of TickCount have passed, the frames counted so far
    ''' become gFPS and counting restarts.
    ''' </summary>
    Public Sub CalculateFPS()
        curr = Environment.TickCount

        If start + 1000 <= curr Then
            start = Environment.TickCount
            gFPS = count
            count = 0
        Else
            count += 1

        End If
    End Sub

    Public ReadOnly Property FPS()
        Get
            Return gFPS
        End Get
    End Property

End Class
End Namespace
