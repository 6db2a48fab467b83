Imports Foxtable

Public Class FormTests
    ''' <summary>
    ''' Each new row is filled from kv read as name/value pairs, so kv must hold an even count.
    ''' Add("销售记录", "数量", 3, "已退", 2) sets 数量=3 and 已退=2. The row is saved at once, so database
    ''' queries such as SQLFind and SavedRows can see it.
    ''' </summary>
    Private Shared Function Add(t As String, ParamArray kv() As Object) As DataRow
        Dim r = DataTables(t).AddNew()
        For i = 0 To kv.Length - 1 Step 2
            r(kv(i)) = kv(i + 1)
        Next
        r.Save()
        Return r
    End Function

    Private Shared Function LV() As WinForm.ListView
        Return Forms("房间管理").Controls("ListView1")
    End Function

    ''' <summary>
    ''' Queues a Yes answer before the click, so the confirmation box that the toolbar item raises
    ''' is accepted by the Helpers timer instead of getting the default OK.
    ''' </summary>
    Private Shared Sub Yes(f As String, item As String)
        Answer(DialogResult.Yes)
        ClickItem(f, item)
    End Sub

    <Fact>
    Public Sub RetailDeletesOrdersWithoutSalesAndAdds()
        ' Only the retail row whose 记录码 has a sales record ("a") may survive; the expected
        ' messages pin the order of confirmation, refusal, confirmation and completion over the
        ' two 删除 clicks.
        OpenProject()
        For Each c In {"a", "b", "c"}
            Add("零售物品", "记录码", c)
        Next
        Add("销售记录", "记录码", "a")
        Forms("零售物品").Open()
        Dim g = Tables("零售物品").Grids(1)
        g.Rows(1).Selected = True
        Yes("零售物品", "删除")
        ' Clearing first keeps row 1 the only selected row for the second 删除, since the first
        ' attempt left the earlier selection in place.
        g.ClearSelection()
        g.Rows(1).Selected = True
        Yes("零售物品", "删除")
        Assert.Equal({"确定删除行?", "有明细的销售单,禁止删除,请检查!", "确定删除行?", "删除完成!"}, Messages)
        Assert.Equal("a", DataTables("零售物品").DataRows.Single()("记录码"))
        ClickItem("零售物品", "新增")
        Assert.Equal(2, DataTables("零售物品").DataRows.Count)
        Assert.True(Forms("零售添加物品窗口").Opened)
    End Sub

    <Fact>
    Public Sub ReturnsLoadAndGiveTheirQuantityBack()
        OpenProject()
        ' k is the identity of the original sale, which has 3 sold and 2 returned. The second row
        ' points back to it through 键 with 数量 -2, which makes it the return line.
        Dim k = Add("销售记录", "数量", 3, "已退", 2)("_Identify")
        Add("销售记录", "键", k, "数量", -2)
        Forms("退货操作").Open()
        ClickItem("退货操作", "新增")
        Assert.True(Forms("新增退货操作窗口").Opened)
        Assert.False(Forms("新增退货操作窗口").Controls("Button3").Enabled)
        ' Only the return row is loaded into the data table, so Single finds the -2 row and not
        ' the original sale.
        Assert.Equal(-2.0, DataTables("销售记录").DataRows.Single()("数量"))
        Yes("退货操作", "删除")
        ' Deleting the return hands its 2 back, so 已退 goes from 2 to 0. SQLFind reads the database
        ' because the original is not among the loaded rows. Only the original row is left saved.
        Assert.Equal(0.0, DataTables("销售记录").SQLFind("_Identify=" & k)("已退"))
        Assert.Equal(1, SavedRows("销售记录"))
    End Sub

    <Fact>
    Public Sub RoomSalesTimeAddCheckOutAndDelete()
        OpenProject()
        Const F = "房间管理-销售记录"
        Forms(F).Open()
        ' Clicked before any row exists, this gives the first expected message ("请先选择已开启的房间!").
        ClickItem(F, "增加物品")
        ' 大类 初始费用, 小类 计费 and 单位 计时中 together mark a running timer. This is why the following 包厢结账
        ' is refused with the second message.
        Add("销售记录", "大类", "初始费用", "小类", "计费", "单位", "计时中")
        Add("销售记录", "大类", "茶")
        ClickItem(F, "包厢结账")
        Assert.Equal({"请先选择已开启的房间!", "此包厢为计时收费,请先 停止计时 !"}, Messages)
        Assert.False(Forms("包厢结账").Opened)
        Dim it = Forms(F).Strips("工具栏1").Items("停止计时")
        ' Each click flips 单位 between 停止计时 and 计时中, and the button caption follows. Stopped shows
        ' 继续计时 and running shows 停止计时. After three clicks the timer is stopped, so checkout is
        ' allowed.
        For Each s In {"停止计时", "计时中", "停止计时"}
            ClickItem(F, "停止计时")
            Assert.Equal(s, Tables("销售记录").Rows(0)("单位"))
            Assert.Equal(If(s = "计时中", "停止计时", "继续计时"), it.Text)
        Next
        ClickItem(F, "包厢结账")
        ClickItem(F, "增加物品")
        Assert.True(Forms("包厢结账").Opened And Forms("增加物品").Opened)
        ' Only the 初始费用 row survives, although every row is selected, and the database then holds
        ' just that one row.
        Tables("销售记录").Grids(1).SelectAll()
        Yes(F, "删除物品")
        Assert.Equal("初始费用", DataTables("销售记录").DataRows.Single()("大类"))
        Assert.Equal(1, SavedRows("销售记录"))
    End Sub

    <Fact>
    Public Sub RoomsOpenAddAndDelete()
        OpenProject()
        Add("房间管理", "序号", "1", "状态", "进行")
        Add("房间管理", "序号", "2", "状态", "空闲")
        Forms("房间管理").Open()
        Dim l = LV().List
        ' Nothing is selected yet, so this gives "请先选择要删除的房间!". Opening room 1, whose 状态 is 进行,
        ' gives the second message, and 开启位置 stays closed.
        ClickItem("房间管理", "删除包厢")
        l.Items(0).Selected = True
        ClickItem("房间管理", "开启包厢")
        Assert.Equal({"请先选择要删除的房间!", "此房间状态 不是 空闲!"}, Messages)
        Assert.False(Forms("开启位置").Opened)
        l.Items(0).Selected = False
        l.Items(1).Selected = True
        ' Room 2 is 空闲, so it opens and the 开启位置 window shows its 序号. Room 2 stays selected for
        ' the delete that follows.
        ClickItem("房间管理", "开启包厢")
        Assert.Equal("2", Forms("开启位置").Controls("序号").Text)
        Yes("房间管理", "删除包厢")
        ' ListViewItem.Name holds the room's 序号.
        Assert.Equal("1", l.Items.Cast(Of ListViewItem).Single().Name)
        Assert.Equal(1, SavedRows("房间管理"))
        ClickItem("房间管理", "新增包厢")
        Dim e = Forms("房间编辑窗口")
        ' The edit window writes typed text straight into the new row; "25" is stored as the
        ' number 25.
        e.Controls("序号").Text = "9"
        e.Controls("初始费用").Text = "25"
        Assert.Equal(25.0, DataTables("房间管理").Find("序号='9'")("初始费用"))
    End Sub

    <Fact>
    Public Sub RoomViewShowsRoomsByStateAndTodaysReservations()
        ' Each list item's text is two CrLf-separated lines. A running room shows 序号-普通-customer
        ' and the phone. An idle room shows 序号-空闲 and 初始费用:分钟元:最低时间, where blanks read 0, so room
        ' 4 gives 0:0:0. Room 3 has a reservation for today, so it shows the reserving customer
        ' and the 预留 image. Room 4's reservation is for tomorrow, so it stays 空闲.
        OpenProject()
        Add("客户管理", "姓名", "张三", "手机号码", "139")
        Add("房间管理", "序号", "2", "初始费用", 10, "分钟元", 0.5, "最低时间", 30)
        Add("房间管理", "序号", "1", "状态", "进行", "客户名称", "张三", "手机号码", "139")
        Add("房间管理", "序号", "3")
        Add("房间管理", "序号", "4", "状态", "空闲")
        Add("预约管理", "序号", "3", "预约时间", Today, "预约状态", "预留", "客户名称", "李四", "手机号码", "138")
        Add("预约管理", "序号", "4", "预约时间", Today.AddDays(1), "预约状态", "预留", "客户名称", "王五")
        Forms("房间管理").Open()
        Dim l = LV().List.Items.Cast(Of ListViewItem)
        Assert.Equal({"1-普通-张三", "139", "2-空闲", "10:0.5:30", "3-李四", "138", "4-空闲", "0:0:0"}, l.SelectMany(Function(i) i.Text.Split({vbCrLf}, 0)))
        Assert.Equal({"进行", "空闲", "预留", "空闲"}, l.Select(Function(i) i.ImageKey))
        Assert.Equal("买断费用:10" & vbCrLf & "计费:0.5元/分钟" & vbCrLf & "计费时间不足: 30 算 30", l(1).ToolTipText)
        Dim d = DataTables("房间管理").SQLFind("序号='3'")
        ' Building the view writes back to the database. Room 2, which had no 状态, becomes 空闲. Room
        ' 3 takes 预留 plus the reservation's customer and phone. Room 4 gets no customer.
        Assert.Equal("空闲预留李四138", DataTables("房间管理").SQLFind("序号='2'")("状态") & d("状态") & d("客户名称") & d("手机号码"))
        Assert.Equal("", DataTables("房间管理").SQLFind("序号='4'")("客户名称"))
    End Sub

    <Fact>
    Public Sub FinanceTreeShowsIncomeExpenseAndBalance()
        ' The root node totals every row: 500 income less 200+50 expense gives 500-250=250. Each
        ' year and month node shows only its own rows, and the earlier year comes first.
        OpenProject()
        Add("财务记录", "时间", #12/5/2026#, "收支", "收入", "金额", 500)
        Add("财务记录", "时间", #12/6/2026#, "收支", "支出", "金额", 200)
        Add("财务记录", "时间", #1/9/2025#, "收支", "支出", "金额", 50)
        Forms("财务记录").Open()
        Dim t As WinForm.TreeView = Forms("财务记录").Controls("TreeView1")
        Assert.Equal({"显示所有行 ( 500-250=250 )", "2025年 ( 0-50=-50 )", "1月 ( 0-50=-50 )", "2026年 ( 500-200=300 )", "12月 ( 500-200=300 )"}, t.AllNodes.Select(Function(n) n.Text))
    End Sub

    <Fact>
    Public Sub EditWindowsBindAControlPerColumn()
        OpenProject()
        ' A Date column added to the backing database and then reloaded makes the edit form build
        ' a DateTimePicker for it.
        Host.Db.Data.Tables("进货管理").Columns.Add("进货日期", GetType(Date))
        DataTables.Load("进货管理")
        Tables("进货管理").AddNew()
        Dim f = Forms("进货编辑")
        f.Open()
        Assert.Equal(14, f.Panel.Controls.Count)
        Assert.IsType(Of WinForm.DateTimePicker)(f.Controls("进货日期"))
        Assert.IsType(Of WinForm.ComboBox)(f.Controls("大类"))
        Assert.Equal("单位", f.Controls("单位txt").Text)
        Assert.Equal(223, f.BaseForm.Height)
        f.Controls("大类").Text = "茶"
        f.Controls("进货价").Text = "3"
        f.Controls("数量").Text = "4"
        ' 进货价 3 times 数量 4 gives 金额 12. 大类 typed into the form lands in the table's current row.
        Assert.Equal("茶 12", Tables("进货管理").Current("大类") & " " & f.Controls("金额").Text)
        For Each e In Forms
            ' Reads the Edit attribute of the form's XML definition. Every form that names a table
            ' must have a control for each visible column of that table.
            If e.Def.@Edit Is Nothing Then Continue For
            e.Open()
            For Each c In Tables(e.Def.@Edit).Cols
                If c.Visible Then Assert.IsAssignableFrom(Of WinForm.Control)(e.Controls(c.Name))
            Next
        Next
    End Sub
End Class
