''' <summary>
''' Checks the ways of choosing a tile: the period and comma keys, a toolbox click, the mouse wheel,
''' digit slots, and the back mouse button, which places the choice.
''' </summary>
Public Class ToolboxTests

    <Fact>
    Public Sub PeriodAndCommaWrapAroundTheToolbox()
        RunOnNewMap(Sub(main, map)
                        ' With 33 images numbered 0 to 32, period wraps from 32 to 0 and comma
                        ' wraps from 0 back to 32, and the map's ToolDockInteger follows.
                        main.ToolDockForm.SSelect(32)
                        Press(map, Keys.OemPeriod)
                        Assert.Equal(0, main.ToolDockForm.selectedIndex)
                        Press(map, Keys.OemComma)
                        Assert.Equal(32, main.ToolDockForm.selectedIndex)
                        Press(map, Keys.OemComma)
                        Assert.Equal(31, map.ToolDockInteger)
                    End Sub)
    End Sub

    <Fact>
    Public Sub ClickWheelSlotsAndBackButtonUseTheSelection()
        RunOnNewMap(Sub(main, map)
                        Raise(main.ToolDockForm.pnlImages.Controls(7), "OnClick", EventArgs.Empty)
                        Assert.Equal(7, map.ToolDockInteger)
                        ' A wheel delta of -120 moves to the next image, and +120 moves to the
                        ' previous one.
                        Raise(map, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 0, 0, -120))
                        Assert.Equal(8, main.ToolDockForm.selectedIndex)
                        Raise(map, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 0, 0, 120))
                        Assert.Equal(7, main.ToolDockForm.selectedIndex)

                        ' Shift+3 keeps 7 under 3; after 1 moves the selection to 24, pressing 3
                        ' brings 7 back.
                        Press(map, Keys.D3 Or Keys.Shift, Keys.D1)
                        Assert.Equal(24, main.ToolDockForm.selectedIndex)
                        Press(map, Keys.D3)
                        Assert.Equal(7, main.ToolDockForm.selectedIndex)

                        Raise(map.pnlDisplay, "OnMouseClick", New MouseEventArgs(MouseButtons.XButton1, 1, 0, 0, 0))
                        Assert.Equal(7, ItemAt(map, 1, 1).IImage)
                    End Sub)
    End Sub

End Class
