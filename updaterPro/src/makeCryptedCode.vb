''' <summary>
''' Encrypts text with clib, either one value typed into TextBox1 or every line of a chosen file.
''' For a file, it writes a multi-row SQL INSERT beside it that pairs each original line with its
''' encrypted form and marks it unused. Decryption works only on the single text box.
''' </summary>
Public Class makeCryptedCode
    Dim clib As New _3desLib

#Region "new"
    Sub New()
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

#End Region

    ''' <summary>
    ''' Backslashes are doubled before quotes are escaped. In the other order the backslash added
    ''' before each quote would be doubled again. Example: a"b\ becomes a\"b\\.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return value.Replace("\", "\\").Replace("""", "\""")
    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim ofd As New OpenFileDialog
        If ofd.ShowDialog = DialogResult.OK Then
            Dim content = IO.File.ReadAllLines(ofd.FileName)
            Dim contentResult As New List(Of String)()
            For Each l In content
                Try
                    'enkrypta
                    contentResult.Add(clib.Encrypt(l))

                Catch ex As Exception
                    MessageBox.Show("Errore", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End Try
            Next
            ' An empty file, or a failed encryption that exits early, writes nothing.
            If contentResult.Count = 0 Then Exit Sub
            Dim res(contentResult.Count - 1) As String
            res(0) = "INSERT INTO `code`(`code`, `encryptedcode`, `used`) VALUES (""" & SqlText(content(0)) & """,""" & SqlText(contentResult(0)) & """,""0""),"
            ' With a single line, the trailing comma is replaced by a semicolon to end the
            ' statement.
            If contentResult.Count = 1 Then res(0) = res(0).TrimEnd(","c) & ";"
            ' Middle rows end with a comma and the last row with a semicolon. For 3 lines this
            ' gives the INSERT row plus two value rows.
            For cnt As Integer = 1 To contentResult.Count - 1
                If cnt = contentResult.Count - 1 Then
                    res(cnt) = "(""" & SqlText(content(cnt)) & """,""" & SqlText(contentResult(cnt)) & """,""0"");"
                Else
                    res(cnt) = "(""" & SqlText(content(cnt)) & """,""" & SqlText(contentResult(cnt)) & """,""0""),"
                End If
            Next
            IO.File.WriteAllLines(ofd.FileName & ".sql", res)
            MessageBox.Show("Finito!", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' decrypt codice
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Try
            'dekrypta
            TextBox2.Text = clib.Decrypt(TextBox1.Text)
        Catch ex As Exception
            MessageBox.Show("Errore", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Try
            'enkrypta
            TextBox2.Text = clib.Encrypt(TextBox1.Text)
        Catch ex As Exception
            MessageBox.Show("Errore", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
