' Sets the clicked column's drop-down list, building the 级别 choices only from entries whose 员工类型
' matches the current row's.
Option Compare Text
Imports Foxtable

Public Module UserCode

    Public Sub Click(ByVal e As RowColEventArgs)

        If e.Col.Name = "员工类型" Then
            e.Col.ComboList = e.Table.DataTable.GetComboListString("员工类型", "", "")
        ElseIf e.Col.Name = "级别" Then
            ' With no 员工类型 chosen there is nothing to filter by, so the list is left empty.
            If e.Row.IsNull("员工类型") Then
                e.Col.ComboList = ""
            Else
                ' Quotes are doubled so a value like O'Neil stays a valid filter literal.
                e.Col.ComboList = e.Table.DataTable.GetComboListString("级别", "员工类型='" & Replace(e.Row("员工类型"), "'", "''") & "'", "")
            End If
        End If

    End Sub

End Module
