''' <summary>
''' Redials an ADSL dial-up entry to get a new IPv4 address and keeps a history of the addresses
''' received. changeip runs the sequence. Disconnect hangs up a connection found by
''' RasEnumConnections and waits. Connect dials the entry named in mainfrm.Combo1 with its stored
''' credentials, getip reads the new address, and wip appends it to ip.txt beside the executable,
''' which rip loads back into mainfrm.List1. When mainfrm.Check2 is checked, bplistip looks for the
''' new address in List1, and a match sends changeip back to redial.
''' </summary>
Module adsl

#Region "提取ADSL连接名称"

    ''' <summary>
    ''' Declared Unicode so the strings in RASDIALPARAMS marshal as UTF-16, matching that
    ''' structure's Unicode layout.
    ''' </summary>
    Public Declare Unicode Function RasDial Lib "rasapi32.dll" Alias "RasDialW" (ByVal RasDialExtensions As Integer, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal PhoneBook As String, ByRef DialParams As RASDIALPARAMS, ByVal NotifierType As Integer, ByVal Notifier As Integer, ByRef hRasConnection As Integer) As Integer
    Public Declare Auto Function RasGetEntryDialParams Lib "rasapi32.dll" Alias "RasGetEntryDialParams" (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPTStr)> ByVal PhoneBook As String, ByRef DialParams As RASDIALPARAMS, ByRef PasswordSaved As Integer) As Integer
    ''' <summary>
    ''' RASCONN is passed by reference as a single structure, so the buffer holds one connection:
    ''' lpcb carries its byte size in, and lpcConnections returns how many connections exist.
    ''' </summary>
    Public Declare Auto Function RasEnumConnections Lib "rasapi32.dll" Alias "RasEnumConnections" (ByRef lprasconn As RASCONN, ByRef lpcb As Integer, ByRef lpcConnections As Integer) As Integer
    Public Declare Auto Function RasHangUp Lib "rasapi32.dll" Alias "RasHangUp" (ByVal hrasconn As IntPtr) As Integer

