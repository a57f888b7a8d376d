''' <summary>Which log a message goes to: the log file's name.</summary>
Public Enum norbelorLogCategory
    Geometry
    Geodatabase
End Enum

''' <summary>The folder the log file lies in.</summary>
Public Enum norbelorLogPath
    TempFolder
    WorkingFolder
End Enum

''' <summary>
''' Appends one line a message, with the time, the calling function and the message, to the log
''' that the category and the path choose: solbeZa_&lt;category&gt;.log in that folder.
''' </summary>
Public Class CLogMessage
    Public Property CallingFunction As String
    Public Property LogCategory As norbelorLogCategory
    Public Property LogPath As norbelorLogPath

    Public Sub New(ByVal strCallingFunction As String, _
                   ByVal logCategory As norbelorLogCategory, _
                   ByVal logPath As norbelorLogPath)
        CallingFunction = strCallingFunction
        Me.LogCategory = logCategory
        Me.LogPath = logPath
    End Sub

    Public Sub LogMessageNew(ByVal strMessage As String)
        Dim strFolder As String = If(LogPath = norbelorLogPath.TempFolder, IO.Path.GetTempPath(), Environment.CurrentDirectory)
        IO.File.AppendAllText(IO.Path.Combine(strFolder, "solbeZa_" & LogCategory.ToString() & ".log"), _
                              Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & CallingFunction & vbTab & strMessage & Environment.NewLine)
    End Sub
End Class
