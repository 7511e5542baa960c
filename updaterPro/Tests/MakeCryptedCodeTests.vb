''' <summary>
''' The makeCryptedCode screen, driven through its buttons.
''' </summary>
Public Class MakeCryptedCodeTests

    ''' <summary>
    ''' Shows the form so its controls exist and button clicks act on them. Callers dispose the form
    ''' through Using.
    ''' </summary>
    Private Function Screen() As makeCryptedCode
        Dim form As New makeCryptedCode
        form.Show()
        Return form
    End Function

    <Fact>
    Public Sub CodeIsEncryptedAndDecryptedBack()
        Using form As makeCryptedCode = Screen()
            form.Controls("TextBox1").Text = "1234567890123456"
            ' Button2 encrypts TextBox1 into TextBox2 and Button3 decrypts it. Feeding the cipher
            ' text back in must restore the original 16 digits.
            CType(form.Controls("Button2"), Button).PerformClick()
            Dim encrypted As String = form.Controls("TextBox2").Text
            Assert.NotEqual("1234567890123456", encrypted)
            form.Controls("TextBox1").Text = encrypted
            CType(form.Controls("Button3"), Button).PerformClick()
            Assert.Equal("1234567890123456", form.Controls("TextBox2").Text)
        End Using
    End Sub

    <Fact>
    Public Sub GarbageIsNotDecrypted()
        Using form As makeCryptedCode = Screen()
            form.Controls("TextBox1").Text = "not a code!"
            form.Controls("TextBox2").Text = "before"
            ' xdotool presses Return two seconds later to answer the modal box that the click
            ' opens. Without it, PerformClick would not return.
            Process.Start("xdotool", "sleep 2 key Return")
            CType(form.Controls("Button3"), Button).PerformClick()
            ' A failed decrypt leaves TextBox2 unchanged.
            Assert.Equal("before", form.Controls("TextBox2").Text)
        End Using
    End Sub

    <Fact>
    Public Sub CodesFileBecomesOneInsert()
        Dim file As String = Path.Combine(NewDir(), "codes.txt")
        IO.File.WriteAllLines(file, {"1111222233334444", "5555666677778888"})
        Using form As makeCryptedCode = Screen()
            ' The script waits for the Open dialog, types the codes file path and confirms it,
            ' then answers the box shown once the work is done.
            Process.Start("bash", "-c ""xdotool search --sync --name ^Open >/dev/null; sleep 1; xdotool type --delay 20 '" & file & "'; xdotool key Return; sleep 2; xdotool key Return""")
            CType(form.Controls("Button1"), Button).PerformClick()
        End Using
        Dim des As New _3desLib
        ' Button1 writes the output beside the chosen file, with .sql appended to its name.
        ' _3desLib uses ECB with a fixed key, so a new instance reproduces the same cipher texts.
        ' Every row but the last ends with a comma, and the last ends with a semicolon.
        Dim sql As String() = IO.File.ReadAllLines(file & ".sql")
        Assert.Equal("INSERT INTO `code`(`code`, `encryptedcode`, `used`) VALUES (""1111222233334444"",""" & des.Encrypt("1111222233334444") & """,""0""),", sql(0))
        Assert.Equal("(""5555666677778888"",""" & des.Encrypt("5555666677778888") & """,""0"");", sql(1))
    End Sub

End Class
