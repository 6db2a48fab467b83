' Blocks duplicate 大类/小类/单位 combinations: before one of these columns changes, the new value and
' the row's other two values form a filter searched in the table, and a match cancels the edit.
' Otherwise the row is saved after the change, and drawing adds a percent sign to positive
' discount and commission cells.
Option Compare Text
Imports System
Imports System.Data
Imports System.Windows.Forms
Imports Foxtable

Public Module UserCode
'可在此模块中添加自定义代码


    Public Sub DataColChanging(ByVal e As DataColEventArgs) 
        Select Case e.DataCol.Name '判断变化的列的名称
            Case "大类", "小类", "单位" '如果是我们要检测是否重复输入的列
                '添加提示信息
                Dim strArray() As String = {"大类", "小类", "单位"}
                Dim text As String
                Dim textList As New List(Of String)
                Dim str2 As New List(Of String)


                Dim i As Integer
                ' The changed column uses e.NewValue because the row still holds the old value,
                ' and any empty value ends the check without cancelling.
                For i = 0 To strArray.Length - 1
                    If e.DataCol.Name = strArray(i) Then
                        If e.NewValue Is Nothing Then Return
                        ' Single quotes are doubled, so a'b becomes 'a''b' in the filter.
                        textList.Add(strArray(i) & "='" & CStr(e.NewValue & "").Replace("'", "''") & "'")
                        str2.Add(e.NewValue)
                    Else

                        If e.DataRow.IsNull(strArray(i)) Then Return
                        textList.Add(strArray(i) & "='" & CStr(e.DataRow(strArray(i)) & "").Replace("'", "''") & "'")
                        str2.Add(e.DataRow(strArray(i)))
                    End If
                Next
                ' Example: 茶, 绿茶 and 斤 give 大类='茶' and 小类='绿茶' and 单位='斤'.
                text = String.Join(" and ", textList.ToArray)
 
                If e.DataTable.SQLFind(text, "", 0) IsNot Nothing Then
                    MessageBox.Show("已存在:    " & String.Join("\", str2.ToArray))
                    e.Cancel = True '取消修改
                    e.DataRow.Accept()
                    Return
                End If
        End Select
    End Sub

    Public Sub DataColChanged(ByVal e As DataColEventArgs) 
        Select Case e.DataCol.Name '判断变化的列的名称
            Case "大类", "小类", "单位" '如果是我们要检测是否重复输入的列
                e.DataRow.Save
        End Select
    End Sub

    Public Sub DrawCell(ByVal e As DrawCellEventArgs) '控件绘制行单元格时

        If e.Col.Name.Contains("客户折扣") OrElse e.Col.Name.Contains("茶师提成") Then
            ' Only non-empty positive text gets the suffix, so a stored 5 is shown as 5%.
            If e.Text > "" AndAlso CDbl(e.Text) > 0 Then
                e.Text = e.Row(e.Col.Name) & "%"
            End If
        End If
    End Sub

End Module
