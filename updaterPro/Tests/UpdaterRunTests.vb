''' <summary>
''' Runs of updaterPro as its caller starts it, on stand-in modules.
''' </summary>
Public Class UpdaterRunTests

    <Fact>
    Public Sub MissingTypeOrDateAbortsWith2()
        ' Each run ends by launching the calling updater with a result code, which the launched
        ' file records. A missing type or date gives 2.
        Dim dev As String = Modules("CSR8670", "")
        Dim fw As String = Zip(dev, "fw.zip", "20210315.dfuX1Pro")
        Assert.Equal("BTPROUpdater.exe 2", RunUpdater(dev, "EN 20200101 " & fw))
        ' The launched file keeps the line from the earlier run, so after the second run it holds
        ' two lines.
        Assert.Equal("BTPROUpdater.exe 2" & vbLf & "BTPROUpdater.exe 2", RunUpdater(dev, "X1PRO EN " & fw))
        Assert.False(File.Exists(Path.Combine(dev, "csr0", "firmware")))
    End Sub

    <Fact>
    Public Sub MissingFileIsAskedForInADialog()
        Dim dev As String = Modules("CSR8670", "")
        Dim fw As String = Zip(dev, "fw.zip", "20210315.dfuX1Pro")
        ' Without a firmware path the updater opens a file dialog. The test waits for the Open
        ' window, types the archive path and confirms it, and the run then ends with 0.
        Using p As Process = Start(dev, "updaterPro.exe", "X1PRO EN 20200101")
            Press("search --sync --name ^Open")
            Threading.Thread.Sleep(1000)
            Press("type --delay 20 " & fw)
            Press("key Return")
            p.WaitForExit(60000)
        End Using
        Assert.Equal("BTPROUpdater.exe 0", Launched(dev))
    End Sub

    <Fact>
    Public Sub RefusedFirmwareIsNotFlashed()
        Dim dev As String = Modules("CSR8670", "")
        ' Firmware for another type gives 1 and firmware older than the module date gives 2. The
        ' launched file is deleted between the two runs so that the second line stands alone.
        Assert.Equal("BTPROUpdater.exe 1", RunUpdater(dev, "X2PRO EN 20200101 " & Zip(dev, "model.zip", "20210315.dfuX1Pro")))
        File.Delete(Path.Combine(dev, "launched"))
        Assert.Equal("BTPROUpdater.exe 2", RunUpdater(dev, "X1PRO EN 20220101 " & Zip(dev, "old.zip", "20210315.dfuX1Pro")))
        Assert.False(File.Exists(Path.Combine(dev, "csr0", "firmware")))
    End Sub

    <Fact>
    Public Sub X1ProFlashesTheModuleAndWritesItsKeys()
        Dim dev As String = Modules("CSR8670", "&028A = 0001" & vbLf & "&0296 = 0B00" & vbLf & "&01B7 = 0027" & vbLf)
        ' A suffix after the date in the name is accepted.
        Dim fw As String = Zip(dev, "fw.zip", "20210315_fw.dfuX1Pro")
        Assert.Equal("BTPROUpdater.exe 0", RunUpdater(dev, "X1PRO EN 20200101 " & fw))
        Assert.True(File.Exists(Path.Combine(dev, "csr0", "firmware")))
        ' USR8 holds the DFU date, not the module date, as day-month and year words: 15 March 2021
        ' gives 1503 2021.
        Assert.Equal("1503 2021", Key(dev, 0, CsrFunctions.USR8))
        Assert.Equal("Zaldetia BTX1 Pro 15/03/2021", KeyText(Key(dev, 0, CsrFunctions.FRIENDLY_NAME)))
        ' USR0 and USR12 end up absent and the two audio gains are rewritten. log.txt sits under
        ' the data folder that XDG_DATA_HOME redirects.
        Assert.Null(Key(dev, 0, CsrFunctions.USR0))
        Assert.Null(Key(dev, 0, CsrFunctions.USR12))
        Assert.Equal("0037", Key(dev, 0, CsrFunctions.AUDIO_OUTPUT_GAIN))
        Assert.Equal("0003", Key(dev, 0, CsrFunctions.AUDIO_INPUT_GAIN))
        Assert.Contains("Update started", File.ReadAllText(Path.Combine(DataDir(dev), "log.txt")))
    End Sub

    <Fact>
    Public Sub MeshAndDoNotDeleteKey0KeepTheirKeys()
        Dim dev As String = Modules("CSR8670", "&028A = 0001" & vbLf & "&028B = 0002" & vbLf & "&029C = 0003" & vbLf & "&0296 = 1C00" & vbLf)
        ' With DO_NOT_DELETE_KEY_0, USR0 keeps 0001 and USR18 holds 0003, while USR1 is absent.
        Assert.Equal("BTPROUpdater.exe 0", RunUpdater(dev, "MESH EN 20200101 DO_NOT_DELETE_KEY_0 " & Zip(dev, "fw.zip", "20210315.dfuBtMesh")))
        Assert.Equal("0001", Key(dev, 0, CsrFunctions.USR0))
        Assert.Null(Key(dev, 0, CsrFunctions.USR1))
        Assert.Equal("0003", Key(dev, 0, CsrFunctions.USR18))
        Assert.Equal("Zaldetia BTMesh 15/03/2021", KeyText(Key(dev, 0, CsrFunctions.FRIENDLY_NAME)))
    End Sub

    <Fact>
    Public Sub MiniWritesItsOwnNameAndReturnsToItsUpdater()
        Dim dev As String = Modules("BC5-MM (elv)", "&0296 = 4300" & vbLf & "&028A = 0001" & vbLf)
        ' A BC5-MM module run as MINI hands back to BTMiniUpdater, not BTPROUpdater, and keeps
        ' USR0.
        Assert.Equal("BTMiniUpdater.exe 0", RunUpdater(dev, "MINI EN 20200101 " & Zip(dev, "fw.zip", "20210315.dfuBtMini")))
        Assert.Equal("Zaldetia BTMini 15/03/2021", KeyText(Key(dev, 0, CsrFunctions.FRIENDLY_NAME)))
        Assert.Equal("0001", Key(dev, 0, CsrFunctions.USR0))
    End Sub

    <Fact>
    Public Sub FlashPsrIsMergedAfterTheKeys()
        Dim dev As String = Modules("CSR8670", "&0296 = 0B00" & vbLf)
        ' Every entry that Zip makes outside a zip holds 0001 0002. USR15 ending with that value
        ' shows that the PSR merge comes after the updater's own key writes.
        Assert.Equal("BTPROUpdater.exe 0", RunUpdater(dev, "X1PRO EN 20200101 " & Zip(dev, "fw.zip", "20210315.dfuX1Pro", "20210315.psrBtX1Pro")))
        Assert.Equal("0001 0002", Key(dev, 0, CsrFunctions.USR15))
    End Sub

    <Fact>
    Public Sub RomPsrMovesTheAddressToTheRomModulePlusOne()
        ' csr0 is a CSR8670 with key 1 = 0012 3456 0078 9ABC, and csr1 is a CSR8635. The ROM PSR
        ' puts that key 1 on csr1 with 3456 raised by one to 3457, merges the PSR into USR15 and
        ' clears &0300.
        Dim dev As String = Modules("CSR8670", "&0001 = 0012 3456 0078 9ABC" & vbLf, "CSR8635", "&0001 = 0000 0001 0002 0003" & vbLf & "&0300 = 0001" & vbLf)
        Assert.Equal("BTPROUpdater.exe 0", RunUpdater(dev, "NEXTPRO EN 20200101 " & Zip(dev, "fw.zip", "rom.psrRomNextPro")))
        Assert.Equal("0012 3457 0078 9ABC", Key(dev, 1, 1))
        Assert.Equal("0001 0002", Key(dev, 1, CsrFunctions.USR15))
        Assert.Null(Key(dev, 1, &H300))
    End Sub

    ''' <summary>
    ''' A refused connection raises SocketException, so True means something is listening on the
    ''' loopback port.
    ''' </summary>
    Private Function Listens(ByVal port As Integer) As Boolean
        Try
            Using client As New Net.Sockets.TcpClient("127.0.0.1", port)
                Return True
            End Using
        Catch ex As Net.Sockets.SocketException
            Return False
        End Try
    End Function

    <Fact>
    Public Sub DualMikeWritesCodesFromTheServiceIntoUsr1()
        Dim dev As String = Modules("CSR8670", "&0293 = 0000 0000 0000 0064" & vbLf)
        Dim des As New _3desLib
        Dim sql As String = Path.Combine(dev, "codes.sql")
        ' The codes file has the SQL layout that makeCryptedCode writes, and the code service is
        ' started with it.
        File.WriteAllLines(sql, {"INSERT INTO `code`(`code`, `encryptedcode`, `used`) VALUES (""1234567890123456"",""" & des.Encrypt("1234567890123456") & """,""0""),",
                                 "(""6543210987654321"",""" & des.Encrypt("6543210987654321") & """,""0"");"})
        ' Port 0 makes the system choose a free port, which is released so that the service can
        ' bind it.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Directory.CreateDirectory(DataDir(dev))
        ' config.ini points the updater's code request at the local service on that port.
        File.WriteAllText(Path.Combine(DataDir(dev), "config.ini"), "[General]" & vbLf & "Usr1CodeUrl = http://127.0.0.1:" & port & "/webservices/dualmike/requestusr1code.php" & vbLf)
        Dim fw As String = Zip(dev, "fw.zip", "20210315.dfuDualMike")
        Using server As Process = Start(dev, "Usr1CodeServer.exe", port & " " & sql)
            Try
                Dim watch As Stopwatch = Stopwatch.StartNew()
                ' Waits up to 20 seconds for the service to listen before the updater asks it for
                ' a code.
                Do Until watch.Elapsed.TotalSeconds > 20 OrElse Listens(port)
                    Threading.Thread.Sleep(200)
                Loop
                Assert.Equal("DualMikeUpdater.exe 0", RunUpdater(dev, "DUALMIKE EN " & fw))
                Assert.Equal("0C22 384E 5A0C 2238", Key(dev, 0, CsrFunctions.USR1))
                ' The archive path is saved to config.ini. So the BACKDOORDUALMIKE run needs no
                ' file argument, and it writes the second code into USR1.
                Assert.Contains("LastDualMikeUpdateFile = " & fw, File.ReadAllText(Path.Combine(DataDir(dev), "config.ini")))
                ' The launched file keeps the first run's line, hence two lines.
                Assert.Equal("DualMikeUpdater.exe 0" & vbLf & "DualMikeUpdater.exe 0", RunUpdater(dev, "BACKDOORDUALMIKE EN"))
                Assert.Equal("412B 1509 5741 2B15", Key(dev, 0, CsrFunctions.USR1))
            Finally
                ' The service is killed even when an assertion fails, so it does not outlive the
                ' test.
                server.Kill()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Asks Form1's window to close, as its close box does.
    ''' </summary>
    Private Sub CloseWindow(ByVal dir As String)
        ' The Python Xlib script sends WM_DELETE_WINDOW to the first window that xdotool finds
        ' under the updater's title, which is the message a close box sends. The pause gives the
        ' form time to react.
        Dim script As String = Path.Combine(dir, "close.py")
        File.WriteAllLines(script, {"import sys", "from Xlib import display, X, protocol", "d = display.Display()",
            "w = d.create_resource_object('window', int(sys.argv[1]))",
            "w.send_event(protocol.event.ClientMessage(window=w, client_type=d.intern_atom('WM_PROTOCOLS'), data=(32, [d.intern_atom('WM_DELETE_WINDOW'), X.CurrentTime, 0, 0, 0])))",
            "d.flush()"})
        Process.Start("bash", "-c ""/usr/bin/python3 " & script & " $(xdotool search --name 'Zaldetia Updater' | head -1)""").WaitForExit()
        Threading.Thread.Sleep(1500)
    End Sub

    <Fact>
    Public Sub ClosingDuringAStepAsksFirst()
        Dim dev As String = Modules()
        Dim psr As String = Path.Combine(dev, "a.psrBtX1Pro")
        File.WriteAllText(psr, "")
        ' The close request comes three seconds after the start, while the updater is working on
        ' the empty PSR with no module.
        Using p As Process = Start(dev, "updaterPro.exe", "X1PRO EN 20200101 " & psr)
            Threading.Thread.Sleep(3000)
            CloseWindow(dev)
            ' Tab then Return picks the second button of the confirmation, which keeps the window
            ' open, so the process must still be running two seconds later. The second close,
            ' answered with the default button, ends the run with code 2.
            Press("key Tab Return")
            Assert.False(p.WaitForExit(2000))
            CloseWindow(dev)
            Press("key Return")
            p.WaitForExit(10000)
        End Using
        Assert.Equal("BTPROUpdater.exe 2", Launched(dev))
    End Sub

    <Fact>
    Public Sub DetachAndReattachStartsTheUpdaterWithNothing()
        Dim dev As String = Modules("CSR8670", "")
        ' DETACHANDREATTACH launches BTPROUpdater with no result code.
        Assert.Equal("BTPROUpdater.exe", RunUpdater(dev, "DETACHANDREATTACH EN"))
    End Sub

End Class
