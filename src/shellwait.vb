''' <summary>
''' Declares kernel32 and user32 calls for opening, querying, waiting on and ending processes and
''' for checking windows, along with the constants used with them. It also holds shared state:
''' hProcess for a process handle, ExitCode for GetExitCodeProcess output and isDone as a flag. All
''' are public module members, readable and writable from any code.
''' </summary>
Module shellwait
    Public Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As Integer
    Public Declare Function GetExitCodeProcess Lib "kernel32" (ByVal hProcess As Integer, ByRef lpExitCode As Integer) As Integer
    Public Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer

    Public Const PROCESS_QUERY_INFORMATION = &H400
    Public Const STILL_ACTIVE = &H103

    Public Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer
    Public Declare Function TerminateProcess Lib "kernel32" (ByVal hProcess As Integer, ByVal uExitCode As Integer) As Integer
    Public Declare Function GetForegroundWindow Lib "user32" () As Integer
    Public Declare Function IsWindow Lib "user32" (ByVal hwnd As Integer) As Integer

    Public Const INFINITE = &HFFFFFFFF

    Public ExitCode As Integer
    Public hProcess As Integer
    Public isDone As Boolean
End Module
