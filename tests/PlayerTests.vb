' One test a job (../shared/JOBS.md), each through Form1 as the program joins it: a handler runs when its
' control raises the event.
Imports System.Reflection
Imports System.Threading
Imports 播放器fennolio

Public Class PlayerTests
    ''' <summary>
    ''' J4 checks only that the advert url starts with this plus "?"; J10 navigates to it with the
    ''' query ?1.
    ''' </summary>
    Const Advert As String = "http://videobox.example/ad/guanggao.html"
    Const Channel As String = "http://www.videobox.example/box/ds/index.asp?action=play&id="

    ' As under the start: the sites stand-in, here in this process, is the proxy, and the browser engine
    ' is the stand-in.
    Shared Sub New()
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("127.0.0.1", Sites.Sites.Start(0))
        ' Set in the shared constructor, so it is in place before any test creates a Form1 and its
        ' WebBrowser.
        Environment.SetEnvironmentVariable("MONO_BROWSER_ENGINE", "webkit")
    End Sub

    ' Shows a new main window, as the start does, and lets its start finish: the list is read and
    ' 湖南卫视 (id 11) plays.
    Function NewForm(Optional adSeconds As Integer = 0, Optional f As Form1 = Nothing) As Form1
        Sites.Sites.AdSeconds = adSeconds
        ' J1 passes the form that the application itself created, so the same wait covers the real
        ' start.
        If f Is Nothing Then f = New Form1
        f.Show()
        ' The result is not checked here; if the start never reaches channel 11, the test's later
        ' assertions are what fail.
        WaitFor(Function() f.WebBrowser1.Url IsNot Nothing AndAlso f.WebBrowser1.Url.ToString = Channel & "11")
        Return f
    End Function

    ' Clicks the middle of a node.
    Sub Click(tree As TreeView, node As TreeNode)
        Dim b As Rectangle = node.Bounds
        ' The click point is the centre of the node's bounds, e.g. X 20 and Width 60 give 50, so a
        ' handler that finds the node by position lands on this one.
        Raise(tree, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, b.X + b.Width \ 2, b.Y + b.Height \ 2, 0))
    End Sub

    Function Body(f As Form1) As String
        Return f.WebBrowser1.Document.Body.InnerHtml
    End Function

    Function Search(f As Form1, title As String) As TreeNodeCollection
        f.TextBox1.Text = title
        f.Button1.PerformClick()
        ' The search counts as done only when the second tab is selected and the first node holds
        ' the title; the assertion fails if that takes longer than ten seconds.
        Assert.True(WaitFor(Function() f.TabControl1.SelectedTab Is f.TabPage2 AndAlso f.TreeView1.Nodes.Count > 0 AndAlso f.TreeView1.Nodes(0).Text.Contains(title)))
        Return f.TreeView1.Nodes
    End Function

    ' Raises a control's event the way its own input would, through the protected On... method.
    Sub Raise(c As Control, method As String, e As EventArgs)
        ' The flags find protected instance methods on the control's runtime type; an unknown name
        ' makes GetMethod return Nothing, and the Invoke then throws.
        c.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {e})
    End Sub

    ' Runs the window's message loop until the condition holds, so that Invoke from the form's threads goes through.
    Function WaitFor(condition As Func(Of Boolean), Optional seconds As Double = 10) As Boolean
        ' The deadline is fixed once, and the condition is tested before the deadline, so a
        ' condition that already holds returns True even with zero seconds.
        Dim last As Date = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > last Then Return False
            ' DoEvents runs the queued window messages, including calls marshalled to the UI
            ' thread; the 20 ms sleep sets the polling pace.
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
        ' Callers that pass Function() False use WaitFor only to pump messages for a set time and
        ' ignore the False it returns.
        Return True
    End Function

    <Fact>
    Sub J1_StartShowsTabsSearchBoxAndArt()
        ' The start makes Form1 its main form.
        Dim app As New Global.播放器fennolio.My.MyApplication
        ' OnCreateMainForm is invoked by reflection, as the application start would call it, so
        ' that MainForm is set.
        app.GetType().GetMethod("OnCreateMainForm", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(app, Nothing)
        Dim f As Form1 = NewForm(0, app.GetType().GetProperty("MainForm", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(app))
        Assert.Equal({"电视直播", "影视剧库"}, f.TabControl1.TabPages.Cast(Of TabPage).Select(Function(p) p.Text))
        Assert.Equal("电影/电视......", f.TextBox1.Text)
        Assert.NotNull(f.Icon)
        Assert.NotNull(f.Button1.BackgroundImage)
        f.Close()
    End Sub

    <Fact>
    Sub J8_PlaceholderClearsOnClickAndReturnsWhenLeftEmpty()
        Dim f As Form1 = NewForm()
        ' Clicking the box while it shows the placeholder empties it; leaving it empty brings the
        ' placeholder back, and real text survives a click and a leave.
        Raise(f.TextBox1, "OnClick", EventArgs.Empty)
        Assert.Equal("", f.TextBox1.Text)
        Raise(f.TextBox1, "OnLeave", EventArgs.Empty)
        Assert.Equal("电影/电视......", f.TextBox1.Text)
        f.TextBox1.Text = "功夫"
        Raise(f.TextBox1, "OnClick", EventArgs.Empty)
        Raise(f.TextBox1, "OnLeave", EventArgs.Empty)
        Assert.Equal("功夫", f.TextBox1.Text)
        f.Close()
    End Sub

    <Fact>
    Sub J9_SelectedNodeIsDrawnWhiteOnDodgerBlueWithFocusBox()
        Dim f As Form1 = NewForm()
        f.TabControl1.SelectedTab = f.TabPage2
        ' The second tab is selected first, so the node added to TreeView1 is laid out and has
        ' real bounds to draw into.
        Dim node As TreeNode = f.TreeView1.Nodes.Add("功夫 2004")
        Dim b As Rectangle = node.Bounds
        Using picture As New Bitmap(f.TreeView1.Width, f.TreeView1.Height), g As Graphics = Graphics.FromImage(picture)
            Dim e As New DrawTreeNodeEventArgs(g, node, b, TreeNodeStates.Selected Or TreeNodeStates.Focused)
            Raise(f.TreeView1, "OnDrawNode", e)
            ' DrawDefault False means the handler drew the selected node itself instead of handing
            ' it back to the control.
            Assert.False(e.DrawDefault)
            ' A pixel two in from the right and three up from the bottom lies inside the node and
            ' must be the DodgerBlue fill.
            Assert.Equal(Color.DodgerBlue.ToArgb(), picture.GetPixel(b.Right - 2, b.Bottom - 3).ToArgb())
            ' The text is white: somewhere in the node the red channel, 30 in DodgerBlue, runs high.
            Assert.Contains(Enumerable.Range(0, b.Width * b.Height), Function(i) picture.GetPixel(b.Left + i Mod b.Width, b.Top + i \ b.Width).R > 200)
            ' The top-left corner pixel is expected black, the focus box's edge.
            Assert.Equal(Color.Black.ToArgb(), picture.GetPixel(b.Left, b.Top).ToArgb())

            e = New DrawTreeNodeEventArgs(g, node, b, TreeNodeStates.Default)
            ' An unselected node, drawn through TreeView2, is left to the control's default
            ' drawing.
            Raise(f.TreeView2, "OnDrawNode", e)
            Assert.True(e.DrawDefault)
        End Using
        f.Close()
    End Sub

    <Fact>
    Sub J2_LiveTvListsEachCategoryWithItsOwnChannels()
        Dim f As Form1 = NewForm()
        Dim listed = f.TreeView2.Nodes.Cast(Of TreeNode).Select(Function(c) c.Text & ": " & String.Join(", ", c.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text & "=" & n.Tag)))
        ' Categories come in the order they first appear among the catalogue's channel rows, since
        ' TVList takes them with Distinct, and each node's Tag is the channel id.
        Assert.Equal({"央视频道: CCTV-1=1, CCTV-5=5", "卫视频道: 湖南卫视=11, 浙江卫视=12", "地方频道: 北京新闻=21"}, listed)
        f.Close()
    End Sub

    <Fact>
    Sub J3_HunanTvPlaysAtStart()
        Dim f As Form1 = NewForm()
        Assert.Equal(Channel & "11", f.WebBrowser1.Url.ToString)
        f.Close()
    End Sub

    <Fact>
    Sub J4_ChannelPlaysAfterTheAdvertAndCategoryPlaysNothing()
        Dim f As Form1 = NewForm(1)
        Dim shown As New List(Of String), times As New List(Of Date)
        AddHandler f.WebBrowser1.DocumentCompleted, Sub(s, e)
                                                         shown.Add(e.Url.ToString)
                                                         times.Add(Now)
                                                     End Sub
        ' A click on a category node must play nothing, so exactly two documents, the advert and
        ' then the channel, are expected.
        Click(f.TreeView2, f.TreeView2.Nodes(0))
        f.TreeView2.ExpandAll()
        ' The second child of the first category is CCTV-5, id 5.
        Click(f.TreeView2, f.TreeView2.Nodes(0).Nodes(1))
        Assert.True(WaitFor(Function() shown.Count = 2))
        Assert.StartsWith(Advert & "?", shown(0))
        Assert.Equal(Channel & "5", shown(1))
        ' The advert stays for the seconds that the advert site gives.
        Assert.True((times(1) - times(0)).TotalSeconds >= 0.9)
        f.Close()
    End Sub

    <Fact>
    Sub J7_ZeroAdvertSecondsSkipTheAdvert()
        Dim f As Form1 = NewForm(0)
        Dim shown As New List(Of String)
        AddHandler f.WebBrowser1.DocumentCompleted, Sub(s, e) shown.Add(e.Url.ToString)
        f.TreeView2.ExpandAll()
        ' The first child of the third category is 北京新闻, id 21.
        Click(f.TreeView2, f.TreeView2.Nodes(2).Nodes(0))
        Assert.True(WaitFor(Function() shown.Count > 0))
        ' A half-second pause lets any late advert or second load arrive before the list must hold
        ' exactly one url.
        WaitFor(Function() False, 0.5)
        Assert.Equal({Channel & "21"}, shown)
        f.Close()
    End Sub

    <Fact>
    Sub J5_SearchListsFilmsAndSeriesAndKeepsTheListWhenNothingIsFound()
        Dim f As Form1 = NewForm()
        Dim found As TreeNodeCollection = Search(f, "功夫")
        Assert.Equal({"功夫 2004", "功夫熊猫 2008", "功夫少年 2013"}, found.Cast(Of TreeNode).Select(Function(n) n.Text))
        Assert.Equal("http://v.youku.com/v_show/id_XMTQ0NjI4.html", found(0).Tag)
        Assert.Equal({"第 1 集", "第 2 集"}, found(2).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        Assert.Equal("http://www.tudou.com/albumplay/kGfy2tqf/aBc2.html", found(2).Nodes(1).Tag)

        ' Enter searches too; the episodes come from the first group that is not 迅雷看看.
        f.TextBox1.Text = "仙剑"
        Raise(f.TextBox1, "OnKeyUp", New KeyEventArgs(Keys.Enter))
        Assert.True(WaitFor(Function() f.TreeView1.Nodes.Count > 0 AndAlso f.TreeView1.Nodes(0).Text = "仙剑奇侠传 2005"))
        Assert.Equal("http://v.youku.com/v_show/id_XNDk1MTQ0.html", f.TreeView1.Nodes(0).Nodes(0).Tag)

        ' The placeholder, a blank and a title the catalogue lacks must each leave the previous
        ' list in place.
        For Each ignored As String In {"电影/电视......", " ", "不存在的片名"}
            f.TextBox1.Text = ignored
            f.Button1.PerformClick()
            WaitFor(Function() False, 0.5)
            Assert.Equal("仙剑奇侠传 2005", f.TreeView1.Nodes(0).Text)
        Next

        ' Enter pressed twice starts a second search before the first ends: one list, and no crash.
        f.TextBox1.Text = "功夫"
        Raise(f.TextBox1, "OnKeyUp", New KeyEventArgs(Keys.Enter))
        ' Two Enter presses in a row must end with one list of three titles, not a doubled list or
        ' an exception.
        Raise(f.TextBox1, "OnKeyUp", New KeyEventArgs(Keys.Enter))
        WaitFor(Function() False, 1)
        Assert.Equal({"功夫 2004", "功夫熊猫 2008", "功夫少年 2013"}, f.TreeView1.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        f.Close()
    End Sub

    <Fact>
    Sub J6_ClickedFilmOrEpisodePlaysItsSitePlayer()
        Dim f As Form1 = NewForm()
        Dim found As TreeNodeCollection = Search(f, "功夫")
        ' found(1) is the film 功夫熊猫; its iqiyi page yields the player url that the body must come
        ' to contain.
        Click(f.TreeView1, found(1))
        Assert.True(WaitFor(Function() Body(f).Contains("player.video.qiyi.com/a1b2c3d4/0/0/v_19rrhb0sk4.swf")))
        ' Expanding first gives the episode node bounds that Click can aim at.
        found(2).Expand()
        Click(f.TreeView1, found(2).Nodes(0))
        Assert.True(WaitFor(Function() Body(f).Contains("www.tudou.com/a/kGfy2tqf/&iid=132456")))
        ' A series node has no link and plays nothing.
        Click(f.TreeView1, found(2))
        WaitFor(Function() False, 0.5)
        ' The body still holds the tudou player from the previous episode.
        Assert.Contains("132456", Body(f))
        f.Close()
    End Sub

    <Fact>
    Sub J6_EachSiteGivesItsPlayerAndAnotherSiteNothing()
        Dim f As Form1 = NewForm()
        ' GetPlayHtml is called directly on the form through reflection, with one url per site.
        Dim play = Function(url As String) CStr(GetType(Form1).GetMethod("GetPlayHtml", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {url}))
        Assert.Contains("qplayer.swf?VideoIDS=XNDk1MTQ1&", play("http://v.youku.com/v_show/id_XNDk1MTQ1.html"))
        Assert.Contains("player.video.qiyi.com/a1b2c3d4/0/0/v_19rrhb0sk4.swf", play("http://www.iqiyi.com/v_19rrhb0sk4.html"))
        Assert.Contains("www.tudou.com/a/kGfy2tqf/&iid=132457&", play("http://www.tudou.com/albumplay/kGfy2tqf/aBc2.html"))
        Assert.Contains("TPout.swf?vid=sl2001&", play("http://v.qq.com/cover/s/sl2001.html"))
        Assert.Contains("share.vrs.sohu.com/998877/v.swf&topBar=1&autoplay=true&plid=5566&", play("http://tv.sohu.com/20090101/n261.shtml"))
        Assert.Contains("swfPlayer.swf?id=20415&", play("http://www.letv.com/ptv/vplay/20415.html"))
        ' A kankan url is expected to give an empty string.
        Assert.Equal("", play("http://vod.kankan.com/v/30/30451.shtml"))
        f.Close()
    End Sub

    <Fact>
    Sub J10_NewWindowIsRefusedUnlessOnTheAdvertPage()
        Dim f As Form1 = NewForm()
        Dim refused As New List(Of Boolean)
        AddHandler f.WebBrowser1.NewWindow, Sub(s, e) refused.Add(e.Cancel)
        ' On the channel that plays at start, then on the advert as ShowAD opens it, with a query.
        Raise(f.WebBrowser1, "OnNewWindow", New ComponentModel.CancelEventArgs)
        ' The advert page contains window.open, so the engine raises CreateNewWindow; with no wait
        ' before the assertion, that second entry must already be recorded when Navigate returns.
        f.WebBrowser1.Navigate(Advert & "?1")
        Assert.Equal({True, False}, refused)
        f.Close()
    End Sub
End Class
