Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Net

Public Class Form1

    Private Enum PassoPasso_t
        None = 0
        SearchingDevice
        DownloadFlashDfu
        MergeFlashPsr
        WriteFlashKeys
        MergeRomPsr
        Exiting
    End Enum

    Public Enum exitCode_t
        EXIT_OK = 0
        EXIT_ERROR = 1
        EXIT_ABORTED = 2
    End Enum

    Public Declare Auto Function GetShortPathName Lib "kernel32.dll" ( _
            ByVal lpszLongPath As String, _
            ByVal lpszShortPath As StringBuilder, _
            ByVal cchBuffer As Integer) As Integer

    Private myIni As New MyNini(Constants.appPath & "\config.ini", "General")


    Private myLog As MyLogClass
    Private btType As CsrFunctions.BtType_t = CsrFunctions.BtType_t.Unk
    Private lang As Language.Language_t = Language.Language_t.EN
    Private fwDate As Date? = Nothing
    Private fwFilePath As String = ""
    Private doNotDeleteKey0 As Boolean = False
    Private debugDfuEngine As Boolean = False

    Private WithEvents gpTimer As New Windows.Forms.Timer

    Private csr As New CsrFunctions
    Private DFUproc As New Process
    Private PassoPasso As PassoPasso_t = PassoPasso_t.None

    ''' <summary>
    ''' Any other running copy of updaterPro and any leftover DFUUpdateConsole are killed before
    ''' logging starts, so only this instance talks to the device and the external flashing tool.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim fwDate_s As String

        Me.Text = "Zaldetia Updater 3.72"


        For Each proc In Process.GetProcessesByName("updaterPro")
            If proc.Id <> Process.GetCurrentProcess.Id Then
                proc.Kill()
            End If
        Next

        For Each proc In Process.GetProcessesByName("DFUUpdateConsole")
            proc.Kill()
        Next

        Application.DoEvents()

        myLog = New MyLogClass(Constants.appPath & "\log.txt", True)
        myLog.Write("Update started [Zaldetia Updater 3.72]", MyLogClass.logType.INFO, True, True)

        ' Each argument is tested against every group below on its own, so one token can set the
        ' device type, the language, a flag, the firmware date and the file path; when two tokens
        ' set the same value, the later one wins.
        For Each str As String In My.Application.CommandLineArgs
            myLog.Write("args: " & str, MyLogClass.logType.INFO, True, True)
            Select Case str.ToUpperInvariant()
                Case "NEXTPRO" : btType = CsrFunctions.BtType_t.NextPro
                Case "X1PRO" : btType = CsrFunctions.BtType_t.X1Pro
                Case "X2PRO" : btType = CsrFunctions.BtType_t.X2Pro
                Case "NEXTPROMWE" : btType = CsrFunctions.BtType_t.NextProMWE
                Case "X1PROMWE" : btType = CsrFunctions.BtType_t.X1ProMWE
                Case "X2PROMWE" : btType = CsrFunctions.BtType_t.X2ProMWE
                Case "X1PROS" : btType = CsrFunctions.BtType_t.X1ProS
                Case "X2PROS" : btType = CsrFunctions.BtType_t.X2ProS
                Case "XIL" : btType = CsrFunctions.BtType_t.XIL
                Case "GO" : btType = CsrFunctions.BtType_t.GO
                Case "MINI" : btType = CsrFunctions.BtType_t.Mini
                Case "DUALMIKE" : btType = CsrFunctions.BtType_t.DualMike
                Case "MESH" : btType = CsrFunctions.BtType_t.Mesh
                Case "BACKDOOR" : btType = CsrFunctions.BtType_t.Backdoor
                ' This sets the DualMike type and also reloads the update file saved by an earlier
                ' DualMike run, so that run can be repeated without a file argument or dialog.
                Case "BACKDOORDUALMIKE" : btType = CsrFunctions.BtType_t.DualMike
                    fwFilePath = myIni.Configs("General").GetString("LastDualMikeUpdateFile", "")
                Case "DETACHANDREATTACH" : btType = CsrFunctions.BtType_t.DetachAndReattach
            End Select
            Select Case str.ToUpperInvariant()
                Case "EN" : lang = Language.Language_t.EN
                Case "IT" : lang = Language.Language_t.IT
                Case "DE" : lang = Language.Language_t.DE
                Case "SP" : lang = Language.Language_t.SP
                Case "FR" : lang = Language.Language_t.FR
                Case "JP" : lang = Language.Language_t.JP
            End Select
            Select Case str.ToUpperInvariant()
                Case "DO_NOT_DELETE_KEY_0" : doNotDeleteKey0 = True
            End Select
            Select Case str.ToUpperInvariant()
                Case "DEBUG_DFU_ENGINE" : debugDfuEngine = True
            End Select
            ' An 8-character token is read first as yyyyMMdd and, if that fails, as yyyyddMM, both
            ' through the en-US MM/dd/yyyy pattern. Device names of that length, such as DUALMIKE,
            ' also reach this point, fail both parses and leave fwDate unchanged.
            If str.Length = 8 Then
                Dim parseOk As Boolean = False
                Try
                    fwDate_s = str.Substring(4, 2) & "/" & str.Substring(6, 2) & "/" & str.Substring(0, 4)
                    Dim temp_date As Date
                    If Date.TryParseExact(fwDate_s, "MM/dd/yyyy", New Globalization.CultureInfo("en-US"), Globalization.DateTimeStyles.None, temp_date) Then
                        fwDate = temp_date
                        parseOk = True
                    End If
                Catch ex As Exception
                End Try
                If parseOk = False Then
                    Try
                        fwDate_s = str.Substring(6, 2) & "/" & str.Substring(4, 2) & "/" & str.Substring(0, 4)
                        Dim temp_date As Date
                        If Date.TryParseExact(fwDate_s, "MM/dd/yyyy", New Globalization.CultureInfo("en-US"), Globalization.DateTimeStyles.None, temp_date) Then
                            fwDate = temp_date
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If
            ' Any token that names an existing file becomes the firmware path, even if it also
            ' matched one of the groups above.
            If File.Exists(str) Then
                fwFilePath = str
            End If
        Next

        myLog.Write("btType " & System.Enum.GetName(GetType(CsrFunctions.BtType_t), btType), MyLogClass.logType.INFO, True, True)
        myLog.Write("language " & System.Enum.GetName(GetType(Language.Language_t), lang), MyLogClass.logType.INFO, True, True)
        myLog.Write("fwFilePath " & fwFilePath, MyLogClass.logType.INFO, True, True)
        If fwDate.HasValue Then
            myLog.Write("fwDate " & fwDate.Value.ToString("ddMMyyyy"), MyLogClass.logType.INFO, True, True)
        Else
            myLog.Write("fwDate NULL", MyLogClass.logType.INFO, True, True)
        End If

        ' Without a device type nothing can go on, so the helper is launched with "2" and the
        ' process exits.
        If btType = CsrFunctions.BtType_t.Unk Then
            Me.Label1.Text = ""
            myLog.Write("Parameters type", MyLogClass.logType.ERROR, True, True)
            MessageBox.Show("There is an error in the program parameters.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            launchBtUpdaterProAndExit("2", True)
        End If
        ' Detach-and-reattach needs no firmware, so it skips the file and date checks. The other
        ' types fall back to a file dialog when no file was given.
        If btType <> CsrFunctions.BtType_t.DetachAndReattach Then
            If fwFilePath = "" Then
                Dim fileBrowser As New OpenFileDialog
                fileBrowser.Filter = "Update files|*.zip;*.btx;*.zaldetiafirmware;*.dfu;*.psr|All Files|*.*"
                If fileBrowser.ShowDialog() = DialogResult.OK Then
                    If System.IO.File.Exists(fileBrowser.FileName) Then
                        fwFilePath = fileBrowser.FileName
                        myLog.Write("selected fwFilePath " & fwFilePath, MyLogClass.logType.INFO, True, True)
                    End If
                End If
            End If
            ' DualMike gets a fixed date in place of one from the command line, so the date check
            ' below passes without a date argument.
            If btType = CsrFunctions.BtType_t.DualMike Then
                Dim temp_date As Date
                If Date.TryParseExact("01/01/1990", "MM/dd/yyyy", New Globalization.CultureInfo("en-US"), Globalization.DateTimeStyles.None, temp_date) Then
                    fwDate = temp_date
                End If
            End If

            ' Both a firmware path and a date are needed, because gpTimer_Tick passes fwDate.Value
            ' to checkDfuFile.
            If fwFilePath = "" Or fwDate.HasValue = False Then
                myLog.Write("Parameters fwfile or date", MyLogClass.logType.ERROR, True, True)
                MessageBox.Show("There is an error in the program parameters.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                launchBtUpdaterProAndExit("2", True)
            End If
            ' The chosen DualMike file is saved under LastDualMikeUpdateFile, which is where a
            ' later BACKDOORDUALMIKE run reads it back.
            If btType = CsrFunctions.BtType_t.DualMike Then
                myIni.Configs("General").Set("LastDualMikeUpdateFile", fwFilePath)
                myIni.Save()
            End If
        End If

        Application.DoEvents()

        ' The work is handed to a one-shot 500 ms timer so that Load can return and the form can
        ' paint first. The Windows Forms timer ticks on the UI thread only after the message loop
        ' runs.
        gpTimer.Interval = 500
        gpTimer.Start()

        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' While a flashing or key-writing step is running, closing must be confirmed. Any running DFU
    ''' tool is then killed, and unless the normal exit path already set Exiting, the helper is
    ''' launched with "2".
    ''' </summary>
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Select Case PassoPasso

            Case PassoPasso_t.DownloadFlashDfu, PassoPasso_t.MergeFlashPsr, PassoPasso_t.WriteFlashKeys, PassoPasso_t.MergeRomPsr
                If MessageBox.Show("ARE YOU SURE???", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                    e.Cancel = True
                    Return
                End If

        End Select

        ' HasExited throws when DFUproc was never started; the empty Catch covers that case as
        ' well as a process that ends between the check and Kill.
        Try
            If Not DFUproc.HasExited Then
                Do
                    DFUproc.Kill()
                    Application.DoEvents()
                Loop Until DFUproc.HasExited
            End If
        Catch ex As Exception
        End Try
        ' gpTimer_Tick sets Exiting before it launches the helper itself, and this check stops a
        ' second launch from the close event.
        If Not PassoPasso = PassoPasso_t.Exiting Then
            launchBtUpdaterProAndExit("2", False)
        End If
    End Sub


    ''' <summary>
    ''' The whole update runs here, once per start, and reports through retValue. Its bits are 0x1
    ''' detach only, 0x2 flash DFU, 0x4 flash PSR and 0x8 ROM PSR. The value 0x40 means the user
    ''' stopped the update, 0x80 means an error, and 0 means there was nothing to do.
    ''' </summary>
    Private Sub gpTimer_Tick() Handles gpTimer.Tick
        Dim check As CsrFunctions.checkDfuFileReturnCode
        Dim fwNewFlashDfuFilePath As String = ""
        Dim fwNewFlashDfuDate As Date
        Dim fwNewFlashPsrFilePath As String = ""
        Dim fwNewRomPsrFilePath As String = ""
        ' args is the result code passed to the helper. It stays "1" when nothing runs or a detach
        ' finds no device; it becomes "0" on the update path and "" after a finished detach.
        Dim args As String = "1"
        Dim retValue As UShort = &H80

        ' The timer is stopped first so that the tick does not fire again while the dialogs and
        ' blocking loops below keep pumping messages.
        gpTimer.Stop()

        Me.Text = Me.Text & " [ " & System.Enum.GetName(GetType(CsrFunctions.BtType_t), btType) & " ]"
        Me.Label1.Text = Me.Text
        Application.DoEvents()

        If btType = CsrFunctions.BtType_t.DetachAndReattach Then
            retValue = &H1
        Else
            If btType = CsrFunctions.BtType_t.Unk Then
                Label1.Text = ""
                myLog.Write("WTF ???", MyLogClass.logType.ERROR, True, True)
                launchBtUpdaterProAndExit("2", True)
            Else
                ' checkDfuFile reports through the check flags and fills the paths and date of the
                ' parts to install. For example, flags with Flash_Dfu and Flash_Psr and no date
                ' warning give retValue 0x2 Or 0x4 = 0x6.
                If csr.checkDfuFile(btType, fwFilePath, fwDate.Value, check, fwNewFlashDfuFilePath, fwNewFlashDfuDate, fwNewFlashPsrFilePath, fwNewRomPsrFilePath) Then
                    retValue = &H0
                    If (check And CsrFunctions.checkDfuFileReturnCode.Flash_Dfu) <> 0 Then
                        retValue = retValue Or &H2
                        ' An older DFU date aborts every type except Backdoor, which asks the user
                        ' instead. An equal date always asks. A No answer sets retValue to 0x40,
                        ' which stops the PSR bits from being added below.
                        If (check And CsrFunctions.checkDfuFileReturnCode.FlashDfu_DateOld) <> 0 Then
                            If btType = CsrFunctions.BtType_t.Backdoor Then
                                If MessageBox.Show(Language.getLangStr(lang, Language.Id_t.backdoor_dfuOld_doYouWantToStart), "", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = Windows.Forms.DialogResult.No Then
                                    retValue = &H40
                                    MessageBox.Show(Language.getLangStr(lang, Language.Id_t.updateAborted), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                End If
                            Else
                                retValue = &H40
                                MessageBox.Show(Language.getLangStr(lang, Language.Id_t.fw_versionTooOld), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            End If
                        Else
                            If (check And CsrFunctions.checkDfuFileReturnCode.FlashDfu_DateEqual) <> 0 Then
                                If MessageBox.Show(Language.getLangStr(lang, Language.Id_t.fw_versionAlreadyInstalled), "", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = Windows.Forms.DialogResult.No Then
                                    retValue = &H40
                                    MessageBox.Show(Language.getLangStr(lang, Language.Id_t.updateAborted), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                End If
                            End If
                        End If
                    End If
                    If retValue <> &H40 Then
                        If (check And CsrFunctions.checkDfuFileReturnCode.Flash_Psr) <> 0 Then
                            retValue = retValue Or &H4
                        End If
                        If (check And CsrFunctions.checkDfuFileReturnCode.Rom_Psr) <> 0 Then
                            retValue = retValue Or &H8
                        End If
                    End If
                Else
                    ' A file that is missing, invalid, wrongly named or has the wrong extension
                    ' gets one message, and a wrong device type gets another. Every other failure
                    ' gets a generic file error, and all of these end with 0x80.
                    If (check = CsrFunctions.checkDfuFileReturnCode.FileNotExist) Or _
                       (check = CsrFunctions.checkDfuFileReturnCode.InvalidFile) Or _
                       (check = CsrFunctions.checkDfuFileReturnCode.InvalidFileExtension) Or _
                       (check = CsrFunctions.checkDfuFileReturnCode.FileNameFormatError) Then
                        retValue = &H80
                        MessageBox.Show(Language.getLangStr(lang, Language.Id_t.file_notValid_pleaseSelezStartAgain), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        If check = CsrFunctions.checkDfuFileReturnCode.FwBtTypeError Then
                            retValue = &H80
                            MessageBox.Show(Language.getLangStr(lang, Language.Id_t.file_btTypeError_pleaseSelezStartAgain), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Else
                            retValue = &H80
                            MessageBox.Show(Language.getLangStr(lang, Language.Id_t.file_fileError_pleaseSelezStartAgain), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                    End If
                End If
            End If
        End If

        myLog.Write("retValue " & retValue, MyLogClass.logType.INFO, True, True)
        myLog.Write("btType " & System.Enum.GetName(GetType(CsrFunctions.BtType_t), btType), MyLogClass.logType.INFO, True, True)
        myLog.Write("fwFilePath " & fwFilePath, MyLogClass.logType.INFO, True, True)
        If fwDate.HasValue Then
            myLog.Write("fwDate " & fwDate.Value.ToString("ddMMyyyy"), MyLogClass.logType.INFO, True, True)
        Else
            myLog.Write("fwDate NULL", MyLogClass.logType.INFO, True, True)
        End If
        myLog.Write("fwNewFlashDfuFilePath " & fwNewFlashDfuFilePath, MyLogClass.logType.INFO, True, True)
        myLog.Write("fwNewFlashDfuDate " & fwNewFlashDfuDate, MyLogClass.logType.INFO, True, True)
        myLog.Write("fwNewFlashPsrFilePath " & fwNewFlashPsrFilePath, MyLogClass.logType.INFO, True, True)
        myLog.Write("fwNewRomPsrFilePath " & fwNewRomPsrFilePath, MyLogClass.logType.INFO, True, True)

        ' Device work starts only when at least one action bit is set, so 0, 0x40 and 0x80 go
        ' straight to the exit below.
        If retValue <> 0 And retValue <> &H80 And retValue <> &H40 Then
            PassoPasso = PassoPasso_t.SearchingDevice
            Me.Label1.Text = Language.getLangStr(lang, Language.Id_t.searchingDevice)
            Application.DoEvents()
            ' Detach only: once the device is found it gets a cold reset and is disconnected, then
            ' a five-second countdown is shown (5, 4, 3, 2, 1) before exit with args "".
            If retValue = &H1 Then
                If waitForCsrDevice() Then
                    Me.Label1.Text = Language.getLangStr(lang, Language.Id_t.detachAndReattach_inProgress)
                    csr.testEngineColdReset()
                    csr.testEngineDisconnect()
                    Dim sec As Integer = 5
                    Do
                        Thread.Sleep(1000)
                        Me.Label1.Text = Language.getLangStr(lang, Language.Id_t.detachAndReattach_inProgress) & sec.ToString & Language.getLangStr(lang, Language.Id_t.detachAndReattach_inProgress_Sec)
                        Application.DoEvents()
                        sec -= 1
                    Loop While sec >= 1
                    args = ""
                End If
            Else
                args = "0"
                Dim usr1Code As String = ""
                Dim updateAllowed As Boolean = True
                ' A DualMike whose USR9 model reads 1.0.0 or 1.0.1 may be updated only when a USR1
                ' code could be fetched. Other DualMike models, and all other types, are allowed
                ' without one.
                If (btType = CsrFunctions.BtType_t.DualMike) Then
                    updateAllowed = False
                    If checkDualMikeVersionForUsr1Code() Then
                        usr1Code = getDualMikeUsr1Code()
                        If (usr1Code <> "") Then
                            updateAllowed = True
                        End If
                    Else
                        updateAllowed = True
                    End If
                End If
                If updateAllowed = True Then       ' se va bene
                    ' attention DFU first then PSR then USER KEY1 (in this order)
                    If retValue And &H2 Then
                        ' The steps run in the fixed order DFU, flash PSR, ROM PSR, then USR1. A
                        ' failure sets retValue to exactly 0x80, and because 0x80 And 0x4 and 0x80
                        ' And 0x8 are both 0, every later step is skipped.
                        If downloadDFU(fwNewFlashDfuFilePath) Then
                            ' After the DFU download, GO and Mini only rewrite their default name,
                            ' and DualMike writes nothing here because USR1 is written last. All
                            ' other types get the full key rewrite.
                            If btType = CsrFunctions.BtType_t.GO Or btType = CsrFunctions.BtType_t.Mini Then
                                If writeKeysFlash_GO(fwNewFlashDfuDate) = False Then
                                    retValue = &H80
                                End If
                            ElseIf btType = CsrFunctions.BtType_t.DualMike Then
                                ' write directly USR1
                            Else
                                If writeKeysFlash_BT(fwNewFlashDfuDate) = False Then
                                    retValue = &H80
                                End If
                            End If
                        Else
                            retValue = &H80
                        End If
                    End If

                    ' attention DFU first then PSR (in this order)
                    If retValue And &H4 Then
                        If mergeFlashPsr(fwNewFlashPsrFilePath) Then

                        Else
                            retValue = &H80
                        End If
                    End If

                    ' attention DFU first then PSR (in this order)
                    If retValue And &H8 Then
                        ' args is passed by reference, but the code shown here does not change it.
                        If writeRomPsr(fwNewRomPsrFilePath, args) Then

                        Else
                            retValue = &H80
                        End If
                    End If

                    ' attention DFU first then PSR then USER KEY1 (in this order)
                    If (btType = CsrFunctions.BtType_t.DualMike) And retValue <> &H80 Then
                        ' An empty USR1 code happens only for models that did not need one, so in
                        ' that case the USR1 write is skipped.
                        If (usr1Code <> "") Then
                            If writeUsr1DualMike(usr1Code) Then
                                ' update riuscito
                            Else
                                retValue = &H80
                            End If
                        End If
                    End If
                Else
                    retValue = &H80
                End If

            End If


        End If


        ' Exiting is set before the helper starts, so the FormClosing fired by the exit does not
        ' launch it again.
        PassoPasso = PassoPasso_t.Exiting
        ' 0x80 becomes "1" and 0x40 becomes "2". Any other value keeps args as set above: "0"
        ' after an update, "" after a detach, or "1".
        If retValue = &H80 Then
            args = "1"
        ElseIf retValue = &H40 Then
            args = "2"
        End If
        launchBtUpdaterProAndExit(args, True)
    End Sub

    ''' <summary>
    ''' Runs DFUUpdateConsole up to five times and follows its progress through its log file. The
    ''' loop stops at the first run that counts as a success, which is exit code 0 or -8.
    ''' </summary>
    Private Function downloadDFU(ByVal fwFilePath As String) As Boolean
        Dim ret As Boolean = False
        Dim downloadPassiMax As Integer = 5
        Dim exitCode As Integer = -1
        Dim doneRetry As Boolean = False
        Dim shortPathNameBuilder As New StringBuilder(256)

        Do

            ' After an exit code of -2, the later attempts pass the 8.3 short form of the path,
            ' from GetShortPathName, in place of the long path.
            If (doneRetry) Then
                shortPathNameBuilder = New StringBuilder(256)
                GetShortPathName(fwFilePath, shortPathNameBuilder, shortPathNameBuilder.Capacity)
            End If

            ' Each pass uses up one attempt, even when no device is found. On the fifth and last
            ' attempt the UI first waits 10 seconds while still pumping messages.
            downloadPassiMax -= 1
            If downloadPassiMax = 0 Then
                Me.Label1.Text = Language.getLangStr(lang, Language.Id_t.DFU_writing)
                Dim wait As New Stopwatch
                wait.Start()
                Do While wait.ElapsedMilliseconds < 10000 : Application.DoEvents() : Loop
            End If
            If waitForCsrDevice() Then

                ' The device gets a cold reset and is disconnected here, and any stray
                ' DFUUpdateConsole is killed, so the tool started next can take over the device.
                csr.testEngineColdReset()
                csr.testEngineDisconnect()

                For Each proc In Process.GetProcessesByName("DFUUpdateConsole")
                    proc.Kill()
                Next

                Dim currentDir As String = Constants.runPath & "\CSR"
                Dim startInfo As New ProcessStartInfo(currentDir & "\DFUUpdateConsole.exe")
                startInfo.WorkingDirectory = currentDir
                If Not doneRetry Then
                    ' The log name is the firmware path with its extension replaced by .txt, so
                    ' x.dfu logs to x.txt. The same name is read back in the polling loop below.
                    startInfo.Arguments = "--dwFile " & """" & fwFilePath & """" & " --logFile " & """" & fwFilePath.Replace(Path.GetExtension(fwFilePath), ".txt") & """"
                Else
                    startInfo.Arguments = "--dwFile " & """" & shortPathNameBuilder.ToString & """" & " " & "--logFile " & """" & shortPathNameBuilder.ToString.Replace(Path.GetExtension(shortPathNameBuilder.ToString), ".txt") & """"
                End If
                ' GO, DualMike and Mini also get --btgo; every other type runs the tool without
                ' it.
                If btType = CsrFunctions.BtType_t.GO Or _
                        btType = CsrFunctions.BtType_t.DualMike Or _
                        btType = CsrFunctions.BtType_t.Mini Then
                    startInfo.Arguments = startInfo.Arguments & " --btgo"
                End If
                startInfo.UseShellExecute = True
                If Not debugDfuEngine Then
                    startInfo.CreateNoWindow = True
                    startInfo.WindowStyle = ProcessWindowStyle.Hidden
                Else
                    startInfo.CreateNoWindow = False
                    startInfo.WindowStyle = ProcessWindowStyle.Normal
                End If
                DFUproc.StartInfo = startInfo
                ' The step is set before Start so that closing the form from this point on asks
                ' for confirmation and kills DFUproc.
                PassoPasso = PassoPasso_t.DownloadFlashDfu
                DFUproc.Start()


                myLog.Write("Launch: " & currentDir & "\DFUUpdateConsole.exe " & startInfo.Arguments, MyLogClass.logType.INFO, True, True)
                ' This gives the tool a moment before polling starts. Until the log exists, read
                ' errors are swallowed by the Try below.
                Thread.Sleep(500)

                Dim watcher As New Stopwatch
                Dim timeoutSec As Integer = 180
                watcher.Reset()
                watcher.Start()

                Dim interval As TimeSpan = watcher.Elapsed
                ' The log is polled every 100 ms until the tool exits. When 180 seconds pass with
                ' no change in the percentage, the tool is killed, and that run is then reported
                ' as exit code -5.
                Do
                    interval = watcher.Elapsed

                    If interval.TotalSeconds > timeoutSec Then
                        DFUproc.Kill()
                    End If

                    Try
                        Dim percentuale As Integer = 0
                        Dim resp As String
                        If Not doneRetry Then
                            resp = File.ReadAllText(fwFilePath.Replace(Path.GetExtension(fwFilePath), ".txt"))
                        Else
                            resp = File.ReadAllText(shortPathNameBuilder.ToString.Replace(Path.GetExtension(shortPathNameBuilder.ToString), ".txt"))
                        End If
                        ' A log with no carriage return is still in its device-search stage and
                        ' only updates the found or not-found status. Logs with more lines carry
                        ' the version and the progress.
                        Dim sp() = resp.Split(vbCr)
                        If sp.Length = 1 Then
                            If resp.Contains("Wait for device") Then
                                If resp.Contains("NOT Found") Then
                                    Me.Label1.Text = Language.getLangStr(lang, Language.Id_t.DFU_download_error)
                                ElseIf resp.Contains("Found") Then
                                    Me.Label1.Text = Language.getLangStr(lang, Language.Id_t.DFU_writing)
                                End If
                            End If
                        Else

                            ' This Static variable keeps its value across attempts and calls, so
                            ' the version is added to the title only once. The four characters are
                            ' taken right after the prefix length from the start of the log, which
                            ' assumes the log begins with that prefix.
                            Static printVersion As Boolean = False
                            If resp.Contains("DFUUpdateConsole Ver ") And Not printVersion Then
                                printVersion = True
                                Me.Text = Me.Text & "[" & resp.Substring("DFUUpdateConsole Ver ".Length, 4) & "]"
                            End If
                            If resp.Contains("Download") And Not resp.Contains("Finished") Then
                                Static lastPercent As Integer = -1
                                ' The last line that parses as an integer gives the percentage;
                                ' lines that are not numbers are skipped.
                                For i As Integer = 1 To sp.Length - 1
                                    Try
                                        percentuale = System.Convert.ToInt32(sp(i))
                                    Catch ex As Exception
                                    End Try
                                Next
                                If percentuale < 98 Then
                                    Me.Label1.Text = Language.getLangStr(lang, Language.Id_t.DFU_flashing) & vbCrLf & percentuale.ToString & "%"
                                Else
                                    ' count cycles from 0 to 4 and draws count+1 dots followed by
                                    ' 6-count spaces, which keeps the width at 7 characters. With
                                    ' count 2 the text is "..." and four spaces.
                                    Static count As Integer = 0
                                    Dim prog As String = ""
                                    For i As Integer = 0 To count
                                        prog &= "."
                                    Next
                                    For i As Integer = count To 5
                                        prog &= " "
                                    Next
                                    count += 1
                                    If count = 5 Then count = 0
                                    Me.Label1.Text = Language.getLangStr(lang, Language.Id_t.DFU_validate) & prog
                                End If
                                ' Any change in the percentage restarts the stopwatch, so the
                                ' 180-second limit applies only to a stall, not to the whole
                                ' download.
                                If percentuale <> lastPercent Then
                                    watcher.Reset()
                                    watcher.Start()
                                End If
                                lastPercent = percentuale
                            End If
                        End If

                    Catch ex As Exception
                    End Try

                    Application.DoEvents()
                    Thread.Sleep(100)

                Loop Until DFUproc.HasExited
                ' ExitCode is read before Close, which releases the process information it depends
                ' on.
                exitCode = DFUproc.ExitCode
                If interval.TotalSeconds > timeoutSec Then
                    exitCode = -5
                End If
                DFUproc.Close()
                myLog.Write("exitCode " & exitCode.ToString, MyLogClass.logType.INFO, True, True)
                Thread.Sleep(500)
                ' Code 0 is success. Code -8 is also treated as success, after a beta-version
                ' notice. Code -2 leads to a retry with the short path, and any other code shows
                ' an error for 10 seconds before the next attempt.
                If exitCode = 0 Then
                    ret = True
                ElseIf exitCode = -2 Then
                    doneRetry = True
                ElseIf exitCode = -8 Then
                    Me.Label1.Text = Language.getLangStr(lang, Language.Id_t.DFU_beta_version)
                    Application.DoEvents()
                    Thread.Sleep(5000)
                    ret = True
                Else
                    Me.Label1.Text = Language.getLangStr(lang, Language.Id_t.DFU_errorWrite_beforeAction)
                    Application.DoEvents()
                    Thread.Sleep(5000)
                    Me.Label1.Text = Language.getLangStr(lang, Language.Id_t.DFU_writing)
                    Application.DoEvents()
                    Thread.Sleep(5000)
                End If

            End If

        Loop Until ret Or downloadPassiMax <= 0

        Try
            ' The file passed in is deleted whether the download worked or not, and delete errors
            ' are ignored.
            File.Delete(fwFilePath)
        Catch ex As Exception

        End Try

        If ret Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Reads the Bluetooth address from the device in flash mode and switches it to ROM mode. It
    ''' then restores factory keys, merges the ROM PSR file, writes the address back with LAP+1 and
    ''' confirms it by reading it again.
    ''' </summary>
    Private Function writeRomPsr(ByVal fwNewRomPsrFilePath As String, ByRef args As String) As Boolean
        PassoPasso = PassoPasso_t.MergeRomPsr

        Dim BTaddrUAP As UInt32
        Dim BTaddrNAP As UInt32
        Dim BTaddrLAP As UInt32

        Dim working As Boolean = False

        If waitForCsrDevice() Then
            If csr.testEngineReadBtAddr(BTaddrUAP, BTaddrNAP, BTaddrLAP) Then
                working = True
            End If
        End If
        ' The connection is closed even when the read failed, because the next step waits for the
        ' device in its ROM mode.
        csr.testEngineDisconnect()

        Dim BTaddrUAPr As UInt32
        Dim BTaddrNAPr As UInt32
        Dim BTaddrLAPr As UInt32

        If working Then
            If csr.waitForRomDevice() Then

                Label1.Text = Language.getLangStr(lang, Language.Id_t.ROM_writing)
                Application.DoEvents()

                ' write factory file
                If csr.testEngineFactoryRestore() Then

                    If csr.testEngineMergeKeys(fwNewRomPsrFilePath) Then

                        csr.testEngineColdReset()
                        csr.testEngineDisconnect()

                        If csr.waitForRomDevice() Then
                            ' The address is written with the lower part increased by one; for
                            ' example, a LAP of 0x1234 becomes 0x1235. It counts as success only
                            ' if the read-back matches UAP, NAP and the increased LAP.
                            If csr.testEngineWriteBtAddr(BTaddrUAP, BTaddrNAP, BTaddrLAP + 1) Then
                                If csr.testEngineReadBtAddr(BTaddrUAPr, BTaddrNAPr, BTaddrLAPr) Then
                                    If (BTaddrUAPr = BTaddrUAP) And (BTaddrNAPr = BTaddrNAP) And (BTaddrLAPr = BTaddrLAP + 1) Then
                                        csr.testEngineColdReset()
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            csr.testEngineDisconnect()
            Return False
        End If
        Return False
    End Function

    ''' <summary>
    ''' Merges the flash PSR file into the device, then gives it a cold reset. The connection is
    ''' closed on both paths.
    ''' </summary>
    Private Function mergeFlashPsr(ByVal fwNewFlashPsrFilePath As String) As Boolean
        PassoPasso = PassoPasso_t.MergeFlashPsr
        If waitForCsrDevice() Then


            Label1.Text = Language.getLangStr(lang, Language.Id_t.bt8000_writing)
            Application.DoEvents()
            If csr.testEngineMergeKeys(fwNewFlashPsrFilePath) Then
                csr.testEngineColdReset()
                csr.testEngineDisconnect()
                Return True
            End If
        End If
        csr.testEngineDisconnect()
        Return False
    End Function

    ''' <summary>
    ''' Reads key USR9 and splits word 3 into three digits. It returns true only for 100 (1.0.0) or
    ''' 101 (1.0.1), the models that need a USR1 code. For example, 101 gives 101/100 = 1, (101 Mod
    ''' 100)/10 = 0 and 101 Mod 10 = 1.
    ''' </summary>
    Private Function checkDualMikeVersionForUsr1Code() As Boolean
        PassoPasso = PassoPasso_t.WriteFlashKeys
        Me.Label1.Text = Language.getLangStr(lang, Language.Id_t.searchingDevice)
        Application.DoEvents()

        If waitForCsrDevice() Then
            Dim value(255) As UInt16
            Dim len As UInt16
            csr.testEngineReadKey(CsrFunctions.USR9, value, len)
            Dim model(3) As UInt16
            model(0) = value(3) / 100
            model(1) = (value(3) Mod 100) / 10
            model(2) = value(3) Mod 10

            If (model(0) = 1 And model(1) = 0 And model(2) = 0) Or (model(0) = 1 And model(1) = 0 And model(2) = 1) Then
                csr.testEngineDisconnect()
                Return True
            End If
        End If
        csr.testEngineDisconnect()
        Return False
    End Function

    ''' <summary>
    ''' Fetches a response from the Usr1CodeUrl setting (with a built-in default) and decrypts it
    ''' with _3desLib. The result is forced to exactly 16 characters: longer text is cut and shorter
    ''' text is padded with "0", so 12 characters gain four zeros. Any failure returns "", which
    ''' blocks the DualMike update.
    ''' </summary>
    Private Function getDualMikeUsr1Code() As String

        Try

            Dim wc As New WebClient
            Dim responseString As String = wc.DownloadString(myIni.Configs("General").GetString("Usr1CodeUrl", "http://203.0.113.10:50303/webservices/dualmike/requestusr1code.php"))


            Dim des As New _3desLib
            Dim usr1 As String = des.Decrypt(responseString)

            If (usr1.Length > 16) Then
                usr1 = usr1.Substring(0, 16)
            End If
            If (usr1.Length < 16) Then
                usr1 = usr1.PadRight(16, "0"c)
            End If
            Return usr1
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Turns the 16-character code into eight two-digit decimal numbers and packs them two to a
    ''' word, the first of each pair as the high byte, into four words for USR1. For example, "0102"
    ''' gives bytes 1 and 2 and the word 0x0102 = 258.
    ''' </summary>
    Private Function writeUsr1DualMike(ByVal snumber As String) As Boolean
        PassoPasso = PassoPasso_t.WriteFlashKeys
        Me.Label1.Text = Language.getLangStr(lang, Language.Id_t.searchingDevice)
        Application.DoEvents()
        If waitForCsrDevice() Then


            Dim bytes(7) As Byte
            Dim words(3) As UInt16
            bytes(0) = System.Convert.ToUInt16(snumber.Substring(0, 2), 10)
            bytes(1) = System.Convert.ToUInt16(snumber.Substring(2, 2), 10)
            bytes(2) = System.Convert.ToUInt16(snumber.Substring(4, 2), 10)
            bytes(3) = System.Convert.ToUInt16(snumber.Substring(6, 2), 10)
            bytes(4) = System.Convert.ToUInt16(snumber.Substring(8, 2), 10)
            bytes(5) = System.Convert.ToUInt16(snumber.Substring(10, 2), 10)
            bytes(6) = System.Convert.ToUInt16(snumber.Substring(12, 2), 10)
            bytes(7) = System.Convert.ToUInt16(snumber.Substring(14, 2), 10)


            words(0) = bytes(0)
            words(0) = words(0) << 8
            words(0) = words(0) Or bytes(1)
            words(1) = bytes(2)
            words(1) = words(1) << 8
            words(1) = words(1) Or bytes(3)
            words(2) = bytes(4)
            words(2) = words(2) << 8
            words(2) = words(2) Or bytes(5)
            words(3) = bytes(6)
            words(3) = words(3) << 8
            words(3) = words(3) Or bytes(7)

            Label1.Text = Language.getLangStr(lang, Language.Id_t.bt8000_writing)
            Application.DoEvents()
            Dim ret As Boolean = csr.testEngineWriteKey(CsrFunctions.USR1, words)

            csr.testEngineDisconnect()
            Return ret

        End If
        Return False
    End Function


    ''' <summary>
    ''' Writes the firmware date and the default name, deletes the stored user keys and writes the
    ''' default volume keys. A failed write or delete does not stop the steps after it; it only
    ''' makes the result False. The result of the volume write is not checked.
    ''' </summary>
    Private Function writeKeysFlash_BT(ByVal fwNewFlashDfuDate As Date) As Boolean
        PassoPasso = PassoPasso_t.WriteFlashKeys
        Me.Label1.Text = Language.getLangStr(lang, Language.Id_t.searchingDevice)
        Application.DoEvents()

        If waitForCsrDevice() Then

            Label1.Text = Language.getLangStr(lang, Language.Id_t.bt8000_writing)
            Application.DoEvents()

            Dim myRet As Boolean
            myRet = True

            ' scrive la data del firmware
            If csr.testEngineWriteFirmwareData(fwNewFlashDfuDate) = False Then
                myRet = False
            End If

            ' scrive il nome di default del device
            If csr.testEngineWriteDefaultFriendlyName(fwNewFlashDfuDate) = False Then
                myRet = False
            End If

            ' cancella le chiavi dopo aver verificato il dispositivo (dati dispositivo)
            Dim delKeysBef As New List(Of UInt16)
            ' USR0 is kept when DO_NOT_DELETE_KEY_0 was passed, and USR18 is kept for Mesh. USR8
            ' is never in the delete list.
            If doNotDeleteKey0 = False Then
                delKeysBef.Add(CsrFunctions.USR0)    ' 650 -> device name
            End If
            delKeysBef.Add(CsrFunctions.USR1)    ' 651 -> snumber
            delKeysBef.Add(CsrFunctions.USR2)    ' 652 -> country
            delKeysBef.Add(CsrFunctions.USR3)    ' 653 -> model
            delKeysBef.Add(CsrFunctions.USR4)    ' 654 -> hardware version
            delKeysBef.Add(CsrFunctions.USR5)    ' 655 -> status
            delKeysBef.Add(CsrFunctions.USR6)    ' 656 -> number of sound-nv-record
            delKeysBef.Add(CsrFunctions.USR7)    ' 657 -> number of sound-nv-record
            delKeysBef.Add(CsrFunctions.USR9)    ' 659 -> firmware version
            delKeysBef.Add(CsrFunctions.USR10)    ' 660 -> language
            delKeysBef.Add(CsrFunctions.USR11)    ' 661 -> key shift
            delKeysBef.Add(CsrFunctions.USR12)    ' 662 -> powermatch min range
            delKeysBef.Add(CsrFunctions.USR13)    ' 663 -> powermatch adjusting threshold
            delKeysBef.Add(CsrFunctions.USR14)    ' 664 -> powermatch max slave power
            delKeysBef.Add(CsrFunctions.USR15)    ' 665 -> static attenuation
            delKeysBef.Add(CsrFunctions.USR16)    ' 666 -> curve name
            delKeysBef.Add(CsrFunctions.USR17)    ' 667 -> settings part 2
            If btType <> CsrFunctions.BtType_t.Mesh Then
                delKeysBef.Add(CsrFunctions.USR18)    ' 668 -> messaggio da avviare per mesh call
            End If
            delKeysBef.Add(CsrFunctions.USR19)    ' 669 -> data fw aggiornamento
            delKeysBef.Add(CsrFunctions.USR20)    ' 670 -> nome di default fw aggiornamento
            If csr.testEngineDeleteKeys(delKeysBef) = False Then
                myRet = False
            End If

            ' scrive le chiavi di default si protocollo (eSensibilita' e Volume)
            csr.testEngineWriteDefaultVolumeESensibilita()

            csr.testEngineColdReset()
            csr.testEngineDisconnect()

            If myRet = True Then
                Return True
            Else
                Return False
            End If
        End If
        Return False
    End Function


    ''' <summary>
    ''' GO and Mini only get their default name rewritten, and then the device gets a cold reset.
    ''' False is returned if the device is not found or the write fails.
    ''' </summary>
    Private Function writeKeysFlash_GO(ByVal fwNewFlashDfuDate As Date) As Boolean
        PassoPasso = PassoPasso_t.WriteFlashKeys
        Me.Label1.Text = Language.getLangStr(lang, Language.Id_t.searchingDevice)
        Application.DoEvents()

        If waitForCsrDevice() Then

            Label1.Text = Language.getLangStr(lang, Language.Id_t.bt8000_writing)
            Application.DoEvents()

            Dim myRet As Boolean
            myRet = True

            ' scrive il nome di default del device
            If csr.testEngineWriteDefaultFriendlyNameForBtGo(fwNewFlashDfuDate) = False Then
                myRet = False
            End If

            csr.testEngineColdReset()
            csr.testEngineDisconnect()

            If myRet = True Then
                Return True
            Else
                Return False
            End If
        End If
        Return False
    End Function


    ''' <summary>
    ''' Starts the helper updater that matches btType, with args as its result code. If that start
    ''' throws, the process exits at once with code 0.
    ''' </summary>
    Private Sub launchBtUpdaterProAndExit(Optional ByVal args As String = "2", Optional ByVal andExit As Boolean = True)
        myLog.Write("Launch: " & Constants.runPath & "\BTPROUpdater.exe " & args, MyLogClass.logType.INFO, True, True)
        Try
            If btType = CsrFunctions.BtType_t.GO Then
                Process.Start(Constants.runPath & "\BTGOUpdater.exe", args)
            ElseIf btType = CsrFunctions.BtType_t.Mini Then
                Process.Start(Constants.runPath & "\BTMiniUpdater.exe", args)
            ElseIf btType = CsrFunctions.BtType_t.DualMike Then
                Process.Start(Constants.runPath & "\DualMikeUpdater.exe", args)
            Else
                Process.Start(Constants.runPath & "\BTPROUpdater.exe", args)
            End If
        Catch ex As Exception
            Environment.Exit(0)
        End Try
        Thread.Sleep(500)
        If andExit Then Environment.Exit(0)
        End
    End Sub

    ''' <summary>
    ''' Closes any connection left open first, then waits with the GO-style search for GO and Mini
    ''' and with the other search for all other types.
    ''' </summary>
    Private Function waitForCsrDevice() As Boolean
        csr.testEngineDisconnect()
        If btType = CsrFunctions.BtType_t.GO Or btType = CsrFunctions.BtType_t.Mini Then
            Return csr.waitForCsrGoDevice()
        Else
            Return csr.waitForCsr8Device()
        End If
    End Function

End Class
