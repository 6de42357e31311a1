' Parses command-line options and a Shift_JIS settings file into the caller's structures, then
' checks the values that were read. ReadArgumentsFromCommandLine fills a
' StructureArgumentsFromCommandLine with raw strings. CheckArgumentsFromCommandLine then validates
' those strings and rewrites Settings into a resolved path whose file it has confirmed exists.
' CheckSyntaxOfSettings scans a settings file for unknown [..] headers and %..% macros, while
' ReadSettings walks the same kind of file section by section and hands each value line to
' SetSettings to fill a StructureConfigSets, which CheckSettings then validates. Both file readers
' use the same open-and-retry loop, and the logging checks keep going after a failure so that one
' run reports every problem in its input.
Imports System.IO
Imports System.Text.RegularExpressions

Module ArgumentsAndSettings

    ''' <summary>
    ''' Walks the array with a manual index so that an option can consume the token after it as its
    ''' value. Values are stored as raw strings with no conversion, and flag options store the text
    ''' "true". Any malformed or unknown token clears the result but does not stop the scan, so the
    ''' later options are still read and logged.
    ''' </summary>
    Public Function ReadArgumentsFromCommandLine(ByVal ArgumentsArray() As String, _
                                                 ByRef ref_ArgumentsSets As Definitions.StructureArgumentsFromCommandLine) As Boolean
        '---------------------------------------------------------------------------------
        '機能：コマンドラインからの引数を読み込む
        '
        '引数：ArgumentsArray()    ：コマンドライン上の引数
        '      ref_ArgumentsSets   ：読み込んだ内容を保存する構造体
        '
        '戻値：True  ：読み込み完了(明らかにおかしい場合に真になることがあるが、
        '              読み込みは継続している)
        '      False ：中断すべき場合
        '---------------------------------------------------------------------------------
        '
        Dim currentArgument As String
        Dim targetContents As String
        Dim ic As Long
        ' Starts True and is only ever set to False, so a single bad token anywhere makes the
        ' whole call return False.
        Dim result As Boolean = True

        ' A Nothing array is the only case that returns False without logging. An empty array
        ' skips the loop and returns True with no fields set.
        If IsNothing(ArgumentsArray) Then Return False
        '
        ' ----- コマンドラインからの引数を設定する -----------
        '
        ic = 0
        Do While ic < ArgumentsArray.Count
            currentArgument = ArgumentsArray(ic)
            ' Both sides go through LCase, so "-INPUT" and "-Input" are treated the same as
            ' "-input".
            Select Case LCase(currentArgument)
                Case LCase("-input")
                    ic += 1
                    ' The option was the last token, so it has no value. ic is now past the end,
                    ' and the loop exits after the final increment.
                    If ic >= ArgumentsArray.Count Then
                        LogOperation.WriteLog("Warning:コマンドに続く引数が指定されていません。 " & currentArgument, LogOperation.llc.SMALL)
                        result = False
                    Else
                        targetContents = ArgumentsArray(ic)
                        ' A following token that starts with "-" is taken as the next option, not
                        ' as a value. For this reason a value such as a negative number cannot be
                        ' passed. An empty-string token has no first character and is accepted as
                        ' a value.
                        If Left(targetContents, 1) = "-" Then
                            LogOperation.WriteLog("Warning:コマンドに続く引数が指定されていません。 " & currentArgument, LogOperation.llc.SMALL)
                            result = False
                            ' Steps back so that the increment at the bottom of the loop lands on
                            ' the option-like token again. For {"-input","-quit"}: ic goes 0 to 1,
                            ' "-quit" is rejected as a value, ic returns to 0, the loop end makes
                            ' it 1, and "-quit" is then processed as its own option.
                            ic -= 1
                        Else
                            ' A repeated option overwrites the earlier value, so the last
                            ' occurrence wins.
                            ref_ArgumentsSets.Input = targetContents
                            LogOperation.WriteLog("コマンド読み込み。 " & currentArgument & "=""" & targetContents & """", LogOperation.llc.HUGE)
                        End If
                    End If

                Case LCase("-settings")
                    ic += 1
                    If ic >= ArgumentsArray.Count Then
                        LogOperation.WriteLog("Warning:コマンドに続く引数が指定されていません。 " & currentArgument, LogOperation.llc.SMALL)
                        result = False
                    Else
                        targetContents = ArgumentsArray(ic)
                        If Left(targetContents, 1) = "-" Then
                            LogOperation.WriteLog("Warning:コマンドに続く引数が指定されていません。""" & currentArgument & """", LogOperation.llc.SMALL)
                            result = False
                            ic -= 1
                        Else
                            ref_ArgumentsSets.Settings = targetContents
                            LogOperation.WriteLog("コマンド読み込み。 " & currentArgument & "=""" & targetContents & """", LogOperation.llc.HUGE)
                        End If
                    End If

                Case LCase("-param1")
                    ic += 1
                    If ic >= ArgumentsArray.Count Then
                        LogOperation.WriteLog("Warning:コマンドに続く引数が指定されていません。 " & currentArgument, LogOperation.llc.SMALL)
                        result = False
                    Else
                        targetContents = ArgumentsArray(ic)
                        If Left(targetContents, 1) = "-" Then
                            LogOperation.WriteLog("Warning:コマンドに続く引数が指定されていません。 " & currentArgument, LogOperation.llc.SMALL)
                            result = False
                            ic -= 1
                        Else
                            ref_ArgumentsSets.Param1 = targetContents
                            LogOperation.WriteLog("コマンド読み込み。 " & currentArgument & "=""" & targetContents & """", LogOperation.llc.HUGE)
                        End If
                    End If

                Case LCase("-param2")
                    ic += 1
                    If ic >= ArgumentsArray.Count Then
                        LogOperation.WriteLog("Warning:コマンドに続く引数が指定されていません。 " & currentArgument, LogOperation.llc.SMALL)
                        result = False
                    Else
                        targetContents = ArgumentsArray(ic)
                        If Left(targetContents, 1) = "-" Then
                            LogOperation.WriteLog("Warning:コマンドに続く引数が指定されていません。 " & currentArgument, LogOperation.llc.SMALL)
                            result = False
                            ic -= 1
                        Else
                            ref_ArgumentsSets.Param2 = targetContents
                            LogOperation.WriteLog("コマンド読み込み。 " & currentArgument & "=""" & targetContents & """", LogOperation.llc.HUGE)
                        End If
                    End If

                Case LCase("-param3")
                    ic += 1
                    If ic >= ArgumentsArray.Count Then
                        LogOperation.WriteLog("Warning:コマンドに続く引数が指定されていません。 " & currentArgument, LogOperation.llc.SMALL)
                        result = False
                    Else
                        targetContents = ArgumentsArray(ic)
                        If Left(targetContents, 1) = "-" Then
                            LogOperation.WriteLog("Warning:コマンドに続く引数が指定されていません。 " & currentArgument, LogOperation.llc.SMALL)
                            result = False
                            ic -= 1
                        Else
                            ref_ArgumentsSets.Param3 = targetContents
                            LogOperation.WriteLog("コマンド読み込み。 " & currentArgument & "=""" & targetContents & """", LogOperation.llc.HUGE)
                        End If
                    End If

                Case LCase("-param4")
                    ic += 1
                    If ic >= ArgumentsArray.Count Then
                        LogOperation.WriteLog("Warning:コマンドに続く引数が指定されていません。 " & currentArgument, LogOperation.llc.SMALL)
                        result = False
                    Else
                        targetContents = ArgumentsArray(ic)
                        If Left(targetContents, 1) = "-" Then
                            LogOperation.WriteLog("Warning:コマンドに続く引数が指定されていません。 " & currentArgument, LogOperation.llc.SMALL)
                            result = False
                            ic -= 1
                        Else
                            ref_ArgumentsSets.Param4 = targetContents
                            LogOperation.WriteLog("コマンド読み込み。 " & currentArgument & "=""" & targetContents & """", LogOperation.llc.HUGE)
                        End If
                    End If

                Case LCase("-param5")
                    ic += 1
                    If ic >= ArgumentsArray.Count Then
                        LogOperation.WriteLog("Warning:コマンドに続く引数が指定されていません。 " & currentArgument, LogOperation.llc.SMALL)
                        result = False
                    Else
                        targetContents = ArgumentsArray(ic)
                        If Left(targetContents, 1) = "-" Then
                            LogOperation.WriteLog("Warning:コマンドに続く引数が指定されていません。 " & currentArgument, LogOperation.llc.SMALL)
                            result = False
                            ic -= 1
                        Else
                            ref_ArgumentsSets.Param5 = targetContents
                            LogOperation.WriteLog("コマンド読み込み。 " & currentArgument & "=""" & targetContents & """", LogOperation.llc.HUGE)
                        End If
                    End If

                Case LCase("-logvolume")
                    ic += 1
                    If ic >= ArgumentsArray.Count Then
                        LogOperation.WriteLog("Warning:コマンドに続く引数が指定されていません。 " & currentArgument, LogOperation.llc.SMALL)
                        result = False
                    Else
                        targetContents = ArgumentsArray(ic)
                        If Left(targetContents, 1) = "-" Then
                            LogOperation.WriteLog("Warning:コマンドに続く引数が指定されていません。 " & currentArgument, LogOperation.llc.SMALL)
                            result = False
                            ic -= 1
                        Else
                            ' Stored unchecked; this method does not interpret the log volume
                            ' text.
                            ref_ArgumentsSets.LogVolume = targetContents
                            LogOperation.WriteLog("コマンド読み込み。 " & currentArgument & "=""" & targetContents & """", LogOperation.llc.HUGE)
                        End If
                    End If

                Case LCase("-queue")
                    ' Flag options take no value, so the token after them is read as a new option
                    ' on the next pass.
                    ref_ArgumentsSets.Queue = "true"
                    LogOperation.WriteLog("コマンド読み込み。 -queue", LogOperation.llc.HUGE)

                Case LCase("-quit")
                    ref_ArgumentsSets.Quit = "true"
                    LogOperation.WriteLog("コマンド読み込み。 -quit", LogOperation.llc.HUGE)

                Case LCase("-timetowait")
                    ic += 1
                    If ic >= ArgumentsArray.Count Then
                        LogOperation.WriteLog("Warning:コマンドに続く引数が指定されていません。 " & currentArgument, LogOperation.llc.SMALL)
                        result = False
                    Else
                        targetContents = ArgumentsArray(ic)
                        If Left(targetContents, 1) = "-" Then
                            LogOperation.WriteLog("Warning:コマンドに続く引数が指定されていません。 " & currentArgument, LogOperation.llc.SMALL)
                            result = False
                            ic -= 1
                        Else
                            ' Kept as raw text; the comma-separated hour list format is what
                            ' CheckTimeToWaitSetting tests.
                            ref_ArgumentsSets.TimeToWait = targetContents
                            LogOperation.WriteLog("コマンド読み込み。 " & currentArgument & "=""" & targetContents & """", LogOperation.llc.HUGE)
                        End If
                    End If

                ' Also catches stray values. In {"-quit","extra"}, "extra" is not consumed by
                ' -quit and ends up here as an unknown command.
                Case Else
                    LogOperation.WriteLog("Warning:解釈できないコマンド """ & currentArgument & """", LogOperation.llc.SMALL)
                    result = False
            End Select
            '
            ic += 1
        Loop
        '
        ReadArgumentsFromCommandLine = result

    End Function

    ''' <summary>
    ''' Works on the caller's structure by reference, so a defaulted or rewritten Settings value
    ''' stays visible after the call. Every check runs even after an earlier one fails, so both the
    ''' Input and Settings problems are logged in one pass.
    ''' </summary>
    Public Function CheckArgumentsFromCommandLine(ByRef ref_Arguments As Definitions.StructureArgumentsFromCommandLine) As Boolean
        '---------------------------------------------------------------------------------
        '機能：コマンドラインからの引数を確認する
        '
        '引数：ref_arguments： コマンドラインからの引数
        '
        '戻値：True  ：問題なし
        '      False ：否
        '---------------------------------------------------------------------------------
        '
        CheckArgumentsFromCommandLine = True
        '
        If ref_Arguments.Input <> "" Then
            ' Input is optional: it is tested with IsCorrectForPath only when given, and this
            ' method does not check that the file exists.
            If IsCorrectForPath(ref_Arguments.Input) = False Then
                CheckArgumentsFromCommandLine = False
                LogOperation.WriteLog("Error:-inputの内容がパスとして正しくありません。""" & ref_Arguments.Input & """", LogOperation.llc.SMALL)
            End If
        End If

        ' With no -settings option, the name comes from the running assembly: an executable named
        ' App.exe gives "App.cfg". Nothing else is added to the name at this step.
        If ref_Arguments.Settings = "" Then ref_Arguments.Settings = System.IO.Path.GetFileNameWithoutExtension(Reflection.Assembly.GetExecutingAssembly.Location) & ".cfg"
        '
        If IsCorrectForPath(ref_Arguments.Settings) = False Then
            LogOperation.WriteLog("Error:-settingsの内容がパスとして正しくありません。""" & ref_Arguments.Settings & """", LogOperation.llc.SMALL)
            CheckArgumentsFromCommandLine = False
        Else
            ' The resolved path replaces the field before the existence test, so the test and the
            ' caller both see the same rewritten path.
            ref_Arguments.Settings = ChangeAbsolutePathByAddingThisAppsDir(ref_Arguments.Settings)
            '
            If My.Computer.FileSystem.FileExists(ref_Arguments.Settings) = False Then
                LogOperation.WriteLog("Error:設定ファイルが見つかりませんでした。""" & ref_Arguments.Settings & """", LogOperation.llc.SMALL)
                CheckArgumentsFromCommandLine = False
            End If

        End If

    End Function


#Region "ファイル操作一般"
    ''' <summary>
    ''' Produces a reduced argument array holding only -input, -settings and -param1 to -param5 with
    ''' their values, in their original order and original letter case. Other tokens, including
    ''' -queue, -quit, -logvolume and -timetowait, are dropped. The values of dropped options are
    ''' skipped too, but only when they are not themselves one of the kept option names.
    ''' </summary>
    Public Function GetCommandsFileEncodingRelatedOnly(ByVal argArray() As String) As String()
        '---------------------------------------------------------------------------------
        '機能：引数の配列から -input -settings -param1～5を取り出して配列にする
        '---------------------------------------------------------------------------------
        Dim argList As New ArrayList
        Dim currentArgument As String = ""
        Dim ic As Long

        If IsNothing(argArray) Then Return Nothing
        '
        ' ----- 引数の配列から -input -settings -param1～5を取り出す
        '
        ic = 0
        Do While ic < argArray.Count
            currentArgument = argArray(ic)
            Select Case LCase(currentArgument)
                Case LCase("-input")
                    argList.Add(currentArgument)
                    ic += 1
                    ' Unlike ReadArgumentsFromCommandLine, this takes the next token as the value
                    ' even when it starts with "-". For {"-input","-param1","x"}, the output is
                    ' {"-input","-param1"} and then "x" is skipped as an unknown token. An option
                    ' at the very end is copied without a value.
                    If ic < argArray.Count Then argList.Add(argArray(ic))
                Case LCase("-settings")
                    argList.Add(currentArgument)
                    ic += 1
                    If ic < argArray.Count Then argList.Add(argArray(ic))
                Case LCase("-param1")
                    argList.Add(currentArgument)
                    ic += 1
                    If ic < argArray.Count Then argList.Add(argArray(ic))
                Case LCase("-param2")
                    argList.Add(currentArgument)
                    ic += 1
                    If ic < argArray.Count Then argList.Add(argArray(ic))
                Case LCase("-param3")
                    argList.Add(currentArgument)
                    ic += 1
                    If ic < argArray.Count Then argList.Add(argArray(ic))
                Case LCase("-param4")
                    argList.Add(currentArgument)
                    ic += 1
                    If ic < argArray.Count Then argList.Add(argArray(ic))
                Case LCase("-param5")
                    argList.Add(currentArgument)
                    ic += 1
                    If ic < argArray.Count Then argList.Add(argArray(ic))

            End Select
            '
            ic += 1

        Loop
        '
        If argList.Count = 0 Then
            ' Returns Nothing instead of an empty array, both here and for a Nothing input, so
            ' callers must test for Nothing.
            Return Nothing
        Else
            ' The array is sized exactly to the collected count, so CopyTo fills it with no empty
            ' slots.
            Dim result(0 To argList.Count - 1) As String
            argList.CopyTo(result)
            Return result
        End If

    End Function


    ''' <summary>
    ''' Checks every line of the file and logs each unknown header or macro with its 1-based line
    ''' number. It returns False if any line had an unknown token or the file could not be read.
    ''' </summary>
    Public Function CheckSyntaxOfSettings(ByVal file As String) As Boolean
        '---------------------------------------------------------------------------------
        '機能：コンフィグファイルのシンタックスを確認する
        '
        '戻値：True  :正
        '      False :否
        '---------------------------------------------------------------------------------
        Dim oneLine As String
        Dim ln As Integer = 0
        Dim result As Boolean = True
        Dim readDataList() As String

        '
        ' ==========ファイルを開く===================================================================
        '
        Do
            ' Failures inside this Try, including a failure to open the file, send control to the
            ' retry branch below, and the outer Do then reopens the file from the start.
            Try
                ' The file is decoded as Shift_JIS, so a file saved in another encoding may decode
                ' its non-ASCII text wrongly.
                Using reader As New StreamReader(file, System.Text.Encoding.GetEncoding("shift_jis"))
                    '
                    ' ----- 定義ファイルを1行ずつ読む -----------------------
                    '
                    Dim lineNumber As Integer = 1
                    ' Reset on each attempt so that the result reflects only the last, complete
                    ' pass over the file.
                    result = True
                    Do Until reader.EndOfStream
                        Try
                            ' A read error part-way through returns at once and is not retried,
                            ' unlike an error while opening the file.
                            oneLine = Trim(reader.ReadLine())
                        Catch ex As Exception
                            LogOperation.WriteLog("Error:設定ファイルの読み込み中に例外が発生しました。[Exception:" & ex.Message & "]", LogOperation.llc.SMALL)
                            reader.Close()
                            Return False
                        End Try
                        '
                        ' ----- 一行解釈 -------------------------------------
                        '
                        readDataList = CheckSyntaxOfOneLineInSettings(oneLine)
                        '
                        ' ----- 内容をセット ---------------
                        '
                        If IsNothing(readDataList) = False Then
                            ' One log line for each unrecognised token, so a line with two bad
                            ' macros produces two messages.
                            For Each readData As String In readDataList
                                LogOperation.WriteLog("Error:設定ファイルの" & lineNumber & "行目で解釈ができないコマンドが見つかりました。""" & readData & """", LogOperation.llc.SMALL)
                            Next
                            ' Does not stop reading; the remaining lines are still checked so that
                            ' all errors appear in the log.
                            result = False
                        End If

                        ' Counts every physical line, including blanks and comment lines, so the
                        ' logged number matches the line in the file.
                        lineNumber += 1
                    Loop
                    '
                    Return result
                End Using
            Catch ex As Exception
                '
                ' ----- 上記で失敗した場合、時間を置いて3回 再試行 ---------------------
                '
                If ln >= 3 Then
                    LogOperation.WriteLog("Error:設定ファイルが開けませんでした。[Exeption:" & ex.Message & "]", LogOperation.llc.SMALL)
                    Return False
                Else
                    ' ln counts the retries: failures with ln at 0, 1 and 2 each wait 500 ms and
                    ' try again, and the fourth failure logs and returns False. In total there are
                    ' up to four attempts and about 1.5 seconds of waiting.
                    System.Threading.Thread.Sleep(500)
                    ln += 1
                End If
            End Try
        Loop

    End Function

        ''' <summary>
        ''' Finds the bracketed and percent-delimited tokens in one line and returns those that
        ''' match none of the known names. The caller is expected to pass a trimmed line.
        ''' </summary>
        Private Function CheckSyntaxOfOneLineInSettings(ByVal text As String) As String()
            '---------------------------------------------------------------------------------
            '機能：コンフィグファイルの１行の文法を解釈する
            '
            '引数：text          : 解釈対象のテキスト
            '
            '戻値：０～          : 解釈できなかったテキストをString型の配列
            '      Nothing       : 解釈できなかったテキストがない場合
            '---------------------------------------------------------------------------------
            Dim key As String
            Dim result() As String
            Dim ic As Integer
            Dim list As New ArrayList
            Dim matchList As MatchCollection

            ' Lines starting with an apostrophe are comments, and both they and blank lines have
            ' nothing to check.
            If Left(text, 1) = "'" Or Trim(text) = "" Then Return Nothing
            '
            matchList = Regex.Matches(text, "(%.*?%|^\[.*?\])", RegexOptions.IgnoreCase)
            '
            If matchList.Count = 0 Then Return Nothing
            '
            ' ==========それぞれの文法について確認する=================================================
            '
            For ic = 0 To matchList.Count - 1
                ' Each match is either a lazy %...% pair found anywhere in the line or a [...]
                ' found only at the line's start. In "50% of %Input%", the first percent pairs
                ' with the next one to give "% of %", which is reported as unknown, and the
                ' remaining "Input%" has no pair.
                key = matchList(ic).Value
                '
                ' -----------プレースホルダ---------------------------------------------------
                '
                If Regex.Match(key, "^\[RenameInputFile\]$", RegexOptions.IgnoreCase).Success Then Continue For
                ' [1-9] allows one digit only, so "[P10Application]" and "[P0Application]" are
                ' reported as unknown.
                If Regex.Match(key, "^\[P[1-9]Application\]$", RegexOptions.IgnoreCase).Success Then Continue For
                If Regex.Match(key, "^\[P[1-9]Dir\]$", RegexOptions.IgnoreCase).Success Then Continue For
                If Regex.Match(key, "^\[P[1-9]Arguments\]$", RegexOptions.IgnoreCase).Success Then Continue For
                If Regex.Match(key, "^\[P[1-9]SearchPattern\]$", RegexOptions.IgnoreCase).Success Then Continue For
                If Regex.Match(key, "^\[P[1-9]SearchMethod\]$", RegexOptions.IgnoreCase).Success Then Continue For
                If Regex.Match(key, "^\[P[1-9]DeleteTemporalFiles\]$", RegexOptions.IgnoreCase).Success Then Continue For
                '
                ' ------------マクロ内容-------------------------------------------------
                '
                If Regex.Match(key, "^%Input(|Dir|Name|Ext)%$", RegexOptions.IgnoreCase).Success Then Continue For
                ' Parameters run 1 to 5, matching -param1 to -param5, while the P-numbered names
                ' run 1 to 9.
                If Regex.Match(key, "^%Param[1-5]%$", RegexOptions.IgnoreCase).Success Then Continue For
                If Regex.Match(key, "^%P[1-9]Dir%$", RegexOptions.IgnoreCase).Success Then Continue For
                If Regex.Match(key, "^%P[1-9]Output(|Name|Ext)%$", RegexOptions.IgnoreCase).Success Then Continue For
                '
                ' -----チェックしても見つからなかったもの ----------------------------------
                '
                list.Add(key)
                '
            Next

            '
            ' ========== 解釈できなかった文字列を返す ==================================
            If list.Count = 0 Then Return Nothing
            ' The ArrayList items are copied into a String array so that the caller receives a
            ' typed result.
            ReDim result(0 To list.Count - 1)
            For ic = 0 To list.Count - 1
                result(ic) = CStr(list(ic))
            Next
            Return result
            '
        End Function

        ''' <summary>
        ''' Reads the file line by line. A line starting with "[" sets the current section, a line
        ''' starting with an apostrophe is skipped, and every other non-blank line is stored under
        ''' the section most recently seen. It uses the same Shift_JIS decoding and four-attempt
        ''' open loop as CheckSyntaxOfSettings.
        ''' </summary>
        Public Function ReadSettings(ByVal configFileFullPath As String, _
                                     ByRef ref_cfgSets As Definitions.StructureConfigSets) As Boolean
            '---------------------------------------------------------------------------------
            '機能：設定ファイルを読み込む
            '
            '引数：configfileFullPath : 定義ファイルのフルパス
            '      ref_cfgSets        : 各内容を格納する構造体
            '
            '戻値：True  ：解釈完了
            '      False ：中断すべき場合
            '---------------------------------------------------------------------------------
            Dim mode As String = ""
            Dim oneLine As String
            Dim startCharactor As String
            Dim ln As Integer = 0
            ' allFine is reset to True at the start of each attempt and ANDed with each
            ' SetSettings result.
            Dim allFine As Boolean = False
            '
            ' ==========ファイルを開く===================================================================
            '
            Do
                Try
                    Using reader As New StreamReader(configFileFullPath, System.Text.Encoding.GetEncoding("shift_jis"))
                        '
                        ' ----- ファイルを１行ずつ読んで解釈する -----------------------
                        '
                        allFine = True
                        Do Until reader.EndOfStream
                            Try
                                oneLine = Trim(reader.ReadLine())
                            Catch ex As Exception
                                LogOperation.WriteLog("Error:設定ファイルの読み込み中に例外が発生しました。[Exception:" & ex.Message & "]", LogOperation.llc.SMALL)
                                reader.Close()
                                ' A read error after opening returns False without a retry, and
                                ' any values already stored stay in the caller's structure.
                                Return False
                            End Try
                            '
                            ' ----- 内容を解釈 -------------------------------------
                            '
                            If Len(oneLine) > 0 Then
                                startCharactor = Left(oneLine, 1)
                                ' Lines are already trimmed, so the first character decides the
                                ' kind of line and leading spaces cannot hide a header.
                                Select Case startCharactor
                                    Case "'"
                                        '処理なし
                                    Case "["
                                        ' The whole header line becomes the mode and stays in
                                        ' force for every later line until the next header. If
                                        ' several value lines follow one header, each overwrites
                                        ' the last.
                                        mode = RTrim(oneLine)
                                    Case Else
                                        ' And does not short-circuit, so SetSettings still runs
                                        ' for every later line after a failure: the lines are
                                        ' stored and each bad one is logged.
                                        allFine = (allFine And SetSettings(mode, oneLine, ref_cfgSets))
                                End Select
                            End If
                        Loop
                        '
                        Return allFine
                    End Using

                Catch ex As Exception
                    '
                    ' ----- 上記で失敗した場合、時間を置いて3回 再試行 ---------------------
                    '
                    If ln >= 3 Then
                        LogOperation.WriteLog("Error:設定ファイルが開けませんでした。[Exeption:" & ex.Message & "]", LogOperation.llc.SMALL)
                        Return False
                    Else
                        ' Same retry as in CheckSyntaxOfSettings: up to four attempts with 500 ms
                        ' between them.
                        System.Threading.Thread.Sleep(500)
                        ln += 1
                    End If
                End Try
            Loop
        End Function

        ''' <summary>
        ''' Maps the current section header to one field of ref_cfgSets and stores the line there.
        ''' Most fields receive the line after DeleteDoubleQuotationsAtBothEnds, but the Arguments
        ''' fields keep the line exactly as given. It returns False and logs when the header matches
        ''' no known section, which includes value lines that appear before any header, when Mode is
        ''' still "".
        ''' </summary>
        Private Function SetSettings(ByVal Mode As String, _
                                     ByVal contents As String, _
                                     ByRef ref_cfgSets As Definitions.StructureConfigSets) As Boolean
            '
            '-------------------------------------------------------
            '[mode]の内容を、contentsの内容をもとに設定する
            '-------------------------------------------------------
            '機能：解釈した文字列から内容を設定する
            '
            '引数：mode       : 定義の種別
            '      contents   : 内容
            '      ref_cfgSets : 設定値を格納するオブジェクト
            '
            '戻値：True  ：解釈完了
            '      False ：中断すべき場合
            '---------------------------------------------------------------------------------
            Dim targetContents As String = DeleteDoubleQuotationsAtBothEnds(contents)
            Dim result As Boolean = False
            Dim rmatch As Match

            ' This is an exact, case-insensitive comparison, so extra text after "]" on the header
            ' line makes this section fall through to the warning.
            If LCase(Mode) = LCase("[RenameInputFile]") Then
                ref_cfgSets.RenameInputFile = targetContents
                result = True

            Else
                ' The lookbehind and lookahead capture only the digit, so "[P3Application]" gives
                ' "3". The pattern is not anchored, so text before or after the header does not
                ' stop the match.
                rmatch = Regex.Match(Mode, "(?<=\[P)[1-9](?=Application\])", RegexOptions.IgnoreCase)
                result = rmatch.Success
                If result Then
                    ' Digits 1 to 9 map to array slots 0 to 8, so P3 is stored at index 2.
                    ref_cfgSets.PNApplication(CInt(rmatch.Value) - 1) = targetContents
                Else
                    rmatch = Regex.Match(Mode, "(?<=\[P)[1-9](?=Dir\])", RegexOptions.IgnoreCase)
                    result = rmatch.Success
                    If result Then
                        ref_cfgSets.PNDir(CInt(rmatch.Value) - 1) = targetContents
                    Else
                        rmatch = Regex.Match(Mode, "(?<=\[P)[1-9](?=Arguments\])", RegexOptions.IgnoreCase)
                        result = rmatch.Success
                        If result Then
                            ' Arguments keep their surrounding quotes, presumably so that quoted
                            ' command text is passed through unchanged.
                            ref_cfgSets.PNArguments(CInt(rmatch.Value) - 1) = contents
                        Else
                            rmatch = Regex.Match(Mode, "(?<=\[P)[1-9](?=SearchPattern\])", RegexOptions.IgnoreCase)
                            result = rmatch.Success
                            If result Then
                                ref_cfgSets.PNSearchPattern(CInt(rmatch.Value) - 1) = targetContents
                            Else
                                rmatch = Regex.Match(Mode, "(?<=\[P)[1-9](?=SearchMethod\])", RegexOptions.IgnoreCase)
                                result = rmatch.Success
                                If result Then
                                    ref_cfgSets.PNSearchMethod(CInt(rmatch.Value) - 1) = targetContents
                                Else
                                    rmatch = Regex.Match(Mode, "(?<=\[P)[1-9](?=DeleteTemporalFiles\])", RegexOptions.IgnoreCase)
                                    result = rmatch.Success
                                    If result Then
                                        ref_cfgSets.PNDeleteTemporalFiles(CInt(rmatch.Value) - 1) = targetContents
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' Lines under an unknown section, or before any section, end up here. Their text is
            ' logged but not stored.
            If result = False Then
                LogOperation.WriteLog("Warning:設定ファイル内に解釈できないコマンドがありました。コマンド=""" & Mode & """ : 内容=""" & contents & """", LogOperation.llc.SMALL)

            End If
            '
            Return result
            '
        End Function


        ''' <summary>
        ''' Checks only the fields that have fixed keyword values; empty fields are accepted as
        ''' unset. Every field is checked even after a failure, so each bad value is logged.
        ''' </summary>
        Public Function CheckSettings(ByVal configSets As Definitions.StructureConfigSets) As Boolean
            '---------------------------------------------------------------------------------
            '機能：設定ファイルの内容が正しいかを確認する
            '
            '戻値：True  ：問題なし
            '      False ：否
            '---------------------------------------------------------------------------------

            '
            CheckSettings = True
            '
            Dim rmatch As Match
            '
            If configSets.RenameInputFile <> "" Then
                '
                rmatch = Regex.Match(configSets.RenameInputFile, "^(yes|no)$", RegexOptions.IgnoreCase)
                ' The match is anchored at both ends and ignores case, so "Yes" passes but "yes "
                ' or "y" fails.
                If rmatch.Success = False Then
                    LogOperation.WriteLog("Warning:[RenameInputFile]の値が異常です。""" & configSets.RenameInputFile & """", LogOperation.llc.SMALL)
                    CheckSettings = False
                End If
            End If
            '
            For ic As Integer = 0 To 8
                ' Indexes 0 to 8 cover all nine P-numbered slots that SetSettings can fill.
                If configSets.PNSearchMethod(ic) <> "" Then
                    rmatch = Regex.Match(configSets.PNSearchMethod(ic), "^(single|largest)$", RegexOptions.IgnoreCase)
                    If rmatch.Success = False Then
                        ' Converts the index back to the number used in the file, so slot 0 is
                        ' reported as [P1SearchMethod].
                        LogOperation.WriteLog("Warning:[P" & Format(ic + 1, "0") & "SearchMethod]の値が異常です。""" & configSets.PNSearchMethod(ic) & """", LogOperation.llc.SMALL)
                        CheckSettings = False
                    End If
                End If
                If configSets.PNDeleteTemporalFiles(ic) <> "" Then
                    rmatch = Regex.Match(configSets.PNDeleteTemporalFiles(ic), "^(yes|no)$", RegexOptions.IgnoreCase)
                    If rmatch.Success = False Then
                        LogOperation.WriteLog("Warning:[P" & Format(ic + 1, "0") & "DeleteTemporalFiles]の値が異常です。""" & configSets.PNDeleteTemporalFiles(ic) & """", LogOperation.llc.SMALL)
                        CheckSettings = False
                    End If
                End If
            Next

        End Function

        ''' <summary>
        ''' Accepts a comma-separated list of whole hours from 0 to 24, and an empty string counts
        ''' as valid. For example "0,12,24" is accepted, while "3,25" and "1,,2" are not. It stops
        ''' at the first bad entry and does not log anything.
        ''' </summary>
        Public Function CheckTimeToWaitSetting(ByVal value As String) As Boolean
            If value <> "" Then
                ' Entries are not trimmed, but IsNumeric and CInt both accept surrounding spaces,
                ' so "1, 2" passes.
                Dim splitedValues() As String = Split(value, ",")
                Dim en As Integer
                Dim isAbNormal As Boolean = False ' True:異常を見つけた
                For Each a As String In splitedValues
                    ' An empty entry from a doubled or trailing comma is not numeric and fails
                    ' here.
                    If IsNumeric(a) = False Then
                        isAbNormal = True
                        Exit For
                    End If
                    ' CInt rounds fractional input instead of rejecting it, so "23.6" becomes 24
                    ' and is accepted, while "24.6" becomes 25 and is rejected.
                    en = CInt(a)
                    ' Both ends are inclusive: 0 and 24 pass, while -1 and 25 fail.
                    If en < 0 Or 24 < en Then
                        isAbNormal = True
                        Exit For
                    End If
                Next
                If isAbNormal Then Return False
            End If
            '
            Return True
            '
        End Function
#End Region
End Module
