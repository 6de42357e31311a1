''' <summary>
''' Checks the file helpers on real files in the per-test temporary folder that TempFolderTest
''' creates, fills through MakeFile and deletes afterwards. Each test lays out a few files, calls
''' one helper, then reads the folder or file back, and also checks that a missing folder or file is
''' reported through the return value instead of an exception.
''' </summary>
Public Class FileOperationTests
    Inherits TempFolderTest

    <Fact>
    Public Sub UniqueNameCountsUpPastTakenNames()
        ' A free name comes back unchanged; once a.txt and a(1).txt exist, the counter moves on to
        ' (2), placed before the extension.
        Assert.Equal("a.txt", FileOperation.MakeUniqueFileName(Folder, "a.txt"))
        MakeFile("a.txt")
        MakeFile("a(1).txt")
        Assert.Equal("a(2).txt", FileOperation.MakeUniqueFileName(Folder, "a.txt"))
    End Sub

    <Fact>
    Public Sub LargestFileIsFoundAmongMatchesOnly()
        MakeFile("k_1.bin", "123")
        Dim largest As String = MakeFile("k_2.bin", "123456789")
        MakeFile("other.bin", "12345678901234567890")
        Dim found As String = Nothing

        ' Only names matching k_* compete, so the larger other.bin is ignored and k_2.bin at 9
        ' bytes beats k_1.bin at 3.
        Assert.True(FileOperation.GetFullPathOfLargestFileWithKey(Folder, "k_*", found))
        Assert.Equal(largest, found)
        ' No match still returns True, with an empty path; only a missing folder gives False.
        Assert.True(FileOperation.GetFullPathOfLargestFileWithKey(Folder, "none*", found))
        Assert.Equal("", found)
        Assert.False(FileOperation.GetFullPathOfLargestFileWithKey(Path.Combine(Folder, "missing"), "*", found))
    End Sub

    <Fact>
    Public Sub WildcardDeletionSparesExcludedFiles()
        Dim kept As String = MakeFile("ep.txt")
        MakeFile("ep_a.tmp")
        MakeFile("ep_b.tmp")
        MakeFile("other.txt")

        ' ep*.* matches ep.txt and both .tmp files, but ep.txt is on the exclusion list, so 2 are
        ' deleted; a missing folder counts 0.
        Assert.Equal(2, FileOperation.DeleteFilesMatchWithWildcards(Folder, "ep*.*", {kept}))
        Assert.Equal({kept, Path.Combine(Folder, "other.txt")}, Directory.GetFiles(Folder).OrderBy(Function(file) file, StringComparer.Ordinal))
        Assert.Equal(0, FileOperation.DeleteFilesMatchWithWildcards(Path.Combine(Folder, "missing"), "*", {}))
    End Sub

    <Fact>
    Public Sub OneLineIsDeletedByItsNumber()
        Dim file As String = MakeFile("queue.txt", "one", "two", "three")

        ' Line numbers count from 1, so 2 removes "two".
        Assert.True(FileOperation.DeleteOneLineInTextFileSeveralTimes(file, 2, 3, 10))
        Assert.Equal({"one", "three"}, IO.File.ReadAllLines(file))
        Assert.True(FileOperation.DeleteOneLineInTextFileSeveralTimes(file, 0, 3, 10))
        Assert.Equal({"one", "three"}, IO.File.ReadAllLines(file))
        Assert.False(FileOperation.DeleteOneLineInTextFileSeveralTimes(Path.Combine(Folder, "missing.txt"), 1, 2, 10))
    End Sub

    <Fact>
    Public Sub MarkIsInsertedIntoOneRowAndOtherRowsKeepTheirQuotes()
        Dim file As String = MakeFile("queue.txt", "-input,""/v/a,b.mp4""", "-input,c.mp4")

        ' Row 2, counted from 1, gets ErrorOccurred as a new field at column 0; the untouched
        ' first row is written back with its comma-holding field still quoted.
        Assert.True(FileOperation.InsertLettersInDelimitedTextFileSeveralTimes(file, ",", 2, 0, "ErrorOccurred", 3, 10))
        Assert.Equal({"-input,""/v/a,b.mp4""", "ErrorOccurred,-input,c.mp4"}, IO.File.ReadAllLines(file))
        ' Lines that cannot be read, here under a delimiter that cannot be matched, leave the file as it is.
        Assert.False(FileOperation.InsertLettersInDelimitedTextFileSeveralTimes(file, "[", 1, 0, "x", 2, 10))
        Assert.Equal({"-input,""/v/a,b.mp4""", "ErrorOccurred,-input,c.mp4"}, IO.File.ReadAllLines(file))
        ' A missing file gives False instead of creating one.
        Assert.False(FileOperation.InsertLettersInDelimitedTextFileSeveralTimes(Path.Combine(Folder, "missing.txt"), ",", 1, 0, "x", 2, 10))
    End Sub
End Class
