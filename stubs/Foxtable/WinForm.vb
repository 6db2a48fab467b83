' Stand-in for the host's forms: each form of Project.xml opens as a real WinForms window whose
' controls are wrapped under the names the code uses.
Imports System.Xml.Linq
Imports SWF = System.Windows.Forms

Namespace Foxtable.WinForm

    Public Class Form
        Public ReadOnly Name As String, Def As XElement
        Public BaseForm As SWF.Form, Panel As ToolStripContentPanel, Strips As Strips
        Private ReadOnly Ctls As New Dictionary(Of String, Object)

        Sub New(def As XElement)
            Me.Def = def
            Name = def.@Name
        End Sub

        Public ReadOnly Property Opened As Boolean
            Get
                Return BaseForm IsNot Nothing AndAlso Not BaseForm.IsDisposed AndAlso BaseForm.Visible
            End Get
        End Property

        Public Property Text As String
            Get
                Return BaseForm.Text
            End Get
            Set(value As String)
                BaseForm.Text = value
            End Set
        End Property

        Public ReadOnly Property Width As Integer
            Get
                Return BaseForm.Width
            End Get
        End Property

        Public ReadOnly Property Controls(name As String) As Object
            Get
                Dim c As Object = Nothing
                Ctls.TryGetValue(name, c)
                Return c
            End Get
        End Property

        Public Sub Open(Optional left As Integer = Integer.MaxValue, Optional top As Integer = Integer.MaxValue)
            If Opened Then
                BaseForm.Activate()
                Return
            End If
            Dim q = Host.Quiet
            Host.Quiet = True
            BaseForm = New SWF.Form With {.Text = Name, .Width = If(Def.@Width, 700), .StartPosition = If(left = Integer.MaxValue, FormStartPosition.CenterScreen, FormStartPosition.Manual), .Location = New Point(left Mod 10000, top Mod 10000)}
            Dim c As New ToolStripContainer With {.Dock = DockStyle.Fill}
            BaseForm.Controls.Add(c)
            Panel = c.ContentPanel
            Strips = New Strips(Me, c.TopToolStripPanel)
            Ctls.Clear()
            For Each x In Def.Elements
                AddControl(Make(x))
            Next
            AddHandler BaseForm.FormClosed, Sub() Tables.L.RemoveAll(Function(t) t.Form Is Me)
            BaseForm.Show()
            Host.Quiet = q
            For Each t In Ctls.Values.OfType(Of Table)
                t.Table.CurrentChanged()
            Next
            Dim fs = Host.Xml.<Forms>(0)
            Functions.Execute(fs.@Load, Me)
            For Each f In If(Def.@Load, "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                Functions.Execute(f)
            Next
            If Def.@Edit IsNot Nothing Then Functions.Execute(fs.@Edit, Me, Def.@Edit)
        End Sub

        Private Function Make(x As XElement) As Control
            Select Case x.Name.LocalName
                Case "Table"
                    Dim t = Tables(x.@Table)
                    If x.@Copy IsNot Nothing Then
                        t = New Foxtable.Table(Name & "_" & x.@Name, DataTables(x.@Table), Me)
                        Tables.L.RemoveAll(Function(o) o.Name = t.Name)
                        Tables.Add(t)
                    End If
                    Return New Table(x.@Name, t)
                Case "ListView"
                    Return New ListView(x.@Name)
                Case "TreeView"
                    Return New TreeView(x.@Name)
                Case Else
                    Return New Control(x.@Name, New SWF.Button With {.Text = x.@Name, .Dock = DockStyle.Bottom})
            End Select
        End Function

        ''' <summary>
        ''' In this stub every type other than Label and DateTimePicker gives a plain WinForms
        ''' ComboBox, whereas Foxtable's CreateControl builds a control of the requested type.
        ''' </summary>
        Public Function CreateControl(name As String, type As ControlTypeEnum) As Control
            Select Case type
                Case ControlTypeEnum.Label
                    Return New Label(name)
                Case ControlTypeEnum.DateTimePicker
                    Return New DateTimePicker(name)
                Case Else
                    Return New ComboBox(name)
            End Select
        End Function

        Public Sub AddControl(c As Control)
            Panel.Controls.Add(c.Base)
            Ctls(c.Name) = c
        End Sub

        Public Sub ClearControl()
            Panel.Controls.Clear()
            Ctls.Clear()
        End Sub
    End Class

    Public Class Control
        Public ReadOnly Base As SWF.Control

        Sub New(name As String, b As SWF.Control)
            b.Name = name
            Base = b
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Base.Name
            End Get
        End Property

        Public Property Left As Integer
            Get
                Return Base.Left
            End Get
            Set(value As Integer)
                Base.Left = value
            End Set
        End Property

        Public Property Top As Integer
            Get
                Return Base.Top
            End Get
            Set(value As Integer)
                Base.Top = value
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return Base.Width
            End Get
            Set(value As Integer)
                Base.Width = value
            End Set
        End Property

        Public Property Height As Integer
            Get
                Return Base.Height
            End Get
            Set(value As Integer)
                Base.Height = value
            End Set
        End Property

        Public Property Font As Font
            Get
                Return Base.Font
            End Get
            Set(value As Font)
                Base.Font = value
            End Set
        End Property

        Public Property Text As String
            Get
                Return Base.Text
            End Get
            Set(value As String)
                Base.Text = value
            End Set
        End Property

        Public Property BackColor As Color
            Get
                Return Base.BackColor
            End Get
            Set(value As Color)
                Base.BackColor = value
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return Base.Enabled
            End Get
            Set(value As Boolean)
                Base.Enabled = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return Base.Visible
            End Get
            Set(value As Boolean)
                Base.Visible = value
            End Set
        End Property

        ''' <summary>"table.column": the control shows and edits that column of the table's current row.</summary>
        Public WriteOnly Property BindingField As String
            Set(value As String)
                Dim p = value.Split("."c)
                Dim b = Base.DataBindings.Add(If(TypeOf Base Is SWF.DateTimePicker, "Value", "Text"), Tables(p(0)).Binding, p(1), True, DataSourceUpdateMode.OnPropertyChanged)
                AddHandler Tables(p(0)).Binding.ListChanged, Sub()
                                                                  If Base.Focused Then Return
                                                                  b.DataSourceUpdateMode = DataSourceUpdateMode.Never
                                                                  b.ReadValue()
                                                                  b.DataSourceUpdateMode = DataSourceUpdateMode.OnPropertyChanged
                                                              End Sub
            End Set
        End Property
    End Class

    Public Class Label
        Inherits Control

        Sub New(name As String)
            MyBase.New(name, New SWF.Label)
        End Sub

        Public Property TextAlign As ContentAlignment
            Get
                Return CType(Base, SWF.Label).TextAlign
            End Get
            Set(value As ContentAlignment)
                CType(Base, SWF.Label).TextAlign = value
            End Set
        End Property
    End Class

    Public Class ComboBox
        Inherits Control
        ''' <summary>
        ''' These fields are only stored and nothing reads them, so setting them changes neither the
        ''' look nor the behaviour of the wrapped WinForms ComboBox, unlike the styled input control
        ''' of the host.
        ''' </summary>
        Public VisualStyle As C1.Win.C1Input.VisualStyle, AutoComplete As Boolean

        Sub New(name As String)
            MyBase.New(name, New SWF.ComboBox)
        End Sub
    End Class

    Public Class DateTimePicker
        Inherits Control
        Public VisualStyle As C1.Win.C1Input.VisualStyle

        Sub New(name As String)
            MyBase.New(name, New SWF.DateTimePicker)
        End Sub
    End Class

    Public Class Table
        Inherits Control
        Public ReadOnly Table As Foxtable.Table

        Sub New(name As String, t As Foxtable.Table)
            MyBase.New(name, New Panel With {.Dock = DockStyle.Top, .Height = 200})
            Table = t
            t.AddGrid(Base)
        End Sub
    End Class

    Public Class ListView
        Inherits Control
        Public ReadOnly Rows As New ListViewRows(Me), Images As New ListViewImages(Me)

        Sub New(name As String)
            MyBase.New(name, New SWF.ListView With {.Dock = DockStyle.Fill, .ShowItemToolTips = True, .LargeImageList = New ImageList With {.ImageSize = New Size(48, 48)}})
        End Sub

        Public ReadOnly Property List As SWF.ListView
            Get
                Return Base
            End Get
        End Property

        Public ReadOnly Property Groups As ListViewGroupCollection
            Get
                Return List.Groups
            End Get
        End Property

        Public Property View As View
            Get
                Return List.View
            End Get
            Set(value As View)
                List.View = value
            End Set
        End Property

        Public ReadOnly Property Current As ListViewRow
            Get
                Return If(List.SelectedItems.Count = 0, Nothing, List.SelectedItems(0))
            End Get
        End Property
    End Class

    Public Class ListViewRow
        Inherits ListViewItem
    End Class

    Public Class ListViewRows
        Private ReadOnly Owner As ListView

        Sub New(o As ListView)
            Owner = o
        End Sub

        Public Sub Clear()
            Owner.List.Items.Clear()
        End Sub

        Public Function Add() As ListViewRow
            Add = New ListViewRow
            Owner.List.Items.Add(Add)
        End Function
    End Class

    Public Class ListViewImages
        Private ReadOnly Owner As ListView

        Sub New(o As ListView)
            Owner = o
        End Sub

        Public Sub Clear()
            Owner.List.LargeImageList.Images.Clear()
        End Sub

        Public Sub AddLargeImage(key As String, file As String)
            Owner.List.LargeImageList.Images.Add(key, GetImage(file))
        End Sub
    End Class

    Public Class TreeView
        Inherits Control

        Sub New(name As String)
            MyBase.New(name, New SWF.TreeView With {.Dock = DockStyle.Fill})
        End Sub

        Public ReadOnly Property Tree As SWF.TreeView
            Get
                Return Base
            End Get
        End Property

        Public ReadOnly Property Nodes As TreeNodes
            Get
                Return New TreeNodes With {.Nodes = Tree.Nodes}
            End Get
        End Property

        ''' <summary>One level per column named in cols, one node per value, in the order of the rows.</summary>
        Public Sub BuildTree(t As Foxtable.DataTable, cols As String, Optional filter As String = "", Optional sort As String = "")
            Tree.Nodes.Clear()
            Add(Tree.Nodes, t, t.Base.Select(filter, sort), cols.Split("|"c), 0)
        End Sub

        Private Shared Sub Add(ns As TreeNodeCollection, t As Foxtable.DataTable, rows As IEnumerable(Of SD.DataRow), cols() As String, i As Integer)
            For Each g In rows.GroupBy(Function(r) r(cols(i)).ToString())
                Dim n As New TreeNode With {.Name = g.Key, .Text = g.Key, .DataRow = New DataRow(t, g.First())}
                ns.Add(n)
                If i < cols.Length - 1 Then Add(n.Nodes, t, g, cols, i + 1)
            Next
        End Sub

        Public ReadOnly Property AllNodes As List(Of TreeNode)
            Get
                AllNodes = New List(Of TreeNode)
                Walk(Tree.Nodes, AllNodes)
            End Get
        End Property

        Private Shared Sub Walk(ns As TreeNodeCollection, l As List(Of TreeNode))
            For Each n As TreeNode In ns
                l.Add(n)
                Walk(n.Nodes, l)
            Next
        End Sub

        Public Sub ExpandAll()
            Tree.ExpandAll()
        End Sub
    End Class

    Public Class TreeNode
        Inherits SWF.TreeNode
        Public DataRow As DataRow
    End Class

    Public Class TreeNodes
        Public Nodes As TreeNodeCollection

        Public Sub Insert(name As String, text As String, index As Integer)
            Nodes.Insert(index, New TreeNode With {.Name = name, .Text = text})
        End Sub
    End Class

    Public Class Strips
        Inherits Coll(Of Strip)
        Private ReadOnly Form As Form, Panel As ToolStripPanel

        Sub New(f As Form, p As ToolStripPanel)
            Form = f
            Panel = p
        End Sub

        Public Shadows Sub Clear()
            Panel.Controls.Clear()
            MyBase.Clear()
        End Sub

        ''' <summary>
        ''' The type and dock arguments are ignored in this stub: every strip becomes a stretched
        ''' ToolStrip in the form's top panel, whatever docking the caller asks for.
        ''' </summary>
        Public Overloads Function Add(name As String, type As StripTypeEnum2, dock As DockStyle) As Strip
            Dim s As New ToolStrip With {.Name = name, .Stretch = True}
            Panel.Controls.Add(s)
            Add = New Strip With {.Base = s, .Items = New StripItems(Form, s.Items)}
            Add(Add)
        End Function
    End Class

    Public Class Strip
        Public Base As ToolStrip, Items As StripItems

        Public ReadOnly Property Name As String
            Get
                Return Base.Name
            End Get
        End Property

        Public ReadOnly Property BaseControl As ToolStrip
            Get
                Return Base
            End Get
        End Property
    End Class

    Public Class StripItems
        Inherits Coll(Of StripItem)
        Private ReadOnly Form As Form, Target As ToolStripItemCollection

        Sub New(f As Form, t As ToolStripItemCollection)
            Form = f
            Target = t
        End Sub

        ''' <summary>A click on a button calls the project's toolbar function with the form and the item's name.</summary>
        Public Overloads Function Add(name As String, text As String, image As String, Optional type As StripItemTypeEnum = StripItemTypeEnum.Button) As StripItem
            ' Only the Button type produces a clickable item here; every other item type falls
            ' back to a separator, which the host would render as its own kind of item.
            Dim b As ToolStripItem = New ToolStripSeparator
            If type = StripItemTypeEnum.Button Then
                b = New ToolStripDropDownButton(text, GetImage(image)) With {.ShowDropDownArrow = False}
                AddHandler b.Click, Sub() Functions.Execute(Host.Xml.<Forms>.@Click, Form, name)
            End If
            b.Name = name
            Target.Add(b)
            Add = New StripItem With {.Base = b, .Items = New StripItems(Form, If(TryCast(b, ToolStripDropDownItem)?.DropDownItems, Nothing))}
            Add(Add)
        End Function
    End Class

    Public Class StripItem
        ''' <summary>
        ''' ShortcutKeys and TextPosition are plain fields in this stub and are never applied to the
        ''' underlying ToolStripItem, so they have no visible effect.
        ''' </summary>
        Public Base As ToolStripItem, Items As StripItems, ShortcutKeys As Keys, TextPosition As TextPositionEnum

        Public ReadOnly Property Name As String
            Get
                Return Base.Name
            End Get
        End Property

        Public Property Text As String
            Get
                Return Base.Text
            End Get
            Set(value As String)
                Base.Text = value
            End Set
        End Property

        Public Property Image As Image
            Get
                Return Base.Image
            End Get
            Set(value As Image)
                Base.Image = value
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return Base.Enabled
            End Get
            Set(value As Boolean)
                Base.Enabled = value
            End Set
        End Property

        Public Property ToolTip As String
            Get
                Return Base.ToolTipText
            End Get
            Set(value As String)
                Base.ToolTipText = value
            End Set
        End Property

        Public WriteOnly Property DisplayText As Boolean
            Set(value As Boolean)
                Base.DisplayStyle = If(value, ToolStripItemDisplayStyle.ImageAndText, ToolStripItemDisplayStyle.Image)
            End Set
        End Property
    End Class
End Namespace

Namespace Foxtable.RibbonMenu
    ''' <summary>Stand-in ribbon parts; the main window renders them in its menu strip.</summary>
    Public MustInherit Class Element
        Public ReadOnly Name As String
        Public Text As String

        Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class Tab
        Inherits Element
        Public ReadOnly Groups As New Coll(Of Group)

        Sub New(name As String)
            MyBase.New(name)
        End Sub

        Default Public ReadOnly Property Item(name As String) As Group
            Get
                Return Groups(name)
            End Get
        End Property
    End Class

    Public Class Group
        Inherits Element
        Public ReadOnly Items As New Coll(Of Element)

        Sub New(name As String)
            MyBase.New(name)
        End Sub
    End Class

    Public Class ToggleButton
        Inherits Element
        Public LargeImage As Image, TextImageRelation As TextImageRelationEnum, ToolTip As String

        Sub New(name As String)
            MyBase.New(name)
        End Sub
    End Class

    Public Class Separator
        Inherits Element

        Sub New(name As String)
            MyBase.New(name)
        End Sub
    End Class
End Namespace
