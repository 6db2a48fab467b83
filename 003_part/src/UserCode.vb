' Saves each row as soon as a column changes, and on each current-row change reloads 赠送管理 filtered
' to that row's 级别, retitling the form if it is open.
Option Compare Text
Imports Foxtable
Imports System.Data
Imports System.Data.OleDb
Imports Foxtable.WinForm
Public Module UserCode

    Public Sub DataColChanged(e As Foxtable.DataColEventArgs)
        e.DataRow.Save()
    End Sub

    Public Sub CurrentChanged(e As Foxtable.TableEventArgs)
        Dim r As Foxtable.Row = e.Table.Current
        Dim filter As String = ""
        If r Is Nothing Then
            ' A never-true filter, so no rows load when there is no current row.
            filter = "1=2"
        Else
            ' Doubling single quotes keeps a 级别 value containing ' inside the literal.
            filter = "级别=" & "'" & Replace(r("级别") & "", "'", "''") & "'"
        End If
        DataTables("赠送管理").LoadFilter = filter
        DataTables("赠送管理").Load(True, Nothing)
        Dim f As Foxtable.WinForm.Form = Forms("客户级别赠送管理")
        If Not f.Opened Then
            Return
        End If
        If r IsNot Nothing Then
            f.Text = "客户级别:  " & r("级别") & "   的赠品列表"
        Else
            f.Text = "赠品列表"
        End If
    End Sub

End Module
