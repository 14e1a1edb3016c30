''' <summary>
''' Checks the startup state: one map at cLevel 19 and zoom 1, 33 toolbox images out of 66 loaded,
''' and graphic levels 2 and 0 from the Settings.ini that Program writes.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub MainWindowOpensOneMapAtLevelZeroWithTheToolboxAndTheSettingsLevels()
        Run(Sub(main)
                Dim map As MapEditor.frmMain = Assert.Single(main.MdiChildren)
                Assert.Equal(19, map.cLevel)
                Assert.Equal(1.0F, map.ScaleZoom)
                Assert.Equal(33, main.ToolDockForm.imageAmount)
                Assert.Equal(66, main.Images.Count)
                Assert.Equal(2, main.GraphicLevel)
                Assert.Equal(0, main.ExportGraphicLevel)
            End Sub)
    End Sub

End Class
