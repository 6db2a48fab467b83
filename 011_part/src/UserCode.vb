' Fills a row's sale price from the discount table once its category, subcategory and unit are all
' set, and gives each new row a quantity of 1.
Option Compare Text
Imports Foxtable

Public Module UserCode
    Public Sub DataColChanged(ByVal e As Foxtable.DataColEventArgs)
        ' Changes to these columns, including the price write below, skip the lookup.
        If e.DataCol.Name = "数量" OrElse e.DataCol.Name = "销售价" Then Return
        If Not e.DataRow.IsNull("大类") AndAlso Not e.DataRow.IsNull("小类") AndAlso Not e.DataRow.IsNull("单位") Then
            Dim r = e.DataRow
            ' Doubling single quotes keeps values such as a'b (written a''b) inside the filter's
            ' quoted literals.
            Dim row As Foxtable.DataRow = DataTables("折扣提成管理").SQLFind("大类='" & CStr(r("大类")).Replace("'", "''") & "' And 小类='" & CStr(r("小类")).Replace("'", "''") & "' and 单位='" & CStr(r("单位")).Replace("'", "''") & "'", "", 0)
            If row IsNot Nothing Then
                r("销售价") = row("销售价")
            End If
        End If
    End Sub

    Public Sub DataRowAdded(ByVal e As Foxtable.DataRowEventArgs)
        ' New rows start with a quantity of 1.
        e.DataRow("数量") = 1
    End Sub
End Module
