Imports System.IO
Imports Xunit

Public Class ReadWriteINITests
    ''' <summary>
    ''' Every test writes its own random .ini in the temp folder and deletes it at the end through
    ''' ini.File.
    ''' </summary>
    Private ReadOnly ini As New ReadWriteINI(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".ini"))

    <Fact>
    Public Sub SetValueIsReadBackByEachReader()
        Dim longValue As New String("v"c, 300)
        Assert.True(ini.SetValue("one", "name", "short"))
        Assert.True(ini.SetValue("one", "other", "x"))
        Assert.True(ini.SetValue("two", "name", "y"))
        ' The 300-character value overwrites "short" and must read back whole.
        Assert.True(ini.SetValue("one", "name", longValue))

        Assert.Equal(longValue, ini.GetValue("one", "name"))
        ' A missing entry reads back as an empty string.
        Assert.Equal("", ini.GetValue("one", "missing"))
        ' Names come back in order of first write; rewriting one.name adds no duplicate.
        Assert.Equal({"name", "other"}, ini.GetEntryNames("one"))
        Assert.Equal({"one", "two"}, ini.GetSectionNames())
        File.Delete(ini.File)
    End Sub

    <Fact>
    Public Sub ListsLongerThanTheFirstBufferComeBackWhole()
        ' 60 names of 12 characters take more than the 500 bytes asked for first.
        Dim names As String() = Enumerable.Range(0, 60).Select(Function(i) "name" & i.ToString("D8")).ToArray()
        For Each name As String In names
            ini.SetValue("all", name, "x")
        Next
        For Each name As String In names
            ini.SetValue(name, "path", "x")
        Next

        ' Sections come back in creation order: "all" first, then the 60 names.
        Assert.Equal({"all"}.Concat(names), ini.GetSectionNames())
        Assert.Equal(names, ini.GetEntryNames("all"))
        File.Delete(ini.File)
    End Sub
End Class
