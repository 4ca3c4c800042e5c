' Tests of Form1's jobs, run under Mono by xunit.console with -noshadow (see README).
' The pages are written by the tests and served by the web stand-in (stubs/), which WebClient
' reaches as its proxy.
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

'///スタンドインを起動し、WebClient のプロキシにする
Public Class StandInFixture
    ''' <summary>
    ''' Root gets a new GUID for each fixture instance, so runs never share a folder.
    ''' WebStandIn.Main serves &lt;Root&gt;/&lt;host&gt;/&lt;path&gt;, which is why every WritePage
    ''' path starts with a host name.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "linkcheck-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        ' Binding to port 0 makes the OS choose a free loopback port. The listener is stopped at
        ' once so that WebStandIn's HttpListener can claim that port number.
        Dim objPortFinder As New Sockets.TcpListener(IPAddress.Loopback, 0)
        objPortFinder.Start()
        Dim intPort As Integer = CType(objPortFinder.LocalEndpoint, IPEndPoint).Port
        objPortFinder.Stop()

        Directory.CreateDirectory(Root)
        ' Main loops forever on GetContext, so it needs its own thread. IsBackground lets the test
        ' process exit without waiting for that thread.
        Dim objThread As New Thread(Sub() WebStandIn.Main(New String() {Root, CStr(intPort)}))
        objThread.IsBackground = True
        objThread.Start()
        ' Every WebRequest and WebClient in the process now goes through the local listener,
        ' including Form1's fetches of made-up hosts. The listener picks the folder from each
        ' request's host.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & intPort)

        ' Tries to connect up to 50 times, 100 ms apart (about 5 seconds), so the first test does
        ' not start before the listener is up. If every try fails, the constructor returns anyway.
        For intTry As Integer = 1 To 50
            Try
                Using objClient As New Sockets.TcpClient("127.0.0.1", intPort)
                End Using
                Exit For
            Catch
                Thread.Sleep(100)
            End Try
        Next
    End Sub
End Class

Public Class StartTests

    <Fact>
    Public Sub MainOpensForm1WithItsIconAndEucJpSelected()
        Dim strEncod As String = Nothing
        ' Form1.Main blocks in its message loop, so the form is inspected from a timer tick on the
        ' same thread after about 300 ms. Stopping the timer first keeps the tick from running
        ' twice.
        Dim objTimer As New System.Windows.Forms.Timer With {.Interval = 300}
        AddHandler objTimer.Tick, Sub()
                                      objTimer.Stop()
                                      Dim objForm As Form1 = Application.OpenForms.OfType(Of Form1)().Single()
                                      strEncod = CStr(CType(objForm.Controls("cmbEncod"), ComboBox).SelectedItem)
                                      ' Closing the only Form1 ends its message loop, so
                                      ' Form1.Main returns and the assertion below can run.
                                      objForm.Close()
                                  End Sub
        objTimer.Start()

        ' InitializeComponent loads "$this.Icon" from the form's resources.
        Form1.Main()

        Assert.Equal("euc-jp", strEncod)
    End Sub

End Class

