''' <summary>
''' Checks clsINI against files in a new GUID-named temp folder, and each test deletes that folder
''' at its end. Reading matches section and key names without regard to case, and returns the
''' default for a missing file, section or key. Writing creates missing folders, replaces an
''' existing key in place using the new spelling, and adds new keys at the end of their own section.
''' </summary>
Public Class clsINITests

    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())

    <Fact>
    Public Sub Read_MatchesNamesWithoutCaseAndGivesTheDefaultWhenMissing()
        Dim file As String = IO.Path.Combine(folder, "a.ini")
        Assert.Equal("def", clsINI.INI_LEGGI(file, "GENERAL", "LANGUAGE", "def"))
        IO.Directory.CreateDirectory(folder)
        IO.File.WriteAllLines(file, {"[General]", "Language = it", "[OTHER]", "WORKING DIR=x"})
        Assert.Equal("it", clsINI.INI_LEGGI(file, "GENERAL", "LANGUAGE", "def"))
        Assert.Equal("def", clsINI.INI_LEGGI(file, "GENERAL", "WORKING DIR", "def"))
        Assert.Equal("def", clsINI.INI_LEGGI(file, "MISSING", "LANGUAGE", "def"))
        IO.Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub Write_CreatesTheFolderThenReplacesOrAddsInItsSection()
        Dim file As String = IO.Path.Combine(folder, "sub", "b.ini")
        clsINI.INI_SCRIVI(file, "ONE", "A", "1")
        clsINI.INI_SCRIVI(file, "TWO", "A", "2")
        clsINI.INI_SCRIVI(file, "one", "a", "3")
        clsINI.INI_SCRIVI(file, "ONE", "B", "4")
        Assert.Equal({"[ONE]", "a=3", "B=4", "[TWO]", "A=2"}, IO.File.ReadAllLines(file))
        IO.Directory.Delete(folder, True)
    End Sub

End Class
