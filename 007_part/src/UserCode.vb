' When the table's current row changes, Button3 is enabled only if there is a row and its 已退 value
' is below its 数量 value.
Option Compare Text
Imports Foxtable

Public Module UserCode
  Public Sub CurrentChanged(ByVal e As TableEventArgs)
    Dim row As Row = e.Table.Current
    If row Is Nothing Then
      e.Form.Controls("Button3").Enabled = False
    Else
      Dim yituionumber As Integer = CInt(row.Item("已退"))
      Dim shuliang As Integer = CInt(row.Item("数量"))
      ' For example, 已退 3 and 数量 3 disables the button, while 已退 2 enables it.
      If yituionumber >= shuliang Then
        e.Form.Controls("Button3").Enabled = False
      Else
        e.Form.Controls("Button3").Enabled = True
      End If
    End If
  End Sub
End Module
