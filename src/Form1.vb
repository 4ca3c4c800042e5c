' Checks the affiliate links on a web page the user names and reports which of them are broken.
' The check button first refreshes a label from a feed through CheckPetitPetitDiary. It then
' downloads the page with the encoding picked in the combo box, finds each affiliate link and
' calls CheckLinkOut on it. Each result is logged to txtDebug, and a red numbered marker is
' inserted after every broken link. The marked-up copy is saved as temp.html beside the executable
' in the same encoding, and it is opened only when at least one link is broken.
Imports System.IO
Public Class Form1

#Region " Windows フォーム デザイナで生成されたコード "

    Public Sub New()
        MyBase.New()

        'この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        'InitializeComponent() 呼び出しの後で初期化を追加します。

    End Sub

#End Region

#Region "--- Process main() program entry point ---"
    ''' <summary>
    ''' Shared entry point that starts the message loop with a new form and returns when that form
    ''' closes.
    ''' </summary>
    Shared Sub Main()
        System.Windows.Forms.Application.Run(New Form1)
    End Sub
#End Region

#Region "--- Process 処理 ---"
    ''' <summary>
    ''' Everything runs on the UI thread, including every download. The handler calls
    ''' Application.DoEvents between link checks so the log can repaint. The streams are declared
    ''' outside the Try so the Catch block can close whichever of them were opened.
    ''' </summary>
    Private Sub butCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butCheck.Click
        Dim intFoundStr As Integer
        Dim intPos      As Integer
        Dim intLink     As Integer
        Dim intLinkOut  As Integer
        Dim intSearchFrom As Integer
        Dim lngCount    As Long
        Dim strUrl      As String
        Dim strHtml     As String
        Dim objStreamReader     As StreamReader
        Dim objStreamWriter     As StreamWriter
        Dim objStream           As Stream

        '///入力値チェック
        If Len(txtUrl.Text) <= 7 Then
            Exit Sub
        End If
        If Not (txtUrl.Text.Substring(0, 7) = "http://") Then
            Exit Sub
        End If

        '///デバッグテキストボックスクリア
        txtDebug.Text = String.Empty
        txtDebug.Text = "チェック開始"
        Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        '///最新日記 を確認
        CheckPetitPetitDiary()

        Try
            Dim strLine             As String
            Dim strAfiUrlSub        As String
            Dim strPath             As String
            Dim objWebClient        As System.Net.WebClient

            strUrl = Me.txtUrl.Text

            '///web からhtmlを取得
            objWebClient = New System.Net.WebClient()
            ' If the page cannot be opened, control goes straight to the Catch block below and the
            ' error dialog is shown.
            objStream = objWebClient.OpenRead(strUrl)

            '///コンボでエンコーディング指定されているかチェック
            Select Case cmbEncod.SelectedItem
                Case "shift-jis"
                    objStreamReader = New StreamReader(objStream, System.Text.Encoding.GetEncoding("shift-jis"))
                Case "euc-jp"
                    objStreamReader = New StreamReader(objStream, System.Text.Encoding.GetEncoding("euc-jp"))
                Case "iso-2022-jp"
                    objStreamReader = New StreamReader(objStream, System.Text.Encoding.GetEncoding("iso-2022-jp"))
                Case Else
                    objStreamReader = New StreamReader(objStream)
            End Select

            '///解析する htmlの実行フォルダ
            strPath = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\temp.html"

            ' In practice the body runs once. ReadToEnd consumes the rest of the stream, so the
            ' next ReadLine returns Nothing. If the response is empty, no link is checked and an
            ' empty file is written.
            While True
                '///html を取得後、一行ずつ読み込み
                strLine = objStreamReader.ReadLine
                If strLine Is Nothing Then
                    Exit While
                End If

                '///htmlを取得する
                strLine = strLine & objStreamReader.ReadToEnd
                ' Removing the CR LF pairs turns the page into one string, so a tag that was split
                ' over lines can still be matched by IndexOf.
                strLine = strLine.Replace(vbNewLine, "")

                lngCount = lngCount + 1

                '//リンク を検索
                intSearchFrom = 0
                ' Each pass handles one link. Double-quoted hrefs are searched first, then
                ' single-quoted, then unquoted. The offset skips href= plus the quote, so
                ' intFoundStr lands on the first character of the URL. For example, with a
                ' double-quoted href at index 3, intFoundStr becomes 9.
                Do
                    intFoundStr = strLine.IndexOf("href=""http://pt.afl.rakuten.co.jp/c/", intSearchFrom)
                    If intFoundStr > 0 Then
                        intFoundStr = intFoundStr + 6
                    Else
                        intFoundStr = strLine.IndexOf("href='http://pt.afl.rakuten.co.jp/c/", intSearchFrom)
                        If intFoundStr > 0 Then
                            intFoundStr = intFoundStr + 6

                        Else
                            intFoundStr = strLine.IndexOf("href=http://pt.afl.rakuten.co.jp/c/", intSearchFrom)
                            If intFoundStr > 0 Then
                                intFoundStr = intFoundStr + 5
                            Else
                                Exit Do
                            End If
                        End If
                    End If
                    ' Starting the next search one past this match keeps the loop from finding the
                    ' same link again.
                    intSearchFrom = intFoundStr + 1
                    intLink = intLink + 1

                    '///リンクURL抽出
                    intPos = strLine.IndexOf("""", intFoundStr)
                    ' A space before the double quote ends an unquoted URL, as in href=URL target="_blank".
                    If strLine.IndexOf(" ", intFoundStr) > 0 And strLine.IndexOf(" ", intFoundStr) < intPos Then
                        intPos = strLine.IndexOf(" ", intFoundStr)
                    End If
                    ' The URL ends at the first double quote unless a single quote comes earlier.
                    ' For example, in href='U' title="x" the single quote is nearer, so only U is
                    ' taken.
                    If intPos > 0 Then
                        If Not strLine.IndexOf("'", intFoundStr) = -1 Then
                            If intPos < strLine.IndexOf("'", intFoundStr) Then
                                strAfiUrlSub = strLine.Substring(intFoundStr, intPos - intFoundStr)
                            Else
                                ' Here the single quote comes before the double quote, so the URL
                                ' is cut at whichever of the single quote and the space appears
                                ' first.
                                If Not strLine.IndexOf(" ", intFoundStr) = -1 Then
                                    strAfiUrlSub = strLine.Substring(intFoundStr, strLine.IndexOf("""", intFoundStr) - intFoundStr)
                                    If strLine.IndexOf("'", intFoundStr) < strLine.IndexOf(" ", intFoundStr) Then
                                        strAfiUrlSub = strLine.Substring(intFoundStr, strLine.IndexOf("'", intFoundStr) - intFoundStr)
                                    Else
                                        strAfiUrlSub = strLine.Substring(intFoundStr, strLine.IndexOf(" ", intFoundStr) - intFoundStr)
                                    End If
                                Else
                                    strAfiUrlSub = strLine.Substring(intFoundStr, strLine.IndexOf("'", intFoundStr) - intFoundStr)
                                End If
                            End If
                        Else
                            strAfiUrlSub = strLine.Substring(intFoundStr, intPos - intFoundStr)
                        End If
                    Else
                        ' No double quote follows the URL, so the nearer of a single quote and a
                        ' space ends it. A space alone is used if there is no single quote.
                        intPos = strLine.IndexOf("'", intFoundStr)
                        If intPos > 0 Then
                            If Not strLine.IndexOf(" ", intFoundStr) = -1 Then
                                If intPos < strLine.IndexOf(" ", intFoundStr) Then
                                    strAfiUrlSub = strLine.Substring(intFoundStr, strLine.IndexOf("'", intFoundStr) - intFoundStr)
                                Else
                                    strAfiUrlSub = strLine.Substring(intFoundStr, strLine.IndexOf(" ", intFoundStr) - intFoundStr)
                                End If
                            Else
                                strAfiUrlSub = strLine.Substring(intFoundStr, strLine.IndexOf("'", intFoundStr) - intFoundStr)
                            End If
                        Else
                            intPos = strLine.IndexOf(" ", intFoundStr)
                            If intPos > 0 Then
                                strAfiUrlSub = strLine.Substring(intFoundStr, strLine.IndexOf(" ", intFoundStr) - intFoundStr)
                            Else
                                ' No terminator was found at all. The check stops here: no file is
                                ' written and no totals are shown.
                                MessageBox.Show("htmlの記述が相応しくありません", "注意", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                objStream.Close()
                                objStreamReader.Close()
                                Exit Sub
                            End If
                        End If
                    End If

                    '///リンク切れをチェック
                    If CheckLinkOut(strAfiUrlSub) Then
                        intLinkOut = intLinkOut + 1
                        ' The marker is inserted right after the first ">" following the URL,
                        ' which is the end of the opening anchor tag. The insertion point is past
                        ' intSearchFrom, and the marker holds no href, so the next search still
                        ' finds every later link.
                        strLine = strLine.Substring(0, strLine.IndexOf(">", intFoundStr) + 1) _
                                & "<font color=""white"" style=""BACKGROUND-COLOR: red; font-size:X-Small;"">" _
                                & "!!リンク切れ [" _
                                & intLinkOut _
                                & "]!!</font>" _
                                & strLine.Substring(strLine.IndexOf(">", intFoundStr) + 1, (Len(strLine) - (strLine.IndexOf(">", intFoundStr) + 1)))

                        ' Pumping messages before and after updating the log lets the text box
                        ' repaint while the remaining links are still being checked.
                        Application.DoEvents()
                        txtDebug.Text = txtDebug.Text & _
                                        vbNewLine & intLink & " : " & "× " & strAfiUrlSub
                        ' Moves the caret back toward the start of the entry just appended, then
                        ' scrolls so that entry is visible.
                        txtDebug.SelectionStart = txtDebug.Text.Length - (Len(strAfiUrlSub) + Len(intLink))
                        txtDebug.ScrollToCaret()
                        Application.DoEvents()
                    Else
                        Application.DoEvents()
                        txtDebug.Text = txtDebug.Text & _
                                        vbNewLine & intLink & " : " & "○ " & strAfiUrlSub
                        txtDebug.SelectionStart = txtDebug.Text.Length - (Len(strAfiUrlSub) + Len(intLink))
                        txtDebug.ScrollToCaret()
                        Application.DoEvents()
                    End If
                Loop
                ' The possibly marked-up page is collected here and written out after the loop.
                strHtml = strHtml & strLine & vbNewLine
            End While

            ' The copy is written in the same encoding used for reading. The "utf-8" item falls to
            ' the default StreamWriter, which writes UTF-8.
            Select Case cmbEncod.SelectedItem
                Case "shift-jis"
                    objStreamWriter = New StreamWriter(strPath, False, System.Text.Encoding.GetEncoding("shift-jis"))
                Case "euc-jp"
                    objStreamWriter = New StreamWriter(strPath, False, System.Text.Encoding.GetEncoding("euc-jp"))
                Case "iso-2022-jp"
                    objStreamWriter = New StreamWriter(strPath, False, System.Text.Encoding.GetEncoding("iso-2022-jp"))
                Case Else
                    objStreamWriter = New StreamWriter(strPath, False)
            End Select


            '///html書き込み
            objStreamWriter.Write(strHtml)

            ' The writer is closed before Process.Start below, so the file is complete when it is
            ' opened.
            objStreamWriter.Close()
            objStream.Close()
            objStreamReader.Close()

            ' Totals go at the end of the log, and the caret is moved to the very end so they are
            ' shown.
            txtDebug.Text = txtDebug.Text & vbNewLine & "リンク数 : " & intLink
            txtDebug.Text = txtDebug.Text & vbNewLine & "リンク切れ数 : " & intLinkOut
            txtDebug.SelectionStart = txtDebug.Text.Length
            txtDebug.ScrollToCaret()

            '///htmlを表示
            If intLinkOut > 0 Then
                ' Opens the saved copy with the program the shell associates with .html files.
                ' Nothing is opened if every link is fine.
                System.Diagnostics.Process.Start(strPath)
            End If

            ' The wait cursor is reset only on this path. The Catch block below leaves it as it
            ' is.
            Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        Catch
            ' Any exception in the Try block, including one from writing the file, ends here and
            ' shows the same "page could not be opened" message.
            If Not objStream Is Nothing Then objStream.Close()
            If Not objStreamReader Is Nothing Then objStreamReader.Close()
            If Not objStreamWriter Is Nothing Then objStreamWriter.Close()
            MessageBox.Show("入力したURLのページを開けませんでした!", "注意", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    '///リンク切れ check 関数
    Private Function CheckLinkOut(ByVal strAfiUrl As String) As Boolean
        Try
            Dim intFound        As Integer
            Dim strLine         As String
            Dim objStream       As Stream
            Dim objWebClient    As System.Net.WebClient
            Dim objStreamReader As StreamReader

            objWebClient = New System.Net.WebClient()
            objStream = objWebClient.OpenRead(strAfiUrl)

            objStreamReader = New StreamReader( _
                                    objStream, _
                                    System.Text.Encoding.GetEncoding("euc-jp"))
            ' The whole response is read so the phrase can be searched anywhere in the body.
            strLine = objStreamReader.ReadToEnd
            intFound = strLine.IndexOf("ページが表示できません")

            objStream.Close()
            objStreamReader.Close()

            ' A match at index 0 also gives False, because only an index greater than zero is
            ' counted as found.
            If intFound > 0 Then
                Return True
            Else
                Return False
            End If

        Catch
            Return True
        Finally

        End Try

    End Function

    '///最新日記 を確認
    Private Sub CheckPetitPetitDiary()
        Dim objStream           As Stream
        Dim objStreamReader     As StreamReader

        ' Any failure here, such as a feed with fewer than two titles, is swallowed after the
        ' stream and reader are closed, and the label keeps its previous text.
        Try
            Dim intTitleCount        As Integer
            Dim intFoundEnd          As Integer
            Dim intPos              As Integer = 0
            Dim strLine             As String
            Dim objWebClient        As System.Net.WebClient

            '///web からhtmlを取得
            objWebClient = New System.Net.WebClient()
            objStream = objWebClient.OpenRead("http://diary.example/rss/")

            objStreamReader = New StreamReader(objStream)

            strLine = objStreamReader.ReadToEnd()

            Do
                ' Each pass searches from one past the previous "<title>", so the same tag is
                ' never counted twice. When no further tag exists, intPos is -1 and the next
                ' IndexOf throws, which ends up in the Catch block.
                intPos = strLine.IndexOf("<title>", intPos)
                intFoundEnd = strLine.IndexOf("</title>", intPos)
                If Not intPos <= 0 Then
                    intTitleCount = intTitleCount + 1
                    intPos = intPos + 1
                    If intTitleCount >= 2 Then
                        Application.DoEvents()
                        ' intPos was already advanced by one, so adding 6 skips the seven
                        ' characters of "<title>". For example, with "<title>" at 100 and
                        ' "</title>" at 110, intPos is 101, the text starts at 107 and its length
                        ' is 3.
                        lblPetitPetitDiary.Text = "最新日記 : " & strLine.Substring(intPos + 6, intFoundEnd - intPos - 6)
                        Application.DoEvents()
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop

            objStream.Close()
            objStreamReader.Close()
        Catch
            If Not objStream Is Nothing Then objStream.Close()
            If Not objStreamReader Is Nothing Then objStreamReader.Close()
        End Try
    End Sub

#End Region

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Selecting the first item means the encoding switch in the check handler always has an
        ' item to compare.
        Me.cmbEncod.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Marks the link label as visited and opens the site's top page with the shell's default
    ''' handler.
    ''' </summary>
    Private Sub llbPetitPetit_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llbPetitPetit.LinkClicked
        Me.llbPetitPetit.LinkVisited = True
        System.Diagnostics.Process.Start("http://diary.example/")
    End Sub
End Class
