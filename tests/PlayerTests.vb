' One test a job (../shared/JOBS.md), each through Form1 as the program joins it: a handler runs when its
' control raises the event.
Imports System.Reflection
Imports System.Threading
Imports 播放器fennolio

Public Class PlayerTests

    ' Shows a new main window, as the start does.
    Function NewForm() As Form1
        Dim f As New Form1
        f.Show()
        Return f
    End Function

    ' Raises a control's event the way its own input would, through the protected On... method.
    Sub Raise(c As Control, method As String, e As EventArgs)
        c.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {e})
    End Sub

    ' Runs the window's message loop until the condition holds, so that Invoke from the form's threads goes through.
    Function WaitFor(condition As Func(Of Boolean), Optional seconds As Double = 10) As Boolean
        Dim last As Date = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > last Then Return False
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
        Return True
    End Function

    <Fact>
    Sub J1_StartShowsTabsSearchBoxAndArt()
        Dim f As Form1 = NewForm()
        Assert.Equal({"电视直播", "影视剧库"}, f.TabControl1.TabPages.Cast(Of TabPage).Select(Function(p) p.Text))
        Assert.Equal("电影/电视......", f.TextBox1.Text)
        Assert.NotNull(f.Icon)
        Assert.NotNull(f.Button1.BackgroundImage)
        f.Close()
    End Sub

    <Fact>
    Sub J8_PlaceholderClearsOnClickAndReturnsWhenLeftEmpty()
        Dim f As Form1 = NewForm()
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
        Dim node As TreeNode = f.TreeView1.Nodes.Add("功夫 2004")
        Dim b As Rectangle = node.Bounds
        Using picture As New Bitmap(f.TreeView1.Width, f.TreeView1.Height), g As Graphics = Graphics.FromImage(picture)
            Dim e As New DrawTreeNodeEventArgs(g, node, b, TreeNodeStates.Selected Or TreeNodeStates.Focused)
            Raise(f.TreeView1, "OnDrawNode", e)
            Assert.False(e.DrawDefault)
            Assert.Equal(Color.DodgerBlue.ToArgb(), picture.GetPixel(b.Right - 2, b.Bottom - 3).ToArgb())
            ' The text is white: somewhere in the node the red channel, 30 in DodgerBlue, runs high.
            Assert.Contains(Enumerable.Range(0, b.Width * b.Height), Function(i) picture.GetPixel(b.Left + i Mod b.Width, b.Top + i \ b.Width).R > 200)
            Assert.Equal(Color.Black.ToArgb(), picture.GetPixel(b.Left, b.Top).ToArgb())

            e = New DrawTreeNodeEventArgs(g, node, b, TreeNodeStates.Default)
            Raise(f.TreeView2, "OnDrawNode", e)
            Assert.True(e.DrawDefault)
        End Using
        f.Close()
    End Sub
End Class
