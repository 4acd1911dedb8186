' A Windows Forms video browser that finds videos and live TV channels by scraping web pages, then
' plays them in WebBrowser1. A search on a worker thread fetches a search results page and parses
' series episodes and single movies into the shared DataSet ds, which SetToTreeView turns into
' TreeView1. At load a second worker fills TreeView2 with live channels and a third reads the
' advert duration into adtime. A click on a leaf node plays it: ShowAD holds an advert page for
' adtime seconds, then Play1 writes embed HTML built by GetPlayHtml, or Play2 navigates straight
' to a channel page. Form1_Load must create ds and its tables before any worker starts.
Imports System.Threading
Imports System.Net
Imports System.IO
Imports System.Text.RegularExpressions

Public Class Form1
    ''' <summary>
    ''' Holds the tables TV, Movie and TVList, and is also the lock object for searches, so it must
    ''' exist before the first search or list load.
    ''' </summary>
    Dim ds As DataSet
    Dim TVList As String
    ''' <summary>
    ''' Seconds the advert stays up before playback; it stays 0 until GetADTime finishes, and 0
    ''' skips the advert.
    ''' </summary>
    Dim adtime As Integer
    ''' <summary>
    ''' WebBrowser1_NewWindow compares the loaded page's path to this value, so it must stay free of
    ''' a query string.
    ''' </summary>
    Dim adurl As String = "http://videobox.example/ad/guanggao.html"

#Region "视频播放器，通过视频网站分享代码播放"
    ''' <summary>
    ''' Each template's {0} and {1} are filled by GetPlayHtml with HTML-encoded ids taken from the
    ''' video URL or page.
    ''' </summary>
    Private Const Player_youku As String = "<embed src='http://static.youku.com/v/swf/qplayer.swf?VideoIDS={0}&isAutoPlay=true&isShowRelatedVideo=false&showAd=0' allowFullScreen='true' quality='high' width='100%' height='100%' align='middle' allowScriptAccess='always' mode='transparent' type='application/x-shockwave-flash'></embed>"
    Private Const Player_iqiyi As String = "<embed src='http://player.video.qiyi.com/{0}/0/0/{1}.swf' allowFullScreen='true' quality='high' width='100%' height='100%' align='middle' allowScriptAccess='always' flashvars ='isAutoPlay=true' type='application/x-shockwave-flash'></embed>"
    Private Const Player_tudou As String = "<embed src='http://www.tudou.com/a/{0}/&iid={1}&bid=0/v.swf&autoPlay=true' type='application/x-shockwave-flash' allowscriptaccess='always' allowfullscreen='true' wmode='opaque' width='100%' height='100%'></embed>"
    Private Const Player_QQ As String = "<embed src='http://static.video.qq.com/TPout.swf?vid={0}&auto=1' allowFullScreen='true' quality='high' width='100%' height='100%' align='middle' allowScriptAccess='always' type='application/x-shockwave-flash'></embed>"
    Private Const Player_sohu As String = "<embed src='http://share.vrs.sohu.com/{0}/v.swf&topBar=1&autoplay=true&plid={1}&pub_catecode=0&from=page' allowFullScreen='true' quality='high' width='100%' height='100%' align='middle' allowScriptAccess='always' type='application/x-shockwave-flash'></embed>"
    Private Const Player_letv As String = "<embed src='http://www.letv.com/player/swfPlayer.swf?id={0}&autoplay=1' allowFullScreen='true' quality='high' width='100%' height='100%' align='middle' allowScriptAccess='always' type='application/x-shockwave-flash'></embed>"
#End Region

