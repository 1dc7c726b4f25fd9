Imports Code = updaterPro.DranebexFunctions.checkDfuFileReturnCode
Imports BtType = updaterPro.DranebexFunctions.BtType_t

''' <summary>
''' The rules that updaterPro's jobs rest on: checkDfuFile's on packages, the texts of the six
''' languages, and the keys written through the TestEngine stand-in.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' xUnit creates a new instance for each test, so each case gets its own bench folder.
    ''' </summary>
    Private ReadOnly bench As New Bench(Bench.Flash)

    ''' <summary>
    ''' Codes are flags: a package can report Flash_Dfu and RomPsr together, and a date warning is
    ''' added to Flash_Dfu. fwDate is the headset's date, so 20200101 against a 20190315 package
    ''' gives FlashDfu_DateOld and 20190315 gives FlashDfu_DateEqual. Two .dfu files, or a name not
    ''' in the date-then-type form, are refused.
    ''' </summary>
    <Theory>
    <InlineData(BtType.NextPro, "20190315.dfuNEXTPRO", "p.zip", False, "20180101", Code.Flash_Dfu)>
    <InlineData(BtType.NextPro, "20190315.dfuNEXTPRO", "p.btx", True, "20200101", Code.Flash_Dfu Or Code.FlashDfu_DateOld)>
    <InlineData(BtType.NextPro, "20190315.dfuNEXTPRO", "p.zip", False, "20190315", Code.Flash_Dfu Or Code.FlashDfu_DateEqual)>
    <InlineData(BtType.NextPro, "20190315.psrROMNEXTPRO", "p.zip", False, "20180101", Code.RomPsr)>
    <InlineData(BtType.Backdoor, "20190315.dfuGO 20190315.psrROMNEXTPRO", "p.zip", True, "20180101", Code.Flash_Dfu Or Code.RomPsr)>
    <InlineData(BtType.X1Pro, "20190315.dfuNEXTPRO", "p.zip", False, "20180101", Code.FwBtTypeError)>
    <InlineData(BtType.X1Pro, "20190315.psrROMNEXTPRO", "p.zip", False, "20180101", Code.FwBtTypeError)>
    <InlineData(BtType.DetachAndReattach, "20190315.dfuNEXTPRO", "p.zip", False, "20180101", Code.FwBtTypeError)>
    <InlineData(BtType.NextPro, "20190315.dfuNEXTPRO", "p.rar", False, "20180101", Code.InvalidFileExtension)>
    <InlineData(BtType.NextPro, "", "p.zip", False, "20180101", Code.FileNotExist)>
    <InlineData(BtType.NextPro, "readme.txt", "p.zip", False, "20180101", Code.InvalidFile)>
    <InlineData(BtType.NextPro, "20190315.dfuNEXTPRO 20190316.dfuNEXTPRO", "p.zip", False, "20180101", Code.InvalidFile)>
    <InlineData(BtType.NextPro, "2019.dfuNEXTPRO", "p.zip", False, "20180101", Code.FileNameFormatError)>
    <InlineData(BtType.NextPro, "20191315.dfuNEXTPRO", "p.zip", False, "20180101", Code.TryParseExactError)>
    Public Sub CheckDfuFileJudgesAPackage(ByVal type As BtType, ByVal files As String, ByVal package As String, ByVal nested As Boolean, ByVal fwDate As String, ByVal expected As Code)
        ' With no files the path is never created, which is how the FileNotExist case arises.
        Dim path As String = IO.Path.Combine(bench.Folder, package)
        If files <> "" Then
            path = bench.Zip(package, files.Split(" "c).Select(Function(f) bench.Put(f)).ToArray)
            ' With nested set, the package goes inside inner.zip and that goes inside a new
            ' archive of the same name, so checkDfuFile must open archives two levels deep.
            If nested Then path = bench.Zip(package, bench.Zip("inner.zip", path))
        End If
        ' tempDir is set so that the extracted files land in the bench folder.
        Dim dranebex As New DranebexFunctions With {.tempDir = IO.Path.Combine(bench.Folder, "temp")}
        Dim returned As Code, dfuPath As String = "", dfuDate As Date, flashPsrPath As String = "", romPsrPath As String = ""

        ' The Boolean result is True exactly when the code is above zero, so every error code is
        ' zero or below.
        Assert.Equal(expected > 0, dranebex.checkDfuFile(type, path, Date.ParseExact(fwDate, "yyyyMMdd", Nothing), returned, dfuPath, dfuDate, flashPsrPath, romPsrPath))

        Assert.Equal(expected, returned)
        ' A flashing result must come with the path of the extracted .dfu and the date taken from
        ' its file name.
        If returned > 0 AndAlso (returned And Code.Flash_Dfu) <> 0 Then
            Assert.Equal("firmware", IO.File.ReadAllText(dfuPath))
            Assert.Equal(New Date(2019, 3, 15), dfuDate)
        End If
        ' romPsrPath points at an existing .psr file only when RomPsr is set.
        Assert.Equal(returned > 0 AndAlso (returned And Code.RomPsr) <> 0, romPsrPath.EndsWith(".psr") AndAlso IO.File.Exists(romPsrPath))
    End Sub

    ''' <summary>
    ''' Every index must have a non-blank text in all six languages, and the six must all differ,
    ''' which catches a text left untranslated.
    ''' </summary>
    <Fact>
    Public Sub EveryLanguageHasItsOwnTextForEveryMessage()
        For Each index As Integer In {0, 1, 3, 6, 8, 11, 12, 14, 15, 16, 17, 19, 20, 21, 22, 23, 24}
            Dim texts As String() = [Enum].GetValues(GetType(Language.Language_t)).Cast(Of Language.Language_t).Select(Function(l) Language.getLangStr(l, index)).ToArray
            Assert.Equal(6, texts.Where(Function(t) t.Trim <> "").Distinct.Count)
        Next
    End Sub

    ''' <summary>
    ''' Sets the bench variable in this process, because DranebexFunctions runs here rather than in
    ''' a child process. It then opens device 0 and keeps the handle in testEngineHandle.
    ''' </summary>
    Private Function Connected(ByVal ParamArray keys As String()) As DranebexFunctions
        bench.SetKeys(0, keys)
        Environment.SetEnvironmentVariable("DRANEBEX_BENCH", bench.Folder)
        Dim dranebex As New DranebexFunctions
        Assert.True(dranebex.testEngineUsbConnect("\\.\dranebex0", dranebex.testEngineHandle))
        Return dranebex
    End Function

    ''' <summary>
    ''' With a date, the name's tail comes from that date; with none, it comes from the headset's
    ''' &amp;0290, which is 1805 2020 here. For model 0E00 nothing is written and the call returns
    ''' False.
    ''' </summary>
    <Theory>
    <InlineData("0B00", True, True, "5854 2031 7250 206F 3531 302F 2F33 3032 3931")>
    <InlineData("0D00", False, True, "4E54 7865 2074 7250 206F 3831 302F 2F35 3032 3032")>
    <InlineData("0E00", True, False, "0E00")>
    Public Sub FriendlyNameTakesTheModelAndTheDate(ByVal model As String, ByVal withDate As Boolean, ByVal written As Boolean, ByVal name As String)
        Dim dranebex As DranebexFunctions = Connected("&0108 = " & model, "&0290 = 1805 2020")

        Assert.Equal(written, dranebex.testEngineWriteDefaultFriendlyName(If(withDate, New Date(2019, 3, 15), New Date?)))

        Assert.Equal(If(written, "615A 646C 7465 6169 4220 ", "") & name, bench.Keys(0)("&0108"))
    End Sub

    ''' <summary>
    ''' 0027 becomes 0037 and 0028 becomes 0006. The mic gain key &amp;01B8 is set to 0003 in both
    ''' cases.
    ''' </summary>
    <Theory>
    <InlineData("0027", "0037")>
    <InlineData("0028", "0006")>
    Public Sub VolumeBecomesOneOfTwoLevelsAndMicGainThree(ByVal volume As String, ByVal expected As String)
        Dim dranebex As DranebexFunctions = Connected("&01B7 = " & volume)

        Assert.True(dranebex.testEngineWriteDefaultVolumeESensibilita())

        Assert.Equal(expected, bench.Keys(0)("&01B7"))
        Assert.Equal("0003", bench.Keys(0)("&01B8"))
    End Sub

End Class
