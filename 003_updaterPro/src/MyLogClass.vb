''' <summary>
''' Appends one line a Write to the log file: date and time, type and text.
''' </summary>
Public Class MyLogClass

    Public Enum logType
        INFO
        [ERROR]
    End Enum

    Private logFilePath As String

    ''' <summary>
    ''' With append False the log is started anew; with True each run adds to it.
    ''' </summary>
    Public Sub New(ByVal logFilePath As String, ByVal append As Boolean)
        Me.logFilePath = logFilePath
        If Not append Then
            IO.File.WriteAllText(logFilePath, "")
        End If
    End Sub

    ''' <summary>
    ''' withDateTime puts the date and time first, withType the type after it.
    ''' </summary>
    Public Sub Write(ByVal text As String, ByVal type As logType, ByVal withDateTime As Boolean, ByVal withType As Boolean)
        Dim line As String = text
        If withType Then
            line = "[" & type.ToString & "] " & line
        End If
        If withDateTime Then
            line = Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & line
        End If
        IO.File.AppendAllText(logFilePath, line & vbCrLf)
    End Sub

End Class
