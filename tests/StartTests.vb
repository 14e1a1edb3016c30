Public Class StartTests

    <Fact>
    Public Sub MainWindowOpensOneMapAtLevelZeroWithTheToolbox()
        Run(Sub(main)
                Dim map As MapEditor.frmMain = main.ActiveMdiChild
                Assert.Single(main.MdiChildren)
                Assert.Equal(19, map.cLevel)
                Assert.Equal("0", main.ToolDockForm.aLabel.Text)
                Assert.Equal("100%", main.ToolDockForm.aSizeLabel.Text)
                Assert.Equal(33, main.ToolDockForm.imageAmount)
                Assert.Equal(2, main.GraphicLevel)
                Assert.Equal(0, main.ExportGraphicLevel)
            End Sub)
    End Sub

End Class
