Module Constants

    ''' <summary>
    ''' The user's data folder, shared with RomKeys: config.ini, log.txt and the temp folder live here.
    ''' </summary>
    Public ReadOnly appPath As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Fabrikam\BTPROUpdater"

    ''' <summary>
    ''' The program's own folder, which also holds the calling updaters and the CSR tools.
    ''' </summary>
    Public ReadOnly runPath As String = Application.StartupPath

End Module
