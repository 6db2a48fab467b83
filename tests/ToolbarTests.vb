Imports System.IO
Imports Foxtable

Public Class ToolbarTests
    ''' <summary>
    ''' Selects exactly the given rows on the table's last grid. It then answers Yes ahead of the 删除
    ''' confirmation.
    ''' </summary>
    Private Shared Sub Del(f As String, t As String, ParamArray rows() As Integer)
        Dim g = Tables(t).Grids.Last()
        g.ClearSelection()
        For Each i In rows
            g.Rows(i).Selected = True
        Next
        Answer(DialogResult.Yes)
        ClickItem(f, "删除")
    End Sub

    Private Shared Function Items(f As String) As List(Of ToolStripItem)
        Return Forms(f).Strips("工具栏1").Base.Items.Cast(Of ToolStripItem).ToList()
    End Function

    <Fact>
    Public Sub OpeningAFormBuildsItsToolbarFromItsRows()
        OpenProject()
        Dim k = DataTables("窗口按键设置").AddNew()
        k("窗口名") = "仓库管理" : k("按键名") = "123" : k("标题") = "空" : k("图标") = "i"
        k.Save()
        ' Icons are written into Images before the form opens, so the toolbar can load them.
        ' Afterwards they are deleted, and the folder is removed only when nothing else is in it.
        Dim img = Path.Combine(Root, "Images"), fs = {Path.Combine(img, "i.ico"), Path.Combine(img, "保存数据.ico")}
        Directory.CreateDirectory(img)
        Call New Drawing.Bitmap(32, 32).Save(fs(0))
        Call New Drawing.Bitmap(24, 24).Save(fs(1))
        Forms("仓库管理").Open()
        For Each f In fs : File.Delete(f) : Next
        If Not Directory.EnumerateFileSystemEntries(img).Any() Then Directory.Delete(img)
        Dim s = Items("仓库管理")
        ' Separators have empty names, and captions are padded with a space on each side. The
        ' image widths are 16, 24 and 32, and the 24 and 32 match the written files.
        Assert.Equal({"删除", "", "保存数据", "", "123"}, s.Select(Function(i) i.Name))
        Assert.Equal({" 删除 ", " 保存数据 ", " 空 "}, s.Where(Function(i) i.Name > "").Select(Function(i) i.Text))
        Assert.IsType(Of ToolStripSeparator)(s(3))
        Assert.Equal({16, 24, 32}, {s(0), s(2), s(4)}.Select(Function(i) i.Image.Width))
        Assert.True(s(0).Enabled)
        Assert.False(s(4).Enabled)
        ' All settings rows are removed and the toolbar is rebuilt through 工具栏生成, yet it still has
        ' five items.
        For Each r In DataTables("窗口按键设置").DataRows : r.Delete() : r.Save() : Next
        Functions.Execute("工具栏生成", Forms("仓库管理"))
        Assert.Equal(5, Items("仓库管理").Count)
        Forms("综合工作").Open()
        s = Items("综合工作")
        Assert.False(s(0).Enabled)
        Assert.IsType(Of ToolStripSeparator)(s(1))
        ' 综合工作's first item is disabled and followed by a separator and a drop-down of four period
        ' choices.
        Assert.Equal({"本人本周", "本人本月", "所有人本周", "所有人本月"}, CType(s(2), ToolStripDropDownItem).DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Name))
    End Sub

    <Fact>
    Public Sub PurchaseToolbarChecksSavesAddsAndDeletes()
        OpenProject()
        Forms("进货管理").Open()
        Dim t = Tables("进货管理")
        ClickItem("进货管理", "新增行")
        ' Each save with an empty required column reports that column. Filling the columns in the
        ' order 大类, 小类, 单位, 数量 moves the message on, and nothing is saved until all four are set.
        For Each c In {"大类", "小类", "单位", "数量"}
            ClickItem("进货管理", "保存数据")
            t.Rows(0)(c) = 5
            Assert.Equal(c & " 不能为空,请填写后保存!", Messages.Last)
        Next
        Assert.Equal(0, SavedRows("进货管理"))
        ClickItem("进货管理", "保存数据")
        Assert.Equal(1, SavedRows("进货管理"))
        SelectTab("进货管理")
        ClickItem("进货管理", "新增")
        Assert.Equal(2, t.Rows.Count)
        Assert.True(Forms("进货编辑").Opened)
        ' Deleting both rows also removes the one already saved from the database.
        Del("进货管理", "进货管理", 0, 1)
        Assert.Equal(0, t.Rows.Count)
        Assert.Equal(0, SavedRows("进货管理"))
        Assert.Equal("确定删除行?", Messages.Last)
    End Sub

    <Fact>
    Public Sub StockStaffAndCustomerToolbarsAddDeleteAndSave()
        OpenProject()
        For Each n In {"仓库管理", "员工管理", "客户管理"}
            Forms(n).Open()
            For i = 1 To 3
                ' 仓库管理 is given rows through its data table, and the other forms through their 新增
                ' button.
                If n = "仓库管理" Then DataTables(n).AddNew() Else ClickItem(n, "新增")
            Next
            ClickItem(n, "保存数据")
            Assert.Equal(3, SavedRows(n))
            ' Answering No leaves every row in place. Del then removes rows 1 and 2 with Yes, so
            ' each form asks twice, which gives six confirmations in total.
            Answer(DialogResult.No)
            ClickItem(n, "删除")
            Del(n, n, 1, 2)
            Assert.Equal(1, Tables(n).Rows.Count)
            ' 仓库管理's delete reaches the database at once, while the others keep 3 saved rows until
            ' 保存数据.
            Assert.Equal(If(n = "仓库管理", 1, 3), SavedRows(n))
            ClickItem(n, "保存数据")
            Assert.Equal(1, SavedRows(n))
        Next
        Assert.Equal(6, Messages.Where(Function(m) m = "确定删除行?").Count)
    End Sub

    <Fact>
    Public Sub LevelToolbarSavesAndRebuildsDiscountColumns()
        OpenProject()
        Forms("客户级别管理").Open()
        Dim t = Tables("客户级别管理")
        ClickItem("客户级别管理", "新增")
        t.Rows(1)("级别") = "VIP"
        DataTables("赠送管理").AddNew()
        ' Saving levels also saves 赠送管理 and adds a 客户折扣_ column per level to 折扣提成管理. Deleting the
        ' level and saving again drops that column.
        ClickItem("客户级别管理", "保存数据")
        Assert.Equal(1, SavedRows("赠送管理"))
        Assert.True(Tables("折扣提成管理").Cols.Contains("客户折扣_VIP"))
        Answer(DialogResult.No)
        ClickItem("客户级别管理", "删除")
        Del("客户级别管理", "客户级别管理", 1)
        Assert.Equal(1, t.Rows.Count)
        ClickItem("客户级别管理", "保存数据")
        Assert.Equal(1, SavedRows("客户级别管理"))
        Assert.False(Tables("折扣提成管理").Cols.Contains("客户折扣_VIP"))
    End Sub

    <Fact>
    Public Sub GiftToolbarDeletesGiftsAndSavesBothTables()
        OpenProject()
        For i = 1 To 2
            DataTables("赠送管理").AddNew()("级别") = "普通"
        Next
        DataTables("赠送管理").Save()
        Forms("客户级别赠送管理").Open()
        ' The gift delete is written at once. The next save writes both tables: the template level
        ' plus the new one gives 2.
        Del("客户级别赠送管理", "客户级别赠送管理_table2", 1)
        Assert.Equal(1, SavedRows("赠送管理"))
        Tables("客户级别管理").AddNew()
        DataTables("赠送管理").AddNew()
        ClickItem("客户级别赠送管理", "保存数据")
        Assert.Equal(2, SavedRows("客户级别管理"))
        Assert.Equal(2, SavedRows("赠送管理"))
    End Sub

    <Fact>
    Public Sub FinanceToolbarAddsDeletesCurrentAndSaves()
        OpenProject()
        Forms("财务记录").Open()
        Dim t = Tables("财务记录")
        ClickItem("财务记录", "新增")
        t.Rows(0)("数量") = 1
        ClickItem("财务记录", "新增")
        SelectTab("财务记录")
        ' After SelectTab, 删除 removes the current row (the second, blank one), leaving the row
        ' with 数量 1.
        ClickItem("财务记录", "删除")
        ClickItem("财务记录", "保存数据")
        Assert.Equal(1, SavedRows("财务记录"))
        Assert.Equal(1, DataTables("财务记录").SQLFind("")("数量"))
    End Sub

    <Fact>
    Public Sub TopUpToolbarAddsWithEditorButNeverDeletes()
        OpenProject()
        Forms("充值记录").Open()
        ClickItem("充值记录", "新增")
        Assert.True(Forms("充值编辑").Opened)
        Assert.NotNull(Forms("充值编辑").Controls("金额"))
        ' 删除 is refused with a message and the row stays.
        ClickItem("充值记录", "删除")
        Assert.Equal(1, Tables("充值记录").Rows.Count)
        Assert.Equal("充值记录,不能删除,如果要删除,请用对冲方式!", Messages.Single())
    End Sub
End Class
