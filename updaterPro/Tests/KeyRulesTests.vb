''' <summary>
''' How CsrFunctions packs texts and dates into PS keys, and the friendly-name rules, on a
''' stand-in module.
''' </summary>
Public Class KeyRulesTests

    Private ReadOnly csr As New CsrFunctions

    <Fact>
    Public Sub TextIsPackedTwoCharactersAWordLowByteFirst()
        ' Each word holds two characters, the first in the low byte: "AB" gives &H4241 and " C"
        ' gives &H4320. With an odd length the last character sits alone, so "ABC" ends in &H0043,
        ' and a zero word follows the text.
        Dim keys As UShort() = csr.stringToKey("AB C")
        Assert.Equal(New UShort() {&H4241, &H4320, 0}, keys.Take(3).ToArray())
        Assert.Equal(New UShort() {&H4241, &H43, 0}, csr.stringToKey("ABC").Take(3).ToArray())
    End Sub

    <Fact>
    Public Sub BcdHoldsTwoDigitsAByte()
        ' The lowest two digits come first: 1234 gives 34, 12 and two zero bytes. Four bytes hold
        ' eight digits, so 99999999 is the largest value, and -1 or 100000000 throws
        ' ArgumentOutOfRangeException.
        Assert.Equal(New Byte() {&H34, &H12, 0, 0}, CsrFunctions.IntToBcd(1234))
        Assert.Equal(New Byte() {&H99, &H99, &H99, &H99}, CsrFunctions.IntToBcd(99999999))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() CsrFunctions.IntToBcd(-1))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() CsrFunctions.IntToBcd(100000000))
    End Sub

    ''' <summary>
    ''' Builds module csr0 from the chip name and keys, connects and runs the write, then
    ''' disconnects. It returns the write's result followed by the friendly-name key decoded to
    ''' text, or by nothing when that key is absent.
    ''' </summary>
    Private Function FriendlyName(ByVal chip As String, ByVal keys As String, ByVal write As Func(Of Boolean)) As String
        ' The library reads CSR_DEVICES as the test run started.
        Dim dev As String = Environment.GetEnvironmentVariable("CSR_DEVICES")
        ' Deleting the folder drops any module from an earlier call, so csr0 is the only module
        ' present.
        If Directory.Exists(dev) Then Directory.Delete(dev, True)
        ModulesIn(dev, chip, keys)
        ' CSR8670 is awaited as a CSR8 device and any other chip as a Go device.
        Assert.True(If(chip = "CSR8670", csr.waitForCsr8Device(), csr.waitForCsrGoDevice()))
        Dim written As Boolean = write()
        csr.testEngineDisconnect()
        Dim name As String = Key(dev, 0, CsrFunctions.FRIENDLY_NAME)
        Return written & " " & If(name Is Nothing, "", KeyText(name))
    End Function

    <Fact>
    Public Sub FriendlyNameComesFromTheHardwareTypeAndTheDate()
        Dim d As New Date(2021, 3, 15)
        ' Key &0296 selects the model text and the date is written as dd/MM/yyyy. When no date is
        ' passed, key &0292 = 0105 2020 supplies 01/05/2020.
        Assert.Equal("True Zaldetia BTX2 Pro S 15/03/2021", FriendlyName("CSR8670", "&0296 = 1800", Function() csr.testEngineWriteDefaultFriendlyName(d)))
        Assert.Equal("True Zaldetia BTNext Pro 01/05/2020", FriendlyName("CSR8670", "&0296 = 1000" & vbLf & "&0292 = 0105 2020", Function() csr.testEngineWriteDefaultFriendlyName()))
        ' An unknown &0296 value writes nothing and returns False. A module with no keys returns
        ' True but still has no name.
        Assert.Equal("False ", FriendlyName("CSR8670", "&0296 = 0100", Function() csr.testEngineWriteDefaultFriendlyName(d)))
        Assert.Equal("True ", FriendlyName("CSR8670", "", Function() csr.testEngineWriteDefaultFriendlyName(d)))
        ' The BtGo writer names a BC5-MM module with &0296 = 0100 but refuses &4300.
        Assert.Equal("True Zaldetia BTGO 15/03/2021", FriendlyName("BC5-MM (elv)", "&0296 = 0100", Function() csr.testEngineWriteDefaultFriendlyNameForBtGo(d)))
        Assert.Equal("False ", FriendlyName("BC5-MM (elv)", "&0296 = 4300", Function() csr.testEngineWriteDefaultFriendlyNameForBtGo()))
    End Sub

    <Fact>
    Public Sub MessagesComeInTheChosenLanguage()
        Assert.Equal("Upgrade canceled.", Language.getLangStr(Language.Language_t.EN, Language.Id_t.updateAborted))
        Assert.Equal("Upgrade annullato.", Language.getLangStr(Language.Language_t.IT, Language.Id_t.updateAborted))
        Assert.Equal("更新処理がキャンセルされました。", Language.getLangStr(Language.Language_t.JP, Language.Id_t.updateAborted))
        ' Every pair of language and message id must have a text that is not empty.
        For Each lang As Language.Language_t In [Enum].GetValues(GetType(Language.Language_t))
            For Each id As Language.Id_t In [Enum].GetValues(GetType(Language.Id_t))
                Assert.NotEqual("", Language.getLangStr(lang, id))
            Next
        Next
        Assert.Equal("Il firmware selezionato è lo stesso presente nel device." & vbCrLf & "Continuare?", Language.getLangStr(Language.Language_t.IT, Language.Id_t.fw_versionAlreadyInstalled))
        ' A value outside Language_t gives an empty text instead of throwing.
        Assert.Equal("", Language.getLangStr(CType(9, Language.Language_t), Language.Id_t.updateAborted))
    End Sub

End Class
