''' <summary>
''' Trace log of the program. While bTraceIsOn is True, each message is appended as one line
''' (time, function name, message) to FirmwareDownload.log beside the program; while it is False
''' nothing is written.
''' </summary>
Module LogFile
    Public bTraceIsOn As Boolean

    Public Sub LogMessage(ByVal sFuncName As String, ByVal msg As String)
        If bTraceIsOn Then
            My.Computer.FileSystem.WriteAllText(My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, "FirmwareDownload.log"), Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & "  " & sFuncName & "  " & msg & vbCrLf, True)
        End If
    End Sub
End Module
