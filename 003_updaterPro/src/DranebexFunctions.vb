' Finds USB Bluetooth modules through WMI, connects to them through TestEngine, prepares firmware
' packages for flashing, and reads and writes persistent store keys such as the friendly name,
' firmware date, audio gains and Bluetooth address. A waitFor method polls
' getUsbDranebexModuleByType, which enumerates devices with queryWMI, until a module with the
' wanted chip name appears, and then stores the open connection in testEngineHandle. Every key
' method works through that shared handle, so a connection must be made first, and
' testEngineDisconnect sets it back to zero. checkDfuFile works on its own in tempDir and returns
' paths there, for example the .psr file that testEngineMergeRomKeys takes.
Imports System.Globalization
Imports System.Management
Imports System.IO
Imports System.Threading
Imports Ionic.Zip
Imports System.Text

Public Class DranebexFunctions

    ''' <summary>
    ''' The positive members are bit flags that checkDfuFile combines with Or on success, while the
    ''' negative members are single error codes assigned outright. A caller can therefore treat any
    ''' value above zero as a usable package and test single flags with And. For example, a firmware
    ''' with the same date plus a ROM key file gives Flash_Dfu Or FlashDfu_DateEqual Or RomPsr = 1 +
    ''' 16 + 4 = 21.
    ''' </summary>
    Enum checkDfuFileReturnCode
        NONE = 0
        Flash_Dfu = 1 << 0
        Flash_Psr = 1 << 1
        RomPsr = 1 << 2
        FlashDfu_DateOld = 1 << 3
        FlashDfu_DateEqual = 1 << 4
        FileNotExist = -1
        InvalidFileExtension = -2
        InvalidFile = -3
        FwBtTypeError = -4
        FileNameFormatError = -5
        TryParseExactError = -6
        UNEXPECTED = -101
    End Enum

    ''' <summary>
    ''' Model selector passed to checkDfuFile. Each model accepts only the firmware extension
    ''' carrying its own name, while Backdoor accepts all of them.
    ''' </summary>
    Enum BtType_t
        Unk
        NextPro
        X1Pro
        X2Pro
        GO
        Backdoor
        DetachAndReattach
    End Enum

    ''' <summary>
    ''' Read by the waitFor methods after each 500 ms poll; setting it to True makes a pending wait
    ''' return False.
    ''' </summary>
    Public pleaseStop As Boolean = False
    ''' <summary>
    ''' Handle shared by every testEngine method. Zero, which is Nothing for UInteger, means not
    ''' connected, and most key methods check for it before calling TestEngine.
    ''' </summary>
    Public testEngineHandle As UInteger   'audioEngine in order to communicate with DRANEBEX4 device
    Public testE2Handle As UInteger       'TestEngine in order to communicate bccmd command with DRANEBEX4 chip
    ''' <summary>
    ''' Working folder for checkDfuFile. Its files are deleted at the start of every check, so paths
    ''' returned by one check stop existing after the next check.
    ''' </summary>
    Public tempDir As String = Constants.appPath & "\temp"


    'BTPRO DRANEBEX Module
    Public Const DRANEBEX_PNPDeviceID As String = "USB\\VID_0A12&PID_0001"
    ''' <summary>
    ''' WQL string literals need backslashes doubled, so the doubled backslash in these prefixes
    ''' matches a single one in the Win32_PnPEntity DeviceID.
    ''' </summary>
    Public Const DRANEBEX_DFU_PNPDeviceID As String = "USB\\VID_0A12&PID_FFFF"
    Public Const DRANEBEX_VID As UShort = &HA12
    Public Const DRANEBEX_PID As UShort = &H1
    Public Const DRANEBEX_DFU_PID As UShort = &HFFFF

    'DRANEBEX Chip 
    Public Const USR0 As UShort = &H28A
    Public Const USR1 As UShort = &H28B
    Public Const USR2 As UShort = &H28C
    Public Const USR3 As UShort = &H28D
    Public Const USR4 As UShort = &H28E
    Public Const USR5 As UShort = &H28F
    ''' <summary>
    ''' Holds the firmware date as two BCD words, ddMM then yyyy. testEngineWriteFirmwareData writes
    ''' it and testEngineWriteDefaultFriendlyName reads it back.
    ''' </summary>
    Public Const USR6 As UShort = &H290
    Public Const USR7 As UShort = &H291
    Public Const USR8 As UShort = &H292
    Public Const USR9 As UShort = &H293
    Public Const USR10 As UShort = &H294
    Public Const USR11 As UShort = &H295
    Public Const USR12 As UShort = &H296
    Public Const USR13 As UShort = &H297
    Public Const USR14 As UShort = &H298
    Public Const USR15 As UShort = &H299
    Public Const USR16 As UShort = &H29A
    Public Const USR17 As UShort = &H29B
    Public Const USR18 As UShort = &H29C
    Public Const USR19 As UShort = &H29D
    Public Const USR20 As UShort = &H29E
    ''' <summary>
    ''' Holds characters packed two per word by stringToKey; the friendly-name writer reads the high
    ''' byte of its first word as the model number.
    ''' </summary>
    Public Const FRIENDLY_NAME As UShort = &H108
    Public Const PSKEY_LOCAL_SUPPORTED_FEATURES_BLOCK As Integer = &HEF
    Public Const AUDIO_INPUT_GAIN As UShort = &H1B8 '1464hw per DRANEBEX4 bench, 1B8 per mwsp
    Public Const AUDIO_OUTPUT_GAIN As UShort = &H1B7 '1463dec per DRANEBEX4 bench, 1B7 per mwsp

    ''' <summary>
    ''' Fills the caller's dictionary with one entry per matching device. Normal modules are keyed
    ''' "\\.\dranebex0", "\\.\dranebex1" and so on, and DFU-mode modules "\\.\dfu0" and so on, each
    ''' valued with the string form of its WMI object. Returns True if either query found a device.
    ''' Existing entries with the same key are overwritten, and the dictionary is not cleared first.
    ''' </summary>
    Public Function getUsbDranebexModules(ByRef usbDranebexInfo As Dictionary(Of String, String)) As Boolean
        Dim tempWmiResult As New List(Of ManagementObject)
        Dim count As Integer

        getUsbDranebexModules = False

        ' queryWMI returns -1 for a device in an error state and -2 for a WMI fault. Both fail
        ' this test, so they add no entries even though the list may hold an object.
        If queryWMI(tempWmiResult, DRANEBEX_PNPDeviceID) >= 1 Then
            'DRANEBEX_PNPDEVICEID means standard USB DRANEBEX integrated module
            '	for CSRx module, dranebex1 is MM
            '	for DRANEBEX4 module, dranebex2 is MM
            For count = 0 To tempWmiResult.Count - 1
                ' The key is built from the loop index, and getUsbDranebexModuleByType passes it
                ' unchanged to testEngineUsbConnect as the transport descriptor.
                usbDranebexInfo("\\.\dranebex" & count.ToString) = tempWmiResult.Item(count).ToString
            Next
            getUsbDranebexModules = True
        End If

        If queryWMI(tempWmiResult, DRANEBEX_DFU_PNPDeviceID) >= 1 Then
            'DRANEBEX_DFU_PNPDEVICEID means that at least one usb DRANEBEX module is in Pre-flash or Spi-only status or in Warm boot
            For count = 0 To tempWmiResult.Count - 1
                usbDranebexInfo("\\.\dfu" & count.ToString) = tempWmiResult.Item(count).ToString
            Next
            getUsbDranebexModules = True
        End If

    End Function

    ''' <summary>
    ''' Opens a BTUSB TestEngine connection on the given transport descriptor. A zero handle counts
    ''' as failure and leaves the ByRef argument unchanged. The ByRef parameter shadows the field of
    ''' the same name, so the caller decides which variable receives the handle.
    ''' </summary>
    Public Function testEngineUsbConnect(ByVal transDescr As String, ByRef testEngineHandle As UInteger) As Boolean
        Dim tempHandle As UInteger

        tempHandle = TestEngine.openTestEngine(TestEngine.TE_ENGINE.TE_ENGINE_BTUSB, transDescr, 115200, 1000, 2000)

        If tempHandle <> 0 Then
            testEngineHandle = tempHandle
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns in transDescr the descriptor of the first module whose chip display name starts with
    ''' chipDisplayname. Each candidate is opened only long enough to read its name and is then
    ''' closed, so a caller that needs a connection must open it again.
    ''' </summary>
    Public Function getUsbDranebexModuleByType(ByVal chipDisplayname As String, ByRef transDescr As String) As Boolean
        Dim usbDranebexInfo As New Dictionary(Of String, String)
        Dim usbModulePath As String
        Dim tempHandle As Integer

        getUsbDranebexModules(usbDranebexInfo)

        ' A dfu entry is accepted for every chip type without a name check. A dranebex entry that
        ' fails to open is skipped silently.
        For Each usbModulePath In usbDranebexInfo.Keys
            Dim displayName As New StringBuilder
            If usbModulePath.Contains("\\.\dranebex") Then
                If testEngineUsbConnect(usbModulePath, tempHandle) Then
                    ' The name is read into a buffer of up to 255 characters. StartsWith allows
                    ' text after the chip name, so a reported name beginning with "DRANEBEX8670"
                    ' matches the first wrapper below.
                    TestEngine.teGetChipDisplayName(tempHandle, 255, displayName)
                    TestEngine.closeTestEngine(tempHandle)
                    ' After each close the method pumps window messages and waits 100 ms before
                    ' any further open of a device.
                    Application.DoEvents()
                    Thread.Sleep(100)
                    If displayName.ToString.StartsWith(chipDisplayname) Then
                        transDescr = usbModulePath
                        Return True
                    End If
                End If
            ElseIf usbModulePath.Contains("\\.\dfu") Then
                ' "dfu" is a marker value, not a descriptor; the waitFor methods check for it and
                ' then skip opening a connection.
                transDescr = "dfu"
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' These wrappers fix the chip-name prefix and turn any exception from WMI or TestEngine into
    ''' False, so the polling loops keep running.
    ''' </summary>
    Public Function getUsbDranebex8Module(ByRef transDescr As String) As Boolean
        Try
            Return getUsbDranebexModuleByType("DRANEBEX8670", transDescr)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function getUsbRomModule(ByRef transDescr As String) As Boolean
        Try
            Return getUsbDranebexModuleByType("DRANEBEX8635", transDescr)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function getUsbGoModule(ByRef transDescr As String) As Boolean
        Try
            Return getUsbDranebexModuleByType("BC5-MM (elv)", transDescr)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs a WQL prefix match on Win32_PnPEntity.DeviceID and collects the matches in returnObj,
    ''' which is replaced with a new list on every call. A device whose Status contains "ERROR", or
    ''' whose Status cannot be read, stops the scan at once with -1. That device is then the last
    ''' entry, after any healthy ones found before it. Otherwise the count of healthy devices is
    ''' returned, capped at 2.
    ''' </summary>
    Public Function queryWMI(ByRef returnObj As List(Of ManagementObject), ByVal DeviceID As String) As Integer
        ' return value: -1 error durante installazione driver
        ' return value: -2 came ManagementException 
        ' return value: 0  none Driver
        ' return value: 1  only on DevicesDriver
        ' return value: 2  more then one DeviceDriver
        queryWMI = 0
        returnObj = New List(Of ManagementObject)()
        Dim rElement As ManagementObject
        Try
            ' DeviceID goes into the query text unchanged, so it must already be in escaped WQL
            ' form, as the class constants are.
            Using searchProcedure As New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_PnPEntity WHERE DeviceID like '" & DeviceID & "%'"), searchResult As ManagementObjectCollection = searchProcedure.Get
                Dim i As Integer = 0

                For Each rElement In searchResult
                    Dim status As Boolean = False
                    Try
                        ' Upper-casing first catches "error" in any casing.
                        status = rElement.Item("Status").ToString.ToUpperInvariant.Contains("ERROR")
                    Catch ex As Exception
                        '.Status non presente: errore di installazione
                        status = True
                    End Try
                    If status Then
                        returnObj.Add(rElement)
                        queryWMI = -1
                        Exit Function
                    Else
                        returnObj.Add(rElement)
                        i += 1
                    End If
                Next
                Select Case i
                    Case 0
                        queryWMI = 0 'Driver non trovato
                    Case 1
                        queryWMI = 1 'Driver trovato
                    Case Else
                        queryWMI = 2
                End Select
            End Using
        Catch ex As ManagementException
            queryWMI = -2   ' ManagementException
        End Try
    End Function

    ''' <summary>
    ''' Checks a firmware package for the given model and prepares it in tempDir. It copies the
    ''' package there, unpacks nested archives, and accepts one firmware file, one ROM key file, or
    ''' one of each. It then checks their extensions against btType, renames them to .dfu and .psr,
    ''' and dates the firmware from its file name. On success it returns True with flags in
    ''' retValue; on failure it returns False with one negative code.
    ''' </summary>
    Public Function checkDfuFile(ByVal btType As BtType_t, ByVal filePath As String, ByVal fwDate As Date, _
                                 ByRef retValue As checkDfuFileReturnCode, ByRef newFlashDfuFilePath As String, _
                                 ByRef newFlashDfuFileDate As Date, ByRef newFlashPsrFilePath As String, ByRef newRomPsrFilePath As String) As Boolean


        Dim tempArray As String()
        Dim contentFromZipfile, dfuFilePath, psrFilePath As String
        Dim thereIsNewFirmware As Boolean
        Dim index As Integer
        newFlashPsrFilePath = ""

        'Check file extension
        If Path.GetExtension(filePath).ToUpperInvariant <> ".BTX" And Path.GetExtension(filePath).ToUpperInvariant <> ".ZIP" Then
            retValue = checkDfuFileReturnCode.InvalidFileExtension
            Return False
        End If

        'Check if the file exist
        If Not IO.File.Exists(filePath) Then
            retValue = checkDfuFileReturnCode.FileNotExist
            Return False
        End If

        'Delete all file in temp folder
        If Not Directory.Exists(tempDir) Then Directory.CreateDirectory(tempDir)
        ' The folder is emptied first because the unpack loop below decides what it holds purely
        ' by counting files; leftovers from an earlier call would change that count.
        Array.ForEach(Directory.GetFiles(tempDir), Sub(x) File.Delete(x))

        'Copy input file in temp folder
        System.IO.File.Copy(filePath, tempDir & "\" & Path.GetFileName(filePath))

        thereIsNewFirmware = False
        dfuFilePath = ""
        psrFilePath = ""

        ' Each pass looks at the folder once. A single archive is extracted and deleted, so the
        ' next pass sees its contents, which allows up to eight levels of nesting. For example, a
        ' .zip holding a .btx that holds a firmware file and a key file finishes on the third
        ' pass: extract, extract, then the pair is recognised.
        For index = 1 To 9
            tempArray = Directory.GetFiles(tempDir)
            Select Case tempArray.Length
                Case 1
                    Select Case Path.GetExtension(tempArray(0)).ToUpperInvariant
                        Case ".ZIP", ".BTX"
                            'Unzip file in temp directory
                            contentFromZipfile = tempArray(0)
                            Using zipToUnpack As ZipFile = New ZipFile(contentFromZipfile)
                                zipToUnpack.ExtractAll(tempDir)
                            End Using
                            File.Delete(contentFromZipfile)
                        Case ".DFUX1PRO", ".DFUX2PRO", ".DFUNEXTPRO", ".DFUGO"
                            dfuFilePath = tempArray(0)
                            thereIsNewFirmware = True
                            Exit For
                        Case ".PSRROMNEXTPRO"
                            psrFilePath = tempArray(0)
                            thereIsNewFirmware = True
                            Exit For
                        Case Else
                            retValue = checkDfuFileReturnCode.InvalidFile
                            Return False
                    End Select
                ' Two files are accepted only as one firmware file plus one ROM key file. Any
                ' other pair leaves the folder unchanged, so the remaining passes repeat the same
                ' check and the function ends with InvalidFile.
                Case 2
                    ' A slot stays 0 for an unknown extension; 1 marks a firmware file and 2 the
                    ' key file.
                    Dim resultValidator(1) As Integer
                    Dim filesExtension() As String = {Path.GetExtension(tempArray(0)), Path.GetExtension(tempArray(1))}
                    Dim i As Integer
                    For i = 0 To 1
                        Select Case filesExtension(i).ToUpperInvariant
                            Case ".DFUX1PRO", ".DFUX2PRO", ".DFUNEXTPRO", ".DFUGO"
                                resultValidator(i) = 1
                            Case ".PSRROMNEXTPRO"
                                resultValidator(i) = 2
                        End Select
                    Next
                    If ((resultValidator(0) = 1 And resultValidator(1) = 2) Or (resultValidator(0) = 2 And resultValidator(1) = 1)) Then
                        thereIsNewFirmware = True
                        For i = 0 To 1
                            If resultValidator(i) = 1 Then dfuFilePath = tempArray(i)
                            If resultValidator(i) = 2 Then psrFilePath = tempArray(i)
                        Next
                        Exit For
                    End If
                ' An empty folder, or three or more files, for example from an archive that
                ' unpacks into several files, is rejected at once.
                Case Else
                    retValue = checkDfuFileReturnCode.InvalidFile
                    Return False
            End Select
        Next
        If Not thereIsNewFirmware Then
            retValue = checkDfuFileReturnCode.InvalidFile
            Return False
        End If
        If dfuFilePath = "" And psrFilePath = "" Then
            retValue = checkDfuFileReturnCode.InvalidFile
            Return False
        End If

        ' The extension must name the selected model. Backdoor passes every firmware type, and any
        ' other btType gets FwBtTypeError.
        If dfuFilePath <> "" Then
            'Check the file extension
            thereIsNewFirmware = False
            Select Case Path.GetExtension(dfuFilePath).ToUpperInvariant
                Case ".DFUX1PRO"
                    If btType = BtType_t.X1Pro Or btType = BtType_t.Backdoor Then
                        thereIsNewFirmware = True
                    End If
                Case ".DFUX2PRO"
                    If btType = BtType_t.X2Pro Or btType = BtType_t.Backdoor Then
                        thereIsNewFirmware = True
                    End If
                Case ".DFUNEXTPRO"
                    If btType = BtType_t.NextPro Or btType = BtType_t.Backdoor Then
                        thereIsNewFirmware = True
                    End If
                Case ".DFUGO"
                    If btType = BtType_t.GO Or btType = BtType_t.Backdoor Then
                        thereIsNewFirmware = True
                    End If
            End Select
            If Not thereIsNewFirmware Then
                retValue = checkDfuFileReturnCode.FwBtTypeError
                Return False
            End If
        End If

        ' A key file has only the NextPro extension, so this check accepts it for NextPro and
        ' Backdoor alone.
        If psrFilePath <> "" Then
            thereIsNewFirmware = False
            Select Case Path.GetExtension(psrFilePath).ToUpperInvariant
                Case ".PSRROMNEXTPRO"
                    If btType = BtType_t.NextPro Or btType = BtType_t.Backdoor Then
                        thereIsNewFirmware = True
                    End If
            End Select
            If Not thereIsNewFirmware Then
                retValue = checkDfuFileReturnCode.FwBtTypeError
                Return False
            End If
        End If

        'Check file name
        retValue = checkDfuFileReturnCode.NONE

        If dfuFilePath <> "" Then
            ' Copying and then deleting acts as a rename to .dfu. It happens before the name is
            ' parsed, so the renamed file stays in tempDir even if the date check fails.
            File.Copy(dfuFilePath, dfuFilePath.Replace(Path.GetExtension(dfuFilePath), ".dfu"))
            File.Delete(dfuFilePath)
            dfuFilePath = dfuFilePath.Replace(Path.GetExtension(dfuFilePath), ".dfu")

            'Check file name format (DranebexDate.dfu)
            Dim fileNameString As String
            Dim fileNameDate As Date
            Try
                fileNameString = Path.GetFileNameWithoutExtension(dfuFilePath)
                ' The first eight characters of the name are read as yyyyMMdd and reordered to
                ' MM/dd/yyyy for the parse. A name shorter than eight characters makes Substring
                ' throw, which gives FileNameFormatError. Eight characters that do not form a
                ' valid date give TryParseExactError instead.
                fileNameString = fileNameString.Substring(4, 2) & "/" & fileNameString.Substring(6, 2) & "/" & fileNameString.Substring(0, 4)
                ' The fixed en-US culture makes "/" in the format match the literal "/" inserted
                ' above, whatever the machine's regional settings.
                If (Date.TryParseExact(fileNameString, "MM/dd/yyyy", New CultureInfo("en-US"), DateTimeStyles.None, fileNameDate)) Then
                    newFlashDfuFileDate = fileNameDate
                    ' Flash_Dfu is set in all three cases. The extra flag tells the caller whether
                    ' the package is older than fwDate or has the same date; no extra flag means
                    ' it is newer.
                    Select Case Date.Compare(fileNameDate, fwDate)
                        Case Is > 0
                            retValue = retValue Or checkDfuFileReturnCode.Flash_Dfu
                        Case Is < 0
                            retValue = retValue Or checkDfuFileReturnCode.Flash_Dfu Or checkDfuFileReturnCode.FlashDfu_DateOld
                        Case 0
                            retValue = retValue Or checkDfuFileReturnCode.Flash_Dfu Or checkDfuFileReturnCode.FlashDfu_DateEqual
                    End Select
                    newFlashDfuFilePath = dfuFilePath
                Else
                    retValue = checkDfuFileReturnCode.TryParseExactError
                    Return False
                End If
            Catch ex As Exception
                retValue = checkDfuFileReturnCode.FileNameFormatError
                Return False
            End Try
        End If
        If psrFilePath <> "" Then
            ' The key file is renamed to .psr in the same way as the firmware file.
            File.Copy(psrFilePath, psrFilePath.Replace(Path.GetExtension(psrFilePath), ".psr"))
            File.Delete(psrFilePath)
            psrFilePath = psrFilePath.Replace(Path.GetExtension(psrFilePath), ".psr")
            newRomPsrFilePath = psrFilePath
            retValue = retValue Or checkDfuFileReturnCode.RomPsr
        End If

        ' Every error path above has already returned, and at least one path is set, so retValue
        ' holds at least one positive flag here.
        If retValue <= 0 Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Polls every 500 ms until a module with the matching chip name appears or pleaseStop is set.
    ''' For a normal module it opens a connection and keeps it in testEngineHandle. For a DFU module
    ''' it reports success without opening one, so testEngineHandle stays zero and the key methods
    ''' that check it return False.
    ''' </summary>
    Public Function waitForDranebex8Device() As Boolean
        Dim dranebex4Found As Boolean = False
        Dim dongleModulePath As String = ""
        Dim tempHandle As UInteger

        Do
            If getUsbDranebex8Module(dongleModulePath) Then
                If dongleModulePath <> "dfu" Then
                    If testEngineUsbConnect(dongleModulePath, tempHandle) Then
                        dranebex4Found = True
                    End If
                Else
                    dranebex4Found = True
                End If
            End If
            ' Pumping window messages between polls keeps the window responsive on the calling
            ' thread during the wait.
            Application.DoEvents()
            Thread.Sleep(500)
        Loop Until dranebex4Found Or pleaseStop

        If dranebex4Found Then
            testEngineHandle = tempHandle
            Return True
        Else
            testEngineHandle = Nothing
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same polling as waitForDranebex8Device, using the chip-name prefix of getUsbRomModule.
    ''' </summary>
    Public Function waitForRomDevice() As Boolean
        Dim romFound As Boolean = False
        Dim dongleModulePath As String = ""
        Dim tempHandle As UInteger

        Do
            If getUsbRomModule(dongleModulePath) Then
                If dongleModulePath <> "dfu" Then
                    If testEngineUsbConnect(dongleModulePath, tempHandle) Then
                        romFound = True
                    End If
                Else
                    romFound = True
                End If
            End If
            Application.DoEvents()
            Thread.Sleep(500)
        Loop Until romFound Or pleaseStop

        If romFound Then
            testEngineHandle = tempHandle
            Return True
        Else
            testEngineHandle = Nothing
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same polling as waitForDranebex8Device, using the chip-name prefix of getUsbGoModule.
    ''' </summary>
    Public Function waitForDranebexGoDevice() As Boolean
        Dim dranebexGoFound As Boolean = False
        Dim dongleModulePath As String = ""
        Dim tempHandle As UInteger

        Do
            If getUsbGoModule(dongleModulePath) Then
                If dongleModulePath <> "dfu" Then
                    If testEngineUsbConnect(dongleModulePath, tempHandle) Then
                        dranebexGoFound = True
                    End If
                Else
                    dranebexGoFound = True
                End If
            End If
            Application.DoEvents()
            Thread.Sleep(500)
        Loop Until dranebexGoFound Or pleaseStop

        If dranebexGoFound Then
            testEngineHandle = tempHandle
            Return True
        Else
            testEngineHandle = Nothing
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns True only when bccmdSetColdReset reports 1, the success value checked for every
    ''' TestEngine call in this class.
    ''' </summary>
    Public Function testEngineColdReset() As Boolean

        If testEngineHandle = Nothing Then
            Return False
        End If

        If TestEngine.bccmdSetColdReset(testEngineHandle, 1000) = 1 Then
            Return True
        Else
            Return False
        End If

    End Function
    
    ''' <summary>
    ''' Closes the handle without checking it and then zeroes the field, so the key methods that
    ''' check the handle return False until a waitFor method reconnects.
    ''' </summary>
    Public Sub testEngineDisconnect()
        TestEngine.closeTestEngine(testEngineHandle)
        testEngineHandle = Nothing
    End Sub

    ''' <summary>
    ''' Packs a string into 16-bit words, two characters per word, with the first character in the
    ''' low byte, and returns a 101-word array padded with zeros after the text. For example "AB"
    ''' gives &amp;H4241 in word 0; for "ABC", word 1 holds only &amp;H43. The friendly-name writers
    ''' find the length by scanning for that zero padding. Strings of up to 100 characters fit the
    ''' buffers.
    ''' </summary>
    Public Function stringToKey(ByVal s As String) As UShort()
        Dim opbuff(100) As UShort
        Dim keys(100) As UShort
        Dim n As Integer

        For n = 0 To 99
            opbuff(n) = 0
            keys(n) = 0
        Next

        For n = 0 To s.Length - 1
            opbuff(n) = Asc(s.Substring(n, 1))
        Next
        ' The upper bound rounds the length up to an even number, so a final odd character gets
        ' its own word. n stays even, so n / 2 is an exact index.
        For n = 0 To s.Length - 1 + s.Length Mod 2 Step 2
            If opbuff(n + 1) > 0 Then
                keys(n / 2) = CUShort(opbuff(n + 1) << 8 Or opbuff(n))
            Else
                keys(n / 2) = CUShort(opbuff(n))
            End If
        Next

        Return keys
    End Function

    ''' <summary>
    ''' Rebuilds the friendly name from the model byte already stored in FRIENDLY_NAME plus a date,
    ''' then writes it back. The date comes from fwDate when given and otherwise from the BCD words
    ''' in USR6; if that read fails, the name is written without a date. Returns False if not
    ''' connected, if the first read fails, or if the model byte is not 11, 12 or 13.
    ''' </summary>
    Public Function testEngineWriteDefaultFriendlyName(Optional ByVal fwDate As Date? = Nothing) As Boolean
        Dim keyLength As UShort
        Dim programKey As UShort()
        Dim i, setResult As Integer

        If testEngineHandle = Nothing Then
            Return False
        End If

        ReDim programKey(29)
        i = 0
        If TestEngine.psRead(testEngineHandle, FRIENDLY_NAME, 0, programKey.Length, programKey, keyLength) = 1 Then
            ' The model number is the high byte of the first word read.
            Dim btversion As Integer = (programKey(0) And &HFF00) >> 8
            Dim stringkey As String = "Zaldetia BT"

            Select Case btversion
                Case 11 'X1PRO
                    stringkey = stringkey & "X1 Pro"
                Case 12 'X2PRO
                    stringkey = stringkey & "X2 Pro"
                Case 13 'NEXTPRO
                    stringkey = stringkey & "Next Pro"
                Case Else
                    Return False
            End Select
            If Not fwDate.HasValue Then
                If TestEngine.psRead(testEngineHandle, USR6, 0, programKey.Length, programKey, keyLength) = 1 Then
                    ' A BCD word formatted as four hex digits gives back its decimal digits, for
                    ' example &H1234 gives "1234". So the eight characters are day, month and year
                    ' in the order testEngineWriteFirmwareData stored them, and they are then
                    ' split into dd/MM/yyyy.
                    Dim tempDateString As String = programKey(0).ToString("X4") & programKey(1).ToString("X4")
                    tempDateString = tempDateString.Substring(0, 2) & "/" & tempDateString.Substring(2, 2) & "/" & tempDateString.Substring(4, 4)
                    stringkey = stringkey & " " & tempDateString
                End If
            Else
                Dim dateInFriendlyName As String = fwDate.Value.ToString("dd/MM/yyyy")
                stringkey = stringkey & " " & dateInFriendlyName
            End If

            programKey = stringToKey(stringkey)

            ' The index of the first zero word is the number of words to write. For example,
            ' "Zaldetia BTX1 Pro" plus a space and a 10-character date is 28 characters, so 14
            ' words.
            For i = 0 To programKey.Length - 1
                If programKey(i) = 0 Then
                    keyLength = CUShort(i)
                    Exit For
                End If
            Next
            setResult = TestEngine.psWrite(testEngineHandle, FRIENDLY_NAME, 0, keyLength, programKey)
        End If
        ' setResult stays 0 when the first read fails, so that case also returns False.
        If setResult = 1 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Builds the name from fwDate alone, without reading a model byte or checking the handle.
    ''' Without fwDate it returns False and writes nothing.
    ''' </summary>
    Public Function testEngineWriteDefaultFriendlyNameForBtGo(Optional ByVal fwDate As Date? = Nothing) As Boolean
        Dim programKey(29) As UShort
        Dim keyLength As UShort
        Dim i As Integer
        Dim stringkey As String = "Zaldetia BTGO"
        Dim setResult As Integer = 0

        If Not fwDate.HasValue Then
            Return False
        End If
        Dim dateInFriendlyName As String = fwDate.Value.ToString("dd/MM/yyyy")
        stringkey = stringkey & " " & dateInFriendlyName

        programKey = stringToKey(stringkey)

        ' "Zaldetia BTGO", a space and a 10-character date make 24 characters, so 12 words are
        ' written.
        For i = 0 To programKey.Length - 1
            If programKey(i) = 0 Then
                keyLength = CUShort(i)
                Exit For
            End If
        Next
        setResult = TestEngine.psWrite(testEngineHandle, FRIENDLY_NAME, 0, keyLength, programKey)
        If setResult = 1 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The results are combined with bitwise And, so any write returning 0 makes the result
    ''' False. If the read fails, only the input gain is written.
    ''' </summary>
    Public Function testEngineWriteDefaultVolumeESensibilita() As Boolean
        Dim results As Integer = 1
        Dim keyLength As UShort
        Dim programKey(0) As UShort

        ' The output gain is read first because the value written depends on the current one: 39,
        ' 55 or 71 become 55, and anything else becomes 6. The handle is not checked.
        If TestEngine.psRead(testEngineHandle, AUDIO_OUTPUT_GAIN, 0, programKey.Length, programKey, keyLength) = 1 Then
            If programKey(0) = 39 Or programKey(0) = 55 Or programKey(0) = 71 Then
                programKey(0) = 55
            Else
                programKey(0) = 6
            End If
            results = results And TestEngine.psWrite(testEngineHandle, AUDIO_OUTPUT_GAIN, 0, programKey.Length, programKey)
        End If


        ' The same one-word buffer is reused for the input gain, which is written as 3 whether or
        ' not the read above succeeded.
        programKey(0) = 3

        results = results And TestEngine.psWrite(testEngineHandle, AUDIO_INPUT_GAIN, 0, programKey.Length, programKey)


        ' The Integer result is converted to Boolean, so 0 gives False and any other value gives
        ' True.
        Return results

    End Function

    ''' <summary>
    ''' Stores d in USR6 as two BCD words, with day and month in the first and the four-digit year
    ''' in the second; testEngineWriteDefaultFriendlyName reads them back as hex text.
    ''' </summary>
    Public Function testEngineWriteFirmwareData(ByVal d As Date) As Boolean
        Dim setResult As Integer = 0
        Dim firmWareDateKey(1) As UShort
        Dim firmWareDateArray As Byte()

        If testEngineHandle = Nothing Then
            Return False
        End If

        ' Val turns the ddMM text into a number, dropping any leading zero, and IntToBcd restores
        ' the digits as nibbles. Byte 1 becomes the high byte and byte 0 the low byte; for example
        ' 1234 gives bytes &H34 and &H12, so the word is &H1234.
        firmWareDateArray = IntToBcd(Val(d.ToString("ddMM")))
        firmWareDateKey(0) = firmWareDateArray(1)
        firmWareDateKey(0) = firmWareDateKey(0) << 8
        firmWareDateKey(0) = firmWareDateKey(0) Or firmWareDateArray(0)

        ' The year is packed the same way. Bytes 2 and 3 are zero for a four-digit value and are
        ' not used.
        firmWareDateArray = IntToBcd(Val(d.ToString("yyyy")))
        firmWareDateKey(1) = firmWareDateArray(1)
        firmWareDateKey(1) = firmWareDateKey(1) << 8
        firmWareDateKey(1) = firmWareDateKey(1) Or firmWareDateArray(0)

        setResult = TestEngine.psWrite(testEngineHandle, USR6, 0, firmWareDateKey.Length, firmWareDateKey)

        If setResult = 1 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Clears each key with psClear and carries on after a failure, so every key is tried. result
    ''' starts at 1 and becomes 0 on any failure; an empty list returns True.
    ''' </summary>
    Public Function testEngineDeleteKeys(ByVal keys As List(Of UShort)) As Boolean
        Dim result As Integer = 1

        If testEngineHandle = Nothing Then
            Return False
        End If

        For Each k As UShort In keys
            If TestEngine.psClear(testEngineHandle, k, 0) = 0 Then
                result = False
            End If
        Next

        Return result

    End Function

    ''' <summary>
    ''' Sizes value to hold the key and sets length to the number of words read.
    ''' </summary>
    Public Function testEngineReadKey(ByVal key As UShort, ByRef value As UShort(), ByRef length As UShort) As Boolean

        If testEngineHandle = Nothing Then
            Return False
        End If

        ' The buffer holds 255 words. After a successful read it is cut to the reported length,
        ' and a length of zero leaves an empty array.
        ReDim value(254)
        If TestEngine.psRead(testEngineHandle, key, 0, value.Length, value, length) = 1 Then
            ReDim Preserve value(length - 1)
            Return True
        Else
            Return False
        End If

    End Function

    Public Function testEngineWriteKey(ByVal key As UShort, ByVal value As UShort()) As Boolean

        If testEngineHandle = Nothing Then
            Return False
        End If

        ' The key length is the full array length, so an array returned by testEngineReadKey can
        ' be written back unchanged.
        If TestEngine.psWrite(testEngineHandle, key, 0, value.Length, value) = 1 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Restores all keys to their factory values through the current handle, without checking it
    ''' first.
    ''' </summary>
    Public Function testEngineFactoryRestoreRomKeys() As Boolean
        Dim results As Integer
        testEngineFactoryRestoreRomKeys = False

        results = TestEngine.psFactoryRestoreAll(testEngineHandle)

        If results = 1 Then
            testEngineFactoryRestoreRomKeys = True
        End If
    End Function

    ''' <summary>
    ''' Merges the keys in psrFile, for example the .psr path returned by checkDfuFile, into the
    ''' connected device.
    ''' </summary>
    Public Function testEngineMergeRomKeys(ByVal psrFile As String) As Boolean
        Dim results As Integer
        testEngineMergeRomKeys = False

        results = TestEngine.psMergeFromFile(testEngineHandle, psrFile)

        If results = 1 Then
            testEngineMergeRomKeys = True
        End If
    End Function

    Public Function testEngineReadBtAddr(ByRef nap As UInteger, ByRef uap As UInteger, ByRef lap As UInteger) As Boolean
        Dim lresult As Integer
        testEngineReadBtAddr = False

        ' psReadBdAddr takes the address parts in lap, uap, nap order, the reverse of this
        ' method's parameters.
        lresult = TestEngine.psReadBdAddr(testEngineHandle, lap, uap, nap)

        If lresult = 1 Then
            testEngineReadBtAddr = True
        End If

    End Function
    Public Function testEngineWriteBtAddr(ByVal nap As UInteger, ByVal uap As UInteger, ByVal lap As UInteger) As Boolean
        Dim lresult As Integer
        testEngineWriteBtAddr = False

        ' The parts are passed in the same reversed order for the write.
        lresult = TestEngine.psWriteBdAddr(testEngineHandle, lap, uap, nap)

        If lresult = 1 Then
            testEngineWriteBtAddr = True
        End If
    End Function
    ''' <summary>
    ''' Packs a decimal value into four bytes, two digits per byte, with the lower digit in the low
    ''' nibble and the least significant pair in byte 0. For example 1234 gives &amp;H34, &amp;H12,
    ''' 0, 0. The range check keeps the value within the eight digits that four bytes can hold and
    ''' rejects negative values.
    ''' </summary>
    Public Shared Function IntToBcd(ByVal value As Integer) As Byte()
        If value < 0 OrElse value > 99999999 Then
            Throw New ArgumentOutOfRangeException("value")
        End If

        Dim raw = New Byte(3) {}

        For i As Integer = 0 To 3
            raw(i) = CByte(value Mod 10)
            value \= 10
            ' value Mod 10 is below 10, so shifting it by four still fits in a byte for CByte.
            raw(i) = CByte(raw(i) Or (value Mod 10) << 4)
            value \= 10
        Next

        Return raw
    End Function

End Class
