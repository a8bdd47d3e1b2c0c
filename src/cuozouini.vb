Module cuozouini
Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
Public Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
''' <summary>
''' Reads a value into a 256-character buffer, so the result holds at most 255 characters. The text
''' is cut at the first null the API writes after it.
''' </summary>
Public Function GetINI(ByVal Section As String, ByVal AppName As String, ByVal lpDefault As String, ByVal FileName As String) As String
    Dim L As String
    Dim S As String
    ' LSet pads the unassigned string to 256 spaces, giving the API a buffer whose size Len(L)
    ' reports.
    L = LSet(L, 256)
    Call GetPrivateProfileString(Section, AppName, lpDefault, L, Len(L), FileName)
    S = Left(L, InStr(L, Chr(0)) - 1)
    GetINI = S
End Function
''' <summary>
''' Here lpDefault is the value written. The result is the API's return, nonzero on success.
''' </summary>
Public Function WriteINI(ByVal Section As String, ByVal AppName As String, ByVal lpDefault As String, ByVal FileName As String) As Long
    WriteINI = WritePrivateProfileString(Section, AppName, lpDefault, FileName)
End Function
End Module
