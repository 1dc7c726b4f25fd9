<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A bench folder of the test's own for the stand-ins of stubs/, and updaterPro.exe run on it from
''' the test's folder as the main updater starts it, under the display of the environment.
''' </summary>
Public Class Bench

    Public Const Flash As String = "USB\VID_0A12&PID_0001\6&2A1F0C3 OK DRANEBEX8670"
    Public Const Rom As String = "USB\VID_0A12&PID_0001\6&2A1F0C4 OK DRANEBEX8635"
    Public Const Go As String = "USB\VID_0A12&PID_0001\7&11 OK BC5-MM (elv)"
    Public Shared ReadOnly ProgramFolder As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New(ParamArray devices As String())
        Directory.CreateDirectory(Path.Combine(Folder, "pkg"))
        File.WriteAllLines(Path.Combine(Folder, "devices.txt"), devices)
    End Sub

    Public Sub SetKeys(ByVal device As Integer, ParamArray lines As String())
        File.WriteAllLines(Path.Combine(Folder, device & ".psr"), lines)
    End Sub

    ''' <summary>The keys of a device's store, "&amp;0290" to "1503 2019".</summary>
    Public Function Keys(ByVal device As Integer) As Dictionary(Of String, String)
        Return File.ReadAllLines(Path.Combine(Folder, device & ".psr")).Where(Function(l) l.StartsWith("&")).ToDictionary(Function(l) l.Split("="c)(0).Trim, Function(l) l.Split("="c)(1).Trim)
    End Function

    ''' <summary>Writes a file of a package; its path.</summary>
    Public Function Put(ByVal name As String, Optional ByVal text As String = "firmware") As String
        Dim file As String = Path.Combine(Folder, "pkg", name)
        IO.File.WriteAllText(file, text)
        Return file
    End Function

    ''' <summary>Zips files into a package; its path.</summary>
    Public Function Zip(ByVal name As String, ParamArray files As String()) As String
        Dim package As String = Path.Combine(Folder, "pkg", name)
        Using archive As New Ionic.Zip.ZipFile()
            archive.AddFiles(files, "")
            archive.Save(package)
        End Using
        Return package
    End Function

    Public Function Start(ParamArray args As String()) As Process
        Dim info As New ProcessStartInfo("mono", "updaterPro.exe " & String.Join(" ", args)) With {.UseShellExecute = False, .WorkingDirectory = ProgramFolder}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("DRANEBEX_BENCH") = Folder
        Return Process.Start(info)
    End Function

    ''' <summary>Clicks a button of the message box that shows next.</summary>
    Public Shared Sub Click(ByVal button As String)
        Dim search As Process = Process.Start("xdotool", "search --sync --onlyvisible --name ^" & button & "$ mousemove --window %1 5 5 click 1")
        Dim shown As Boolean = search.WaitForExit(30000)
        If Not shown Then search.Kill()
        Assert.True(shown, "no " & button & " button showed")
    End Sub

    ''' <summary>Waits for the run to end; the lines of launched.txt, one a start of the main updater.</summary>
    Public Function Launched(ByVal run As Process) As String()
        Assert.True(run.WaitForExit(120000), "updaterPro did not end")
        Dim launchedFile As String = Path.Combine(Folder, "launched.txt")
        For i As Integer = 1 To 100
            If File.Exists(launchedFile) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Threading.Thread.Sleep(1000)
        Return File.ReadAllLines(launchedFile)
    End Function

    Public Function Run(ParamArray args As String()) As String()
        Return Launched(Start(args))
    End Function

End Class
