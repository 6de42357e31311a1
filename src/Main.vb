Imports System.IO
Imports proj_AutoEncoding.LogOperation

Module Main

    ''' <summary>
    ''' プログラムのエントリーポイント
    ''' </summary>
    Public Sub main()
        ' ProcessMethod stays True and is only compared with JobEnqueued further down to select
        ' queue mode.
        Dim ProcessMethod As Boolean = True
        Dim CmdLineArgs As New Definitions.StructureArgumentsFromCommandLine

        Dim OperationResult As Boolean = Nothing
        Dim LogFileNameTemp As String = Nothing
        Dim CommandsForOneFile() As String = Nothing
        Dim RawCommand As Collections.ObjectModel.ReadOnlyCollection(Of String) = Nothing
        Dim StrAugsFromCmdLine() As String = Nothing
        ' A Boolean set to Nothing starts as False, and it becomes True only when the -queue value
        ' is "true", compared without regard to case.
        Dim JobEnqueued As Boolean = Nothing

        Dim QueueFilename As String = ""
        CmdLineArgs.Initalize()

        '----------[ログファイルのパスを設定する ]
        LogFileNameTemp = IO.Path.GetFileNameWithoutExtension(System.Reflection.Assembly.GetExecutingAssembly().Location) & "_Log.txt"
        ' The log file is named after the running assembly without its extension plus "_Log.txt",
        ' so an assembly at C:\Tools\Tool.exe logs to Tool_Log.txt, placed through
        ' ChangeAbsolutePathByAddingThisAppsDir.
        gLogData.LogFileFullPath = FileOperation.ChangeAbsolutePathByAddingThisAppsDir(LogFileNameTemp)
        gLogData.HandlingOperation = ""

        ' MIDDLE is the level in force until a -log value is read; errors in this module are
        ' logged at SMALL and routine detail at HUGE.
        gLogData.OutputVolume = llc.MIDDLE
        WriteLog("プログラムを開始しました。", llc.NONE)

        '----------[引数が何なのか知る]
        RawCommand = My.Application.CommandLineArgs
        ' When there are no arguments, StrAugsFromCmdLine stays Nothing rather than becoming an
        ' empty array, and the later branches test it with IsNothing.
        If Not RawCommand.Count = 0 Then
            ReDim StrAugsFromCmdLine(RawCommand.Count - 1)
            RawCommand.CopyTo(StrAugsFromCmdLine, 0)
        End If

        '----------[-logコマンドの読み込み ]
        gLogData.OutputVolume = llc.NONE
        ' This first parse runs with OutputVolume set to NONE only to learn the -log value before
        ' anything else is logged; its result is discarded and the same arguments are parsed again
        ' below at the chosen level.
        OperationResult = ArgumentsAndSettings.ReadArgumentsFromCommandLine(StrAugsFromCmdLine, CmdLineArgs)
        gLogData.OutputVolume = llc.MIDDLE
        ' Matching uses UCase on both sides, so "large" selects LARGE; an unknown value clears
        ' LogVolume, which skips the confirmation message and leaves the level at MIDDLE.
        If Not CmdLineArgs.LogVolume = "" Then
            Select Case UCase(CmdLineArgs.LogVolume)
                Case UCase("NONE")
                    gLogData.OutputVolume = llc.NONE
                Case UCase("SMALL")
                    gLogData.OutputVolume = llc.SMALL
                Case UCase("MIDDLE")
                    gLogData.OutputVolume = llc.MIDDLE
                Case UCase("LARGE")
                    gLogData.OutputVolume = llc.LARGE
                Case UCase("HUGE")
                    gLogData.OutputVolume = llc.HUGE
                Case Else
                    CmdLineArgs.LogVolume = ""
                    gLogData.OutputVolume = llc.MIDDLE
            End Select
        End If
        If Not CmdLineArgs.LogVolume = "" Then
            WriteLog("ログの記録レベルを設定しました。""" & UCase(CmdLineArgs.LogVolume) & """", llc.HUGE)
        End If

        '----------[コマンドラインからの引数を読む]
        If IsNothing(StrAugsFromCmdLine) = True Then
            WriteLog("コマンドラインからの引数はありません。", llc.HUGE)
        Else
            WriteLog("コマンドラインからの引数を読み込みます。", llc.HUGE)
            OperationResult = ArgumentsAndSettings.ReadArgumentsFromCommandLine(StrAugsFromCmdLine, CmdLineArgs)
            If OperationResult = False Then
                WriteLog("Error:コマンドラインからの引数の読み込み時に不具合が見つかりました。処理を終了します。", llc.SMALL)
                GoTo Escape
            Else
                WriteLog("コマンドラインからの引数を読み込みました。", llc.HUGE)
            End If
        End If

        '----------[分割処理を行う必要があるかを調べる]
        If UCase(CmdLineArgs.Queue) = UCase("true") Then
            JobEnqueued = True
            WriteLog("-queueコマンドに従い、以降はキューイングを行います。", llc.HUGE)
        End If
        '----------[必要なら分割処理を行う]
        If JobEnqueued = True Then
            ' LogFileNameTemp is reused here for the queue file name, built the same way as the
            ' log name but ending in "_Queue.txt".
            LogFileNameTemp = IO.Path.GetFileNameWithoutExtension(System.Reflection.Assembly.GetExecutingAssembly().Location) & "_Queue.txt"
            QueueFilename = FileOperation.ChangeAbsolutePathByAddingThisAppsDir(LogFileNameTemp)
            OperationResult = My.Computer.FileSystem.FileExists(QueueFilename)
            If OperationResult = False Then
                ' The same 3 and 500 values are passed to every ...SeveralTimes helper in this
                ' module.
                OperationResult = FileOperation.CreateOneFileSeveralTimes(QueueFilename, 3, 500)
                If OperationResult = False Then
                    WriteLog("Error:キューファイルの作成に失敗しました。処理を終了します。""" & QueueFilename & """", llc.SMALL)
                    GoTo Escape
                Else
                    WriteLog("キューファイルを作成しました。""" & QueueFilename & """", llc.HUGE)
                End If
            End If

            ' Only the encoding-related arguments become one comma-separated queue line, the same
            ' delimiter OperateQueue later splits on.
            CommandsForOneFile = ArgumentsAndSettings.GetCommandsFileEncodingRelatedOnly(StrAugsFromCmdLine)
            If Not IsNothing(CommandsForOneFile) Then
                LogFileNameTemp = CommonProcedure.MakeDelimitedText(CommandsForOneFile, ",")
                OperationResult = FileOperation.WriteOneLineSeveralTimes(QueueFilename, LogFileNameTemp, True, 3, 500)
                If OperationResult = False Then
                    WriteLog("Warning:キューへの書き込みに失敗しました。""" & LogFileNameTemp & """", llc.SMALL)
                Else
                    WriteLog("コマンドラインからの引数をキューへ記録しました。""" & LogFileNameTemp & """", llc.MIDDLE)
                End If
            End If

            ' The duplicate-process check comes after the write, so a second instance still leaves
            ' its job in the queue file before exiting, and the running instance rereads that file
            ' on each pass of OperateQueue.
            OperationResult = CommonProcedure.CheckSameNameProcessRunnning()
            If OperationResult = True Then
                WriteLog("二重起動を検知したため、このプロセスを終了します。", llc.SMALL)
                GoTo Escape
            End If
        End If

        '----------[終了すべきか調べる]
        If UCase(CmdLineArgs.Quit) = UCase("TRUE") Then
            WriteLog("-quitコマンドに従い、終了します。", llc.HUGE)
            GoTo Escape
        End If

        '----------[引数としての時間指定を読む]
        If Not CmdLineArgs.TimeToWait = "" Then
            ' The -TimeToWait value is checked only when one was given, and a bad value ends the
            ' run before any waiting or file work.
            OperationResult = ArgumentsAndSettings.CheckTimeToWaitSetting(CmdLineArgs.TimeToWait)
            If OperationResult = False Then
                WriteLog("Error:-TimeToWaitコマンドの値が異常です。処理を終了します。""" & CmdLineArgs.TimeToWait & """", llc.SMALL)
                GoTo Escape
            Else
                WriteLog("-TimeToWaitコマンドの値を読み込みました。""" & CmdLineArgs.TimeToWait & """", llc.HUGE)
            End If
        End If

        '----------[キューモードか・ファイル処理が単発かを調べて、ファイル処理を行う]
        If JobEnqueued = False Then
            ' In single mode the file is handled by this process alone, and a run with no
            ' encoding-related arguments simply ends.
            CommandsForOneFile = ArgumentsAndSettings.GetCommandsFileEncodingRelatedOnly(StrAugsFromCmdLine)
            If IsNothing(CommandsForOneFile) Then
                WriteLog("処理すべき引数がないため、終了します。", llc.HUGE)
                GoTo Escape
            End If

WaitForOneFile:
            ' 1200000 ms is 20 minutes (1,200,000 / 60,000); the check repeats after each sleep,
            ' with no limit on how many times.
            If CommonProcedure.IsItSameTimeAsAugments(CmdLineArgs.TimeToWait) = True Then
                WriteLog("ファイル処理禁止時間帯です。２０分間待機します。 -TimeToWait=""" & CmdLineArgs.TimeToWait & """", llc.HUGE)
                Threading.Thread.Sleep(1200000)
                GoTo WaitForOneFile
            End If

            LogFileNameTemp = CommonProcedure.MakeDelimitedText(CommandsForOneFile, ",")
            WriteLog("ファイル処理を開始します。""" & LogFileNameTemp & """", llc.MIDDLE)
            ' In single mode the status returned by FileOperationMain is not examined.
            FileEncodingMain.FileOperationMain(CommandsForOneFile)

        ElseIf JobEnqueued = ProcessMethod Then      'キューモード
            OperateQueue(QueueFilename, CmdLineArgs.TimeToWait)

        Else
            '-----[未実装メソッド]
            GoTo Escape
        End If

' Every early exit jumps here, so the closing message is logged on each of those paths as well as
' after normal processing.
Escape:
        WriteLog("プログラムを終了します。", llc.NONE)
    End Sub
    ''' <summary>
    ''' キューファイルに記録されている処理を順次行う
    ''' </summary>
    ''' <param name="queueListFullPath">キューリストファイルのフルパス</param>
    ''' <param name="timeToWait">処理を待機すべき時間帯</param>
    Private Sub OperateQueue(ByVal queueListFullPath As String, ByVal timeToWait As String)
        Dim OperationResult As Boolean = Nothing
        Dim CommandArgsForOneFile() As String = Nothing
        Dim NumOfHandledQueue As Integer = Nothing
        Dim LogFileNameTemp As String = Nothing
        Dim NowEnqueuedLine As Integer = Nothing
        ' Each element is one queue line already split on commas into an array of fields, which is
        ' why UBound and Array.Copy are applied to it.
        Dim EnqueuedCommand As New ArrayList

        ' NowEnqueuedLine is a zero-based index into that list, while the delete and insert
        ' helpers take a one-based line number, hence every NowEnqueuedLine + 1. NumOfHandledQueue
        ' counts lines passed over as marked or unremovable.
        NowEnqueuedLine = 0
        NumOfHandledQueue = 0

        ' キューを１行ずつ読んで処理する
        Do
            ' The whole file is reread on every pass, so lines appended by other instances and the
            ' deletions and markers written below are all seen; the in-memory RemoveAt calls are
            ' replaced by this reread.
            EnqueuedCommand.Clear()
            OperationResult = FileOperation.ReadAllDelimitedTextsSeveralTimes(queueListFullPath, EnqueuedCommand, ",", 3, 500)
            If OperationResult = False Then
                WriteLog("Error:キューファイルの読み込みに失敗しました。処理を終了します。", llc.HUGE)
                Exit Do
            End If

            ' キューが一つもない場合は処理を行わず終了
            If EnqueuedCommand.Count = 0 Then
                WriteLog("キューに処理すべき内容はありません。", llc.MIDDLE)
                Exit Do
            End If

            ' リストの残っているキューを全部見て、不具合の疑われるものしか処理し得る内容がない場合も、起こさないようにする
            If NowEnqueuedLine > EnqueuedCommand.Count - 1 Then
                WriteLog("キューに実行可能な処理はありません。不具合の疑われる" & StrConv(NumOfHandledQueue, vbWide) & "個の処理はキューファイルに記載されています。", llc.MIDDLE)
                Exit Do
            End If

