' Foxtable project event handlers. Before connecting the outer data source, the code picks drive
' D, else C, copies the project's attached Access database there if it is missing, and points a
' Jet OLE DB connection string at it. Outer-table loading, table switches, column drags or
' resizes, and a timer are handed to table filters or named project routines.
Option Compare Text
Imports Foxtable

Public Module UserCode
    Public Sub BeforeConnectOuterDataSource(ByVal e As Foxtable.BeforeConnectOuterDataSourceEventArgs)
        '看看是不是D盘
        If FileSys.DirectoryExists("d:\") = True Then
            ' The template is copied only when the database file is absent, so an existing
            ' database is never overwritten.
            If FileSys.FileExists("d:\茶室管理数据文件\茶室管理数据库.mdb") = False Then
                '创建文件目录
                FileSys.CreateDirectory("d:\茶室管理数据文件\")
                '复制文件到指定目录
                FileSys.CopyFile(e.ProjectPath + "Attachments\茶室管理.mdb", "d:\茶室管理数据文件\茶室管理数据库.mdb")
            End If
            e.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=d:\茶室管理数据文件\茶室管理数据库.mdb;Persist Security Info=False"
        Else
            '看是不是C盘
            If FileSys.DirectoryExists("c:\") = True Then
                If FileSys.FileExists("c:\茶室管理数据文件\茶室管理数据库.mdb") = False Then
                    '创建文件目录
                    FileSys.CreateDirectory("c:\茶室管理数据文件\")
                    '复制文件到指定目录
                    FileSys.CopyFile(e.ProjectPath + "Attachments\茶室管理.mdb", "c:\茶室管理数据文件\茶室管理数据库.mdb")
                End If
                e.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=c:\茶室管理数据文件\茶室管理数据库.mdb;Persist Security Info=False"
            Else
                '既不是D也不是C,直接退出
                Project.Exit(False)
                Process.GetCurrentProcess.Kill()
            End If
        End If
    End Sub

    Public Sub BeforeLoadOuterTable(ByVal e As Foxtable.BeforeLoadOuterTableEventArgs)
        Select Case e.DataTableName
            Case "顶部设置", "窗口按键设置", "表设置"
            ' Only these three tables get a filter, which skips rows whose _Identify is not null.
            ' The first Case matches but does nothing, so those tables, like unlisted ones, load
            ' in full.
            Case "销售记录", "房间记录主表", "零售物品"
                '不加载在表中已经删除的记录
                e.SelectString = "select * from {" + e.DataTableName + "} where [_Identify] Is Null"
                '其他表全部加载
        End Select
    End Sub

    Public Sub CurrentTableChanged()
        Vars.Var("dqb") = CurrentTable.Name
        Execute("加载表设置")
    End Sub

    Public Sub FileChanged(ByVal e As Foxtable.FileWatchEventArgs)
        Output.Show(e.FullPath + "  " + e.Name)
    End Sub

    Public Sub AfterDragColumn(ByVal e As Foxtable.DragColumnEventArgs)
        Execute("保存列设置")
    End Sub

    Public Sub AfterResizeColumn(ByVal e As Foxtable.RowColPositionEventArgs)
        Execute("保存列设置")
    End Sub

    Public Sub Timer_计划1()
        ' The menu is regenerated only when no ribbon tab exists, so later timer ticks leave a
        ' built ribbon alone.
        If RibbonTabs.Count = 0 Then
            Execute("顶部菜单生成")
        End If
    End Sub
End Module
