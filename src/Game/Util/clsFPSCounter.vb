Namespace Game.Util
Public Class clsFPSCounter

    Public count As Integer
    Public curr As Integer
    Public start As Integer
    Public gFPS As Integer

    ''' <summary>
    ''' Call this once per frame. Once 1000 ms of TickCount have passed, the frames counted so far
    ''' become gFPS and counting restarts. The time passed is taken modulo 2^32, so it stays right
    ''' when TickCount wraps after about 25 days.
    ''' </summary>
    Public Sub CalculateFPS()
        curr = Environment.TickCount

        If ((CLng(curr) - start) And &HFFFFFFFFL) >= 1000 Then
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
