''' <summary>
''' Declares the shared data shapes: a file-operation status code, command-line values,
''' configuration with per-component settings, the placeholder values used by
''' SubstituteParametersInArguments, and a pair of latest output and directory strings. Each
''' structure has an Initalize method that sets every string to "" and sizes each per-component
''' array to nine entries, index 0 for component P1 through 8 for P9. Until Initalize runs, the
''' string fields and arrays of a structure are Nothing, so array reads fail and the arrays cannot
''' be indexed.
''' </summary>
Module Definitions

    ''' <summary>
    ''' Values start at 1, so an unassigned Integer 0 matches no named status.
    ''' </summary>
    Public Enum StatusOfFileOperation As Integer
        Done = 1
        Fault = 2
        Warning = 3
    End Enum

    ''' <summary>
    ''' All values are kept as text, even TimeToWait and LogVolume, so they still need parsing
    ''' before numeric use.
    ''' </summary>
    Public Structure StructureArgumentsFromCommandLine
        '- standard arguments from command line
        Public Input As String
        Public Settings As String
        Public Param1 As String
        Public Param2 As String
        Public Param3 As String
        Public Param4 As String
        Public Param5 As String
        Public LogVolume As String
        Public Queue As String
        Public Quit As String
        Public TimeToWait As String
        '- initialize
        Public Sub Initalize()
            ' Setting every field to "" lets later comparisons such as = "" behave the same as for
            ' a value given empty.
            Input = ""
            Settings = ""
            Param1 = ""
            Param2 = ""
            Param3 = ""
            Param4 = ""
            Param5 = ""
            LogVolume = ""
            Queue = ""
            Quit = ""
            TimeToWait = ""
        End Sub
    End Structure

    ''' <summary>
    ''' The PN arrays are parallel: the same index in each array describes the same component.
    ''' </summary>
    Public Structure StructureConfigSets
        '- standard arguments from command line
        Public Input As String
        Public Settings As String
        Public Param1 As String
        Public Param2 As String
        Public Param3 As String
        Public Param4 As String
        Public Param5 As String
        Public RenameInputFile As String  ' not depend on an order in the excecution process
        '- for 9 compoments
        Public PNApplication() As String  'P1A ～P9A : path names for application
        Public PNDir() As String    'P1D ～P9D : path names for working directory
        Public PNArguments() As String  'P1R ～P9R : path names for arguments
        Public PNSearchPattern() As String  'P1U ～P9U : search pattern for output file
        Public PNSearchMethod() As String   'P1T ～P9T : search method for output file
        Public PNDeleteTemporalFiles() As String    'P1E ～P9E : temporal files to be deleted
        '- initialize
        Public Sub Initalize()
            ' ReDim (8) makes nine slots, but they start as Nothing, which is why the loop below
            ' fills them with "".
            ReDim PNApplication(8)
            ReDim PNDir(8)
            ReDim PNArguments(8)
            ReDim PNSearchPattern(8)
            ReDim PNSearchMethod(8)
            ReDim PNDeleteTemporalFiles(8)
            Input = ""
            Settings = ""
            Param1 = ""
            Param2 = ""
            Param3 = ""
            Param4 = ""
            Param5 = ""
            RenameInputFile = ""
            For index As Integer = 0 To 8
                PNApplication(index) = ""
                PNDir(index) = ""
                PNArguments(index) = ""
                PNSearchPattern(index) = ""
                PNSearchMethod(index) = ""
                PNDeleteTemporalFiles(index) = ""
            Next
        End Sub
    End Structure

    ''' <summary>
    ''' Supplies the values for SubstituteParametersInArguments: the single fields fill %Input%,
    ''' %InputDir%, %InputName%, %InputExt% and %Param1% to %Param5%, and entry k of each array
    ''' fills the placeholder for component k+1.
    ''' </summary>
    Public Structure StructureSubstituteTexts
        Public Input As String
        Public InputDir As String
        Public InputName As String
        Public InputExt As String
        Public Param1 As String
        Public Param2 As String
        Public Param3 As String
        Public Param4 As String
        Public Param5 As String
        Public PNDir() As String
        Public PNOutput() As String
        Public PNOutputName() As String
        Public PNOutputExt() As String
        '- initialize
        Public Sub Initalize()
            ' SubstituteParametersInArguments reads all nine entries of each array, so this must
            ' run before the structure is passed there.
            ReDim PNDir(8)
            ReDim PNOutput(8)
            ReDim PNOutputName(8)
            ReDim PNOutputExt(8)
            Input = ""
            InputDir = ""
            InputName = ""
            InputExt = ""
            Param1 = ""
            Param2 = ""
            Param3 = ""
            Param4 = ""
            Param5 = ""
            For index As Integer = 0 To 8
                PNDir(index) = ""
                PNOutput(index) = ""
                PNOutputName(index) = ""
                PNOutputExt(index) = ""
            Next
        End Sub
    End Structure

    Public Structure StructureInterPhaseValues
        Public LatestOutput As String
        Public LatestDir As String
        Public Sub Initalize()
            ' Both fields start as "" so a check for an empty value needs no separate test for
            ' Nothing.
            LatestOutput = ""
            LatestDir = ""
        End Sub
    End Structure

End Module
