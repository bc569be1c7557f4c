''' <summary>
''' A class that represents a .ini file.
''' </summary>
''' <remarks>
''' A .ini file consists of zero or more sections, each identified using identifiers in square brackets.
''' Each section has zero or more keys
''' </remarks>
Public Class INIFile
    ''' <summary>
    ''' Default .ini file opening char
    ''' </summary>
    ''' <remarks>
    ''' By default set to [
    ''' </remarks>
    Public SectionOpenChar As Char = "["

    ''' <summary>
    ''' Default .ini file closing char
    ''' </summary>
    ''' <remarks>
    ''' By default set to ]
    ''' </remarks>
    Public SectionCloseChar As Char = "]"

    ''' <summary>
    ''' Default .ini name/value delimiting character
    ''' </summary>
    ''' <remarks>
    ''' By default '='
    ''' </remarks>
    Public NameValueDelimChar As Char = "="

    ''' <summary>
    ''' Default .ini comment character
    ''' </summary>
    ''' <remarks>
    ''' By default ';'
    ''' </remarks>
    Public CommentChar As Char = ";"

    ''' <summary>
    ''' The FileInfo instance
    ''' </summary>
    Public File As IO.FileInfo

    ''' <summary>
    ''' The sections in this .ini file
    ''' </summary>
    Public Sections As New List(Of Section)

    ''' <summary>
    ''' Sets up a new INIFile instance. The reason for this constructor is unknown.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Sets up an instance for a given file.
    ''' </summary>
    ''' <param name="File">The file to which this instance corresponds.</param>
    Public Sub New(ByVal File As IO.FileInfo)
        ' The file is read and parsed at once, so read errors propagate out of the constructor.
        LoadFile(File)
    End Sub

    ''' <summary>
    ''' Sets up an instance for a file of a given path.
    ''' </summary>
    ''' <param name="FileName">The file name of the file</param>
    Public Sub New(ByVal FileName As String)
        LoadFile(FileName)
    End Sub

    ''' <summary>Loads and parses the current file.</summary>
    ''' <remarks>
    ''' Will throw an exception if File is not set.
    ''' </remarks>
    Public Sub LoadFile()
        If File Is Nothing Then Throw New FileNotSpecifiedException
        LoadFile(File)
    End Sub

    ''' <summary>Loads and parses a file</summary>
    ''' <param name="FileName">The path of a file to load.</param>
    ''' <remarks>
    ''' Will throw an exception if File is not set and FileName is either null or an empty string.
    ''' </remarks>
    Public Sub LoadFile(ByVal FileName As String)
        ' A null or empty name falls back to the current File. If File is also unset, this throws
        ' FileNotSpecifiedException.
        If String.IsNullOrEmpty(FileName) Then
            LoadFile()
            Exit Sub
        End If
        LoadFile(New IO.FileInfo(FileName))
    End Sub

    ''' <summary>
    ''' Loads a parses a file.
    ''' </summary>
    ''' <param name="File">A file to load.</param>
    ''' <remarks>
    ''' Will throw an exception if File is not set and File is null.
    ''' </remarks>
    Public Sub LoadFile(ByVal File As IO.FileInfo)
        ' A Nothing argument falls back to the current File, so it throws
        ' FileNotSpecifiedException when no file was ever set.
        If File Is Nothing Then
            LoadFile()
            Exit Sub
        End If
        ' File is stored before the read. If opening or reading fails, File still points at the
        ' new path while Sections keep their earlier content.
        Me.File = File
        Dim fileText As String
        ' OpenText reads the file as UTF-8.
        Using s As IO.StreamReader = File.OpenText
            fileText = s.ReadToEnd
            s.Close()
        End Using
        ' Assigning Contents parses the text and replaces all sections.
        Me.Contents = fileText
    End Sub

    ''' <summary>
    ''' Saves to the current file's path.
    ''' </summary>
    ''' <remarks>
    ''' Will throw an exception if the file is Nothing/null.
    ''' </remarks>
    Public Sub SaveFile()
        If File Is Nothing Then Throw New FileNotSpecifiedException
        SaveFile(File)
    End Sub

    ''' <summary>
    ''' Saves to the given file name.
    ''' </summary>
    ''' <param name="FileName">The file name to save to.</param>
    ''' <remarks>
    ''' Will throw an exception if the file is null and FileName is either null or an empty string.
    ''' </remarks>
    Public Sub SaveFile(ByVal FileName As String)
        If String.IsNullOrEmpty(FileName) Then
            SaveFile()
            Exit Sub
        End If
        SaveFile(New IO.FileInfo(FileName))
    End Sub

    ''' <summary>
    ''' Saves to the given file.
    ''' </summary>
    ''' <param name="File">The file to save to.</param>
    ''' <remarks>
    ''' Will throw an exception if File and the current file are both Nothing/null.
    ''' </remarks>
    Public Sub SaveFile(ByVal File As IO.FileInfo)
        If File Is Nothing Then
            SaveFile()
            Exit Sub
        End If
        ' After saving, File points at the saved path, so later calls to SaveFile() write there.
        Me.File = File
        ' CreateText creates the file or overwrites it. The text is rebuilt from Sections, so
        ' blank lines, spacing around headers and text after a closing character are not kept.
        Using s As IO.StreamWriter = File.CreateText
            s.Write(Me.Contents)
            s.Flush()
            s.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Finds a section.
    ''' </summary>
    ''' <param name="SectionName">The name of the section to find</param>
    ''' <returns>A Section class instance representing the section with the given name</returns>
    ''' <remarks>
    ''' This method ignores case.
    ''' Setting SectionName to Nothing (null in C#) will find an unnamed section.
    ''' </remarks>
    Public Function FindSection(ByVal SectionName As String) As Section
        For Each s As Section In Sections
            If s.Name Is Nothing Then
                If SectionName Is Nothing Then Return s
            Else
                ' Names are compared lowercased, so "Main" and "MAIN" match. A Nothing name only
                ' ever matches the unnamed section, never a named one.
                If SectionName IsNot Nothing AndAlso s.Name.ToLower = SectionName.ToLower Then Return s
            End If
        Next
        ' A missing section raises SectionNotFoundException rather than returning Nothing.
        ' SetValue relies on this to create the section. Because the exception class is Friend,
        ' callers outside this assembly can only catch it as Exception.
        Throw New SectionNotFoundException(SectionName)
    End Function

    ''' <summary>
    ''' Finds a key.
    ''' </summary>
    ''' <param name="SectionName">The name of the section that the key is in</param>
    ''' <param name="KeyName">The name of the key</param>
    ''' <returns>The key with the given name in the given section</returns>
    Public Function FindKey(ByVal SectionName As String, ByVal KeyName As String) As Key
        Dim s As Section = FindSection(SectionName)
        If s IsNot Nothing Then
            Return s.FindKey(KeyName)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the value of a key.
    ''' </summary>
    ''' <param name="SectionName">The section that the key is in</param>
    ''' <param name="KeyName">The name of the key</param>
    ''' <returns>A string representing the value of the key, or Nothing if the key could not be found</returns>
    Public Function GetValue(ByVal SectionName As String, ByVal KeyName As String) As String
        Dim k As Key = FindKey(SectionName, KeyName)
        If k IsNot Nothing Then Return k.Value
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the value of a key.
    ''' </summary>
    ''' <param name="SectionName">The section that the key is in</param>
    ''' <param name="KeyName">The name of the key</param>
    ''' <param name="FileName">The path of the file to find the key in</param>
    ''' <returns>A string representing the value of the key, or Nothing if ths key or the file could not be found</returns>
    Public Shared Function GetValue(ByVal SectionName As String, ByVal KeyName As String, _
                                ByVal FileName As String) As String
        ' Each call reads and parses the whole file, and nothing is cached between calls.
        Dim ini As New INIFile(FileName)
        Return ini.GetValue(SectionName, KeyName)
    End Function

    ''' <summary>
    ''' Sets the value of a key.
    ''' </summary>
    ''' <param name="SectionName">The section the key will be in</param>
    ''' <param name="KeyName">The name of the key</param>
    ''' <param name="Value">The value to which the key will be set</param>
    ''' <remarks>
    ''' If there is no section of the given name, it will be created.
    ''' If the given section already contains a key of the given name, the value of it will be set to the given value, otherwise, it will be created.
    ''' </remarks>
    Public Sub SetValue(ByVal SectionName As String, ByVal KeyName As String, ByVal Value As String)
        ' The key name is checked before any section is created, so a rejected call leaves
        ' Sections unchanged.
        If String.IsNullOrEmpty(KeyName) Then
            Throw New KeyNotFoundException(Nothing)
        End If
        Dim k As Key
        Dim s As Section
        Try
            s = FindSection(SectionName)

        Catch ex As SectionNotFoundException
            ' A new named section is appended at the end of the list. A new unnamed section goes
            ' first, because it is written without a header.
            s = New Section(SectionName)
            If SectionName Is Nothing Then Sections.Insert(0, s) Else Sections.Add(s)
        End Try
        Try
            k = s.FindKey(KeyName)
        Catch ex As KeyNotFoundException
            ' A new key is appended after the existing keys and comments of the section.
            k = New Key
            k.Name = KeyName
            s.Keys.Add(k)
        End Try
        k.Value = Value
    End Sub

    ''' <summary>
    ''' Sets the value of a key.
    ''' </summary>
    ''' <param name="SectionName">The section the key will be in</param>
    ''' <param name="KeyName">The name of the key</param>
    ''' <param name="Value">The value to which the key will be set</param>
    ''' <param name="FileName">The path of the file to set the key value in</param>
    ''' <remarks>
    ''' If there is no section of the given name, it will be created.
    ''' If the given section already contains a key of the given name, the value of it will be set to the given value, otherwise, it will be created.
    ''' </remarks>
    Public Shared Sub SetValue(ByVal SectionName As String, ByVal KeyName As String, _
                               ByVal Value As String, ByVal FileName As String)
        ' The constructor sets File to this path, so SaveFile() writes the whole rebuilt file back
        ' to it.
        Dim ini As New INIFile(FileName)
        ini.SetValue(SectionName, KeyName, Value)
        ini.SaveFile()
    End Sub

    ''' <summary>
    ''' Deletes a section.
    ''' </summary>
    ''' <param name="SectionName">The name of the section to delete</param>
    Public Sub DeleteSection(ByVal SectionName As String)
        Dim s As Section = FindSection(SectionName)
        If s IsNot Nothing Then
            Sections.Remove(s)
        End If
    End Sub

    ''' <summary>
    ''' Deletes a section
    ''' </summary>
    ''' <param name="SectionName">The name of the section to delete</param>
    ''' <param name="FileName">The path of the file to delete the section in</param>
    Public Shared Sub DeleteSection(ByVal SectionName As String, ByVal FileName As String)
        ' If the section is missing, the exception propagates before SaveFile, and the file is
        ' left untouched.
        Dim ini As New INIFile(FileName)
        ini.DeleteSection(SectionName)
        ini.SaveFile()
    End Sub

    ''' <summary>
    ''' Deletes a key.
    ''' </summary>
    ''' <param name="SectionName">The section the key is in</param>
    ''' <param name="KeyName">The name of the key to delete</param>
    Public Sub DeleteKey(ByVal SectionName As String, ByVal KeyName As String)
        Dim s As Section = FindSection(SectionName)
        If s IsNot Nothing Then
            Dim k As Key = s.FindKey(KeyName)
            If k IsNot Nothing Then s.Keys.Remove(k)
        End If
    End Sub

    ''' <summary>
    ''' Deletes a key.
    ''' </summary>
    ''' <param name="SectionName">The section the key is in</param>
    ''' <param name="KeyName">The name of the key to delete</param>
    ''' <param name="FileName">The path of the file to delete the key in</param>
    Public Shared Sub DeleteKey(ByVal SectionName As String, ByVal KeyName As String, ByVal FileName As String)
        ' If the section or key is missing, the exception propagates before SaveFile, and the file
        ' is left untouched.
        Dim ini As New INIFile(FileName)
        ini.DeleteKey(SectionName, KeyName)
        ini.SaveFile()
    End Sub

    ''' <summary>
    ''' Renames a section.
    ''' </summary>
    ''' <param name="SectionName">The name of the section to rename</param>
    ''' <param name="NewName">The new name for the section</param>
    Public Sub RenameSection(ByVal SectionName As String, ByVal NewName As String)
        Dim s As Section = FindSection(SectionName)
        If s Is Nothing Then Exit Sub
        If NewName Is Nothing Then
            ' Clearing a name keeps the unnamed section at index 0. If the first section is named,
            ' this section is moved to the front. Otherwise its keys are appended to the existing
            ' unnamed section and it is removed, unless it is that unnamed section.
            If Sections(0).Name IsNot Nothing Then
                Sections.Remove(s)
                Sections.Insert(0, s)
                s.Name = Nothing
            ElseIf Sections(0) IsNot s Then
                Sections(0).Keys.AddRange(s.Keys)
                Sections.Remove(s)
            End If
        Else
            ' No check is made for an existing section of the same name. FindSection returns the
            ' first match, so a later section with the same name becomes unreachable by name.
            s.Name = NewName
        End If
    End Sub

    ''' <summary>
    ''' Renames a section.
    ''' </summary>
    ''' <param name="SectionName">The name of the section to rename</param>
    ''' <param name="NewName">The new name for the section</param>
    ''' <param name="FileName">The path of the file to rename the section in</param>
    Public Shared Sub RenameSection(ByVal SectionName As String, ByVal NewName As String, ByVal FileName As String)
        ' If the section is missing, the exception propagates before SaveFile, and the file is
        ' left untouched.
        Dim ini As New INIFile(FileName)
        ini.RenameSection(SectionName, NewName)
        ini.SaveFile()
    End Sub


    ''' <summary>
    ''' Renames a key.
    ''' </summary>
    ''' <param name="SectionName">The section the key is in</param>
    ''' <param name="KeyName">The name of the key to rename</param>
    ''' <param name="NewName">The new name for the key</param>
    Public Sub RenameKey(ByVal SectionName As String, ByVal KeyName As String, ByVal NewName As String)
        ' Both a missing section and a missing key end in an exception raised by the lookups.
        Dim k As Key = FindKey(SectionName, KeyName)
        If k IsNot Nothing Then
            k.Name = NewName
        End If
    End Sub


    ''' <summary>
    ''' Renames a key.
    ''' </summary>
    ''' <param name="SectionName">The section the key is in</param>
    ''' <param name="KeyName">The name of the key to rename</param>
    ''' <param name="NewName">The new name for the key</param>
    ''' <param name="FileName">The path of the file to rename the key in</param>
    Public Shared Sub RenameKey(ByVal SectionName As String, ByVal KeyName As String, ByVal NewName As String, _
                               ByVal FileName As String)
        ' If the section or key is missing, the exception propagates before SaveFile, and the file
        ' is left untouched.
        Dim ini As New INIFile(FileName)
        ini.RenameKey(SectionName, KeyName, NewName)
        ini.SaveFile()
    End Sub

    ''' <summary>
    ''' The contents of the loaded file.
    ''' </summary>
    ''' <value>Whatever value it's being set to.</value>
    ''' <remarks>
    ''' Usage of this property is generally discouraged.
    ''' </remarks>
    Public Property Contents() As String
        Get
            Dim s As New Text.StringBuilder
            For Each sect As Section In Sections
                ' An unnamed section is written without a header. After reloading, its keys land
                ' in whatever section precedes them, so they only round-trip when this section is
                ' first in Sections.
                If sect.Name IsNot Nothing Then
                    s.AppendLine(SectionOpenChar & sect.Name & SectionCloseChar)
                End If
                For Each k As Key In sect.Keys
                    If k.IsComment Then
                        s.AppendLine(CommentChar & k.Value)
                        Continue For
                    End If
                    s.AppendLine(k.Name & NameValueDelimChar & k.Value)
                Next
                s.AppendLine()
            Next
            Return s.ToString
        End Get
        Set(ByVal value As String)
            ' Existing sections are discarded before parsing, so a null or empty value leaves the
            ' file with no sections at all.
            Sections.Clear()
            If String.IsNullOrEmpty(value) Then Return
            Using s As New IO.StringReader(value)
                Dim currentLine As String = s.ReadLine()
                Dim line As String
                Dim currentSect As Section = Nothing
                Do
                    line = currentLine.Trim
                    ' Blank lines are skipped and not kept. The getter writes exactly one blank
                    ' line after each section instead.
                    If line.Length > 0 Then
                        ' The first character alone decides the line kind, and the section opening
                        ' character is tested before the comment character. Lines were trimmed, so
                        ' leading spaces do not change the kind.
                        Select Case line.Substring(0, 1)
                            Case Me.SectionOpenChar
                                If line.Contains(SectionCloseChar) Then
                                    ' The section name is the text between the opening character
                                    ' and the first closing character, and anything after the
                                    ' closing character is dropped. For "[Main] x", IndexOf gives
                                    ' 5, so Substring(1, 4) yields "Main".
                                    currentSect = New Section(line.Substring(1, line.IndexOf(Me.SectionCloseChar) - 1))
                                Else
                                    ' With no closing character, the rest of the line after the
                                    ' opening character becomes the name, so "[Main" yields
                                    ' "Main".
                                    currentSect = New Section(line.Substring(1, line.Length - 1))
                                End If
                                Sections.Add(currentSect)
                            Case Me.CommentChar
                                ' The unnamed section is created with the parameterless
                                ' constructor, so its Name is Nothing and FindSection(Nothing)
                                ' finds it.
                                If currentSect Is Nothing Then
                                    currentSect = New Section
                                    Sections.Add(currentSect)
                                End If
                                ' Only the text after the comment character is stored. The getter
                                ' puts CommentChar back in front when writing.
                                currentSect.Keys.Add(New Key(line.Substring(1)))
                            Case Else
                                Dim keyName As String
                                Dim keyValue As String
                                If line.Contains(Me.NameValueDelimChar) Then
                                    ' The name is the text before the first delimiter, and the
                                    ' value is everything after it, so the value may itself
                                    ' contain the delimiter. "a=b=c" gives name "a" and value
                                    ' "b=c". Inner spaces are kept: "a = b" gives name "a " and
                                    ' value " b".
                                    keyName = line.Substring(0, line.IndexOf(Me.NameValueDelimChar))
                                    keyValue = line.Substring(keyName.Length + 1)
                                Else
                                    ' A line with no delimiter becomes a key with a Nothing value.
                                    ' The getter writes it back as "name=", because concatenating
                                    ' Nothing gives an empty string.
                                    keyName = line
                                    keyValue = Nothing
                                End If
                                ' Keys that come before any section header go into an unnamed
                                ' section. The same happens for comments.
                                If currentSect Is Nothing Then
                                    currentSect = New Section(Nothing)
                                    Sections.Add(currentSect)
                                End If
                                currentSect.Keys.Add(New Key(keyName, keyValue))
                        End Select
                    End If
                    ' ReadLine returns Nothing at the end of the text, which ends the loop. The
                    ' first line is read before the loop so that the loop can test at its foot.
                    currentLine = s.ReadLine()
                Loop While currentLine IsNot Nothing
                s.Close()
            End Using
        End Set
    End Property
End Class

''' <summary>
''' Represents a section in an .ini file.
''' </summary>
''' <remarks>
''' A section has a list of keys.
''' </remarks>
Public Class Section
    ''' <summary>
    ''' The keys in this section.
    ''' </summary>
    Public Keys As New List(Of Key)

    ''' <summary>
    ''' The name of the section.
    ''' </summary>
    Public Name As String

    ''' <summary>
    ''' Creates a new instance of a section. Reasons for ths are unknown.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Creates a new instance with the specified name.
    ''' </summary>
    ''' <param name="SectionName">The name of the section.</param>
    Public Sub New(ByVal SectionName As String)
        Name = SectionName
    End Sub

    ''' <summary>
    ''' Finds a key in the section.
    ''' </summary>
    ''' <param name="KeyName">The name of the key to find.</param>
    ''' <returns>The key, if found.</returns>
    Public Function FindKey(ByVal KeyName As String) As Key
        For Each k As Key In Keys
            If k.Name IsNot Nothing Then
                ' Comment entries have no Name and are skipped, so a comment never matches a key
                ' name. The match ignores case.
                If k.Name.ToLower = KeyName.ToLower Then Return k
            End If
        Next
        ' A missing key raises KeyNotFoundException. SetValue catches it to create the key.
        Throw New KeyNotFoundException(KeyName)
    End Function