#Region "Structures"

    ' The GUID structure represents a globally unique identifier (GUID).
    Structure GUID
        Dim Data1 As UInt32
        Dim Data2 As UInt16
        Dim Data3 As UInt16
        ''' <summary>
        ''' Eight bytes held inline, so the marshalled GUID takes 16 bytes inside RASCONN.
        ''' </summary>
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=8)> Dim data4() As Byte
    End Structure

    ' The LUID structure represents an locally unique identifier (LUID).
    Structure LUID
        Dim LowPart As Integer
        Dim HighPart As Integer
    End Structure

    ''' <summary>
    ''' With CharSet Auto the ByValTStr fields marshal as Unicode on NT-family Windows. Each holds
    ''' one character more than its maximum for the terminating null.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, CharSet:=Runtime.InteropServices.CharSet.Auto)> _
    Structure RASCONN
        Dim dwSize As Integer
        Dim hrasconn As IntPtr
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=(RAS_MaxEntryName + 1))> Dim szEntryName As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=(RAS_MaxDeviceType + 1))> Dim szDeviceType As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=(RAS_MaxDeviceName + 1))> Dim szDeviceName As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=260)> Dim szPhonebook As String
        Dim dwSubEntry As Integer
        Dim guidEntry As GUID
    End Structure
    ''' <summary>
    ''' The field order and fixed string lengths must match the native layout exactly, because
    ''' RasGetEntryDialParams and RasDial read and write this block in place.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, CharSet:=Runtime.InteropServices.CharSet.Unicode)> _
    Structure RASDIALPARAMS
        ' The size in bytes of the RASDIALPARAMS structure
        ' The members of the RASDIALPARAMS structure
        Dim Size As Integer
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=RAS_MaxEntryName + 1)> Dim EntryName As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=RAS_MaxPhoneNumber + 1)> Dim PhoneNumber As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=RAS_MaxCallbackNumber + 1)> Dim CallBackNumber As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=RAS_MaxUserName + 1)> Dim UserName As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=RAS_MaxPassword + 1)> Dim Password As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=RAS_MaxDomain + 1)> Dim Domain As String
        Dim dwSubEntry As Integer
        Dim dwCallbackId As System.UInt32
    End Structure

#End Region

#Region "API Constants"

    ' Maximum size for an entry name (Unicode chars)
    Public Const RAS_MaxEntryName As Integer = 256
    ' Maximum size of a phone number (Unicode chars)
    Public Const RAS_MaxPhoneNumber As Integer = 128
    ' Maximum size of a callback phone number (Unicode chars)
    Public Const RAS_MaxCallbackNumber As Integer = 128
    ' Maximum size for a user name (Unicode chars)
    Public Const RAS_MaxUserName As Integer = 256
    ' Maximum size for a password (Unicode chars)
    Public Const RAS_MaxPassword As Integer = 256
    ' Maximum size for a domain name (Unicode chars)
    Public Const RAS_MaxDomain As Integer = 15
    Public Const RAS_MaxDeviceType As Integer = 16
    Public Const RAS_MaxDeviceName As Integer = 128
    Public WINVER501 As Integer


#End Region

#End Region

    Public chfu As Boolean
    ''' <summary>
    ''' Loads the saved dial settings for the entry from the default phonebook, then dials. Returns
    ''' the RAS error of the look-up or of the dial, where 0 means connected.
    ''' </summary>
    Private Function Connect(ByVal EntryName As String) As Integer
        Dim rs As Integer
        ' Stores the error value returned by RASAPI32.
        Dim ErrorValue, PasswordSaved As Integer
        Dim hRasConn As IntPtr
        Dim DialParamsVar As RASDIALPARAMS
        Dim bPWSaved As Boolean
        bPWSaved = False
        DialParamsVar = Nothing
        ' RAS reads this size field to recognise the structure layout and fails the call when it
        ' does not match, so it is taken from the marshalled size.
        DialParamsVar.Size = Runtime.InteropServices.Marshal.SizeOf(DialParamsVar)
        ' The entry name is the key of the look-up, which fills in the phone number, user name and
        ' any saved password before the dial.
        DialParamsVar.EntryName = EntryName
        PasswordSaved = 0
        ' Passing Nothing as the phonebook selects the default phonebook. PasswordSaved is filled
        ' in but not consulted.
        ErrorValue = RasGetEntryDialParams(Nothing, DialParamsVar, PasswordSaved)
        If ErrorValue = 0 Then
            ' With no notifier the dial is synchronous: the call returns only once the link is up
            ' or has failed, which blocks the form meanwhile.
            ErrorValue = RasDial(Nothing, Nothing, DialParamsVar, Nothing, Nothing, hRasConn)
            ' A failed dial may still have handed back a connection, which must be hung up.
            If ErrorValue <> 0 Then RasHangUp(hRasConn)
        End If
        Connect = ErrorValue
    End Function
    Public Function Disconnect() As Integer
        Dim rasConnInfo As RASCONN, iSize As Integer, dwRetSize As Integer
        Dim ErrorValue As Integer
        ' The size goes in both dwSize and iSize, since RasEnumConnections checks the first and
        ' treats the second as the buffer length.
        rasConnInfo.dwSize = System.Runtime.InteropServices.Marshal.SizeOf(GetType(RASCONN))
        iSize = rasConnInfo.dwSize
        ErrorValue = RasEnumConnections(rasConnInfo, iSize, dwRetSize)
        ' Only the first connection in the enumerated buffer is hung up.
        ErrorValue = RasHangUp(rasConnInfo.hrasconn)
        ' RasHangUp returns before the link is down, so the port is given time to close before
        ' the redial.
        If ErrorValue = 0 Then yanshi(3000)
    End Function

    ''' <summary>
    ''' A failed dial returns its RAS error. When every step succeeds, nothing is assigned, so the
    ''' result stays 0. The jump back to label 30 repeats the hang-up and dial for as long as a
    ''' duplicate address keeps coming back, with no cap on attempts.
    ''' </summary>
    Public Function changeip() As Short
20:
        Dim iErrorValue As Short
        ' List2 is the log: every step adds a line stamped with TimeOfDay and selects it, so the
        ' list scrolls to the newest entry.
        mainfrm.List2.Items.Clear()
30:
        System.Windows.Forms.Application.DoEvents()
        mainfrm.Text1.Text = "正在断开网络....."
        mainfrm.List2.Items.Add(TimeOfDay & "正在断开网络.....")
        mainfrm.List2.SelectedIndex = mainfrm.List2.Items.Count - 1
