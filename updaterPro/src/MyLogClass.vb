''' <summary>
''' Appends timestamped, typed lines to a text log file. The constructor fixes the path and, unless
''' told not to, creates the folder and an empty file. Write appends only while that file exists and
''' reports whether it wrote.
''' </summary>
Public Class MyLogClass
    Dim logFile As String

#Region "new"
    Sub New(ByVal logFilePath As String, Optional makeFile As Boolean = True)
        logFile = logFilePath
        If makeFile = True Then
        Try
            If Not IO.File.Exists(logFilePath) Then
                If Not IO.Directory.Exists(IO.Path.GetDirectoryName(logFilePath)) Then
                    IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(logFilePath))
                End If
                ' Create the file. 
                Dim fs As IO.FileStream = IO.File.Create(logFilePath)
                Dim info As Byte() = New Text.UTF8Encoding(True).GetBytes("")
                fs.Write(info, 0, info.Length)
                fs.Close()
            End If
        Catch ex As Exception
            ' On any failure the stored path is cleared instead of the error being rethrown, so
            ' construction itself never fails.
            logFile = ""
        End Try
        End If
    End Sub

#End Region

#Region "Scritture in LogFile"

    Public Enum logType
        [ERROR]
        WARNING
        INFO
        SUCCESS
        DEBUG
    End Enum

    Function Write(ByVal str As String, Optional type As logType = logType.INFO, Optional insertDateTime As Boolean = True, Optional insertNewLine As Boolean = True) As Boolean
        If Not IO.File.Exists(logFile) Then Return False

        Dim completeString As String = ""
        If insertDateTime Then
            ' The stamp is padded to 30 characters, for example 1+19+1+4+1 = 26 for INFO, so it
            ' gets 4 spaces. The longest names, WARNING and SUCCESS, reach 29, so the messages
            ' line up.
            completeString = String.Format("{0,-30}", "[" & Date.Now.ToString("dd-MM-yyyy HH:mm:ss") & " " & type.ToString("g") & "]") & " : " & str
        Else
            completeString = str
        End If
        completeString = completeString & IIf(insertNewLine, Environment.NewLine, "")

        ' Add text to the file.
        IO.File.AppendAllText(logFile, completeString)

        Return True
    End Function


#End Region

End Class
