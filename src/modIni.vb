' Wraps the Windows private-profile API to read and write INI entries, and lists section names by
' reading the file itself. Every public routine runs under one shared lock, so calls from
' different threads never overlap. Each write is followed by a call with null section, key and
' value, which makes Windows flush its cached copy of the file to disk. DBReadAll returns section
' names joined by a pipe, and callers can split them and pass each one back as the Section
' argument of the other routines.
Imports System.IO
Module modIni
    Private IniLock = New Object
    Private Declare Function GetPrivateProfileString Lib "kernel32.dll" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As System.Text.StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ' Key and value go as plain pointers: DBDelete passes Nothing, which Mono's default VB string
    ' marshalling cannot copy back.
    Private Declare Function WritePrivateProfileString Lib "kernel32.dll" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpString As String, ByVal lpFileName As String) As Integer
    Private Declare Function GetPrivateProfileInt Lib "kernel32.dll" Alias "GetPrivateProfileIntA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal nDefault As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Same entry point as WritePrivateProfileString, declared with integer arguments so that
    ''' passing zero sends null pointers for the flush call.
    ''' </summary>
    Private Declare Function FlushPrivateProfileString Lib "kernel32.dll" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As Int32, ByVal lpKeyName As Int32, ByVal lpString As Int32, ByVal lpFileName As String) As Int32

    Public Function DBRead(ByVal PathToFile As String, ByVal Section As String, ByVal Key As String, ByVal Defaulted As String) As String
        SyncLock IniLock
            Dim temp As String = ""
            Dim size As Integer

            Dim array_value As New System.Text.StringBuilder(20000)
            size = GetPrivateProfileString(Section, Key, Defaulted, array_value, array_value.Capacity, PathToFile)
            ' The API returns the count of characters copied, not counting the terminator, so
            ' Left$ keeps just the value; values longer than the buffer come back truncated.
            If size > 0 Then temp = Microsoft.VisualBasic.Left$(array_value.ToString(), size)

            ' An empty stored value also yields Defaulted: for "Key=" with default "x" the result
            ' is "x".
            If Len(temp) = 0 Then temp = Defaulted

            DBRead = temp
        End SyncLock
    End Function

    Public Sub DBWrite(ByVal PathToFile As String, ByVal Section As String, ByVal Key As String, ByVal Value As String)
        SyncLock IniLock
            WritePrivateProfileString(Section, Key, Value, PathToFile)
            FlushPrivateProfileString(0, 0, 0, PathToFile)
        End SyncLock
    End Sub

    Public Sub DBWriteBlank(ByVal PathToFile As String, ByVal Section As String, ByVal Key As String)
        SyncLock IniLock
            ' Leaves the key in place with an empty value, as "Key=", unlike DBDelete.
            WritePrivateProfileString(Section, Key, "", PathToFile)
            FlushPrivateProfileString(0, 0, 0, PathToFile)
        End SyncLock
    End Sub

    Public Sub DBDelete(ByVal PathToFile As String, ByVal Section As String)
        SyncLock IniLock
            ' A null key removes the whole section with all its keys.
            WritePrivateProfileString(Section, Nothing, Nothing, PathToFile)
            FlushPrivateProfileString(0, 0, 0, PathToFile)
        End SyncLock
    End Sub

    Public Function DBReadAll(ByVal PathToFile As String) As String
        SyncLock IniLock
            Dim Line As String = Nothing, Section As String = ""
            Dim Reader As FileStream
            Dim stream As StreamReader

            Reader = New FileStream(PathToFile, FileMode.Open)
            stream = New StreamReader(Reader)
            While Not stream.EndOfStream
                Line = stream.ReadLine
                If Line.Length > 0 AndAlso Line.Substring(0, 1) = "[" Then
                    ' Drops the first and last characters of a header line, so "[Rooms]" adds
                    ' "Rooms|".
                    Section = Section & Line.Substring(1, Line.Length - 2) & "|"
                End If
            End While

            stream.Close()
            stream = Nothing
            Reader.Close()
            Reader = Nothing
            ' Drops the trailing separator, so "A|B|" becomes "A|B"; a file with no section gives "".
            If Section <> "" Then Section = Section.Substring(0, Section.Length - 1)
            Return Section
        End SyncLock
    End Function

End Module