40:
        ' DoEvents before each blocking RAS call lets the form repaint the status text and log
        ' first.
        System.Windows.Forms.Application.DoEvents()
        Disconnect()
        mainfrm.List2.Items.Add(TimeOfDay & "等待拨号.....")
        mainfrm.List2.SelectedIndex = mainfrm.List2.Items.Count - 1
50:
        mainfrm.Text1.Text = "正在拨号....."
        mainfrm.List2.Items.Add(TimeOfDay & "正在拨号.....")
        mainfrm.List2.SelectedIndex = mainfrm.List2.Items.Count - 1
60:
        System.Windows.Forms.Application.DoEvents()
        ' Combo1's text serves both as the entry to dial and, in getip, as the name of the network
        ' interface to read.
        iErrorValue = Connect(mainfrm.Combo1.Text)
65:
        ' On failure the address is neither read nor written to ip.txt or List1.
        If iErrorValue <> 0 Then
            changeip = iErrorValue
            mainfrm.List2.Items.Add(TimeOfDay & "拨号错误.....")
            mainfrm.List2.SelectedIndex = mainfrm.List2.Items.Count - 1
            Exit Function
        End If
70:
        ' If no interface carries the entry's name, or it has no IPv4 address, First throws and
        ' changeip ends with that exception.
        mainfrm.Text1.Text = getip()
72:
        ' The address is appended to ip.txt before the duplicate check, so an address that
        ' triggers a redial is still written to the file.
        wip()

75:
        mainfrm.List2.Items.Add(TimeOfDay & "拨号完成.....")
        mainfrm.List2.SelectedIndex = mainfrm.List2.Items.Count - 1
10075:  If mainfrm.Check2.CheckState = System.Windows.Forms.CheckState.Checked Then
            ' When Check2 is checked, a match in List1 restarts from label 30 without clearing the
            ' log, so a second round's messages follow the first.
            If bplistip() Then
                mainfrm.List2.Items.Add(TimeOfDay & "IP重复，正在重新拨号.....")
                mainfrm.List2.SelectedIndex = mainfrm.List2.Items.Count - 1
                GoTo 30
            End If
        End If
        ' Adding the address to List1 makes bplistip treat it as already seen on the next change.
        mainfrm.List1.Items.Add(mainfrm.Text1.Text)
        mainfrm.List1.SelectedIndex = mainfrm.List1.Items.Count - 1

    End Function
    ''' <summary>
    ''' Returns True at the first List1 item equal to Text1's text. It returns False when none match
    ''' or List1 is empty.
    ''' </summary>
    Public Function bplistip() As Boolean
        On Error Resume Next
        Dim o As Object
        For o = 0 To mainfrm.List1.Items.Count - 1
            If mainfrm.List1.Items(o) = mainfrm.Text1.Text Then bplistip = True : Exit Function
        Next
        bplistip = False
    End Function
    Public Sub wip()
        On Error GoTo e
        ' Append mode creates ip.txt if missing. Any error jumps to e, so file number 1 is closed
        ' on both paths.
        FileOpen(1, My.Application.Info.DirectoryPath & "\ip.txt", OpenMode.Append)
        PrintLine(1, mainfrm.Text1.Text)
' wip and rip both use the fixed file number 1, so neither can run while the other has the file
' open.
e:      FileClose(1)
    End Sub
    Public Sub rip()
        Dim siptemp As String
        mainfrm.List1.Items.Clear()
        On Error GoTo e
        ' A missing ip.txt raises an error here, which jumps to e and leaves List1 empty.
        FileOpen(1, My.Application.Info.DirectoryPath & "\ip.txt", OpenMode.Input)
        While Not EOF(1)
            ' Input splits on commas as well as line ends, so each line written by wip becomes one
            ' item only if it contains no comma.
            Input(1, siptemp)
            mainfrm.List1.Items.Add(siptemp)
        End While
e:      FileClose(1)
    End Sub

    Function getip()
        ' Takes the IPv4 address of the dial-up link, which Windows names after the entry dialled.
        getip = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().
            First(Function(n) n.Name = mainfrm.Combo1.Text).GetIPProperties().UnicastAddresses.
            First(Function(a) a.Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork).Address.ToString
    End Function
End Module
