' Stand-in for the sites the player reads: the search site (www.soku.com), the live-TV list and play
' pages (www.videobox.example), the advert (videobox.example/ad/) and the iqiyi, tudou and sohu video
' pages. It is an HTTP proxy on 127.0.0.1, which the player reaches through http_proxy. Each page is
' computed from catalogue.txt and the request; the advert seconds are a setting.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Module Sites
    Public AdSeconds As Integer
    Dim Catalogue As New List(Of String())

    ' Arguments: the port, then the advert seconds.
    Sub Main(args() As String)
        AdSeconds = CInt(args(1))
        Start(CInt(args(0)))
        Console.WriteLine("sites stand-in on 127.0.0.1:" & args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Reads the catalogue and serves on the port (0 takes a free one); returns the port.</summary>
    Public Function Start(port As Integer) As Integer
        For Each line As String In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "catalogue.txt"))
            If line <> "" AndAlso Not line.StartsWith("#") Then Catalogue.Add(line.Split(vbTab))
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim t As New Thread(Sub()
                                Do
                                    Dim client As TcpClient = listener.AcceptTcpClient()
                                    ThreadPool.QueueUserWorkItem(Sub() Serve(client))
                                Loop
                            End Sub)
        t.IsBackground = True
        t.Start()
        Return DirectCast(listener.LocalEndpoint, IPEndPoint).Port
    End Function

    ' A proxy request names the whole url: "GET http://host/path HTTP/1.1".
    Sub Serve(client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim reader As New StreamReader(stream, Encoding.ASCII)
            Dim request As String = reader.ReadLine()
            ' A connection that only checks the port asks nothing.
            If request Is Nothing Then Return
            Dim url As New Uri(request.Split(" "c)(1))
            Do Until reader.ReadLine() = ""
            Loop
            Dim body As Byte() = Page(url)
            Dim status As String = If(body Is Nothing, "404 Not Found", "200 OK")
            If body Is Nothing Then body = {}
            Dim head As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
            stream.Write(head, 0, head.Length)
            stream.Write(body, 0, body.Length)
        End Using
    End Sub

    Function Rows(kind As String) As IEnumerable(Of String())
        Return Catalogue.Where(Function(r) r(0) = kind)
    End Function

    Function Page(url As Uri) As Byte()
        Dim utf8 As Encoding = Encoding.UTF8
        Dim path As String = url.AbsolutePath
        Dim query As String = url.Query
        Select Case url.Host
            Case "www.soku.com"
                If path.StartsWith("/search_video/q_") Then Return utf8.GetBytes(Search(Uri.UnescapeDataString(path.Substring(16))))
            Case "www.videobox.example"
                If query = "?action=list" Then Return Encoding.GetEncoding("gb2312").GetBytes(TVList())
                For Each r As String() In Rows("channel")
                    If query = "?action=play&id=" & r(2) Then Return utf8.GetBytes("<html><body><h1>" & r(3) & "</h1>直播中</body></html>")
                Next
            Case "videobox.example"
                If path = "/ad/shijian.txt" Then Return utf8.GetBytes(AdSeconds.ToString())
                If path = "/ad/guanggao.html" Then Return utf8.GetBytes("<html><body>广告<script>window.open('http://videobox.example/ad/more.html');</script></body></html>")
            Case Else
                For Each r As String() In Rows("page")
                    If r(1) <> url.GetLeftPart(UriPartial.Path) Then Continue For
                    If url.Host.EndsWith("iqiyi.com") Then Return utf8.GetBytes("<div id=""flashbox"" data-player-videoid=""" & r(2) & """></div>")
                    If url.Host.EndsWith("tudou.com") Then Return utf8.GetBytes("<script>var pageConfig = { iid: " & r(2) & " };</script>")
                    If url.Host.EndsWith("sohu.com") Then Return Encoding.GetEncoding("GBK").GetBytes("<title>搜狐视频</title><script>var vid=""" & r(2) & """; var playlistId=""" & r(3) & """;</script>")
                Next
        End Select
        Return Nothing
    End Function

    ' Shaped as GetYouku reads it: one item a title; a series has one group1 block a site, a film a playarea.
    Function Search(keyword As String) As String
        Dim titles As String() = Catalogue.Where(Function(r) (r(0) = "film" OrElse r(0) = "series") AndAlso keyword <> "" AndAlso r(1).Contains(keyword)).Select(Function(r) r(1)).Distinct().ToArray()
        If titles.Length = 0 Then Return "<html><body>没有找到相关视频</body></html>"
        Dim html As New StringBuilder("<html><body><div class=""sk-express"">")
        For Each title As String In titles
            Dim episodes As String() () = Catalogue.Where(Function(r) r(1) = title).ToArray()
            html.Append("<div class=""item"" title=""" & title & """><span class=""base_pub"">" & episodes(0)(2) & "</span>")
            If episodes(0)(0) = "film" Then
                html.Append("<div class=""playarea""><a href=""" & episodes(0)(3) & "?from=soku"">播放</a></div>")
            Else
                For Each site As String In episodes.Select(Function(r) r(3)).Distinct()
                    html.Append("<div class=""group1""><span>" & site & "</span>")
                    For Each r As String() In episodes.Where(Function(e) e(3) = site)
                        html.Append("<a href=""" & r(5) & "?from=soku"">" & r(4) & "</a>")
                    Next
                    html.Append("</div><div class=""clear""></div>")
                Next
            End If
            html.Append("<!-- item end --></div>")
        Next
        Return html.Append("<!-- dir end --></div></body></html>").ToString()
    End Function

    ' Each category's name first appears at the head of its own block, which runs to the next boxtop.
    Function TVList() As String
        Dim html As New StringBuilder("<html><body><div class=""clist"">")
        For Each category As String In Rows("channel").Select(Function(r) r(1)).Distinct()
            html.Append("<div class=""boxtop""></div><h3 onclick=""setmenu(this)"">" & category & "</h3><ul>")
            For Each r As String() In Rows("channel").Where(Function(c) c(1) = category)
                html.Append("<li><a href='index.asp?action=play&id=" & r(2) & "'>" & r(3) & "</a></li>")
            Next
            html.Append("</ul>")
        Next
        Return html.Append("<!-- end clist --></div></body></html>").ToString()
    End Function
End Module
