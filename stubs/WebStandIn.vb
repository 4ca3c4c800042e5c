' Stand-in for the web servers the program fetches from, which can't be had here: the affiliate
' link server (pt.afl.rakuten.co.jp), the diary site (diary.example) and the pages a user checks.
' The program reaches it as a proxy (http_proxy=http://127.0.0.1:PORT). It answers GET from a
' folder as <folder>/<host>/<path>; a path ending in / is served from index.html there.
Imports System.IO
Imports System.Net
Imports System.Text

Public Module WebStandIn

    '///引数 : フォルダ ポート
    Public Sub Main(ByVal args() As String)
        Dim objListener As New HttpListener

        objListener.Prefixes.Add("http://*:" & args(1) & "/")
        objListener.Start()
        Console.WriteLine("WebStandIn : " & args(0) & " を http_proxy=http://127.0.0.1:" & args(1) & " で公開中")

        While True
            Dim objContext As HttpListenerContext = objListener.GetContext()
            Dim strHost As String = objContext.Request.Url.Host
            Dim strPath As String = objContext.Request.Url.AbsolutePath
            Dim bytBody() As Byte

            If strPath.EndsWith("/") Then
                strPath = strPath & "index.html"
            End If
            strPath = Path.Combine(args(0), strHost, strPath.TrimStart("/"c))

            If File.Exists(strPath) Then
                bytBody = File.ReadAllBytes(strPath)
            ElseIf strHost = "pt.afl.rakuten.co.jp" Then
                '///リンク切れ : リンクサーバーは「ページが表示できません」のページを返す
                bytBody = Encoding.GetEncoding("euc-jp").GetBytes( _
                    "<html><body>ページが表示できません</body></html>")
            Else
                objContext.Response.StatusCode = 404
                bytBody = New Byte() {}
            End If

            objContext.Response.ContentLength64 = bytBody.Length
            objContext.Response.OutputStream.Write(bytBody, 0, bytBody.Length)
            objContext.Response.Close()
        End While
    End Sub

End Module
