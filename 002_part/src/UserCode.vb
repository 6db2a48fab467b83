' Keeps a purchase table's amounts and prices consistent and carries saved purchase rows into a
' discount table and an inventory table. Edits to columns recompute 金额 or copy 进货价 from the newest
' backend row with the same 大类, 小类 and 单位. When an existing row is saved, its price goes into
' 折扣提成管理. 仓库管理 stock is then adjusted: the original quantity is taken off under the original key
' and the current quantity is added under the current key.
Option Compare Text
Imports Foxtable

'==========================================
'此处可以输入整体代码
'==========================================
Public Module UserCode

    Sub DataColChanged(ByVal e As Foxtable.DataColEventArgs)
        '注意，更改单元格数值可能会触发事件形成递归，导致死循环
        Select Case e.DataCol.Name
            ' Any change to price or quantity recomputes 金额, e.g. 进货价 12.5 × 数量 4 gives 50.
            Case "进货价", "数量"
                e.DataRow.Item("金额") = e.DataRow.Item("进货价") * e.DataRow.Item("数量")
            Case "大类", "小类", "单位"

                Dim dr As Foxtable.DataRow
                ' Quotes are doubled and nulls become empty strings through & "". Sorting
                ' [_identify] descending makes the most recently added match supply the price.
                dr = e.DataTable.SQLFind("大类='" & Replace(e.DataRow.Item("大类") & "", "'", "''") & "' and 小类='" & Replace(e.DataRow.Item("小类") & "", "'", "''") & "' and 单位='" & Replace(e.DataRow.Item("单位") & "", "'", "''") & "'", "[_identify] desc", 0)
                If Not dr Is Nothing Then
                    ' This assignment re-enters DataColChanged under the 进货价 case, which then
                    ' recomputes 金额.
                    e.DataRow.Item("进货价") = dr.Item("进货价")
                End If
        End Select
    End Sub

    Sub BeforeSaveDataRow(ByVal e As Foxtable.DataRowEventArgs)
        '保存新建的行时，不处理任何操作，点新建时，自动会加1个
        If e.DataRow.RowState = Foxtable.DataRowState.Added Then
            ' Added rows update neither the price record nor stock.
            Exit Sub
        End If
        Output.Show(e.DataRow.RowState & "  " & (e.DataRow.RowState = Foxtable.DataRowState.Deleted))


        If Not e.DataRow.IsNull("大类") AndAlso Not e.DataRow.IsNull("小类") AndAlso Not e.DataRow.IsNull("单位") Then

            Dim dr2 As Foxtable.DataRow
            Dim lb2, xl2, dw2 As String
            lb2 = e.DataRow.Item("大类")
            xl2 = e.DataRow.Item("小类")
            dw2 = e.DataRow.Item("单位")

            ' Find searches only loaded rows; a missing combination gets a new row before the
            ' price is saved.
            dr2 = DataTables("折扣提成管理").Find("大类='" & Replace(lb2, "'", "''") & "' and 小类='" & Replace(xl2, "'", "''") & "' and 单位='" & Replace(dw2, "'", "''") & "'", "", 0)

            If dr2 Is Nothing Then
                dr2 = DataTables("折扣提成管理").AddNew(1)
                dr2.Item("大类") = lb2
                dr2.Item("小类") = xl2
                dr2.Item("单位") = dw2
            End If
            dr2.Item("最后一次进货价") = e.DataRow.Item("进货价")
            dr2.Save()

        End If


        Dim dr As Foxtable.DataRow
        Dim Lb, Xl, Dw As String
        Dim Sl As Integer
        Dim kcdr As Foxtable.DataRow
        dr = e.DataRow
        ' Example: original 数量 5 changed to 8 takes stock 100 to 95 here, then to 103 below, a net
        ' +3.
        If dr.RowState = Foxtable.DataRowState.Modified OrElse dr.RowState = Foxtable.DataRowState.Deleted Then

            Dim Oldlb, Oldxl, Olddw As String
            Dim Oldsl As Integer
            Oldlb = dr.OriginalValue("大类")
            Oldxl = dr.OriginalValue("小类")
            Olddw = dr.OriginalValue("单位")
            Oldsl = dr.OriginalValue("数量")
            Dim Oldkey As String
            Oldkey = "大类='" & Replace(Oldlb, "'", "''") & "' And 小类='" & Replace(Oldxl, "'", "''") & "' And 单位='" & Replace(Olddw, "'", "''") & "'"
            kcdr = DataTables("仓库管理").SQLFind(Oldkey, "", 0)
            If Not kcdr Is Nothing Then
                kcdr.Item("数量") = kcdr.Item("数量") - Oldsl
                kcdr.Save()
                ' After the backend row is saved, any loaded copy is reloaded to show the new 数量.
                kcdr = DataTables("仓库管理").Find(Oldkey, "", 0)
                If Not kcdr Is Nothing Then
                    kcdr.Load(True)
                End If
            Else
                ' If no stock row exists, one is created holding the negated quantity.
                kcdr = DataTables("仓库管理").AddNew(1)
                kcdr.Item("大类") = Oldlb
                kcdr.Item("小类") = Oldxl
                kcdr.Item("单位") = Olddw
                kcdr.Item("数量") = -Oldsl
                kcdr.Save()
            End If

        End If

        If dr.RowState = Foxtable.DataRowState.Deleted Then
            ' A deleted row only has its original quantity removed.
            Exit Sub
        End If

        Lb = dr.Item("大类")
        Xl = dr.Item("小类")
        Dw = dr.Item("单位")
        Sl = dr.Item("数量")

        Dim Key As String
        Key = "大类='" & Replace(Lb, "'", "''") & "' And 小类='" & Replace(Xl, "'", "''") & "' And 单位='" & Replace(Dw, "'", "''") & "'"

        kcdr = DataTables("仓库管理").SQLFind(Key, "", 0)
        If Not kcdr Is Nothing Then
            kcdr.Item("数量") = kcdr.Item("数量") + Sl
            kcdr.Save()
            kcdr = DataTables("仓库管理").Find(Key, "", 0)
            If Not kcdr Is Nothing Then
                kcdr.Load(True)
            End If
        Else
            kcdr = DataTables("仓库管理").AddNew(1)
            kcdr.Item("大类") = Lb
            kcdr.Item("小类") = Xl
            kcdr.Item("单位") = Dw
            kcdr.Item("数量") = Sl
            kcdr.Save()
        End If
    End Sub

    Sub PrepareEdit(ByVal e As Foxtable.RowColEventArgs)

    End Sub

    Sub DoubleClick(ByVal e As Foxtable.RowColEventArgs)

    End Sub

End Module
