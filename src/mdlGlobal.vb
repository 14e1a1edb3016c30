''' <summary>
''' Holds program-wide settings: Win32 imports for pausing control redraw and freeing GDI handles,
''' the version string, and folder paths worked out once when the module first loads.
''' </summary>
Module mdlGlobal

    Public Const WM_SETREDRAW As Integer = &HB
    Public Declare Auto Function SendMessage Lib "User32" (ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Boolean
    ''' <summary>
    ''' Frees the handle that Bitmap.GetHbitmap returns; Image.FromHbitmap copies it first.
    ''' </summary>
    Public Declare Function DeleteObject Lib "gdi32.dll" (ByVal hObject As IntPtr) As Boolean

    'Folders
    Public Version As String = "1.10"
    Public SetupFolder As String = My.Application.Info.DirectoryPath & "\Setup"
    Public SavesFolder As String = Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments) & "\Mud Map Designer\Saves"
    ''' <summary>
    ''' ExportFolder and SystemFolder end in a backslash, so file names can be appended directly,
    ''' while SetupFolder and SavesFolder need one added.
    ''' </summary>
    Public ExportFolder As String = Environment.GetFolderPath(System.Environment.SpecialFolder.MyPictures) & "\"
    Public SystemFolder As String = Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments) & "\Mud Map Designer\"

End Module
