''' <summary>
''' Provides two ways to wait while keeping the form responsive. MyDoEvents runs its own GetMessage,
''' TranslateMessage and DispatchMessage loop for t seconds. yanshi polls Application.DoEvents until
''' tm milliseconds pass. Both measure elapsed time with Timer and wrap it at midnight.
''' </summary>
Module doeventsbas
Public Structure POINTAPI
    Dim x As Integer
    Dim y As Integer
End Structure
Public Structure Msg
    Dim hWnd As Integer
    Dim message As Integer
    Dim wParam As Integer
    Dim lParam As Integer
    Dim time As Integer
    Dim pt As POINTAPI
End Structure
Public Declare Function GetMessage Lib "user32.dll" Alias "GetMessageA" (ByRef lpMsg As Msg, ByVal hWnd As Integer, ByVal wMsgFilterMin As Integer, ByVal wMsgFilterMax As Integer) As Integer
Public Declare Function TranslateAccelerator Lib "user32.dll" Alias "TranslateAcceleratorA" (ByVal hWnd As Integer, ByVal hAccTable As Integer, ByRef lpMsg As Msg) As Integer
Public Declare Function TranslateMessage Lib "user32.dll" Alias "TranslateMessage" (ByRef lpMsg As Msg) As Integer
Public Declare Function DispatchMessage Lib "user32.dll" Alias "DispatchMessageA" (ByRef lpMsg As Msg) As Integer
Public text As String
Public Sub MyDoEvents(ByVal t As Single)
    Dim curMsg As Msg, startTime As Double
    startTime = Timer
    ' GetMessage blocks until a message arrives, so the time check only runs after one has been
    ' handled, and the wait can run past t when the queue is idle. A return of 0 on WM_QUIT also
    ' ends the loop.
    Do While (GetMessage(curMsg, 0, 0, 0))
        If Not TranslateAccelerator(curMsg.hWnd, 0, curMsg) Then
            Call TranslateMessage(curMsg)
            Call DispatchMessage(curMsg)
        End If
        ' Adding a day before Mod keeps a wait that crosses midnight positive: a start of 86399.5
        ' and a Timer of 1.0 give 1.0 - 86399.5 + 86400 = 1.5 seconds.
        If (Timer - startTime + 86400) Mod 86400 >= t Then Exit Do
    Loop
End Sub


''' <summary>
''' Waits tm milliseconds while keeping the form responsive. Timer counts seconds since midnight,
''' so the elapsed time is taken modulo a day.
''' </summary>
Public Sub yanshi(ByRef tm As Integer)
    On Error Resume Next
    Dim startTime As Double
    startTime = Timer
    ' tm is converted to seconds for the comparison: the 3000 passed by Disconnect waits 3
    ' seconds, spinning on DoEvents the whole time.
    Do Until (Timer - startTime + 86400) Mod 86400 >= tm / 1000
        System.Windows.Forms.Application.DoEvents()
    Loop
End Sub

End Module
