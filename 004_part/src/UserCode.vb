' Handles grid cell events: Click fills drop-down lists at click time, and DoubleClick toggles
' 计费方式. A 产品编号 list entry joins several fields with "-". When one is chosen, DataColChanging
' splits it, keeps only the code and fills 大类, 小类 and 单位. Option Compare Text makes string
' comparisons such as "计时" case-insensitive.
Option Compare Text
Imports Foxtable

Public Module UserCode
    '请在此编写公式

    Public Sub DoubleClick(e As RowColEventArgs)
        Select Case e.Col.Name
            Case "计费方式"
                ' An empty cell becomes "买断". After that, each double-click swaps between "计时" and
                ' "买断", and any other value becomes "计时".
                If e.Row.IsNull("计费方式") Then
                    e.Row("计费方式") = "买断"
                ElseIf e.Row("计费方式") = "计时" Then
                    e.Row("计费方式") = "买断"
                Else
                    e.Row("计费方式") = "计时"
                End If
        End Select
    End Sub

    ' 可编辑的列点击时发生
    Public Sub Click(e As RowColEventArgs)
        If e.Col.Name = "类别" Then
            e.Col.ComboList = DataTables("包厢或座位管理").SQLGetComboListString("类别", "", "")
        End If
        If e.Col.Name = "级别" Then
            e.Col.ComboList = DataTables("客户管理").SQLGetComboListString("级别", "", "")
        End If

        If e.Col.Name = "产品编号" Then
            ' Only rows with a non-empty 单位 are offered, each shown like "A01-饮料-果汁-瓶".
            Dim v As List(Of String()) = DataTables("折扣提成管理").GetValues("编码|大类|小类|单位", "单位>''", "")
            Dim l As New List(Of String)
            For Each item As String() In v
                l.Add(String.Join("-", item))
            Next
            e.Col.ComboList = String.Join("|", l.ToArray())
        End If

    End Sub

    ' 正在单元格中输入数据时发生
    Public Sub DataColChanging(e As DataColEventArgs)
        If e.DataCol.Name = "产品编号" Then
            If e.NewValue Is Nothing Then
                Exit Sub
            End If
            Dim sp As String() = e.NewValue.split("-")
            ' With fewer than four parts, such as a bare typed code, the value is kept unchanged
            ' and no other columns are filled.
            If sp.Length > 3 Then
                e.NewValue = sp(0)
                e.DataRow("大类") = sp(1)
                e.DataRow("小类") = sp(2)
                e.DataRow("单位") = sp(3)
            End If
        End If
    End Sub

    Public Sub DataColChanged(e As DataColEventArgs)

    End Sub

End Module
