Imports Buffer = MapEditor.frmMain.ImageBuffer

''' <summary>
''' Export Level... and Export All Levels... from the chosen file on into RenderBitmapAmount.
''' </summary>
Public Class ExportTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test writes into its own empty folder
    ''' under SettingsFolder, which the Assert.Single file counts rely on.
    ''' </summary>
    Private ReadOnly Folder As String = IO.Path.Combine(SettingsFolder, Guid.NewGuid().ToString())

    Public Sub New()
        IO.Directory.CreateDirectory(Folder)
    End Sub

    ''' <summary>
    ''' A tile's fingerprint is the ARGB colour at (8, 8) of its tileset image, compared with the
    ''' pixel where that spot lands in an export.
    ''' </summary>
    Private Shared Function Tile(ByVal main As MapEditor.MDIMainWindow, ByVal number As Integer) As Integer
        Return CType(main.Images(number), Bitmap).GetPixel(8, 8).ToArgb()
    End Function

    <Fact>
    Public Sub OneLevelExportsItsItemsExtentUnderTheSeedRow()
        RunOnNewMap(Sub(main, map)
                        ' The text item at (1, 45) and the line at (67, 1) reach farthest, so the
                        ' size is 67 + 36 by 45 + 36 plus one row. Tile 5 at (45, 23) has its (8,
                        ' 8) spot at 45 + 9 + 8 across and 23 + 9 + 1 + 8 down.
                        map.MapList(map.cLevel).AddRange({New Buffer(1, 1, 0), New Buffer(45, 23, 5), New Buffer(1, 45, -1, "Hi"), New Buffer(67, 1, -1, LLine:=1)})
                        main.ExportMap(IO.Path.Combine(Folder, "Level.png"), True)
                        Using image As New Bitmap(IO.Path.Combine(Folder, "Level.png"))
                            Assert.Equal(New Size(67 + 36, 45 + 36 + 1), image.Size)
                            Assert.Equal(Tile(main, 5), image.GetPixel(45 + 9 + 8, 23 + 9 + 1 + 8).ToArgb())
                        End Using
                        Assert.Single(IO.Directory.GetFiles(Folder))
                    End Sub)
    End Sub

    <Fact>
    Public Sub AllLevelsStackWithTheirCaptionRows()
        RunOnNewMap(Sub(main, map)
                        ' MapList(19) is the level shown as 0 and 20 is the one above it. After
                        ' the single top row, the higher level comes first; each level has a
                        ' 22-pixel caption band and 37 pixels for its one item at (1, 1).
                        map.MapList(19).Add(New Buffer(1, 1, 0))
                        map.MapList(20).Add(New Buffer(1, 1, 5))
                        main.ExportMap(IO.Path.Combine(Folder, "All.png"), False)
                        Using image As New Bitmap(IO.Path.Combine(Folder, "All.png"))
                            Assert.Equal(New Size(37, 1 + 22 + 37 + 22 + 37), image.Size)
                            Assert.Equal(Tile(main, 5), image.GetPixel(18, 1 + 22 + 18).ToArgb())
                            Assert.Equal(Tile(main, 0), image.GetPixel(18, 1 + 22 + 37 + 22 + 18).ToArgb())
                            ' Rows 1 to 22 are the top caption band, and at least one of their
                            ' pixels must differ from black.
                            Dim caption = From x In Enumerable.Range(0, 37), y In Enumerable.Range(1, 22) Where image.GetPixel(x, y).ToArgb() <> Color.Black.ToArgb()
                            Assert.NotEmpty(caption)
                        End Using
                        Assert.Single(IO.Directory.GetFiles(Folder))
                    End Sub)
    End Sub

    <Fact>
    Public Sub AnEmptyLevelExportsOnlyTheSeed()
        RunOnNewMap(Sub(main, map)
                        ' With nothing on the level only the 1 by 1 image remains; the .bmp
                        ' extension selects the format.
                        main.ExportMap(IO.Path.Combine(Folder, "Empty.bmp"), True)
                        Using image As New Bitmap(IO.Path.Combine(Folder, "Empty.bmp"))
                            Assert.Equal(New Size(1, 1), image.Size)
                        End Using
                    End Sub)
    End Sub

End Class
