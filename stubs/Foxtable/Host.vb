' Stand-in for the host program (not rebuilt): opens Project.xml, binds each part's UserCode by
' name, opens the database and shows the main window with a grid per table and the ribbon's menu.
Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq

Namespace Foxtable

    Public Class Host
        Public Shared Xml As XElement, ProjectPath As String, Db As Database
        Public Shared Window As System.Windows.Forms.Form, Menu As MenuStrip, Tabs As TabControl
        Public Shared Timers As New List(Of Timer), Watcher As FileSystemWatcher
        Friend Shared Code As New Dictionary(Of String, List(Of Type)), Quiet As Boolean

        Shared Sub Main(args() As String)
            If Open(args(0)) Then Application.Run(Window)
        End Sub

        Public Shared Function Open(file As String) As Boolean
            file = Path.GetFullPath(file)
            Xml = XElement.Load(file)
            ProjectPath = Path.GetDirectoryName(file) & Path.DirectorySeparatorChar
            Code.Clear()
            For Each x In Xml.DescendantsAndSelf.Where(Function(e) e.@Code IsNot Nothing)
                Code(If(x.Name.LocalName = "Table", x.@Name, x.Name.LocalName)) = x.@Code.Split(" "c).Select(Function(n) Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, n & ".dll")).GetType("UserCode", True)).ToList()
            Next
            For Each t In Timers : t.Stop() : Next
            Timers.Clear()
            If Watcher IsNot Nothing Then Watcher.Dispose()
            DataTables = New DataTableCollection : Tables = New Coll(Of Table) : Forms = New Coll(Of WinForm.Form)
            Vars = New VarCollection : RibbonTabs = New Coll(Of RibbonMenu.Tab) : CurrentTable = Nothing
            Dim c As New BeforeConnectOuterDataSourceEventArgs With {.ProjectPath = ProjectPath}
            Raise("Project", "BeforeConnectOuterDataSource", c)
            If c.ConnectionString Is Nothing Then Return False
            Db = Database.Open(c.ConnectionString)
            Quiet = True
            For Each t As SD.DataTable In Db.Data.Tables
                Dim a As New BeforeLoadOuterTableEventArgs With {.DataTableName = t.TableName, .SelectString = "select * from {" & t.TableName & "}"}
                Raise("Project", "BeforeLoadOuterTable", a)
                DataTables.Add(New DataTable(t, Database.Where(a.SelectString)))
            Next
            For Each f In Xml.<Forms>.<Form>
                Forms.Add(New WinForm.Form(f))
            Next
            Window = New System.Windows.Forms.Form With {.Text = Xml.@Name, .Width = 1000, .Height = 700}
            Tabs = New TabControl With {.Dock = DockStyle.Fill}
            Menu = New MenuStrip
            Window.Controls.Add(Tabs)
            Window.Controls.Add(Menu)
            For Each dt In DataTables
                Dim p As New TabPage(dt.Name)
                Tabs.TabPages.Add(p)
                Tables.Add(New Table(dt.Name, dt, Nothing))
                Tables(dt.Name).AddGrid(p)
            Next
            CurrentTable = Tables(0)
            AddHandler Tabs.SelectedIndexChanged, Sub()
                                                      CurrentTable = Tables(Tabs.SelectedTab.Text)
                                                      Raise("Project", "CurrentTableChanged")
                                                  End Sub
            For Each x In Xml.<Timer>
                Dim t As New Timer With {.Interval = CInt(x.@Interval)}, n = "Timer_" & x.@Name
                AddHandler t.Tick, Sub()
                                       Raise("Project", n)
                                       If Menu.Items.Count <> RibbonTabs.Count Then Render()
                                   End Sub
                t.Start()
                Timers.Add(t)
            Next
            Watcher = New FileSystemWatcher(ProjectPath)
            AddHandler Watcher.Created, AddressOf FileChanged
            AddHandler Watcher.Changed, AddressOf FileChanged
            AddHandler Watcher.Deleted, AddressOf FileChanged
            Watcher.EnableRaisingEvents = True
            Window.Show()
            Quiet = False
            Raise("Project", "CurrentTableChanged")
            Return True
        End Function

        Private Shared Sub FileChanged(s As Object, e As FileSystemEventArgs)
            Raise("Project", "FileChanged", New FileWatchEventArgs With {.FullPath = e.FullPath, .Name = e.Name})
        End Sub

        Friend Shared Function Raise(key As String, name As String, ParamArray args() As Object) As Object
            Dim ts As List(Of Type) = Nothing
            If Not Code.TryGetValue(key, ts) Then Return Nothing
            For Each t In ts
                Dim m = t.GetMethod(name, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
                If m IsNot Nothing Then Raise = Invoke(m, If(m.GetParameters.Length = 0, Nothing, args))
            Next
        End Function

        Friend Shared Function Invoke(m As MethodInfo, args() As Object) As Object
            Try
                Return m.Invoke(Nothing, args)
            Catch ex As TargetInvocationException
                Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                Return Nothing
            End Try
        End Function

        Friend Shared Sub Render()
            Menu.Items.Clear()
            For Each t In RibbonTabs
                Dim m As New ToolStripMenuItem(t.Text) With {.Name = t.Name}
                Menu.Items.Add(m)
                For Each g In t.Groups
                    Dim gm As New ToolStripMenuItem(g.Text) With {.Name = g.Name}
                    m.DropDownItems.Add(gm)
                    For Each it In g.Items
                        Dim b = TryCast(it, RibbonMenu.ToggleButton)
                        If b Is Nothing Then
                            gm.DropDownItems.Add(New ToolStripSeparator)
                        Else
                            gm.DropDownItems.Add(New ToolStripMenuItem(b.Text, b.LargeImage, Sub() RibbonClick(b)) With {.Name = b.Name, .ToolTipText = b.ToolTip})
                        End If
                    Next
                Next
            Next
        End Sub

        Private Shared Sub RibbonClick(b As RibbonMenu.ToggleButton)
            Dim t = Code("Ribbon")(0)
            Invoke(If(t.GetMethod(b.Name), t.GetMethod(Xml.<Ribbon>.@Default)), {New RibbonButtonEventArgs With {.Sender = b}})
        End Sub
    End Class

    ''' <summary>The host's global names that the parts call.</summary>
    Public Module Globals
        Public DataTables As DataTableCollection, Tables As Coll(Of Table), Forms As Coll(Of WinForm.Form)
        Public Vars As VarCollection, RibbonTabs As Coll(Of RibbonMenu.Tab), CurrentTable As Table
        Public ReadOnly Functions As New FunctionCollection

        Public Function Execute(name As String, ParamArray args() As Object) As Object
            Return Functions.Execute(name, args)
        End Function

        Public Function GetImage(file As String) As Image
            Dim f = Host.ProjectPath & "Images/" & file
            Return If(IO.File.Exists(f), Image.FromFile(f), New Bitmap(16, 16))
        End Function
    End Module

    ''' <summary>Items by position or by name (Nothing where none has it).</summary>
    Public Class Coll(Of T)
        Friend ReadOnly L As New List(Of T)

        Public Function GetEnumerator() As List(Of T).Enumerator
            Return L.GetEnumerator()
        End Function

        Default Public ReadOnly Property Item(index As Integer) As T
            Get
                Return L(index)
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As T
            Get
                Return L.Find(Function(x) CObj(x).Name = name)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property

        Public Function Contains(name As String) As Boolean
            Return Item(name) IsNot Nothing
        End Function

        Public Sub Add(x As T)
            L.Add(x)
        End Sub

        Public Sub Clear()
            L.Clear()
        End Sub

        Public Sub RemoveAt(index As Integer)
            L.RemoveAt(index)
        End Sub
    End Class

    Public Class FunctionCollection
        Public Function Execute(name As String, ParamArray args() As Object) As Object
            Return Host.Invoke(Host.Code("Functions")(0).GetMethod(name), {args})
        End Function
    End Class

    Public Class VarCollection
        Private ReadOnly D As New Dictionary(Of String, Object)

        Default Public Property Item(name As String) As Object
            Get
                Dim v As Object = Nothing
                D.TryGetValue(name, v)
                Return v
            End Get
            Set(value As Object)
                D(name) = value
            End Set
        End Property

        Public Property Var(name As String) As Object
            Get
                Return Item(name)
            End Get
            Set(value As Object)
                Item(name) = value
            End Set
        End Property
    End Class

    Public Class Output
        ''' <summary>
        ''' Here the value goes to the console, where the host shows it in its own output pane.
        ''' </summary>
        Public Shared Sub Show(v As Object)
            Console.WriteLine(v)
        End Sub
    End Class

    ''' <summary>Drive letters map to $FOXTABLE_DRIVES/x/…; without the setting no drive exists.</summary>
    Public Class FileSys
        Public Shared Function Map(p As String) As String
            Dim m = Text.RegularExpressions.Regex.Match(p, "^([a-zA-Z]):[\\/]?(.*)$"), root = Environment.GetEnvironmentVariable("FOXTABLE_DRIVES")
            If m.Success Then
                If String.IsNullOrEmpty(root) Then Return Nothing
                p = Path.Combine(root, m.Groups(1).Value.ToLower(), m.Groups(2).Value)
            End If
            Return p.Replace("\"c, "/"c)
        End Function

        Public Shared Function DirectoryExists(p As String) As Boolean
            Return Directory.Exists(Map(p))
        End Function

        Public Shared Function FileExists(p As String) As Boolean
            Return File.Exists(Map(p))
        End Function

        Public Shared Sub CreateDirectory(p As String)
            Directory.CreateDirectory(Map(p))
        End Sub

        Public Shared Sub CopyFile(a As String, b As String)
            File.Copy(Map(a), Map(b))
        End Sub
    End Class

    Public Class Project
        Public Shared Sub [Exit](Optional save As Boolean = True)
            If Host.Window IsNot Nothing Then Host.Window.Close()
        End Sub
    End Class

    ''' <summary>The host's own tools are not rebuilt: each says what it would do, on which table.</summary>
    Public Class Syscmd
        Public Shared ReadOnly Table As New TableCommands, Project As New ProjectCommands, Row As New RowCommands

        Public Class TableCommands
            Public Sub BuildGroupTable()
                Output.Show("分组统计: " & CurrentTable.Name)
            End Sub

            Public Sub SetSubtotalMode()
                Output.Show("汇总模式: " & CurrentTable.Name)
            End Sub

            Public Sub BuildCrossTable()
                Output.Show("交叉统计: " & CurrentTable.Name)
            End Sub
        End Class

        Public Class ProjectCommands
            Public Sub ExportToExcel()
                Output.Show("导出Excel: " & CurrentTable.Name)
            End Sub
        End Class

        Public Class RowCommands
            Public Sub AddNew()
                CurrentTable.AddNew()
            End Sub

            Public Sub Delete()
                If CurrentTable.Current IsNot Nothing Then CurrentTable.Current.Delete()
            End Sub
        End Class
    End Class

    Public Class BeforeConnectOuterDataSourceEventArgs
        Public ProjectPath, ConnectionString As String
    End Class

    Public Class BeforeLoadOuterTableEventArgs
        Public DataTableName, SelectString As String
    End Class

    Public Class FileWatchEventArgs
        Public FullPath, Name As String
    End Class

    Public Class DragColumnEventArgs
    End Class

    Public Class RowColPositionEventArgs
    End Class

    Public Class RibbonEventArgs
        Public Sender As Object
    End Class

    Public Class RibbonButtonEventArgs
        Inherits RibbonEventArgs
    End Class

    Public Enum DataRowState
        Detached = 1
        Unchanged = 2
        Added = 4
        Deleted = 8
        Modified = 16
    End Enum

    Public Enum ControlTypeEnum
        Label
        ComboBox
        DateTimePicker
    End Enum

    Public Enum StripTypeEnum2
        OutLookToolStrip
    End Enum

    Public Enum StripItemTypeEnum
        Button
        Separator
    End Enum

    Public Enum TextPositionEnum
        BottomRight
    End Enum

    Public Enum TextImageRelationEnum
        ImageAboveText
    End Enum

    Public Enum DateGroupEnum
        Year
        Month
    End Enum
End Namespace

Namespace C1.Win.C1Input
    ''' <summary>Stand-in for the one ComponentOne enum the project sets.</summary>
    Public Enum VisualStyle
        Office2007Blue
    End Enum
End Namespace
