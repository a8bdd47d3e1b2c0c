Imports System.Net
Imports System.IO

Namespace WFI.WebFileInfo


''' <summary>
''' File information.
''' </summary>
Public Enum FileInfo
	Size
	Type
	CreatedTime
	LastModifiedTime
End Enum

''' <summary>
''' This class gets file information in remote server. It can get file size, file type,
''' the time when file is created and the time when file is last modified by accessing
''' the http response header.
''' </summary>
Class WebFileInfo

#Region " Variables Definition "

	Private m_url As String
	Private userName, password As String
	Private m_canGetInfoNow As Boolean

	Private m_headers As WebHeaderCollection
#End Region

#Region " Properties "

	''' <summary>
	''' Indicate whether the specified file is usable.
	''' </summary>
	Public ReadOnly Property CanGetInfoNow() As Boolean
		Get
			Return m_canGetInfoNow
		End Get
	End Property

	''' <summary>
	''' File URL. When file url is set, information about the file is got.
	''' </summary>
	Public Property Url() As String
		Get
			Return m_url
		End Get
		Set(ByVal Value As String)
			m_url = Value
			' Setting Url sends a request at once. On failure Headers is Nothing and CanGetInfoNow
			' is False.
			m_canGetInfoNow = GetWebFileInfo()
		End Set
	End Property

	''' <summary>
	''' Http response header.
	''' </summary>
	Public ReadOnly Property Headers() As WebHeaderCollection
		Get
			Return m_headers
		End Get
	End Property

	''' <summary>
	''' Get the specified item of the http response header. If the specified item name is
	''' not a member of the http response header, null string is returned. Item name and
	''' item value in the http response header are stored in pairs.
	''' </summary>
	Default Public ReadOnly Property Item(ByVal itemName As String) As String
		Get
			' Any failure, including Headers being Nothing after a failed request, yields an empty
			' string. Only the first key that matches is used; names match in any letter case, as in HTTP.
			Dim tt As String = ""
			Try
				Dim index As Integer = -1
				For i As Integer = 0 To m_headers.Count - 1
					If (String.Compare(itemName, m_headers.GetKey(i), StringComparison.OrdinalIgnoreCase) = 0) Then
						index = i
						Exit For
					End If
				Next
				If (index <> -1) Then
					tt = m_headers.Get(index)
				End If
			Catch
			End Try

			Return tt
		End Get
	End Property

	''' <summary>
	''' Get the specified item of the file information. File information is stored in
	''' http response header.
	''' </summary>
	Default Public ReadOnly Property Item(ByVal info As FileInfo) As String
		Get
			Dim itemName As String = ""

			' Date is the time the server generated the response, as HTTP defines that header.
			Select Case info.ToString
				Case "Size"
					itemName = "Content-Length"
				Case "Type"
					itemName = "Content-Type"
				Case "CreatedTime"
					itemName = "Date"
				Case "LastModifiedTime"
					itemName = "Last-Modified"
				Case Else
					itemName = ""
			End Select

			If (itemName = "") Then
				Return ""
			Else
				Return Me.Item(itemName)
			End If
		End Get
	End Property

#End Region

#Region " Constructor "

	''' <summary>
	''' This class gets file information in remote server. It can get file size, file type,
	''' the time when file is created and the time when file is last modified by accessing
	''' the http response header.
	''' </summary>
	Public Sub New()
		Me.New("")
	End Sub

	''' <summary>
	''' This class gets file information in remote server. It can get file size, file type,
	''' the time when file is created and the time when file is last modified by accessing
	''' the http response header.
	''' </summary>
	Public Sub New(ByVal url As String)
		Me.New(url, "", "")
	End Sub

	''' <summary>
	''' This class gets file information in remote server. It can get file size, file type,
	''' the time when file is created and the time when file is last modified by accessing
	''' the http response header.
	''' </summary>
	Public Sub New(ByVal url As String, ByVal userName As String, ByVal password As String)
		m_url = url
		Me.userName = userName
		Me.password = password
		m_canGetInfoNow = GetWebFileInfo()
	End Sub

#End Region

#Region " Protected Functions "

	''' <summary>
	''' Access http response header for the member variable m_url.
	''' </summary>
	Private Function GetWebFileInfo() As Boolean
		Return GetWebFileInfo(m_url, userName, password, m_headers)
	End Function

#End Region

#Region " Public Shared Functions "

	''' <summary>
	''' Access http response header for the parameter url.
	''' </summary>
	Public Shared Function GetWebFileInfo(ByVal url As String, ByRef headers As WebHeaderCollection) As Boolean
		Return GetWebFileInfo(url, "", "", headers)
	End Function

	''' <summary>
	''' Access http response header for the parameter url.
	''' </summary>
	Public Shared Function GetWebFileInfo(ByVal url As String, ByVal userName As String, ByVal password As String, ByRef headers As WebHeaderCollection) As Boolean
		Dim tt As Boolean = False
		' Headers is cleared first, so a False result always comes with Nothing.
		headers = Nothing
		' A Nothing or blank URL returns False without sending any request.
		If (url Is Nothing) OrElse (url.Trim = "") Then
			Return False
		End If

		Dim req As WebRequest = Nothing
		Dim res As WebResponse = Nothing
		Try
			req = WebRequest.Create(url)
			' Credentials are attached only when a user name is given. The password may be empty.
			If ((userName Is Nothing) = False AndAlso (userName <> "")) Then
				req.Credentials = New NetworkCredential(userName, password)
			End If
			res = req.GetResponse()
			If (res.Headers Is Nothing) = False Then
				tt = True
				headers = res.Headers
			End If
		Catch
			tt = False
			headers = Nothing
		Finally
			' The response is closed on every path, success or failure.
			If (res Is Nothing) = False Then
				res.Close()
			End If
		End Try

		Return tt
	End Function

#End Region

#Region " Public Functions "

	''' <summary>
	''' Get the size of the file.
	''' </summary>
	Public Function GetFileSize() As Integer
		' A missing, non-numeric or too large length gives 0, so 0 also means unknown. For
		' example, "3000000000" exceeds Int32 and returns 0.
		Dim ss As String = Me.Item(FileInfo.Size)
		Dim ii As Integer = 0
		Try
			ii = Int32.Parse(ss)
		Catch
			ii = 0
		End Try
		Return ii
	End Function

	''' <summary>
	''' Get the type of the file.
	''' </summary>
	Public Function GetFileType() As String
		Return Me.Item(FileInfo.Type)
	End Function

	''' <summary>
	''' Get the time when file is created.
	''' </summary>
	Public Function GetFileCreatedTime() As DateTime
		Dim ss As String = Me.Item(FileInfo.CreatedTime)

		' A missing header returns Date.MinValue, and so does text DateTime.Parse rejects.
		If (ss = "") Then
			Return Date.MinValue
		End If

		Dim dd As DateTime
		Try
			dd = DateTime.Parse(ss)
		Catch
			dd = Date.MinValue
		End Try
		Return dd
	End Function

	''' <summary>
	''' Get the time when file is last modified.
	''' </summary>
	Public Function GetFileLastModifiedTime() As DateTime
		Dim ss As String = Me.Item(FileInfo.LastModifiedTime)

		' A missing header returns Date.MinValue, and so does text DateTime.Parse rejects.
		If (ss = "") Then
			Return Date.MinValue
		End If

		Dim dd As DateTime
		Try
			dd = DateTime.Parse(ss)
		Catch
			dd = Date.MinValue
		End Try
		Return dd
	End Function

#End Region

End Class

End Namespace
