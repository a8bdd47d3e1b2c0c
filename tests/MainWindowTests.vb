<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class MainWindowTests

    ''' <summary>
    ''' The form reads and writes ip.txt beside the built assembly, so the tests place and remove it
    ''' there.
    ''' </summary>
    Shared ReadOnly IpFile As String = Path.Combine(Path.GetDirectoryName(GetType(ipchange.mainfrm).Assembly.Location), "ip.txt")

    <Fact>
    Public Sub LoadListsTheAddressesOfIpTxt()
        File.WriteAllText(IpFile, "192.0.2.1" & vbCrLf & "192.0.2.2" & vbCrLf)
        Dim form = ipchange.My.MyProject.Forms.mainfrm
        form.Show()
        Assert.Equal(New Object() {"192.0.2.1", "192.0.2.2"}, form.List1.Items.Cast(Of Object).ToArray())
        form.Close()
        File.Delete(IpFile)
        ' Close disposed the default instance, so this access creates a new form whose Load reads
        ' the now-missing file.
        form = ipchange.My.MyProject.Forms.mainfrm
        form.Show()
        Assert.Empty(form.List1.Items)
        form.Close()
    End Sub

    <Fact>
    Public Sub ChangeIpLogsDialErrorsAndRedialsARepeatedAddress()
        File.Delete(IpFile)
        Dim form = ipchange.My.MyProject.Forms.mainfrm
        form.Show()
        ' With no connection name chosen, dialing fails with code 623, which is logged to List2
        ' and leaves ip.txt unwritten.
        Assert.Equal(623S, ipchange.adsl.changeip())
        Assert.EndsWith("拨号错误.....", form.List2.Items(form.List2.Items.Count - 1))
        Assert.False(File.Exists(IpFile))

        form.Combo1.Text = "宽带连接"
        form.Check2.Checked = True
        form.List1.Items.Add("203.0.113.1")
        Assert.Equal(0S, ipchange.adsl.changeip())
        Assert.Contains(form.List2.Items.Cast(Of String), Function(line) line.EndsWith("IP重复，正在重新拨号....."))
        Assert.Equal("203.0.113.2", form.Text1.Text)
        Assert.Equal("203.0.113.2", form.List1.Items(form.List1.Items.Count - 1))
        ' ip.txt is rewritten with List1's addresses in order.
        Assert.Equal(New String() {"203.0.113.1", "203.0.113.2"}, File.ReadAllLines(IpFile))

        ' With the LAN's address gone, the line's address is the host's only one.
        Process.Start("ip", "addr flush dev lan0").WaitForExit()
        Assert.Equal(0S, ipchange.adsl.changeip())
        Assert.Equal("203.0.113.3", form.Text1.Text)
        form.Close()
    End Sub

End Class
