' Locates Bluetooth modules on USB through WMI, opens a TestEngine session to one, checks firmware
' packages, and reads or writes PS keys through that session. getUsbCsrModules lists normal-mode
' and DFU-mode devices via queryWMI, and getUsbCsrModuleByType probes each normal-mode device for
' its chip display name. The waitFor* methods repeat that probe until a module answers and leave
' its session in testEngineHandle. The methods from testEngineColdReset onward use this shared
' handle, so a wait must first succeed on a normal-mode module, and testEngineDisconnect closes
' the session. checkDfuFile works apart from the device: it unpacks a firmware file into tempDir
' and reports which images it holds.
Imports System.IO
Imports System.Management
Imports System.Threading
Imports System.Text
Imports Ionic.Zip


Public Class CsrFunctions
    ''' <summary>
    ''' Device-ID prefixes that queryWMI matches with LIKE '&lt;prefix&gt;%'. The doubled backslash
    ''' is how a single backslash in the device ID is written inside a WQL string. The first prefix
    ''' finds modules in normal mode, the second finds them in DFU mode.
    ''' </summary>
    Public Const CSR_PNPDeviceID As String = "USB\\VID_0A12&PID_0001"
    Public Const CSR_DFU_PNPDeviceID As String = "USB\\VID_0A12&PID_FFFF"
    Public Const CSR_VID As UShort = &HA12
    Public Const CSR_PID As UShort = &H1
    Public Const CSR_DFU_PID As UShort = &HFFFF

    ''' <summary>
    ''' PS key identifiers for user keys. USR8 holds the BCD firmware date written by
    ''' testEngineWriteFirmwareData, and the high byte of USR12's first word carries the hardware
    ''' type read by the friendly-name writers.
    ''' </summary>
    Public Const USR0 As UShort = 650
    Public Const USR1 As UShort = 651
    Public Const USR2 As UShort = 652
    Public Const USR3 As UShort = 653
    Public Const USR4 As UShort = 654
    Public Const USR5 As UShort = 655
    Public Const USR6 As UShort = 656
    Public Const USR7 As UShort = 657
    Public Const USR8 As UShort = 658
    Public Const USR9 As UShort = 659
    Public Const USR10 As UShort = 660
    Public Const USR11 As UShort = 661
    Public Const USR12 As UShort = 662
    Public Const USR13 As UShort = 663
    Public Const USR14 As UShort = 664
    Public Const USR15 As UShort = 665
    Public Const USR16 As UShort = 666
    Public Const USR17 As UShort = 667
    Public Const USR18 As UShort = 668
    Public Const USR19 As UShort = 669
    Public Const USR20 As UShort = 670

    ''' <summary>
    ''' PS key identifiers passed to TestEngine.psRead and psWrite by the friendly-name and gain
    ''' writers.
    ''' </summary>
    Public Const FRIENDLY_NAME As UShort = &H108
    Public Const PSKEY_LOCAL_SUPPORTED_FEATURES_BLOCK As Integer = &HEF
    Public Const AUDIO_INPUT_GAIN As UShort = &H1B8
    Public Const AUDIO_OUTPUT_GAIN As UShort = &H1B7


    ''' <summary>
    ''' Each waitFor* loop checks this flag after every attempt. Those loops call
    ''' Application.DoEvents, so a UI handler on the same thread can set it to end the wait with
    ''' False.
    ''' </summary>
    Public pleaseStop As Boolean = False

    ''' <summary>
    ''' Session handle shared by the testEngine* methods, where zero means no open session. Several
    ''' of those methods return False early when it is zero. The waitFor* methods set it and
    ''' testEngineDisconnect clears it.
    ''' </summary>
    Public testEngineHandle As UInt32

    Public testE2Handle As UInt32

    ''' <summary>
    ''' Scratch folder for checkDfuFile. Its top-level files are deleted at the start of every call,
    ''' so paths returned by one call stop existing after the next.
    ''' </summary>
    Public tempDir As String = Constants.appPath & "\temp"

    ''' <summary>
    ''' Hardware model the caller expects. In checkDfuFile, Backdoor accepts every image extension,
    ''' while Unk and DetachAndReattach match none.
    ''' </summary>
    Public Enum BtType_t
        Unk
        NextPro
        X1Pro
        X2Pro
        NextProMWE
        X1ProMWE
        X2ProMWE
        X1ProS
        X2ProS
        XIL
        GO
        Mini
        DualMike
        Mesh
        Backdoor
        DetachAndReattach
    End Enum

    ''' <summary>
    ''' Positive values are bit flags that checkDfuFile ORs together on success. For example, a
    ''' flash DFU plus a flash PSR with an unchanged date gives 1 Or 2 Or 16 = 19. Negative values
    ''' are single error codes that replace any flags.
    ''' </summary>
    Public Enum checkDfuFileReturnCode
        NONE = 0
        Flash_Dfu = 1
        Flash_Psr = 2
        Rom_Psr = 4
        FlashDfu_DateOld = 8
        FlashDfu_DateEqual = 16
        FileNotExist = -1
        InvalidFileExtension = -2
        InvalidFile = -3
        FwBtTypeError = -4
        FileNameFormatError = -5
        TryParseExactError = -6
        UNEXPECTED = -101
    End Enum


    ''' <summary>
    ''' Ottiene tramite WMI i moduli USB CSR e ne allega il transDescr
    ''' </summary>
    ''' <param name="usbCsrInfo">dictionary avente come chiave il transDescr e come valore il DeviceID</param>
    ''' <returns>True in caso di rilevazione positiva, False se non trova moduli connessi</returns>
    Public Function getUsbCsrModules(ByRef usbCsrInfo As Dictionary(Of String, String)) As Boolean
        ' Keys are made-up names: \\.\csrN for normal-mode devices and \\.\dfuN for DFU-mode
        ' devices. Each group is numbered from 0, because queryWMI gives returnObj a new list on
        ' every call. An existing entry with the same key is overwritten.
        Dim returnObj As New List(Of ManagementObject)
        Dim returnValue As Boolean = False

        ' queryWMI results of -1 and -2 are below 1, so they are treated like no device. Counts of
        ' 1 and 2 both enter the loop.
        If Not queryWMI(returnObj, CSR_PNPDeviceID) < 1 Then
            For i As Integer = 0 To returnObj.Count - 1
                usbCsrInfo.Item("\\.\csr" & i.ToString) = returnObj.Item(i).ToString()
            Next
            returnValue = True
        End If

        If Not queryWMI(returnObj, CSR_DFU_PNPDeviceID) < 1 Then
            For i As Integer = 0 To returnObj.Count - 1
                usbCsrInfo.Item("\\.\dfu" & i.ToString) = returnObj.Item(i).ToString()
            Next
            returnValue = True
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' The ByRef parameter shadows the testEngineHandle field, so only the caller's variable is
    ''' set. A zero result from openTestEngine means failure and leaves that variable untouched.
    ''' </summary>
    Public Function testEngineUsbConnect(ByVal transDescr As String, ByRef testEngineHandle As UInt32) As Boolean
        Dim teH As UInt32 = TestEngine.openTestEngine(2, transDescr, 115200, 1000, 2000)
        If teH <> 0 Then
            testEngineHandle = teH
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Ottiene il transDescr del modulo del tipo (chipDisplayname) passato.
    ''' </summary>
    ''' <param name="chipDisplayname">Display Name del modello hw richiesto</param>
    ''' <param name="transDescr">Riferimenti al modulo di tipo (chipDisplayname)-CSR connesso</param>
    ''' <returns>True in caso di rilevazione positiva, False se non trova il modulo</returns>
    Public Function getUsbCsrModuleByType(ByVal chipDisplayname As String, ByRef transDescr As String) As Boolean
        ' Each normal-mode device is opened just long enough to read its chip display name, then
        ' closed before the next device is tried. A device matches when its name starts with
        ' chipDisplayname. A DFU-mode entry ends the search at once with transDescr set to the
        ' literal "dfu", whatever type was requested; callers test for that literal.
        Dim al As New Dictionary(Of String, String)
        getUsbCsrModules(al)
        Dim teHandle As Integer

        For Each transDescrRead As String In al.Keys
            Dim bufferChipDisplayname As New StringBuilder
            If transDescrRead.Contains("\\.\csr") Then
                If testEngineUsbConnect(transDescrRead, teHandle) Then
                    TestEngine.teGetChipDisplayName(teHandle, 255, bufferChipDisplayname)
                    TestEngine.closeTestEngine(teHandle)
                    ' Keeps the UI responsive and waits 100 ms after each probe session is closed.
                    Application.DoEvents()
                    Thread.Sleep(100)
                    If bufferChipDisplayname.ToString.StartsWith(chipDisplayname) Then
                        transDescr = transDescrRead
                        Return True
                    End If
                End If
            ElseIf transDescrRead.Contains("\\.\dfu") Then
                transDescr = "dfu"
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' This wrapper and the two below fix the chip display-name prefix and turn any exception
    ''' raised during enumeration or probing into False.
    ''' </summary>
    Public Function getUsbCsr8Module(ByRef transDescr As String) As Boolean
        Try
            Return getUsbCsrModuleByType("CSR8670", transDescr)
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function getUsbRomModule(ByRef transDescr As String) As Boolean
        Try
            Return getUsbCsrModuleByType("CSR8635", transDescr)
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function getUsbGoModule(ByRef transDescr As String) As Boolean
        Try
            Return getUsbCsrModuleByType("BC5-MM (elv)", transDescr)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Effetua la query interrogando Win32_PnPEntity in ManagementObjectSearcher
    ''' </summary>
    ''' <param name="returnObj">Reference all'oggetto tornato da ManagementObjectsearcher</param>
    ''' <param name="DeviceID">DeviceID da ricercare</param>
    ''' <returns>-2 = errore nella query WMI ; 0 = dispositivo non connesso ; 1 = dispositivo connesso ; 2 = più dispositivi connessi</returns>
    Public Function queryWMI(ByRef returnObj As List(Of ManagementObject), ByVal DeviceID As String) As Integer

        ' Besides the documented codes, -1 is returned as soon as a matching device reports a
        ' Status containing ERROR, or has a Status that cannot be read. That device is then the
        ' last item in returnObj. Only ManagementException maps to -2; any other exception reaches
        ' the caller.
        Dim returnValue As Integer = 0
        returnObj = New List(Of ManagementObject)
        Try
            'query the WMI object ManagementObjectSearcher
            Dim searcher As ManagementObjectSearcher = New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_PnPEntity WHERE DeviceID like '" & If(DeviceID, "").Replace("'", "\'") & "%'")
            Dim resultCount As Integer = 0
            For Each oReturn As ManagementObject In searcher.Get()
                Dim inError As Boolean = False
                Try
                    inError = oReturn.Item("Status").ToString.ToUpperInvariant.Contains("ERROR")
                Catch ex As Exception
                    inError = True
                End Try

                If inError Then
                    returnObj.Add(oReturn)
                    returnValue = -1
                    Return returnValue
                End If

                returnObj.Add(oReturn)
                'servono per tenere conto che sia connesso solo un modulo USB
                resultCount += 1
            Next

            If resultCount = 0 Then
                returnValue = 0
            ElseIf resultCount = 1 Then
                returnValue = 1
            Else
                'Errore: è collegato + di un modulo di BT USB
                returnValue = 2
            End If
        Catch err As ManagementException
            'errore durante la query dei dati WMI
            returnValue = -2
        End Try

        Return returnValue
    End Function


    ''' <summary>
    ''' Takes one firmware file, either an archive (.ZIP, .BTX or the third archive extension) or a
    ''' bare image, and unpacks it into tempDir. It returns the paths of up to three renamed images:
    ''' a flash DFU (.flashDfu), a flash PSR (.flashPsr) and a ROM PSR (.romPsr). Each image's
    ''' extension must fit btType. On success retValue holds the OR of the flags and the result is
    ''' True. On any coded failure retValue holds one negative code and the output paths stay empty.
    ''' Errors from copying or deleting files are not caught.
    ''' </summary>
    Public Function checkDfuFile(ByVal btType As BtType_t, ByVal filePath As String, ByVal fwDate As Date, ByRef retValue As checkDfuFileReturnCode, ByRef newFlashDfuFilePath As String, ByRef newFlashDfuFileDate As Date, ByRef newFlashPsrFilePath As String, ByRef newRomPsrFilePath As String) As Boolean
        ' Outputs start empty so that a failed call never leaves paths behind from an earlier
        ' call.
        newFlashDfuFilePath = ""
        newFlashPsrFilePath = ""
        newRomPsrFilePath = ""

        ' The extension is checked before anything touches the disk. The comparison ignores case
        ' because the extension is upper-cased before every comparison.
        If Path.GetExtension(filePath).ToUpperInvariant <> ".BTX" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".ZIP" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".ZALDETIAFIRMWARE" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".DFUX1PRO" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".DFUX2PRO" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".DFUXIL" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".DFUNEXTPRO" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".DFUGO" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".DFUX1PROMWE" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".DFUX2PROMWE" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".DFUNEXTPROMWE" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".DFUX1PROTFT" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".DFUX2PROTFT" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".DFUNEXTPROTFT" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".DFUX1PRO" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".DFUX2PRO" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".DFUBTX1PROS" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".DFUBTX2PROS" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".DFUNEXTPRO" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".DFUDUALMIKE" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".DFUBTMESH" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".DFUBTMINI" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".PSRDUALMIKE" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".PSRBTX1PRO" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".PSRBTX2PRO" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".PSRBTX1PROS" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".PSRBTX2PROS" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".PSRBTNEXTPRO" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".PSRBTMINI" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".PSRBTMESH" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".PSRROMNEXTPRO" And _
           Path.GetExtension(filePath).ToUpperInvariant <> ".PSRROMBTX2PROS" Then
            retValue = checkDfuFileReturnCode.InvalidFileExtension
            Return False
        End If

        If Not File.Exists(filePath) Then
            retValue = checkDfuFileReturnCode.FileNotExist
            Return False
        End If

        If Not Directory.Exists(tempDir) Then
            Directory.CreateDirectory(tempDir)
        End If

        ' tempDir must hold only this package, because the loop below decides by how many files it
        ' contains, so leftovers from an earlier call are deleted first.
        Array.ForEach(Directory.GetFiles(tempDir), Sub(x) File.Delete(x))
        File.Copy(filePath, tempDir & "\" & Path.GetFileName(filePath))

        Dim dfuFileFound As Boolean = False
        Dim flashDfuFilePath As String = ""
        Dim flashPsrFilePath As String = ""
        Dim romPsrFilePath As String = ""

        Dim cnt As Integer = 0
        ' Unwraps nested archives. Each pass that finds a single archive extracts it, deletes it
        ' and looks again. cnt stops the loop after nine passes with dfuFileFound still False,
        ' which gives InvalidFile.
        While True
            cnt = cnt + 1
            If Not cnt < 10 Then Exit While

            Dim dfuFiles As String() = Directory.GetFiles(tempDir)
            ' Zero files (an empty archive) and four or more files both fall to Case Else and give
            ' InvalidFile.
            Select Case dfuFiles.Length
                Case 1
                    Select Case Path.GetExtension(dfuFiles(0)).ToUpperInvariant
                        Case ".ZIP", ".BTX", ".ZALDETIAFIRMWARE"
                            Using objZip As New ZipFile(dfuFiles(0))
                                ' Every entry path is resolved and must stay under tempDir before
                                ' anything is extracted. An entry such as ..\x.dfuGo resolves
                                ' outside it, and the whole archive is rejected with InvalidFile.
                                Dim extractBase As String = Path.GetFullPath(tempDir).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
                                For Each entry As ZipEntry In objZip
                                    Dim entryTarget As String = Path.GetFullPath(Path.Combine(extractBase, entry.FileName))
                                    If Not entryTarget.StartsWith(extractBase, StringComparison.OrdinalIgnoreCase) Then
                                        objZip.Dispose()
                                        retValue = checkDfuFileReturnCode.InvalidFile
                                        Return False
                                    End If
                                Next
                                objZip.ExtractAll(tempDir)
                            End Using
                            ' The archive is deleted so that the next pass sees only its extracted
                            ' content.
                            File.Delete(dfuFiles(0))
                        ' A single image ends the search, and its category decides which output
                        ' path it fills.
                        Case ".DFUX1PRO", ".DFUX1PROMWE", ".DFUX1PROTFT", ".DFUBTX1PROS", ".DFUX2PRO", ".DFUX2PROMWE", ".DFUX2PROTFT", ".DFUBTX2PROS", ".DFUNEXTPRO", ".DFUNEXTPROMWE", ".DFUNEXTPROTFT", ".DFUXIL", ".DFUBTMINI", ".DFUGO", ".DFUDUALMIKE", ".DFUBTMESH"
                            flashDfuFilePath = dfuFiles(0)
                            dfuFileFound = True
                            Exit While
                        Case ".PSRBTX1PRO", ".PSRBTX1PROS", ".PSRBTX2PRO", ".PSRBTX2PROS", ".PSRBTNEXTPRO", ".PSRBTXIL", ".PSRBTMINI", ".PSRDUALMIKE", ".PSRBTMESH"
                            flashPsrFilePath = dfuFiles(0)
                            dfuFileFound = True
                            Exit While
                        Case ".PSRROMNEXTPRO", ".PSRROMBTX2PROS"
                            romPsrFilePath = dfuFiles(0)
                            dfuFileFound = True
                            Exit While
                        Case Else
                            retValue = checkDfuFileReturnCode.InvalidFile
                            Return False
                    End Select
                ' Two or three files must form a set. ext marks a flash DFU as 1, a flash PSR as
                ' 2, a ROM PSR as 3 and anything else as 0.
                Case 2, 3
                    Dim ext(dfuFiles.Length - 1) As Integer
                    Dim dfuTypes(dfuFiles.Length - 1) As String

                    For i = 0 To dfuFiles.Length - 1
                        ext(i) = 0
                        dfuTypes(i) = Path.GetExtension(dfuFiles(i))
                    Next

                    For i = 0 To dfuFiles.Length - 1
                        Select Case dfuTypes(i).ToUpperInvariant
                            Case ".DFUX1PRO", ".DFUX1PROMWE", ".DFUX1PROTFT", ".DFUBTX1PROS", ".DFUX2PRO", ".DFUX2PROMWE", ".DFUX2PROTFT", ".DFUBTX2PROS", ".DFUNEXTPRO", ".DFUNEXTPROMWE", ".DFUNEXTPROTFT", ".DFUXIL", ".DFUBTMINI", ".DFUGO", ".DFUDUALMIKE", ".DFUBTMESH"
                                ext(i) = 1
                            Case ".PSRBTX1PRO", ".PSRBTX1PROS", ".PSRBTX2PRO", ".PSRBTX2PROS", ".PSRBTNEXTPRO", ".PSRBTXIL", ".PSRBTMINI", ".PSRDUALMIKE", ".PSRBTMESH"
                                ext(i) = 2
                            Case ".PSRROMNEXTPRO", ".PSRROMBTX2PROS"
                                ext(i) = 3
                        End Select
                    Next

                    ' For n files, categories 1 to n must each occur exactly once. So two files
                    ' must be a flash DFU and a flash PSR, and three files must be one of each.
                    ' For a DFU plus a ROM PSR, ext is {1, 3}: category 2 occurs zero times, the
                    ' jump leaves dfuFileFound False, and the result is InvalidFile.
                    For i = 0 To dfuFiles.Length - 1
                        Dim cnt1 As Integer = 0
                        For cnt2 As Integer = 0 To dfuFiles.Length - 1
                            If ext(cnt2) = i + 1 Then cnt1 += 1
                        Next
                        If cnt1 <> 1 Then
                            GoTo dfuFileFoundNext
                        End If
                    Next

                    ' Reached only when the set is complete. The GoTo after this loop skips any
                    ' remaining passes of the While loop.
                    For i = 0 To dfuFiles.Length - 1
                        dfuFileFound = True
                        If ext(i) = 1 Then flashDfuFilePath = dfuFiles(i)
                        If ext(i) = 2 Then flashPsrFilePath = dfuFiles(i)
                        If ext(i) = 3 Then romPsrFilePath = dfuFiles(i)
                    Next
                    GoTo dfuFileFoundNext

                Case Else
                    retValue = checkDfuFileReturnCode.InvalidFile
                    Return False
            End Select
        End While

dfuFileFoundNext:

        If Not dfuFileFound Then
            retValue = checkDfuFileReturnCode.InvalidFile
            Return False
        End If

        ' Each image extension must match btType, and Backdoor passes every check. The MWE and TFT
        ' flash DFU variants accept both the base model and its MWE model. For example,
        ' .DFUX1PROTFT passes for X1Pro and X1ProMWE but not X1ProS, and plain .DFUX1PRO does not
        ' pass for X1ProMWE.
        If flashDfuFilePath <> "" Then
            dfuFileFound = False
            Select Case Path.GetExtension(flashDfuFilePath).ToUpperInvariant
                Case ".DFUX1PRO"
                    If (btType = BtType_t.X1Pro Or btType = BtType_t.Backdoor) Then dfuFileFound = True
                Case ".DFUX2PRO"
                    If (btType = BtType_t.X2Pro Or btType = BtType_t.Backdoor) Then dfuFileFound = True
                Case ".DFUXIL"
                    If (btType = BtType_t.XIL Or btType = BtType_t.Backdoor) Then dfuFileFound = True
                Case ".DFUNEXTPRO"
                    If (btType = BtType_t.NextPro Or btType = BtType_t.Backdoor) Then dfuFileFound = True
                Case ".DFUX1PROMWE", ".DFUX1PROTFT"
                    If (btType = BtType_t.X1Pro Or btType = BtType_t.Backdoor) Then dfuFileFound = True
                    If (btType = BtType_t.X1ProMWE Or btType = BtType_t.Backdoor) Then dfuFileFound = True
                Case ".DFUX2PROMWE", ".DFUX2PROTFT"
                    If (btType = BtType_t.X2Pro Or btType = BtType_t.Backdoor) Then dfuFileFound = True
                    If (btType = BtType_t.X2ProMWE Or btType = BtType_t.Backdoor) Then dfuFileFound = True
                Case ".DFUBTX1PROS"
                    If (btType = BtType_t.X1ProS Or btType = BtType_t.Backdoor) Then dfuFileFound = True
                Case ".DFUBTX2PROS"
                    If (btType = BtType_t.X2ProS Or btType = BtType_t.Backdoor) Then dfuFileFound = True
                Case ".DFUNEXTPROMWE", ".DFUNEXTPROTFT"
                    If (btType = BtType_t.NextPro Or btType = BtType_t.Backdoor) Then dfuFileFound = True
                    If (btType = BtType_t.NextProMWE Or btType = BtType_t.Backdoor) Then dfuFileFound = True
                Case ".DFUGO"
                    If (btType = BtType_t.GO Or btType = BtType_t.Backdoor) Then dfuFileFound = True
                Case ".DFUBTMINI"
                    If (btType = BtType_t.Mini Or btType = BtType_t.Backdoor) Then dfuFileFound = True
                Case ".DFUDUALMIKE"
                    If (btType = BtType_t.DualMike Or btType = BtType_t.Backdoor) Then dfuFileFound = True
                Case ".DFUBTMESH"
                    If (btType = BtType_t.Mesh Or btType = BtType_t.Backdoor) Then dfuFileFound = True
            End Select

            If Not dfuFileFound Then
                retValue = checkDfuFileReturnCode.FwBtTypeError
                Return False
            End If
        End If

        ' The flash PSR images for X1 Pro, X2 Pro and Next Pro also accept the matching MWE model.
        ' The S models, XIL, Mini, DualMike and Mesh accept only their own type.
        If flashPsrFilePath <> "" Then
            dfuFileFound = False
            Select Case Path.GetExtension(flashPsrFilePath).ToUpperInvariant
                Case ".PSRBTNEXTPRO"
                    If (btType = BtType_t.NextPro Or btType = BtType_t.NextProMWE Or btType = BtType_t.Backdoor) Then dfuFileFound = True
                Case ".PSRBTX1PRO"
                    If (btType = BtType_t.X1Pro Or btType = BtType_t.X1ProMWE Or btType = BtType_t.Backdoor) Then dfuFileFound = True
                Case ".PSRBTX2PRO"
                    If (btType = BtType_t.X2Pro Or btType = BtType_t.X2ProMWE Or btType = BtType_t.Backdoor) Then dfuFileFound = True
                Case ".PSRBTX1PROS"
                    If (btType = BtType_t.X1ProS Or btType = BtType_t.Backdoor) Then dfuFileFound = True
                Case ".PSRBTX2PROS"
                    If (btType = BtType_t.X2ProS Or btType = BtType_t.Backdoor) Then dfuFileFound = True
                Case ".PSRBTXIL"
                    If (btType = BtType_t.XIL Or btType = BtType_t.Backdoor) Then dfuFileFound = True
                Case ".PSRBTMINI"
                    If (btType = BtType_t.Mini Or btType = BtType_t.Backdoor) Then dfuFileFound = True
                Case ".PSRDUALMIKE"
                    If (btType = BtType_t.DualMike Or btType = BtType_t.Backdoor) Then dfuFileFound = True
                Case ".PSRBTMESH"
                    If (btType = BtType_t.Mesh Or btType = BtType_t.Backdoor) Then dfuFileFound = True
            End Select

            If Not dfuFileFound Then
                retValue = checkDfuFileReturnCode.FwBtTypeError
                Return False
            End If
        End If

        ' ROM PSR images exist for two models, and the Next Pro one also accepts NextProMWE.
        If romPsrFilePath <> "" Then
            dfuFileFound = False
            Select Case Path.GetExtension(romPsrFilePath).ToUpperInvariant
                Case ".PSRROMNEXTPRO"
                    If (btType = BtType_t.NextPro Or btType = BtType_t.NextProMWE Or btType = BtType_t.Backdoor) Then dfuFileFound = True
                Case ".PSRROMBTX2PROS"
                    If (btType = BtType_t.X2ProS Or btType = BtType_t.Backdoor) Then dfuFileFound = True
            End Select

            If Not dfuFileFound Then
                retValue = checkDfuFileReturnCode.FwBtTypeError
                Return False
            End If
        End If

        ' All type checks have passed. From here each image is renamed to a fixed extension that
        ' tells the caller its role, and its flag is ORed in.
        retValue = checkDfuFileReturnCode.NONE
        If flashDfuFilePath <> "" Then
            ' The rename is done as a copy followed by a delete of the original.
            File.Copy(flashDfuFilePath, flashDfuFilePath.Replace(Path.GetExtension(flashDfuFilePath), ".flashDfu"))
            File.Delete(flashDfuFilePath)
            flashDfuFilePath = flashDfuFilePath.Replace(Path.GetExtension(flashDfuFilePath), ".flashDfu")
            Try
                'salvo il giorno di realizzazione del firmware
                Dim fn As String = Path.GetFileNameWithoutExtension(flashDfuFilePath)
                ' The file name must start with yyyyMMdd: characters 0-3 are the year, 4-5 the
                ' month and 6-7 the day. For example, 20190315_fw.flashDfu gives 15 March 2019. A
                ' shorter name, non-digits or an impossible date throw here and give
                ' FileNameFormatError, after the file has already been renamed.
                Dim nd As Integer = Convert.ToInt16(fn.Substring(6, 2))
                Dim nm As Integer = Convert.ToInt16(fn.Substring(4, 2))
                Dim ny As Integer = Convert.ToInt16(fn.Substring(0, 4))
                newFlashDfuFileDate = New Date(ny, nm, nd)

                'confronto la data del file con quella del firmware presente
                Dim jdFw As Double = astro.cal_to_jd(nd, nm, ny, 0, 0, 0, 0)
                Dim jdBase As Double = astro.cal_to_jd(fwDate.Day, fwDate.Month, fwDate.Year, 0, 0, 0, 0)
                ' The sign of the difference between the cal_to_jd values, rounded by CInt, picks
                ' the flags. Every branch keeps Flash_Dfu, so an older or equal image is still
                ' reported for flashing, with DateOld or DateEqual added for the caller to act on.
                Dim differenceInDays As Integer = CInt(jdFw - jdBase)

                If differenceInDays > 0 Then
                    'newFlashDfuFileDate > fwDate
                    retValue = retValue Or checkDfuFileReturnCode.Flash_Dfu
                ElseIf differenceInDays < 0 Then
                    'newFlashDfuFileDate < fwDate
                    retValue = retValue Or checkDfuFileReturnCode.Flash_Dfu Or checkDfuFileReturnCode.FlashDfu_DateOld
                ElseIf differenceInDays = 0 Then
                    'newFlashDfuFileDate = fwDate
                    retValue = retValue Or checkDfuFileReturnCode.Flash_Dfu Or checkDfuFileReturnCode.FlashDfu_DateEqual
                End If

                newFlashDfuFilePath = flashDfuFilePath
            Catch ex As Exception
                retValue = checkDfuFileReturnCode.FileNameFormatError
                Return False
            End Try
        End If

        ' The flash PSR and ROM PSR images carry no date; they are only renamed and flagged.
        If flashPsrFilePath <> "" Then
            File.Copy(flashPsrFilePath, flashPsrFilePath.Replace(Path.GetExtension(flashPsrFilePath), ".flashPsr"))
            File.Delete(flashPsrFilePath)
            flashPsrFilePath = flashPsrFilePath.Replace(Path.GetExtension(flashPsrFilePath), ".flashPsr")
            newFlashPsrFilePath = flashPsrFilePath
            retValue = retValue Or checkDfuFileReturnCode.Flash_Psr
        End If

        If romPsrFilePath <> "" Then
            File.Copy(romPsrFilePath, romPsrFilePath.Replace(Path.GetExtension(romPsrFilePath), ".romPsr"))
            File.Delete(romPsrFilePath)
            romPsrFilePath = romPsrFilePath.Replace(Path.GetExtension(romPsrFilePath), ".romPsr")
            newRomPsrFilePath = romPsrFilePath
            retValue = retValue Or checkDfuFileReturnCode.Rom_Psr
        End If

        ' Reaching this point means at least one image path was set, so retValue holds at least
        ' one positive flag.
        If retValue > 0 Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Polls every 500 ms, pumping messages, until a module whose chip display name starts with the
    ''' CSR8670 prefix answers, or until pleaseStop is set. On a normal-mode module the session
    ''' opened here stays open and becomes testEngineHandle, so the caller must finish with
    ''' testEngineDisconnect. A DFU-mode module also returns True but leaves testEngineHandle at 0,
    ''' so the methods that check the handle will return False.
    ''' </summary>
    Public Function waitForCsr8Device() As Boolean
        'attende che sia connesso ed operativo un modulo BT
        Dim transDescr As String = ""
        Dim bt10Connected As Boolean = False
        Dim teH As UInt32
        ' One attempt always runs before pleaseStop is checked. pleaseStop is not reset here, so a
        ' flag left True from an earlier wait allows only a single attempt.
        Do
            If getUsbCsr8Module(transDescr) Then
                If transDescr <> "dfu" Then
                    ' If the connect fails, the loop simply tries again after the pause.
                    If testEngineUsbConnect(transDescr, teH) Then
                        bt10Connected = True
                    End If
                Else
                    bt10Connected = True
                End If
            End If
            Application.DoEvents()
            System.Threading.Thread.Sleep(500)
        Loop Until bt10Connected = True Or pleaseStop


        If bt10Connected Then
            testEngineHandle = teH
            Return True
        End If

        testEngineHandle = 0
        Return False
    End Function
    ''' <summary>
    ''' Same polling and handle rules as waitForCsr8Device, using the prefix in getUsbRomModule.
    ''' </summary>
    Public Function waitForRomDevice() As Boolean
        'attende che sia connesso ed operativo un modulo BT
        Dim transDescr As String = ""
        Dim bt10Connected As Boolean = False
        Dim teH As UInt32
        Do
            If getUsbRomModule(transDescr) Then
                If transDescr <> "dfu" Then
                    If testEngineUsbConnect(transDescr, teH) Then
                        bt10Connected = True
                    End If
                Else
                    bt10Connected = True
                End If
            End If
            Application.DoEvents()
            System.Threading.Thread.Sleep(500)
        Loop Until bt10Connected = True Or pleaseStop


        If bt10Connected Then
            testEngineHandle = teH
            Return True
        End If

        testEngineHandle = 0
        Return False
    End Function
    ''' <summary>
    ''' Same polling and handle rules as waitForCsr8Device, using the prefix in getUsbGoModule.
    ''' </summary>
    Public Function waitForCsrGoDevice() As Boolean
        'attende che sia connesso ed operativo un modulo BT
        Dim transDescr As String = ""
        Dim bt10Connected As Boolean = False
        Dim teH As UInt32
        Do
            If getUsbGoModule(transDescr) Then
                If transDescr <> "dfu" Then
                    If testEngineUsbConnect(transDescr, teH) Then
                        bt10Connected = True
                    End If
                Else
                    bt10Connected = True
                End If
            End If
            Application.DoEvents()
            System.Threading.Thread.Sleep(500)
        Loop Until bt10Connected = True Or pleaseStop


        If bt10Connected Then
            testEngineHandle = teH
            Return True
        End If

        testEngineHandle = 0
        Return False
    End Function

    ''' <summary>
    ''' Returns True only when bccmdSetColdReset returns 1. The handle field is left as it is.
    ''' </summary>
    Public Function testEngineColdReset() As Boolean
        If testEngineHandle = 0 Then
            Return False
        End If

        If TestEngine.bccmdSetColdReset(testEngineHandle, 1000) = 1 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Closes the handle without checking it for zero, then zeroes the field so the guarded methods
    ''' refuse to run until a new wait succeeds.
    ''' </summary>
    Public Sub testEngineDisconnect()
        TestEngine.closeTestEngine(testEngineHandle)
        testEngineHandle = 0
    End Sub

    ''' <summary>
    ''' Packs the string's Asc codes two per 16-bit word, with the first character in the low byte.
    ''' "AB" gives &amp;H4241 in keys(0), and "ABC" gives &amp;H4241 then &amp;H0043. Unused words
    ''' stay 0, so the first zero word marks the end, and callers rely on that to find the length.
    ''' An empty string gives all zeros, and the returned array always has 101 words.
    ''' </summary>
    Public Function stringToKey(ByVal s As String) As UShort()
        Dim chars(100) As UInt16
        Dim keys(100) As UInt16
        For i As Integer = 0 To 99
            chars(i) = 0
            keys(i) = 0
        Next

        For i As Integer = 0 To s.Length - 1
            chars(i) = Asc(s.Substring(i, 1))
        Next


        For i As Integer = 0 To s.Length - 1 + s.Length Mod 2 Step 2
            ' chars(i + 1) is 0 past the end of the string, which leaves the last word of an
            ' odd-length string with an empty high byte.
            If chars(i + 1) > 0 Then
                ' i / 2 is floating division, but i is always even here, so the index is exact.
                keys(i / 2) = chars(i + 1) << 8 Or chars(i)
            Else
                keys(i / 2) = chars(i)
            End If
        Next

        Return keys
    End Function

    ''' <summary>
    ''' Builds a name from the hardware type in USR12 and a date, then writes it to the
    ''' FRIENDLY_NAME key. With fwDate the date is formatted as dd/MM/yyyy; without it the date is
    ''' read back from USR8. If the USR12 read fails, nothing is written and True is returned,
    ''' because retValue starts at 1.
    ''' </summary>
    Public Function testEngineWriteDefaultFriendlyName(Optional ByVal fwDate As Date? = Nothing) As Boolean
        Dim bt_hw_type As Integer
        Dim retValue As Integer
        Dim friendly_name_key_value(29) As UInt16
        Dim friendly_name_key_value_len As UInt16

        If testEngineHandle = 0 Then
            Return False
        End If

        retValue = 1

        ' friendly_name_key_value serves as the read buffer for USR12 and then USR8, and later
        ' holds the packed name.
        If TestEngine.psRead(testEngineHandle, USR12, 0, friendly_name_key_value.Length, _
                  friendly_name_key_value, friendly_name_key_value_len) = 1 Then

            'leggo l'id del modulo in USR12 per costruire il Friendly Name
            bt_hw_type = (friendly_name_key_value(0) And &HFF00) >> 8

            Dim newFriendlyname As String = "Zaldetia BT"
            ' The type is the high byte of the first USR12 word, e.g. &H0B00 gives 11. The model
            ' is appended with no space, giving "Zaldetia BTX1 Pro". An unlisted type returns
            ' False before anything is written.
            Select Case bt_hw_type
                Case 11, 14, 17 'HW_TYPE_X1PRO_NORMAL
                    newFriendlyname = newFriendlyname & "X1 Pro"
                Case 12, 15, 18 'HW_TYPE_X2PRO_NORMALE
                    newFriendlyname = newFriendlyname & "X2 Pro"
                Case 13, 16, 19 'HW_TYPE_NextPro_NORMALE
                    newFriendlyname = newFriendlyname & "Next Pro"
                Case 20 'HW_TYPE_IL_NORMALE
                    newFriendlyname = newFriendlyname & "IL"
                Case 21, 23 'HW_TYPE_X1PRO_STANDALONE_NORMALE
                    newFriendlyname = newFriendlyname & "X1 Pro S"
                Case 22, 24 'HW_TYPE_X2PRO_STANDALONE_NORMALE
                    newFriendlyname = newFriendlyname & "X2 Pro S"
                Case 28, 29
                    newFriendlyname = newFriendlyname & "Mesh"
                Case Else
                    'Errore : l'Id di riferimento al tipo di modulo non è codificato 
                    Return False
            End Select

            If Not fwDate.HasValue Then
                'leggo la date release del firmware in USR8 per costruire il Friendly Name
                If TestEngine.psRead(testEngineHandle, USR8, 0, friendly_name_key_value.Length, _
                                 friendly_name_key_value, friendly_name_key_value_len) = 1 Then
                    ' USR8 holds the date as BCD, in the layout testEngineWriteFirmwareData
                    ' writes, so hex formatting prints its decimal digits. Words &H1503 and &H2019
                    ' give "15032019", then "15/03/2019". If this read fails, the name is written
                    ' without a date.
                    Dim dateStr As String = friendly_name_key_value(0).ToString("X4") & friendly_name_key_value(1).ToString("X4")
                    dateStr = dateStr.Substring(0, 2) & "/" & dateStr.Substring(2, 2) & "/" & dateStr.Substring(4, 4)
                    newFriendlyname = newFriendlyname & " " & dateStr
                End If
            Else
                Dim dateStr As String = fwDate.Value.ToString("dd/MM/yyyy")
                newFriendlyname = newFriendlyname & " " & dateStr
            End If

            ' The packed name replaces the 30-word buffer with the 101-word array from
            ' stringToKey.
            friendly_name_key_value = stringToKey(newFriendlyname)

            'trovo il primo zero nel friendly_name_key_value
            'questo è lunghezza di PSRAM_FRIENDLY_NAME in word (non in byte)
            For i As Integer = 0 To friendly_name_key_value.Length - 1
                If friendly_name_key_value(i) = 0 Then
                    friendly_name_key_value_len = CType(i, UInt16)
                    Exit For
                End If
            Next

            ' Only the words before the first zero are written, so no terminating word is stored.
            retValue = TestEngine.psWrite(testEngineHandle, FRIENDLY_NAME, 0, friendly_name_key_value_len, friendly_name_key_value)
        End If

        If retValue = 1 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Follows the same steps as testEngineWriteDefaultFriendlyName, but every hardware type other
    ''' than 67 is named GO. The date must be passed in: without fwDate the method returns False
    ''' after the USR12 read and writes nothing.
    ''' </summary>
    Public Function testEngineWriteDefaultFriendlyNameForBtGo(Optional ByVal fwDate As Date? = Nothing) As Boolean
        Dim bt_hw_type As Integer
        Dim retValue As Integer
        Dim friendly_name_key_value(29) As UInt16
        Dim friendly_name_key_value_len As UInt16

        If testEngineHandle = 0 Then
            Return False
        End If

        retValue = 1

        If TestEngine.psRead(testEngineHandle, USR12, 0, friendly_name_key_value.Length, _
                  friendly_name_key_value, friendly_name_key_value_len) = 1 Then

            'leggo l'id del modulo in USR12 per costruire il Friendly Name
            bt_hw_type = (friendly_name_key_value(0) And &HFF00) >> 8

            Dim newFriendlyname As String = "Zaldetia BT"
            Select Case bt_hw_type
                Case 67 'HW_TYPE_MINI_GO
                    newFriendlyname = newFriendlyname & "Mini"
                Case Else
                    newFriendlyname = newFriendlyname & "GO"
            End Select

            If Not fwDate.HasValue Then
                'Errore in quanto non è codificato la data release
                Return False
            Else
                Dim dateStr As String = fwDate.Value.ToString("dd/MM/yyyy")
                newFriendlyname = newFriendlyname & " " & dateStr
            End If

            friendly_name_key_value = stringToKey(newFriendlyname)

            'trovo il primo zero nel friendly_name_key_value
            'questo è lunghezza di PSRAM_FRIENDLY_NAME in word (non in byte)
            For i As Integer = 0 To friendly_name_key_value.Length - 1
                If friendly_name_key_value(i) = 0 Then
                    friendly_name_key_value_len = CType(i, UInt16)
                    Exit For
                End If
            Next

            retValue = TestEngine.psWrite(testEngineHandle, FRIENDLY_NAME, 0, friendly_name_key_value_len, friendly_name_key_value)
        End If

        If retValue = 1 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Does not check testEngineHandle. The output gain is rewritten only if its read succeeds,
    ''' with the new value chosen from the current one. The input gain is written as 3 regardless.
    ''' Results are ANDed as integers, so a zero from either write makes success 0, which converts
    ''' to False on return.
    ''' </summary>
    Public Function testEngineWriteDefaultVolumeESensibilita() As Boolean
        Dim success As Integer = 1
        Dim audio_key(0) As UInt16
        Dim lenght_read As UInt16

        If TestEngine.psRead(testEngineHandle, AUDIO_OUTPUT_GAIN, 0, audio_key.Length, audio_key, lenght_read) = 1 Then
            'se BT_5 imposto &H37, altrimenti il valore di default per BT4.x
            If audio_key(0) = &H27 Or audio_key(0) = &H37 Or audio_key(0) = &H47 Then
                audio_key(0) = &H37
            Else
                audio_key(0) = 6
            End If
            success = success And TestEngine.psWrite(testEngineHandle, AUDIO_OUTPUT_GAIN, 0, audio_key.Length, audio_key)
        End If

        audio_key(0) = 3
        success = success And TestEngine.psWrite(testEngineHandle, AUDIO_INPUT_GAIN, 0, audio_key.Length, audio_key)

        Return success
    End Function

    ''' <summary>
    ''' Stores d in USR8 as two BCD words: day and month in the first, the year in the second. For
    ''' 15 March 2019, "1503" gives IntToBcd bytes &amp;H03 and &amp;H15, so the first word is
    ''' &amp;H1503, and the second is &amp;H2019. The friendly-name writer reads these back as hex
    ''' digits.
    ''' </summary>
    Public Function testEngineWriteFirmwareData(ByVal d As Date) As Boolean
        Dim stat As Integer
        If testEngineHandle = 0 Then
            Return False
        End If

        stat = 0
        Dim oldFirmwareDate(1) As UInt16
        Dim byta_appo() As Byte

        ' Val drops a leading zero, so "0503" becomes 503, but BCD still gives &H0503, and the day
        ' reads back as 05.
        byta_appo = IntToBcd(Val(d.ToString("ddMM")))
        oldFirmwareDate(0) = byta_appo(1)
        oldFirmwareDate(0) = oldFirmwareDate(0) << 8
        oldFirmwareDate(0) = oldFirmwareDate(0) Or byta_appo(0)
        byta_appo = IntToBcd(Val(d.ToString("yyyy")))
        oldFirmwareDate(1) = byta_appo(1)
        oldFirmwareDate(1) = oldFirmwareDate(1) << 8
        oldFirmwareDate(1) = oldFirmwareDate(1) Or byta_appo(0)
        stat = TestEngine.psWrite(testEngineHandle, USR8, 0, oldFirmwareDate.Length, oldFirmwareDate)

        If stat = 1 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Clears every key even after a failure, then returns False if any psClear returned 0. An
    ''' empty list gives True.
    ''' </summary>
    Public Function testEngineDeleteKeys(ByVal keys As List(Of UInt16)) As Boolean
        If testEngineHandle = 0 Then
            Return False
        End If

        Dim stat As Integer = 1

        For Each key As UInt16 In keys
            If TestEngine.psClear(testEngineHandle, key, 0) = 0 Then
                stat = 0
            End If
        Next

        If stat Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The whole array is written, and its length sets the key length.
    ''' </summary>
    Public Function testEngineWriteKey(ByVal pskey As UInt16, ByVal pskey_value() As UInt16) As Boolean
        Dim stat As Integer
        If testEngineHandle = 0 Then
            Return False
        End If

        stat = 0
        stat = TestEngine.psWrite(testEngineHandle, pskey, 0, pskey_value.Length, pskey_value)

        If stat = 1 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reads the whole key: an array shorter than the key is replaced by one of the key's size.
    ''' Len receives the count actually read.
    ''' </summary>
    Public Function testEngineReadKey(ByVal pskey As UInt16, ByRef pskey_value() As UInt16, ByRef Len As UInt16) As Boolean
        If testEngineHandle = 0 Then
            Return False
        End If

        Dim size As UInt16
        ' If psSize fails, the passed array is read as it is, at its own length.
        If TestEngine.psSize(testEngineHandle, pskey, 0, size) = 1 AndAlso size > pskey_value.Length Then
            ReDim pskey_value(size - 1)
        End If

        If TestEngine.psRead(testEngineHandle, pskey, 0, pskey_value.Length, _
                  pskey_value, Len) = 1 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' This method and the next three pass testEngineHandle without checking it for zero, and map a
    ''' TestEngine result of 1 to True.
    ''' </summary>
    Public Function testEngineFactoryRestore() As Boolean
        Dim status As Integer
        Dim returnValue = False

        status = TestEngine.psFactoryRestoreAll(testEngineHandle)

        If status = 1 Then returnValue = True
        Return returnValue
    End Function

    Public Function testEngineMergeKeys(ByVal psrFile As String) As Boolean
        Dim status As Integer
        Dim returnValue = False

        status = TestEngine.psMergeFromFile(testEngineHandle, psrFile)


        If status = 1 Then returnValue = True
        Return returnValue
    End Function

    Public Function testEngineReadBtAddr(ByRef nap As UInt32, ByRef uap As UInt32, ByRef lap As UInt32) As Boolean
        Dim status As Integer
        Dim returnValue = False

        ' TestEngine takes the address parts in lap, uap, nap order, the reverse of this method's
        ' parameter order.
        status = TestEngine.psReadBdAddr(testEngineHandle, lap, uap, nap)

        If status = 1 Then returnValue = True
        Return returnValue
    End Function

    Public Function testEngineWriteBtAddr(ByVal nap As UInt32, ByVal uap As UInt32, ByVal lap As UInt32) As Boolean
        Dim status As Integer
        Dim returnValue = False

        ' The parts are passed in lap, uap, nap order, the reverse of this method's parameter
        ' order.
        status = TestEngine.psWriteBdAddr(testEngineHandle, lap, uap, nap)

        If status = 1 Then returnValue = True
        Return returnValue
    End Function

    ''' <summary>
    ''' Packs up to eight decimal digits two per byte, least significant pair first, with the lower
    ''' digit of each pair in the low nibble. 2019 gives &amp;H19, &amp;H20, 0, 0. Values outside 0
    ''' to 99999999 throw ArgumentOutOfRangeException.
    ''' </summary>
    Public Shared Function IntToBcd(ByVal value As Integer) As Byte()
        If value < 0 OrElse value > 99999999 Then
            Throw New ArgumentOutOfRangeException("value")
        End If

        Dim result(3) As Byte
        Dim i As Integer
        For i = 0 To 3
            result(i) = CType(value Mod 10, Byte)
            value = value \ 10
            ' Mod binds tighter than <<, so the next digit is shifted into the high nibble.
            result(i) = CType(result(i) Or (CType(value Mod 10 << 4, Byte)), Byte)
            value = value \ 10
        Next
        Return result
    End Function

End Class
