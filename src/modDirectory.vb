''' <summary>
''' Exposes the Windows API call that changes the process's current working directory.
''' </summary>
Module modDirectory
    ''' <summary>
    ''' The ANSI entry point returns nonzero on success and zero on failure.
    ''' </summary>
    Declare Function SetCurrentDirectory Lib "kernel32" Alias "SetCurrentDirectoryA" (ByVal lpPathName As String) As Integer
End Module
