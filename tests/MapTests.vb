Imports Buffer = MapEditor.frmMain.ImageBuffer

Public Class MapTests

    ''' <summary>
    ''' Each key with Shift, the cell it looks at from the cursor at (1, 1), that cell's side it
    ''' writes and the neighbour's facing side.
    ''' </summary>
    Private Shared ReadOnly Sides As Object()() = {
        New Object() {Keys.W, 1, -21, "N", "S"}, New Object() {Keys.S, 1, 23, "S", "N"},
        New Object() {Keys.A, -21, 1, "W", "E"}, New Object() {Keys.D, 23, 1, "E", "W"},
        New Object() {Keys.Q, -21, -21, "NW", "SE"}, New Object() {Keys.E, 23, -21, "NE", "SW"},
        New Object() {Keys.Z, -21, 23, "SW", "NE"}, New Object() {Keys.C, 23, 23, "SE", "NW"}}

    ''' <summary>
    ''' Reads a side field of the item by name through reflection, so the Sides rows can name the
    ''' side to check as a string.
    ''' </summary>
    Private Shared Function Side(ByVal item As Buffer, ByVal name As String) As Integer
        Return GetType(Buffer).GetField(name).GetValue(item)
    End Function

    ''' <summary>
    ''' Fills the cursor's cell (1, 1) and its eight neighbours with tiles.
    ''' </summary>
    Private Shared Sub Surround(ByVal map As MapEditor.frmMain)
        ' Cells lie 22 apart, so -21, 1 and 23 give the cursor's cell and its eight neighbours,
        ' each holding tile 0 on the current level.
        For Each x In {-21, 1, 23}
            For Each y In {-21, 1, 23}
                map.MapList(map.cLevel).Add(New Buffer(x, y, 0))
            Next
        Next
    End Sub

    <Fact>
    Public Sub DrawModeMovesPlaceTilesAndMarkThePreviousCell()
        RunOnNewMap(Sub(main, map)
                        ' After Space, moving with D leaves a tile at (23, 1) and sets the east
                        ' side of (1, 1) to 1; the west side of the new cell stays 0.
                        Press(map, Keys.Space, Keys.D)
                        Assert.Equal(1, ItemAt(map, 1, 1).E)
                        Assert.Equal(0, ItemAt(map, 23, 1).W)

                        ' After Insert, moving down places nothing. The test reads an X of 0 as no
                        ' item, since every cell coordinate is 1 + 22k.
                        Press(map, Keys.Insert, Keys.S)
                        Assert.Equal(0, ItemAt(map, 23, 23).X)

                        ' A middle click brings placing back. C goes from (23, 23) to (45, 45) and
                        ' E goes on to (67, 23), marking NE on the cell left and keeping SW 0 on
                        ' the new one; the count of 4 shows that (23, 23) got no item.
                        Raise(map.pnlDisplay, "OnMouseClick", New MouseEventArgs(MouseButtons.Middle, 1, 0, 0, 0))
                        Press(map, Keys.C, Keys.E)
                        Assert.Equal(1, ItemAt(map, 45, 45).NE)
                        Assert.Equal(0, ItemAt(map, 67, 23).SW)
                        Assert.Equal(4, map.MapList(map.cLevel).Count)

                        ' Space at (67, 23) then replaces its image with the newly selected 5.
                        main.ToolDockForm.SSelect(5)
                        Press(map, Keys.Space)
                        Assert.Equal(5, ItemAt(map, 67, 23).IImage)
                    End Sub)
    End Sub

    <Fact>
    Public Sub ShiftCyclesEachSideThroughLineAndDoorOnBothCells()
        RunOnNewMap(Sub(main, map)
                        Surround(map)
                        ' Three presses per side step the state through 1, 2 and back to 0. After
                        ' each press, the cursor's side and the neighbour's facing side must
                        ' agree.
                        For Each s In Sides
                            For Each state In {1, 2, 0}
                                Press(map, s(0) Or Keys.Shift)
                                Assert.Equal(state, Side(ItemAt(map, 1, 1), s(3)))
                                Assert.Equal(state, Side(ItemAt(map, s(1), s(2)), s(4)))
                            Next
                        Next
                    End Sub)
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheItemAndClearsAllEightNeighbours()
        RunOnNewMap(Sub(main, map)
                        Surround(map)
                        For Each s In Sides
                            Press(map, s(0) Or Keys.Shift)
                        Next
                        Press(map, Keys.Delete)
                        ' The item at (1, 1) is gone, and every neighbour's side that faced it is
                        ' back to 0 although all were set to 1 above.
                        Assert.Equal(0, ItemAt(map, 1, 1).X)
                        For Each s In Sides
                            Assert.Equal(0, Side(ItemAt(map, s(1), s(2)), s(4)))
                        Next

                        ' An XButton2 click also deletes, here at the cursor moved to (23, 1).
                        map.X = 23
                        Raise(map.pnlDisplay, "OnMouseClick", New MouseEventArgs(MouseButtons.XButton2, 1, 0, 0, 0))
                        Assert.Equal(0, ItemAt(map, 23, 1).X)
                    End Sub)
    End Sub

    <Fact>
    Public Sub LabelFontSizeStaysWithinFiveAndThirty()
        RunOnNewMap(Sub(main, map)
                        map.MapList(map.cLevel).Add(New Buffer(1, 1, -1, "Hall"))
                        ' Four ; presses bring the label's font size down to the floor of 5, and
                        ' 26 ' presses go past the top and are held at 30.
                        Press(map, Keys.OemSemicolon, Keys.OemSemicolon, Keys.OemSemicolon, Keys.OemSemicolon)
                        Assert.Equal(5, ItemAt(map, 1, 1).FontSize)
                        For i = 1 To 26
                            Press(map, Keys.OemQuotes)
                        Next
                        Assert.Equal(30, ItemAt(map, 1, 1).FontSize)
                    End Sub)
    End Sub

    <Fact>
    Public Sub LinesStepTheirShapeAndGoPastTheEnds()
        RunOnNewMap(Sub(main, map)
                        ' B on an empty cell adds a line item with LLine 1. Nine more presses
                        ' reach 10, and an eleventh removes the item, leaving the level empty.
                        Press(map, Keys.B)
                        Assert.Equal(1, ItemAt(map, 1, 1).LLine)
                        For i = 2 To 10
                            Press(map, Keys.B)
                        Next
                        Assert.Equal(10, ItemAt(map, 1, 1).LLine)
                        Press(map, Keys.B)
                        Assert.Empty(map.MapList(map.cLevel))

                        ' N runs the other way: two presses on an empty cell give 9, and one more
                        ' N at 1 removes the item.
                        Press(map, Keys.N, Keys.N)
                        Assert.Equal(9, ItemAt(map, 1, 1).LLine)
                        For i = 1 To 8
                            Press(map, Keys.N)
                        Next
                        Assert.Equal(1, ItemAt(map, 1, 1).LLine)
                        Press(map, Keys.N)
                        Assert.Empty(map.MapList(map.cLevel))

                        ' B on a tile item with image 4 leaves LLine at 0.
                        map.MapList(map.cLevel).Add(New Buffer(1, 1, 4))
                        Press(map, Keys.B)
                        Assert.Equal(0, ItemAt(map, 1, 1).LLine)
                    End Sub)
    End Sub

    <Fact>
    Public Sub OutlineColoursWrapForTilesAndLabels()
        RunOnNewMap(Sub(main, map)
                        map.MapList(map.cLevel).Add(New Buffer(1, 1, 0))
                        map.MapList(map.cLevel).Add(New Buffer(23, 1, -1, "Hall"))
                        ' Ten [ presses bring both the tile at (1, 1) and the label at (23, 1) to
                        ' Aurora 9.
                        For Each x In {1, 23}
                            map.X = x
                            For i = 1 To 10
                                Press(map, Keys.OemOpenBrackets)
                            Next
                            Assert.Equal(9, ItemAt(map, x, 1).Aurora)
                        Next

                        map.X = 1
                        ' A tile's cycle includes -1: [ from 9 gives -1, and ] from -1 gives 9.
                        Press(map, Keys.OemOpenBrackets)
                        Assert.Equal(-1, ItemAt(map, 1, 1).Aurora)
                        Press(map, Keys.OemCloseBrackets)
                        Assert.Equal(9, ItemAt(map, 1, 1).Aurora)

                        ' A label instead wraps from 9 to 0, and ] from 0 wraps back to 9 and then
                        ' to 8.
                        map.X = 23
                        Press(map, Keys.OemOpenBrackets)
                        Assert.Equal(0, ItemAt(map, 23, 1).Aurora)
                        Press(map, Keys.OemCloseBrackets, Keys.OemCloseBrackets)
                        Assert.Equal(8, ItemAt(map, 23, 1).Aurora)
                    End Sub)
    End Sub

    <Fact>
    Public Sub TildeFlipsATileToItsOtherImageAndBack()
        RunOnNewMap(Sub(main, map)
                        map.MapList(map.cLevel).Add(New Buffer(1, 1, 3))
                        ' ~ sets D and adds 100 to the image number, taking 3 to 103, which is the
                        ' D form's key in Images. A second press clears D and takes the 100 back
                        ' off.
                        Press(map, Keys.Oemtilde)
                        Assert.True(ItemAt(map, 1, 1).D)
                        Assert.Equal(103, ItemAt(map, 1, 1).IImage)
                        Press(map, Keys.Oemtilde)
                        Assert.False(ItemAt(map, 1, 1).D)
                        Assert.Equal(3, ItemAt(map, 1, 1).IImage)
                    End Sub)
    End Sub

    <Fact>
    Public Sub PageKeysChangeTheLevelWithinItsBounds()
        RunOnNewMap(Sub(main, map)
                        ' The level label shows cLevel minus 19: startup level 19 reads 0, PageUp
                        ' to 20 reads 1, and 18 reads -1.
                        Press(map, Keys.PageUp)
                        Assert.Equal("1", main.ToolDockForm.aLabel.Text)
                        Press(map, Keys.PageDown, Keys.PageDown)
                        Assert.Equal(18, map.cLevel)
                        Assert.Equal("-1", main.ToolDockForm.aLabel.Text)

                        ' EPageUp leaves 38 as it is, because it only steps while cLevel is below
                        ' UBound(MapList); EPageDown likewise stops at 0.
                        map.cLevel = 38
                        Press(map, Keys.PageUp)
                        Assert.Equal(38, map.cLevel)
                        map.cLevel = 0
                        Press(map, Keys.PageDown)
                        Assert.Equal(0, map.cLevel)
                    End Sub)
    End Sub

    <Fact>
    Public Sub ZoomHomeEndAndRightDragMoveTheView()
        RunOnNewMap(Sub(main, map)
                        Press(map, Keys.Oemplus)
                        Assert.Equal("110%", main.ToolDockForm.aSizeLabel.Text)
                        For i = 1 To 12
                            ' Zoom goes from 1.1 down to 0.1 in ten steps. The last two presses
                            ' would give 0, which ESizeModeDown refuses, so 0.1 and 10% remain.
                            Press(map, Keys.OemMinus)
                        Next
                        Assert.Equal(0.1F, map.ScaleZoom)
                        Assert.Equal("10%", main.ToolDockForm.aSizeLabel.Text)
                        Press(map, Keys.End)
                        Assert.Equal(1.0F, map.ScaleZoom)

                        Press(map, Keys.Home)
                        ' Home sets ScrollX to half the map's width less 22.
                        Assert.Equal(CInt(map.Width / 2 - 22), map.ScrollX)
                        Dim scrollX = map.ScrollX, scrollY = map.ScrollY
                        ' A right-button drag from (100, 100) to (130, 90) adds the mouse's
                        ' movement, 30 and -10, to the scroll. Once the button comes up, a further
                        ' move changes nothing.
                        For Each e In {New MouseEventArgs(MouseButtons.Right, 0, 100, 100, 0), New MouseEventArgs(MouseButtons.Right, 0, 130, 90, 0)}
                            Raise(map.pnlDisplay, "OnMouseMove", e)
                        Next
                        Raise(map.pnlDisplay, "OnMouseUp", New MouseEventArgs(MouseButtons.Right, 1, 130, 90, 0))
                        Raise(map.pnlDisplay, "OnMouseMove", New MouseEventArgs(MouseButtons.Right, 0, 10, 10, 0))
                        Assert.Equal(scrollX + 30, map.ScrollX)
                        Assert.Equal(scrollY - 10, map.ScrollY)

                        ' Widening the main window by 100 moves ScrollX 50 further, to scrollX +
                        ' 80. The width is put back because every test shares this window.
                        main.Width += 100
                        Assert.Equal(scrollX + 80, map.ScrollX)
                        main.Width -= 100
                    End Sub)
    End Sub

    <Fact>
    Public Sub LeftClickPicksTheCellUnderZoomAndScroll()
        RunOnNewMap(Sub(main, map)
                        map.ScaleZoom = 2
                        map.ScrollX = 100
                        map.ScrollY = 50
                        ' Here screen points fit point / zoom - scroll: 300 / 2 - 100 = 50 and 200
                        ' / 2 - 50 = 50, both inside the cell that starts at 45.
                        Raise(map.pnlDisplay, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 300, 200, 0))
                        Assert.Equal(45, map.X)
                        Assert.Equal(45, map.Y)
                    End Sub)
    End Sub

    <Fact>
    Public Sub PaintingDrawsTilesDoorsOutlinesAndTheCursorAtEachGraphicLevel()
        RunOnNewMap(Sub(main, map)
                        map.ScrollX = 100
                        map.ScrollY = 100
                        ' With scroll 100 at zoom 1, cell (1, 1) starts at screen 101, so tile 0's
                        ' (8, 8) sample lands at 109. (120, 106) shows the red of E = 2, (144,
                        ' 109) the red of Aurora 0 just left of the tile at 45, and (102, 144) the
                        ' yellow cursor at (1, 45).
                        map.MapList(map.cLevel).Add(New Buffer(1, 1, 0, E:=2))
                        map.MapList(map.cLevel).Add(New Buffer(45, 1, 3, Aurora:=0))
                        map.Y = 45
                        Dim saved = main.GraphicLevel
                        For level = 0 To 2
                            main.GraphicLevel = level
                            Using bmp As New Bitmap(map.pnlDisplay.Width, map.pnlDisplay.Height)
                                map.pnlDisplay.DrawToBitmap(bmp, New Rectangle(Point.Empty, bmp.Size))
                                Assert.Equal(CType(main.Images(0), Bitmap).GetPixel(8, 8), bmp.GetPixel(109, 109))
                                Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(120, 106).ToArgb())
                                Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(144, 109).ToArgb())
                                Assert.Equal(Color.Yellow.ToArgb(), bmp.GetPixel(102, 144).ToArgb())
                                ' One pixel further out, levels 0 and 1 show DarkRed and Yellow,
                                ' while level 2 leaves black.
                                Dim outerRings = If(level = 2, {Color.Black, Color.Black}, {Color.DarkRed, Color.Yellow})
                                Assert.Equal(outerRings(0).ToArgb(), bmp.GetPixel(143, 109).ToArgb())
                                Assert.Equal(outerRings(1).ToArgb(), bmp.GetPixel(102, 143).ToArgb())
                            End Using
                        Next
                        ' GraphicLevel is restored because the main window outlives this test.
                        main.GraphicLevel = saved
                    End Sub)
    End Sub

End Class
