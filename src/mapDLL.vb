' Declares kernel32 calls to load a native library, find a procedure address in it, wait on a
' thread and read its exit code, then close handles and free the library.
Imports System

Module mapDLL
    Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer
    Declare Function GetExitCodeThread Lib "kernel32" (ByVal hThread As Integer, ByRef lpExitCode As Integer) As Integer
    Declare Sub ExitThread Lib "kernel32" (ByVal dwExitCode As Integer)
    Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    Declare Function FreeLibrary Lib "kernel32" (ByVal hLibModule As Integer) As Integer
    ''' <summary>
    ''' The LoadLibraryA alias picks the ANSI entry point, so the path is marshalled as an ANSI
    ''' string.
    ''' </summary>
    Declare Function LoadLibrary Lib "kernel32" Alias "LoadLibraryA" (ByVal lpLibFileName As String) As Integer
    Declare Function GetProcAddress Lib "kernel32" (ByVal hModule As Integer, ByVal lpProcName As String) As Integer
End Module
