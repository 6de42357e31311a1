''' <summary>
''' Formats a message with the current time, the process id and gLogData.HandlingOperation. It
''' appends the message to gLogData.LogFileFullPath through WriteOneLineSeveralTimes and echoes it
''' to the console. gLogData is shared state that must be filled first.
''' </summary>
Module LogOperation

    'ログファイル書き込みサブルーチン
    Public gLogData As StructureLogData
    Public Sub WriteLog(ByVal contents As String, Optional ByVal outputLevel As llc = llc.MIDDLE)

        ' Smaller llc values rank higher. With OutputVolume MIDDLE, NONE, SMALL and MIDDLE
        ' messages are written and LARGE is dropped.
        If gLogData.OutputVolume < outputLevel Then
            Return
        End If

        Dim wstr As String
        wstr = Format(Now, "[yyyy/MM/dd HH:mm:ss]") &
            Format(System.Diagnostics.Process.GetCurrentProcess.Id, "[0]") &
            "[" & (gLogData.HandlingOperation) & "]" & contents

        Dim wRet As Boolean
        wRet = WriteOneLineSeveralTimes(gLogData.LogFileFullPath, wstr, True, 3, 500)

        Console.WriteLine(wstr)

        If False = wRet Then
            Console.WriteLine("Warning:ログファイルの書き込みに失敗しました。" &
                              "内容：" & wstr)
        End If

    End Sub


    Public Enum llc
        'LOG LEVEL COMFIGURATION
        NONE = 1
        SMALL = 2
        MIDDLE = 3
        LARGE = 4
        HUGE = 5
    End Enum

    Public Structure StructureLogData
        'フルパス
        Public LogFileFullPath As String
        'ログを搬送する(ログファイルに書く)操作の性質
        Public HandlingOperation As String
        'ログの量
        Public OutputVolume As llc
    End Structure

End Module
