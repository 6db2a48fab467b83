' Stand-in for the host's grids: a Table is a DataGridView (or several, one binding) over a
' DataTable's loaded rows, raising the table events to the code bound to it.
Namespace Foxtable

    Public Class Table
        Public ReadOnly Name As String, DataTable As DataTable, Form As WinForm.Form
        Public ReadOnly Binding As New BindingSource, Grids As New List(Of DataGridView)
        Private ReadOnly ColMap As New Dictionary(Of String, Col)

        Sub New(name As String, dt As DataTable, form As WinForm.Form)
            Me.Name = name
            DataTable = dt
            Me.Form = form
            AddHandler Binding.CurrentChanged, Sub() CurrentChanged()
            AddHandler Binding.ListChanged, Sub(s, e) If e.ListChangedType = ComponentModel.ListChangedType.ItemMoved AndAlso e.OldIndex = Position Then Position = e.NewIndex
            Rebind()
        End Sub

        Friend Sub CurrentChanged()
            Fire("CurrentChanged", New TableEventArgs With {.Table = Me, .Form = Form})
        End Sub

        Friend Sub Rebind()
            Binding.DataSource = DataTable.Base
            For Each g In Grids
                g.DataSource = Nothing
                g.DataSource = Binding
            Next
        End Sub

        Private Function Fire(Of T)(name As String, e As T) As T
            If Not Host.Quiet AndAlso (Form Is Nothing OrElse Form.Opened) Then Host.Raise(Me.Name, name, e)
            Return e
        End Function

        Public Function AddGrid(parent As System.Windows.Forms.Control) As DataGridView
            Dim g As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToOrderColumns = True}
            AddHandler g.ColumnAdded, Sub(s, e) e.Column.Visible = e.Column.Name <> "_Identify"
            g.DataSource = Binding
            parent.Controls.Add(g)
            AddHandler g.CellBeginEdit, Sub(s, e) e.Cancel = Fire("PrepareEdit", Args(g, e.RowIndex, e.ColumnIndex)).Cancel
            AddHandler g.CellClick, Sub(s, e) If e.RowIndex >= 0 Then Fire("Click", Args(g, e.RowIndex, e.ColumnIndex))
            AddHandler g.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then Fire("DoubleClick", Args(g, e.RowIndex, e.ColumnIndex))
            AddHandler g.CellFormatting, AddressOf Draw
            AddHandler g.ColumnDisplayIndexChanged, Sub() If Not Host.Quiet Then Host.Raise("Project", "AfterDragColumn", New DragColumnEventArgs)
            AddHandler g.ColumnWidthChanged, Sub() If Not Host.Quiet Then Host.Raise("Project", "AfterResizeColumn", New RowColPositionEventArgs)
            AddHandler g.EditingControlShowing, Sub(s, e)
                                                    Dim t = TryCast(e.Control, TextBox), c = ColOf(g.CurrentCell.OwningColumn).ComboList
                                                    If t Is Nothing OrElse c = "" Then Return
                                                    t.AutoCompleteCustomSource.Clear()
                                                    t.AutoCompleteCustomSource.AddRange(c.Split("|"c))
                                                    t.AutoCompleteSource = AutoCompleteSource.CustomSource
                                                    t.AutoCompleteMode = AutoCompleteMode.SuggestAppend
                                                End Sub
            AddHandler g.Disposed, Sub() Grids.Remove(g)
            Grids.Add(g)
            Return g
        End Function

        Private Function Args(g As DataGridView, r As Integer, c As Integer) As RowColEventArgs
            Return New RowColEventArgs With {.Table = Me, .Row = Rows(r), .Col = ColOf(g.Columns(c))}
        End Function

        Private Sub Draw(s As Object, e As DataGridViewCellFormattingEventArgs)
            If e.RowIndex < 0 OrElse e.RowIndex >= Binding.Count Then Return
            Dim a = Fire("DrawCell", New DrawCellEventArgs With {.Table = Me, .Row = Rows(e.RowIndex), .Col = ColOf(CType(s, DataGridView).Columns(e.ColumnIndex)), .Text = If(e.Value Is Nothing, "", e.Value.ToString())})
            e.Value = a.Text
            e.FormattingApplied = True
            If a.Style > "" Then e.CellStyle.BackColor = Color.FromName(Host.Xml.<Style>.First(Function(x) x.@Name = a.Style).@BackColor)
        End Sub

        Private Function ColOf(c As DataGridViewColumn) As Col
            If Not ColMap.ContainsKey(c.Name) Then ColMap(c.Name) = New Col
            ColMap(c.Name).Column = c
            Return ColMap(c.Name)
        End Function

        Public ReadOnly Property Cols As Coll(Of Col)
            Get
                Dim l As New Coll(Of Col)
                l.L.AddRange(Grids(0).Columns.Cast(Of DataGridViewColumn).OrderBy(Function(c) c.DisplayIndex).Select(AddressOf ColOf))
                Return l
            End Get
        End Property

        Public ReadOnly Property Rows As List(Of Row)
            Get
                Return Binding.List.Cast(Of SD.DataRowView).Select(Function(v) New Row(Me, v.Row)).ToList()
            End Get
        End Property

        Public ReadOnly Property Current As Row
            Get
                Return If(Binding.Position < 0 OrElse Binding.Count = 0, Nothing, New Row(Me, CType(Binding.Current, SD.DataRowView).Row))
            End Get
        End Property

        Public Property Position As Integer
            Get
                Return Binding.Position
            End Get
            Set(value As Integer)
                Binding.Position = value
            End Set
        End Property

        Public Function FindRow(r As DataRow) As Integer
            Return Rows.FindIndex(Function(x) x.DataRow.R Is r.R)
        End Function

        Public Property Sort As String
            Get
                Return Binding.Sort
            End Get
            Set(value As String)
                Binding.Sort = value
            End Set
        End Property

        Private Function Selected() As List(Of Integer)
            Dim g = Grids.LastOrDefault(), l As New List(Of Integer)
            If g IsNot Nothing Then l.AddRange(g.SelectedCells.Cast(Of DataGridViewCell).Select(Function(c) c.RowIndex).Concat(g.SelectedRows.Cast(Of DataGridViewRow).Select(Function(r) r.Index)))
            If l.Count = 0 Then l.Add(Binding.Position)
            Return l
        End Function

        Public ReadOnly Property TopPosition As Integer
            Get
                Return Selected.Min()
            End Get
        End Property

        Public ReadOnly Property BottomPosition As Integer
            Get
                Return Selected.Max()
            End Get
        End Property

        Public Function AddNew() As Row
            Dim d = DataTable.AddNew()
            Position = FindRow(d)
            Return Current
        End Function
    End Class

    Public Class Row
        Public ReadOnly Table As Table, DataRow As DataRow

        Sub New(t As Table, r As SD.DataRow)
            Table = t
            DataRow = New DataRow(t.DataTable, r)
        End Sub

        Default Public Property Item(name As String) As Object
            Get
                Return DataRow(name)
            End Get
            Set(value As Object)
                DataRow(name) = value
            End Set
        End Property

        Public Function IsNull(name As String) As Boolean
            Return DataRow.IsNull(name)
        End Function

        Public Sub Save()
            DataRow.Save()
        End Sub

        Public Sub Delete()
            DataRow.Delete()
        End Sub
    End Class

    Public Class Col
        Public Column As DataGridViewColumn, ComboList As String = ""

        Public ReadOnly Property Name As String
            Get
                Return Column.Name
            End Get
        End Property

        Public ReadOnly Property Visible As Boolean
            Get
                Return Column.Visible
            End Get
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return Column.DisplayIndex
            End Get
        End Property

        ''' <summary>
        ''' Here the print width is the same as the grid column's on-screen width, so setting it
        ''' resizes the visible column. In the host, the width used for printing is kept apart from
        ''' the displayed one.
        ''' </summary>
        Public Property PrintWidth As Integer
            Get
                Return Column.Width
            End Get
            Set(value As Integer)
                Quietly(Sub() Column.Width = value)
            End Set
        End Property

        ''' <summary>Mono orders equal DisplayIndexes by column, so each column in turn is sent past the end.</summary>
        Public Sub Move(index As Integer)
            Dim l = Column.DataGridView.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c IsNot Column).OrderBy(Function(c) c.DisplayIndex).ToList()
            l.Insert(index, Column)
            Quietly(Sub() l.ForEach(Sub(c) c.DisplayIndex = l.Count))
        End Sub

        Private Shared Sub Quietly(a As Action)
            Dim q = Host.Quiet
            Host.Quiet = True
            a()
            Host.Quiet = q
        End Sub
    End Class

    Public Class RowColEventArgs
        Public Table As Table, Row As Row, Col As Col, Cancel As Boolean
    End Class

    Public Class DrawCellEventArgs
        Public Table As Table, Row As Row, Col As Col, Text, Style As String
    End Class

    Public Class TableEventArgs
        Public Table As Table, Form As WinForm.Form
    End Class
End Namespace
