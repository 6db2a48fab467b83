' Ribbon button handlers each forward straight to one Foxtable system command on the current table
' or project, while the menu-click handler hands the clicked sender to the function named 菜单点击.
Option Compare Text
Imports Foxtable

Public Module UserCode
    Sub 分组统计(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.BuildGroupTable()
    End Sub

    Sub 汇总模式(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.SetSubtotalMode()
    End Sub

    Sub 交叉统计(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.BuildCrossTable()
    End Sub

    Sub 导出Excel(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.ExportToExcel()
    End Sub

    Sub 菜单点击(ByVal e As Foxtable.RibbonEventArgs)
        Functions.Execute("菜单点击", e.Sender)
    End Sub

End Module
