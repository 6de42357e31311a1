' Provides file system helpers for the program: checking that text can be used as a path,
' resolving relative paths against the application's directory, and listing, finding, deleting and
' naming files. It also reads and rewrites Shift_JIS text files. Most helpers resolve a path with
' ChangeAbsolutePathByAddingThisAppsDir and list files through GetFilesAsStringArray, where a
' Nothing array means no match rather than a failure. The SeveralTimes functions retry an open up
' to timesOfLimit times, sleeping millisecond between tries, and log only the final failure.
' Problems are logged through LogOperation.WriteLog at level SMALL and reported to callers as
' False, an empty string or -1.
Option Explicit On
Option Infer Off

Module FileOperation

    ''' <summary>
    ''' Path.Combine throws ArgumentException when the text holds characters that are invalid in a
    ''' path, so combining it with a root serves as the test. The combined value itself is
    ''' discarded, and any other exception falls through to True.
    ''' </summary>
    Public Function IsCorrectForPath(ByVal pathLetters As String) As Boolean
        Try
            Dim wPath As String = System.IO.Path.Combine("\", pathLetters)

        Catch ex As ArgumentException
            Return False
        Catch ex As Exception

        End Try
        Return True
    End Function

    ''' <summary>
    ''' Lists files matching a single wildcard pattern. False means the listing threw, the error was
    ''' logged and ref_files is Nothing. True with ref_files Nothing means nothing matched, so
    ''' callers must test both the result and the array.
    ''' </summary>
    Public Function GetFilesAsStringArray(
    ByVal directory As String,
    ByVal searchType As Microsoft.VisualBasic.FileIO.SearchOption,
    ByVal wildCards As String,
    ByRef ref_files() As String
    ) As Boolean

        Dim wCol As System.Collections.ObjectModel.ReadOnlyCollection(Of String)

        Try
            wCol = My.Computer.FileSystem.GetFiles(directory, searchType, New String() {wildCards})
        Catch ex As Exception
            LogOperation.WriteLog(
                "Warning:フォルダ内のファイルの取得時に例外が発生しました。" &
                "[Directory:""" & directory & """]" &
                "[Wildcards:""" & wildCards & """]" &
                "[Exception:" & ex.Message & "]",
                llc.SMALL
                )
            ref_files = Nothing
            Return False
        End Try

        If 0 = wCol.Count Then
            ref_files = Nothing
            Return True
        End If

        ' Copies the read-only collection into a plain array with one slot per file, indices 0 to
        ' Count - 1.
        Dim wArray(wCol.Count - 1) As String
        For i As Integer = 0 To wCol.Count - 1
            wArray(i) = wCol(i)
        Next i

        ref_files = wArray
        Return True
    End Function

    ''' <summary>
    ''' Text that is not a valid path is returned unchanged rather than resolved. A relative path
    ''' such as "logs" becomes the application directory joined with "logs", and a rooted path is
    ''' returned as it is. checkedPath is ByRef but is never assigned here.
    ''' </summary>
    Public Function ChangeAbsolutePathByAddingThisAppsDir(ByRef checkedPath As String) As String
        If False = IsCorrectForPath(checkedPath) Then
            Return checkedPath
        End If

        If False = System.IO.Path.IsPathRooted(checkedPath) Then
            Return System.IO.Path.Combine(My.Application.Info.DirectoryPath, checkedPath)
        End If

        Return checkedPath
    End Function

    ''' <summary>
    ''' Returns the resolved full path when the folder already exists or was created. It returns an
    ''' empty string when the text is not a valid path or creation failed, so callers test the
    ''' result instead of catching exceptions.
    ''' </summary>
    Public Function CheckAndMakeDirectory(ByVal directory As String) As String
        If False = IsCorrectForPath(directory) Then
            Return ""
        End If

        Dim wPath As String = ChangeAbsolutePathByAddingThisAppsDir(directory)

        If My.Computer.FileSystem.DirectoryExists(wPath) Then
            Return wPath
        End If

        Try
            My.Computer.FileSystem.CreateDirectory(wPath)
        Catch ex As Exception
            LogOperation.WriteLog(
                "Warning:フォルダ作成時に例外が発生しました。" &
                "[""" & wPath & """]" &
                "[Exception:" & ex.Message & "]",
                llc.SMALL
                )
            Return ""
        End Try
        Return wPath
    End Function

    ''' <summary>
    ''' Searches only the top level of searchDirectory. Sizes are compared with a strict
    ''' greater-than starting from 0, so among files of equal size the first one listed wins. When
    ''' every match is 0 bytes, the result is an empty path with True, the same as when nothing
    ''' matches.
    ''' </summary>
    Public Function GetFullPathOfLargestFileWithKey(
        ByVal searchDirectory As String,
        ByVal wildCards As String,
        ByRef ref_LargestFileFullPath As String
        ) As Boolean

        Dim wfiles() As String = Nothing
        Dim wret As Boolean
        Dim wFilePath As String = ""
        ref_LargestFileFullPath = ""

        wret = GetFilesAsStringArray(searchDirectory, FileIO.SearchOption.SearchTopLevelOnly, wildCards, wfiles)
        If False = wret Then
            Return False
        End If

        If True = IsNothing(wfiles) Then
            ref_LargestFileFullPath = ""
            Return True
        End If

        Dim wFileSize As Long
        Dim wMaxsize As Long = 0

        For i As Integer = 0 To UBound(wfiles)
            wFileSize = My.Computer.FileSystem.GetFileInfo(wfiles(i)).Length

            If wFileSize > wMaxsize Then
                wMaxsize = wFileSize
                wFilePath = wfiles(i)
            End If
        Next i

        ref_LargestFileFullPath = wFilePath

        Return True

    End Function

    ''' <summary>
    ''' Returns 1 as soon as any directory holds a match, -1 if listing a directory fails, and 0
    ''' when none match. Entries that are invalid path text or missing folders are skipped, not
    ''' treated as errors. For example, with {"a", "b"} where only b exists and holds x.txt, the
    ''' pattern "x*.*" gives 1.
    ''' </summary>
    Public Function FileExistInDirectories(ByVal checkedDirectories() As String, ByVal wildCards As String) As Integer

        Dim wret As Boolean
        Dim wDirectory As String
        Dim wfiles() As String = Nothing

        For i As Integer = 0 To UBound(checkedDirectories)
            wDirectory = checkedDirectories(i)
            wret = IsCorrectForPath(wDirectory)
            If False = wret Then
                Continue For
            End If

            wDirectory = ChangeAbsolutePathByAddingThisAppsDir(wDirectory)
            wret = My.Computer.FileSystem.DirectoryExists(wDirectory)
            If False = wret Then
                Continue For
            End If

            wret = GetFilesAsStringArray(wDirectory, FileIO.SearchOption.SearchTopLevelOnly, wildCards, wfiles)
            If False = wret Then
                Return -1
            End If

            If Not IsNothing(wfiles) Then
                Return 1
            End If
        Next i

        Return 0

    End Function

    ''' <summary>
    ''' Draws random names from Path.GetRandomFileName with the extension removed. It retries while
    ''' FileExistInDirectories reports a file starting with that name in any of the directories, so
    ''' the returned stem was free in all of them when checked. An empty string means a listing
    ''' failed.
    ''' </summary>
    Public Function GetRandomizedFileNameWithNoExtention(ByVal checkedDirectories() As String) As String
        Dim wFilename As String
        Dim wret As Integer

        Do
            wFilename = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetRandomFileName)
            ' The pattern stem & "*.*" matches any extension and any longer name beginning with
            ' the stem, so a stem already used as x.log or xy.txt is rejected too.
            wret = FileExistInDirectories(checkedDirectories, wFilename & "*.*")
            If -1 = wret Then
                Return ""
            End If
        Loop While 1 = wret

        Return wFilename
    End Function

    ''' <summary>
    ''' Deletes the top-level files matching wildcards and returns how many were deleted; a missing
    ''' folder, a listing failure or no match all give 0. Entries of filesNotDelete are compared,
    ''' ignoring case, with the full paths from the listing, so a file is protected only when it is
    ''' given as a full path.
    ''' </summary>
    Public Function DeleteFilesMatchWithWildcards(
        ByVal directory As String,
        ByVal wildcards As String,
        ByVal filesNotDelete() As String
        ) As Integer

        Dim wfiles() As String = Nothing
        Dim wFileNotDeleteFlag As Boolean
        Dim wcnt As Integer = 0
        directory = ChangeAbsolutePathByAddingThisAppsDir(directory)

        If False = My.Computer.FileSystem.DirectoryExists(directory) Then
            Return 0
        End If

        If False = GetFilesAsStringArray(directory, FileIO.SearchOption.SearchTopLevelOnly, wildcards, wfiles) Then
            LogOperation.WriteLog(
                "Warning:ファイルの一覧を取得中に異常が発生しました。",
                llc.SMALL
                )
            Return 0
        End If

        If True = IsNothing(wfiles) Then
            Return 0
        End If

        For i As Integer = 0 To UBound(wfiles)
            wFileNotDeleteFlag = False

            For j As Integer = 0 To UBound(filesNotDelete)
                ' The first matching exclusion ends the scan, and the flag then makes the outer
                ' loop skip the file.
                If wfiles(i).Equals(filesNotDelete(j), StringComparison.CurrentCultureIgnoreCase) Then
                    wFileNotDeleteFlag = True
                    Exit For
                End If
            Next j

            If True = wFileNotDeleteFlag Then
                Continue For
            End If

            ' A file that cannot be deleted is logged and skipped, so the count covers only
            ' successful deletions and the remaining files are still tried.
            Try
                My.Computer.FileSystem.DeleteFile(wfiles(i))
                wcnt += 1
            Catch ex As Exception
                LogOperation.WriteLog(
                    "Warning:ファイルの削除ができませんでした。" &
                    "[" & wfiles(i) & "]" &
                    "[exception:" & ex.Message & "]",
                    llc.SMALL
                    )
            End Try
        Next i

        Return wcnt

    End Function

    ''' <summary>
    ''' File.Create makes the file or truncates an existing one to zero length, and the stream is
    ''' closed at once so the file is not left open. With timesOfLimit 3 and millisecond 500, up to
    ''' three attempts are made with two 500 ms waits between them. A timesOfLimit of 0 or less
    ''' returns False without trying.
    ''' </summary>
    Public Function CreateOneFileSeveralTimes(
        ByVal fileFullPaht As String,
        ByVal timesOfLimit As Integer,
        ByVal millisecond As Long
        ) As Boolean

        Dim wfstm As System.IO.FileStream

        For i As Integer = 1 To timesOfLimit
            Try
                wfstm = System.IO.File.Create(fileFullPaht)
                wfstm.Close()
                Return True
            Catch ex As Exception
                ' Only the last failure is logged; earlier failures just wait, and no sleep
                ' follows the last attempt.
                If i = timesOfLimit Then
                    LogOperation.WriteLog(
                        "Warning:ファイル作成に失敗しました。" &
                        "[""" & fileFullPaht & """]" &
                        "[Exception:" & ex.Message & "]",
                        llc.SMALL
                        )
                Else
                    System.Threading.Thread.Sleep(CInt(millisecond))
                End If
            End Try
        Next i

        Return False

    End Function
    ''' <summary>
    ''' newName goes to My.Computer.FileSystem.RenameFile, which takes a bare file name rather than
    ''' a path, so the file stays in its folder. Existence is checked once before the retries, so a
    ''' missing file fails at once without waiting.
    ''' </summary>
    Public Function RenameFileNameSeveralTimes(
        ByVal file As String,
        ByVal newName As String,
        ByVal timesOfLimit As Integer,
        ByVal millisecond As Long
        ) As Boolean

        If False = My.Computer.FileSystem.FileExists(file) Then
            LogOperation.WriteLog(
                "Warning:リネームに指定されたファイルが見つかりません。" &
                "[""" & file & """]",
                llc.SMALL
                )
            Return False
        End If

        For i As Integer = 1 To timesOfLimit
            Try
                My.Computer.FileSystem.RenameFile(file, newName)
                Return True
            Catch ex As Exception
                If i = timesOfLimit Then
                    LogOperation.WriteLog(
                        "Warning:リネームに失敗しました。" &
                        "[""" & file & """]" &
                        "[Exception:" & ex.Message & "]",
                        llc.SMALL
                        )
                    Exit For
                End If

                System.Threading.Thread.Sleep(CInt(millisecond))
            End Try
        Next i

        Return False

    End Function

    ''' <summary>
    ''' Returns only a file name, never a path. If filename is free in directory it is returned as
    ''' given. Otherwise a counter in parentheses goes before the extension: with report.txt and
    ''' report(1).txt present, the result is report(2).txt. The loop runs until a free name is
    ''' found.
    ''' </summary>
    Public Function MakeUniqueFileName(
        ByVal directory As String,
        ByVal filename As String
        ) As String
        Dim wFullPath As String = My.Computer.FileSystem.CombinePath(directory, filename)
        Dim wret As Boolean

        wret = My.Computer.FileSystem.FileExists(wFullPath)
        If False = wret Then
            Return filename
        End If

        Dim wCnt As Integer = 1

        Do
            ' Format(wCnt, "(0)") turns 1 into "(1)", and the original extension, if any, is added
            ' back after it.
            wFullPath = System.IO.Path.GetFileNameWithoutExtension(filename) & Format(wCnt, "(0)") & System.IO.Path.GetExtension(filename)

            wFullPath = My.Computer.FileSystem.CombinePath(directory, wFullPath)

            wret = My.Computer.FileSystem.FileExists(wFullPath)

            If False = wret Then
                Return System.IO.Path.GetFileName(wFullPath)
            End If

            wCnt += 1

        Loop

    End Function
    ''' <summary>
    ''' Writes lineText and a line end in Shift_JIS, appending when append is True and overwriting
    ''' the file otherwise. LogOperation.WriteLog relies on this with 3 tries 500 ms apart.
    ''' </summary>
    Public Function WriteOneLineSeveralTimes(
        ByVal fileFullPath As String,
        ByVal lineText As String,
        ByVal append As Boolean,
        ByVal timesOfLimit As Integer,
        ByVal millisecond As Long
        ) As Boolean

        Dim wsw As System.IO.StreamWriter

        For i As Integer = 1 To timesOfLimit
            Try
                wsw = New System.IO.StreamWriter(fileFullPath, append, System.Text.Encoding.GetEncoding("shift_jis"))
                Using wsw
                    wsw.WriteLine(lineText)
                    ' Exit For inside Using still disposes the writer, so the line is flushed and
                    ' the file closed before True is returned.
                    Exit For
                End Using
            Catch ex As Exception
                If i = timesOfLimit Then
                    LogOperation.WriteLog(
                        "Warning:ファイルを開けませんでした。[" & fileFullPath & "]",
                        llc.SMALL
                    )
                    Return False
                Else
                    System.Threading.Thread.Sleep(CInt(millisecond))
                End If
            End Try

        Next i

        Return True

    End Function

    ''' <summary>
    ''' Each trimmed line is split and appended as a String() to textList. textList must already
    ''' exist, and its existing entries are kept. A line that fails is logged and the result is
    ''' False, so that no caller rewrites the file without it.
    ''' </summary>
    Public Function ReadAllDelimitedTextsSeveralTimes(
        ByVal fileFullPath As String,
        ByRef textList As System.Collections.ArrayList,
        ByVal delimiter As String,
        ByVal timesOfLimit As Integer,
        ByVal millisecond As Long
        ) As Boolean

        Dim wRet As Boolean = True

        For i As Integer = 1 To timesOfLimit
            Dim wline As String
            Dim wtexts() As String

            Try
                Using srdr As New System.IO.StreamReader(fileFullPath, System.Text.Encoding.GetEncoding("shift_jis"))
                    ' Each line is handled in its own Try, so reading goes on with the next line
                    ' after a failure.
                    While Not srdr.EndOfStream
                        Try
                            wline = Trim(srdr.ReadLine)
                            wtexts = proj_AutoEncoding.CommonProcedure.ReadDelimitedText(wline, delimiter)
                            textList.Add(wtexts)
                        Catch ex As Exception
                            LogOperation.WriteLog(
                                "Warning:ファイルの一行の読み込みに失敗しました。" &
                                "[" & fileFullPath & "]" &
                                "[Exception:" & ex.Message & "]",
                                llc.SMALL
                            )
                            wRet = False
                        End Try
                    End While
                    ' Leaving through Exit For after the last line closes the reader. Only
                    ' exceptions outside the per-line Try, such as failing to open the file, lead
                    ' to a retry.
                    Exit For
                End Using
            Catch ex As Exception
                If i = timesOfLimit Then
                    LogOperation.WriteLog(
                        "Warning:読み込み用ファイルを開けませんでした。" &
                        "[" & fileFullPath & "]" &
                        "[Exception:" & ex.Message & "]",
                        llc.SMALL
                    )
                    Return False
                Else
                    Threading.Thread.Sleep(CInt(millisecond))
                End If
            End Try
        Next i

        Return wRet

    End Function

    ''' <summary>
    ''' removeAt is 1-based; past the last line the file is left as it is and the result is False.
    ''' A value of 0 or less removes nothing and only rewrites the file. Lines are trimmed when
    ''' read, so surrounding whitespace is lost in the rewrite.
    ''' </summary>
    Public Function DeleteOneLineInTextFileSeveralTimes(
        ByVal fileFullPath As String,
        ByVal removeAt As Integer,
        ByVal timesOfLimit As Integer,
        ByVal millisecond As Long
        ) As Boolean

        Dim wline As String
        Dim wlines As New System.Collections.ArrayList
        Dim wRet As Boolean = True

        For i As Integer = 1 To timesOfLimit
            Try
                ' The whole file is read first, each line trimmed, so it can be written back after
                ' the writer below truncates it.
                Using srdr As New System.IO.StreamReader(fileFullPath, System.Text.Encoding.GetEncoding("shift_jis"))
                    While Not srdr.EndOfStream
                        Try
                            wline = Trim(srdr.ReadLine)
                            wlines.Add(wline)
                        Catch ex As Exception
                            LogOperation.WriteLog(
                                "Warning:書き込み用ファイルの一行読み込みに失敗しました。" &
                                "[" & fileFullPath & "]" &
                                "[Exception:" & ex.Message & "]",
                                llc.SMALL
                            )
                            wRet = False
                        End Try
                    End While
                    Exit For
                End Using
            Catch ex As Exception
                If i = timesOfLimit Then
                    LogOperation.WriteLog(
                        "Warning:書き込み用ファイルを開けませんでした。" &
                        "[" & fileFullPath & "]" &
                        "[Exception:" & ex.Message & "]",
                        llc.SMALL
                    )
                    Return False
                Else
                    Threading.Thread.Sleep(CInt(millisecond))
                End If
            End Try

        Next i

        ' A partly read file is not rewritten, because writing it back would drop the lines that
        ' failed to read.
        If False = wRet Then
            Return False
        End If

        ' Checked before the writer opens, because opening truncates the file.
        If wlines.Count < removeAt Then
            Return False
        End If

        For i As Integer = 1 To timesOfLimit

            Try
                Using swtr As New System.IO.StreamWriter(fileFullPath, False, System.Text.Encoding.GetEncoding("shift_jis"))

                    ' Removal happens only after the writer has opened. A failed open throws
                    ' before this point, so a retry never removes a second line. For example, with
                    ' lines A, B, C and removeAt 2, index 1 is removed and A and C are written.
                    If 0 < removeAt Then
                        wlines.RemoveAt(removeAt - 1)
                    End If

                    For j As Integer = 0 To wlines.Count - 1
                        Try
                            swtr.WriteLine(wlines(j))
                        Catch ex As Exception
                            LogOperation.WriteLog(
                                "Warning:ファイルへ一行の書き込みに失敗しました。" &
                                "[" & fileFullPath & "]" &
                                "[" & StrConv(CStr(j + 1), VbStrConv.Wide) & "行目]" &
                                "[contents:" & wlines(j) & "]" &
                                "[Exception:" & ex.Message & "]",
                                llc.SMALL
                            )
                            wRet = False
                        End Try
                    Next j
                    Exit For
                End Using
            Catch ex As Exception
                If i = timesOfLimit Then
                    LogOperation.WriteLog(
                        "Warning:書き込み用ファイルを開けませんでした。" &
                        "[" & fileFullPath & "]" &
                        "[Exception:" & ex.Message & "]",
                        llc.SMALL
                    )
                    Return False
                Else
                    Threading.Thread.Sleep(CInt(millisecond))
                End If
            End Try

        Next i

        Return wRet

    End Function

    ''' <summary>
    ''' Reads the file into rows of fields, then rewrites every row. For row writeInAt (1-based),
    ''' that row's fields, insertIn and contents are passed to CommonProcedure.InsertToArrayOfString
    ''' before the row is re-joined. With writeInAt outside 1 to the row count, no row matches and
    ''' every row is written back only re-joined. Lines are trimmed on reading.
    ''' </summary>
    Public Function InsertLettersInDelimitedTextFileSeveralTimes(
        ByVal fileFullPath As String,
        ByVal delimiter As String,
        ByVal writeInAt As Integer,
        ByVal insertIn As Integer,
        ByVal contents As String,
        ByVal timesOfLimit As Integer,
        ByVal millisecond As Long
        ) As Boolean

        Dim wtexts() As String
        Dim wline As String
        Dim wlines As New System.Collections.ArrayList
        Dim wret As Boolean

        ' Nothing is written unless every line was read, because the writer below truncates the
        ' file and would lose any line that failed.
        wret = ReadAllDelimitedTextsSeveralTimes(fileFullPath, wlines, delimiter, timesOfLimit, millisecond)
        If False = wret Then
            Return False
        End If

        For i As Integer = 1 To timesOfLimit
            Dim wRowIndex As Integer

            Try
                Using swtr As New System.IO.StreamWriter(fileFullPath, False, System.Text.Encoding.GetEncoding("shift_jis"))
                    For wRowIndex = 0 To wlines.Count - 1
                        If wRowIndex + 1 = writeInAt Then

                            ' Each row was stored as a String() by
                            ' ReadAllDelimitedTextsSeveralTimes, which is what makes this cast
                            ' valid.
                            wtexts = CommonProcedure.InsertToArrayOfString(CType(wlines(wRowIndex), String()), insertIn, contents)
                            wline = proj_AutoEncoding.CommonProcedure.MakeDelimitedText(wtexts, delimiter)
                        Else

                            wline = proj_AutoEncoding.CommonProcedure.MakeDelimitedText(CType(wlines(wRowIndex), String()), delimiter)
                        End If
                        ' A row that fails to write is logged, and the remaining rows are still
                        ' written.
                        Try
                            swtr.WriteLine(wline)
                        Catch ex As Exception
                            LogOperation.WriteLog(
                                "Warning:ファイルへ一行の書き込みを失敗しました。" &
                                "[" & fileFullPath & "]" &
                                "[" & StrConv(CStr(wRowIndex + 1), VbStrConv.Wide) & "行目]" &
                                "[contents:" & wline & "]" &
                                "[Exception:" & ex.Message & "]",
                                llc.SMALL
                                )
                        End Try
                    Next wRowIndex
                    Exit For
                End Using
            Catch ex As Exception
                If i = timesOfLimit Then
                    LogOperation.WriteLog(
                        "Warning:書き込み用ファイルを開けませんでした。" &
                        "[" & fileFullPath & "]" &
                        "[Exception:" & ex.Message & "]",
                        llc.SMALL
                    )
                    Return False
                Else
                    Threading.Thread.Sleep(CInt(millisecond))
                End If
            End Try

        Next i

        Return True

    End Function

End Module
