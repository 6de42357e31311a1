''' <summary>
''' Tests of ArgumentsAndSettings that cover reading command-line options, cutting a queue line down
''' to its file options, checking settings-file syntax, storing settings under their sections,
''' validating setting values and checking the hours for waiting. Settings cases are given as lines
''' through SettingsFile, and the returned path goes to the function under test. Where one test
''' reuses a structure, it calls Initalize between cases so that values from one case do not carry
''' into the next.
''' </summary>
Public Class ArgumentsAndSettingsTests
    Inherits TempFolderTest

    ''' <summary>
    ''' The lines go to MakeFile under the fixed name "test.cfg", so each call in a test uses that
    ''' same name.
    ''' </summary>
    Private Function SettingsFile(ParamArray lines() As String) As String
        Return MakeFile("test.cfg", lines)
    End Function

    <Fact>
    Public Sub ArgumentsAreReadInAnyCaseAndEveryMistakeIsFlagged()
        Dim args As New Definitions.StructureArgumentsFromCommandLine
        args.Initalize()
        ' Option names match in any letter case. -queue and -quit take no value and are stored as
        ' "true", while values such as "1,2" and "huge" are kept exactly as typed.
        Assert.True(ArgumentsAndSettings.ReadArgumentsFromCommandLine({"-INPUT", "a.mp4", "-Settings", "s.cfg", "-param5", "five", "-queue", "-Quit", "-timetowait", "1,2", "-logvolume", "huge"}, args))
        Assert.Equal({"a.mp4", "s.cfg", "five", "true", "true", "1,2", "huge"}, {args.Input, args.Settings, args.Param5, args.Queue, args.Quit, args.TimeToWait, args.LogVolume})

        ' A value that starts with a dash is read as the next option, and an unknown option does not stop the parsing.
        args.Initalize()
        Assert.False(ArgumentsAndSettings.ReadArgumentsFromCommandLine({"-param1", "-input", "b.mp4", "-what", "-param2", "two"}, args))
        Assert.Equal({"", "b.mp4", "two"}, {args.Param1, args.Input, args.Param2})
        ' A value option at the very end, with nothing after it, fails the read.
        Assert.False(ArgumentsAndSettings.ReadArgumentsFromCommandLine({"-queue", "-param3"}, args))
        Assert.False(ArgumentsAndSettings.ReadArgumentsFromCommandLine(Nothing, args))
        ' Nothing fails the read, but an empty array passes.
        Assert.True(ArgumentsAndSettings.ReadArgumentsFromCommandLine({}, args))
    End Sub

    <Fact>
    Public Sub QueueLineKeepsOnlyTheFileOptionsInTheirOrder()
        ' Only -input, -param and -settings pairs are kept, with their own spelling and in their
        ' order. -queue, -quit, -logvolume and -timetowait are dropped together with their values.
        Assert.Equal({"-Input", "a.mp4", "-param2", "x", "-settings", "s.cfg"},
                     ArgumentsAndSettings.GetCommandsFileEncodingRelatedOnly({"-queue", "-Input", "a.mp4", "-logvolume", "HUGE", "-param2", "x", "-timetowait", "3", "-settings", "s.cfg", "-quit"}))
        ' When no file option is left, the result is Nothing rather than an empty array.
        Assert.Null(ArgumentsAndSettings.GetCommandsFileEncodingRelatedOnly({"-queue", "-quit"}))
        Assert.Null(ArgumentsAndSettings.GetCommandsFileEncodingRelatedOnly(Nothing))
        Assert.Null(ArgumentsAndSettings.GetCommandsFileEncodingRelatedOnly({}))
        Assert.Equal({"-input", "a.mp4", "-param1"}, ArgumentsAndSettings.GetCommandsFileEncodingRelatedOnly({"-input", "a.mp4", "-param1"}))
    End Sub

    <Fact>
    Public Sub SyntaxCheckKnowsEverySectionAndVariableAndSkipsComments()
        ' A line that starts with an apostrophe is skipped even if it names an unknown variable.
        ' Section and variable names match in any case for phases 1 to 9.
        Assert.True(ArgumentsAndSettings.CheckSyntaxOfSettings(SettingsFile("' %Comment% [Any]", "", "[RenameInputFile]", "no", "[p9application]", "[P5Dir]", "[P1SearchPattern]", "[P2SearchMethod]", "[P3DeleteTemporalFiles]",
            "[P9Arguments]", """%Input%"" %InputDir% %inputname% %InputExt% %Param1% %Param5% %P9Dir% %P1Output% %P2OutputName% %P3OutputExt%")))
        Assert.False(ArgumentsAndSettings.CheckSyntaxOfSettings(SettingsFile("[P1Arguments]", "%Param6%")))
        Assert.False(ArgumentsAndSettings.CheckSyntaxOfSettings(SettingsFile("[P0Dir]", "x")))
        ' %P1Folder% fails because no such variable exists.
        Assert.False(ArgumentsAndSettings.CheckSyntaxOfSettings(SettingsFile("[P1Dir]", "%P1Folder%")))
    End Sub

    <Fact>
    Public Sub SettingsAreStoredUnderTheirSectionsAndStrayLinesFail()
        Dim cfg As New Definitions.StructureConfigSets
        cfg.Initalize()
        ' Surrounding spaces and outer quotes are stripped from a value, but inner quotes stay.
        ' When a section has two value lines, the later one ("second") is kept.
        Assert.True(ArgumentsAndSettings.ReadSettings(SettingsFile("' comment", "", "[RenameInputFile]", """yes""", "[P9Application]", """/bin/cp""", "[P9Dir]", "  out  ",
            "[P9Arguments]", """%Input%"" x", "[p3searchpattern]", "*.mkv", "[P3SearchMethod]", "Largest", "[P3DeleteTemporalFiles]", "yes", "[P3Dir]", "first", "second"), cfg))
        ' Phase N is stored at index N-1, so P9 is index 8.
        Assert.Equal({"yes", "/bin/cp", "out", """%Input%"" x"}, {cfg.RenameInputFile, cfg.PNApplication(8), cfg.PNDir(8), cfg.PNArguments(8)})
        Assert.Equal({"*.mkv", "Largest", "yes", "second"}, {cfg.PNSearchPattern(2), cfg.PNSearchMethod(2), cfg.PNDeleteTemporalFiles(2), cfg.PNDir(2)})

        ' A value before any section, or under an unknown one, fails the read, which still goes on.
        cfg.Initalize()
        Assert.False(ArgumentsAndSettings.ReadSettings(SettingsFile("orphan", "[P1Dir]", "d"), cfg))
        Assert.Equal("d", cfg.PNDir(0))
        Assert.False(ArgumentsAndSettings.ReadSettings(SettingsFile("[P1Colour]", "red"), cfg))
    End Sub

    <Fact>
    Public Sub SettingsCheckRefusesBadValuesInEveryPhase()
        Dim cfg As New Definitions.StructureConfigSets
        cfg.Initalize()
        cfg.RenameInputFile = "YES"
        cfg.PNSearchMethod(0) = "largest"
        cfg.PNSearchMethod(8) = "Single"
        cfg.PNDeleteTemporalFiles(8) = "No"
        ' Values match in any case, so "largest" and "YES" pass.
        Assert.True(ArgumentsAndSettings.CheckSettings(cfg))

        For phase As Integer = 0 To 8
            cfg.Initalize()
            cfg.PNSearchMethod(phase) = "biggest"
            Assert.False(ArgumentsAndSettings.CheckSettings(cfg))
            cfg.Initalize()
            cfg.PNDeleteTemporalFiles(phase) = "sometimes"
            Assert.False(ArgumentsAndSettings.CheckSettings(cfg))
        Next
        cfg.Initalize()
        cfg.RenameInputFile = "maybe"
        Assert.False(ArgumentsAndSettings.CheckSettings(cfg))
    End Sub

    <Fact>
    Public Sub TimeToWaitTakesHoursFromZeroToTwentyFour()
        ' An empty setting passes. Hours are comma-separated from 0 to 24, and a non-number, an
        ' out-of-range hour or a trailing comma fails.
        Assert.True(ArgumentsAndSettings.CheckTimeToWaitSetting(""))
        Assert.True(ArgumentsAndSettings.CheckTimeToWaitSetting("0,12,24"))
        For Each bad As String In {"25", "-1", "3,x", "3,"}
            Assert.False(ArgumentsAndSettings.CheckTimeToWaitSetting(bad))
        Next
    End Sub
End Class
