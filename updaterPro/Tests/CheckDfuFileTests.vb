''' <summary>
''' The rules of CsrFunctions.checkDfuFile on the firmware files it is given.
''' </summary>
Public Class CheckDfuFileTests

    ''' <summary>
    ''' xUnit makes a new class instance for each test, so every test gets its own CsrFunctions, its
    ''' own temporary folder in dir and fresh out values.
    ''' </summary>
    Private ReadOnly csr As New CsrFunctions
    Private ReadOnly dir As String = NewDir()
    ''' <summary>
    ''' Out values of the last Check call: the paths of the extracted flash DFU, flash PSR and ROM
    ''' PSR, and the date read from the DFU file name.
    ''' </summary>
    Private flashDfu, flashPsr, romPsr As String
    Private dfuDate As Date

    ''' <summary>
    ''' Passes the module date as text, with a default of 2020-01-01, which equals the date in names
    ''' starting 20200101. The assertion requires success to come with a code above zero and failure
    ''' with zero or less, so a mismatch fails here before the caller compares codes.
    ''' </summary>
    Private Function Check(ByVal btType As CsrFunctions.BtType_t, ByVal file As String, Optional ByVal moduleDate As String = "2020-01-01") As CsrFunctions.checkDfuFileReturnCode
        Dim code As CsrFunctions.checkDfuFileReturnCode
        Dim ok As Boolean = csr.checkDfuFile(btType, file, Date.Parse(moduleDate), code, flashDfu, dfuDate, flashPsr, romPsr)
        Assert.Equal(code > 0, ok)
        Return code
    End Function

    <Fact>
    Public Sub DfuDateIsComparedWithTheModuleDate()
        ' Flash_Dfu is the base result and date relations are OR-ed onto it as flags. A DFU of
        ' 2020-02-01 on a module of 2020-01-31 is newer and gives Flash_Dfu alone. A DFU of
        ' 2020-12-31 on a module of 2021-01-01 adds FlashDfu_DateOld. A DFU of 2020-01-01 on the
        ' default date adds FlashDfu_DateEqual.
        Dim r = CsrFunctions.checkDfuFileReturnCode.Flash_Dfu
        Assert.Equal(r, Check(CsrFunctions.BtType_t.X1Pro, Zip(dir, "a.zip", "20200201.dfuX1Pro"), "2020-01-31"))
        Assert.Equal(New Date(2020, 2, 1), dfuDate)
        ' The DFU comes out as an existing file with the same date stem and the extension
        ' .flashDfu.
        Assert.True(File.Exists(flashDfu) And flashDfu.EndsWith("20200201.flashDfu"))
        Assert.Equal(r Or CsrFunctions.checkDfuFileReturnCode.FlashDfu_DateOld, Check(CsrFunctions.BtType_t.X1Pro, Zip(dir, "b.zip", "20201231.dfuX1Pro"), "2021-01-01"))
        Assert.Equal(r Or CsrFunctions.checkDfuFileReturnCode.FlashDfu_DateEqual, Check(CsrFunctions.BtType_t.X1Pro, Zip(dir, "c.zip", "20200101.dfuX1Pro")))
        ' A stem that is not a date gives FileNameFormatError alone, with no Flash_Dfu bit.
        Assert.Equal(CsrFunctions.checkDfuFileReturnCode.FileNameFormatError, Check(CsrFunctions.BtType_t.X1Pro, Zip(dir, "d.zip", "firmware.dfuX1Pro")))
    End Sub

    <Fact>
    Public Sub OnlyListedExistingFilesAreRead()
        ' A date-like name with the wrong extension is refused for its extension. A missing
        ' archive is refused as not existing.
        File.WriteAllText(Path.Combine(dir, "20210315.txt"), "")
        Assert.Equal(CsrFunctions.checkDfuFileReturnCode.InvalidFileExtension, Check(CsrFunctions.BtType_t.X1Pro, Path.Combine(dir, "20210315.txt")))
        Assert.Equal(CsrFunctions.checkDfuFileReturnCode.FileNotExist, Check(CsrFunctions.BtType_t.X1Pro, Path.Combine(dir, "none.zip")))
        File.WriteAllText(Path.Combine(dir, "20210315.dfuX1Pro"), "")
        ' An empty DFU outside any archive passes, so this result rests on the name and extension
        ' alone.
        Assert.Equal(CsrFunctions.checkDfuFileReturnCode.Flash_Dfu, Check(CsrFunctions.BtType_t.X1Pro, Path.Combine(dir, "20210315.dfuX1Pro")))
    End Sub

    <Fact>
    Public Sub ArchivesAreUnpackedUnlessAnEntryLeavesTheTempFolder()
        Zip(dir, "inner.zip", "20210315.dfuX1Pro")
        ' A .btx archive holding a zip that holds the DFU is unpacked through both levels.
        Assert.Equal(CsrFunctions.checkDfuFileReturnCode.Flash_Dfu, Check(CsrFunctions.BtType_t.X1Pro, Zip(dir, "outer.btx", "inner.zip")))
        ' An entry whose name climbs out with ../ makes the whole archive InvalidFile. So does an
        ' archive with no firmware entry.
        Assert.Equal(CsrFunctions.checkDfuFileReturnCode.InvalidFile, Check(CsrFunctions.BtType_t.X1Pro, Zip(dir, "escape.zip", "../20210315.dfuX1Pro")))
        Assert.Equal(CsrFunctions.checkDfuFileReturnCode.InvalidFile, Check(CsrFunctions.BtType_t.X1Pro, Zip(dir, "other.zip", "readme.txt")))
    End Sub

    <Fact>
    Public Sub FirmwareMustFitTheModuleType()
        Dim typeError = CsrFunctions.checkDfuFileReturnCode.FwBtTypeError
        ' The extension must fit the module type, so X2Pro firmware on an X1Pro module gives
        ' FwBtTypeError.
        Assert.Equal(typeError, Check(CsrFunctions.BtType_t.X1Pro, Zip(dir, "a.zip", "20210315.dfuX2Pro")))
        ' A further suffix after X1Pro is still accepted for X1Pro, and a Backdoor module takes a
        ' dfuGo file.
        Assert.Equal(CsrFunctions.checkDfuFileReturnCode.Flash_Dfu, Check(CsrFunctions.BtType_t.X1Pro, Zip(dir, "b.zip", "20210315.dfuX1ProMWE")))
        Assert.Equal(CsrFunctions.checkDfuFileReturnCode.Flash_Dfu, Check(CsrFunctions.BtType_t.Backdoor, Zip(dir, "c.zip", "20210315.dfuGo")))
        ' PSR files have their own pairing. psrBtX1Pro is accepted by X1ProMWE but refused by
        ' X1ProS, and psrRomNextPro is refused on X1Pro.
        Assert.Equal(CsrFunctions.checkDfuFileReturnCode.Flash_Psr, Check(CsrFunctions.BtType_t.X1ProMWE, Zip(dir, "d.zip", "a.psrBtX1Pro")))
        Assert.Equal(typeError, Check(CsrFunctions.BtType_t.X1ProS, Zip(dir, "e.zip", "a.psrBtX1Pro")))
        Assert.Equal(typeError, Check(CsrFunctions.BtType_t.X1Pro, Zip(dir, "f.zip", "a.psrRomNextPro")))
    End Sub

    <Fact>
    Public Sub TwoOrThreeFilesMustBeOneOfEachKind()
        ' The flags of several files in one archive are OR-ed together.
        Dim f = CsrFunctions.checkDfuFileReturnCode.Flash_Dfu Or CsrFunctions.checkDfuFileReturnCode.Flash_Psr
        Assert.Equal(f, Check(CsrFunctions.BtType_t.X1Pro, Zip(dir, "a.zip", "20210315.dfuX1Pro", "a.psrBtX1Pro")))
        ' The flash PSR keeps its stem and gets the extension .flashPsr.
        Assert.True(flashPsr.EndsWith("a.flashPsr"))
        ' Three files, one of each kind, give all three flags, and the ROM PSR becomes b.romPsr.
        Assert.Equal(f Or CsrFunctions.checkDfuFileReturnCode.Rom_Psr, Check(CsrFunctions.BtType_t.NextPro, Zip(dir, "b.zip", "20210315.dfuNextPro", "a.psrBtNextPro", "b.psrRomNextPro")))
        Assert.True(romPsr.EndsWith("b.romPsr"))
        ' A DFU with only a ROM PSR is refused, and so are two DFUs together, though each would
        ' pass alone.
        Assert.Equal(CsrFunctions.checkDfuFileReturnCode.InvalidFile, Check(CsrFunctions.BtType_t.NextPro, Zip(dir, "c.zip", "20210315.dfuNextPro", "b.psrRomNextPro")))
        Assert.Equal(CsrFunctions.checkDfuFileReturnCode.InvalidFile, Check(CsrFunctions.BtType_t.X1Pro, Zip(dir, "d.zip", "20210315.dfuX1Pro", "20210316.dfuX1Pro")))
    End Sub

End Class
