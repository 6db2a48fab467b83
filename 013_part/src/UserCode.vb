Option Compare Text
Imports Foxtable

Public Module UserCode
    Sub AQTErn0EKsoh6E2YT(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.BuildGroupTable()
    End Sub

    Sub AbpEcwcDxrNKJp0cb(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.SetSubtotalMode()
    End Sub

    Sub A3rWMAMF2PtMqvY2g(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.BuildCrossTable()
    End Sub

    Sub ArjEWxmTEYstY9W2B(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.ExportToExcel()
    End Sub

    Sub AW51mQWZ7DvYnMeOH(ByVal e As Foxtable.RibbonEventArgs)
        ' Only the sender is passed, so the shared function must work out which menu item was
        ' clicked from it.
        Functions.Execute("菜单点击", e.Sender)
    End Sub

End Module
