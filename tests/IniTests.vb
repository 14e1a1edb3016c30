Imports MapEditor.modIni

''' <summary>
''' modIni through the kernel32 stand-in, with the backslash paths that the program gives it.
''' </summary>
Public Class IniTests

    ''' <summary>
    ''' A fresh folder per test, since xUnit builds a new instance for each one.
    ''' </summary>
    Private ReadOnly Folder As String = IO.Path.Combine(SettingsFolder, Guid.NewGuid().ToString())
    Private ReadOnly File As String = Folder & "\Map.ini"

    Public Sub New()
        IO.Directory.CreateDirectory(Folder)
    End Sub

    <Fact>
    Public Sub WrittenValuesReadBackInAnyCaseAndMissingOnesGiveTheDefault()
        ' Before any write the file does not exist, so the default comes back.
        Assert.Equal("none", DBRead(File, "Rooms", "Hall", "none"))
        DBWrite(File, "Rooms", "Hall", "Big")
        DBWrite(File, "Rooms", "Cellar", "Damp")
        ' Section and key names match regardless of case, so this overwrites Hall instead of
        ' adding a key; Cellar and other sections are untouched.
        DBWrite(File, "ROOMS", "hall", "Small")
        Assert.Equal("Small", DBRead(File, "rooms", "HALL", "none"))
        Assert.Equal("Damp", DBRead(File, "Rooms", "Cellar", "none"))
        Assert.Equal("none", DBRead(File, "Rooms", "Attic", "none"))
        Assert.Equal("none", DBRead(File, "Doors", "Hall", "none"))
    End Sub

    <Fact>
    Public Sub ABlankKeyStaysInTheFileAndReadsAsTheDefault()
        DBWrite(File, "Rooms", "Hall", "Big")
        DBWriteBlank(File, "Rooms", "Hall")
        ' DBWriteBlank keeps the line as Hall= with nothing after it, and an empty value reads as
        ' the default.
        Assert.Contains("Hall=", IO.File.ReadAllLines(File))
        Assert.Equal("none", DBRead(File, "Rooms", "Hall", "none"))
    End Sub

    <Fact>
    Public Sub DeletingASectionLeavesTheOthersListed()
        IO.File.WriteAllText(File, "")
        Assert.Equal("", DBReadAll(File))
        For Each section In {"A", "Gone", "B"}
            DBWrite(File, section, "Key", section)
        Next
        DBDelete(File, "gone")
        ' DBReadAll joins the section names in file order with |. Deleting "gone" removes Gone
        ' whatever the case, while A and B keep their keys.
        Assert.Equal("A|B", DBReadAll(File))
        Assert.Equal("B", DBRead(File, "B", "Key", "none"))
        Assert.Equal("none", DBRead(File, "Gone", "Key", "none"))
    End Sub

End Class
