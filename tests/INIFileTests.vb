''' <summary>
''' Tests of the INIFile library through its public calls: one test a job, then the rules and
''' error paths the jobs rest on.
''' </summary>
Public Class INIFileTests : Implements IDisposable
    ''' <summary>
    ''' Expected text is built with the platform newline because Contents writes one. The expected
    ''' strings end in NL &amp; NL, or "", "" when joined, because each written section is followed
    ''' by a blank line.
    ''' </summary>
    Private ReadOnly NL As String = Environment.NewLine
    ''' <summary>
    ''' xUnit makes a new class instance for each test, so every test gets its own fresh temporary
    ''' folder, and files from different tests never meet.
    ''' </summary>
    Private ReadOnly Dir As String = IO.Directory.CreateTempSubdirectory("inifile").FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deleting recursively removes every file that WriteFile or a test's saves put in the
        ' folder.
        IO.Directory.Delete(Dir, True)
    End Sub

    ''' <summary>Writes the given lines to a new file in the test's folder and returns its path.</summary>
    Private Function WriteFile(ByVal ParamArray Lines As String()) As String
        ' A random name lets one test write several files into the shared folder without them
        ' overwriting each other.
        Dim path As String = IO.Path.Combine(Dir, IO.Path.GetRandomFileName() & ".ini")
        ' The lines are joined without a trailing newline, so the parser must read a last line
        ' that has no terminator.
        IO.File.WriteAllText(path, String.Join(NL, Lines))
        Return path
    End Function

    ''' <summary>Asserts that Action throws an exception with the given message, and returns it.</summary>
    Private Shared Function Fails(ByVal Message As String, ByVal Action As Action) As Exception
        ' ThrowsAny also accepts derived exception types. Where the exact type matters, the caller
        ' compares GetType().Name instead.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Action)
        Assert.Equal(Message, ex.Message)
        Return ex
    End Function

    ' Job 1: open a file.
    <Fact>
    Public Sub OpensAFileByPathOrFileInfo()
        Dim path As String = WriteFile("[Main]", "a=1")
        Assert.Equal("1", New INIFile(path).GetValue("Main", "a"))
        Dim ini As New INIFile(New IO.FileInfo(path))
        Assert.Equal("1", ini.GetValue("Main", "a"))
        ' Rewriting the file and then calling LoadFile with no argument rereads the file the
        ' instance was opened with, so the value moves from 1 to 2.
        IO.File.WriteAllText(path, "[Main]" & NL & "a=2")
        ini.LoadFile()
        Assert.Equal("2", ini.GetValue("Main", "a"))
        ini = New INIFile
        ini.LoadFile(path)
        Assert.Equal("2", ini.GetValue("Main", "a"))
        ini = New INIFile
        ini.LoadFile(New IO.FileInfo(path))
        ' LoadFile(FileInfo) records that file as the current File.
        Assert.Equal(path, ini.File.FullName)
        Assert.Equal("2", ini.GetValue("Main", "a"))
    End Sub

    <Fact>
    Public Sub LoadingOrSavingWithNoFileSetOrAMissingFileFails()
        Dim ini As New INIFile
        ' While no file is set, each load and save form throws FileNotSpecifiedException: no
        ' argument, an empty name, or a null FileInfo.
        Assert.Throws(Of FileNotSpecifiedException)(Sub() ini.LoadFile())
        Assert.Throws(Of FileNotSpecifiedException)(Sub() ini.LoadFile(""))
        Assert.Throws(Of FileNotSpecifiedException)(Sub() ini.LoadFile(CType(Nothing, IO.FileInfo)))
        Assert.Throws(Of FileNotSpecifiedException)(Sub() ini.SaveFile())
        Assert.Throws(Of FileNotSpecifiedException)(Sub() ini.SaveFile(""))
        Assert.Throws(Of FileNotSpecifiedException)(Sub() ini.SaveFile(CType(Nothing, IO.FileInfo)))
        ' An empty name falls back to the current file.
        ini.LoadFile(WriteFile("[Main]", "a=1"))
        ini.LoadFile("")
        Assert.Equal("1", ini.GetValue("Main", "a"))
        ' A failed read keeps the earlier sections.
        Assert.Throws(Of IO.FileNotFoundException)(Sub() ini.LoadFile(IO.Path.Combine(Dir, "none.ini")))
        ' The failed read of a missing file left the sections loaded earlier in place, so "a"
        ' still reads 1.
        Assert.Equal("1", ini.GetValue("Main", "a"))
    End Sub

    ' Job 2: parse and write text through Contents.
    <Fact>
    Public Sub ContentsParsesAndWritesSectionsKeysAndComments()
        Dim ini As New INIFile
        ' Traced: "top=0" comes before any header, so it goes to an unnamed section. Leading
        ' spaces and text after "]" are dropped. "a=b=c" splits at the first "=", giving the value
        ' "b=c". "flag" has no delimiter. "[Other" still opens a section named Other.
        ini.Contents = String.Join(NL, "top=0", ";note", "  [Main] trailing", "a=b=c", "flag", "", "[Other", "x=1")
        ' The unnamed section is listed first, with Name Nothing.
        Assert.Equal({Nothing, "Main", "Other"}, ini.Sections.Select(Function(s) s.Name))
        Assert.Equal("0", ini.GetValue(Nothing, "top"))
        ' Index 1 because "top" is key 0. Comment lines are kept as keys, in file order, with the
        ' comment char stripped from Value.
        Dim comment As Key = ini.Sections(0).Keys(1)
        Assert.True(comment.IsComment)
        Assert.Equal("note", comment.Value)
        Assert.Equal("b=c", ini.GetValue("Main", "a"))
        ' A key with no delimiter reads as Nothing, yet it is written back as "flag=".
        Assert.Null(ini.GetValue("Main", "flag"))
        Assert.Equal("1", ini.GetValue("Other", "x"))
        ' On output, the unnamed section gets no header, "[Other" gains its closing char, and each
        ' section ends with a blank line.
        Assert.Equal(String.Join(NL, "top=0", ";note", "", "[Main]", "a=b=c", "flag=", "", "[Other]", "x=1", "", ""),
                     ini.Contents)
    End Sub

    <Fact>
    Public Sub ContentsUsesTheSyntaxCharactersBothWays()
        Dim ini As New INIFile With {.SectionOpenChar = "<"c, .SectionCloseChar = ">"c,
                                     .NameValueDelimChar = ":"c, .CommentChar = "#"c}
        ' With these characters, "[x]:1" is simply a key named "[x]", and "=" is ordinary value
        ' text.
        ini.Contents = String.Join(NL, "<S>", "#c", "k:v=w", "[x]:1")
        Assert.Equal("v=w", ini.GetValue("S", "k"))
        Assert.Equal("1", ini.GetValue("S", "[x]"))
        Assert.Equal(String.Join(NL, "<S>", "#c", "k:v=w", "[x]:1", "", ""), ini.Contents)
        ' Setting empty text clears every section.
        ini.Contents = ""
        Assert.Empty(ini.Sections)
    End Sub

    ' Job 3: save.
    <Fact>
    Public Sub SavesToAPathOrFileInfoAndThenToTheSameFile()
        Dim path As String = IO.Path.Combine(Dir, "saved.ini")
        Dim ini As New INIFile
        ini.SetValue("Main", "a", "1")
        ' Saving to a path also makes that path the current file, so the argument-less SaveFile
        ' below writes there.
        ini.SaveFile(path)
        Assert.Equal("[Main]" & NL & "a=1" & NL & NL, IO.File.ReadAllText(path))
        ini.SetValue("Main", "a", "2")
        ini.SaveFile()
        Assert.Equal("2", INIFile.GetValue("Main", "a", path))
        Dim other As New IO.FileInfo(IO.Path.Combine(Dir, "other.ini"))
        ' Saving to a FileInfo switches the current file to "other", so SaveFile("") writes there
        ' and path keeps 2.
        ini.SaveFile(other)
        ini.SetValue("Main", "a", "3")
        ini.SaveFile("")
        Assert.Equal("3", INIFile.GetValue("Main", "a", other.FullName))
        Assert.Equal("2", INIFile.GetValue("Main", "a", path))
    End Sub

    ' Job 4: find a section or key.
    <Fact>
    Public Sub FindsSectionsAndKeysIgnoringCase()
        Dim ini As New INIFile
        ini.Contents = String.Join(NL, "top=0", "[Main]", "Name=x")
        Assert.Equal("Main", ini.FindSection("MAIN").Name)
        ' FindSection(Nothing) returns the unnamed section that "top=0" created.
        Assert.Null(ini.FindSection(Nothing).Name)
        Assert.Equal("x", ini.FindKey("main", "NAME").Value)
    End Sub

    <Fact>
    Public Sub FindingAMissingSectionOrKeyFails()
        Dim ini As New INIFile
        ini.Contents = String.Join(NL, "[Main]", ";name", "a=1")
        Assert.Equal("SectionNotFoundException",
                     Fails("The section 'x' was not found.", Sub() ini.FindSection("x")).GetType().Name)
        ' Nothing finds only the unnamed section, and comments never match a key name.
        Fails("The section '' was not found.", Sub() ini.FindSection(Nothing))
        ' The comment ";name" does not count as a key called "name".
        Assert.Equal("KeyNotFoundException",
                     Fails("The key 'name' was not found.", Sub() ini.FindKey("Main", "name")).GetType().Name)
    End Sub

    ' Job 5: read a value.
    <Fact>
    Public Sub GetsAValueFromAnInstanceOrAFile()
        Dim path As String = WriteFile("[Main]", "a=1")
        Assert.Equal("1", New INIFile(path).GetValue("main", "A"))
        ' The shared overload takes section, key, then path, and reads the file for that single
        ' call.
        Assert.Equal("1", INIFile.GetValue("Main", "a", path))
    End Sub

    ' Job 6: set a value.
    <Fact>
    Public Sub SetsAValueAddingTheKeyAndSectionWhenMissing()
        Dim ini As New INIFile
        ini.Contents = String.Join(NL, "[Main]", "a=1", "[Last]")
        ' Traced: "MAIN"/"A" updates the existing a to 2, and b is appended after it. New is added
        ' after Last, which is still written with its header though it has no keys. A Nothing
        ' section is created and placed first.
        ini.SetValue("MAIN", "A", "2")
        ini.SetValue("Main", "b", "3")
        ini.SetValue("New", "c", "4")
        ini.SetValue(Nothing, "top", "0")
        Assert.Equal(String.Join(NL, "top=0", "", "[Main]", "a=2", "b=3", "", "[Last]", "", "[New]", "c=4", "", ""), ini.Contents)
        Dim path As String = WriteFile("[Main]", "a=1")
        ' The shared SetValue writes the file at once.
        INIFile.SetValue("Main", "a", "5", path)
        Assert.Equal("[Main]" & NL & "a=5" & NL & NL, IO.File.ReadAllText(path))
    End Sub

    <Fact>
    Public Sub SettingAnEmptyKeyNameFailsAndLeavesSections()
        Dim ini As New INIFile
        Fails("The key '' was not found.", Sub() ini.SetValue("New", "", "1"))
        Fails("The key '' was not found.", Sub() ini.SetValue("New", Nothing, "1"))
        ' An empty or Nothing key name fails before section New is added, so no section is left
        ' behind.
        Assert.Empty(ini.Sections)
    End Sub

    ' Job 7: delete a section.
    <Fact>
    Public Sub DeletesASection()
        Dim ini As New INIFile
        ini.Contents = String.Join(NL, "[A]", "a=1", "[B]", "b=2")
        ini.DeleteSection("a")
        Assert.Equal("[B]" & NL & "b=2" & NL & NL, ini.Contents)
        Dim path As String = WriteFile("[A]", "a=1", "[B]", "b=2")
        INIFile.DeleteSection("B", path)
        Assert.Equal("[A]" & NL & "a=1" & NL & NL, IO.File.ReadAllText(path))
    End Sub

    <Fact>
    Public Sub AMissingSectionOrKeyLeavesTheFileUntouched()
        ' The spaces around "=" make any rewrite visible, so the final comparison proves the
        ' shared helpers did not save after a failed lookup.
        Dim text As String = "[A]" & NL & " a = 1"
        Dim path As String = WriteFile(text)
        Fails("The section 'x' was not found.", Sub() INIFile.DeleteSection("x", path))
        Fails("The key 'x' was not found.", Sub() INIFile.DeleteKey("A", "x", path))
        Fails("The section 'x' was not found.", Sub() INIFile.RenameSection("x", "y", path))
        Fails("The key 'x' was not found.", Sub() INIFile.RenameKey("A", "x", "y", path))
        Assert.Equal(text, IO.File.ReadAllText(path))
    End Sub

    ' Job 8: delete a key.
    <Fact>
    Public Sub DeletesAKey()
        Dim ini As New INIFile
        ini.Contents = String.Join(NL, "[A]", "a=1", "b=2")
        ' The key name matches regardless of case.
        ini.DeleteKey("A", "A")
        Assert.Equal("[A]" & NL & "b=2" & NL & NL, ini.Contents)
        Dim path As String = WriteFile("[A]", "a=1", "b=2")
        INIFile.DeleteKey("A", "b", path)
        Assert.Equal("[A]" & NL & "a=1" & NL & NL, IO.File.ReadAllText(path))
    End Sub

    ' Job 9: rename a section.
    <Fact>
    Public Sub RenamesASection()
        Dim ini As New INIFile
        ini.Contents = String.Join(NL, "[A]", "a=1")
        ini.RenameSection("a", "B")
        Assert.Equal("1", ini.GetValue("b", "a"))
        Dim path As String = WriteFile("[A]", "a=1")
        INIFile.RenameSection("A", "C", path)
        Assert.Equal("[C]" & NL & "a=1" & NL & NL, IO.File.ReadAllText(path))
    End Sub

    <Fact>
    Public Sub RenamingASectionToNothingMovesOrMergesIt()
        Dim ini As New INIFile
        ini.Contents = String.Join(NL, "[A]", "a=1", "[B]", "b=2")
        ' With no unnamed section yet, B becomes the unnamed section and moves to the front.
        ini.RenameSection("B", Nothing)
        Assert.Equal({Nothing, "A"}, ini.Sections.Select(Function(s) s.Name))
        Assert.Equal("2", ini.GetValue(Nothing, "b"))
        ' Renaming A to Nothing merges its keys after b in the existing unnamed section. Renaming
        ' that section to Nothing again changes nothing.
        ini.RenameSection("A", Nothing)
        ini.RenameSection(Nothing, Nothing)
        Assert.Single(ini.Sections)
        Assert.Equal(String.Join(NL, "b=2", "a=1", "", ""), ini.Contents)
    End Sub

    ' Job 10: rename a key.
    <Fact>
    Public Sub RenamesAKey()
        Dim ini As New INIFile
        ini.Contents = String.Join(NL, "[A]", "a=1")
        ini.RenameKey("A", "A", "b")
        Assert.Equal("1", ini.GetValue("A", "b"))
        Dim path As String = WriteFile("[A]", "a=1")
        ' The shared RenameKey loads the file, renames the key, and saves, so the file now holds
        ' c=1.
        INIFile.RenameKey("A", "a", "c", path)
        Assert.Equal("[A]" & NL & "c=1" & NL & NL, IO.File.ReadAllText(path))
    End Sub
End Class
