Imports System.Reflection
Imports Foxtable

Public Class RibbonTests
    Private Shared Sub Tick()
        ' Calls the first host timer's protected OnTick through reflection, so its Tick handler
        ' runs once, synchronously.
        Host.Timers(0).GetType().GetMethod("OnTick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Host.Timers(0), {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Depth-first search by Name through the menu and every drop-down level. It returns Nothing
    ''' when the name is absent.
    ''' </summary>
    Private Shared Function MenuItem(name As String, Optional items As ToolStripItemCollection = Nothing) As ToolStripMenuItem
        For Each i In If(items, Host.Menu.Items).OfType(Of ToolStripMenuItem)
            MenuItem = If(i.Name = name, i, MenuItem(name, i.DropDownItems))
            If MenuItem IsNot Nothing Then Return MenuItem
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub TimerBuildsTheMenuFromTopSettingsOnce()
        OpenProject()
        Tick()
        ' The first tick builds two top items. The 管理 group has space-padded text, 11 entries and
        ' a separator after the first.
        Assert.Equal({"日常", "统计"}, Host.Menu.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text))
        Dim g = MenuItem("管理")
        Assert.Equal("   管理   ", g.Text)
        Assert.Equal(11, g.DropDownItems.Count)
        Assert.IsType(Of ToolStripSeparator)(g.DropDownItems(1))
        Assert.Equal("客户管理", g.DropDownItems(0).Text)
        Assert.Equal("打开 客户管理", g.DropDownItems(0).ToolTipText)
        Assert.NotNull(g.DropDownItems(0).Image)
        ' A second tick keeps the renamed tab as "旧", so the menu is built only once.
        RibbonTabs(0).Text = "旧"
        Tick()
        Assert.Equal("旧", RibbonTabs(0).Text)
    End Sub

    <Fact>
    Public Sub ToolButtonsReportOnTheCurrentTable()
        OpenProject()
        Tick()
        SelectTab("进货管理")
        For Each b In {"分组统计", "汇总模式", "交叉统计", "导出Excel"}
            ' Each tool item writes "name: current table" to Output.
            MenuItem(b).PerformClick()
            Assert.Contains(b & ": 进货管理", Output)
        Next
    End Sub

    <Fact>
    Public Sub FormButtonOpensItsForm()
        OpenProject()
        DataTables("房间管理").AddNew()("序号") = "1"
        Tick()
        MenuItem("房间管理").PerformClick()
        Assert.True(Forms("房间管理").Opened)
        Assert.Equal(5, Forms("房间管理").Strips("工具栏1").Items.Count)
        ' The one room row added before opening gives exactly one list item.
        Assert.Equal(1, Forms("房间管理").Controls("ListView1").List.Items.Count)
    End Sub
End Class