Public Class Form1Tests
    Implements IClassFixture(Of StandInFixture), IDisposable

    Private Const LIVE1 As String = "http://pt.afl.rakuten.co.jp/c/live1/"
    Private Const LIVE2 As String = "http://pt.afl.rakuten.co.jp/c/live2/"
    ''' <summary>
    ''' The dead links have no file under Root, so for this host WebStandIn returns its euc-jp error
    ''' page instead of a 404.
    ''' </summary>
    Private Const DEAD1 As String = "http://pt.afl.rakuten.co.jp/c/dead1/"
    Private Const DEAD2 As String = "http://pt.afl.rakuten.co.jp/c/dead2/"
    Private Const CANNOT_OPEN As String = "入力したURLのページを開けませんでした!"

    Private ReadOnly mRoot As String
    ''' <summary>
    ''' Form1 writes temp.html next to its own assembly. Deleting it in the constructor lets a test
    ''' tell whether a check wrote it.
    ''' </summary>
    Private ReadOnly mTempHtml As String = Path.GetDirectoryName(GetType(Form1).Assembly.Location) & "/temp.html"
    ''' <summary>
    ''' xunit builds a new Form1Tests for each test, so each test gets a fresh form, which Dispose
    ''' releases.
    ''' </summary>
    Private ReadOnly mForm As New Form1
    ''' <summary>
    ''' Holds the text of every message box that Check closes, in order, across all Check calls in
    ''' one test.
    ''' </summary>
    Private ReadOnly mBoxes As New List(Of String)

    Public Sub New(ByVal objFixture As StandInFixture)
        mRoot = objFixture.Root
        ' The fixture folder lives on across the tests of this class, so these pages are written
        ' again for each test.
        WritePage("pt.afl.rakuten.co.jp/c/live1/index.html", "<html><body>商品</body></html>", "euc-jp")
        WritePage("pt.afl.rakuten.co.jp/c/live2/index.html", "<html><body>商品</body></html>", "euc-jp")
        File.Delete(mTempHtml)
        ' Showing the form makes the button visible, which PerformClick needs before it will raise
        ' Click. It also puts the form in Application.OpenForms.
        mForm.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mForm.Dispose()
    End Sub

    Private Sub WritePage(ByVal strFile As String, ByVal strText As String, ByVal strEncoding As String)
        strFile = Path.Combine(mRoot, strFile)
        Directory.CreateDirectory(Path.GetDirectoryName(strFile))
        ' Writes raw bytes in the named encoding, so Form1 reads them correctly only when cmbEncod
        ' holds that encoding.
        File.WriteAllBytes(strFile, Encoding.GetEncoding(strEncoding).GetBytes(strText))
    End Sub

    '///URL を入れてチェック☆を押す。開いたメッセージボックスは閉じて、その本文を mBoxes に残す
    Private Function Check(ByVal strUrl As String, Optional ByVal strEncod As String = "euc-jp") As String
        ' PerformClick runs the whole check on the UI thread, and each message box runs its own
        ' modal loop. This timer ticks inside that loop and closes the box, so the click can
        ' return.
        Dim objTimer As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler objTimer.Tick, Sub()
                                      ' Any open form other than Form1 is treated as a message
                                      ' box. ToList copies the forms first because closing them
                                      ' changes OpenForms.
                                      For Each objBox As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) TypeOf f IsNot Form1).ToList()
                                          ' Mono's message box keeps its text in this field.
                                          mBoxes.Add(CStr(objBox.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(objBox)))
                                          objBox.Close()
                                      Next
                                  End Sub
        mForm.Controls("txtUrl").Text = strUrl
        CType(mForm.Controls("cmbEncod"), ComboBox).SelectedItem = strEncod
        objTimer.Start()
        CType(mForm.Controls("butCheck"), Button).PerformClick()
        ' Disposing the timer stops it, so it cannot close boxes that open after this Check
        ' returns.
        objTimer.Dispose()
        Return mForm.Controls("txtDebug").Text
    End Function

    Private Shared Function Lines(ByVal ParamArray strLines() As String) As String
        Return String.Join(vbNewLine, strLines)
    End Function

    Private Shared Function Marker(ByVal intNo As Integer) As String
        ' The HTML that Form1 puts right after the ">" of a dead link's opening tag. Only dead
        ' links are counted, so the fourth link below, the second dead one, gets Marker(2).
        Return "<font color=""white"" style=""BACKGROUND-COLOR: red; font-size:X-Small;"">!!リンク切れ [" & intNo & "]!!</font>"
    End Function

    <Fact>
    Public Sub CheckListsLinksCountsThemAndMarksTheDeadOnesInTempHtml()
        WritePage("check.example/index.html", _
                  "<html><body><a href=""" & LIVE1 & """>紅茶</a><a href=""" & DEAD1 & """>クッキー</a>" & _
                  "<a href=""" & LIVE2 & """>マグ</a><a href=""" & DEAD2 & """ target=""_blank"">ケーキ</a></body></html>", "euc-jp")

        Assert.Equal(Lines("チェック開始", "1 : ○ " & LIVE1, "2 : × " & DEAD1, "3 : ○ " & LIVE2, "4 : × " & DEAD2, _
                           "リンク数 : 4", "リンク切れ数 : 2"), _
                     Check("http://check.example/"))
        ' temp.html is the fetched page with the markers added and one trailing vbNewLine. A
        ' target attribute before ">" does not move where the marker goes.
        Assert.Equal("<html><body><a href=""" & LIVE1 & """>紅茶</a><a href=""" & DEAD1 & """>" & Marker(1) & "クッキー</a>" & _
                     "<a href=""" & LIVE2 & """>マグ</a><a href=""" & DEAD2 & """ target=""_blank"">" & Marker(2) & "ケーキ</a></body></html>" & vbNewLine, _
                     File.ReadAllText(mTempHtml, Encoding.GetEncoding("euc-jp")))
        ' Under Mono, Process.Start cannot open temp.html, so the check ends in this box.
        Assert.Equal({CANNOT_OPEN}, mBoxes)
    End Sub

    <Fact>
    Public Sub DiaryShowsTheFeedsSecondTitleAndKeepsTheLabelWhenTheFeedIsMissing()
        Dim objLabel As Control = mForm.Controls("lblPetitPetitDiary")
        WritePage("plain.example/index.html", "<html><body>リンクなし</body></html>", "euc-jp")
        WritePage("diary.example/rss/index.html", _
                  "<rss><channel><title>Maple Diary</title><item><title>雪の日</title></item><item><title>雨の日</title></item></channel></rss>", "utf-8")

        Check("http://plain.example/")
        ' The first <title> in the feed belongs to the channel, so the label shows the first
        ' item's title.
        Assert.Equal("最新日記 : 雪の日", objLabel.Text)

        ' With the feed file gone, WebStandIn answers 404 for diary.example, and the label has to
        ' keep the text it had before.
        File.Delete(Path.Combine(mRoot, "diary.example/rss/index.html"))
        objLabel.Text = "前の表示"
        Check("http://plain.example/")
        Assert.Equal("前の表示", objLabel.Text)
    End Sub

    <Theory>
    <InlineData("shift-jis", "shift-jis")>
    <InlineData("iso-2022-jp", "iso-2022-jp")>
    <InlineData("utf-8", "utf-8")>
    Public Sub EachEncodingReadsThePageAndWritesTempHtmlInIt(ByVal strItem As String, ByVal strEncoding As String)
        Dim strPage As String = "<html><body><p>日本語のページ</p><a href=""" & LIVE1 & """>紅茶</a></body></html>"
        WritePage("enc.example/" & strItem & ".html", strPage, strEncoding)

        Assert.Equal(Lines("チェック開始", "1 : ○ " & LIVE1, "リンク数 : 1", "リンク切れ数 : 0"), _
                     Check("http://enc.example/" & strItem & ".html", strItem))
        ' Comparing bytes shows that temp.html is written back in the page's own encoding, not
        ' just decoded from it.
        Assert.Equal(Encoding.GetEncoding(strEncoding).GetBytes(strPage & vbNewLine), File.ReadAllBytes(mTempHtml))
    End Sub

    <Theory>
    <InlineData("""", "")>
    <InlineData("'", "")>
    <InlineData("", " target=_blank")>
    <InlineData("", " target=""_blank""")>
    Public Sub EachHrefFormIsFoundAndChecked(ByVal strQuote As String, ByVal strAfter As String)
        WritePage("forms.example/index.html", _
                  "<html><body><a href=" & strQuote & LIVE1 & strQuote & strAfter & ">紅茶</a> " & _
                  "<a href=" & strQuote & DEAD1 & strQuote & strAfter & ">クッキー</a></body></html>", "euc-jp")

        Assert.Equal(Lines("チェック開始", "1 : ○ " & LIVE1, "2 : × " & DEAD1, "リンク数 : 2", "リンク切れ数 : 1"), _
                     Check("http://forms.example/"))
    End Sub

    <Theory>
    <InlineData("http://")>
    <InlineData("https://check.example/")>
    Public Sub ShortOrNonHttpUrlChangesNothing(ByVal strUrl As String)
        Assert.Equal("", Check(strUrl))
        Assert.False(File.Exists(mTempHtml))
        Assert.Empty(mBoxes)
    End Sub

    <Theory>
    <InlineData("http://missing.example/", CANNOT_OPEN)>
    <InlineData("http://nodelim.example/", "htmlの記述が相応しくありません")>
    Public Sub ErrorPathsShowTheirBoxAndNoCounts(ByVal strUrl As String, ByVal strBox As String)
        ' Here the href is unquoted and followed directly by ">", with no space or target
        ' attribute, and Form1 answers with its bad-HTML box. missing.example has no file at all,
        ' so it gets a 404 and the cannot-open box.
        WritePage("nodelim.example/index.html", "<html><body><a href=" & LIVE1 & ">紅茶</a></body></html>", "euc-jp")

        ' Only the start line is logged; the link and count lines never appear on these paths.
        Assert.Equal("チェック開始", Check(strUrl))
        Assert.Equal({strBox}, mBoxes)
        Assert.False(File.Exists(mTempHtml))
    End Sub

End Class
