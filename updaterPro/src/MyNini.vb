''' <summary>
''' Opens an INI configuration file through Nini, creating the folder and an empty file first if
''' needed. The second constructor also makes sure each comma-separated section name exists and then
''' saves the file.
''' </summary>
Public Class MyNini
    Inherits Nini.Config.IniConfigSource

    Sub New(ByRef appPath As String)

        'check if not exists
        Try
            If Not IO.File.Exists(appPath) Then
                If Not IO.Directory.Exists(IO.Path.GetDirectoryName(appPath)) Then
                    IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(appPath))
                End If
                ' Create the file. 
                Dim fs As IO.FileStream = IO.File.Create(appPath)
                Dim info As Byte() = New Text.UTF8Encoding(True).GetBytes("")
                fs.Write(info, 0, info.Length)
                fs.Close()
            End If
        Catch ex As Exception
            ' A failure to create the file shows a message, and End then terminates the whole
            ' application before Load runs.
            MessageBox.Show("Impossibile creare la cartella dati utente.", "ERRORE", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try

        Load(appPath)

    End Sub

    'new con controllo
    Sub New(ByRef appPath As String, checkConfigs As String)
        MyClass.New(appPath)
        Try
            For Each c In checkConfigs.Split(","c)
                ' Any exception while reading key NU from section c is taken to mean the section
                ' is missing, and that section is then added.
                Try
                    Dim l As String = Configs(c).GetString("NU", "")
                Catch ex As Exception
                    'non esiste...
                    Me.AddConfig(c)
                End Try
            Next
        Catch ex As Exception
        End Try
        Me.Save()
    End Sub

End Class
