''' <summary>
''' Reads and writes keys in INI files through the ANSI kernel32 profile functions. GetINI gives the
''' API a 256-character space-padded buffer and keeps the text up to the first null character the
''' API writes. WriteINI hands its arguments straight to WritePrivateProfileString.
''' </summary>
Module cuozouini
Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
Public Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
Public Function GetINI(ByVal Section As String, ByVal KeyName As String, ByVal lpDefault As String, ByVal FileName As String) As String
    Dim L As String
    ' LSet on the unset string yields 256 spaces, the buffer the API fills.
    L = LSet(L, 256)
    Call GetPrivateProfileString(Section, KeyName, lpDefault, L, Len(L), FileName)
    ' A value longer than the buffer comes back cut to 255 characters, with the null in the last
    ' slot.
    GetINI = Left(L, InStr(L, Chr(0)) - 1)
End Function
''' <summary>
''' The result is the API's return, nonzero on success.
''' </summary>
Public Function WriteINI(ByVal Section As String, ByVal KeyName As String, ByVal lpString As String, ByVal FileName As String) As Long
    WriteINI = WritePrivateProfileString(Section, KeyName, lpString, FileName)
End Function
End Module
