' Stand-in for the host's data engine: a database is a DataSet XML file (in place of Access); a
' DataTable holds its loaded rows and raises the data events to the code bound to it.
Imports System.Text.RegularExpressions

Namespace Foxtable

    Public Class Database
        Public ReadOnly Data As New SD.DataSet
        Public File As String

        Public Shared Function Open(connectionString As String) As Database
            Dim d As New Database With {.File = FileSys.Map(Regex.Match(connectionString, "Data Source=([^;]*)").Groups(1).Value)}
            d.Data.ReadXml(d.File)
            d.Data.AcceptChanges()
            For Each t As SD.DataTable In d.Data.Tables
                t.PrimaryKey = {t.Columns("_Identify")}
            Next
            Return d
        End Function

        Public Sub Write()
            Data.AcceptChanges()
            Data.WriteXml(File, SD.XmlWriteMode.WriteSchema)
        End Sub

        Public Shared Function Where(sql As String) As String
            Dim m = Regex.Match(sql, " where (.*)$", RegexOptions.IgnoreCase)
            Return If(m.Success, m.Groups(1).Value, "")
        End Function
    End Class

    Public Class DataTable
        Public ReadOnly Name As String, Loaded As Boolean
        Public Base As SD.DataTable, LoadFilter As String = "", SourceType As Integer = 1
        Private ReadOnly Filter As String, Old As New Dictionary(Of Object, Object)

        Sub New(t As SD.DataTable, filter As String)
            Name = t.TableName
            Me.Filter = filter
            Loaded = filter IsNot Nothing
            Base = t
            If Loaded Then Reopen()
        End Sub

        Private ReadOnly Property Src As SD.DataTable
            Get
                Return If(Loaded, Host.Db.Data.Tables(Name), Base)
            End Get
        End Property

        Friend Sub Reopen()
            Base = Src.Clone()
            Base.PrimaryKey = Nothing
            Base.Columns("_Identify").AutoIncrement = False
            Base.Columns("_Identify").AllowDBNull = True
            AddHandler Base.ColumnChanging, AddressOf Changing
            AddHandler Base.ColumnChanged, AddressOf Changed
            Fill(Filter, True)
        End Sub

        Public Sub Load(Optional async As Boolean = False, Optional x As Object = Nothing)
            Fill(LoadFilter, True)
            For Each t In Tables.L.Where(Function(o) o.DataTable Is Me)
                t.CurrentChanged()
            Next
        End Sub

        Public Sub AppendLoad(filter As String)
            Fill(filter, False)
        End Sub

        Private Sub Fill(filter As String, clear As Boolean)
            Dim q = Host.Quiet
            Host.Quiet = True
            If clear Then Base.Clear()
            For Each r In Src.Select(filter)
                If clear OrElse Base.Select("_Identify=" & r("_Identify")).Length = 0 Then Base.ImportRow(r)
            Next
            Host.Quiet = q
        End Sub

        Public ReadOnly Property DataCols As Coll(Of DataCol)
            Get
                Dim c As New Coll(Of DataCol)
                c.L.AddRange(Base.Columns.Cast(Of SD.DataColumn).Select(Function(x) New DataCol(x)))
                Return c
            End Get
        End Property

        Public ReadOnly Property DataRows As List(Of DataRow)
            Get
                Return Base.Select().Select(Function(r) New DataRow(Me, r)).ToList()
            End Get
        End Property

        Private Function First(t As SD.DataTable, filter As String, sort As String, index As Integer) As DataRow
            Dim rows = t.Select(filter, sort)
            Return If(index < rows.Length, New DataRow(Me, rows(index)), Nothing)
        End Function

        Public Function Find(filter As String, Optional sort As String = "", Optional index As Integer = 0) As DataRow
            Return First(Base, filter, sort, index)
        End Function

        Public Function SQLFind(filter As String, Optional sort As String = "", Optional index As Integer = 0) As DataRow
            Return First(Src, filter, sort, index)
        End Function

        Private Shared Function Calc(t As SD.DataTable, expr As String, filter As String) As Object
            Dim v = t.Compute(Regex.Replace(expr, "count\(0\)", "count(_Identify)", RegexOptions.IgnoreCase), filter)
            Return If(IsDBNull(v), Nothing, v)
        End Function

        Public Function Compute(expr As String, Optional filter As String = "") As Object
            Return Calc(Base, expr, filter)
        End Function

        Public Function SQLCompute(expr As String, Optional filter As String = "") As Object
            Return Calc(Src, expr, filter)
        End Function

        Public Function GetValues(cols As String, Optional filter As String = "", Optional sort As String = "") As List(Of String())
            Return New SD.DataView(Base, filter, sort, SD.DataViewRowState.CurrentRows).ToTable(True, cols.Split("|"c)).Select().Select(Function(r) r.ItemArray.Select(Function(v) v.ToString()).ToArray()).ToList()
        End Function

        Private Shared Function Combo(t As SD.DataTable, col As String, filter As String, sort As String) As String
            Return String.Join("|", New SD.DataView(t, filter, sort, SD.DataViewRowState.CurrentRows).ToTable(True, col).Select().Select(Function(r) r(0).ToString()).Where(Function(s) s <> ""))
        End Function

        Public Function GetComboListString(col As String, Optional filter As String = "", Optional sort As String = "") As String
            Return Combo(Base, col, filter, sort)
        End Function

        Public Function SQLGetComboListString(col As String, Optional filter As String = "", Optional sort As String = "") As String
            Return Combo(Src, col, filter, sort)
        End Function

        Public Function AddNew(Optional count As Integer = 1) As DataRow
            Dim r = Base.NewRow()
            Base.Rows.Add(r)
            Dim d As New DataRow(Me, r)
            Host.Raise(Name, "DataRowAdded", New DataRowEventArgs With {.DataTable = Me, .DataRow = d})
            Return d
        End Function

        Public Sub Save()
            For Each r In Base.Rows.Cast(Of SD.DataRow).ToList()
                Call New DataRow(Me, r).Save()
            Next
        End Sub

        Private Sub Changing(s As Object, e As SD.DataColumnChangeEventArgs)
            If Host.Quiet Then Return
            Dim a As New DataColEventArgs With {.DataTable = Me, .DataRow = New DataRow(Me, e.Row), .DataCol = New DataCol(e.Column), .NewValue = If(IsDBNull(e.ProposedValue), Nothing, e.ProposedValue)}
            Old(Tuple.Create(e.Row, e.Column)) = e.Row(e.Column)
            Host.Raise(Name, "DataColChanging", a)
            e.ProposedValue = If(a.Cancel, e.Row(e.Column), If(a.NewValue, DBNull.Value))
        End Sub

        Private Sub Changed(s As Object, e As SD.DataColumnChangeEventArgs)
            Dim k = Tuple.Create(e.Row, e.Column), o As Object = Nothing
            If Host.Quiet OrElse Not Old.TryGetValue(k, o) Then Return
            Old.Remove(k)
            If Object.Equals(o, e.Row(e.Column)) Then Return
            Dim d As New DataRow(Me, e.Row)
            Host.Raise(Name, "DataColChanged", New DataColEventArgs With {.DataTable = Me, .DataRow = d, .DataCol = New DataCol(e.Column), .NewValue = If(d.IsNull(e.Column.ColumnName), Nothing, e.Row(e.Column))})
        End Sub
    End Class

    Public Class DataTableCollection
        Inherits Coll(Of DataTable)

        Public Sub Unload(name As String)
            Item(name).Base.Clear()
        End Sub

        Public Overloads Sub Load(name As String)
            Item(name).Reopen()
            For Each t In Tables.L.Where(Function(x) x.DataTable Is Item(name))
                t.Rebind()
            Next
        End Sub
    End Class

    Public Class DataCol
        Public ReadOnly Column As SD.DataColumn

        Sub New(c As SD.DataColumn)
            Column = c
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Column.ColumnName
            End Get
        End Property

        Public ReadOnly Property Caption As String
            Get
                Return Column.Caption
            End Get
        End Property
    End Class

    Public Class DataRow
        Public ReadOnly DataTable As DataTable, R As SD.DataRow

        Sub New(t As DataTable, row As SD.DataRow)
            DataTable = t
            R = row
        End Sub

        Private Function Raw(name As String, v As SD.DataRowVersion) As Object
            Return If(R.HasVersion(v), R(name, v), DBNull.Value)
        End Function

        Private Function Cell(name As String, v As SD.DataRowVersion) As Object
            Dim x = Raw(name, v), t = R.Table.Columns(name).DataType
            If Not IsDBNull(x) Then Return x
            If t Is GetType(String) Then Return ""
            If t Is GetType(Date) Then Return Nothing
            Return 0
        End Function

        Private ReadOnly Property Version As SD.DataRowVersion
            Get
                Return If(R.RowState = SD.DataRowState.Deleted, SD.DataRowVersion.Original, SD.DataRowVersion.Default)
            End Get
        End Property

        Default Public Property Item(name As String) As Object
            Get
                Return Cell(name, Version)
            End Get
            Set(value As Object)
                If value Is Nothing OrElse ("".Equals(value) AndAlso R.Table.Columns(name).DataType IsNot GetType(String)) Then value = DBNull.Value
                R(name) = value
            End Set
        End Property

        Public Function IsNull(name As String) As Boolean
            Return IsDBNull(Raw(name, Version))
        End Function

        Public Function OriginalValue(name As String) As Object
            Return Cell(name, SD.DataRowVersion.Original)
        End Function

        Public Function OriginalIsNull(name As String) As Boolean
            Return IsDBNull(Raw(name, SD.DataRowVersion.Original))
        End Function

        Public ReadOnly Property RowState As DataRowState
            Get
                Return CInt(R.RowState)
            End Get
        End Property

        Public Sub Delete()
            R.Delete()
        End Sub

        Public Sub Accept()
            R.AcceptChanges()
        End Sub

        Public Sub Save()
            R.EndEdit()
            If R.RowState = SD.DataRowState.Detached OrElse R.RowState = SD.DataRowState.Unchanged Then Return
            If Not DataTable.Loaded Then
                R.AcceptChanges()
                Return
            End If
            Dim src = Host.Db.Data.Tables(DataTable.Name), s As SD.DataRow
            If R.Table IsNot src Then
                Host.Raise(DataTable.Name, "BeforeSaveDataRow", New DataRowEventArgs With {.DataTable = DataTable, .DataRow = Me})
                Select Case R.RowState
                    Case SD.DataRowState.Added
                        s = src.NewRow()
                        Copy(s)
                        src.Rows.Add(s)
                        Host.Quiet = True
                        R("_Identify") = s("_Identify")
                        Host.Quiet = False
                    Case SD.DataRowState.Modified
                        Copy(src.Rows.Find(R("_Identify")))
                    Case SD.DataRowState.Deleted
                        src.Rows.Find(R("_Identify", SD.DataRowVersion.Original)).Delete()
                End Select
                R.AcceptChanges()
            End If
            Host.Db.Write()
        End Sub

        Private Sub Copy(s As SD.DataRow)
            For Each c As SD.DataColumn In R.Table.Columns
                If c.ColumnName <> "_Identify" AndAlso s.Table.Columns.Contains(c.ColumnName) Then s(c.ColumnName) = R(c)
            Next
        End Sub

        Public Sub Load(Optional async As Boolean = False)
            Dim s = Host.Db.Data.Tables(DataTable.Name).Rows.Find(R("_Identify"))
            If s Is Nothing Then Return
            Dim q = Host.Quiet
            Host.Quiet = True
            For Each c As SD.DataColumn In R.Table.Columns
                If s.Table.Columns.Contains(c.ColumnName) Then R(c) = s(c.ColumnName)
            Next
            R.AcceptChanges()
            Host.Quiet = q
        End Sub
    End Class

    Public Class DataColEventArgs
        Public DataTable As DataTable, DataRow As DataRow, DataCol As DataCol, NewValue As Object, Cancel As Boolean
    End Class

    Public Class DataRowEventArgs
        Public DataTable As DataTable, DataRow As DataRow
    End Class

    ''' <summary>Runs the statements the code writes: select * from {t} [where …], alter table {t} add/drop column.</summary>
    Public Class SQLCommand
        Public ConnectionName, CommandText As String

        Private Function Db() As Database
            If ConnectionName = "db" Then Return Host.Db
            Return Database.Open(Host.Xml.<Connection>.First(Function(x) x.@Name = ConnectionName).@ConnectionString)
        End Function

        Public Function ExecuteReader(Optional keep As Boolean = False) As DataTable
            Dim t = Db.Data.Tables(Regex.Match(CommandText, "\{(.+?)\}").Groups(1).Value), r = t.Clone()
            For Each x In t.Select(Database.Where(CommandText))
                r.ImportRow(x)
            Next
            Return New DataTable(r, Nothing)
        End Function

        ''' <summary>
        ''' Only alter table add and drop column are understood here, and the text after the
        ''' bracketed name is ignored, so an added column is always Double whatever type the
        ''' statement gives, and Nothing is returned. A real command would run the statement as
        ''' written on the database.
        ''' </summary>
        Public Function ExecuteScalar() As Object
            Dim m = Regex.Match(CommandText, "alter table \{(.+?)\} (add|drop column) \[(.+)\]", RegexOptions.IgnoreCase), d = Db()
            Dim t = d.Data.Tables(m.Groups(1).Value), c = m.Groups(3).Value.Replace("]]", "]")
            If m.Groups(2).Value = "add" Then t.Columns.Add(c, GetType(Double)) Else t.Columns.Remove(c)
            d.Write()
            Return Nothing
        End Function
    End Class

    ''' <summary>One row per combination of the HGroups, one total column per value of the VGroup.</summary>
    Public Class CrossTableBuilder
        Public ReadOnly HGroups As New Groups, VGroups As New Groups, Totals As New Groups
        Private ReadOnly Name As String, Source As DataTable

        Sub New(name As String, source As DataTable)
            Me.Name = name
            Me.Source = source
        End Sub

        Public Class Groups
            Inherits List(Of Tuple(Of String, DateGroupEnum?, String))

            Public Sub AddDef(col As String, part As DateGroupEnum, name As String)
                Add(Tuple.Create(col, CType(part, DateGroupEnum?), name))
            End Sub

            Public Sub AddDef(col As String, Optional name As String = Nothing)
                Add(Tuple.Create(col, If(name = "月", DateGroupEnum.Month, CType(Nothing, DateGroupEnum?)), If(name, col)))
            End Sub
        End Class

        Private Function Part(h As Tuple(Of String, DateGroupEnum?, String), r As SD.DataRow) As Object
            If h.Item2 Is Nothing OrElse IsDBNull(r(h.Item1)) Then Return r(h.Item1)
            Dim d As Date = r(h.Item1)
            Return If(h.Item2 = DateGroupEnum.Year, d.Year, d.Month)
        End Function

        Public Function Build() As DataTable
            ' Only the first vertical group and the first total are read here, so any further
            ' VGroups or Totals are ignored, while the host's builder uses every group and total
            ' it is given.
            Dim t As New SD.DataTable(Name), v = VGroups(0).Item1, tot = Totals(0).Item1
            For Each h In HGroups
                t.Columns.Add(h.Item3, If(h.Item2 Is Nothing, Source.Base.Columns(h.Item1).DataType, GetType(Integer)))
            Next
            Dim rows = Source.Base.Select("", HGroups(0).Item1), vals = rows.Select(Function(r) r(v).ToString()).Distinct().OrderBy(Function(s) s).ToList()
            For i = 0 To vals.Count - 1
                t.Columns.Add(tot & "_" & (i + 1), GetType(Double)).Caption = vals(i)
            Next
            For Each g In rows.GroupBy(Function(r) String.Join("|", HGroups.Select(Function(h) Part(h, r))))
                Dim n = t.NewRow()
                For Each h In HGroups
                    n(h.Item3) = Part(h, g.First())
                Next
                For i = 0 To vals.Count - 1
                    n(tot & "_" & (i + 1)) = g.Where(Function(r) r(v).ToString() = vals(i) AndAlso Not IsDBNull(r(tot))).Sum(Function(r) CDbl(r(tot)))
                Next
                t.Rows.Add(n)
            Next
            Return New DataTable(t, Nothing)
        End Function
    End Class
End Namespace
