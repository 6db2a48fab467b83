' Event handlers keep 金额 equal to 单价 times 数量 and limit 收支 to 收入 or 支出: typing into it is blocked,
' a double-click toggles it, and saving stores 收入 for any other value.
Option Compare Text

Imports System.Data.SqlClient
Imports Foxtable
Imports Foxtable.Script


Public Module UserCode

    Public Sub DataColChanged(ByVal e As Foxtable.DataColEventArgs)
        If e.DataCol.Name = "单价" OrElse e.DataCol.Name = "数量" Then
            ' Runs when either factor changes, e.g. 单价 2.5 and 数量 4 give 金额 10.
            e.DataRow("金额") = e.DataRow("单价") * e.DataRow("数量")
        End If


    End Sub

    Public Sub BeforeSaveDataRow(ByVal e As Foxtable.DataRowEventArgs)
        If e.DataRow("收支") <> "收入" AndAlso e.DataRow("收支") <> "支出" Then
            e.DataRow("收支") = "收入"
        End If

    End Sub

    Public Sub PrepareEdit(ByVal e As Foxtable.RowColEventArgs)
        If e.Col.Name = "收支" Then
            ' With typing cancelled, the cell changes through DoubleClick.
            e.Cancel = True
        End If

    End Sub

    Public Sub DoubleClick(ByVal e As Foxtable.RowColEventArgs)
        If e.Col.Name = "收支" Then
            If e.Row("收支") = "收入" Then
                e.Row("收支") = "支出"
            ElseIf e.Row("收支") = "支出" Then
                e.Row("收支") = "收入"
            Else : e.Row("收支") = "收入"
            End If

        End If
    End Sub


End Module
