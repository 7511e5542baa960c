''' <summary>
''' Binds the TestEngine.dll functions that open a module, read its chip name, cold-reset it, and
''' read, write, clear, size, factory-restore and merge its PS keys and Bluetooth address. The
''' handle from openTestEngine is passed to every other call and is released by closeTestEngine.
''' </summary>
Module TestEngine

    ''' <summary>
    ''' The CSR TestEngine library. Functions return 1 on success, and openTestEngine returns a
    ''' handle, 0 when the module cannot be opened. Strings pass to the library as ANSI.
    ''' </summary>
    Declare Function openTestEngine Lib "TestEngine.dll" Alias "openTestEngine" (ByVal transport As Integer, ByVal transDescr As String, ByVal dataRate As Integer, ByVal retryTimeOut As Integer, ByVal usbTimeOut As Integer) As UInt32
    Declare Function closeTestEngine Lib "TestEngine.dll" Alias "closeTestEngine" (ByVal handle As UInt32) As Integer
    ''' <summary>
    ''' The library fills chipName with up to maxLen characters, so the StringBuilder needs that
    ''' much capacity.
    ''' </summary>
    Declare Function teGetChipDisplayName Lib "TestEngine.dll" Alias "teGetChipDisplayName" (ByVal handle As UInt32, ByVal maxLen As Integer, ByVal chipName As System.Text.StringBuilder) As Integer
    Declare Function bccmdSetColdReset Lib "TestEngine.dll" Alias "bccmdSetColdReset" (ByVal handle As UInt32, ByVal delay As Integer) As Integer
    ''' <summary>
    ''' len is ByRef, so the library reports through it how many words the key holds, while data is
    ''' passed with room for arrayLen words.
    ''' </summary>
    Declare Function psRead Lib "TestEngine.dll" Alias "psRead" (ByVal handle As UInt32, ByVal psKey As UInt16, ByVal store As UInt16, ByVal arrayLen As UInt16, ByVal data() As UInt16, ByRef len As UInt16) As Integer
    Declare Function psWrite Lib "TestEngine.dll" Alias "psWrite" (ByVal handle As UInt32, ByVal psKey As UInt16, ByVal store As UInt16, ByVal len As UInt16, ByVal data() As UInt16) As Integer
    Declare Function psClear Lib "TestEngine.dll" Alias "psClear" (ByVal handle As UInt32, ByVal psKey As UInt16, ByVal store As UInt16) As Integer
    ''' <summary>
    ''' psSize reports a key's length through len, so a caller can size the buffer for psRead before
    ''' reading.
    ''' </summary>
    Declare Function psSize Lib "TestEngine.dll" Alias "psSize" (ByVal handle As UInt32, ByVal psKey As UInt16, ByVal store As UInt16, ByRef len As UInt16) As Integer
    Declare Function psFactoryRestoreAll Lib "TestEngine.dll" Alias "psFactoryRestoreAll" (ByVal handle As UInt32) As Integer
    ''' <summary>
    ''' The PSR file name is passed as an ANSI string, and the library merges that file's keys into
    ''' the module.
    ''' </summary>
    Declare Function psMergeFromFile Lib "TestEngine.dll" Alias "psMergeFromFile" (ByVal handle As UInt32, ByVal fileName As String) As Integer
    ''' <summary>
    ''' The address comes back in three ByRef parts, lap, uap and nap, and psWriteBdAddr takes the
    ''' same three parts.
    ''' </summary>
    Declare Function psReadBdAddr Lib "TestEngine.dll" Alias "psReadBdAddr" (ByVal handle As UInt32, ByRef lap As UInt32, ByRef uap As UInt32, ByRef nap As UInt32) As Integer
    Declare Function psWriteBdAddr Lib "TestEngine.dll" Alias "psWriteBdAddr" (ByVal handle As UInt32, ByVal lap As UInt32, ByVal uap As UInt32, ByVal nap As UInt32) As Integer

End Module
