''' <summary>
''' The program's folders. config.ini, log.txt and temp\ go to appPath; the main updater
''' (BTPROUpdater.exe, BTGOUpdater.exe) and DRANEBEX\DFUUpdateConsole.exe are found in runPath.
''' Both are the program's own folder.
''' </summary>
Public Module Constants
    Public ReadOnly appPath As String = Application.StartupPath
    Public ReadOnly runPath As String = Application.StartupPath
End Module
