''' <summary>
''' Opens a second map beside the startup one and checks that the toolbox follows the active map. A
''' new map starts at selection 0, activating a map restores its own selection and level label, and
''' closing the active map blanks the level and zoom labels.
''' </summary>
Public Class SeveralMapsTests

    <Fact>
    Public Sub ActivatingAMapResyncsTheToolboxAndClosingClearsIt()
        Run(Sub(main)
                Dim first As MapEditor.frmMain = main.MdiChildren(0)
                main.ToolDockForm.SSelect(3)
                main.mnuNewMap.PerformClick()
                Dim second As MapEditor.frmMain = main.ActiveMdiChild
                Assert.NotSame(first, second)
                Assert.Equal(0, main.ToolDockForm.selectedIndex)
                Press(second, Keys.PageUp)

                first.Activate()
                Assert.Equal(3, main.ToolDockForm.selectedIndex)
                Assert.Equal("0", main.ToolDockForm.aLabel.Text)
                second.Activate()
                Assert.Equal("1", main.ToolDockForm.aLabel.Text)

                main.mnuCloseMap.PerformClick()
                ' DoEvents lets the close finish before MdiChildren is read.
                Application.DoEvents()
                Assert.Same(first, Assert.Single(main.MdiChildren))
                Assert.Equal("", main.ToolDockForm.aLabel.Text)
                Assert.Equal("", main.ToolDockForm.aSizeLabel.Text)
            End Sub)
    End Sub

End Class