WaitForOneFile:
            ' キュー処理を始める
            If CommonProcedure.IsItSameTimeAsAugments(timeToWait) = True Then
                WriteLog("ファイル処理禁止時間帯です。２０分間待機します。 -TimeToWait=""" & timeToWait & """", llc.HUGE)
                Threading.Thread.Sleep(1200000)
                GoTo WaitForOneFile
            End If

            ' The fields are copied into a fresh string array of UBound + 1 elements before being
            ' logged and passed to FileOperationMain.
            ReDim CommandArgsForOneFile(UBound(EnqueuedCommand(NowEnqueuedLine)))
            Array.Copy(EnqueuedCommand(NowEnqueuedLine), CommandArgsForOneFile, UBound(EnqueuedCommand(NowEnqueuedLine)) + 1)
            LogFileNameTemp = CommonProcedure.MakeDelimitedText(CommandArgsForOneFile, ",")
            WriteLog("キューより" & StrConv(NowEnqueuedLine + 1, vbWide) & "番目の内容を読み込みました。""" & LogFileNameTemp & """", llc.HUGE)

            ' The first field carries the markers written below, and LCase lets "ErrorOccurred"
            ' and "WarningOccurred" match here.
            Select Case LCase(CommandArgsForOneFile(0))
                Case "erroroccurred"
                    WriteLog(StrConv(NowEnqueuedLine + 1, vbWide) & "番目の処理内容はエラーの発生が記録されている為、処理は行いません。", llc.HUGE)
                    NumOfHandledQueue = NumOfHandledQueue + 1
                    NowEnqueuedLine = NowEnqueuedLine + 1
                    Continue Do
                Case "warningoccurred"
                    WriteLog(StrConv(NowEnqueuedLine + 1, vbWide) & "番目の処理内容では警告の発生が記録されている為、処理は行いません。", llc.HUGE)
                    NumOfHandledQueue = NumOfHandledQueue + 1
                    NowEnqueuedLine = NowEnqueuedLine + 1
                    Continue Do
                Case ""
                    ' After a deletion the index is left unchanged, because the next line moves up
                    ' into the same position on the reread.
                    OperationResult = FileOperation.DeleteOneLineInTextFileSeveralTimes(queueListFullPath, NowEnqueuedLine + 1, 3, 500)
                    If OperationResult = False Then
                        WriteLog("Warning:" & StrConv(NowEnqueuedLine + 1, vbWide) & "番目の内容は空行でしたが削除できませんでした。""" & LogFileNameTemp & """", llc.SMALL)
                        WriteLog("次のキューを処理します。", llc.HUGE)
                        ' An empty line that could not be deleted is stepped over and counted like
                        ' a marked one.
                        NumOfHandledQueue = NumOfHandledQueue + 1
                        NowEnqueuedLine = NowEnqueuedLine + 1
                        Continue Do
                    Else
                        WriteLog(StrConv(NowEnqueuedLine + 1, vbWide) & "番目の内容は空行なので削除しました。""" & LogFileNameTemp & """", llc.HUGE)
                        EnqueuedCommand.RemoveAt(NowEnqueuedLine)
                        Continue Do
                    End If
            End Select

            WriteLog(StrConv(NowEnqueuedLine + 1, vbWide) & "番目の内容の処理を開始します。""" & LogFileNameTemp & """", llc.MIDDLE)

            ' Done deletes the line. Fault marks it. Warning falls through to the marking after the
            ' Select. Any other result leaves the index unchanged, so the same line is read and run
            ' again on the next pass.
            Select Case FileEncodingMain.FileOperationMain(CommandArgsForOneFile)
                Case Definitions.StatusOfFileOperation.Done
                    ' A finished job is removed so it never runs again, and the index stays put
                    ' since the following line moves up into its place.
                    OperationResult = FileOperation.DeleteOneLineInTextFileSeveralTimes(queueListFullPath, NowEnqueuedLine + 1, 3, 500)
                    If OperationResult = False Then
                        WriteLog("Warning:" & StrConv(NowEnqueuedLine + 1, vbWide) & "番目の内容を削除できませんでした。""" & LogFileNameTemp & """", llc.SMALL)
                        WriteLog("次のキューを処理します。", llc.HUGE)
                        ' When deletion fails the index moves past the line without counting it,
                        ' so the line stays in the file and is not run again in this loop.
                        NowEnqueuedLine = NowEnqueuedLine + 1
                        Continue Do
                    Else
                        WriteLog(StrConv(NowEnqueuedLine + 1, vbWide) & "番目の内容の処理が完了したので、削除しました。以降、順番が１つ繰り上がります。", llc.HUGE)
                        EnqueuedCommand.RemoveAt(NowEnqueuedLine)
                        Continue Do
                    End If

                Case Definitions.StatusOfFileOperation.Fault      '----- error occurred.
                    ' "ErrorOccurred" is inserted as field 0 of the line, shifting the original
                    ' fields right, so later passes and later runs skip it through the first
                    ' Select.
                    OperationResult = FileOperation.InsertLettersInDelimitedTextFileSeveralTimes(queueListFullPath, ",", NowEnqueuedLine + 1, 0, "ErrorOccurred", 3, 500)
                    If OperationResult = False Then
                        WriteLog("Warning:" & StrConv(NowEnqueuedLine + 1, vbWide) & "番目の内容へエラーの発生を記録できませんでした。""" & LogFileNameTemp & """", llc.SMALL)
                        WriteLog("次のキューを処理します。", llc.HUGE)
                        NowEnqueuedLine = NowEnqueuedLine + 1
                        Continue Do
                    Else
                        WriteLog(StrConv(NowEnqueuedLine + 1, vbWide) & "番目の内容でエラーが発生したことをキューリストへ記録しました。", llc.HUGE)
                        NumOfHandledQueue = NumOfHandledQueue + 1
                        NowEnqueuedLine = NowEnqueuedLine + 1
                        Continue Do
                    End If

                Case Definitions.StatusOfFileOperation.Warning      '----- go to next stage.
                Case Else
                    Continue Do
            End Select

            ' Only a Warning status reaches this point, and it marks the line the same way Fault
            ' does but with "WarningOccurred".
            OperationResult = FileOperation.InsertLettersInDelimitedTextFileSeveralTimes(queueListFullPath, ",", NowEnqueuedLine + 1, 0, "WarningOccurred", 3, 500)
            If OperationResult = False Then
                WriteLog("Warning:" & StrConv(NowEnqueuedLine + 1, vbWide) & "番目の内容へ警告の発生を記録できませんでした。[" & LogFileNameTemp & "]", llc.SMALL)
                WriteLog("次のキューを処理します。", llc.HUGE)
                NowEnqueuedLine = NowEnqueuedLine + 1
                Continue Do
            Else
                WriteLog(StrConv(NowEnqueuedLine + 1, vbWide) & "番目の内容で警告が発生したことをキューリストへ記録しました。", llc.HUGE)
                NumOfHandledQueue = NumOfHandledQueue + 1
                NowEnqueuedLine = NowEnqueuedLine + 1
                Continue Do
            End If

        Loop
    End Sub
End Module
