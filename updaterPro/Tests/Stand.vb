''' <summary>
''' Stand-in modules for the tests, and runs of the built updaterPro on them.
''' </summary>
Module Stand

    Public ReadOnly OutDir As String = FindOutDir()

    Private Function FindOutDir() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(dir, "out", "updaterPro.exe"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return Path.Combine(dir, "out")
    End Function

    Function NewDir() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "updaterPro-" & Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>
    ''' A folder of modules csr0, csr1, ... from pairs of chip name and PS keys in PSR text.
    ''' </summary>
    Function Modules(ParamArray chipsAndKeys As String()) As String
        Return ModulesIn(NewDir(), chipsAndKeys)
    End Function

    Function ModulesIn(ByVal root As String, ParamArray chipsAndKeys As String()) As String
        For i As Integer = 0 To chipsAndKeys.Length \ 2 - 1
            Dim m As String = Path.Combine(root, "csr" & i)
            Directory.CreateDirectory(m)
            File.WriteAllText(Path.Combine(m, "chip"), chipsAndKeys(2 * i))
            File.WriteAllText(Path.Combine(m, "pskeys"), chipsAndKeys(2 * i + 1))
        Next
        Return root
    End Function

    ''' <summary>
    ''' The words of a key of module csrN, as "0B00 1234", or Nothing when the key is not there.
    ''' </summary>
    Function Key(ByVal devices As String, ByVal moduleIndex As Integer, ByVal id As Integer) As String
        For Each line As String In File.ReadAllLines(Path.Combine(devices, "csr" & moduleIndex, "pskeys"))
            If line.StartsWith("&" & id.ToString("X4") & " =") Then Return line.Substring(7).Trim()
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Text packed two characters a word, low byte first, as key 264 holds it.
    ''' </summary>
    Function KeyText(ByVal words As String) As String
        Dim text As String = ""
        For Each word As String In words.Split(" "c)
            text &= ChrW(Convert.ToInt32(word.Substring(2, 2), 16)) & ChrW(Convert.ToInt32(word.Substring(0, 2), 16))
        Next
        Return text.TrimEnd(ChrW(0))
    End Function

    Function Zip(ByVal dir As String, ByVal zipName As String, ParamArray entries As String()) As String
        Dim zipPath As String = Path.Combine(dir, zipName)
        Using z As New Ionic.Zip.ZipFile()
            For Each entry As String In entries
                If entry.EndsWith(".zip") Then
                    z.AddEntry(entry, File.ReadAllBytes(Path.Combine(dir, entry)))
                Else
                    z.AddEntry(entry, "&0299 = 0001 0002" & vbLf)
                End If
            Next
            z.Save(zipPath)
        End Using
        Return zipPath
    End Function

    Function DataDir(ByVal devices As String) As String
        Return Path.Combine(devices, "data", "Fabrikam", "BTPROUpdater")
    End Function

    Function Launched(ByVal devices As String) As String
        Dim file As String = Path.Combine(devices, "launched")
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file).Trim(), "")
    End Function

    ''' <summary>
    ''' Starts a program of out/ under Mono on the modules in devices, its data folder in
    ''' devices/data.
    ''' </summary>
    Function Start(ByVal devices As String, ByVal program As String, ByVal args As String) As Process
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(OutDir, program) & """ " & args)
        info.UseShellExecute = False
        info.EnvironmentVariables("CSR_DEVICES") = devices
        info.EnvironmentVariables("XDG_DATA_HOME") = Path.Combine(devices, "data")
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    Sub Press(ByVal keys As String)
        Dim info As New ProcessStartInfo("xdotool", keys)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using p As Process = Process.Start(info)
            p.StandardOutput.ReadToEnd()
            p.WaitForExit()
        End Using
    End Sub

    ''' <summary>
    ''' Runs updaterPro to its end, answering each message box with Return, and gives what it
    ''' launched.
    ''' </summary>
    Function RunUpdater(ByVal devices As String, ByVal args As String) As String
        Using p As Process = Start(devices, "updaterPro.exe", args)
            Dim watch As Stopwatch = Stopwatch.StartNew()
            Do Until p.WaitForExit(1000) OrElse watch.Elapsed.TotalSeconds > 90
                Press("key Return")
            Loop
            If Not p.HasExited Then p.Kill()
        End Using
        Return Launched(devices)
    End Function

End Module
