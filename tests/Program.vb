''' <summary>
''' Starts the program's main window once, on a thread of its own that runs its message loop, as
''' My.Application does; test bodies run there through Run, since the default instances belong to
''' that thread.
''' </summary>
Module Program

    Public ReadOnly SettingsFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "MapEditorTests" & Process.GetCurrentProcess().Id) & IO.Path.DirectorySeparatorChar
    Private ReadOnly Main As MapEditor.MDIMainWindow = Start()

    Private Function Start() As MapEditor.MDIMainWindow
        Dim form As MapEditor.MDIMainWindow = Nothing
        Dim ready As New Threading.ManualResetEventSlim
        IO.Directory.CreateDirectory(SettingsFolder)
        IO.File.WriteAllText(SettingsFolder & "Settings.ini", "[Graphics]" & vbLf & "GraphicLevel=2" & vbLf & "ExportGraphicLevel=0" & vbLf)
        MapEditor.SystemFolder = SettingsFolder
        Dim ui As New Threading.Thread(Sub()
                                           form = MapEditor.My.Forms.MDIMainWindow
                                           AddHandler form.Shown, Sub() ready.Set()
                                           Application.Run(form)
                                       End Sub)
        ui.SetApartmentState(Threading.ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        ready.Wait()
        Return form
    End Function

    ''' <summary>
    ''' Runs body on the main window's thread and hands back what it threw.
    ''' </summary>
    Public Sub Run(ByVal body As Action(Of MapEditor.MDIMainWindow))
        Main.Invoke(Sub() body(Main))
    End Sub

    ''' <summary>
    ''' Runs body on a map opened for it with File, New Map, and closes that map afterwards.
    ''' </summary>
    Public Sub RunOnNewMap(ByVal body As Action(Of MapEditor.MDIMainWindow, MapEditor.frmMain))
        Run(Sub(main)
                main.mnuNewMap.PerformClick()
                Dim map As MapEditor.frmMain = main.ActiveMdiChild
                Try
                    body(main, map)
                Finally
                    map.Close()
                End Try
            End Sub)
    End Sub

    Public Sub Press(ByVal map As MapEditor.frmMain, ByVal ParamArray keys() As Keys)
        For Each key In keys
            map.SendKeyPress(New KeyEventArgs(key))
        Next
    End Sub

    ''' <summary>
    ''' Raises one of a control's own events through its protected On method, such as OnMouseClick.
    ''' </summary>
    Public Sub Raise(ByVal target As Control, ByVal method As String, ByVal e As EventArgs)
        GetType(Control).GetMethod(method, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(target, {e})
    End Sub

    Public Function ItemAt(ByVal map As MapEditor.frmMain, ByVal x As Integer, ByVal y As Integer) As MapEditor.frmMain.ImageBuffer
        Return map.MapList(map.cLevel).FirstOrDefault(Function(item) item.X = x And item.Y = y)
    End Function

End Module
