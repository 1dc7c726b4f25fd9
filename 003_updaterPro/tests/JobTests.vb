''' <summary>
''' One test a job of updaterPro (jobs.md 1 to 9), each a run of updaterPro.exe on a bench of its own.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' This is the fixed start of the written friendly-name key &amp;0108. The tests compare the
    ''' whole key as NamePrefix, then a model part, then a date part.
    ''' </summary>
    Private Const NamePrefix As String = "615A 646C 7465 6169 4220 "
    ''' <summary>
    ''' This is the date part of &amp;0108 for a firmware date of 15 March 2019. RuleTests expects
    ''' the same tail when that date is passed to testEngineWriteDefaultFriendlyName.
    ''' </summary>
    Private Const NameDate As String = " 3531 302F 2F33 3032 3931"

    ''' <summary>
    ''' Both Pro types take the same path. They differ in the model value of &amp;0108 read before
    ''' flashing, the file extension that must match the type, and whether DO_NOT_DELETE_KEY_0 is
    ''' passed.
    ''' </summary>
    <Theory>
    <InlineData("NEXTPRO", "0D00", ".dfuNEXTPRO", True, "4E54 7865 2074 7250 206F")>
    <InlineData("X2PRO", "0C00", ".dfuX2PRO", False, "5854 2032 7250 206F")>
    Public Sub FlashesAProHeadsetAndWritesItsKeys(ByVal type As String, ByVal model As String, ByVal extension As String, ByVal doNotDeleteKey0 As Boolean, ByVal name As String)
        Dim bench As New Bench(Bench.Flash, Bench.Rom)
        bench.SetKeys(0, "&0001 = 0012 3456 0078 9ABC", "&0108 = " & model, "&01B7 = 0047", "&028A = 0001", "&028B = 0002", "&0290 = 0003", "&0292 = 0004", "&029E = 0005")
        Dim package As String = bench.Zip("fw.btx", bench.Put("20190315" & extension))

        ' When the flag is off it is passed as an empty argument, so updaterPro always gets five
        ' arguments here: type, language, the headset's current firmware date, package and flag.
        Dim launched As String() = bench.Run(type, "EN", "20180101", package, If(doNotDeleteKey0, "DO_NOT_DELETE_KEY_0", ""))

        ' The main updater is relaunched with a result. Across these tests it is 0 after a
        ' finished update, 1 when a package is refused or a GO name cannot be written, and 2 on
        ' bad parameters, a missing address or a cancelled download.
        Assert.Equal({"BTPROUpdater.exe 0"}, launched)
        Assert.Equal("firmware", File.ReadAllText(Path.Combine(bench.Folder, "0.dfu")))
        Dim keys As Dictionary(Of String, String) = bench.Keys(0)
        ' The headset's date key now holds the package date, with 20190315 written as "1503 2019".
        Assert.Equal("1503 2019", keys("&0290"))
        Assert.Equal(NamePrefix & name & NameDate, keys("&0108"))
        ' &028A is kept only when DO_NOT_DELETE_KEY_0 was passed. In the X2PRO case it is removed
        ' along with &028B and &029E.
        Assert.Equal(doNotDeleteKey0, keys.ContainsKey("&028A"))
        Assert.False(keys.ContainsKey("&028B") Or keys.ContainsKey("&029E"))
        Assert.Equal("0004", keys("&0292"))
        ' The volume key is rewritten, 0047 becoming 0037, and the mic gain key &01B8 is added.
        Assert.Equal("0037", keys("&01B7"))
        Assert.Equal("0003", keys("&01B8"))
        Assert.Equal("FFFF 7E8F 1F98 8751", keys("&00EF"))
    End Sub

    ''' <summary>
    ''' Device 1 is the ROM chip. Afterwards its store holds only the package's .psr keys plus
    ''' &amp;0001, which is the flash chip's &amp;0001 with its second word raised by one (3456 to
    ''' 3457). Its own &amp;0299 is gone, so the store is replaced rather than added to. A .dfu file
    ''' in the same package is flashed as well.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub UpdatesTheRomChip(ByVal withDfu As Boolean)
        Dim bench As New Bench(Bench.Flash, Bench.Rom)
        bench.SetKeys(0, "&0001 = 0012 3456 0078 9ABC", "&0108 = 0D00")
        bench.SetKeys(1, "&0001 = 0000 0001 0000 0000", "&0299 = 0001")
        Dim psr As String = bench.Put("20190315.psrROMNEXTPRO", "// ROM keys" & vbLf & "&0108 = 3152 322E" & vbLf & "&029A = 1000 100F")
        Dim package As String = If(withDfu, bench.Zip("fw.zip", psr, bench.Put("20190315.dfuNEXTPRO")), bench.Zip("fw.zip", psr))

        Assert.Equal({"BTPROUpdater.exe 0"}, bench.Run("NEXTPRO", "EN", "20180101", package))

        Assert.Equal(New Dictionary(Of String, String) From {{"&0108", "3152 322E"}, {"&029A", "1000 100F"}, {"&0001", "0012 3457 0078 9ABC"}}, bench.Keys(1))
        Assert.Equal(withDfu, File.Exists(Path.Combine(bench.Folder, "0.dfu")))
    End Sub

    ''' <summary>
    ''' The flash chip has no &amp;0001 here, so the ROM chip's address cannot be built from it. The
    ''' run ends with 2 and the ROM store is left untouched.
    ''' </summary>
    <Fact>
    Public Sub RomUpdateWithoutTheFlashChipsAddressGivesTwo()
        Dim bench As New Bench(Bench.Flash, Bench.Rom)
        bench.SetKeys(0, "&0108 = 0D00")
        bench.SetKeys(1, "&0299 = 0001")

        Assert.Equal({"BTPROUpdater.exe 2"}, bench.Run("NEXTPRO", "EN", "20180101", bench.Zip("fw.zip", bench.Put("20190315.psrROMNEXTPRO", "&029A = 1000"))))
        Assert.Equal("0001", bench.Keys(1)("&0299"))
    End Sub

    ''' <summary>
    ''' A GO package relaunches the GO updater instead of the Pro one. The name key gets the GO
    ''' model part and the package date 20190401.
    ''' </summary>
    <Fact>
    Public Sub FlashesAGoHeadset()
        Dim bench As New Bench(Bench.Go)

        Assert.Equal({"BTGOUpdater.exe 0"}, bench.Run("GO", "EN", "20180101", bench.Zip("go.btx", bench.Put("20190401.dfuGO"))))

        Assert.Equal("firmware", File.ReadAllText(Path.Combine(bench.Folder, "0.dfu")))
        Assert.Equal(NamePrefix & "4754 204F 3130 302F 2F34 3032 3931", bench.Keys(0)("&0108"))
    End Sub

    <Fact>
    Public Sub GoHeadsetWhoseNameCannotBeWrittenGivesOne()
        ' The console flashes the first device in DFU mode; the GO headset stays in DFU mode, where
        ' no engine opens to write its name.
        Dim bench As New Bench(Bench.Flash.Replace("PID_0001", "PID_FFFF"), Bench.Go.Replace("PID_0001", "PID_FFFF"))

        ' Result 1, together with no key file for device 1, shows that no engine was opened on the
        ' GO headset.
        Assert.Equal({"BTGOUpdater.exe 1"}, bench.Run("GO", "EN", "20180101", bench.Zip("go.btx", bench.Put("20190401.dfuGO"))))
        Assert.False(File.Exists(Path.Combine(bench.Folder, "1.psr")))
    End Sub

    ''' <summary>
    ''' This job takes no package, and the main updater is relaunched with no result argument. The
    ''' run lasts more than five seconds.
    ''' </summary>
    <Fact>
    Public Sub DetachesAndReattaches()
        Dim bench As New Bench(Bench.Flash)
        Dim watch As Stopwatch = Stopwatch.StartNew

        Assert.Equal({"BTPROUpdater.exe"}, bench.Run("DETACHANDREATTACH", "EN"))
        Assert.True(watch.Elapsed.TotalSeconds > 5)
    End Sub

    ''' <summary>
    ''' Every case ends with result 1 and nothing flashed. X1PRO rejects a NEXTPRO file and
    ''' readme.txt is not firmware; each shows one OK box. A headset newer than the package is
    ''' refused outright for NEXTPRO but only asked about for BACKDOOR, and an equal date is also
    ''' asked about. Those asked cases answer No before the OK box.
    ''' </summary>
    <Theory>
    <InlineData("X1PRO", "20180101", "20190315.dfuNEXTPRO", "OK")>
    <InlineData("NEXTPRO", "20180101", "readme.txt", "OK")>
    <InlineData("NEXTPRO", "20200101", "20190315.dfuNEXTPRO", "OK")>
    <InlineData("BACKDOOR", "20200101", "20190315.dfuNEXTPRO", "No OK")>
    <InlineData("NEXTPRO", "20190315", "20190315.dfuNEXTPRO", "No OK")>
    Public Sub RefusesAPackage(ByVal type As String, ByVal fwDate As String, ByVal packaged As String, ByVal answers As String)
        Dim bench As New Bench(Bench.Flash)
        Dim run As Process = bench.Start(type, "EN", fwDate, bench.Zip("fw.zip", bench.Put(packaged)))
        ' Buttons are clicked in order, and each click waits for its box to show, so the answers
        ' must follow the order in which the boxes appear.
        For Each button As String In answers.Split(" "c)
            Bench.Click(button)
        Next

        Assert.Equal({"BTPROUpdater.exe 1"}, bench.Launched(run))
        Assert.False(File.Exists(Path.Combine(bench.Folder, "0.dfu")))
    End Sub

    ''' <summary>
    ''' ParamArray collects both inline values, so each case runs with only two arguments. Each
    ''' shows one OK box and then relaunches with 2.
    ''' </summary>
    <Theory>
    <InlineData("EN", "20180101")>
    <InlineData("NEXTPRO", "20180101")>
    Public Sub RefusesBadParameters(ByVal ParamArray args As String())
        Dim bench As New Bench(Bench.Flash)
        Dim run As Process = bench.Start(args)
        Bench.Click("OK")

        Assert.Equal({"BTPROUpdater.exe 2"}, bench.Launched(run))
    End Sub

    <DllImport("libX11.so.6")>
    Private Shared Function XOpenDisplay(ByVal name As IntPtr) As IntPtr
    End Function

    <DllImport("libX11.so.6")>
    Private Shared Function XInternAtom(ByVal display As IntPtr, ByVal name As String, ByVal onlyIfExists As Boolean) As IntPtr
    End Function

    <DllImport("libX11.so.6")>
    Private Shared Function XSendEvent(ByVal display As IntPtr, ByVal window As IntPtr, ByVal propagate As Boolean, ByVal mask As IntPtr, ByVal clientMessage As IntPtr()) As Integer
    End Function

    <DllImport("libX11.so.6")>
    Private Shared Function XCloseDisplay(ByVal display As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Waits until the console's log in temp, named after the package date, mentions the download.
    ''' It then closes the window as a window manager would, confirms with Yes, and expects result
    ''' 2.
    ''' </summary>
    <Fact>
    Public Sub ClosingTheWindowWhileDownloadingAsksAndHandsTwo()
        Dim bench As New Bench(Bench.Flash)
        bench.SetKeys(0, "&0108 = 0D00")
        Dim consoleLog As String = Path.Combine(Bench.ProgramFolder, "temp", "20190315.txt")
        ' The log is deleted first, so a log left by an earlier run cannot end the wait before
        ' this run's download starts.
        File.Delete(consoleLog)
        Dim run As Process = bench.Start("NEXTPRO", "EN", "20180101", bench.Zip("fw.zip", bench.Put("20190315.dfuNEXTPRO")))
        Do Until File.Exists(consoleLog) AndAlso File.ReadAllText(consoleLog).Contains("Download")
            Threading.Thread.Sleep(100)
        Loop
        Dim search As Process = Process.Start(New ProcessStartInfo("xdotool", "search --onlyvisible --name ^Zaldetia") With {.UseShellExecute = False, .RedirectStandardOutput = True})

        ' What a window manager sends when the window's close button is clicked.
        Dim display As IntPtr = XOpenDisplay(IntPtr.Zero)
        ' xdotool prints each matching window id in decimal, one per line; the first one is used.
        Dim window As New IntPtr(Long.Parse(search.StandardOutput.ReadLine))
        ' This is an XClientMessageEvent laid out as 24 pointer-sized words, the size of an
        ' XEvent. The fields are: type ClientMessage (33), serial, send_event set, display,
        ' window, message type WM_PROTOCOLS and format 32. Then come the WM_DELETE_WINDOW atom as
        ' the first data item and zero padding.
        Dim clientMessage As IntPtr() = {New IntPtr(33), IntPtr.Zero, New IntPtr(1), display, window, XInternAtom(display, "WM_PROTOCOLS", False), New IntPtr(32), XInternAtom(display, "WM_DELETE_WINDOW", False), IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero}
        ' An event mask of zero sends the event to the client that created the window, here
        ' updaterPro.
        XSendEvent(display, window, False, IntPtr.Zero, clientMessage)
        XCloseDisplay(display)
        Bench.Click("Yes")

        Assert.Equal({"BTPROUpdater.exe 2"}, bench.Launched(run))
        ' Waits longer and checks again, so a second start of the main updater after the run ends
        ' would fail the test.
        Threading.Thread.Sleep(3000)
        Assert.Equal(1, File.ReadAllLines(Path.Combine(bench.Folder, "launched.txt")).Length)
    End Sub

    ''' <summary>
    ''' config.ini and log.txt sit in the shared program folder. While config.ini's LogFile names an
    ''' existing file, logging goes there. Once that file is gone, the next run logs to log.txt in
    ''' the program folder and writes that path back into config.ini.
    ''' </summary>
    <Fact>
    Public Sub KeepsTheLogFileOfConfigIniWhileItExists()
        ' With no devices and no arguments, each run shows the bad-parameters OK box, which is
        ' enough to produce the "Update started" log line.
        Dim bench As New Bench()
        Dim ownLog As String = Path.Combine(bench.Folder, "own.log")
        File.WriteAllText(ownLog, "")
        File.WriteAllText(Path.Combine(Bench.ProgramFolder, "config.ini"), "[General]" & vbLf & "LogFile = " & ownLog & vbLf)
        Dim run As Process = bench.Start()
        Bench.Click("OK")
        bench.Launched(run)
        Assert.Contains("Update started", File.ReadAllText(ownLog))

        File.Delete(ownLog)
        File.Delete(Path.Combine(Bench.ProgramFolder, "log.txt"))
        run = bench.Start()
        Bench.Click("OK")
        bench.Launched(run)
        Assert.Contains("Update started", File.ReadAllText(Path.Combine(Bench.ProgramFolder, "log.txt")))
        Assert.Contains("\log.txt", File.ReadAllText(Path.Combine(Bench.ProgramFolder, "config.ini")))
    End Sub

End Class
