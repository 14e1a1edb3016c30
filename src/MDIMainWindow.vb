''' <summary>
''' The MDI parent: holds the map windows, the toolbox and the loaded tileset, and carries out the
''' zoom, level and redraw requests of the active map.
''' </summary>
Public Class MDIMainWindow

    Public ToolDockForm As New frmToolDock
    ''' <summary>
    ''' The loaded tileset by image number: n for tile n and n + 100 for its D form.
    ''' </summary>
    Public Images As New Dictionary(Of Integer, Image)
    ''' <summary>
    ''' 0 fast, 1 default, 2 high quality; read from Settings.ini in SystemFolder at load.
    ''' </summary>
    Public GraphicLevel As Integer
    Public ExportGraphicLevel As Integer
    Private LoadedImages As String = Nothing

    Private Sub MDIMainWindow_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        GraphicLevel = DBRead(SystemFolder & "Settings.ini", "Graphics", "GraphicLevel", "1")
        ExportGraphicLevel = DBRead(SystemFolder & "Settings.ini", "Graphics", "ExportGraphicLevel", "1")

        ToolDockForm.TopLevel = False
        ToolDockForm.Dock = DockStyle.Right
        Controls.Add(ToolDockForm)
        ToolDockForm.Show()

        NewMap()
    End Sub

    Private Sub NewMap() Handles mnuNewMap.Click
        Dim map As New frmMain
        LoadImages(map.CImages)
        map.MdiParent = Me
        map.Show()
    End Sub

    Private Sub mnuCloseMap_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCloseMap.Click
        If ActiveMdiChild IsNot Nothing Then ActiveMdiChild.Close()
    End Sub

    Private Sub mnuExportLevel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuExportLevel.Click
        Export(True)
    End Sub

    Private Sub mnuExportAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuExportAll.Click
        Export(False)
    End Sub

    Private Sub Export(ByVal OneFloor As Boolean)
        dlgExport.InitialDirectory = ExportFolder
        If ActiveMdiChild IsNot Nothing AndAlso dlgExport.ShowDialog(Me) = DialogResult.OK Then ExportMap(dlgExport.FileName, OneFloor)
    End Sub

    ''' <summary>
    ''' Exports the active map to FilePath, a real path whose extension picks the image format.
    ''' </summary>
    Public Sub ExportMap(ByVal FilePath As String, ByVal OneFloor As Boolean)
        CType(ActiveMdiChild, frmMain).RenderBitmapAmount(IO.Path.GetFileNameWithoutExtension(FilePath), IO.Path.GetExtension(FilePath).ToLower(), IO.Path.GetDirectoryName(FilePath) & IO.Path.DirectorySeparatorChar, OneFloor)
    End Sub

    ''' <summary>
    ''' Loads tileset Name from SetupFolder, each image file named by its image number, and shows it
    ''' in the toolbox. A tileset already loaded is kept as it is.
    ''' </summary>
    Public Sub LoadImages(ByVal Name As String)
        If Name = LoadedImages Then Return

        Images.Clear()
        ' GDI+ does not take the backslash paths that MONO_IOMAP maps, so the bytes are read here.
        For Each File As String In IO.Directory.GetFiles(SetupFolder & "\" & Name)
            Images(CInt(IO.Path.GetFileNameWithoutExtension(File))) = Image.FromStream(New IO.MemoryStream(IO.File.ReadAllBytes(File)))
        Next
        LoadedImages = Name
        ToolDockForm.ShowImages(Images)
    End Sub

    ''' <summary>
    ''' Turns repainting of the active map off (False) or back on (True).
    ''' </summary>
    Public Sub DrawChild(ByVal Redraw As Boolean)
        SendMessage(ActiveMdiChild.Handle, WM_SETREDRAW, If(Redraw, 1, 0), 0)
    End Sub

    ''' <summary>
    ''' Zooms the active map in by 0.1, rounded so that the steps stay on tenths.
    ''' </summary>
    Public Sub ESizeModeUp()
        Dim map As frmMain = ActiveMdiChild
        map.ScaleZoom = Math.Round(map.ScaleZoom + 0.1, 1)
        map.RefreshToolbar()
    End Sub

    ''' <summary>
    ''' Zooms the active map out by 0.1, stopping at 0.1.
    ''' </summary>
    Public Sub ESizeModeDown()
        Dim map As frmMain = ActiveMdiChild
        Dim zoom As Single = Math.Round(map.ScaleZoom - 0.1, 1)
        If zoom > 0 Then map.ScaleZoom = zoom
        map.RefreshToolbar()
    End Sub

    Public Sub EPageUp()
        Dim map As frmMain = ActiveMdiChild
        If map.cLevel < UBound(map.MapList) Then map.cLevel += 1
        map.RefreshToolbar()
    End Sub

    Public Sub EPageDown()
        Dim map As frmMain = ActiveMdiChild
        If map.cLevel > 0 Then map.cLevel -= 1
        map.RefreshToolbar()
    End Sub

End Class