#Region "搜索影片 Button1_Click，SearchKey；添加到TreeView：SetToTreeView"

    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        ' Blank input and the hint text set by TextBox1_Leave both count as no search.
        If TextBox1.Text.Trim = "" Or TextBox1.Text = "电影/电视......" Then Exit Sub
        ' The HTTP request runs off the UI thread; the text is passed as the thread's start
        ' argument.
        Dim t As New Thread(AddressOf SearchKey)
        t.Start(TextBox1.Text)
    End Sub

    ''' <summary>
    ''' Runs on the search worker, so every change to the tree or tab goes through Invoke; movies
    ''' become tagged root nodes, and series rows are grouped by Name under one untagged root.
    ''' </summary>
    Private Sub SetToTreeView(ByVal xds As DataSet)
        TreeView1.Invoke(New EventHandler(Sub() TreeView1.Nodes.Clear()))
        For Each x As DataRow In xds.Tables("Movie").Rows
            Dim rNode As TreeNode    '根节点
            rNode = New TreeNode(x("Name"))
            rNode.Tag = x("Url")
            TreeView1.Invoke(New EventHandler(Sub() TreeView1.Nodes.Add(rNode)))
        Next

        For Each x As DataRow In xds.Tables("TV").Rows
            Dim rNode As TreeNode    '根节点

            ' The first row of a series builds its node with all episodes, so later rows of that
            ' series are skipped; movie nodes have no Name, so they never match here.
            If TreeView1.Nodes.ContainsKey(x("Name")) Then Continue For

            rNode = New TreeNode(x("Name"))
            rNode.Name = x("Name")
            '子节点
            Dim xr() As DataRow
            ' Single quotes are doubled for the Select filter, e.g. a name O'Neil becomes
            ' 'O''Neil'.
            xr = xds.Tables("TV").Select("Name='" & Replace(x("Name"), "'", "''") & "'")
            For Each v As DataRow In xr
                ' Num comes from the link's anchor digits, so it can be empty and show as a label
                ' with no number.
                Dim n As New TreeNode("第 " & v("Num") & " 集")
                n.Tag = v("Url")
                rNode.Nodes.Add(n)
            Next
            TreeView1.Invoke(New EventHandler(Sub() TreeView1.Nodes.Add(rNode)))
        Next
        TabControl1.Invoke(New EventHandler(Sub() TabControl1.SelectedTab = TabPage2))

    End Sub

    Private Sub SearchKey(Keystr As String)
        ' A failed fetch returns "", which matches nothing, so the old results and tree are left
        ' as they were.
        Dim html As String = GetHtml("http://www.soku.com/search_video/q_" & Uri.EscapeDataString(Keystr.Trim))
        If Regex.IsMatch(html, "sk-express.*?dir end", RegexOptions.Singleline Or RegexOptions.IgnoreCase) Then
            Dim TVstr As String = Regex.Match(html, "sk-express.*?dir end", RegexOptions.Singleline Or RegexOptions.IgnoreCase).Value
            ' A second search, e.g. Enter pressed twice, waits here until the first has filled the tree.
            SyncLock ds
                ds.Tables("TV").Rows.Clear()
                ds.Tables("Movie").Rows.Clear()
                GetYouku(TVstr)
                SetToTreeView(ds)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Each "item … item end" block is one result: an episode group gives one TV row per link,
    ''' otherwise the first playarea link gives one Movie row.
    ''' </summary>
    Private Sub GetYouku(ByVal TVstr As String)
        If Not Regex.IsMatch(TVstr, "item.*?item end", RegexOptions.Singleline Or RegexOptions.IgnoreCase) Then
            Exit Sub
        End If
        Dim Mc As MatchCollection
        Mc = Regex.Matches(TVstr, "item.*?item end", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        For Each m As Match In Mc
            Dim MovieName As String = Regex.Match(m.Value, "title=""(.*?)""", RegexOptions.IgnoreCase Or RegexOptions.Singleline).Groups(1).Value
            If Regex.IsMatch(m.Value, "base_pub"">(.*?)<", RegexOptions.IgnoreCase Or RegexOptions.Singleline) Then
                ' The publisher text, when present, is appended to the title after a space, so the
                ' same title from two sources stays apart in the tree.
                MovieName &= " " & Regex.Match(m.Value, "base_pub"">(.*?)<", RegexOptions.IgnoreCase Or RegexOptions.Singleline).Groups(1).Value
            End If
            Dim episodeGroups As MatchCollection = Regex.Matches(m.Value, "group1.*?<div class=""clear"">", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim u As String = ""
            For Each n As Match In episodeGroups
                ' The first group without the marker text is used; u stays "" when every group has
                ' it or there are none.
                If InStr(n.Value, "迅雷看看") = 0 Then
                    u = n.Value
                    Exit For
                End If
            Next

            Dim episodeLinks As MatchCollection
            If Not u = "" Then
                ' Group 1 is the link up to the first ?, ", ' or &. Group 2 is the digits of the
                ' anchor text, which become the episode number.
                episodeLinks = Regex.Matches(u, "(http://.*?(?=\?|""|'|&)).*?>(\d*)</a>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                For i As Integer = 0 To episodeLinks.Count - 1
                    ds.Tables("TV").Rows.Add(MovieName, episodeLinks.Item(i).Groups(2).Value, episodeLinks.Item(i).Groups(1).Value)
                Next
            Else
                ' The link is cut before its first ?, quote or &, like the episode links above.
                u = Regex.Match(m.Value, "playarea.*?(http://.*?)(?=\?|""|'|&)", RegexOptions.IgnoreCase Or RegexOptions.Singleline).Groups(1).Value
                ' A result with neither episodes nor a playarea link adds no row.
                If Not u = "" Then
                    ds.Tables("Movie").Rows.Add(MovieName, u)
                End If
            End If
        Next
    End Sub
#End Region

#Region "电视直播列表"
    ''' <summary>
    ''' Runs on a worker at load. Each setmenu match names a category, the page block after that
    ''' name yields id=digits'&gt;name pairs, and each pair becomes a TVList row of Type, Name and
    ''' TVID.
    ''' </summary>
    Private Sub GetTVList()
        ' This list page is read as gb2312, not GetHtml's default UTF-8.
        TVList = GetHtml("http://www.videobox.example/box/ds/index.asp?action=list", 30, "gb2312")
        If Regex.IsMatch(TVList, "setmenu.*?>(.*?)<", RegexOptions.IgnoreCase Or RegexOptions.Singleline) Then
            ds.Tables("TVList").Rows.Clear()
            Dim r As String
            For Each m As Match In Regex.Matches(TVList, "setmenu.*?>(.*?)<", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                ' The category name, taken literally, starts a pattern whose block runs to the next
                ' "boxtop" or "end clist".
                r = Regex.Escape(m.Groups(1).Value) & ".*?(boxtop|end clist)"
                ' If any category's block is not found, the sub returns before building the tree,
                ' keeping the rows already added to the table.
                If Not Regex.IsMatch(TVList, r, RegexOptions.IgnoreCase Or RegexOptions.Singleline) Then
                    Exit Sub
                End If
                Dim x As String = Regex.Match(TVList, r, RegexOptions.IgnoreCase Or RegexOptions.Singleline).Value

                r = "id=(\d*)'>(.*?)<"
                Dim Mc As MatchCollection = Regex.Matches(x, r, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                For Each a As Match In Mc
                    ds.Tables("TVList").Rows.Add(m.Groups(1).Value, a.Groups(2).Value, a.Groups(1).Value)
                Next
            Next

            TreeView2.Invoke(New EventHandler(Sub() TreeView2.Nodes.Clear()))
            Dim hunanTVID As String = ""
            For Each x As DataRow In ds.Tables("TVList").Rows
                Dim rNode As TreeNode    '根节点

                ' Grouping by Type works like SetToTreeView: the first row of a category builds
                ' its node with all its channels.
                If TreeView2.Nodes.ContainsKey(x("Type")) Then Continue For

                rNode = New TreeNode(x("Type"))
                rNode.Name = x("Type")
                '子节点
                Dim xr() As DataRow
                xr = ds.Tables("TVList").Select("Type='" & Replace(x("Type"), "'", "''") & "'")

                For Each v As DataRow In xr
                    Dim n As New TreeNode(v("Name"))
                    n.Tag = v("TVID")
                    ' Keeps the TVID of the channel with this fixed name; if several rows have
                    ' that name, the last one wins.
                    If v("Name") = "湖南卫视" Then hunanTVID = v("TVID")
                    rNode.Nodes.Add(n)
                Next

                TreeView2.Invoke(New EventHandler(Sub() TreeView2.Nodes.Add(rNode)))
            Next
            ' When that channel was found it starts playing at once on this worker thread, so the
            ' advert wait in ShowAD blocks only this thread.
            If Not hunanTVID = "" Then
                Dim c As String = "http://www.videobox.example/box/ds/index.asp?action=play&id=" & hunanTVID
                Play2(c)
            End If
        End If
    End Sub

    Private Sub GetADTime()
        Dim t As String = GetHtml("http://videobox.example/ad/shijian.txt").Trim
        ' Val reads the leading number, and the conversion to Integer rounds half to even: "5"
        ' gives 5, "2.5" gives 2, and "" or text gives 0, which turns the advert off.
        adtime = Val(t)
    End Sub
#End Region

    Private Sub Form1_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' The workers also read controls directly, such as the ContainsKey checks on tree nodes;
        ' this setting switches off the debugger check that would throw for those reads.
        CheckForIllegalCrossThreadCalls = False
        ds = New DataSet("PlayList")
        Dim tv As New DataTable("TV")
        tv.Columns.Add("Name", GetType(String))
        tv.Columns.Add("Num", GetType(String))
        tv.Columns.Add("Url", GetType(String))
        ds.Tables.Add(tv)

        Dim mv As New DataTable("Movie")
        mv.Columns.Add("Name", GetType(String))
        mv.Columns.Add("Url", GetType(String))
        ds.Tables.Add(mv)

        Dim tvListTable As New DataTable("TVList")
        tvListTable.Columns.Add("Type", GetType(String))
        tvListTable.Columns.Add("Name", GetType(String))
        tvListTable.Columns.Add("TVID", GetType(String))
        ds.Tables.Add(tvListTable)

        ' Shown before the workers start, so the form's controls have handles by the time the
        ' workers call Invoke on them.
        Show()

        Dim t As New Thread(AddressOf GetTVList)
        t.Start()

        Dim t2 As New Thread(AddressOf GetADTime)
        t2.Start()

        TreeView1.HideSelection = False
        ' Owner drawing, with HideSelection off, keeps the selected node highlighted after the
        ' tree loses focus.
        TreeView1.DrawMode = TreeViewDrawMode.OwnerDrawText
        AddHandler TreeView1.DrawNode, AddressOf TreeViewDrawNode

        TreeView2.HideSelection = False
        TreeView2.DrawMode = TreeViewDrawMode.OwnerDrawText
        AddHandler TreeView2.DrawNode, AddressOf TreeViewDrawNode

        WebBrowser1.Navigate("about:blank")
    End Sub

#Region "获取网页代码 GetHtml"
    ''' <summary>
    ''' Tout is in seconds (30 becomes 30000 ms) and Code names the text encoding; any failure,
    ''' including an unknown encoding name, returns "", which every caller treats as no data.
    ''' </summary>
    Private Function GetHtml(ByVal Url As String, Optional ByVal Tout As Integer = 30, Optional ByVal Code As String = "UTF-8") As String
        Try
            Dim ur As New Uri(Url)
            Dim req As HttpWebRequest = DirectCast(WebRequest.Create(ur), HttpWebRequest)
            req.Timeout = Tout * 1000   '设置超时时间
            req.Method = "GET"
            Using res As HttpWebResponse = DirectCast(req.GetResponse(), HttpWebResponse)
                Dim r As New StreamReader(res.GetResponseStream(), System.Text.Encoding.GetEncoding(Code))
                Return r.ReadToEnd()
            End Using
        Catch ex As WebException
            ' An error status comes with a response, which holds its connection until it is closed.
            If ex.Response IsNot Nothing Then ex.Response.Close()
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function
#End Region

#Region "获取播放代码GetPlayHtml"
    ''' <summary>
    ''' The site is chosen by the first matching substring of the URL; some ids come from the URL
    ''' itself and others need the page fetched. An unknown site returns "", so the player body is
    ''' left empty.
    ''' </summary>
    Private Function GetPlayHtml(ByVal Url As String) As String
        If InStr(Url, "youku.com") > 0 Then
            ' The id is the text between "id_" and the next dot, e.g. ".../id_ABC.html" gives
            ' "ABC".
            Dim videoid As String = Regex.Match(Url, "id_(.*?)\.", RegexOptions.IgnoreCase).Groups(1).Value
            Return String.Format(Player_youku, WebUtility.HtmlEncode(videoid))
        ElseIf InStr(Url, "iqiyi.com") > 0 Then
            Dim up As String = Regex.Match(Url, "(v_.*?)\.", RegexOptions.IgnoreCase).Groups(1).Value
            Dim x As String = GetHtml(Url, 30, "UTF-8")
            Dim videoid As String = Regex.Match(x, "videoid=""(.*?)""", RegexOptions.IgnoreCase).Groups(1).Value
            Return String.Format(Player_iqiyi, WebUtility.HtmlEncode(videoid), WebUtility.HtmlEncode(up))
        ElseIf InStr(Url, "tudou.com") > 0 Then
            Dim Alv As String = Regex.Match(Url, "albumplay/(.*?)/", RegexOptions.IgnoreCase).Groups(1).Value
            Dim x As String = GetHtml(Url, 30, "UTF-8")
            Dim videoid As String = Regex.Match(x, "iid: (\d+)", RegexOptions.IgnoreCase).Groups(1).Value
            Return String.Format(Player_tudou, WebUtility.HtmlEncode(Alv), WebUtility.HtmlEncode(videoid))
        ElseIf InStr(Url, "qq.com") > 0 Then
            ' The id is the path segment before ".html", e.g. ".../x/abc.html" gives "abc".
            Dim videoid As String = Regex.Match(Url, "/([^/]*?)\.html", RegexOptions.IgnoreCase).Groups(1).Value
            Return String.Format(Player_QQ, WebUtility.HtmlEncode(videoid))
        ElseIf InStr(Url, "sohu.com") > 0 Then
            Dim playlist, videoid As String
            ' This site's page is read as GBK, and both its vid and playlistId attributes are
            ' needed by the template.
            Dim x As String = GetHtml(Url, 30, "GBK")
            videoid = Regex.Match(x, "vid=""(\d*)", RegexOptions.IgnoreCase).Groups(1).Value
            playlist = Regex.Match(x, "playlistId=""(\d*)", RegexOptions.IgnoreCase).Groups(1).Value
            Return String.Format(Player_sohu, WebUtility.HtmlEncode(videoid), WebUtility.HtmlEncode(playlist))
        ElseIf InStr(Url, "letv.com") > 0 Then
            ' The id is the first run of digits anywhere in the URL, e.g. ".../vplay/123.html"
            ' gives "123".
            Dim videoid As String = Regex.Match(Url, "\d+", RegexOptions.IgnoreCase).Value
            Return String.Format(Player_letv, WebUtility.HtmlEncode(videoid))
        End If
        Return ""
    End Function
#End Region

    Private Sub TreeView1_MouseClick(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles TreeView1.MouseClick
        Application.DoEvents()
        Dim x As TreeNode = TreeView1.GetNodeAt(e.X, e.Y)
        ' Series roots have no Tag, so clicking one only expands it; movie and episode nodes carry
        ' their URL.
        If Not x Is Nothing AndAlso Not x.Tag Is Nothing Then
            ' Play1 runs on a worker because ShowAD sleeps for the advert time.
            Dim t As New Thread(AddressOf Play1)
            t.Start(x.Tag.ToString)
        End If
    End Sub

    ''' <summary>
    ''' The advert is shown first, then the embed HTML is built, which may fetch a page; a blank
    ''' page and a short wait come before the body is written.
    ''' </summary>
    Private Sub Play1(PlayUrl As String)
        ' The current time is added as a query, so each advert load has a different URL, while
        ' NewWindow still matches on the path alone.
        ShowAD(adtime, adurl & "?" & Now.ToString)
        Dim h As String = GetPlayHtml(PlayUrl)
        WebBrowser1.Invoke(New EventHandler(Sub() WebBrowser1.Navigate("about:blank")))
        Thread.Sleep(200)
        Application.DoEvents()
        WebBrowser1.Invoke(New EventHandler(Sub() WebBrowser1.Document.Body.Style = "margin:0; padding:0"))
        WebBrowser1.Invoke(New EventHandler(Sub() WebBrowser1.Document.Body.InnerHtml = h))
    End Sub

    Private Sub TreeView2_MouseClick(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles TreeView2.MouseClick
        Application.DoEvents()
        Dim x As TreeNode = TreeView2.GetNodeAt(e.X, e.Y)
        If Not x Is Nothing AndAlso Not x.Tag Is Nothing Then
            ' The channel id is turned into the list site's play page, which Play2 opens directly
            ' in the browser.
            Dim c As String = "http://www.videobox.example/box/ds/index.asp?action=play&id=" & x.Tag.ToString
            Dim t As New Thread(AddressOf Play2)
            t.Start(c)
        End If
    End Sub

    Private Sub Play2(PlayUrl As String)
        ShowAD(adtime, adurl & "?" & Now.ToString)
        WebBrowser1.Invoke(New EventHandler(Sub() WebBrowser1.Navigate(PlayUrl)))
    End Sub

    Private Sub ShowAD(t As Integer, url As String)
        If t = 0 Then Exit Sub
        ' Seconds to milliseconds, e.g. 5 becomes 5000; the calling worker then sleeps for that
        ' long while the advert shows.
        t *= 1000
        WebBrowser1.Invoke(New EventHandler(Sub() WebBrowser1.Navigate(url)))
        Thread.Sleep(t)
    End Sub

    ''' <summary>
    ''' Used by both trees: a selected node is drawn as white text on blue, the rest as default, and
    ''' a focused node also gets a dotted frame.
    ''' </summary>
    Sub TreeViewDrawNode(sender As Object, e As DrawTreeNodeEventArgs)
        If (e.State And TreeNodeStates.Selected) <> 0 Then
            e.Graphics.FillRectangle(Brushes.DodgerBlue, e.Node.Bounds)
            Dim nodeFont As Font = e.Node.NodeFont
            ' A node with no NodeFont of its own uses its tree's font.
            If nodeFont Is Nothing Then nodeFont = DirectCast(sender, TreeView).Font
            e.Graphics.DrawString(e.Node.Text, nodeFont, Brushes.White, Rectangle.Inflate(e.Bounds, 2, 0))
        Else
            e.DrawDefault = True
        End If

        If (e.State And TreeNodeStates.Focused) <> 0 Then
            Using focusPen As New Pen(Color.Black)
                focusPen.DashStyle = Drawing2D.DashStyle.Dot
                Dim focusBounds As Rectangle = e.Node.Bounds
                ' One pixel smaller so the frame's right and bottom edges fall inside the node's
                ' bounds.
                focusBounds.Size = New Size(focusBounds.Width - 1, focusBounds.Height - 1)
                e.Graphics.DrawRectangle(focusPen, focusBounds)
            End Using
        End If
    End Sub

    Private Sub TextBox1_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyUp
        ' Enter runs the same check and search as the button.
        If e.KeyCode = Keys.Enter Then Button1_Click(Nothing, Nothing)
    End Sub

    '禁止弹出窗口
    Private Sub WebBrowser1_NewWindow(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles WebBrowser1.NewWindow
        ' A new window is allowed only on the advert page, whatever query ShowAD's URL carries.
        If Not WebBrowser1.Url.GetLeftPart(UriPartial.Path) = adurl Then
            e.Cancel = True
        End If
    End Sub

    Private Sub TextBox1_Click(sender As Object, e As EventArgs) Handles TextBox1.Click
        ' The hint text is cleared on click and put back by TextBox1_Leave when the box is left
        ' empty.
        If TextBox1.Text = "电影/电视......" Then TextBox1.Text = ""
    End Sub

    Private Sub TextBox1_Leave(sender As Object, e As EventArgs) Handles TextBox1.Leave
        If TextBox1.Text = "" Then TextBox1.Text = "电影/电视......"
    End Sub

End Class
