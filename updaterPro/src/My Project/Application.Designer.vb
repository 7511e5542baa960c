Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' The only argument MAKECRYPTEDCODE opens the code-encryption screen; any other start runs
        ''' the update in Form1.
        ''' </summary>
        Protected Overrides Sub OnCreateMainForm()
            If My.Application.CommandLineArgs.Count = 1 AndAlso My.Application.CommandLineArgs(0).ToUpperInvariant() = "MAKECRYPTEDCODE" Then
                Me.MainForm = New makeCryptedCode
            Else
                Me.MainForm = New Form1
            End If
        End Sub

    End Class

End Namespace
