''' <summary>
''' The ini file at iniFilePath, created when it is missing, with the section sectionName added
''' when the file lacks it. Every Set on one of its sections saves the file at once.
''' </summary>
Public Class MyNini
    Inherits IniConfigSource

    Public Sub New(ByVal iniFilePath As String, ByVal sectionName As String)
        If Not IO.File.Exists(iniFilePath) Then
            IO.File.WriteAllText(iniFilePath, "")
        End If
        Load(iniFilePath)
        If Configs(sectionName) Is Nothing Then
            AddConfig(sectionName)
        End If
        AutoSave = True
    End Sub

End Class
