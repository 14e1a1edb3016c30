''' <summary>
''' Checks clsFPSCounter: CalculateFPS only counts calls until 1000 ticks have passed since start,
''' then moves the count into FPS and resets it, even when start is Integer.MaxValue.
''' </summary>
Public Class FPSCounterTests

    <Fact>
    Public Sub FramesCountedOverOneSecondBecomeTheRate()
        Dim counter As New MapEditor.Game.Util.clsFPSCounter With {.start = Environment.TickCount}
        For i = 1 To 5
            counter.CalculateFPS()
        Next
        Assert.Equal(0, counter.FPS)

        counter.start -= 1000
        counter.CalculateFPS()
        Assert.Equal(5, counter.FPS)
        Assert.Equal(0, counter.count)

        ' Just before TickCount wraps, start + 1000 is past Integer.MaxValue.
        counter.start = Integer.MaxValue
        counter.count = 3
        counter.CalculateFPS()
        Assert.Equal(3, counter.FPS)
    End Sub

End Class
