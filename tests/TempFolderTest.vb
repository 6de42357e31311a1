''' <summary>Gives each test a new folder under the temporary path, deleted after the test.</summary>
Public MustInherit Class TempFolderTest
    Implements IDisposable

    Protected ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "AutoEncodingTest_" & Guid.NewGuid().ToString("N"))).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>Writes the file in the folder, lines ended with a line feed, and returns its full path.</summary>
    Protected Function MakeFile(name As String, ParamArray lines() As String) As String
        Dim file As String = Path.Combine(Folder, name)
        IO.File.WriteAllText(file, String.Concat(lines.Select(Function(line) line & vbLf)))
        Return file
    End Function
End Class
