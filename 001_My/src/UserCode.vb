' Foxtable event handlers: editing is refused, a new customer name pulls its phone number from
' 客户管理, row changes reload matching 销售记录, and double-click opens a form.
Option Compare Text
Imports Foxtable

Public Module UserCode

    Public Sub PrepareEdit(ByVal e As Foxtable.RowColEventArgs)
        e.Cancel = True
    End Sub

    Public Sub DataColChanging(ByVal e As Foxtable.DataColEventArgs)
        If e.DataCol.Name = "客户名称" Then
            ' Quotes are doubled so names containing ' stay valid SQL literals.
            e.DataRow("手机号码") = DataTables("客户管理").SQLGetComboListString("手机号码", "姓名='" & Replace("" & e.NewValue, "'", "''") & "'", "")
        End If

    End Sub

    Public Sub CurrentChanged(ByVal e As Foxtable.TableEventArgs)
        ' "1=2" matches nothing, so without a current row the sales table loads empty.
        Dim filter As String = "1=2"
        Dim cur As Foxtable.Row = e.Table.Current
        If cur IsNot Nothing Then filter = "记录码='" & Replace("" & cur("记录码"), "'", "''") & "'"
        DataTables("销售记录").LoadFilter = filter
        DataTables("销售记录").Load(True, Nothing)
    End Sub

    Public Sub DoubleClick(ByVal e As Foxtable.RowColEventArgs)
        Forms("零售添加物品窗口").Open(Int32.MaxValue, Int32.MaxValue)
    End Sub

End Module
