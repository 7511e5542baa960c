''' <summary>
''' Declares one native DLL function that takes a file name and returns an Integer.
''' </summary>
Module DfuEngine

    Declare Function IsDFUFileValid Lib "CSR\DfuEngine.dll" Alias "IsDFUFileValid" (ByVal name As String) As Integer

End Module
