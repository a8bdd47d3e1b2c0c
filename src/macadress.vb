' Reads the hardware address of one network adapter through the NetBIOS API and returns it as
' twelve hex digits. EthernetAddress resets the adapter slot named by LanaNumber, then sends an
' adapter-status command whose reply lands in a zeroed block on the process heap. That block is
' copied into the ASTAT layout, and the six bytes of adapter_address are formatted. The structures
' mirror the native layouts, with MarshalAs sizes fixing array lengths so the marshalled sizes
' match.
Imports System.Runtime.InteropServices

Module macadress

    ' ---------------------------------------------------------------------------
    ' Netbios - http://msdn.microsoft.com/library/en-us/netmgmt/netmgmt/netbios.asp
    ' ---------------------------------------------------------------------------
    Private Const NCBASTAT As Integer = &H33
    ''' <summary>
    ''' NetBIOS names are fixed at 16 bytes, so the name arrays marshal as exactly 16 characters.
    ''' </summary>
    Private Const NCBNAMSZ As Short = 16
    ''' <summary>
    ''' HEAP_ZERO_MEMORY makes the reply buffer start zeroed, so any bytes the status reply does not
    ''' fill read as zero.
    ''' </summary>
    Private Const HEAP_ZERO_MEMORY As Integer = &H8
    Private Const HEAP_GENERATE_EXCEPTIONS As Integer = &H4
    Private Const NCBRESET As Integer = &H32
    ''' <summary>
    ''' Mirrors the native network control block passed to Netbios. ncb_buffer and ncb_length
    ''' describe the reply buffer, and ncb_lana_num picks the adapter, so field order and sizes must
    ''' match the native layout.
    ''' </summary>
    Private Structure NCB
        Dim ncb_command As Byte
        Dim ncb_retcode As Byte
        Dim ncb_lsn As Byte
        Dim ncb_num As Byte
        Dim ncb_buffer As Integer
        Dim ncb_length As Short
        <VBFixedString(NCBNAMSZ), MarshalAs(UnmanagedType.ByValArray, SizeConst:=NCBNAMSZ)> Dim ncb_callname As Char()
        <VBFixedString(NCBNAMSZ), MarshalAs(UnmanagedType.ByValArray, SizeConst:=NCBNAMSZ)> Dim ncb_name As Char()
        Dim ncb_rto As Byte
        Dim ncb_sto As Byte
        Dim ncb_post As Integer
        Dim ncb_lana_num As Byte
        Dim ncb_cmd_cplt As Byte
        <VBFixedArray(9), MarshalAs(UnmanagedType.ByValArray, SizeConst:=10)> Dim ncb_reserve() As Byte
        Dim ncb_event As Integer
        Public Sub Initialize()
            ' Allocates exactly the ten reserved bytes that SizeConst expects when the structure
            ' is marshalled.
            ncb_reserve = New Byte(9) {}
        End Sub

    End Structure

    ''' <summary>
    ''' The NCB goes by reference so the call can write its return code back into it. The byte
    ''' result is not checked by the caller.
    ''' </summary>
    Private Declare Function Netbios Lib "netapi32.dll" (ByRef pncb As NCB) As Byte
    ''' <summary>
    ''' The destination is typed as ASTAT, so the raw bytes at the heap address are copied straight
    ''' into that structure.
    ''' </summary>
    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef hpvDest As ASTAT, ByVal hpvSource As Integer, ByVal cbCopy As Integer)
    Private Declare Function GetProcessHeap Lib "kernel32" Alias "GetProcessHeap" () As Integer
    Private Declare Function HeapAlloc Lib "kernel32" Alias "HeapAlloc" (ByVal hHeap As Integer, ByVal dwFlags As Integer, ByVal dwBytes As Integer) As Integer
    Private Declare Function HeapFree Lib "kernel32" Alias "HeapFree" (ByVal hHeap As Integer, ByVal dwFlags As Integer, ByVal lpMem As Integer) As Integer

    ''' <summary>
    ''' Begins with the six-byte adapter address, the only field read here. The remaining fields
    ''' keep the size and offsets of the native reply.
    ''' </summary>
    Private Structure ADAPTER_STATUS
        <VBFixedArray(5), MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)> Dim adapter_address() As Byte
        Dim rev_major As Byte
        Dim reserved0 As Byte
        Dim adapter_type As Byte
        Dim rev_minor As Byte
        Dim duration As Short
        Dim frmr_recv As Short
        Dim frmr_xmit As Short
        Dim iframe_recv_err As Short
        Dim xmit_aborts As Short
        Dim xmit_success As Integer
        Dim recv_success As Integer
        Dim iframe_xmit_err As Short
        Dim recv_buff_unavail As Short
        Dim t1_timeouts As Short
        Dim ti_timeouts As Short
        Dim Reserved1 As Integer
        Dim free_ncbs As Short
        Dim max_cfg_ncbs As Short
        Dim max_ncbs As Short
        Dim xmit_buf_unavail As Short
        Dim max_dgram_size As Short
        Dim pending_sess As Short
        Dim max_cfg_sess As Short
        Dim max_sess As Short
        Dim max_sess_pkt_size As Short
        Dim name_count As Short
        Public Sub Initialize()
            ReDim adapter_address(5)
        End Sub
    End Structure

    Private Structure NAME_BUFFER
        <VBFixedString(NCBNAMSZ), MarshalAs(UnmanagedType.ByValArray, SizeConst:=NCBNAMSZ)> Dim name As Char()
        Dim name_num As Short
        Dim name_flags As Short
    End Structure

    ''' <summary>
    ''' The reply layout is the adapter status followed by room for 31 name entries. Its size sets
    ''' Len(pStat) and therefore the buffer size.
    ''' </summary>
    Private Structure ASTAT
        Dim adapt As ADAPTER_STATUS
        <VBFixedArray(30), MarshalAs(UnmanagedType.ByValArray, SizeConst:=31)> Dim NameBuff() As NAME_BUFFER
        Public Sub Initialize()
            adapt.Initialize()
            ReDim NameBuff(30)
        End Sub
    End Structure

    Public Function EthernetAddress(ByRef LanaNumber As Integer) As String
        Dim p_ncb As Integer

        Dim pStat As ASTAT
        Dim Str As String
        Dim i As Short

        Dim ncb1 As NCB ' Reset the LANA
        ncb1.ncb_command = NCBRESET
        ' The return code of the reset is not checked.
        Netbios(ncb1)

        ncb1.ncb_command = NCBASTAT
        ncb1.ncb_lana_num = CByte(LanaNumber) ' Adapter identifier
        ' A call name starting with "*" asks for the status of the local adapter rather than a
        ' remote name. It is padded with spaces to the 16 characters the structure marshals.
        ncb1.ncb_callname = LSet("*", NCBNAMSZ)

        ' Tells Netbios how many bytes it may write into the reply buffer.
        ncb1.ncb_length = Len(pStat)
        p_ncb = HeapAlloc(GetProcessHeap(), (HEAP_ZERO_MEMORY Or HEAP_GENERATE_EXCEPTIONS), ncb1.ncb_length)
        Str = ""
        If p_ncb Then
            ncb1.ncb_buffer = p_ncb

            ' The status result is not checked. If nothing is written, the zeroed buffer yields
            ' "000000000000".
            Netbios(ncb1)
            CopyMemory(pStat, ncb1.ncb_buffer, Len(pStat))

            For i = 0 To 5 ' Store a string to return (MAC is 6 bytes long)
                ' Hex drops leading zeros, so "00" is prefixed and the right two characters kept.
                ' For example, byte 10 gives "A", then "00A", then "0A".
                Str = Str & (Right("00" & Hex(pStat.adapt.adapter_address(i)), 2))
            Next i

            ' Free the allocated memory block !!
            HeapFree(GetProcessHeap(), 0, p_ncb)
        End If

        ' Empty only when HeapAlloc returned zero.
        EthernetAddress = Str

    End Function

End Module
