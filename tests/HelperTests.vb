''' <summary>
''' Exercises the helper modules one at a time. It covers INI writes and reads through a temporary
''' file, and the first Ethernet adapter's hardware address checked against Linux sysfs. It also
''' times the two delay routines with a stopwatch, round-trips the password encoder, and reads
''' response headers from a one-shot local HttpListener.
''' </summary>
Public Class HelperTests

    <Fact>
    Public Sub IniSettingsAreWrittenReplacedAndReadBack()
        Dim file = Path.Combine(Path.GetTempPath(), "ipchange-test.ini")
        ' Deleting first means the opening read finds no file and must fall back to the default.
        IO.File.Delete(file)
        Assert.Equal("none", ipchange.cuozouini.GetINI("line", "entry", "none", file))
        Assert.NotEqual(0L, ipchange.cuozouini.WriteINI("line", "entry", "first", file))
        ipchange.cuozouini.WriteINI("user", "name", "adsl", file)
        ' The same section and key in another case, read back at the next line as "second", shows
        ' names match case-insensitively and the value is replaced rather than added.
        ipchange.cuozouini.WriteINI("LINE", "Entry", "second", file)
        Assert.Equal("second", ipchange.cuozouini.GetINI("line", "entry", "none", file))
        Assert.Equal("adsl", ipchange.cuozouini.GetINI("user", "name", "none", file))
        ' A missing key inside an existing section still yields the default.
        Assert.Equal("none", ipchange.cuozouini.GetINI("user", "password", "none", file))
    End Sub

    <Fact>
    Public Sub EthernetAddressIsTheFirstAdaptersHardwareAddress()
        ' Takes the adapter with the lowest ifindex among those of ARP type 1 (Ethernet) as
        ' adapter 0.
        Dim first = New IO.DirectoryInfo("/sys/class/net").GetDirectories().
            Where(Function(d) IO.File.ReadAllText(d.FullName & "/type").Trim() = "1").
            OrderBy(Function(d) CInt(IO.File.ReadAllText(d.FullName & "/ifindex"))).First()
        ' Sysfs gives lower-case, colon-separated hex, so colons are dropped and letters raised to
        ' match.
        Dim expected = IO.File.ReadAllText(first.FullName & "/address").Trim().Replace(":", "").ToUpper()
        Assert.Equal(expected, ipchange.macadress.EthernetAddress(0))
        ' An index past every adapter only has to return without throwing.
        ipchange.macadress.EthernetAddress(99)
    End Sub

    <Fact>
    Public Sub WaitsLastAtLeastTheTimeAskedFor()
        ' A few milliseconds' slack, as Timer and the stopwatch read different clocks.
        Dim watch = Diagnostics.Stopwatch.StartNew()
        ' yanshi takes milliseconds and MyDoEvents seconds, so 200 and 0.2 both ask for 200 ms.
        ipchange.doeventsbas.yanshi(200)
        Assert.True(watch.ElapsedMilliseconds >= 195, watch.ElapsedMilliseconds & " ms")
        watch.Restart()
        ipchange.doeventsbas.MyDoEvents(0.2)
        Assert.True(watch.ElapsedMilliseconds >= 195, watch.ElapsedMilliseconds & " ms")
    End Sub

    <Fact>
    Public Sub PasswordCodeDecodesToTheSaltedPassword()
        Dim code = ipchange.jmcode.UserCode("secret")
        Assert.All(code, Sub(c) Assert.True(c >= "@"c))
        ' Decoding returns the password followed by the fixed suffix "drasalia".
        Assert.Equal("secretdrasalia", ipchange.jmcode.UserDeCode(code))
        ' Empty input only has to decode without throwing.
        ipchange.jmcode.UserDeCode("")
    End Sub

    <Fact>
    Public Sub WebFileInfoReadsTheResponseHeaders()
        Dim listener As New Net.HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:18765/")
        listener.Start()
        Dim server = Threading.Tasks.Task.Run(
            Sub()
                Dim response = listener.GetContext().Response
                Dim body = Text.Encoding.ASCII.GetBytes("203.0.113.1")
                response.ContentType = "text/plain"
                response.Headers.Add("last-modified", "Tue, 01 Dec 2026 10:00:00 GMT")
                response.ContentLength64 = body.Length
                response.OutputStream.Write(body, 0, body.Length)
                response.Close()
            End Sub)
        ' The constructor makes the request itself, so the server task finishes here and the
        ' getters below read values kept after the listener stops.
        Dim info As New ipchange.WFI.WebFileInfo.WebFileInfo("http://127.0.0.1:18765/ip.txt")
        server.Wait()
        listener.Stop()
        Assert.True(info.CanGetInfoNow)
        Assert.Equal(11, info.GetFileSize())
        Assert.Equal("text/plain", info.GetFileType())
        ' The header is in GMT, so the local result is converted to UTC before comparing with
        ' 10:00.
        Assert.Equal(New Date(2026, 12, 1, 10, 0, 0), info.GetFileLastModifiedTime().ToUniversalTime())
        Assert.NotEqual(Date.MinValue, info.GetFileCreatedTime())

        ' With a blank URL nothing is fetched, and the getters return 0, "" and Date.MinValue
        ' instead of throwing.
        Dim blank As New ipchange.WFI.WebFileInfo.WebFileInfo(" ")
        Assert.False(blank.CanGetInfoNow)
        Assert.Equal(0, blank.GetFileSize())
        Assert.Equal("", blank.GetFileType())
        Assert.Equal(Date.MinValue, blank.GetFileLastModifiedTime())
    End Sub

End Class
