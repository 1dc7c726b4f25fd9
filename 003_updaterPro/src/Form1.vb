' Runs one step of a device firmware update and reports the outcome to a main updater executable
' that it starts. On load it reads the command-line arguments for device type, language, firmware
' file, firmware date and debug switches, then starts a one-shot timer. The timer tick validates
' the firmware file through DranebexFunctions and then, as the flags allow, does one of two
' things: a plain detach/reattach, or a flash through an external DFU console process that it
' watches via that process's log file. After a flash it writes or deletes keys, may restore ROM
' keys and rewrite the Bluetooth address, and writes a features block. PassoPasso holds the
' current phase, which FormClosing reads to ask before an update is cut off. Results reach the
' main updater as the argument "0", "1", "2" or an empty string, passed by
' launchBtUpdaterProAndExit, which then ends the process.
Imports System.Text
Imports System.Threading

Public Class Form1

    ''' <summary>
    ''' Settings come from config.ini beside the application. Only the LogFile key of the General
    ''' section is read here.
    ''' </summary>
    Private myIni As New MyNini(Constants.appPath & "\config.ini", "General")
    Private myLog As MyLogClass
    ''' <summary>
    ''' Stays Unk unless an argument names a known type. Unk makes both Form1_Load and gpTimer_Tick
    ''' end the run with result "2".
    ''' </summary>
    Private btType As DranebexFunctions.BtType_t = DranebexFunctions.BtType_t.Unk
    Private selectedLanguage As Language.Language_t = Language.Language_t.EN
    ''' <summary>
    ''' Null until an 8-character argument parses as a date. Every type except DetachAndReattach
    ''' requires it.
    ''' </summary>
    Private fwDate As New Nullable(Of Date)
    ''' <summary>
    ''' Holds the last argument that names an existing file. gpTimer_Tick replaces it with the flash
    ''' file path found by checkDfuFile, and that file is deleted after the flash attempts.
    ''' </summary>
    Private fwFilePath As String = ""
    Private doNotDeleteKey0 As Boolean = False
    Private debugDfuEngine As Boolean = False
    Private WithEvents gpTimer As New System.Windows.Forms.Timer
    Private dranebex As New DranebexFunctions

    ''' <summary>
    ''' Created once and reused for every flash attempt. FormClosing reads HasExited even when it
    ''' was never started; the resulting exception is caught there.
    ''' </summary>
    Private DFUproc As New Process
    ''' <summary>
    ''' Current update phase. It decides whether closing needs confirmation and whether closing
    ''' hands the main updater result "2".
    ''' </summary>
    Private PassoPasso As PassoPasso_t = PassoPasso_t.None

    Public Enum exitCode_t
        EXIT_OK = 0
        EXIT_ERROR
        EXIT_ABORTED
    End Enum

    Private Enum PassoPasso_t
        None = 0
        SearchingDevice
        Downloading
        WriteKeys
        ''' <summary>
        ''' WriteRom has the same value as WriteKeys, so no comparison can tell the two phases
        ''' apart.
        ''' </summary>
        WriteRom = WriteKeys
        ExitOk
    End Enum

    ''' <summary>
    ''' Writes the short 8.3 form of a path into the StringBuilder. It is used only for attempts
    ''' after the DFU console has returned -2.
    ''' </summary>
    Public Declare Auto Function GetShortPathName Lib "kernel32.dll" ( _
         ByVal lpszLongPath As String, _
         ByVal lpszShortPath As StringBuilder, _
         ByVal cchBuffer As Integer) As Integer

    ''' <summary>
    ''' Reads the arguments and validates them, ending the process with result "2" when they are
    ''' incomplete. Otherwise it arms the timer that runs the update once the form is up.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Text = "Zaldetia BT PRO Updater 3.33"

        Dim logFilePath As String = myIni.Configs("General").GetString("LogFile", "")
        ' An unset log path, or one whose file no longer exists, falls back to log.txt in the
        ' application folder, and the config entry is set to that path.
        If (logFilePath = "" OrElse IO.File.Exists(logFilePath) = False) Then
            logFilePath = Constants.appPath & "\log.txt"
            myIni.Configs("General").Set("LogFile", logFilePath)
        End If

        myLog = New MyLogClass(logFilePath, True)

        myLog.Write("Update started [Zaldetia BT PRO Updater 3.33]", MyLogClass.logType.INFO, True, True)

        ' Each argument is tested against every group on its own, so a later argument of the same
        ' group overrides an earlier one. For example, "X1PRO GO" leaves btType at GO.
        For Each arg As String In My.Application.CommandLineArgs

            myLog.Write("args: " & arg, MyLogClass.logType.INFO, True, True)

            Select Case arg.ToUpperInvariant
                Case "NEXTPRO"
                    btType = DranebexFunctions.BtType_t.NextPro
                Case "X1PRO"
                    btType = DranebexFunctions.BtType_t.X1Pro
                Case "X2PRO"
                    btType = DranebexFunctions.BtType_t.X2Pro
                Case "GO"
                    btType = DranebexFunctions.BtType_t.GO
                Case "BACKDOOR"
                    btType = DranebexFunctions.BtType_t.Backdoor
                Case "DETACHANDREATTACH"
                    btType = DranebexFunctions.BtType_t.DetachAndReattach
            End Select

            Select Case arg.ToUpperInvariant
                Case "EN"
                    selectedLanguage = Language.Language_t.EN
                Case "IT"
                    selectedLanguage = Language.Language_t.IT
                Case "DE"
                    selectedLanguage = Language.Language_t.DE
                Case "SP"
                    selectedLanguage = Language.Language_t.SP
                Case "FR"
                    selectedLanguage = Language.Language_t.FR
                Case "JP"
                    selectedLanguage = Language.Language_t.JP
            End Select

            Select Case arg.ToUpperInvariant
                Case "DO_NOT_DELETE_KEY_0"
                    doNotDeleteKey0 = True
            End Select

            Select Case arg.ToUpperInvariant
                Case "DEBUG_DFU_ENGINE"
                    debugDfuEngine = True
            End Select

            ' An 8-character argument is read as yyyyMMdd: characters ABCDEFGH become "EF/GH/ABCD"
            ' and are parsed as MM/dd/yyyy in en-US. Text that does not parse leaves fwDate
            ' unchanged.
            If (arg.Length = 8) Then
                Try
                    Dim s As String = arg.Substring(4, 2) & "/" & arg.Substring(6, 2) & "/" & arg.Substring(0, 4)
                    Dim dt As DateTime
                    If (DateTime.TryParseExact(s, "MM/dd/yyyy", New Globalization.CultureInfo("en-US"), Globalization.DateTimeStyles.None, dt)) Then
                        fwDate = dt
                    End If
                Catch ex As Exception
                End Try
            End If

            ' Any argument that is an existing file is taken as the firmware file, whatever else
            ' it matched above.
            If (IO.File.Exists(arg)) Then
                fwFilePath = arg
            End If
        Next arg

        myLog.Write("btType " & [Enum].GetName(GetType(DranebexFunctions.BtType_t), btType), MyLogClass.logType.INFO, True, True)
        myLog.Write("language " & [Enum].GetName(GetType(Language.Language_t), selectedLanguage), MyLogClass.logType.INFO, True, True)
        myLog.Write("fwFilePath " & fwFilePath, MyLogClass.logType.INFO, True, True)
        If (fwDate.HasValue) Then
            myLog.Write("fwDate " & fwDate.Value.ToString("ddMMyyyy"), MyLogClass.logType.INFO, True, True)
        Else
            myLog.Write("fwDate NULL", MyLogClass.logType.INFO, True, True)
        End If

        ' launchBtUpdaterProAndExit ends the process, so nothing after this block runs when the
        ' type is unknown.
        If (btType = DranebexFunctions.BtType_t.Unk) Then
            Label1.Text = ""
            myLog.Write("Parameters type", MyLogClass.logType.ERROR, True, True)
            MessageBox.Show("There is an error in the program parameters.", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            launchBtUpdaterProAndExit("2")
        End If

        If (btType <> DranebexFunctions.BtType_t.DetachAndReattach) Then
            ' DetachAndReattach needs neither a file nor a date. Every other type needs both.
            If (fwFilePath = "" Or fwDate.HasValue = False) Then
                myLog.Write("Parameters fwfile or date", MyLogClass.logType.ERROR, True, True)
                MessageBox.Show("There is an error in the program parameters.", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                launchBtUpdaterProAndExit("2")
            End If
        End If

        ' The timer defers the update work until the load handler has returned, so the form can
        ' appear before gpTimer_Tick starts blocking.
        gpTimer.Interval = 500
        gpTimer.Start()

    End Sub

    ''' <summary>
    ''' Asks for confirmation while a flash or key/ROM write is in progress, then kills any running
    ''' DFU console. When the run has not reached ExitOk, it reports "2" and ends the process.
    ''' </summary>
    Private Sub Form1_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        If (PassoPasso = PassoPasso_t.Downloading Or PassoPasso = PassoPasso_t.WriteKeys Or PassoPasso = PassoPasso_t.WriteRom) Then
            If (MessageBox.Show("ARE YOU SURE???", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No) Then
                e.Cancel = True
                Exit Sub
            End If
        End If

        Try
            ' Kill is repeated, pumping messages between tries, until the process reports that it
            ' has exited. If DFUproc was never started, HasExited throws and the catch skips the
            ' kill.
            If (DFUproc.HasExited = False) Then
                Do
                    DFUproc.Kill()
                    Application.DoEvents()
                Loop While (DFUproc.HasExited = False)
            End If
        Catch ex As Exception

        End Try

        If (PassoPasso <> PassoPasso_t.ExitOk) Then
            ' The close can come from inside the update's own DoEvents loops, which would go on
            ' and hand the main updater a second result, so the process ends here.
            launchBtUpdaterProAndExit("2")
        End If

    End Sub

    ''' <summary>
    ''' Stopping the timer first makes this body run only once. The whole update runs on the UI
    ''' thread, with DoEvents calls keeping the form responsive.
    ''' </summary>
    Private Sub gpTimer_Tick() Handles gpTimer.Tick

        ' Stays "1" unless a step below sets it: "0" for a full success, "" after a
        ' detach/reattach, "2" while the ROM step is unconfirmed.
        Dim retParam As String = "1"

        gpTimer.Stop()
        Me.Text = Me.Text & " [ " & [Enum].GetName(GetType(DranebexFunctions.BtType_t), btType) & " ]"
        Label1.Text = Me.Text

        Application.DoEvents()

        ' -1 means abort. Bit 1 requests the flash DFU step and bit 2 the ROM PSR step; 0 alone
        ' means only detach and reattach. For example, a newer flash file that also carries ROM
        ' keys gives 1 Or 2 = 3.
        Dim retValue As Integer = -1
        Dim checkDfuFileReturnCode As DranebexFunctions.checkDfuFileReturnCode
        Dim fwNewFlashDfuFilePath As String = ""
        Dim fwNewFlashDfuDate As Date
        Dim fwNewFlashPsrFilePath As String = ""
        Dim fwNewRomPsrFilePath As String = ""

        If (btType = DranebexFunctions.BtType_t.DetachAndReattach) Then
            retValue = 0
        Else
            If (btType = DranebexFunctions.BtType_t.Unk) Then
                Label1.Text = ""
                myLog.Write("WTF ???", MyLogClass.logType.ERROR, True, True)
                launchBtUpdaterProAndExit("2")
            Else

                ' fwDate.Value cannot be null here, because Form1_Load already ended the process
                ' for non-detach types without a date. The return code flags and file paths read
                ' after this call decide every later step.
                If (dranebex.checkDfuFile(btType, fwFilePath, fwDate.Value, checkDfuFileReturnCode, fwNewFlashDfuFilePath, fwNewFlashDfuDate, fwNewFlashPsrFilePath, fwNewRomPsrFilePath)) Then
                    retValue = 0

                    If (checkDfuFileReturnCode And DranebexFunctions.checkDfuFileReturnCode.Flash_Dfu) Then
                        retValue = retValue Or &H1

                        ' An older firmware date is accepted only for Backdoor and only after the
                        ' user agrees. Every other type refuses it. An equal date needs
                        ' confirmation for all types.
                        If (checkDfuFileReturnCode And DranebexFunctions.checkDfuFileReturnCode.FlashDfu_DateOld) Then
                            If (btType = DranebexFunctions.BtType_t.Backdoor) Then
                                If (MessageBox.Show(Language.getLangStr(selectedLanguage, 20), "", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = Windows.Forms.DialogResult.No) Then
                                    retValue = -1
                                    MessageBox.Show(Language.getLangStr(selectedLanguage, 3), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                End If
                            Else
                                retValue = -1
                                MessageBox.Show(Language.getLangStr(selectedLanguage, 23), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            End If
                        ElseIf (checkDfuFileReturnCode And DranebexFunctions.checkDfuFileReturnCode.FlashDfu_DateEqual) Then
                            If (MessageBox.Show(Language.getLangStr(selectedLanguage, 11), "", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = Windows.Forms.DialogResult.No) Then
                                retValue = -1
                                MessageBox.Show(Language.getLangStr(selectedLanguage, 3), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            End If
                        End If

                    End If

                    ' The ROM bit is added only when the flash choice was not aborted, so a
                    ' refusal keeps retValue at -1.
                    If (retValue >= 0) Then
                        If (checkDfuFileReturnCode And DranebexFunctions.checkDfuFileReturnCode.RomPsr) Then
                            retValue = retValue Or &H2
                        End If
                    End If

                Else
                    ' On a failed check retValue stays -1. Only the message chosen here differs,
                    ' and the result sent at the end is "1".
                    If (checkDfuFileReturnCode = DranebexFunctions.checkDfuFileReturnCode.FileNotExist Or checkDfuFileReturnCode = DranebexFunctions.checkDfuFileReturnCode.InvalidFile Or checkDfuFileReturnCode = DranebexFunctions.checkDfuFileReturnCode.InvalidFileExtension Or checkDfuFileReturnCode = DranebexFunctions.checkDfuFileReturnCode.FileNameFormatError) Then
                        MessageBox.Show(Language.getLangStr(selectedLanguage, 16), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ElseIf (checkDfuFileReturnCode = DranebexFunctions.checkDfuFileReturnCode.FwBtTypeError) Then
                        MessageBox.Show(Language.getLangStr(selectedLanguage, 19), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        MessageBox.Show(Language.getLangStr(selectedLanguage, 17), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End If

            End If
        End If

        myLog.Write("retValue " & retValue, MyLogClass.logType.INFO, True, True)
        myLog.Write("btType " & [Enum].GetName(GetType(DranebexFunctions.BtType_t), btType), MyLogClass.logType.INFO, True, True)
        myLog.Write("fwFilePath " & fwFilePath, MyLogClass.logType.INFO, True, True)
        If (fwDate.HasValue) Then
            myLog.Write("fwDate " & fwDate.Value.ToString("ddMMyyyy"), MyLogClass.logType.INFO, True, True)
        Else
            myLog.Write("fwDate NULL", MyLogClass.logType.INFO, True, True)
        End If

        myLog.Write("fwNewFlashDfuFilePath " & fwNewFlashDfuFilePath, MyLogClass.logType.INFO, True, True)
        myLog.Write("fwNewFlashDfuDate " & fwNewFlashDfuDate, MyLogClass.logType.INFO, True, True)
        myLog.Write("fwNewFlashPsrFilePath " & fwNewFlashPsrFilePath, MyLogClass.logType.INFO, True, True)
        myLog.Write("fwNewRomPsrFilePath " & fwNewRomPsrFilePath, MyLogClass.logType.INFO, True, True)

        ' From here fwFilePath is the flash DFU file from the check, which is the file passed to
        ' the console and deleted afterwards.
        fwFilePath = fwNewFlashDfuFilePath

        If (retValue >= 0) Then

            PassoPasso = PassoPasso_t.SearchingDevice
            Label1.Text = Language.getLangStr(selectedLanguage, 0)
            Application.DoEvents()

            ' Reached for DetachAndReattach, or when the check succeeded with neither flag set. If
            ' no device appears, retParam stays "1".
            If (retValue = 0) Then
                'devo solo fare detachAndReattach
                If (waitForDranebexDevice()) Then
                    Label1.Text = Language.getLangStr(selectedLanguage, 14)
                    dranebex.testEngineColdReset()
                    dranebex.testEngineDisconnect()
                    ' Counts down from 5 to 1, one second per step, shown on the label, before
                    ' reporting the empty result.
                    Dim count As Integer = 5
                    Do
                        Thread.Sleep(1000)
                        Label1.Text = Language.getLangStr(selectedLanguage, 14) & count.ToString & Language.getLangStr(selectedLanguage, 15)
                        Application.DoEvents()
                        count = count - 1
                    Loop While (count >= 1)
                    retParam = ""
                End If
            Else

                If ((retValue And &H1) <> 0) Then
                    Dim bSuc As Boolean = False
                    ' Allows up to five attempts. The count drops before the device wait, so an
                    ' attempt where no device is found still uses one up.
                    Dim retryCount As Integer = 5
                    Dim exitCode As Integer = -1

                    Dim fwFilePath8dot3 As StringBuilder = New StringBuilder(256)
                    Dim bLoop8dot3 As Boolean = False
                    Do

                        ' Once a -2 exit code has set bLoop8dot3, every later attempt recomputes
                        ' and uses the short path.
                        If (bLoop8dot3) Then
                            fwFilePath8dot3 = New StringBuilder(256)
                            GetShortPathName(fwFilePath, fwFilePath8dot3, fwFilePath8dot3.Capacity)
                        End If

                        retryCount = retryCount - 1

                        If (waitForDranebexDevice()) Then
                            dranebex.testEngineColdReset()
                            dranebex.testEngineDisconnect()


                            Dim pathFolder As String = Constants.runPath & "\DRANEBEX"
                            Dim DFUprocStartInfo As New ProcessStartInfo(pathFolder & "\DFUUpdateConsole.exe")
                            DFUprocStartInfo.WorkingDirectory = pathFolder

                            If (bLoop8dot3 = False) Then
                                ' The console's log file is the firmware path with its extension
                                ' replaced by .txt. The polling loop reads that same path.
                                DFUprocStartInfo.Arguments = "--dwFile " & """" & fwFilePath & """" & " --logFile " & """" & fwFilePath.Replace(IO.Path.GetExtension(fwFilePath), ".txt") & """"
                            Else
                                DFUprocStartInfo.Arguments = "--dwFile " & """" & fwFilePath8dot3.ToString & """" & " --logFile " & """" & fwFilePath8dot3.ToString.Replace(IO.Path.GetExtension(fwFilePath8dot3.ToString), ".txt") & """"
                            End If

                            If (btType = DranebexFunctions.BtType_t.GO) Then
                                DFUprocStartInfo.Arguments = DFUprocStartInfo.Arguments & " --btgo"
                            End If
                            ' With shell execute there is no redirected output, so progress is
                            ' read from the console's log file instead.
                            DFUprocStartInfo.UseShellExecute = True


                            If (debugDfuEngine = False) Then
                                DFUprocStartInfo.CreateNoWindow = True
                                DFUprocStartInfo.WindowStyle = ProcessWindowStyle.Hidden
                            Else
                                DFUprocStartInfo.CreateNoWindow = False
                                DFUprocStartInfo.WindowStyle = ProcessWindowStyle.Normal
                            End If

                            Me.DFUproc.StartInfo = DFUprocStartInfo

                            PassoPasso = PassoPasso_t.Downloading

                            Me.DFUproc.Start()

                            myLog.Write("Launch: " & pathFolder & "\DFUUpdateConsole.exe" & " " & DFUprocStartInfo.Arguments, MyLogClass.logType.INFO, True, True)

                            ' Gives the console time to create its log file before the first read.
                            Thread.Sleep(500)
                            Dim watchDog As New System.Diagnostics.Stopwatch
                            ' Seconds without progress before the console is killed. The watchdog
                            ' restarts whenever the reported percentage changes, so a slow but
                            ' advancing download is not cut off.
                            Dim watchDogExpired As Integer = 180
                            watchDog.Reset()
                            watchDog.Start()
                            Dim elapsedTime As TimeSpan = watchDog.Elapsed
                            Do

                                elapsedTime = watchDog.Elapsed

                                If (elapsedTime.TotalSeconds > watchDogExpired) Then
                                    ' Kill is called on every poll after expiry until the process
                                    ' reports that it has exited. A Kill that finds it still
                                    ' terminating throws, and is tried again on the next poll.
                                    Try
                                        Me.DFUproc.Kill()
                                    Catch ex As Exception
                                    End Try
                                End If

                                ' The log file may be missing or locked while the console writes
                                ' to it. Any read or parse error just skips this poll.
                                Try
                                    Dim consoleFileTextContent As String

                                    If (bLoop8dot3 = False) Then
                                        consoleFileTextContent = IO.File.ReadAllText(fwFilePath.Replace(IO.Path.GetExtension(fwFilePath), ".txt"))
                                    Else
                                        consoleFileTextContent = IO.File.ReadAllText(fwFilePath8dot3.ToString.Replace(IO.Path.GetExtension(fwFilePath8dot3.ToString), ".txt"))
                                    End If

                                    ' Splitting on CR alone leaves LF at the start of later
                                    ' pieces. A single piece means no full line yet, so only the
                                    ' device-wait status is shown.
                                    Dim splittedConsoleFileText As String() = consoleFileTextContent.Split(vbCr)
                                    If (splittedConsoleFileText.Length = 1) Then
                                        If (consoleFileTextContent.Contains("Wait for device")) Then
                                            ' "NOT Found" is tested before "Found" because the
                                            ' second string is contained in the first.
                                            If (consoleFileTextContent.Contains("NOT Found")) Then
                                                Label1.Text = Language.getLangStr(selectedLanguage, 1)
                                            ElseIf (consoleFileTextContent.Contains("Found")) Then
                                                Label1.Text = Language.getLangStr(selectedLanguage, 6)
                                            End If
                                        End If
                                    Else
                                        ' Static, so the version is appended to the title once per
                                        ' process, even across attempts. The four characters are
                                        ' taken at the prefix length from the start of the text,
                                        ' so the read is correct only when the text begins with
                                        ' that prefix.
                                        Static lineConsoleDone As Boolean = False
                                        If (consoleFileTextContent.Contains("DFUUpdateConsole Ver ") And lineConsoleDone = False) Then
                                            lineConsoleDone = True
                                            Me.Text = Me.Text & "[" & consoleFileTextContent.Substring("DFUUpdateConsole Ver ".Length, 4) & "]"
                                        End If

                                        If (consoleFileTextContent.Contains("Download") And Not consoleFileTextContent.Contains("Finished")) Then
                                            Dim downloadDone As Integer = 0
                                            ' Also Static, so the last percentage carries over to
                                            ' the next attempt. Repeating the same value there
                                            ' does not reset the watchdog.
                                            Static downloadDoneOld As Integer = -1
                                            ' The last piece that converts to an integer wins,
                                            ' since Convert.ToInt32 ignores the leading LF. For
                                            ' pieces "Download", "10", "25" the label shows 25%.
                                            ' If no piece converts, 0 is shown.
                                            For i As Integer = 1 To splittedConsoleFileText.Length - 1
                                                Try
                                                    downloadDone = Convert.ToInt32(splittedConsoleFileText(i))
                                                Catch ex As Exception

                                                End Try
                                            Next
                                            Label1.Text = Language.getLangStr(selectedLanguage, 12) & vbCrLf & downloadDone.ToString & "%"
                                            If (downloadDone <> downloadDoneOld) Then
                                                watchDog.Reset()
                                                watchDog.Start()
                                            End If
                                            downloadDoneOld = downloadDone
                                        End If

                                    End If

                                Catch ex As Exception

                                End Try

                                ' Pumping messages here lets FormClosing run mid-flash, which is
                                ' why it can kill the console and end the process.
                                Application.DoEvents()
                                Thread.Sleep(100)
                            Loop While (Me.DFUproc.HasExited = False)

                            exitCode = Me.DFUproc.ExitCode

                            ' elapsedTime is from the last poll. Past the watchdog limit the
                            ' console's own exit code is replaced by -5, which falls to the
                            ' generic failure branch.
                            If (elapsedTime.TotalSeconds > watchDogExpired) Then
                                exitCode = -5
                            End If

                            ' Releases the finished process so that the same Process object can be
                            ' started again on the next attempt.
                            Me.DFUproc.Close()

                            myLog.Write("exitCode " & exitCode.ToString, MyLogClass.logType.INFO, True, True)

                            Thread.Sleep(500)

                            ' With -8 the loop stops as if it had succeeded, but exitCode is not
                            ' 0, so the key writing below is skipped and the result stays "1". Any
                            ' other non-zero code shows two messages for five seconds each, then
                            ' retries.
                            If (exitCode = 0) Then
                                bSuc = True
                            ElseIf (exitCode = -2) Then
                                bLoop8dot3 = True
                            ElseIf (exitCode = -8) Then
                                Label1.Text = Language.getLangStr(selectedLanguage, 24)
                                Application.DoEvents()
                                Thread.Sleep(5000)

                                bSuc = True
                            Else
                                Label1.Text = Language.getLangStr(selectedLanguage, 8)
                                Application.DoEvents()
                                Thread.Sleep(5000)

                                Label1.Text = Language.getLangStr(selectedLanguage, 6)
                                Application.DoEvents()
                                Thread.Sleep(5000)
                            End If

                        End If

                    Loop While (bSuc = False And retryCount > 0)

                    ' The firmware file is deleted after the attempts whether or not the flash
                    ' succeeded.
                    IO.File.Delete(fwFilePath)

                    ' For GO only the default friendly name is written after a successful flash.
                    ' If the device does not reappear, PassoPasso still becomes ExitOk and the
                    ' result stays "1".
                    If (btType = DranebexFunctions.BtType_t.GO) Then
                        If (exitCode = 0) Then
                            PassoPasso = PassoPasso_t.WriteKeys

                            Label1.Text = Language.getLangStr(selectedLanguage, 0)

                            Application.DoEvents()

                            If (waitForDranebexDevice()) Then
                                Label1.Text = Language.getLangStr(selectedLanguage, 21)
                                Application.DoEvents()

                                Dim bNameWritten As Boolean = True
                                If (dranebex.testEngineWriteDefaultFriendlyNameForBtGo(fwNewFlashDfuDate) = False) Then
                                    bNameWritten = False
                                End If

                                dranebex.testEngineColdReset()
                                dranebex.testEngineDisconnect()


                                PassoPasso = PassoPasso_t.ExitOk

                                If (bNameWritten = True) Then
                                    retParam = "0"
                                Else
                                    retParam = "1"
                                End If

                            End If

                            PassoPasso = PassoPasso_t.ExitOk
                        End If

                    Else

                        If (exitCode = 0) Then

                            PassoPasso = PassoPasso_t.WriteKeys

                            Label1.Text = Language.getLangStr(selectedLanguage, 0)

                            Application.DoEvents()

                            If (waitForDranebexDevice()) Then
                                Label1.Text = Language.getLangStr(selectedLanguage, 21)
                                Application.DoEvents()

                                Dim bKeysWritten As Boolean = True

                                ' bKeysWritten collects failures from the name write, the key
                                ' deletion and the firmware date write. Any one of them turns the
                                ' result into "1", but the remaining steps still run.
                                If (dranebex.testEngineWriteDefaultFriendlyName(fwNewFlashDfuDate) = False) Then
                                    bKeysWritten = False
                                End If

                                ' Keys USR0 to USR20 are deleted, except USR8. USR0 is kept when
                                ' DO_NOT_DELETE_KEY_0 was given.
                                Dim keyIndexes As New List(Of UShort)
                                If (Not doNotDeleteKey0) Then
                                    keyIndexes.Add(DranebexFunctions.USR0)
                                End If
                                keyIndexes.Add(DranebexFunctions.USR1)
                                keyIndexes.Add(DranebexFunctions.USR2)
                                keyIndexes.Add(DranebexFunctions.USR3)
                                keyIndexes.Add(DranebexFunctions.USR4)
                                keyIndexes.Add(DranebexFunctions.USR5)
                                keyIndexes.Add(DranebexFunctions.USR6)
                                keyIndexes.Add(DranebexFunctions.USR7)
                                keyIndexes.Add(DranebexFunctions.USR9)
                                keyIndexes.Add(DranebexFunctions.USR10)
                                keyIndexes.Add(DranebexFunctions.USR11)
                                keyIndexes.Add(DranebexFunctions.USR12)
                                keyIndexes.Add(DranebexFunctions.USR13)
                                keyIndexes.Add(DranebexFunctions.USR14)
                                keyIndexes.Add(DranebexFunctions.USR15)
                                keyIndexes.Add(DranebexFunctions.USR16)
                                keyIndexes.Add(DranebexFunctions.USR17)
                                keyIndexes.Add(DranebexFunctions.USR18)
                                keyIndexes.Add(DranebexFunctions.USR19)
                                keyIndexes.Add(DranebexFunctions.USR20)
                                If (dranebex.testEngineDeleteKeys(keyIndexes) = False) Then
                                    bKeysWritten = False
                                End If

                                ' USR6 is among the keys cleared above, so the firmware date is
                                ' written after them.
                                If (dranebex.testEngineWriteFirmwareData(fwNewFlashDfuDate) = False) Then
                                    bKeysWritten = False
                                End If

                                ' Its result is not checked, so it does not affect retParam.
                                dranebex.testEngineWriteDefaultVolumeESensibilita()

                                dranebex.testEngineColdReset()
                                dranebex.testEngineDisconnect()

                                PassoPasso = PassoPasso_t.ExitOk

                                If (bKeysWritten = True) Then
                                    retParam = "0"
                                Else
                                    retParam = "1"
                                End If

                            End If
                        End If

                    End If

                End If

                If (btType <> DranebexFunctions.BtType_t.GO) Then
                    ' And binds tighter than Or. The ROM step runs when bit 2 is set and either no
                    ' flash was requested, or the flash ran and its key writing returned "0". For
                    ' example, retValue 3 with retParam "1" skips it.
                    If ((retValue And &H1) <> 0 And retParam = "0" And (retValue And &H2) <> 0 Or (retValue And &H1) = 0 And (retValue And &H2) <> 0) Then

                        PassoPasso = PassoPasso_t.WriteRom

                        ' The result stays "2" unless the whole ROM chain below completes and the
                        ' address read back matches.
                        retParam = "2"

                        Dim bItWorks As Boolean = False
                        ' The original address is read before the ROM keys are restored, so it can
                        ' be written back afterwards.
                        Dim btAddrNAP_org As UInt32
                        Dim btAddrUAP_org As UInt32
                        Dim btAddrLAP_org As UInt32
                        If (waitForDranebexDevice()) Then
                            If (dranebex.testEngineReadBtAddr(btAddrNAP_org, btAddrUAP_org, btAddrLAP_org)) Then
                                bItWorks = True
                            End If
                        End If
                        dranebex.testEngineDisconnect()

                        If (bItWorks) Then
                            If (dranebex.waitForRomDevice()) Then
                                Label1.Text = Language.getLangStr(selectedLanguage, 22)
                                Application.DoEvents()
                                If (dranebex.testEngineFactoryRestoreRomKeys()) Then
                                    If (dranebex.testEngineMergeRomKeys(fwNewRomPsrFilePath)) Then
                                        dranebex.testEngineColdReset()
                                        dranebex.testEngineDisconnect()

                                        If (dranebex.waitForRomDevice()) Then
                                            ' Only LAP changes, by plus one; NAP and UAP are
                                            ' written back unchanged. The read-back below must
                                            ' match all three parts, for example LAP 0x10 written
                                            ' and read as 0x11.
                                            If (dranebex.testEngineWriteBtAddr(btAddrNAP_org, btAddrUAP_org, btAddrLAP_org + 1)) Then
                                                Dim btAddrNAP_new As UInt32
                                                Dim btAddrUAP_new As UInt32
                                                Dim btAddrLAP_new As UInt32
                                                If (dranebex.testEngineReadBtAddr(btAddrNAP_new, btAddrUAP_new, btAddrLAP_new)) Then
                                                    If (btAddrNAP_new = btAddrNAP_org And btAddrUAP_new = btAddrUAP_org And btAddrLAP_new = btAddrLAP_org + 1) Then

                                                        dranebex.testEngineColdReset()

                                                        PassoPasso = PassoPasso_t.ExitOk

                                                        retParam = "0"
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                            End If
                            dranebex.testEngineDisconnect()
                        End If

                    End If

                    ' Runs whenever a flash or ROM step was requested, even if earlier steps
                    ' failed. It writes the four words of featuresBlock at offset 0 and does not
                    ' change retParam.
                    If ((retValue And &H1) <> 0 Or (retValue And &H2) <> 0) Then
                        If (waitForDranebexDevice()) Then
                            Dim featuresBlock As UShort() = New UShort() {&HFFFF, &H7E8F, &H1F98, &H8751}
                            TestEngine.psWrite(dranebex.testEngineHandle, DranebexFunctions.PSKEY_LOCAL_SUPPORTED_FEATURES_BLOCK, 0, featuresBlock.Length, featuresBlock)

                            dranebex.testEngineColdReset()
                            dranebex.testEngineDisconnect()
                        End If

                        dranebex.testEngineDisconnect()
                    End If

                End If

            End If

        Else
            ' Every negative value assigned above is -1, so a refused or failed check reports "1".
            If (retValue = -1 Or retValue = -2 Or retValue = -3 Or retValue = -6) Then
                retParam = "1"
            Else
                retParam = "2"
            End If
        End If

        launchBtUpdaterProAndExit(retParam)

    End Sub

    ''' <summary>
    ''' Starts the matching updater executable with the result string, GO using its own. It ends
    ''' this process with exit code 0 in every case, so the result reaches the updater only through
    ''' that argument. A failed start exits at once; otherwise it waits half a second first when
    ''' andExit is set.
    ''' </summary>
    Private Sub launchBtUpdaterProAndExit(Optional ByVal args As String = "2", Optional ByVal andExit As Boolean = True)

        ' The log line names the PRO executable even when the GO one is started.
        myLog.Write("Launch: " & Constants.runPath & "\" & "BTPROUpdater.exe" & " " & args, MyLogClass.logType.INFO, True, True)

        Try
            If (btType = DranebexFunctions.BtType_t.GO) Then
                Process.Start(Constants.runPath & "\" & "BTGOUpdater.exe", args)
            Else
                Process.Start(Constants.runPath & "\" & "BTPROUpdater.exe", args)
            End If
        Catch ex As Exception
            Environment.Exit(0)
        End Try

        Threading.Thread.Sleep(500)

        If (andExit) Then
            Environment.Exit(0)
        End If
    End Sub

    ''' <summary>
    ''' The wait function depends on the device type: GO uses its own, every other type the DRANEBEX8
    ''' one.
    ''' </summary>
    Private Function waitForDranebexDevice() As Boolean

        If (btType = DranebexFunctions.BtType_t.GO) Then
            Return dranebex.waitForDranebexGoDevice()
        Else
            Return dranebex.waitForDranebex8Device()
        End If

    End Function

End Class
