Option Explicit On 
Module jmcode

    ''' <summary>
    ''' Encodes in two passes: a carry-chained times-13 pass, then a split of each character into
    ''' two characters from 64 upward, giving twice the salted length plus two.
    ''' </summary>
    Public Function UserCode(ByVal password As String) As String
        '用户密码编码
        password = password & "drasalia"
        Dim i As Integer, k As Object
        '盐
        Dim Ln As Object, BeginKey As Object, Key As Object, ReturnStr As String
        Ln = Len(password)
        BeginKey = 0 : Key = 0 : ReturnStr = ""
        For i = 1 To Ln
            k = AscW(Mid(password, i, 1))
            '取密码第一个字节数 转换为双字节 与 密钥相加 
            Key = ((k * 13) Mod 256) + BeginKey
            '保存密文
            ReturnStr = ReturnStr & ChrW(Fix(Key))
            '生成新的密钥
            BeginKey = (k * 13) / 256
        Next
        '加入最后密钥(剩余值)
        ReturnStr = ReturnStr & ChrW(Fix(BeginKey))
        ' The second pass reads the first pass's output, so these loops must keep this order.
        password = ReturnStr
        Ln = Len(password)
        BeginKey = 0 : Key = 0 : ReturnStr = ""
        For i = 1 To Ln
            k = AscW(Mid(password, i, 1))
            ' Example: k = 65 gives Fix(68.0625) = 68 and 65 Mod 16 + 64 = 65, so "DA".
            Key = (k / 16) + 64
            ReturnStr = ReturnStr & ChrW(Fix(Key))
            Key = (k Mod 16) + 64
            ReturnStr = ReturnStr & ChrW(Fix(Key))
        Next
        UserCode = ReturnStr
    End Function

    ''' <summary>
    ''' Undoes the character split, then walks backwards from the trailing carry character.
    ''' </summary>
    Public Function UserDeCode(ByVal password As String) As String
        '用户密码解码
        On Error GoTo UserDeCodeError

        Dim i As Object, k As Object
        Dim m As Object    '前密码
        Dim Ln As Object, BeginKey As Object, Key As Object, ReturnStr As String
        Ln = Len(password)
        BeginKey = 0 : Key = 0 : ReturnStr = ""

        For i = 1 To Ln Step 2

            ' Each pair rebuilds one character as (high − 64) × 16 + (low − 64).
            k = (AscW(Mid(password, i, 1)) - 64) * 16

            k = (k + (AscW(Mid(password, i + 1, 1)))) - 64
            ReturnStr = ReturnStr & ChrW(k)
        Next
        m = 0 : Key = 0 : password = ReturnStr : ReturnStr = ""
        Ln = Len(password)
        m = AscW(Mid(password, Ln, 1))
        For i = Ln - 1 To 1 Step -1
            ' m is the remainder carried in from the character to the right.
            Key = (m * 256) + AscW(Mid(password, i, 1))
            m = (Key) Mod 13
            ReturnStr = ChrW(Fix(Key / 13)) & ReturnStr
        Next
        UserDeCode = ReturnStr
        Exit Function
' On any error the function returns Nothing.
UserDeCodeError:
    End Function
End Module
