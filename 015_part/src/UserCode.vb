' Event handlers for a sales table: they draw cells, keep warehouse stock in step with saved rows,
' number new rows, fill a drop-down list, and fill in prices, discounts, commissions and totals as
' columns change. Option Compare Text makes the string tests with = and > ignore case. Every
' filter is built through SqlText, which is called before any value is placed in a quoted literal.
' When Vars("xskg") is true, DataColChanged does nothing at all. Its total, net and profit steps
' each depend on the column just changed, so they form a chain when writing a column raises the
' event again.
Option Compare Text
Imports Foxtable

Module UserCode

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted filter literal, so a'b
    ''' becomes a''b; v &amp; "" turns Nothing into an empty string first.
    ''' </summary>
    Function SqlText(ByVal v As Object) As String
        Return Replace(v & "", "'", "''")
    End Function

    ''' <summary>
    ''' The 计时中 style marks 单位 cells of timed 初始费用 charge rows that are still running; percentage
    ''' columns get "%" only when the value is present and above zero, so 15 shows as 15% while 0
    ''' and blanks stay plain.
    ''' </summary>
    Sub DrawCell(ByVal e As Foxtable.DrawCellEventArgs)
        Select Case e.Col.Name
            Case "单位"
                If e.Row.Item("大类") = "初始费用" AndAlso e.Row.Item("小类") = "计费" AndAlso e.Row.Item("单位") = "计时中" Then
                    e.Style = "计时中"
                End If
            Case "折扣", "茶师提成"
                If Not e.Row.IsNull(e.Col.Name) AndAlso e.Text > 0 Then
                    e.Text = e.Text & "%"
                End If
        End Select
    End Sub

    ''' <summary>
    ''' For an edited row, the originally saved quantity is first given back to the stock row with
    ''' the original 大类/小类/单位. Then the current quantity is taken from the stock row with the
    ''' current keys. Example: a row holding 3 of item A is changed to 5 of A, so A gets +3 then -5,
    ''' a net -2. If it is changed to 5 of B instead, A gets +3 and B gets -5. New rows skip the
    ''' give-back step.
    ''' </summary>
    Sub BeforeSaveDataRow(ByVal e As Foxtable.DataRowEventArgs)
        If e.DataRow.Item("大类") = "初始费用" Then
            Return
        End If
        Dim r As DataRow = e.DataRow
        If r.RowState <> Foxtable.DataRowState.Added Then
            Dim RowoldDL, RowOldXL, RowOldDW As String
            Dim RowOldShl As Integer
            '取出结果原值
            RowoldDL = r.OriginalValue("大类")
            RowOldXL = r.OriginalValue("小类")
            RowOldDW = r.OriginalValue("单位")
            ' A null original quantity counts as 0, so nothing is given back.
            RowOldShl = IIf(r.OriginalIsNull("数量"), 0, r.OriginalValue("数量"))
            Dim Rowold As String = "大类='" & SqlText(RowoldDL) & "' And 小类='" & SqlText(RowOldXL) & "' And 单位='" & SqlText(RowOldDW) & "'"
            ' SQLFind reads the database row; after saving it, the copy already loaded in the
            ' table is reloaded so it shows the saved value.
            Dim kc_r As DataRow = DataTables("仓库管理").SQLFind(Rowold)
            If kc_r IsNot Nothing Then
                kc_r.Item("数量") = kc_r.Item("数量") + RowOldShl
                kc_r.Save()
                Dim F As DataRow = DataTables("仓库管理").Find(Rowold)
                If F IsNot Nothing Then
                    F.Load(True)
                End If
            Else
                ' A missing stock row is created only when all three keys are non-empty, and it
                ' starts at the quantity given back.
                If RowoldDL > "" AndAlso RowOldXL > "" AndAlso RowOldDW > "" Then
                    kc_r = DataTables("仓库管理").AddNew()
                    kc_r.Item("大类") = RowoldDL
                    kc_r.Item("小类") = RowOldXL
                    kc_r.Item("单位") = RowOldDW
                    kc_r.Item("数量") = RowOldShl
                    kc_r.Save()
                End If
            End If
        End If
        Dim NewDL As String = r.Item("大类")
        Dim NewXl As String = r.Item("小类")
        Dim NewDW As String = r.Item("单位")
        Dim NewSl As Integer = r.Item("数量")
        Dim NewRow As String = "大类='" & SqlText(NewDL) & "' And 小类='" & SqlText(NewXl) & "' And 单位='" & SqlText(NewDW) & "'"
        Dim kc_r_new As DataRow = DataTables("仓库管理").SQLFind(NewRow)
        If kc_r_new IsNot Nothing Then
            kc_r_new.Item("数量") = kc_r_new.Item("数量") - NewSl
            kc_r_new.Save()
            Dim F As DataRow = DataTables("仓库管理").Find(NewRow)
            If F IsNot Nothing Then
                F.Load(True)
            End If
        Else
            ' An item sold with no stock row starts negative, so selling 4 creates a row holding
            ' -4.
            If NewDL > "" AndAlso NewXl > "" AndAlso NewDW > "" Then
                kc_r_new = DataTables("仓库管理").AddNew()
                kc_r_new.Item("大类") = NewDL
                kc_r_new.Item("小类") = NewXl
                kc_r_new.Item("单位") = NewDW
                kc_r_new.Item("数量") = -NewSl
                kc_r_new.Save()
            End If
        End If
    End Sub
    ''' <summary>
    ''' New rows default to 会员卡 and take 内部键 one above the database maximum. On an empty table the
    ''' maximum is Nothing, so the first key is 1. The row is saved at once.
    ''' </summary>
    Sub DataRowAdded(e As Foxtable.DataRowEventArgs)
        e.DataRow.Item("结算类型") = "会员卡"
        Dim N = e.DataTable.SQLCompute("max(内部键)")
        If N = Nothing Then
            N = 0
        End If
        e.DataRow.Item("内部键") = N + 1
        e.DataRow.Save()
    End Sub

    Sub Click(e As Foxtable.RowColEventArgs)
        Select Case e.Col.Name
            Case "物品编码"
                ' Only rows with a non-empty 单位 are listed. Each entry joins five values with "-",
                ' such as A1-x-y-z-10, and the entries are separated by "|".
                Dim p = DataTables("商品折扣提成管理").GetValues("编码|大类|小类|单位|单价", "单位>''")
                Dim str As New List(Of String)
                For Each s In p
                    str.Add(String.Join("-", s))
                Next
                e.Col.ComboList = String.Join("|", str.ToArray)
        End Select
    End Sub

    Sub DataColChanged(ByVal e As Foxtable.DataColEventArgs)
        If Vars("xskg") Then

            Return
        Else
            Dim DL As String, XL As String, DW As String
            Dim Row As DataRow
            Select Case e.DataCol.Name
                Case "大类", "小类", "单位", "客户名称", "茶师"
                    DL = e.DataRow.Item("大类")
                    XL = e.DataRow.Item("小类")
                    DW = e.DataRow.Item("单位")
                    If DL > "" AndAlso XL > "" AndAlso DW > "" Then
                        Select Case e.DataCol.Name
                            ' The purchase price and warehouse location are refreshed only when a
                            ' key column changes, not when the customer or tea master changes.
                            Case "大类", "小类", "单位"
                                '获取进货价
                                Row = DataTables("进货管理").SQLFind("大类='" & SqlText(DL) & "' and 小类='" & SqlText(XL) & "' and 单位='" & SqlText(DW) & "'")
                                If Row IsNot Nothing Then
                                    e.DataRow.Item("进货价") = Row.Item("进货价")
                                End If
                                '输出仓库位置
                                Row = DataTables("仓库管理").SQLFind("大类='" & SqlText(DL) & "' and 小类='" & SqlText(XL) & "' and 单位='" & SqlText(DW) & "'")
                                If Row IsNot Nothing Then
                                    e.DataRow.Item("仓库位置") = Row.Item("仓库位置")
                                End If

                        End Select
                    End If

                    If e.DataCol.Name = "客户名称" Then
                        Row = DataTables("客户管理").Find("姓名='" & SqlText(e.DataRow.Item("客户名称")) & "'")
                        If Row IsNot Nothing Then
                            e.DataRow.Item("客户级别") = Row.Item("级别")
                        End If
                    End If
                    If DL > "" AndAlso XL > "" AndAlso DW > "" Then
                        Dim CSjibie As String = ""
                        Row = DataTables("员工管理").Find("姓名='" & SqlText(e.DataRow.Item("茶师")) & "' and 员工类型='茶师'")
                        If Row IsNot Nothing Then
                            CSjibie = Row.Item("级别")
                        End If
                        Dim Rowkg As DataRow = DataTables("折扣提成管理").SQLFind("大类='" & SqlText(DL) & "' And 小类='" & SqlText(XL) & "' and 单位='" & SqlText(DW) & "'")
                        ' The discount column is picked by customer level, so level 1 reads
                        ' 客户折扣_1. If that column does not exist, only the sale price is copied.
                        If Rowkg IsNot Nothing AndAlso DataTables("折扣提成管理").DataCols.Contains("客户折扣_" & e.DataRow.Item("客户级别")) Then
                            e.DataRow.Item("销售价") = Rowkg.Item("销售价")
                            e.DataRow.Item("折扣") = Rowkg.Item("客户折扣_" & e.DataRow.Item("客户级别"))
                        ElseIf Rowkg IsNot Nothing AndAlso DataTables("折扣提成管理").DataCols.Contains("客户折扣_" & e.DataRow.Item("客户级别")) = False Then
                            e.DataRow.Item("销售价") = Rowkg.Item("销售价")

                        End If

                        ' When no tea master matches, CSjibie stays empty and the column name is
                        ' just the bare prefix.
                        If Rowkg IsNot Nothing AndAlso DataTables("折扣提成管理").DataCols.Contains("茶师提成_" & CSjibie) Then
                            e.DataRow.Item("茶师提成") = Rowkg.Item("茶师提成_" & CSjibie)
                        End If
                    End If
                Case "手机号码"
                    ' A phone match updates only the customer level; the discount is not looked up
                    ' again here.
                    Row = DataTables("客户管理").Find("手机号码='" & SqlText(e.DataRow.Item("手机号码")) & "'")
                    If Row IsNot Nothing Then
                        e.DataRow.Item("客户级别") = Row.Item("级别")
                    End If
            End Select
            ' Example: price 50 × quantity 2 gives total 100; a discount of 10 gives net 90; a
            ' commission of 5 gives 5; with a purchase price of 20, profit is 90 − 5 − 40 = 45.
            If e.DataCol.Name = "销售价" OrElse e.DataCol.Name = "数量" Then
                e.DataRow.Item("总金额") = e.DataRow.Item("销售价") * e.DataRow.Item("数量")
            End If
            If e.DataCol.Name = "总金额" OrElse e.DataCol.Name = "折扣" Then
                e.DataRow.Item("实收金额") = e.DataRow.Item("总金额") - (e.DataRow.Item("总金额") * e.DataRow.Item("折扣") / 100)
            End If
            If e.DataCol.Name = "茶师提成" OrElse e.DataCol.Name = "实收金额" Then
                e.DataRow.Item("提成金额") = e.DataRow.Item("总金额") * e.DataRow.Item("茶师提成") / 100
                ' The commission is taken from the gross total, not the net, and the purchase cost
                ' is scaled by quantity.
                e.DataRow.Item("利润") = e.DataRow.Item("实收金额") - (e.DataRow.Item("总金额") * e.DataRow.Item("茶师提成") / 100) - (e.DataRow.Item("进货价") * e.DataRow.Item("数量"))
            End If
        End If

    End Sub
End Module
