Imports System.IO
Imports System.Reflection
Imports Foxtable

Public Class GridTests
    ''' <summary>
    ''' Joins one column's values over the loaded DataRows with commas. An empty table gives "".
    ''' </summary>
    Private Shared Function Vals(t As String, c As String) As String
        Return String.Join(",", DataTables(t).DataRows.Select(Function(r) r(c)))
    End Function

    ''' <summary>
    ''' Makes the cell current in the first grid and returns whether the grid entered edit mode.
    ''' False means the cell refused editing.
    ''' </summary>
    Private Shared Function Edit(t As Table, r As Integer, c As String) As Boolean
        Dim g = t.Grids(0)
        g.CurrentCell = g(c, r)
        Edit = g.BeginEdit(True)
    End Function

    ''' <summary>
    ''' Builds formatting args from the column index, the row, the cell's current value and a fresh
    ''' style. It then calls the grid's protected OnCellFormatting through reflection, so the
    ''' project's handler fills Value and CellStyle, which the caller reads back.
    ''' </summary>
    Private Shared Function Draw(t As String, r As Integer, c As String) As DataGridViewCellFormattingEventArgs
        Dim g = Tables(t).Grids(0)
        Draw = New DataGridViewCellFormattingEventArgs(g.Columns(c).Index, r, g(c, r).Value, GetType(String), New DataGridViewCellStyle)
        g.GetType().GetMethod("OnCellFormatting", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(g, {Draw})
    End Function

    <Fact>
    Public Sub RetailRowsLoadSalesAndOpenAddWindow()
        OpenProject()
        Dim t = Tables("零售物品"), g = t.Grids(0)
        For Each k In {"A", "B", "A"}
            DataTables("销售记录").AddNew()("记录码") = k
        Next
        DataTables("销售记录").Save()
        t.AddNew()("记录码") = "A"
        t.AddNew()("记录码") = "B"
        ' Or, unlike OrElse, runs both edits. The second one leaves row 0 ("A") current, so the
        ' sales loaded for the current row are A,A.
        Assert.False(Edit(t, 1, "客户名称") Or Edit(t, 0, "记录码"))
        Assert.Equal("A,A", Vals("销售记录", "记录码"))
        g.CurrentCell = g("客户名称", 1)
        ' Moving to row 1 reloads the sales for "B" only. Deleting both retail rows afterwards
        ' leaves no sales rows loaded.
        Assert.Equal("B", Vals("销售记录", "记录码"))
        OnCell(t, "OnCellDoubleClick", 1, "记录码")
        Assert.True(Forms("零售添加物品窗口").Opened)
        t.Rows(1).Delete()
        t.Rows(0).Delete()
        Assert.Equal("", Vals("销售记录", "记录码"))
    End Sub

    <Fact>
    Public Sub LevelsSaveLoadAndTitleGifts()
        OpenProject()
        For Each k In {"普通", "金卡", "金卡"}
            DataTables("赠送管理").AddNew()("级别") = k
        Next
        DataTables("赠送管理").Save()
        Dim t = Tables("客户级别管理"), g = t.Grids(0), f = Forms("客户级别赠送管理")
        f.Open()
        ' The new level row and the 最大 change on row 0 are saved at once, which is why SQLFind on
        ' the database already sees them.
        t.AddNew()("级别") = "金卡"
        t.Rows(0)("最大") = 2500
        Assert.Equal("金卡 2500", DataTables("客户级别管理").SQLFind("_Identify=2")("级别") & " " & DataTables("客户级别管理").SQLFind("_Identify=1")("最大"))
        ' Row 0's gifts come out as 普通 only. Row 1 loads both 金卡 gifts and puts its level into the
        ' form title. With no rows left, the title falls back to "赠品列表".
        g.CurrentCell = g("级别", 0)
        Assert.Equal("普通", Vals("赠送管理", "级别"))
        g.CurrentCell = g("级别", 1)
        Assert.Equal("金卡,金卡", Vals("赠送管理", "级别"))
        Assert.Equal("客户级别:  金卡   的赠品列表", f.Text)
        t.Rows(0).Delete()
        t.Rows(0).Delete()
        Assert.Equal("", Vals("赠送管理", "级别"))
        Assert.Equal("赠品列表", f.Text)
    End Sub

    <Fact>
    Public Sub GiftsToggleBillingListAndSplitProducts()
        OpenProject()
        For Each k In {"a", "b"}
            DataTables("包厢或座位管理").AddNew()("类别") = k
        Next
        DataTables("包厢或座位管理").Save()
        ' Category "c" is added but not saved and stays out of the combo list, so the list
        ' reflects only the saved categories a and b.
        DataTables("包厢或座位管理").AddNew()("类别") = "c"
        DataTables("客户管理").AddNew()("级别") = "V"
        DataTables("客户管理").Save()
        For Each k In {"P1-a-b-c", "P2-a-d-"}
            Dim r = DataTables("折扣提成管理").AddNew(), v = k.Split("-"c)
            r("编码") = v(0) : r("大类") = v(1) : r("小类") = v(2) : r("单位") = v(3)
        Next
        Dim t = Tables("赠送管理"), x = t.AddNew(), g = t.Grids(0), cs = {"类别", "级别", "产品编号"}
        ' Each double-click flips 计费方式 between 买断 and 计时, starting from blank, which goes to 买断.
        For Each v In {"买断", "计时", "买断"}
            OnCell(t, "OnCellDoubleClick", 0, "计费方式")
            Assert.Equal(v, x("计费方式"))
        Next
        For Each c In cs
            OnCell(t, "OnCellClick", 0, c)
        Next
        ' Clicking a cell fills that column's ComboList. Only P1-a-b-c, the product whose four
        ' parts are all filled, is offered.
        Assert.Equal({"a|b", "V", "P1-a-b-c"}, cs.Select(Function(c) t.Cols(c).ComboList))
        g.CurrentCell = g("产品编号", 0)
        g.BeginEdit(True)
        Dim e = CType(g.EditingControl, TextBox)
        Assert.Equal({"P1-a-b-c"}, e.AutoCompleteCustomSource.Cast(Of String))
        ' Committing a full product string splits it into 编码, 大类, 小类 and 单位. Setting 产品编号 directly
        ' afterwards only replaces the code and leaves the other three as they were.
        e.Text = "P1-a-b-c"
        g.EndEdit()
        Dim p = Function() String.Join(" ", {"产品编号", "大类", "小类", "单位"}.Select(Function(c) x(c)))
        Assert.Equal("P1 a b c", p())
        x("产品编号") = "P9"
        Assert.Equal("P9 a b c", p())
    End Sub

    <Fact>
    Public Sub ReturnButtonOnlyWhileSomethingIsLeft()
        OpenProject()
        ' Both rows have 数量 2. Row 0 has 2 returned (2-2=0 left) and row 1 has 1 returned (2-1=1
        ' left). Button3 tracks whether the current row has anything left to return: it is off on
        ' row 0, on on row 1, still on after row 0 is deleted, and off once no row remains.
        For Each k In {2, 1}
            Dim r = DataTables("销售记录").AddNew()
            r("数量") = 2 : r("已退") = k
        Next
        Dim f = Forms("新增退货操作窗口")
        f.Open()
        Dim t = Tables("新增退货操作窗口_Table1"), g = t.Grids(0), b = f.Controls("Button3")
        Assert.False(b.Enabled)
        g.CurrentCell = g("数量", 1)
        Assert.True(b.Enabled)
        t.Rows(0).Delete()
        Assert.True(b.Enabled)
        t.Rows(0).Delete()
        Assert.False(b.Enabled)
    End Sub

    <Fact>
    Public Sub IncomeOrExpenseTogglesOnlyByDoubleClick()
        OpenProject()
        Dim t = Tables("财务记录"), r = t.AddNew()
        ' 收支 can't be typed into, but 单价 can. Double-clicks cycle a blank value to 收入, then 支出,
        ' then back to 收入.
        Assert.False(Edit(t, 0, "收支"))
        Assert.True(Edit(t, 0, "单价"))
        For Each v In {"收入", "支出", "收入"}
            OnCell(t, "OnCellDoubleClick", 0, "收支")
            Assert.Equal(v, r("收支"))
        Next
    End Sub

    <Fact>
    Public Sub StaffListTypesAndLevelsOfTheType()
        OpenProject()
        Dim t = Tables("员工管理")
        ' "-4" gives a row with an empty type. The final AddNew at index 4 leaves both columns
        ' blank.
        For Each k In {"A-1", "B-2", "A-3", "-4"}
            Dim r = t.AddNew(), v = k.Split("-"c)
            r("员工类型") = v(0) : r("级别") = v(1)
        Next
        t.AddNew()
        For Each c In {"员工类型|0|A|B", "级别|0|1|3", "级别|4|"}
            ' A limit of 3 keeps "A|B" whole as the expected list. Type lists are distinct
            ' non-empty types. 级别 for row 0 (type A) gives 1|3, and the blank row 4 gets an empty
            ' list.
            Dim v = c.Split({"|"c}, 3)
            OnCell(t, "OnCellClick", v(1), v(0))
            Assert.Equal(v(2), t.Cols(v(0)).ComboList)
        Next
    End Sub

    <Fact>
    Public Sub RatesShowPercentTimingStyledCodesList()
        OpenProject()
        Dim s = Tables("销售记录")
        ' In both tables, 5, 0 and blank are drawn as "5%", "0" and "" by the formatting handler.
        For Each v In {"5", "0", ""}
            Dim r = Tables("折扣提成管理").AddNew()
            r("客户折扣_普通") = v : r("茶师提成_初级") = v
            r = s.AddNew()
            r("折扣") = v : r("茶师提成") = v
        Next
        For Each c In {"折扣提成管理.客户折扣_普通", "折扣提成管理.茶师提成_初级", "销售记录.折扣", "销售记录.茶师提成"}
            Dim v = c.Split("."c)
            Assert.Equal({"5%", "0", ""}, {0, 1, 2}.Select(Function(i) Draw(v(0), i, v(1)).Value))
        Next
        Dim x = s.Rows(0), o = Drawing.Color.Orange
        ' Only the timed-fee combination with 单位 计时中 is painted orange; 杯 is not.
        x("大类") = "初始费用" : x("小类") = "计费" : x("单位") = "计时中"
        Assert.Equal(o, Draw("销售记录", 0, "单位").CellStyle.BackColor)
        x("单位") = "杯"
        Assert.NotEqual(o, Draw("销售记录", 0, "单位").CellStyle.BackColor)
        For Each k In {"G1-a-b-c-8", "G2-a-d--9"}
            Dim r = DataTables("商品折扣提成管理").AddNew(), v = k.Split("-"c)
            r("编码") = v(0) : r("大类") = v(1) : r("小类") = v(2) : r("单位") = v(3) : r("单价") = v(4)
        Next
        ' Only G1 is listed; G2 has an empty 单位. Each list entry keeps all five parts, price
        ' included.
        OnCell(s, "OnCellClick", 0, "物品编码")
        Assert.Equal("G1-a-b-c-8", s.Cols("物品编码").ComboList)
    End Sub

    <Fact>
    Public Sub LayoutsAreSavedAndRestored()
        OpenProject()
        Dim g = Tables("零售物品").Grids(0), d = DataTables("表设置")
        g.Columns("手机号码").DisplayIndex = 0 ' drag to the front (Mono keeps hidden _Identify first)
        ' The layout is stored in the 表设置 row for 用户名 系统 and this table as
        ' "name-displayindex-width|" pieces.
        Assert.Contains("|手机号码-1-100|记录码-2-100|", d.SQLFind("用户名='系统' and 表名='零售物品'")("设置"))
        g.Columns("记录码").Width = 150
        ' Changing the width rewrites the same row, so 表设置 still holds a single saved row.
        Assert.Equal("_Identify-0-100|手机号码-1-100|记录码-2-150|客户名称-3-100|", d.SQLFind("")("设置"))
        Assert.Equal(1, SavedRows("表设置"))
        SelectTab("财务记录")
        Assert.Equal("财务记录", Vars("dqb"))
        ' Reopening the project restores the stored order and width from 表设置.
        Assert.True(Host.Open(Path.Combine(Root, "Project.xml")))
        g = Tables("零售物品").Grids(0)
        Assert.Equal({1, 2, 150}, {g.Columns("手机号码").DisplayIndex, g.Columns("记录码").DisplayIndex, g.Columns("记录码").Width})
    End Sub

    <Fact>
    Public Sub NewFileInTheProjectFolderIsReported()
        OpenProject()
        ' The new file must show up in Output as "fullpath  name". DoEvents lets the UI-thread
        ' work run while polling for up to 10 s, and Finally removes the file whatever the
        ' outcome.
        Dim n = Path.GetRandomFileName(), f = Path.Combine(Root, n), w = Stopwatch.StartNew()
        Try
            File.WriteAllText(f, "")
            While Not Output.Contains(f & "  " & n) AndAlso w.ElapsedMilliseconds < 10000
                Application.DoEvents()
            End While
            Assert.Contains(f & "  " & n, Output)
        Finally
            File.Delete(f)
        End Try
    End Sub
End Class
