Module modDirectory
    ''' <summary>
    ''' Changes the working folder for the whole process; nonzero return means success.
    ''' </summary>
    Declare Function SetCurrentDirectory Lib "kernel32" Alias "SetCurrentDirectoryA" (ByRef lpPathName As String) As Long
End Module
