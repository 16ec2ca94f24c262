''' <summary>
''' Starts the ActivationSite program under mono on a free loopback port and makes it the default
''' web proxy. Every request the dialog sends then reaches the site, and the request lines it prints
''' can be checked. The site refuses activation, and the tests check that the dialog shows that
''' refusal, re-enables its button, sends the escaped details in the query and keeps them for the
''' next dialog. Short details must send nothing and save nothing. Dispose kills the site, which
''' never exits by itself.
''' </summary>
Public Class SiteTests
    Inherits AppTest
    Implements IDisposable
    ReadOnly site As Process
    ReadOnly requests As New List(Of String)

    Public Sub New()
        ' Port 0 lets the system choose a free port, which is then released for the site to bind.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        site = Process.Start(New ProcessStartInfo("mono", """" & IO.Path.Combine(Application.StartupPath, "ActivationSite.exe") & """ " & port) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        AddHandler site.OutputDataReceived,
            Sub(sender, e)
                SyncLock requests
                    If e.Data IsNot Nothing Then requests.Add(e.Data)
                End SyncLock
            End Sub
        site.BeginOutputReadLine()
        ' The site's first output is its listening line, so waiting for it means the listener is
        ' up; request lines start at index 1.
        LinesFromSite(1)
        ' Through a proxy the request line carries the absolute URL, so the query can be read from
        ' it.
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("127.0.0.1", port)
    End Sub

    Private Function LinesFromSite(ByVal count As Integer) As List(Of String)
        Dim waited As Stopwatch = Stopwatch.StartNew()
        ' Waits at most 3 seconds and then returns whatever has arrived, which may be fewer than
        ' count lines.
        Do While requests.Count < count AndAlso waited.ElapsedMilliseconds < 3000
            Threading.Thread.Sleep(50)
        Loop
        SyncLock requests
            Return requests.ToList()
        End SyncLock
    End Function

    Private Sub Fill(ByVal dialog As ActivationForm, ByVal mobile As String, ByVal firstName As String, ByVal lastName As String)
        Field(Of TabControl)(dialog, "TabControl1").SelectedIndex = 1
        Field(Of MaskedTextBox)(dialog, "mobile1").Text = mobile
        Field(Of TextBox)(dialog, "f_name_tb").Text = firstName
        Field(Of TextBox)(dialog, "l_TextBox1").Text = lastName
        Field(Of Button)(dialog, "Button2").PerformClick()
    End Sub

    <Fact>
    Public Sub SiteRefusesAndDetailsAreKept()
        Dim button As Button = Nothing
        Dim result = UseDialog(Sub(dialog)
                                   Fill(dialog, "09121234567", "علی", "رضایی")
                                   button = Field(Of Button)(dialog, "Button2")
                               End Sub)
        Assert.True(button.Enabled)
        Assert.Equal("فعال سازی مستقیم", button.Text)
        Assert.Equal(DialogResult.None, result)
        Assert.Equal({"برای این شماره سریال و بارکد فعال سازی ثبت نشده است"}, Messages)
        Dim request As String = LinesFromSite(2)(1)
        Assert.Contains("/act_page.aspx?", request)
        ' Names must arrive as percent-encoded UTF-8, as EscapeDataString makes them.
        Assert.Contains("&fn=" & Uri.EscapeDataString("علی") & "&ln=" & Uri.EscapeDataString("رضایی") & "&mobilee=09121234567&", request)
        UseDialog(Sub(dialog)
                      Assert.Equal("09121234567", Field(Of MaskedTextBox)(dialog, "mobile1").Text)
                      Assert.Equal("علی", Field(Of TextBox)(dialog, "f_name_tb").Text)
                      Assert.Equal("رضایی", Field(Of TextBox)(dialog, "l_TextBox1").Text)
                  End Sub)
    End Sub

    <Fact>
    Public Sub ShortMobileOrNameIsRefusedBeforeAnythingIsSent()
        Const askForDetails As String = "لطفا اطلاعات بالا را بدرستی وارد کنید"
        UseDialog(Sub(dialog)
                      Fill(dialog, "0912123", "علی", "رضایی")
                      Fill(dialog, "09121234567", "عل", "رضایی")
                  End Sub)
        Assert.Equal({askForDetails, askForDetails}, Messages)
        Assert.False(IO.File.Exists(IO.Path.Combine(Application.StartupPath, "data/forms_stt.mdf")))
        ' Only the listening line is present, so no request reached the site; this call waits the
        ' full 3 seconds.
        Assert.Single(LinesFromSite(2))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        site.Kill()
    End Sub
End Class
