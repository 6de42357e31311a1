''' <summary>
''' One test a job. Each starts the built program through its AutoEncoding launcher, as the README
''' does, in its own copy of the output folder, on files it makes, and reads what the run leaves.
''' </summary>
Public Class JobTests
    Inherits TempFolderTest

    ''' <summary>
    ''' The log is read back as Shift_JIS text.
    ''' </summary>
    Private Shared ReadOnly ShiftJis As Encoding = Encoding.GetEncoding("shift_jis")
    ''' <summary>
    ''' The program is copied into each test's own folder, so its log, queue and relative phase
    ''' folders such as p1 land there and no two tests share them.
    ''' </summary>
    Private ReadOnly AppDir As String = Path.Combine(Folder, "app")
    Private ReadOnly LogPath As String = Path.Combine(AppDir, "AutoEncoding_Log.txt")

    Public Sub New()
        ' The test build sits where the program's build has tests/bin in place of src/bin, so
        ' swapping that path segment finds the files to copy.
        Dim built As String = AppDomain.CurrentDomain.BaseDirectory.Replace("tests" & Path.DirectorySeparatorChar & "bin", "src" & Path.DirectorySeparatorChar & "bin")
        Directory.CreateDirectory(AppDir)
        For Each name As String In {"AutoEncoding", "AutoEncoding.exe", "AutoEncoding.exe.config", "AutoEncoding.cfg"}
            File.Copy(Path.Combine(built, name), Path.Combine(AppDir, name))
        Next
    End Sub

    ''' <summary>Settings whose one phase copies the input into the folder copyTo and finds the copy.</summary>
    Private Function CopySettings(name As String, copyTo As String, ParamArray more() As String) As String
        ' Each section header is followed by its value on the next line; the quotes in the
        ' arguments keep paths with spaces whole, and the pairs in more come after the P1 block,
        ' letting callers add P2 or option sections.
        Return MakeFile(name, {"[P1Application]", "/bin/cp", "[P1Dir]", copyTo, "[P1Arguments]", """%Input%"" ""%P1Dir%""", "[P1SearchPattern]", "%InputName%%InputExt%"}.Concat(more).ToArray())
    End Function

    Private Function Start(ParamArray args() As String) As Process
        ' AutoEncoding.exe goes first, then every test argument wrapped in quotes and joined by
        ' spaces: {"-input", "/a b"} becomes AutoEncoding.exe "-input" "/a b".
        Dim info As New ProcessStartInfo(Path.Combine(AppDir, "AutoEncoding"), "AutoEncoding.exe """ & String.Join(""" """, args) & """")
        info.WorkingDirectory = AppDir
        ' Redirecting standard output requires UseShellExecute to be False.
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Return Process.Start(info)
    End Function

    ''' <summary>Runs the program to its end and returns what it added to the log.</summary>
    Private Function Run(ParamArray args() As String) As String
        ' The log grows across runs, so its length in bytes before this run marks where the new
        ' text starts.
        Dim logged As Integer = If(File.Exists(LogPath), CInt(New FileInfo(LogPath).Length), 0)
        Using program As Process = Start(args)
            ' Draining standard output before waiting keeps the child from stalling on a full
            ' pipe.
            program.StandardOutput.ReadToEnd()
            program.WaitForExit()
        End Using
        Dim bytes() As Byte = File.ReadAllBytes(LogPath)
        ' The offset was taken in bytes, so slicing the bytes before decoding yields exactly what
        ' this run appended.
        Return ShiftJis.GetString(bytes, logged, bytes.Length - logged)
    End Function

    Private Function FilesIn(dir As String) As String()
        ' File names only, sorted ordinally so assertions do not depend on the order the file
        ' system lists them in.
        Return Directory.GetFiles(dir).Select(Function(file) Path.GetFileName(file)).OrderBy(Function(name) name, StringComparer.Ordinal).ToArray()
    End Function

    <Fact>
    Public Sub SingleRunHandsFirstOutputAndParamToSecondPhase()
        Dim input As String = MakeFile("movie.txt", "frames")
        Dim final As String = Path.Combine(Folder, "p2")
        ' Phase 2 copies phase 1's output into P2Dir under a name built from %P1OutputName% and
        ' %Param1%, so movie with hq becomes movie_hq.out.
        Dim log As String = Run("-input", input, "-param1", "hq", "-settings", CopySettings("two.cfg", "p1",
            "[P2Application]", "/bin/cp", "[P2Dir]", final, "[P2Arguments]", """%P1Output%"" ""%P2Dir%/%P1OutputName%_%Param1%.out""", "[P2SearchPattern]", "*.out"))

        ' The relative P1Dir p1 resolves against the working folder AppDir.
        Assert.True(File.Exists(Path.Combine(AppDir, "p1", "movie.txt")))
        Assert.Equal({"frames"}, File.ReadAllLines(Path.Combine(final, "movie_hq.out")))
        Assert.DoesNotContain("Error", log)
    End Sub

    <Fact>
    Public Sub SearchMethodLargestPicksLargestAndSingleWantsExactlyOneMatch()
        Dim input As String = MakeFile("clip.txt")
        Dim found As String = Directory.CreateDirectory(Path.Combine(Folder, "found")).FullName
        Dim picked As String = Path.Combine(Folder, "picked")
        File.WriteAllText(Path.Combine(found, "clip_a.bin"), "1")
        File.WriteAllText(Path.Combine(found, "clip_b.bin"), "12345")
        File.WriteAllText(Path.Combine(found, "clip_c.bin"), "12")
        ' Phase 1 has no application here and only searches the prepared folder; phase 2 copies
        ' whatever was found to picked.
        Dim search = Function(pattern As String, method As String) MakeFile(method & ".cfg", "[P1Dir]", found, "[P1SearchPattern]", pattern, "[P1SearchMethod]", method,
            "[P2Application]", "/bin/cp", "[P2Arguments]", """%P1Output%"" """ & picked & """")

        ' largest chooses clip_b.bin, 5 bytes against 1 and 2; the method is spelt in lower case
        ' here and capitalised below.
        Run("-input", input, "-settings", search("%InputName%_*", "largest"))
        Assert.Equal("12345", File.ReadAllText(picked))
        File.Delete(picked)

        ' Single refuses three matches and also refuses none; in both cases phase 2 never starts,
        ' so picked is not recreated.
        Dim log As String = Run("-input", input, "-settings", search("%InputName%_*", "Single"))
        Assert.Contains("該当するファイルが複数あります", log)
        Assert.DoesNotContain("フェーズ２", log)
        log = Run("-input", input, "-settings", search("none_*", "Single"))
        Assert.Contains("出力ファイルを見つけられません", log)
        Assert.DoesNotContain("フェーズ２", log)
        Assert.False(File.Exists(picked))
    End Sub

    <Fact>
    Public Sub RenameInputFileHidesTheNameDuringPhasesAndRestoresIt()
        Dim input As String = MakeFile("show.txt")
        ' ls lists the input's folder while phase 1 runs, so the listing shows the name the input
        ' had at that moment.
        Run("-input", input, "-settings", MakeFile("rename.cfg", "[RenameInputFile]", "yes", "[P1Application]", "/bin/sh", "[P1Dir]", "p1",
            "[P1Arguments]", "-c ""ls '%InputDir%' > '%P1Dir%/%InputName%.lst'""", "[P1SearchPattern]", "%InputName%.lst"))

        Dim seen() As String = File.ReadAllLines(Path.Combine(AppDir, "p1", "show.lst"))
        Assert.DoesNotContain("show.txt", seen)
        Assert.Contains(seen, Function(name) name.EndsWith(" from [show.txt].dummy"))
        ' After the run only the settings file and the original name remain, so the dummy name was
        ' turned back and nothing else was left.
        Assert.Equal({"rename.cfg", "show.txt"}, FilesIn(Folder))
    End Sub

    <Fact>
    Public Sub DeleteTemporalFilesRemovesFilesNamedAfterTheInputButKeepsTheOutput()
        Dim input As String = MakeFile("ep.txt")
        Dim phaseDir As String = Directory.CreateDirectory(Path.Combine(Folder, "p1")).FullName
        ' ep_part.tmp starts with the input's name and is removed; other.txt does not and is kept.
        File.WriteAllText(Path.Combine(phaseDir, "ep_part.tmp"), "")
        File.WriteAllText(Path.Combine(phaseDir, "other.txt"), "")
        Run("-input", input, "-settings", CopySettings("clean.cfg", phaseDir, "[P1DeleteTemporalFiles]", "yes"))

        ' ep.txt here is the phase output copied by cp, and it survives the cleanup.
        Assert.Equal({"ep.txt", "other.txt"}, FilesIn(phaseDir))

        ' A relative -input is taken from the current folder and kept when a phase cleans that folder.
        Run("-input", Path.Combine("..", "ep.txt"), "-settings", MakeFile("beside.cfg", "[P1Application]", "/bin/cp", "[P1Dir]", Folder,
            "[P1Arguments]", """%Input%"" ""%P1Dir%/%InputName%_out.txt""", "[P1SearchPattern]", "%InputName%_out.txt", "[P1DeleteTemporalFiles]", "yes"))
        ' Folder is both the cleaned phase folder and the input's own folder, and ep.txt matches
        ' the input's name, so its survival shows the input is spared.
        Assert.True(File.Exists(input))
    End Sub

    <Fact>
    Public Sub WithoutSettingsTheShippedSettingsFileIsUsed()
        ' Without -settings the copy lands in Output under AppDir.
        Run("-input", MakeFile("plain.txt", "shipped"))

        Assert.Equal({"shipped"}, File.ReadAllLines(Path.Combine(AppDir, "Output", "plain.txt")))
    End Sub

    <Fact>
    Public Sub QueueRecordsJobsThenRunsThemAndMarksFailures()
        Dim good As String = MakeFile("good.txt")
        Dim bad As String = MakeFile("bad.txt")
        Dim copied As String = Path.Combine(Folder, "out")
        Dim okSettings As String = CopySettings("ok.cfg", copied)
        ' fail.cfg makes the copy in phase 1, then looks for a phase 2 output named nothing in the
        ' same folder, which never appears, so the job fails after its copy exists.
        Dim failSettings As String = CopySettings("fail.cfg", copied, "[P2Dir]", copied, "[P2SearchPattern]", "nothing")
        Dim queue As String = Path.Combine(AppDir, "AutoEncoding_Queue.txt")

        ' With -quit, -queue only records the job in the queue file and exits; -quit counts before
        ' or after the other commands.
        Run("-queue", "-quit", "-input", good, "-settings", okSettings)
        Run("-queue", "-logvolume", "HUGE", "-input", bad, "-settings", failSettings, "-quit")
        ' -logvolume is not kept; each queue line holds just -input and -settings, comma
        ' delimited.
        Assert.Equal({"-input," & good & ",-settings," & okSettings, "-input," & bad & ",-settings," & failSettings}, File.ReadAllLines(queue))
        Assert.False(Directory.Exists(copied))

        ' A bare -queue runs every recorded job: both copies appear, the good job is dropped and
        ' the failed one stays, prefixed with ErrorOccurred.
        Run("-queue")
        Assert.Equal({"bad.txt", "good.txt"}, FilesIn(copied))
        Assert.Equal({"ErrorOccurred,-input," & bad & ",-settings," & failSettings}, File.ReadAllLines(queue))

        File.Delete(Path.Combine(copied, "bad.txt"))
        ' A job marked ErrorOccurred is skipped on later runs and stays queued, so bad.txt is not
        ' copied again.
        Dim log As String = Run("-queue", "-logvolume", "HUGE")
        Assert.Contains("１番目の処理内容はエラーの発生が記録されている為、処理は行いません。", log)
        Assert.Equal({"good.txt"}, FilesIn(copied))

        ' A phase that clears the queue by hand leaves it shorter than the running copy counted; the job added meanwhile stays.
        Run("-queue", "-input", good, "-settings", MakeFile("edit.cfg", "[P1Application]", "/bin/sh", "[P1Arguments]", "-c ""sed -i 1,2d AutoEncoding_Queue.txt; echo -input,late >> AutoEncoding_Queue.txt"""))
        ' sed deletes the ErrorOccurred line and this run's own job, then appends a new line;
        ' removing the finished job afterwards still keeps -input,late.
        Assert.Equal({"-input,late"}, File.ReadAllLines(queue))
    End Sub

    <Fact>
    Public Sub SecondQueueLaunchRecordsItsJobForTheRunningOne()
        Dim first As String = MakeFile("first.txt")
        Dim second As String = MakeFile("second.txt")
        Dim copied As String = Path.Combine(Folder, "out")
        ' Phase 2 sleeps 3 seconds, keeping the first process alive while the second launch
        ' happens.
        Dim slow As String = CopySettings("slow.cfg", copied, "[P2Application]", "/bin/sleep", "[P2Arguments]", "3")

        Using running As Process = Start("-queue", "-input", first, "-settings", slow)
            Dim waited As Integer = 0
            ' The log is polled every 50 ms, at most about 200 times, until phase two has begun,
            ' so the second launch meets a process that is still running.
            Do Until File.Exists(LogPath) AndAlso ShiftJis.GetString(File.ReadAllBytes(LogPath)).Contains("フェーズ２") OrElse waited > 200
                Threading.Thread.Sleep(50)
                waited += 1
            Loop
            Dim log As String = Run("-queue", "-input", second, "-settings", slow)
            ' The second launch notices the running process, logs the duplicate start and exits
            ' without copying, while the first keeps running.
            Assert.Contains("二重起動を検知したため、このプロセスを終了します。", log)
            Assert.False(running.HasExited)
            Assert.False(File.Exists(Path.Combine(copied, "second.txt")))
            running.StandardOutput.ReadToEnd()
            running.WaitForExit()
        End Using
        ' The first process then ran the job the second one left in the queue and emptied the
        ' queue.
        Assert.Equal({"first.txt", "second.txt"}, FilesIn(copied))
        Assert.Empty(File.ReadAllLines(Path.Combine(AppDir, "AutoEncoding_Queue.txt")))
    End Sub

    <Fact>
    Public Sub TimeToWaitOutsideTheDayEndsTheRunBeforeAnyPhase()
        ' An hour of 25 is refused while the commands are read, so the run ends before Output is
        ' created.
        Dim log As String = Run("-input", MakeFile("late.txt"), "-timetowait", "3,25")

        Assert.Contains("Error:-TimeToWaitコマンドの値が異常です。", log)
        Assert.False(Directory.Exists(Path.Combine(AppDir, "Output")))
    End Sub

    <Fact>
    Public Sub LogVolumeChoosesHowMuchIsLogged()
        Dim input As String = MakeFile("vol.txt")

        Dim log As String = Run("-input", input, "-logvolume", "none")
        ' With none only the start and end lines are logged; each line is cut after its first []
        ' so whatever precedes it is ignored.
        Assert.Equal({"プログラムを開始しました。", "プログラムを終了します。"}, log.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(line) line.Substring(line.IndexOf("[]") + 2).Trim()))
        log = Run("-input", input, "-logvolume", "HUGE")
        Assert.Contains("コマンド読み込み。 -input=""" & input & """", log)
        ' LOUD logs file processing but neither the command lines nor the log-level line that HUGE
        ' shows.
        log = Run("-input", input, "-logvolume", "LOUD")
        Assert.Contains("ファイル処理を開始します。", log)
        Assert.DoesNotContain("コマンド読み込み", log)
        Assert.DoesNotContain("ログの記録レベルを設定しました", log)
    End Sub

    <Fact>
    Public Sub MistakesEndTheRunWithTheirErrorBeforeAnyPhase()
        Dim input As String = MakeFile("oops.txt")
        Dim mistakes As New Dictionary(Of String(), String) From {
            {{"-input", input, "-colour", "red"}, "解釈できないコマンド ""-colour"""},
            {{"-settings", input, "-input"}, "コマンドに続く引数が指定されていません。 -input"},
            {{"-input", input, "-settings", Path.Combine(Folder, "missing.cfg")}, "設定ファイルが見つかりませんでした。"},
            {{"-input", input, "-settings", CopySettings("section.cfg", "p1", "' comment", "[P1Colour]", "red")}, "設定ファイルの10行目で解釈ができないコマンドが見つかりました。""[P1Colour]"""},
            {{"-input", input, "-settings", CopySettings("variable.cfg", "p1 %Bogus%")}, "設定ファイルの4行目で解釈ができないコマンドが見つかりました。""%Bogus%"""},
            {{"-input", input, "-settings", CopySettings("rename.cfg", "p1", "[RenameInputFile]", "maybe")}, "[RenameInputFile]の値が異常です。""maybe"""}}

        For Each mistake As KeyValuePair(Of String(), String) In mistakes
            Dim log As String = Run(mistake.Key)
            Assert.Contains(mistake.Value, log)
            Assert.DoesNotContain("フェーズ", log)
        Next
        ' None of the mistaken runs created Output or p1.
        Assert.False(Directory.Exists(Path.Combine(AppDir, "Output")))
        Assert.False(Directory.Exists(Path.Combine(AppDir, "p1")))
    End Sub
End Class