End Class


''' <summary>
''' Represents a key in an .ini file.
''' </summary>
''' <remarks>
''' A key consists of a name and value, or holds a comment.
''' </remarks>
Public Class Key
    ''' <summary>
    ''' The name of the key.
    ''' </summary>
    Public Name As String

    ''' <summary>
    ''' The value of the key.
    ''' </summary>
    Public Value As String

    ''' <summary>
    ''' A value indicating whether this instance is a comment.
    ''' </summary>
    Public IsComment As Boolean

    ''' <summary>
    ''' Creates a new instance with the given name and value.
    ''' </summary>
    ''' <param name="KeyName">The name of the key</param>
    ''' <param name="Value">The value of the key</param>
    Public Sub New(ByVal KeyName As String, ByVal Value As String)
        Name = KeyName
        Me.Value = Value
        IsComment = False
    End Sub

    ''' <summary>
    ''' Creates a new instance as a comment.
    ''' </summary>
    ''' <param name="Comment">The comment</param>
    Public Sub New(ByVal Comment As String)
        ' Name stays Nothing, which is what keeps comments out of key lookups.
        Me.Value = Comment
        IsComment = True
    End Sub

    ''' <summary>
    ''' Creates a new instance with null name and value.
    ''' </summary>
    Public Sub New()
    End Sub

End Class

''' <summary>
''' An Exception class that's raised when File and FileName are not specified properly.
''' </summary>
Public Class FileNotSpecifiedException : Inherits Exception
    ''' <summary>
    ''' Creates a new instance.
    ''' </summary>
    Public Sub New()
        MyBase.New("A file was not specified for reading or writing. The field 'File' is set to 'Nothing'.")

    End Sub
End Class

''' <summary>
''' Thrown when a section cannot be found.
''' </summary>
Friend Class SectionNotFoundException : Inherits Exception
    ''' <summary>
    ''' Creates a new instance.
    ''' </summary>
    ''' <param name="SectionName">The section name that could not be found.</param>
    Public Sub New(ByVal SectionName As String)
        ' A Nothing section name concatenates as empty, giving "The section '' was not found."
        MyBase.New("The section '" & SectionName & "' was not found.")
    End Sub
End Class

''' <summary>
''' Thrown when a key cannot be found.
''' </summary>
Friend Class KeyNotFoundException : Inherits Exception
    ''' <summary>
    ''' Creates a new instance.
    ''' </summary>
    ''' <param name="KeyName">The key name that could not be found.</param>
    Public Sub New(ByVal KeyName As String)
        ' SetValue passes Nothing here for an empty key name, giving "The key '' was not found."
        MyBase.New("The key '" & KeyName & "' was not found.")
    End Sub

End Class
