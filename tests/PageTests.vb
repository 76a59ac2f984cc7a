Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Serves the site with start.sh on a free loopback port, and ends all that start.sh started.
''' </summary>
Public Class SiteFixture
    Implements IDisposable

    ''' <summary>
    ''' Starts at the test binary's folder and is walked upward by the constructor until it reaches
    ''' the folder that holds start.sh, which the tests then treat as the site's root.
    ''' </summary>
    Public ReadOnly Root As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Url As String
    Private ReadOnly m_Start As Process

    Public Sub New()
        ' TrimEnd is needed because BaseDirectory ends in "/", and GetDirectoryName of a path
        ' ending in a separator returns the same folder, so the loop would never climb.
        Do Until File.Exists(Path.Combine(Root, "start.sh"))
            Root = Path.GetDirectoryName(Root.TrimEnd("/"c))
        Loop
        ' Port 0 lets the OS choose a free loopback port; the listener is stopped at once so
        ' start.sh can bind that port itself.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Url = "http://127.0.0.1:" & port & "/AspxZip.aspx"
        ' setsid puts start.sh in a new process group whose id equals the started process's id,
        ' which is what lets Dispose signal everything start.sh spawned with a single kill.
        m_Start = Process.Start(New ProcessStartInfo("setsid", "bash start.sh " & port) With {.WorkingDirectory = Root, .UseShellExecute = False})
        Dim deadline As Date = Date.Now.AddMinutes(3)
        ' Polls the page once a second until a request succeeds; the exception filter stops
        ' catching after three minutes, so a site that never answers lets the WebException escape
        ' and fails the fixture.
        Do
            Try
                Using client As New WebClient()
                    client.DownloadString(Url)
                End Using
                Exit Do
            Catch ex As WebException When Date.Now < deadline
                Threading.Thread.Sleep(1000)
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The leading "-" before the id makes kill signal the whole process group rather than one
        ' process; the wait that follows gives start.sh up to 30 seconds to exit.
        Process.Start("kill", "-TERM -- -" & m_Start.Id).WaitForExit()
        m_Start.WaitForExit(30000)
    End Sub
End Class

''' <summary>
''' Each job of the page run as a browser runs it, on folders and archives made under src/.
''' </summary>
Public Class PageTests
    Implements IClassFixture(Of SiteFixture), IDisposable

    Private ReadOnly m_Site As SiteFixture
    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets its own folder under src/, and
    ''' the site reaches it through the relative path m_Dir.
    ''' </summary>
    Private ReadOnly m_Dir As String = "test-" & Guid.NewGuid().ToString("N")
    Private m_Html As String

    ' The test's folder holds docs with a.txt and sub/b.txt.
    Public Sub New(ByVal site As SiteFixture)
        m_Site = site
        Directory.CreateDirectory(Local("docs/sub"))
        File.WriteAllText(Local("docs/a.txt"), "hello")
        File.WriteAllText(Local("docs/sub/b.txt"), "abc")
        Using client As New WebClient()
            ' The first GET supplies the hidden fields the first PostBack must send back; decoding
            ' as UTF-8 lets the Chinese status texts compare as strings.
            m_Html = Encoding.UTF8.GetString(client.DownloadData(site.Url))
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Local("") is the test's folder itself, so the recursive delete also removes everything
        ' the site wrote there.
        Directory.Delete(Local(""), True)
    End Sub

    Private Function Local(ByVal sitePath As String) As String
        Return Path.Combine(m_Site.Root, "src", m_Dir, sitePath)
    End Function

    ' Posts the form back with its hidden fields, as a browser does, and keeps the answer.
    Private Sub PostBack(ByVal target As String, ByVal ParamArray fields() As String)
        Dim form As New NameValueCollection()
        ' Matches only hidden inputs whose attributes come in the order type, name, id, value.
        ' Values are HTML-decoded because the page encodes them inside the attribute.
        For Each m As Match In Regex.Matches(m_Html, "<input type=""hidden"" name=""(\w+)"" id=""\w+"" value=""([^""]*)""")
            form(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        ' __EVENTTARGET names the control behind a link-style postback; button submits pass "" and
        ' mark the click with the button's own name-value pair.
        form("__EVENTTARGET") = target
        ' fields holds name-value pairs in turn, so its length must be even. These pairs are set
        ' after the hidden fields and override any of them with the same name.
        For i As Integer = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Using client As New WebClient()
            ' The answer replaces m_Html, so the next PostBack sends the hidden fields of this
            ' response rather than those of the first page.
            m_Html = Encoding.UTF8.GetString(client.UploadValues(m_Site.Url, form))
        End Using
    End Sub

    Private Sub Zip(ByVal srcDir As String, ByVal zippedAs As String, ByVal ParamArray more() As String)
        ' Any value for btnZipFiles counts as a click on that button. The extra pairs in more come
        ' last, so callers can add a password or an overwrite box.
        PostBack("", New String() {"txtSrcDir", srcDir, "txtZippedAs", zippedAs, "lstCmprLevel", "9", "btnZipFiles", "x"}.Concat(more).ToArray())
    End Sub

    Private Sub Unzip(ByVal archive As String, ByVal extractDir As String, ByVal ParamArray more() As String)
        PostBack("", New String() {"txtArchivePath", archive, "txtExtractDir", extractDir, "btnUnzip", "x"}.Concat(more).ToArray())
    End Sub

    Private Function Shown(ByVal id As String) As String
        ' A failed match yields "", so an absent span reads as empty text. The lazy group stops at
        ' the first closing span tag.
        Return Regex.Match(m_Html, "<span id=""" & id & """[^>]*>(.*?)</span>").Groups(1).Value
    End Function

    Private Function PanelShown(ByVal id As String) As Boolean
        Return m_Html.Contains("<div id=""" & id & """")
    End Function

    ''' <summary>
    ''' Builds the archive on disk directly with ZipBuilder, bypassing the page, and returns its
    ''' path as the site sees it.
    ''' </summary>
    Private Function MakeZip(ByVal password As String) As String
        Dim zip As New ZipBuilder(Local("docs.zip"), password)
        zip.AddDirectory(Local("docs"))
        zip.Close()
        Return m_Dir & "/docs.zip"
    End Function

    <Fact>
    Public Sub TheNavigationShowsOnePanelAtATime()
        Assert.Equal("zalremex AspxZip v1.2.09292006", Shown("lblAppName"))
        Assert.True(PanelShown("panelHome"))
        PostBack("btnPanelAbout")
        Assert.Equal("v1.2.09292006", Shown("lblVersion"))
        Assert.False(PanelShown("panelHome"))
        PostBack("btnPanelZip")
        Assert.True(PanelShown("panelZip"))
        Assert.False(PanelShown("panelAbout"))
    End Sub

    <Fact>
    Public Sub ZippingAFolderWritesTheArchive()
        PostBack("btnPanelZip")
        Zip(m_Dir & "/docs", m_Dir & "/docs.zip", "txtPassword", "pw", "txtCfmPassword", "pw")
        ' The folder count of 2 covers docs and sub.
        Assert.Contains("文件数：2 个<br>文件夹数：2 个", Shown("lblCompressStatus"))
        Dim listed As New ZipBuilder()
        listed.Load(Local("docs.zip"), "pw")
        Assert.Equal(2, listed.FileCount)

        ' The "~/" prefix and the name without ".zip" show the page resolves app-relative paths
        ' and adds the extension, which is why again.zip is checked.
        Zip("~/" & m_Dir & "/docs", "~/" & m_Dir & "/again")
        Assert.Contains("压缩操作成功完成", Shown("lblCompressStatus"))
        Assert.True(File.Exists(Local("again.zip")))
    End Sub

    <Fact>
    Public Sub UnzippingAZipWritesItsFiles()
        Dim archive As String = MakeZip("pw")
        PostBack("btnPanelUnzip")
        Unzip(archive, m_Dir & "/out", "txtExtractPassword", "pw")
        Assert.Contains("解压操作完成", Shown("lblDecompressStatus"))
        ' Entries keep the zipped folder's name, so files land under out/docs rather than directly
        ' in out.
        Assert.Equal("abc", File.ReadAllText(Local("out/docs/sub/b.txt")))
    End Sub

    <Fact>
    Public Sub UnzippingARarWritesItsFiles()
        File.Copy(Path.Combine(m_Site.Root, "tests", "data", "docs.rar"), Local("docs.rar"))
        PostBack("btnPanelUnzip")
        Unzip(m_Dir & "/docs.rar", m_Dir & "/rar")
        ' a.txt holds 2048 bytes and b.txt 3, so a total of 2051 bytes is shown as 2 KB.
        Assert.Contains("解压后文件总大小：2 KB", Shown("lblDecompressStatus"))
        Assert.Equal("abc", File.ReadAllText(Local("rar/docs/sub/b.txt")))
        Assert.Equal(2048, New FileInfo(Local("rar/docs/a.txt")).Length)
    End Sub

    <Fact>
    Public Sub TheZipFormRefusesBadInput()
        PostBack("btnPanelZip")
        Zip(m_Dir & "/none", m_Dir & "/none.zip")
        Assert.Equal("错误：指定的文件夹不存在", Shown("lblCompressStatus"))

        File.WriteAllText(Local("old.zip"), "old")
        Zip(m_Dir & "/docs", m_Dir & "/old.zip")
        Assert.Equal("错误：指定的文件已经存在", Shown("lblCompressStatus"))
        ' Without chkZipOverwrite, an existing target stays byte-for-byte untouched.
        Assert.Equal("old", File.ReadAllText(Local("old.zip")))

        ' An empty folder path trips the required-field validator and a mismatched password pair
        ' trips the compare validator; in neither case is new.zip written.
        Zip("", m_Dir & "/new.zip")
        Assert.Equal("请输入要压缩的文件夹", Shown("rfvPath"))
        Zip(m_Dir & "/docs", m_Dir & "/new.zip", "txtPassword", "a", "txtCfmPassword", "b")
        Assert.Equal("两次输入的密码不一致", Shown("cmpCrmValidator"))
        Assert.False(File.Exists(Local("new.zip")))
    End Sub

    <Fact>
    Public Sub TheUnzipFormRefusesBadInput()
        Dim archive As String = MakeZip("pw")
        PostBack("btnPanelUnzip")
        Unzip(m_Dir & "/none.zip", m_Dir & "/out")
        Assert.Equal("错误：指定的压缩文件不存在", Shown("lblDecompressStatus"))
        ' The docs folder already exists, so extracting into it is refused with a warning.
        Unzip(archive, m_Dir & "/docs")
        Assert.Equal("警告！该文件夹已经存在", Shown("lblDecompressStatus"))
        Unzip(archive, m_Dir & "/out", "txtExtractPassword", "bad")
        Assert.Contains("解压过程中有错误发生", Shown("lblDecompressStatus"))
    End Sub

    ' Runs this short once took under a millisecond and failed with an overflow.
    <Fact>
    Public Sub ATinyFolderZipsAndUnzipsWithoutError()
        Directory.CreateDirectory(Local("tiny"))
        File.WriteAllText(Local("tiny/x.txt"), "hi")
        PostBack("btnPanelZip")
        For i As Integer = 1 To 5
            ' "on" is what a browser sends for a ticked checkbox, so each round replaces the
            ' previous tiny.zip.
            Zip(m_Dir & "/tiny", m_Dir & "/tiny.zip", "chkZipOverwrite", "on")
            Assert.Contains("压缩操作成功完成", Shown("lblCompressStatus"))
        Next
        PostBack("btnPanelUnzip")
        For i As Integer = 1 To 5
            Unzip(m_Dir & "/tiny.zip", m_Dir & "/out", "chkUnzipOverwrite", "on")
            Assert.Contains("解压操作完成", Shown("lblDecompressStatus"))
        Next
    End Sub

End Class
