''' <summary>
''' Runs one input file through a chain of up to nine configured phases, each of which may run an
''' external application and then locate exactly one output file. FileOperationMain reads and checks
''' the command-line arguments and the settings file, fills the substitution values (%input%,
''' %paramN%, %PnDir% and so on), may rename the input to a random name, calls OperatePhaseN for
''' phases 1 to 9, deletes temporary files, and restores file names. OperatePhaseN and
''' CheckAndMakeOutputDirectory share three structures passed ByRef, so the resolved directories,
''' the outputs and LatestDir/LatestOutput that one phase writes are seen by later phases and by the
''' cleanup. Every error jumps to LLabel_perfectFinish, which still puts back the original input
''' name.
''' </summary>
Module FileEncodingMain

    ''' <summary>
    ''' ファイルエンコーディングのメイン処理。指定方法に応じてファイル処理を行う。
    ''' </summary>
    ''' <param name="commandlineArguments">オプションに作用するコマンドラインからの指示</param>
    ''' <returns>処理が終了したか(完了、未完了、警告)</returns>
    Public Function FileOperationMain(ByVal commandlineArguments As String()) As Definitions.StatusOfFileOperation

        ' CFG holds the merged arguments and settings, stInternalValues holds the values used for
        ' placeholder substitution, and stImmediateProgress carries LatestDir and LatestOutput
        ' from one phase to the next.
        Dim CFG As New Definitions.StructureConfigSets
        Dim stInternalValues As New Definitions.StructureSubstituteTexts
        Dim stImmediateProgress As New Definitions.StructureInterPhaseValues
        Dim args As New Definitions.StructureArgumentsFromCommandLine()
        Dim temp_str As String
        Dim tempLongstr As String
        Dim temp_int As Integer
        Dim tempPhaseInt As Integer
        Dim tempResultInt As Integer
        Dim strArrTemp As String()
        Dim InputPath_AsSource As String
        Dim DummyFile_GenByInput As String
        Dim ResultOfThisFunc As Definitions.StatusOfFileOperation

        ' ResultOfThisFunc starts as Fault, so every GoTo to the finish label returns Fault. An
        ' empty InputPath_AsSource means the input was not renamed, and the finish code then skips
        ' the restore.
        strArrTemp = Nothing
        InputPath_AsSource = ""
        DummyFile_GenByInput = ""
        ResultOfThisFunc = Definitions.StatusOfFileOperation.Fault

        Call args.Initalize()
        Call CFG.Initalize()
        Call stInternalValues.Initalize()
        Call stImmediateProgress.Initalize()

        ' This is a placeholder label until -input has been read. It is replaced by the input file
        ' name once arguments pass, and cleared just before returning.
        LogOperation.gLogData.HandlingOperation = "処理対象ファイル未定"
        ''optionの取り込み

        If ArgumentsAndSettings.ReadArgumentsFromCommandLine(commandlineArguments, args) = False Then

            LogOperation.WriteLog("Error:コマンドラインからの引数に異常があります。", LogOperation.llc.SMALL)
            ' Nothing has been renamed yet, so the jump only logs the Fault result and returns it.
            GoTo LLabel_perfectFinish

        End If
        ''argument内容のチェック

        If ArgumentsAndSettings.CheckArgumentsFromCommandLine(args) = False Then

            LogOperation.WriteLog("Error:コマンドラインからの引数に異常があります。", LogOperation.llc.SMALL)
            GoTo LLabel_perfectFinish

        End If

        ''SettingsとArgumentsの統合
        CFG.Input = args.Input
        CFG.Settings = args.Settings
        CFG.Param1 = args.Param1
        CFG.Param2 = args.Param2
        CFG.Param3 = args.Param3
        CFG.Param4 = args.Param4
        CFG.Param5 = args.Param5

        LogOperation.gLogData.HandlingOperation = System.IO.Path.GetFileName(CFG.Input)
        LogOperation.WriteLog("-input コマンドの引数を読み込みました。", LogOperation.llc.MIDDLE)

        ''置換文字列に初期値を適用
        stInternalValues.Input = CFG.Input
        LogOperation.WriteLog("内部変数設定 %input%=""" & stInternalValues.Input & """", LogOperation.llc.LARGE)

        ' Example: -input "C:\work\a.mp4" gives InputDir "C:\work", InputName "a" and InputExt
        ' ".mp4" (GetExtension keeps the dot).
        stInternalValues.InputDir = System.IO.Path.GetDirectoryName(CFG.Input)
        LogOperation.WriteLog("内部変数設定 %inputDir%=""" & stInternalValues.InputDir & """", LogOperation.llc.LARGE)

        stInternalValues.InputName = System.IO.Path.GetFileNameWithoutExtension(CFG.Input)
        LogOperation.WriteLog("内部変数設定 %inputName%=""" & stInternalValues.InputName & """", LogOperation.llc.LARGE)

        stInternalValues.InputExt = System.IO.Path.GetExtension(CFG.Input)
        LogOperation.WriteLog("内部変数設定 %InputExt%=""" & stInternalValues.InputExt & """", LogOperation.llc.LARGE)

        stInternalValues.Param1 = CFG.Param1
        LogOperation.WriteLog("内部変数設定 %param1%=""" & stInternalValues.Param1 & """", LogOperation.llc.LARGE)

        stInternalValues.Param2 = CFG.Param2
        LogOperation.WriteLog("内部変数設定 %param2%=""" & stInternalValues.Param2 & """", LogOperation.llc.LARGE)

        stInternalValues.Param3 = CFG.Param3
        LogOperation.WriteLog("内部変数設定 %param3%=""" & stInternalValues.Param3 & """", LogOperation.llc.LARGE)

        stInternalValues.Param4 = CFG.Param4
        LogOperation.WriteLog("内部変数設定 %param4%=""" & stInternalValues.Param4 & """", LogOperation.llc.LARGE)

        stInternalValues.Param5 = CFG.Param5
        LogOperation.WriteLog("内部変数設定 %param5%=""" & stInternalValues.Param5 & """", LogOperation.llc.LARGE)

        ''Settingsファイルの取り込み
        If ArgumentsAndSettings.CheckSyntaxOfSettings(CFG.Settings) = False Then

            LogOperation.WriteLog("Error:設定ファイルの内容に異常が見つかりました。 -Settings=""" & CFG.Settings & """", LogOperation.llc.SMALL)
            GoTo LLabel_perfectFinish
        Else
            LogOperation.WriteLog("設定ファイルの構文をチェックしました。""" & CFG.Settings & """", LogOperation.llc.HUGE)
        End If

        ' The three settings checks run in order (syntax, reading into CFG, value check), and the
        ' first failure aborts with Fault.
        If ArgumentsAndSettings.ReadSettings(CFG.Settings, CFG) = False Then

            LogOperation.WriteLog("Error:設定ファイルの設定値が異常です。 -Settings=""" & CFG.Settings & """", LogOperation.llc.SMALL)
            GoTo LLabel_perfectFinish
        Else
            LogOperation.WriteLog("設定ファイルを読み込みました。""" & CFG.Settings & """", LogOperation.llc.HUGE)
        End If

        If ArgumentsAndSettings.CheckSettings(CFG) = False Then

            LogOperation.WriteLog("Error:設定ファイルの設定値が異常です。 -Settings=""" & CFG.Settings & """", LogOperation.llc.SMALL)
            GoTo LLabel_perfectFinish
        Else
            LogOperation.WriteLog("設定内容を確認しました。""" & CFG.Settings & """", LogOperation.llc.HUGE)
        End If


        ''%PnDir% の設定値反映
        For temp_int = 0 To 8
            ' %P1Dir% to %P9Dir% start as the raw setting values. CheckAndMakeOutputDirectory
            ' later replaces each active phase's value with the resolved directory path.
            stInternalValues.PNDir(temp_int) = CFG.PNDir(temp_int)
            LogOperation.WriteLog("内部変数設定 %P" & Format(temp_int + 1, "0") & "Dir%=""" & stInternalValues.PNDir(temp_int) & """", LogOperation.llc.LARGE)
        Next
        ''LoadOption = REPLACEの際のファイル名変更処理
        If UCase(CFG.RenameInputFile) = UCase("YES") Then

            ' The original path is kept here. It stays non-empty only if the rename below
            ' succeeds, and it later drives the output rename and the restore.
            InputPath_AsSource = CFG.Input
            ReDim strArrTemp(8)
            For temp_int = 0 To 8 Step 1
                strArrTemp(temp_int) = CFG.PNDir(temp_int)
            Next

            ''1)ランダムファイル名を作る
            tempLongstr = FileOperation.GetRandomizedFileNameWithNoExtention(strArrTemp)

            ' A failed name or rename is only a warning: processing continues under the original
            ' name, and the result is not set to Warning.
            If tempLongstr = "" Then

                LogOperation.WriteLog("Warning:-input 指定ファイルのリネーム用ランダムファイル名の生成に失敗しました。", LogOperation.llc.SMALL)
                InputPath_AsSource = ""  ''処理後処理をしない
            Else
                ''2)ファイルをリネームする
                temp_str = IO.Path.Combine(IO.Path.GetDirectoryName(InputPath_AsSource), tempLongstr & IO.Path.GetExtension(InputPath_AsSource))

                ' The new name keeps the directory and extension. For example, "C:\work\a.mp4"
                ' with random name "k3x9" becomes "C:\work\k3x9.mp4". Only the file name is passed
                ' as the new name.
                If FileOperation.RenameFileNameSeveralTimes(InputPath_AsSource, System.IO.Path.GetFileName(temp_str), 3, 1000) = False Then
                    LogOperation.WriteLog("Warning:-input 指定ファイルのリネームに失敗しました。""" & System.IO.Path.GetFileName(InputPath_AsSource) & """ -> """ & System.IO.Path.GetFileName(temp_str) & """", LogOperation.llc.SMALL)
                    InputPath_AsSource = ""  ''処理後処理をしない
                Else
                    LogOperation.WriteLog("-input 指定ファイルのファイル名をリネームしました。""" & System.IO.Path.GetFileName(InputPath_AsSource) & """ -> """ & System.IO.Path.GetFileName(temp_str) & """", LogOperation.llc.MIDDLE)
                    ''置換文字列の変更
                    CFG.Input = temp_str
                    ' InputDir is not reset because the renamed file stays in the same directory.
                    stInternalValues.Input = temp_str
                    LogOperation.WriteLog("内部変数設定 %input%=""" & stInternalValues.Input & """", LogOperation.llc.LARGE)
                    stInternalValues.InputName = System.IO.Path.GetFileNameWithoutExtension(CFG.Input)
                    LogOperation.WriteLog("内部変数設定 %inputName%=""" & stInternalValues.InputName & """", LogOperation.llc.LARGE)
                    stInternalValues.InputExt = System.IO.Path.GetExtension(CFG.Input)
                    LogOperation.WriteLog("内部変数設定 %InputExt%=""" & stInternalValues.InputExt & """", LogOperation.llc.LARGE)

                    ''3)終了時のmove/renameに使うダミーファイルを作る
                    tempLongstr = System.IO.Path.GetFileName(CFG.Input) & " from [" & System.IO.Path.GetFileName(InputPath_AsSource) & "].dummy"

                    ' Example: "C:\work\k3x9.mp4 from [a.mp4].dummy", created next to the renamed
                    ' file so the original name can be seen while the phases run.
                    DummyFile_GenByInput = My.Computer.FileSystem.CombinePath(System.IO.Path.GetDirectoryName(CFG.Input), tempLongstr)
                    If FileOperation.CreateOneFileSeveralTimes(DummyFile_GenByInput, 3, 500) = False Then
                        LogOperation.WriteLog("Warning:リネーム記録用ダミーファイルの生成に失敗しました。""" & DummyFile_GenByInput & """", LogOperation.llc.SMALL)
                        ' An empty path tells the finish code there is no dummy file to delete.
                        DummyFile_GenByInput = "" ''ダミーファイルが生成できなかったので、ダミーファイルを消す必要がない
                    Else
                        LogOperation.WriteLog("リネームの記録としてダミーファイルを生成しました。""" & DummyFile_GenByInput & """", LogOperation.llc.MIDDLE)
                    End If
                End If
            End If
        End If


        ''フェーズの処理
        For tempPhaseInt = 0 To 8 Step 1
            ' Phases run in order 1 to 9, and each one can use the %PnOutput% values of earlier
            ' phases. The first Fault stops the chain. OperatePhaseN returns only Done or Fault.
            tempResultInt = OperatePhaseN(tempPhaseInt, CFG, stInternalValues, stImmediateProgress)
            If tempResultInt = Definitions.StatusOfFileOperation.Fault Then
                ' StrConv with Wide turns the digit full-width, so phase index 2 is logged as
                ' "フェーズ３".
                LogOperation.WriteLog("Error:フェーズ" & StrConv(CStr(tempPhaseInt + 1), VbStrConv.Wide, 0) & "の処理中に異常がありました。処理を終了します。", LogOperation.llc.SMALL)
                GoTo LLabel_perfectFinish
            End If
        Next

        ''処理の完了処理

        ''一時ディレクトリのクリア
        ReDim strArrTemp(2)
        ' These paths are excluded from deletion: the working input, the original input path
        ' (empty when no rename was done) and the final output. The listed files are full paths,
        ' so a relative -input is made full to match.
        strArrTemp(0) = System.IO.Path.GetFullPath(CFG.Input)
        ' This is empty when no rename was done. The full path from the first entry still protects
        ' the input.
        strArrTemp(1) = InputPath_AsSource
        strArrTemp(2) = stImmediateProgress.LatestOutput

        ' The pattern uses the current input stem, e.g. "k3x9*.*" after a rename or "a*.*" without
        ' one, so the first matching file in each phase directory is removed unless it is one of
        ' the three excluded paths.
        tempLongstr = System.IO.Path.GetFileNameWithoutExtension(CFG.Input) & "*.*"

        For tempPhaseInt = 0 To 8
            temp_str = "P" & Format(tempPhaseInt + 1, "0")
            ' Only phases that did work (an application or a search pattern) and have
            ' DeleteTemporalFiles set to YES are cleaned. Their PNDir already holds the directory
            ' resolved during the phase.
            If UCase(CFG.PNDeleteTemporalFiles(tempPhaseInt)) = UCase("YES") And (CFG.PNApplication(tempPhaseInt) <> "" Or CFG.PNSearchPattern(tempPhaseInt) <> "") Then
                tempResultInt = FileOperation.DeleteFilesMatchWithWildcards(CFG.PNDir(tempPhaseInt), tempLongstr, strArrTemp)
                LogOperation.WriteLog(temp_str & "Dir内の""" & tempLongstr & """に合致するファイルを" & Format(tempResultInt, "0") & "個削除しました。", LogOperation.llc.LARGE)
            End If
        Next

        '生成させたファイルのリネーム
        If InputPath_AsSource <> "" AndAlso stImmediateProgress.LatestOutput <> "" Then

            ''-inputをリネームした場合には、生成されたファイルもリネームする
            tempLongstr = System.IO.Path.GetFileName(stImmediateProgress.LatestOutput).Replace(System.IO.Path.GetFileNameWithoutExtension(CFG.Input), System.IO.Path.GetFileNameWithoutExtension(InputPath_AsSource))

            ' The random stem is replaced by the original one everywhere in the output name. For
            ' example, "D:\out\k3x9_enc.mkv" becomes "a_enc.mkv". MakeUniqueFileName is given the
            ' output's directory and its result is the name used for the rename.
            tempLongstr = FileOperation.MakeUniqueFileName(System.IO.Path.GetDirectoryName(stImmediateProgress.LatestOutput), tempLongstr)

            If FileOperation.RenameFileNameSeveralTimes(stImmediateProgress.LatestOutput, tempLongstr, 3, 1000) = False Then
                LogOperation.WriteLog("Warning:生成されたファイルのファイル名の復元に失敗しました。""" & stImmediateProgress.LatestOutput & """ -> """ & tempLongstr & """", LogOperation.llc.SMALL)
                ' Warning is kept because the Done assignment below does not overwrite it.
                ResultOfThisFunc = Definitions.StatusOfFileOperation.Warning ''異常だけど続行する
            Else
                LogOperation.WriteLog("生成されたファイルのファイル名を復元しました。]""" & stImmediateProgress.LatestOutput & """ -> """ & tempLongstr & """", LogOperation.llc.HUGE)
            End If
        End If

        ''報告がないもしくは異常がなければ完了したと判断。異常等(Warning)が見つかっていればそれを優先して表示する。
        If ResultOfThisFunc <> Definitions.StatusOfFileOperation.Warning Then
            ' This is reached only after all nine phases returned Done. The GoTo paths skip it and
            ' keep Fault.
            ResultOfThisFunc = Definitions.StatusOfFileOperation.Done
        End If

' Both the normal path and every error path arrive here, so the input name is restored in both
' cases.
LLabel_perfectFinish:

        If InputPath_AsSource <> "" Then
            ''rename処理をした場合（元に戻す）
            tempLongstr = FileOperation.MakeUniqueFileName(System.IO.Path.GetDirectoryName(CFG.Input), System.IO.Path.GetFileName(InputPath_AsSource))
            If FileOperation.RenameFileNameSeveralTimes(CFG.Input, tempLongstr, 3, 1000) = False Then
                LogOperation.WriteLog("Warning:-input 指定ファイル名の復元に失敗しました。""" & CFG.Input & """ -> """ & System.IO.Path.GetFileName(InputPath_AsSource) & """", LogOperation.llc.SMALL)
            Else
                LogOperation.WriteLog("-input 指定ファイルのファイル名を元に戻しました。""" & CFG.Input & """ -> """ & System.IO.Path.GetFileName(InputPath_AsSource) & """", LogOperation.llc.MIDDLE)
                CFG.Input = InputPath_AsSource
                ' The dummy file is deleted only after a successful restore. If the input stays
                ' under its random name, the dummy remains as the record of the original name.
                If DummyFile_GenByInput <> "" Then
                    ''表記との整合性から考えて、ここでダミーファイルを消す
                    Try
                        My.Computer.FileSystem.DeleteFile(DummyFile_GenByInput)
                        LogOperation.WriteLog("ファイル名を復元したため、リネーム記録用ダミーファイルを削除しました。""" & DummyFile_GenByInput & """", LogOperation.llc.HUGE)
                    Catch ex As Exception
                        LogOperation.WriteLog("Warning:リネーム記録用ダミーファイルの削除に失敗しました。""" & DummyFile_GenByInput & """", LogOperation.llc.SMALL)
                    End Try
                End If
            End If
        End If

        ' Done adds no extra line, only the final message below.
        Select Case ResultOfThisFunc
            Case Definitions.StatusOfFileOperation.Fault
                LogOperation.WriteLog("Error:一連の処理は完了できませんでした。", LogOperation.llc.SMALL)
            Case Definitions.StatusOfFileOperation.Warning
                LogOperation.WriteLog("Warning:一連の処理中に異常がありました。", LogOperation.llc.SMALL)
        End Select
        LogOperation.WriteLog("処理を終了します。", LogOperation.llc.MIDDLE)
        LogOperation.gLogData.HandlingOperation = ""

        Return ResultOfThisFunc

    End Function

    ''' <summary>
    ''' 指定された一連の処理の一部を行う
    ''' </summary>
    ''' <param name="phaseNum">処理段階</param>
    ''' <param name="ref_cfgsets">処理段階に応じた設定値(参照渡し)</param>
    ''' <param name="ref_subTextSets">置換文字列群(参照渡し)</param>
    ''' <param name="ref_interPhases">処理段階間の共有変数(参照渡し)</param>
    ''' <returns>処理が終了したか(完了、未完了、警告)</returns>
    Private Function OperatePhaseN(ByVal phaseNum As Integer, ByRef ref_cfgsets As Definitions.StructureConfigSets, ByRef ref_subTextSets As Definitions.StructureSubstituteTexts, ByRef ref_interPhases As Definitions.StructureInterPhaseValues) As Definitions.StatusOfFileOperation

        ' OperatePhaseN handles one phase in two optional steps: run the application if one is
        ' set, then search the phase directory for a single output if a search pattern is set. A
        ' phase with neither setting does nothing and returns Done.
        Dim temp_bl As Boolean
        Dim tempCommandString As String
        Dim tempTargetFilePath As String
        Dim temp_strArr As String()
        Dim tempStrArrInt As Integer
        Dim temp_str As String
        Dim ResultOfThisFunc As Definitions.StatusOfFileOperation
        Dim strPhaseName As String
        Dim strPhaseNumString As String

        temp_bl = False
        tempCommandString = ""
        tempTargetFilePath = ""
        ' The function returns only Done (at the end) or Fault (through early returns), never
        ' Warning.
        ResultOfThisFunc = Definitions.StatusOfFileOperation.Done

        ' The phase name uses a full-width digit for messages, and strPhaseNumString uses the
        ' plain digit "1" to "9" for setting names such as P1Dir.
        strPhaseName = "フェーズ" & StrConv(CStr(phaseNum + 1), VbStrConv.Wide, 0)
        strPhaseNumString = Format(phaseNum + 1, "0")

        If ref_cfgsets.PNApplication(phaseNum) <> "" Then
            '1)Applicationが指定されていればアプリケーションを実行し、DirにAppの出力を得る
            LogOperation.WriteLog(strPhaseName & "のアプリケーションの実行を試みます。", LogOperation.llc.MIDDLE)
            '1-1)DirがAppの操作対象となっているか確認する(無ければ作る)
            temp_bl = CheckAndMakeOutputDirectory(phaseNum, ref_cfgsets, ref_subTextSets, ref_interPhases, tempTargetFilePath)
            ' The directory is resolved and created before the application runs, so %PnDir% in the
            ' command line already names an existing absolute directory.
            If temp_bl = False Then
                LogOperation.WriteLog("Error:P" & strPhaseNumString & "Dirが存在しないか、作成できませんでした。""" & tempTargetFilePath & """", LogOperation.llc.SMALL)
                Return Definitions.StatusOfFileOperation.Fault
            End If

            '1-2)置換文字列を実変数に変換する
            '1-2-1)Application, 置換文字列から実変数への変換
            LogOperation.WriteLog("設定値 [P" & strPhaseNumString & "Application]=""" & ref_cfgsets.PNApplication(phaseNum) & """", LogOperation.llc.LARGE)
            ' Placeholders are expanded first. For example, "%P1Dir%\tool.exe" uses the resolved
            ' phase-1 directory, and the path is then made absolute with
            ' ChangeAbsolutePathByAddingThisAppsDir.
            tempTargetFilePath = CommonProcedure.SubstituteParametersInArguments(ref_cfgsets.PNApplication(phaseNum), ref_subTextSets)
            '1-2-2)Applicationのパス変換
            tempTargetFilePath = FileOperation.ChangeAbsolutePathByAddingThisAppsDir(tempTargetFilePath)

            If My.Computer.FileSystem.FileExists(tempTargetFilePath) = False Then
                LogOperation.WriteLog("Error:実行ファイルが見つかりません。[P" & strPhaseNumString & "Application]=""" & tempTargetFilePath & """", LogOperation.llc.SMALL)
                Return Definitions.StatusOfFileOperation.Fault
            End If

            ' CFG is ByRef, so the caller's CFG keeps the resolved executable path for this phase.
            ref_cfgsets.PNApplication(phaseNum) = tempTargetFilePath 'シェル実行前に実行可能ファイルのパスを修正する

            '1-2-3)Argumentsの置換文字列変換
            LogOperation.WriteLog("設定値 [P" & strPhaseNumString & "Arguments]='" & ref_cfgsets.PNArguments(phaseNum) & "'", LogOperation.llc.LARGE)
            temp_str = CommonProcedure.SubstituteParametersInArguments(ref_cfgsets.PNArguments(phaseNum), ref_subTextSets)

            ' Only the executable is quoted. The expanded arguments are appended as they are, e.g.
            ' "C:\tools\enc.exe" -i "%input%" after substitution, so the settings must quote any
            ' argument paths that contain spaces.
            tempCommandString = """" & ref_cfgsets.PNApplication(phaseNum) & """ " & temp_str
            LogOperation.WriteLog("シェル：" & tempCommandString, LogOperation.llc.LARGE)
            ' Only a return of -1 counts as failure. Any other value returned by
            ' ExecuteShellMethod lets the phase continue.
            tempStrArrInt = CommonProcedure.ExecuteShellMethod(tempCommandString, AppWinStyle.NormalFocus, True, -1)
            If tempStrArrInt = -1 Then
                LogOperation.WriteLog("Error:シェル実行中にエラーが発生しました。", LogOperation.llc.SMALL)
                Return Definitions.StatusOfFileOperation.Fault
            End If
        End If

        ' Without a search pattern, the phase's output placeholders are cleared but LatestOutput
        ' is left alone, so an earlier phase's output remains the latest.
        If ref_cfgsets.PNSearchPattern(phaseNum) = "" Then
            '2-1)SearchPatternが指定されていなければ出力ファイル操作はしない
            LogOperation.WriteLog("[P" & strPhaseNumString & "SearchPattern]が未設定の為、" & strPhaseName & "のファイル検索は行いません。", LogOperation.llc.LARGE)
            '出力文字指定は行わない
            ref_subTextSets.PNOutput(phaseNum) = ""
            ref_subTextSets.PNOutputName(phaseNum) = ""
            ref_subTextSets.PNOutputExt(phaseNum) = ""
            LogOperation.WriteLog("内部変数設定 %P" & strPhaseNumString & "Output%=""""", LogOperation.llc.LARGE)
            LogOperation.WriteLog("内部変数設定 %P" & strPhaseNumString & "OutputName%=""""", LogOperation.llc.LARGE)
            LogOperation.WriteLog("内部変数設定 %P" & strPhaseNumString & "OutputExt%=""""", LogOperation.llc.LARGE)
        Else
            ''2-1)Applicationが指定されていればアプリケーションの出力としてDirに生成されたとみなしてアプリケーションの出力を捜す
            '2-2)SearchPatternが指定されていればDirからファイルを操作する
            LogOperation.WriteLog(strPhaseName & "のファイル検索を試みます。", LogOperation.llc.MIDDLE)
            '1-1)DirがAppの操作対象となっているか確認する(無ければ作る)
            temp_bl = CheckAndMakeOutputDirectory(phaseNum, ref_cfgsets, ref_subTextSets, ref_interPhases, tempTargetFilePath)
            ' When the application step already ran, this is the second resolution for the phase.
            ' PNDir then already holds the directory path from the first call.
            If temp_bl = False Then
                LogOperation.WriteLog("Error:P" & strPhaseNumString & "Dirが存在しないか、作成できませんでした。""" & tempTargetFilePath & """", LogOperation.llc.SMALL)
                Return Definitions.StatusOfFileOperation.Fault
            End If
            LogOperation.WriteLog("設定値 [P" & strPhaseNumString & "SearchPattern]=""" & ref_cfgsets.PNSearchPattern(phaseNum) & """", LogOperation.llc.LARGE)
            ' For example, the pattern "%inputName%*.mkv" becomes "k3x9*.mkv" after a rename.
            tempTargetFilePath = CommonProcedure.SubstituteParametersInArguments(ref_cfgsets.PNSearchPattern(phaseNum), ref_subTextSets)

            ''この時点でDirの内容 および　SearchPatternの置換文字列は変換済み
            temp_strArr = Nothing
            ' searchFileMethod is only used in the log text below.
            Dim searchFileMethod As String
            ' The method name is compared case-insensitively. Any value other than Largest,
            ' including an empty one, falls through to the Single search.
            Select Case UCase(ref_cfgsets.PNSearchMethod(phaseNum))
                Case UCase("Largest")
                    searchFileMethod = "Largest"
                    ' tempCommandString is reused here to receive the found path. A True result
                    ' with an empty path leaves temp_strArr as Nothing, which is reported as "not
                    ' found" below.
                    temp_bl = FileOperation.GetFullPathOfLargestFileWithKey(ref_cfgsets.PNDir(phaseNum), tempTargetFilePath, tempCommandString)
                    If temp_bl = True And tempCommandString <> "" Then
                        ReDim temp_strArr(0)
                        temp_strArr(0) = tempCommandString
                    End If

                Case Else
                    searchFileMethod = "Single"
                    ' The Single method collects every top-level match in the directory. The count
                    ' check below then demands that there be exactly one.
                    temp_bl = FileOperation.GetFilesAsStringArray(ref_cfgsets.PNDir(phaseNum), FileIO.SearchOption.SearchTopLevelOnly, tempTargetFilePath, temp_strArr)
            End Select

            Dim tempForLogging As String = " 設定値 [P" & strPhaseNumString & "Dir]=""" & ref_cfgsets.PNDir(phaseNum) & """ [P" & strPhaseNumString & "SearchPattern]=""" & tempTargetFilePath & """  " & "[P" & strPhaseNumString & "SearchMethod]=" & searchFileMethod
            If temp_bl = False Then
                ''1)生成されるべきアプリケーションの出力が無いときはエラー
                LogOperation.WriteLog("Error:" & strPhaseName & "後の出力ファイル探査中に異常が発生しました。" & tempForLogging, LogOperation.llc.SMALL)
                Return Definitions.StatusOfFileOperation.Fault
            End If
            If IsNothing(temp_strArr) = True Then
                ''1)生成されるべきアプリケーションの出力が無いときはエラー
                LogOperation.WriteLog("Error:" & strPhaseName & "後の出力ファイルを見つけられません。" & tempForLogging, LogOperation.llc.SMALL)
                Return Definitions.StatusOfFileOperation.Fault
            End If
            ' Several candidates are a Fault rather than a guess. Every candidate path is logged
            ' so the pattern can be narrowed.
            If temp_strArr.Count > 1 Then
                ''1)生成されるべきアプリケーションの出力が複数の時もエラー
                LogOperation.WriteLog("Error:" & strPhaseName & "後の出力ファイルとして該当するファイルが複数あります。" & tempForLogging, LogOperation.llc.SMALL)
                For tempStrArrInt = 0 To temp_strArr.Count - 1
                    LogOperation.WriteLog("Error:該当ファイル " & tempStrArrInt + 1 & ":""" & temp_strArr(tempStrArrInt) & """", LogOperation.llc.SMALL)
                Next
                Return Definitions.StatusOfFileOperation.Fault
            End If

            '3)生成されたファイルは必ず %PnOutput% として次に引き継ぐ
            LogOperation.WriteLog(strPhaseName & "後の出力ファイルが特定できました。""" & temp_strArr(0) & """", LogOperation.llc.HUGE)
            ' Example: "D:\out\k3x9_enc.mkv" gives OutputName "k3x9_enc" and OutputExt ".mkv",
            ' which later phases can use as %PnOutput%, %PnOutputName% and %PnOutputExt%.
            ref_subTextSets.PNOutput(phaseNum) = temp_strArr(0)
            LogOperation.WriteLog("内部変数設定 %P" & strPhaseNumString & "Output%=""" & ref_subTextSets.PNOutput(phaseNum) & """", LogOperation.llc.LARGE)
            ref_subTextSets.PNOutputName(phaseNum) = System.IO.Path.GetFileNameWithoutExtension(temp_strArr(0))
            LogOperation.WriteLog("内部変数設定 %P" & strPhaseNumString & "OutputName%=""" & ref_subTextSets.PNOutputName(phaseNum) & """", LogOperation.llc.LARGE)
            ref_subTextSets.PNOutputExt(phaseNum) = System.IO.Path.GetExtension(temp_strArr(0))
            ' LatestOutput is set next. It becomes the file excluded from cleanup and the file
            ' renamed back to the original stem.
            LogOperation.WriteLog("内部変数設定 %P" & strPhaseNumString & "OutputExt%=""" & ref_subTextSets.PNOutputExt(phaseNum) & """", LogOperation.llc.LARGE)

            ''4)最新の内部作成ファイルの記録更新
            ref_interPhases.LatestOutput = temp_strArr(0)

        End If

        Return ResultOfThisFunc
    End Function

    ''' <summary>
    ''' 参照された文字列をOutputDirの絶対パスにして可能ならDirを作る
    ''' </summary>
    ''' <param name="PhaseNum">処理段階</param>
    ''' <param name="ref_cfgsets">処理段階に応じた設定値(参照渡し)</param>
    ''' <param name="ref_subTextSets">置換文字列群(参照渡し)</param>
    ''' <param name="ref_interPhases">処理段階間の共有変数(参照渡し)</param>
    ''' <param name="ref_CheckedDirectory">確認したディレクトリ(参照渡し)</param>
    ''' <returns>ディレクトリが存在するか作成できたか</returns>
    Private Function CheckAndMakeOutputDirectory(ByVal PhaseNum As Integer, ByRef ref_cfgsets As Definitions.StructureConfigSets, ByRef ref_subTextSets As Definitions.StructureSubstituteTexts, ByRef ref_interPhases As Definitions.StructureInterPhaseValues, ByRef ref_CheckedDirectory As String) As Boolean

        ' The directory is chosen in this order: the substituted PnDir setting; if that is empty,
        ' LatestDir from an earlier phase; and if that is also empty, the executable's name plus
        ' "_Temp". For example, Encoder.exe gives "Encoder_Temp".
        Dim tempString As String
        Dim tempDirectoryPath As String
        Dim strPhaseNumString As String

        strPhaseNumString = Format(PhaseNum + 1, "0")

        LogOperation.WriteLog("設定値 [P" & strPhaseNumString & "Dir]=""" & ref_cfgsets.PNDir(PhaseNum) & """", LogOperation.llc.LARGE)
        '2-1)Dirが指定されていなければ前段の最終出力が作成されているDirで処理をする
        tempString = CommonProcedure.SubstituteParametersInArguments(ref_cfgsets.PNDir(PhaseNum), ref_subTextSets)
        If tempString = "" Then
            tempString = ref_interPhases.LatestDir
        End If
        If tempString = "" Then
            ''初段の実行以外でLatestDirが ""にはまずない
            tempString = System.IO.Path.GetFileNameWithoutExtension(System.Reflection.Assembly.GetExecutingAssembly.Location) & "_Temp"
        End If
        ' The attempted path is stored before creation, so on failure the caller's error message
        ' shows the directory that could not be made.
        ref_CheckedDirectory = tempString
        ''ファイル操作を行うDirが存在するか否か。無ければ作る。
        tempDirectoryPath = FileOperation.CheckAndMakeDirectory(tempString)

        ' An empty result means the directory neither existed nor could be created, and both
        ' callers turn that into a Fault for the phase.
        If tempDirectoryPath = "" Then
            ''ディレクトリが無く存在もできないのであれば前に戻る
            Return False
        End If


        ' The resolved path differs from the raw setting whenever the setting held placeholders,
        ' was empty, or was not given in the form CheckAndMakeDirectory returns.
        If tempDirectoryPath <> ref_cfgsets.PNDir(PhaseNum) Then
            LogOperation.WriteLog("P" & strPhaseNumString & "Dir の内容が変更されました。", LogOperation.llc.LARGE)
        End If

        ' The resolved path is written to CFG (used by the search and the cleanup), to %PnDir% for
        ' substitution, and to LatestDir, which becomes the default for a later phase with no Dir
        ' set.
        ref_cfgsets.PNDir(PhaseNum) = tempDirectoryPath
        ref_subTextSets.PNDir(PhaseNum) = tempDirectoryPath
        ref_interPhases.LatestDir = tempDirectoryPath
        LogOperation.WriteLog("内部変数設定 %P" & strPhaseNumString & "Dir%=""" & ref_subTextSets.PNDir(PhaseNum) & """", LogOperation.llc.LARGE)

        ' On success the out parameter is updated from the attempted path to the resolved one.
        ref_CheckedDirectory = tempDirectoryPath

        Return True

    End Function

End Module
