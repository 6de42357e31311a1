''' <summary>
''' Pins down the behaviour of the shared string, array and time helpers by feeding each one fixed
''' inputs and comparing exact outputs, including the empty, past-the-end and unpaired cases. No
''' test touches files or depends on another, though the hour check reads the clock.
''' </summary>
Public Class CommonProcedureTests

    <Fact>
    Public Sub SubstitutionReplacesEveryVariableInAnyCase()
        Dim texts As New Definitions.StructureSubstituteTexts
        ' Initalize is called before any field is set; the PN arrays are indexed from zero, so
        ' PNDir(8) answers %P9Dir% and index 0 answers every %P1…% name.
        texts.Initalize()
        texts.Input = "/v/a.mp4"
        texts.InputDir = "/v"
        texts.InputName = "a"
        texts.InputExt = ".mp4"
        texts.Param1 = "one"
        texts.Param5 = "five"
        texts.PNDir(8) = "/d9"
        texts.PNOutput(0) = "/o/b.avi"
        texts.PNOutputName(0) = "b"
        texts.PNOutputExt(0) = ".avi"

        ' Names match in any case (%INPUT%, %param5%, %p1outputext%), quotes written around a name
        ' are kept, and an unknown name such as %Other% stays as it is rather than being emptied.
        Assert.Equal("""/v/a.mp4"" /v a .mp4 one five /d9 /o/b.avi b .avi %Other%",
                     CommonProcedure.SubstituteParametersInArguments("""%INPUT%"" %inputdir% %InputName% %InputExt% %Param1% %param5% %P9Dir% %P1Output% %P1OutputName% %p1outputext% %Other%", texts))
    End Sub

    <Fact>
    Public Sub DelimitedTextRoundTripsQuotesAndDelimiters()
        Dim fields() As String = {"-input", "/v/a,b.mp4", "say ""hi""", ""}
        Dim line As String = CommonProcedure.MakeDelimitedText(fields, ",")

        ' Only the field holding the delimiter and the field holding quotes get wrapped, inner
        ' quotes are doubled, and the empty last field leaves a trailing comma.
        Assert.Equal("-input,""/v/a,b.mp4"",""say """"hi"""""",", line)
        Assert.Equal(fields, CommonProcedure.ReadDelimitedText(line, ","))
        ' An empty line reads back as one empty field, not as an empty array.
        Assert.Equal({""}, CommonProcedure.ReadDelimitedText("", ","))
    End Sub

    <Fact>
    Public Sub InsertToArrayTakesEveryPositionFromFirstToPastLast()
        Dim source() As String = {"a", "b"}

        Assert.Equal({"x", "a", "b"}, CommonProcedure.InsertToArrayOfString(source, 0, "x"))
        Assert.Equal({"a", "x", "b"}, CommonProcedure.InsertToArrayOfString(source, 1, "x"))
        Assert.Equal({"a", "b", "x"}, CommonProcedure.InsertToArrayOfString(source, 2, "x"))
        ' Position 3 is past the end of a two-element array, so the very same source array comes
        ' back instead of a new one.
        Assert.Same(source, CommonProcedure.InsertToArrayOfString(source, 3, "x"))
    End Sub

    <Fact>
    Public Sub QuotesAreStrippedOnlyInPairs()
        ' Quotes go one pair at a time from both ends: both pairs around a are removed, while a
        ' lone leading quote, or a single quote character, has no partner and stays.
        Assert.Equal("a", CommonProcedure.DeleteDoubleQuotationsAtBothEnds("""""a"""""))
        Assert.Equal("", CommonProcedure.DeleteDoubleQuotationsAtBothEnds(""""""))
        Assert.Equal("""a", CommonProcedure.DeleteDoubleQuotationsAtBothEnds("""a"))
        Assert.Equal("""", CommonProcedure.DeleteDoubleQuotationsAtBothEnds(""""))
    End Sub

    <Fact>
    Public Sub WaitingHoursMatchTheHourNow()
        Dim hourNow As Integer = Hour(Now)

        ' No hours never match; entries are comma separated, and a non-numeric entry such as x
        ' does not stop a later one from matching.
        Assert.False(CommonProcedure.IsItSameTimeAsAugments(""))
        Assert.True(CommonProcedure.IsItSameTimeAsAugments("x," & hourNow))
        ' An hour past 23 still matches its hour of the day: at 5 o'clock, 29 counts as 5.
        Assert.True(CommonProcedure.IsItSameTimeAsAugments(CStr(hourNow + 24)))
        Assert.False(CommonProcedure.IsItSameTimeAsAugments(CStr((hourNow + 1) Mod 24)))
    End Sub
End Class
