Imports System.IO
Imports System.Reflection
Imports Foxtable

''' <summary>Opens the project as Foxtable.exe does and acts on it as a user would.</summary>
Public Module Helpers
    Public ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ".."))
    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly Log As New StringWriter
    Private NextAnswer As DialogResult = DialogResult.OK
    <ThreadStatic> Private Answerer As Timer

    ''' <summary>A fresh drives folder holding d/ (or the given drives), then the project opened from Project.xml.</summary>
    Public Function OpenProject(ParamArray drives() As String) As String
        Dim dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        For Each d In If(drives.Length = 0, {"d"}, drives)
            Directory.CreateDirectory(Path.Combine(dir, d))
        Next
        Environment.SetEnvironmentVariable("FOXTABLE_DRIVES", dir)
        Console.SetOut(Log)
        Log.GetStringBuilder().Clear()
        Messages.Clear()
        If Answerer Is Nothing Then
            Answerer = New Timer With {.Interval = 50}
            AddHandler Answerer.Tick, AddressOf AnswerMessage
            Answerer.Start()
        End If
        Assert.True(Host.Open(Path.Combine(Root, "Project.xml")))
        Return dir
    End Function

    ''' <summary>The next message box is answered with this (else OK).</summary>
    Public Sub Answer(r As DialogResult)
        NextAnswer = r
    End Sub

    Private Sub AnswerMessage()
        For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.GetType().Name = "MessageBoxForm").ToList()
            Messages.Add(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
            f.DialogResult = NextAnswer
            NextAnswer = DialogResult.OK
        Next
    End Sub

    Public ReadOnly Property Output As String
        Get
            Return Log.ToString()
        End Get
    End Property

    ''' <summary>Raises a grid's own event, as the user's action on that cell would.</summary>
    Public Sub OnCell(t As Table, method As String, row As Integer, col As String, Optional grid As Integer = 0)
        Dim g = t.Grids(grid)
        g.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {GetType(DataGridViewCellEventArgs)}, Nothing).Invoke(g, {New DataGridViewCellEventArgs(g.Columns(col).Index, row)})
    End Sub

    ''' <summary>How many rows the table has in the database (that match the filter).</summary>
    Public Function SavedRows(t As String, Optional filter As String = "") As Integer
        Return DataTables(t).SQLCompute("count(0)", filter)
    End Function

    ''' <summary>Selects a table's tab in the main window.</summary>
    Public Sub SelectTab(t As String)
        Host.Tabs.SelectedTab = Host.Tabs.TabPages.Cast(Of TabPage).First(Function(p) p.Text = t)
    End Sub

    ''' <summary>Clicks a toolbar item of an open form.</summary>
    Public Sub ClickItem(form As String, item As String)
        Forms(form).Strips("工具栏1").Items(item).Base.PerformClick()
    End Sub
End Module
