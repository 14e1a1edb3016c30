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
    End Sub

End Class
