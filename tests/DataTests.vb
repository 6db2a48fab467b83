Imports System.IO
Imports Foxtable

Public Class DataTests
    ''' <summary>
    ''' The trailing bar lets callers append further column names directly after the three key
    ''' columns.
    ''' </summary>
    Const K = "大类|小类|单位|"

    ''' <summary>
    ''' Assigns v(0) to the first listed column, v(1) to the second and so on; extra column names
    ''' are ignored, but more values than names would index past the split array. The row is
    ''' returned so calls can be chained or passed on.
    ''' </summary>
    Private Shared Function S(r As Object, cols$, ParamArray v() As Object) As Object
        Dim c = cols.Split("|"c)
        For i = 0 To v.Length - 1
            r(c(i)) = v(i)
        Next
        Return r
    End Function

    Private Shared Function Add(t$, cols$, ParamArray v() As Object) As Row
        Return S(Tables(t).AddNew(), cols, v)
    End Function

    ''' <summary>
    ''' Joins the listed columns' values with single spaces; a null value contributes empty text,
    ''' which is why some expected strings contain double spaces.
    ''' </summary>
    Private Shared Function V(r As Object, cols$) As String
        Return String.Join(" ", cols.Split("|"c).Select(Function(c) r(c)))
    End Function

    ''' <summary>
    ''' Reads the stock quantity from the first warehouse row whose category matches.
    ''' </summary>
    Private Shared Function Kc(d$) As Double
        Return DataTables("仓库管理").SQLFind("大类='" & d & "'")("数量")
    End Function

    Private Shared Sub Gold()
        Add("客户级别管理", "级别|最小|最大", "金卡", 1000, 5000)
    End Sub

    <Fact>
    Public Sub PurchasePriceFromNewestPurchase()
        OpenProject()
        Add("进货管理", K & "进货价", "茶", "红茶", "斤", 10).Save()
        Add("进货管理", K & "进货价", "茶", "红茶", "斤", 12.5).Save()
        Dim r = Add("进货管理", "数量|" & K, 4, "茶", "红茶", "斤")
        ' The newest purchase price, 12.5, is used rather than 10, and the amount is 4 × 12.5 =
        ' 50; after the quantity changes, 2 × 12.5 = 25.
        Assert.Equal("12.5 50", V(r, "进货价|金额"))
        r("数量") = 2
        Assert.Equal(25.0, r("金额"))
    End Sub

    <Fact>
    Public Sub PurchaseSecondSaveRecordsPriceAndStock()
        OpenProject()
        Dim r = Add("进货管理", K & "进货价|数量", "茶", "红茶", "斤", 12, 4)
        r.Save()
        ' The first save is expected to write nothing to either the discount table or the stock
        ' table.
        Assert.Equal(0, SavedRows("折扣提成管理") + SavedRows("仓库管理"))
        r("数量") = 5
        r.Save()
        Dim z = DataTables("折扣提成管理").SQLFind("大类='茶'")
        ' Stock shows 1, the difference between the saved quantities 5 and 4.
        Assert.Equal("红茶 斤 12 1", V(z, "小类|单位|最后一次进货价") & " " & Kc("茶"))
        r("进货价") = 13
        r.Save()
        Assert.Equal("1 13 1", SavedRows("折扣提成管理") & " " & z("最后一次进货价") & " " & Kc("茶"))
        r.Delete()
        r.Save()
        ' Deleting the purchase leaves stock at 1 − 5 = −4.
        Assert.Equal(-4.0, Kc("茶"))
    End Sub

    <Fact>
    Public Sub ReturnsNegativeAndCappedBySold()
        OpenProject()
        Vars("xskg") = True
        Dim s = Add("销售记录", "数量", 5)
        s.Save()
        Dim r = Add("销售记录", "键|销售价|折扣|茶师提成|进货价|退货数量", s("_Identify"), 20, 10, 5, 8, 3)
        ' A return of 3 gives 数量 −3 and 总金额 −3 × 20 = −60; a 10 discount takes it to −54, and the
        ' profit is −54 − (−3) − (−3 × 8) = −27.
        Assert.Equal("-3 -60 -54 -3 -27", V(r, "数量|总金额|实收金额|提成金额|利润"))
        r.Save()
        r = Add("销售记录", "键|退货数量", s("_Identify"), 3)
        ' Only 5 − 3 = 2 units remain returnable, so a second return of 3 is rejected with this
        ' message and the field is left empty, while 2 is then accepted.
        Assert.Equal({"当前退货数量大于 可退货数量:请检查!" & vbCrLf & "销售数量: 5" & vbCrLf & "已退数量: 3" & vbCrLf & "当前退货数量:3"}, Messages)
        Assert.True(r.IsNull("退货数量"))
        r("退货数量") = 2
        Assert.Equal(-2.0, r("数量"))
    End Sub

    <Fact>
    Public Sub SaleDefaultsAndFillsUnlessXskg()
        OpenProject()
        Add("进货管理", K & "进货价", "茶", "红茶", "斤", 30).Save()
        Add("仓库管理", K & "仓库位置", "茶", "红茶", "斤", "A1").Save()
        Add("折扣提成管理", "销售价|客户折扣_普通|茶师提成_初级|" & K, 100, 10, 5, "茶", "红茶", "斤")
        Add("员工管理", "姓名|员工类型|级别", "小王", "茶师", "初级")
        Add("客户管理", "姓名|手机号码", "张三", "139")
        Dim r = Tables("销售记录").AddNew()
        ' The defaults must not make the new row count as edited, so its state stays Unchanged.
        Assert.Equal("1 会员卡 1 Unchanged", V(r, "数量|结算类型|内部键") & " " & r.DataRow.RowState.ToString())
        S(r, "客户名称|茶师|数量|" & K, "张三", "小王", 2, "茶", "红茶", "斤")
        ' Amount 2 × 100 = 200, received 200 less a 10 discount = 180, commission 2 × 5 = 10, and
        ' profit 180 − 10 − 2 × 30 = 110.
        Assert.Equal("普通 30 A1 100 10 5 200 180 10 110", V(r, "客户级别|进货价|仓库位置|销售价|折扣|茶师提成|总金额|实收金额|提成金额|利润"))
        S(r, "客户级别|手机号码", "", "139")
        Assert.Equal("普通", r("客户级别"))
        Vars("xskg") = True
        r = S(Tables("销售记录").AddNew(), "客户名称|" & K, "张三", "茶", "红茶", "斤")
        ' With xskg set, lookups are skipped: level and location stay empty and prices stay 0,
        ' while the internal key still advances to 2.
        Assert.Equal("2  0  0 0", V(r, "内部键|客户级别|进货价|仓库位置|折扣|茶师提成"))
    End Sub

    <Fact>
    Public Sub SavedSalesTakeStock()
        OpenProject()
        Dim r = Add("销售记录", "大类", "茶")
        r.Save()
        ' A sale that has only a category is expected to create no stock row.
        Assert.Equal(0, SavedRows("仓库管理"))
        S(r, "小类|单位|数量", "红茶", "斤", 3).Save()
        Assert.Equal(-3.0, Kc("茶"))
        r("数量") = 5
        r.Save()
        Assert.Equal(-5.0, Kc("茶"))
        r("大类") = "花茶"
        r.Save()
        ' Changing the category moves the whole −5 from 茶 to 花茶.
        Assert.Equal("0 -5", Kc("茶") & " " & Kc("花茶"))
        Add("销售记录", K & "数量", "初始费用", "计费", "计时中", 2).Save()
        ' The 初始费用 sale adds no stock row, so only the 茶 and 花茶 rows exist.
        Assert.Equal(2, SavedRows("仓库管理"))
    End Sub

    <Fact>
    Public Sub FinanceAmountAndIncomeByDefault()
        OpenProject()
        Dim r = Add("财务记录", "单价|数量", 3, 4)
        Assert.Equal(12.0, r("金额"))
        r.Save()
        Add("财务记录", "收支", "x").Save()
        Add("财务记录", "收支", "支出").Save()
        ' The blank entry and the unrecognised value "x" both end up as 收入.
        Assert.Equal(2, SavedRows("财务记录", "收支='收入'"))
        Assert.Equal(1, SavedRows("财务记录", "收支='支出'"))
    End Sub

    <Fact>
    Public Sub DiscountItemsStayUnique()
        OpenProject()
        Dim f = Add("折扣提成管理", K, "茶", "红茶", "斤")
        Dim r = Add("折扣提成管理", K, "茶", "红茶", "两")
        r("单位") = "斤"
        Assert.Equal("已存在:    茶\红茶\斤", Messages.Single())
        ' The duplicate key is refused and the earlier unit is restored.
        Assert.Equal("两", r("单位"))
        r("单位") = "克"
        f("单位") = "罐"
        ' Save is never called on these two rows, yet the assertion expects both edits to be
        ' stored.
        Assert.Equal(2, SavedRows("折扣提成管理", "单位 in ('克','罐')"))
    End Sub

    <Fact>
    Public Sub CustomersUniqueAndLevelByTopUps()
        OpenProject()
        Gold()
        Dim c = Add("客户管理", "姓名|手机号码", "张三", "139")
        Assert.Equal("普通 0 0 0", V(c, "级别|剩余金额|总充值金额|总消费金额"))
        c.Save()
        Dim d = Add("客户管理", "手机号码|姓名", "139", "张三")
        Assert.Equal({"139     已存在这个手机号码:   139  ! ", "张三     已存在这个姓名:   张三  ! "}, Messages)
        ' Both duplicate fields are cleared, so the join of two empty values is a single space.
        Assert.Equal(" ", V(d, "手机号码|姓名"))
        ' With the gold band at 1000–5000, a top-up total of 1000 gives 金卡, 999 gives 普通, and 9000
        ' is still expected to give 金卡.
        Assert.Equal("金卡 普通 金卡", String.Join(" ", {1000, 999, 9000}.Select(Function(x) S(c, "总充值金额", x)("级别"))))
        Assert.Equal("金卡", DataTables("客户管理").SQLFind("姓名='张三'")("级别"))
        For Each b In Tables("客户级别管理").Rows.ToList()
            b.Delete()
            b.Save()
        Next
        ' Once every level row is deleted, the existing level is kept rather than reset.
        Assert.Equal("金卡", S(c, "总充值金额", 50)("级别"))
    End Sub

    <Fact>
    Public Sub RetailNameFillsPhone()
        OpenProject()
        Add("客户管理", "姓名|手机号码", "张三", "139").Save()
        Assert.Equal("139", Add("零售物品", "客户名称", "张三")("手机号码"))
    End Sub

    <Fact>
    Public Sub StockFunctionForPurchasesAndSales()
        OpenProject()
        Dim p = Add("进货管理", K & "数量", "茶", "红茶", "斤", 4)
        Functions.Execute("库存更新", p)
        ' The function updates stock but leaves the purchase row itself Unchanged.
        Assert.Equal("4 Unchanged", Kc("茶") & " " & p.DataRow.RowState.ToString())
        p("数量") = 6
        Functions.Execute("库存更新", p)
        Assert.Equal(8.0, Kc("茶")) ' +2 here, +2 by 002's save of the edited row
        ' A call with no pending difference returns this text instead of updating stock.
        Assert.Equal("一样,不用保存操作", Functions.Execute("库存更新", p))
        p("大类") = "花茶"
        Functions.Execute("库存更新", p)
        ' The move takes 12 from 茶 (8 − 12 = −4) and adds 12 to 花茶.
        Assert.Equal("-4 12", Kc("茶") & " " & Kc("花茶"))
        Dim s = Add("销售记录", K & "数量", "初始费用", "红茶", "斤", 3)
        s.Save()
        s("大类") = "茶"
        s("数量") = 5
        Functions.Execute("库存更新", s)
        ' The sale row is left Modified, so the function does not save sales rows; 茶 goes from −4
        ' to −4 − 5 = −9.
        Assert.Equal("-9 3 Modified", Kc("茶") & " " & Kc("初始费用") & " " & s.DataRow.RowState.ToString())
    End Sub

    <Fact>
    Public Sub BalanceFromTopUpsAndSales()
        OpenProject()
        Gold()
        Dim c = Add("客户管理", "姓名|手机号码", "张三", "139")
        c.Save()
        Add("充值记录", "手机号码|金额", "139", 1000).Save()
        Add("充值记录", "手机号码|金额", "139", 500).Save()
        Add("销售记录", "手机号码|实收金额", "139", 300).Save()
        Add("销售记录", "手机号码|实收金额", "139", -50).Save()
        Functions.Execute("客户金额更新", "139")
        ' Total top-up is 1000 + 500 = 1500, balance 1500 − 300 = 1200, and spending 300 + (−50) =
        ' 250.
        Assert.Equal("1500 1200 250 金卡", V(DataTables("客户管理").SQLFind("手机号码='139'"), "总充值金额|剩余金额|总消费金额|级别"))
        Functions.Execute("客户金额更新", "138")
        ' An unknown phone number must not add a customer row, so the product stays 1 × 1.
        Assert.Equal(1, SavedRows("客户管理") * DataTables("客户管理").DataRows.Count)
    End Sub

    <Fact>
    Public Sub XgjgAddsAndDropsDiscountColumns()
        OpenProject()
        Gold()
        Functions.Execute("xgjg")
        DataTables.Load("折扣提成管理")
        ' xgjg adds one Double discount column for each customer level.
        Assert.Equal(GetType(Double), DataTables("折扣提成管理").DataCols("客户折扣_金卡").Column.DataType)
        Dim g = DataTables("客户级别管理").Find("级别='金卡'")
        g.Delete()
        g.Save()
        Functions.Execute("xgjg")
        DataTables.Load("折扣提成管理")
        ' After the gold level is deleted, its column is dropped and only the 普通 column remains.
        Assert.Equal({False, True}, {"金卡", "普通"}.Select(Function(x) DataTables("折扣提成管理").DataCols.Contains("客户折扣_" & x)))
    End Sub

    <Fact>
    Public Sub ImportAddsDb2RowsEachTime()
        Dim f = Path.Combine(OpenProject(), "d", "茶室管理数据文件")
        Add("充值记录", "手机号码|金额", "139", 100).Save()
        Add("充值记录", "手机号码|金额", "138", 200).Save()
        File.Copy(Path.Combine(f, "茶室管理数据库.mdb"), Path.Combine(f, "db2.mdb"))
        ' Each import appends both rows from db2 again, so the count goes 2 → 4 → 6.
        For Each x In {4, 6}
            Functions.Execute("导入", "充值记录")
            Assert.Equal(x, SavedRows("充值记录"))
        Next
        ' Three copies of 100 + 200 give 900, and every imported row receives its own identifier.
        Assert.Equal(900.0, DataTables("充值记录").SQLCompute("sum(金额)"))
        Assert.Equal(6, DataTables("充值记录").DataRows.Select(Function(x) x("_Identify")).Distinct().Count())
    End Sub
End Class
