Imports System.IO
Imports Foxtable

Public Class StartTests
    <Fact>
    Public Sub FirstStartCopiesTheTemplateAndASecondStartKeepsItsData()
        ' The first open copies the template database under d\茶室管理数据文件, and the contents are
        ' compared as text.
        Dim dir = OpenProject()
        Dim file = Path.Combine(dir, "d", "茶室管理数据文件", "茶室管理数据库.mdb")
        Assert.Equal(IO.File.ReadAllText(Path.Combine(Root, "Attachments", "茶室管理.mdb")), IO.File.ReadAllText(file))
        Assert.Equal(1, DataTables("客户级别管理").DataRows.Count)
        Dim r = Tables("财务记录").AddNew()
        r("收支") = "支出"
        r.Save()
        ' Reopening keeps the saved 支出 row, so an existing database is not copied over again.
        Assert.True(Host.Open(Path.Combine(Root, "Project.xml")))
        Assert.Equal("支出", DataTables("财务记录").DataRows(0)("收支"))
    End Sub

    <Fact>
    Public Sub WithoutDriveDTheDatabaseGoesUnderC()
        ' With only a "c" drive folder, the database is placed under c instead of d.
        Dim dir = OpenProject("c")
        Assert.True(IO.File.Exists(Path.Combine(dir, "c", "茶室管理数据文件", "茶室管理数据库.mdb")))
        Assert.Equal(1, DataTables("客户级别管理").DataRows.Count)
    End Sub

    <Fact>
    Public Sub SalesAndRetailOpenEmptyWhileOtherTablesLoadAllRows()
        OpenProject()
        Dim sale = DataTables("销售记录").AddNew()
        DataTables("零售物品").AddNew().Save()
        DataTables("员工管理").AddNew().Save()
        Assert.Equal(1, SavedRows("销售记录"))
        ' After reopening, 销售记录 and 零售物品 load no rows though rows were saved. 员工管理 loads all of
        ' its rows, and 顶部设置 has 25 rows.
        Assert.True(Host.Open(Path.Combine(Root, "Project.xml")))
        Assert.Equal(0, DataTables("销售记录").DataRows.Count)
        Assert.Equal(0, DataTables("零售物品").DataRows.Count)
        Assert.Equal(1, DataTables("员工管理").DataRows.Count)
        Assert.Equal(25, DataTables("顶部设置").DataRows.Count)
        Assert.Equal(SavedRows("窗口按键设置"), DataTables("窗口按键设置").DataRows.Count)
    End Sub

    <Fact>
    Public Sub MainWindowShowsATabPerTable()
        ' There is one tab per data table, and 零售物品 is current after opening.
        OpenProject()
        Assert.True(Host.Window.Visible)
        Assert.Equal(DataTables.Count, Host.Tabs.TabPages.Count)
        Assert.Equal("零售物品", CurrentTable.Name)
        Assert.True(Tables("销售记录").Cols.Count > 20)
    End Sub
End Class
