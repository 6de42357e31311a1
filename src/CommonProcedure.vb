''' <summary>
''' Holds stateless helpers shared by the program: launching a command through Shell, expanding
''' %...% placeholders from a StructureSubstituteTexts, matching the current hour against a comma
''' list, spotting another process with the same name, and splitting or joining delimiter-separated
''' lines. ReadDelimitedText and MakeDelimitedText use one quoting rule: a field holding a quote or
''' the delimiter is wrapped in quotes and its inner quotes are doubled. Failures in Shell are
''' turned into a -1 result plus a log entry rather than an exception, so callers must test the
''' returned value.
''' </summary>
Module CommonProcedure
    ''' <summary>
    ''' Returns what Shell returns, the started process ID when Wait is False; any exception, such
    ''' as a missing program, is logged and -1 is returned instead.
    ''' </summary>
    Public Function ExecuteShellMethod(ByVal PathName As String, Optional ByVal Style As AppWinStyle = AppWinStyle.MinimizedFocus, Optional ByVal Wait As Boolean = False, Optional ByVal Timeout As Integer = -1) As Integer
        Try
            Return Shell(PathName, Style, Wait, Timeout)
        Catch ex As Exception
            LogOperation.WriteLog("Warning:Shellコマンド実行中に例外が発生しました。[Exception:" & ex.Message & "]", LogOperation.llc.SMALL)
            Return -1
        End Try
    End Function

    Public Function SubstituteParametersInArguments(ByVal Arguments As String, ByRef paramSubTextSets As Definitions.StructureSubstituteTexts) As String
        ' Each Replace works on the previous result, so a substituted value that itself contains a
        ' later placeholder gets expanded too; vbTextCompare makes %input% match %Input%.
        SubstituteParametersInArguments = Arguments
        ' parameters for singleton file
        SubstituteParametersInArguments = Replace(SubstituteParametersInArguments, "%Input%", paramSubTextSets.Input, Compare:=vbTextCompare)
        SubstituteParametersInArguments = Replace(SubstituteParametersInArguments, "%InputDir%", paramSubTextSets.InputDir, Compare:=vbTextCompare)
        SubstituteParametersInArguments = Replace(SubstituteParametersInArguments, "%InputName%", paramSubTextSets.InputName, Compare:=vbTextCompare)
        SubstituteParametersInArguments = Replace(SubstituteParametersInArguments, "%InputExt%", paramSubTextSets.InputExt, Compare:=vbTextCompare)
        SubstituteParametersInArguments = Replace(SubstituteParametersInArguments, "%Param1%", paramSubTextSets.Param1, Compare:=vbTextCompare)
        SubstituteParametersInArguments = Replace(SubstituteParametersInArguments, "%Param2%", paramSubTextSets.Param2, Compare:=vbTextCompare)
        SubstituteParametersInArguments = Replace(SubstituteParametersInArguments, "%Param3%", paramSubTextSets.Param3, Compare:=vbTextCompare)
        SubstituteParametersInArguments = Replace(SubstituteParametersInArguments, "%Param4%", paramSubTextSets.Param4, Compare:=vbTextCompare)
        SubstituteParametersInArguments = Replace(SubstituteParametersInArguments, "%Param5%", paramSubTextSets.Param5, Compare:=vbTextCompare)
        ' parameters for multi files by process
        Dim replacingFromText As String
        ' compIndex 0 to 8 builds the nine single-digit names, e.g. compIndex 2 gives %P3Dir%,
        ' %P3Output%, %P3OutputName% and %P3OutputExt%, filled from entry 2 of each array, so all
        ' four arrays need at least nine entries, as Initalize provides.
        For compIndex As Integer = 0 To 8
            replacingFromText = "%P" & Format(compIndex + 1, "0") & "Dir%"
            SubstituteParametersInArguments = Replace(SubstituteParametersInArguments, replacingFromText, paramSubTextSets.PNDir(compIndex), Compare:=vbTextCompare)
            replacingFromText = "%P" & Format(compIndex + 1, "0") & "Output%"
            SubstituteParametersInArguments = Replace(SubstituteParametersInArguments, replacingFromText, paramSubTextSets.PNOutput(compIndex), Compare:=vbTextCompare)
            replacingFromText = "%P" & Format(compIndex + 1, "0") & "OutputName%"
            SubstituteParametersInArguments = Replace(SubstituteParametersInArguments, replacingFromText, paramSubTextSets.PNOutputName(compIndex), Compare:=vbTextCompare)
            replacingFromText = "%P" & Format(compIndex + 1, "0") & "OutputExt%"
            SubstituteParametersInArguments = Replace(SubstituteParametersInArguments, replacingFromText, paramSubTextSets.PNOutputExt(compIndex), Compare:=vbTextCompare)
        Next
    End Function

    '- times : format 0-23,0-23,... (input is text format)
    Public Function IsItSameTimeAsAugments(ByVal Times As String) As Boolean
        ' default timing
        If Times = "" Then Return False
        ' same Time
        Dim NowHour As Integer = Hour(Now)
        ' Entries are tested one by one and non-numeric ones such as blanks are skipped; 24 to 47
        ' are folded back by 24, so Times "6,25" returns True at 6 and at 1 o'clock.
        Dim Hours As String() = Split(Times, ",")
        For index As Integer = 1 To Hours.Count()
            If IsNumeric(Hours(index - 1)) Then
                Dim ATime As Integer = CInt(Hours(index - 1))
                If ATime >= 24 Then ATime = ATime - 24
                If ATime = NowHour Then Return True
            End If
        Next
        Return False
    End Function

    Public Function CheckSameNameProcessRunnning() As Boolean
        Dim CyrrentProcessName As String = Process.GetCurrentProcess.ProcessName
        ' The list includes this process itself, so only a count above 1 means another process
        ' with the same name exists.
        If Process.GetProcessesByName(CyrrentProcessName).Length > 1 Then Return True
        Return False  ' no process
    End Function

    '- delimiter contained text encloses with double quotes in both ends and contained double quotes replace with two consecutive double quotes.
    Public Function ReadDelimitedText(ByVal textline As String, ByVal delimiter As String) As String()
        Dim stringCollection As System.Text.RegularExpressions.MatchCollection
        Dim re As System.Text.RegularExpressions.Regex
        ' Each match is one field plus its trailing delimiter: a quoted run where "" stands for a
        ' literal quote, or any characters that are not the delimiter, which the character class
        ' treats as a single character.
        Dim pattern As String = "(""(?:[^""]|"""")*""|[^%delimiter%]*)%delimiter%"
        pattern = Replace(pattern, "%delimiter%", delimiter)
        re = New System.Text.RegularExpressions.Regex(pattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        ' The appended delimiter lets the last field match too; an empty line gives one empty
        ' field, and a,"b,""c""" with "," gives a and b,"c".
        stringCollection = re.Matches(textline & delimiter)
        Dim arr(stringCollection.Count - 1) As String
        Dim tmpText As String
        For i As Integer = 0 To stringCollection.Count - 1
            tmpText = stringCollection(i).Value
            ' Removes the trailing delimiter character included in the match.
            tmpText = Left(tmpText, Len(tmpText) - 1)
            ' Only fields at least two long that start and end with a quote are unwrapped, so a
            ' lone quote stays as it is.
            If Len(tmpText) > 1 And Left(tmpText, 1) = """" And Right(tmpText, 1) = """" Then
                tmpText = Mid(tmpText, 2, Len(tmpText) - 2)
                tmpText = Replace(tmpText, """""", """")
            End If
            arr(i) = tmpText
        Next
        Return arr
    End Function

    '- delimiter contained text encloses with double quotes in both ends and contained double quotes replace with two consecutive double quotes.
    Public Function MakeDelimitedText(ByVal contents As String(), ByVal delimiter As String) As String
        Dim delimitedText As String = ""
        Dim tmpContent As String

        ' Nothing or an empty array gives "", which also keeps the trailing-delimiter trim below
        ' from running on an empty string.
        If IsNothing(contents) OrElse contents.Length = 0 Then Return ""
        For Index As Integer = 0 To UBound(contents)
            tmpContent = contents(Index)
            ' Quoting here mirrors ReadDelimitedText: {"a", "b,""c"""} with "," becomes
            ' a,"b,""c""", which splits back into the same two fields.
            If InStr(tmpContent, """") <> 0 Or InStr(tmpContent, delimiter) <> 0 Then
                tmpContent = Replace(tmpContent, """", """""")
                tmpContent = """" & tmpContent & """"
            End If
            delimitedText = delimitedText & tmpContent & delimiter
        Next
        ' Cuts one character, the delimiter appended after the last field.
        delimitedText = Left(delimitedText, Len(delimitedText) - 1)  ' drop last dilimiter
        Return delimitedText
    End Function

    ' - if insertIn is 0,  insert at top of array. 
    ' - if it is less by one than size of array,  insert at end of array.
    Public Function InsertToArrayOfString(ByVal sourceArray As String(), ByVal insertIn As Integer, ByVal contents As String) As String()
        Dim sourceUBound As Integer = UBound(sourceArray)
        ' Valid positions are 0 to the array length; anything else returns the input array itself,
        ' not a new one.
        If insertIn < 0 Or insertIn > sourceUBound + 1 Then Return sourceArray  ' out of band for input array
        ' Always one slot longer; inserting "x" at 1 into {a,b,c} copies a, sets x, then copies b
        ' and c after it, giving {a,x,b,c}, while position 3 appends.
        Dim returnArray(sourceUBound + 1) As String
        If insertIn <> 0 Then Array.Copy(sourceArray, 0, returnArray, 0, insertIn)
        returnArray(insertIn) = contents
        If insertIn <> sourceUBound + 1 Then Array.Copy(sourceArray, insertIn, returnArray, insertIn + 1, sourceUBound + 1 - insertIn)
        Return returnArray
    End Function

    Public Function DeleteDoubleQuotationsAtBothEnds(ByVal letters As String) As String
        DeleteDoubleQuotationsAtBothEnds = letters
        ' Strips one matching pair of outer quotes per pass until the ends differ or fewer than
        ' two characters remain, so ""x"" becomes x and "a stays unchanged.
        Do Until DeleteDoubleQuotationsAtBothEnds.Length() < 2
            If Left(DeleteDoubleQuotationsAtBothEnds, 1) = """" And Right(DeleteDoubleQuotationsAtBothEnds, 1) = """" Then
                DeleteDoubleQuotationsAtBothEnds = Mid(DeleteDoubleQuotationsAtBothEnds, 2, DeleteDoubleQuotationsAtBothEnds.Length() - 2)
            Else
                Exit Do
            End If
        Loop
    End Function

End Module
