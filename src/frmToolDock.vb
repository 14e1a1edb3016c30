''' <summary>
''' The toolbox docked in the main window: the tileset's images numbered below 100, of which a
''' click selects one, and the active map's level and zoom.
''' </summary>
Public Class frmToolDock

    Public imageAmount As Integer
    Public selectedIndex As Integer

    ''' <summary>
    ''' Shows images 0 to imageAmount - 1 of the tileset; the D forms from 100 up are left out.
    ''' </summary>
    Public Sub ShowImages(ByVal Images As Dictionary(Of Integer, Image))
        pnlImages.Controls.Clear()
        imageAmount = Images.Keys.Where(Function(number) number < 100).Count()
        For i = 0 To imageAmount - 1
            Dim pic As New PictureBox With {.Image = Images(i), .Size = New Size(21, 21), .SizeMode = PictureBoxSizeMode.CenterImage, .Tag = i}
            AddHandler pic.Click, AddressOf Image_Click
            pnlImages.Controls.Add(pic)
        Next
    End Sub

    Private Sub Image_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        SSelect(sender.Tag)
    End Sub

    ''' <summary>
    ''' Selects image Index, marks it, and hands it to the active map as its ToolDockInteger.
    ''' </summary>
    Public Sub SSelect(ByVal Index As Integer)
        selectedIndex = Index
        For Each pic As PictureBox In pnlImages.Controls
            pic.BackColor = If(pic.Tag = Index, Color.Yellow, Color.Transparent)
        Next

        Dim map As frmMain = MDIMainWindow.ActiveMdiChild
        If map IsNot Nothing Then map.ToolDockInteger = Index
    End Sub

End Class
