' Handles column edits on sales rows: DataColChanging rejects a return quantity above what is
' still returnable, and DataColChanged recomputes derived amounts along the chain quantity or
' price, then total, net received, and commission and profit.
Option Compare Text
Imports Foxtable

Public Module UserCode


    Public Sub DataColChanged(ByVal e As DataColEventArgs)
        Output.Show(CurrentTable.Name)  '在事件触发时，输出当前表名

        If e.DataCol.Name = "退货数量" Then
            Dim intVal As Integer = e.NewValue
            ' A return is stored as negative quantity, so returning 3 sets 数量 to -3.
            e.DataRow("数量") = -intVal
        End If


        If e.DataCol.Name = "销售价" OrElse e.DataCol.Name = "数量" Then
            e.DataRow("总金额") = e.DataRow("销售价") * e.DataRow("数量")
        End If

        If e.DataCol.Name = "总金额" OrElse e.DataCol.Name = "折扣" Then
            ' 折扣 is a percentage: total 200 with discount 10 gives 180.
            e.DataRow("实收金额") = e.DataRow("总金额") - ((e.DataRow("总金额") * e.DataRow("折扣")) / 100)
        End If

        If e.DataCol.Name = "茶师提成" OrElse e.DataCol.Name = "实收金额" Then
            e.DataRow("提成金额") = ((e.DataRow("总金额") * e.DataRow("茶师提成")) / 100)
            ' Net 180, commission 5 on total 200 (10), cost 50×2 (100) gives profit 70.
            e.DataRow("利润") = e.DataRow("实收金额") - ((e.DataRow("总金额") * e.DataRow("茶师提成")) / 100) - (e.DataRow("进货价") * e.DataRow("数量"))
        End If
    End Sub


    Public Sub DataColChanging(ByVal e As DataColEventArgs)
        If e.DataCol.Name = "退货数量" Then

            Dim l_TotalRtnQty As Integer = 0

            ' Looks up the original sale row whose _identify equals this row's 键.
            Dim l_DataRow As DataRow = DataTables("销售记录").SQLFind("[_identify]=" & e.DataRow("键"), "", 0)
            If l_DataRow IsNot Nothing Then
                l_TotalRtnQty = l_TotalRtnQty + l_DataRow("数量")
            End If

            ' Return rows carry negative quantities, so negating their sum gives the amount
            ' already returned.
            Dim l_CurrentRtnQty As Integer = 0 - DataTables("销售记录").SQLCompute("sum(数量)", "键=" & e.DataRow("键"))

            l_TotalRtnQty = l_TotalRtnQty - l_CurrentRtnQty

            ' Sold 5 with 2 already returned allows at most 3.
            If e.NewValue > l_TotalRtnQty Then
                e.Cancel = True
                MessageBox.Show("当前退货数量大于 可退货数量:请检查!" & vbCrLf & "销售数量: " & If(l_DataRow Is Nothing, 0, l_DataRow("数量")) & vbCrLf & "已退数量: " & l_CurrentRtnQty & vbCrLf & "当前退货数量:" & e.NewValue)
            End If

        End If
    End Sub
End Module
