' Keeps a table's rows consistent through its events. DataColChanging blocks a 手机号码 or 姓名 value
' already held by another row. DataColChanged sets 级别 from 总充值金额 using the bands in 客户级别管理, and
' DataRowAdded seeds new rows.
Option Compare Text
Imports Foxtable
Imports Foxtable.Forms

Public Module UserCode


    Public Sub DataColChanging(ByVal e As Foxtable.DataColEventArgs)
        If e.DataCol.Name = "手机号码" OrElse e.DataCol.Name = "姓名" Then
            If e.NewValue Is Nothing Then
                Exit Sub
            End If
            ' Quotes are doubled to keep the filter valid, and excluding the row's own _identify
            ' stops it matching itself.
            Dim Row As Foxtable.DataRow = e.DataTable.Find(e.DataCol.Name & "='" & CStr(e.NewValue).Replace("'", "''") & "' and _identify <>" & e.DataRow("_identify"), "", 0)
            If Row IsNot Nothing Then
                e.Cancel = True
                e.DataRow.Save()
                MessageBox.Show(e.NewValue & "     已存在这个" & e.DataCol.Name & ":   " & e.NewValue & "  ! ")
            End If
        End If

    End Sub

    Public Sub DataColChanged(ByVal e As Foxtable.DataColEventArgs)

        If e.DataCol.Name = "总充值金额" Then
            Dim rr As DataRow
            Dim 总充值金额 As Double = e.NewValue
            ' Bands include 最小 and exclude 最大, so with bands 0–1000 and 1000–5000 a total of 1000
            ' falls in the second.
            rr = DataTables("客户级别管理").SQLFind(总充值金额 & ">=最小 And " & 总充值金额 & "<最大", "", 0)
            If Not rr Is Nothing Then
                e.DataRow("级别") = rr("级别")
            Else
                ' A total outside every band takes the 级别 of the band with the largest 最小.
                Dim maxmin As Double = DataTables("客户级别管理").SQLCompute("max(最小)")
                rr = DataTables("客户级别管理").SQLFind("最小=" & maxmin, "", 0)
                If Not rr Is Nothing Then
                    e.DataRow("级别") = rr("级别")
                End If
            End If
            e.DataRow.Save()
        End If

    End Sub

    Public Sub DataRowAdded(ByVal e As Foxtable.DataRowEventArgs)
        e.DataRow("级别") = "普通"
        e.DataRow("剩余金额") = 0
        e.DataRow("总充值金额") = 0
        e.DataRow("总消费金额") = 0
    End Sub

End Module
