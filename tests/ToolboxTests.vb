Public Class ToolboxTests

    <Fact>
    Public Sub PeriodAndCommaWrapAroundTheToolbox()
        RunOnNewMap(Sub(main, map)
                        main.ToolDockForm.SSelect(32)
                        Press(map, Keys.OemPeriod)
                        Assert.Equal(0, main.ToolDockForm.selectedIndex)
                        Press(map, Keys.OemComma)
                        Assert.Equal(32, main.ToolDockForm.selectedIndex)
                        Press(map, Keys.OemComma)
                        Assert.Equal(31, map.ToolDockInteger)
                    End Sub)
    End Sub

End Class
