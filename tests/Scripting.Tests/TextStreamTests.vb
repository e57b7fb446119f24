''' <summary>
''' The file operations 004 makes through 005: OpenTextFile for reading (Create) and writing, ReadAll, Write, Close.
''' </summary>
Public Class TextStreamTests
    ''' <summary>
    ''' xUnit makes a new class instance for each test, so each test gets its own FileSystemObject.
    ''' </summary>
    Private ReadOnly fso As New Scripting.FileSystemObject()

    Private Function TempName() As String
        ' A random GUID in "N" form keeps the temp file names from clashing between tests.
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".cfg")
    End Function

    <Fact>
    Public Sub ReadingWithCreate_MakesMissingFileEmpty()
        Dim name As String = TempName()
        ' With create set to True, reading a missing file creates it empty, so ReadAll returns ""
        ' and the file exists after Close.
        Dim ts As Scripting.TextStream = fso.OpenTextFile(name, Scripting.IOMode.ForReading, True, Scripting.Tristate.TristateFalse)
        Assert.Equal("", ts.ReadAll())
        ts.Close()
        Assert.True(IO.File.Exists(name))
        IO.File.Delete(name)
    End Sub

    <Fact>
    Public Sub ReadingWithoutCreate_MissingFileThrows()
        Dim name As String = TempName()
        ' Without create, the open throws and leaves no file behind.
        Assert.Throws(Of FileNotFoundException)(Sub() fso.OpenTextFile(name, Scripting.IOMode.ForReading, False, Scripting.Tristate.TristateFalse))
        Assert.False(IO.File.Exists(name))
    End Sub

    <Fact>
    Public Sub WriteReplacesText_ReadAllReturnsIt()
        Dim name As String = TempName()
        ' The second text is shorter. Without truncation on ForWriting the file would read
        ' "private,?x=,longer", not just the second text.
        For Each text As String In {"private,old,longer", "private,?x="}
            Dim w As Scripting.TextStream = fso.OpenTextFile(name, Scripting.IOMode.ForWriting, True, Scripting.Tristate.TristateFalse)
            w.Write(text)
            w.Close()
        Next
        Dim r As Scripting.TextStream = fso.OpenTextFile(name, Scripting.IOMode.ForReading, True, Scripting.Tristate.TristateFalse)
        Assert.Equal("private,?x=", r.ReadAll())
        r.Close()
        IO.File.Delete(name)
    End Sub
End Class
