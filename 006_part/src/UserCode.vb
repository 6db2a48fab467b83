' User functions, each called by name with an Args array, that run a room-booking, stock, finance
' and customer application on Foxtable tables and forms. Some rebuild the interface from setting
' tables: the ribbon from 顶部设置, form toolbars from 窗口按键设置, the room list, edit forms and the
' finance tree. 工具栏点击 dispatches clicks on form name and item name. Others keep derived data in
' step: 仓库管理 stock follows rows passed to 库存更新, customer balances follow 充值记录 and 销售记录, and 折扣提成管理
' columns follow 客户级别管理. Option Compare Text makes string comparisons here case-insensitive.
Option Compare Text
Imports Foxtable
Imports DataRow = Foxtable.DataRow
Imports DataRowState = Foxtable.DataRowState


Public Module UserCode


    ''' <summary>
    ''' Rebuilds ListView1 on the 房间管理 form and returns 1 without doing anything when that form is
    ''' closed. It first marks rooms held by today's reservations as 预留 and copies the customer onto
    ''' them. It then lists every room of the 房间管理 table in 序号 order, with an icon keyed by its 状态.
    ''' 工具栏点击 reruns it after deleting a room.
    ''' </summary>
    Public Function 包厢或座位汇总(ByVal Args() As Object)
        If Forms("房间管理").Opened = False Then
            Return 1
        End If

        Dim filter As String
        ' The date literal style follows the source type: type 1 wraps dates in # and type 2 in
        ' quotes. The window runs from today's midnight up to, but not including, tomorrow's
        ' midnight, so a booking at 23:59 today is picked up and one at 00:00 tomorrow is not.
        If DataTables("预约管理").SourceType = 1 Then
            filter = "预约时间>=#" & DateTime.Now.Date() & "# and 预约时间<#" & DateTime.Now.AddDays(1).Date & "# and 预约状态='预留'"
        ElseIf DataTables("预约管理").SourceType = 2 Then
            filter = "预约时间>='" & DateTime.Now.Date() & "' and 预约时间<'" & DateTime.Now.AddDays(1).Date & "' and 预约状态='预留'"
        End If
        ' Loading with this filter leaves only today's held bookings in 预约管理, which is what the
        ' loop below walks.
        DataTables("预约管理").LoadFilter = filter
        DataTables("预约管理").Load()

        For Each d2 In DataTables("预约管理").DataRows  '首先更新房号里面的预约....
            ' The booking's 序号 is matched against the room's 序号; a booking whose room is not found
            ' is skipped without error.
            Dim drbq As DataRow = DataTables("房间管理").Find("序号='" & d2("序号") & "'", "", 0)
            If drbq IsNot Nothing Then
                drbq("状态") = "预留"
                drbq("客户名称") = d2("客户名称")
                drbq("手机号码") = d2("手机号码")
                drbq.Save()
            End If
        Next

        Output.Show(1)

        ' Groups, rows and images are all cleared so that a rebuild, such as the one after a room
        ' is deleted, does not stack a second set of items on the first.
        Dim pp As WinForm.ListView = Forms("房间管理").Controls("ListView1")
        pp.Groups.Clear()   '清空所有行
        pp.Rows.Clear()
        pp.Images.Clear()
        pp.View = View.LargeIcon

        Output.Show(2)

        ' The image keys are the same strings as the 状态 values, so setting ImageKey to the room's
        ' 状态 further down picks the 空闲, 进行 or 预留 icon directly.
        pp.Images.AddLargeImage("空闲", "kong.gif")   '预加载图片
        pp.Images.AddLargeImage("进行", "jx.gif")
        pp.Images.AddLargeImage("预留", "yy.gif")

        ' Sorting the table view by 序号 fixes the order in which the rows below are added to the
        ' list.
        Tables("房间管理").Sort = "序号"  '排序

        Output.Show(3)

        For Each hang In Tables("房间管理").Rows
            ' A room with no 状态 is written back as 空闲 and saved, so it is shown as free and still
            ' gets an icon key.
            If hang.IsNull("状态") Then   '检测状态为空,清空默认空闲
                hang("状态") = "空闲"
                hang.Save()
            End If

            Dim nhg As WinForm.ListViewRow = pp.Rows.Add   ' 新增行
            ' The list item keeps the room's 序号 as its name and the underlying DataRow in Tag; the
            ' 开启包厢 and 删除包厢 buttons in 工具栏点击 read Current.Tag to get back to the room row.
            nhg.Name = hang("序号")   '这里可以放ID
            nhg.Tag = hang.DataRow  ' 'Tag属性,用来储存任意数据
            ' Held or running rooms show the customer. With a 客户管理 match on 手机号码 the first line is
            ' 序号-级别-客户名称, for example A01-<级别>-<客户名称>, otherwise 序号-客户名称. The phone number goes on
            ' the second line.
            If hang("状态") = "预留" OrElse hang("状态") = "进行" Then
                Dim khdr As DataRow = DataTables("客户管理").Find("手机号码='" & hang("手机号码") & "'")
                If khdr IsNot Nothing Then
                    nhg.Text = hang("序号") & "-" & khdr("级别") & "-" & hang("客户名称") & vbCrLf & hang("手机号码")
                Else
                    nhg.Text = hang("序号") & "-" & hang("客户名称") & vbCrLf & hang("手机号码")
                End If
            Else
                ' Free rooms show the three charge fields joined by colons: 初始费用 100, 分钟元 2 and
                ' 最低时间 30 give A01-空闲 then 100:2:30. The tooltip spells the same numbers out.
                nhg.Text = hang("序号") & "-" & "空闲" & vbCrLf & hang("初始费用") & ":" & hang("分钟元") & ":" & hang("最低时间")
                nhg.ToolTipText = "买断费用:" & hang("初始费用") & vbCrLf & "计费:" & hang("分钟元") & "元/分钟" & vbCrLf & "计费时间不足: " & hang("最低时间") & " 算 " & hang("最低时间")
            End If

            nhg.ImageKey = hang("状态")
        Next

    End Function

    ''' <summary>
    ''' Builds an edit form for the table named in Args(1) inside the form in Args(0), returning 1
    ''' if no such table exists. Each visible column gets a right-aligned label and a bound control.
    ''' They are arranged in as many grid columns as fit the form width and filled top to bottom,
    ''' and the form height is then set from the tallest grid column.
    ''' </summary>
    Public Function 编辑窗口生成(ByVal Args() As Object)
        Dim Form As WinForm.Form = Args(0)
        Dim SourceName As String = Args(1)
        Output.Show(SourceName)
        If Tables.Contains(SourceName) = False Then
            Return 1
        End If
        Dim SourceTable As Table = Tables(SourceName)
        ' All existing controls are removed first, so calling this again on the same form replaces
        ' the layout.
        Form.ClearControl()
        Dim f As New Font("宋体", 9)


        '定义坐标    
        Dim BaseY As Integer = 10    '行坐标
        Dim BaseX As Integer = 10   '列坐标
        Dim LabelWidth As Integer = 130  '标签宽度
        Dim ControlWidth As Integer = 180  '控件宽度
        Dim ControlHeight As Integer = 25  '控件高度

        ' Only visible columns are collected; their order in the table decides their order on the
        ' form.
        Dim ColList As New List(Of String)

        '添加控件
        For Each Col As Col In (SourceTable.Cols)

            If Col.Visible = False Then
                Continue For
            End If

            ColList.Add(Col.Name)

        Next

        ' Counts how many 310-pixel label-plus-control slots fit across the form. With Form.Width
        ' 700: starting from X 10, the first slot ends at 320 and fits, and the second ends at 630
        ' and fits. The third would end at 940, so ColMaxCount is 2.
        Dim ColMaxCount As Integer = 0 '每行控件数 
        For Each strCol As String In ColList
            If BaseX + LabelWidth + ControlWidth > Form.Width Then
                Exit For
            End If
            ColMaxCount = ColMaxCount + 1
            BaseX = BaseX + LabelWidth + ControlWidth
        Next

        Dim MaxRow As Integer
        ' MaxRow is the ceiling of field count over slots per row. With 7 fields and 2 slots, 7
        ' Mod 2 is 1, so MaxRow is 7 \ 2 + 1 = 4: the first grid column takes 4 fields and the
        ' second 3.
        If ColList.Count Mod ColMaxCount = 0 Then
            MaxRow = ColList.Count \ ColMaxCount
        Else : MaxRow = ColList.Count \ ColMaxCount + 1
        End If

        ' Placement restarts at X 50; each label sits 25 pixels left of BaseX and each control 80
        ' pixels right of it.
        BaseX = 50

        Dim colY As Integer = 0

        Dim colCount As Integer = 0

        For Each strCol As String In ColList
            ' Once MaxRow fields are in a grid column, the next field starts a new grid column 310
            ' pixels to the right, back at the top.
            If colCount >= MaxRow Then
                BaseX = BaseX + LabelWidth + ControlWidth
                BaseY = 10   '行坐标
                colCount = 0
            End If

            '标题

            Dim txt As FoxTable.WinForm.Label = Form.CreateControl(strCol & "txt", FoxTable.ControlTypeEnum.Label)
            txt.Text = strCol
            txt.Left = BaseX - 25
            txt.Top = BaseY
            txt.Height = ControlHeight
            txt.Width = 100
            txt.TextAlign = ContentAlignment.BottomRight
            txt.Font = f
            Form.AddControl(txt)

            '控件
            Dim Ctl As FoxTable.WinForm.Control

            ' Any column whose name contains 日期 gets a date picker; every other column gets an
            ' auto-completing combo box.
            If (strCol.Contains("日期")) Then
                Ctl = Form.CreateControl(strCol, FoxTable.ControlTypeEnum.DateTimePicker)
            Else
                Ctl = Form.CreateControl(strCol, FoxTable.ControlTypeEnum.ComboBox)
            End If

            Ctl.Left = BaseX + 80
            Ctl.Top = BaseY
            Ctl.Height = ControlHeight
            Ctl.Width = ControlWidth
            Ctl.Font = f

            If TypeOf Ctl Is FoxTable.WinForm.ComboBox Then
                Dim cmb As FoxTable.WinForm.ComboBox = Ctl
                cmb.VisualStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
                cmb.BackColor = Color.White
                cmb.AutoComplete = True
            ElseIf TypeOf Ctl Is FoxTable.WinForm.DateTimePicker Then
                Dim dtp As FoxTable.WinForm.DateTimePicker = Ctl
                dtp.VisualStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
                dtp.BackColor = Color.White
            End If

            Form.AddControl(Ctl)
            ' The binding string is the table name and column name joined by a dot, so the control
            ' shows and edits that column of the table's current row.
            Ctl.BindingField = SourceTable.Name & "." & strCol

            ' Rows are 35 pixels apart, and colY keeps the lowest BaseY seen plus 3. With 4 fields
            ' the first grid column ends at BaseY 150, giving colY 153. A second column of 3 ends
            ' at 115 and leaves colY alone, so the form becomes 223 pixels tall.
            BaseY = BaseY + 35
            If BaseY > colY Then colY = BaseY + 3
            colCount = colCount + 1

        Next

        '调整窗口大小
        Form.BaseForm.Height = colY + 70

    End Function

    ''' <summary>
    ''' The form opened is the one whose name equals the sender's Name. For the ribbon buttons built
    ''' by 顶部菜单生成 that Name is the row's 按键名, so that value has to be an existing form name.
    ''' </summary>
    Public Function 菜单点击(ByVal Args() As Object)
        ' The sender is the clicked ribbon button, named after the form it opens.
        Forms(Args(0).Name).Open(Integer.MaxValue, Integer.MaxValue)
    End Function

    ''' <summary>
    ''' Keeps the 仓库管理 stock quantity in step with one edited row passed in Args(0). A stock row is
    ''' identified by 大类, 小类 and 单位; rows of 销售记录 count negative and all others positive. The change
    ''' between original and current key and quantity goes to the stock row of the new key. When an
    ''' existing row's key changed, the old quantity is taken back from the old key's row. Rows not
    ''' from 销售记录 are also saved here.
    ''' </summary>
    Public Function 库存更新(ByVal Args() As Object)
        Dim Row As Row = Args(0)

        Dim CompareField() As String = {"大类", "小类", "单位"}

        Dim StrList As New List(Of String)

        Dim i As Integer

        For i = 0 To CompareField.Length - 1

            ' Each key field becomes a quoted condition: & "" turns a null into an empty string
            ' and single quotes are doubled, so a value a'b becomes 大类='a''b'. The three
            ' conditions are joined with and.
            StrList.Add(CompareField(i) & "='" & Replace(Row(CompareField(i)) & "", "'", "''") & "'")

        Next

        Dim newstr As String = String.Join(" and ", StrList.ToArray)


        Dim newNum As Double
        ' Sales take stock away: selling 3 units gives newNum -3, while any other row with 数量 3
        ' gives +3.
        If Row.Table.Name = "销售记录" Then
            newNum = 0 - Row("数量")
        Else

            newNum = Row("数量")
        End If


        Dim osrStrlist As New List(Of String)

        Dim r As String
        For i = 0 To CompareField.Length - 1
            ' The old key is built from original values. Where a field has no original value the
            ' current one is used, so such a field never shows up as a key change.
            r = IIf(Row.DataRow.OriginalIsNull(CompareField(i)), Row(CompareField(i)), Row.DataRow.OriginalValue(CompareField(i)))
            osrStrlist.Add(CompareField(i) & "='" & Replace(r, "'", "''") & "'")
        Next
        Dim oldstr As String = String.Join(" and ", osrStrlist.ToArray)

        Dim oldNum As Double
        If Row.Table.Name = "销售记录" Then
            oldNum = 0 - Row.DataRow.OriginalValue("数量")
        Else
            oldNum = Row.DataRow.OriginalValue("数量")
        End If

        ' The same key and the same signed quantity mean stock needs no change. The row is still
        ' saved unless it belongs to 销售记录, and a message string is returned.
        If newstr = oldstr AndAlso newNum = oldNum Then

            If Row.Table.Name <> "销售记录" Then
                Row.Save()
            End If
            Return "一样,不用保存操作"
        End If

        ' 开始处理新路径
        Dim dr1 As DataRow = DataTables("仓库管理").SQLFind(newstr)
        If dr1 Is Nothing Then
            dr1 = DataTables("仓库管理").AddNew
            For i = 0 To CompareField.Length - 1
                dr1(CompareField(i)) = Row(CompareField(i))
            Next
        End If

        ' With the key unchanged only the difference is applied: a purchase edited from 5 to 8
        ' adds 3, and a sale edited from 5 to 8 gives -8 - (-5), removing 3. With a new key the
        ' whole new quantity goes to that key, and the old one is undone further down.
        If newstr = oldstr Then
            dr1("数量") = dr1("数量") + newNum - oldNum
        Else
            dr1("数量") = dr1("数量") + newNum
        End If

        dr1.Save()

        ' After saving, the local copy is refreshed. A loaded stock row is reloaded from the
        ' database; otherwise AppendLoad brings it into the table so the stock view shows the new
        ' figure.
        dr1 = DataTables("仓库管理").Find(newstr)
        If dr1 IsNot Nothing Then
            dr1.Load()
        Else
            DataTables("仓库管理").AppendLoad(newstr)
        End If


        '==================处理新路径结束
        If Row.DataRow.RowState = DataRowState.Added Then
            '新增行

            If Row.Table.Name <> "销售记录" Then
                Row.Save()
            End If
            ' A newly added row never contributed to stock before, so no old key needs undoing.
            Return "新增行,无需再检测老路径"
        End If

        ' The key changed, so the old quantity leaves the old key. A purchase of 5 moved from key
        ' A to key B ends as A -5 and B +5; if A has no stock row, one is created holding -5.
        If newstr <> oldstr Then
            '开始 处理过的旧路径
            Dim dr As DataRow = DataTables("仓库管理").SQLFind(oldstr)

            If dr Is Nothing Then
                dr = DataTables("仓库管理").AddNew
                For i = 0 To CompareField.Length - 1
                    dr(CompareField(i)) = IIf(Row.DataRow.OriginalIsNull(CompareField(i)), Row(CompareField(i)), Row.DataRow.OriginalValue(CompareField(i)))
                Next
                dr("数量") = 0 - oldNum
            Else
                dr("数量") = dr("数量") - oldNum
            End If

            dr.Save()

            dr = DataTables("仓库管理").Find(oldstr)
            If dr IsNot Nothing Then
                dr.Load()
            Else
                DataTables("仓库管理").AppendLoad(oldstr)
            End If

            ' The source row is saved only after both stock rows have been saved.
            If Row.Table.Name <> "销售记录" Then
                Row.Save()
            End If

            Output.Show(" 旧路径检测完毕")

        Else

            If Row.Table.Name <> "销售记录" Then
                Row.Save()
            End If
            Output.Show(" 旧路径一样的")

        End If


    End Function

    ''' <summary>
    ''' Fills TreeView1 on the 财务记录 form with a year and month tree, labelling each node as income -
    ''' expense = net for its period, and puts a grand total node at the top. The figures come from
    ''' a cross table of 财务记录 grouped by 时间 as 年 and 月, with 金额 summed into one column per 收支 value.
    ''' </summary>
    Public Function 财务记录汇总(ByVal Args() As Object)
        Dim b As New CrossTableBuilder("统计表2", DataTables("财务记录"))
        b.HGroups.AddDef("时间", DateGroupEnum.Year, "年")
        b.HGroups.AddDef("时间", "月")
        b.VGroups.AddDef("收支")
        b.Totals.AddDef("金额", "金额")
        Dim tb As Foxtable.DataTable = b.Build()
        Dim fields() As String

        Dim shou, che As Double
        shou = 0
        che = 0


        Dim TN As WinForm.TreeView = Forms("财务记录").Controls("TreeView1") '这里改为树的名称 
        TN.BuildTree(tb, "年|月", "", "")
        Dim y, m As Integer
        Dim mem As String
        ' The cross table's total columns are told apart by caption rather than position, so it
        ' does not matter which of 金额_1 and 金额_2 holds 收入; only these two columns are inspected.
        fields = New String() {"金额_1", "金额_2"}
        For Each nod In TN.AllNodes
            y = CInt(nod.DataRow("年"))
            m = CInt(nod.DataRow("月")) '改大的时间格式 
            Select Case nod.Level
                Case 0     '大的时间格式 
                    ' Both sums are reset for each node, so a period with no 支出 column shows 0
                    ' rather than the previous node's figure.
                    shou = 0 : che = 0
                    For i As Integer = 0 To fields.Length - 1
                        mem = fields(i)
                        If tb.DataCols.Contains(mem) Then
                            If tb.DataCols(mem).Caption = "收入" Then
                                ' A year node sums all cross-table rows of that year; a month node
                                ' narrows the same sum to that year and month. A year with 500
                                ' income and 200 expense is labelled X年 ( 500-200=300 ).
                                shou = tb.Compute("Sum(" & mem & ")", "年=" & y)
                            ElseIf tb.DataCols(mem).Caption = "支出" Then
                                che = tb.Compute("Sum(" & mem & ")", "年=" & y)
                            End If
                        End If
                    Next
                    nod.Text = nod.Text & "年 ( " & shou & "-" & che & "=" & shou - che & " )"
                Case 1     '小的时间格式 
                    shou = 0 : che = 0
                    For i As Integer = 0 To fields.Length - 1
                        mem = fields(i)
                        If tb.DataCols.Contains(mem) Then
                            If tb.DataCols(mem).Caption = "收入" Then
                                shou = tb.Compute("Sum(" & mem & ")", "年=" & y & " and 月=" & m)
                            ElseIf tb.DataCols(mem).Caption = "支出" Then
                                che = tb.Compute("Sum(" & mem & ")", "年=" & y & " and 月=" & m)
                            End If
                        End If
                    Next
                    nod.Text = nod.Text & "月 ( " & shou & "-" & che & "=" & shou - che & " )"
            End Select

        Next


        '-----------------下面是增加一个总计 -----------------

        shou = 0 : che = 0
        ' The grand total sums whole columns without a filter, and its node is inserted at index 0
        ' under the name 显示所有行.
        For i As Integer = 0 To fields.Length - 1
            mem = fields(i)
            If tb.DataCols.Contains(mem) Then
                If tb.DataCols(mem).Caption = "收入" Then
                    shou = tb.Compute("Sum(" & mem & ")")
                ElseIf tb.DataCols(mem).Caption = "支出" Then
                    che = tb.Compute("Sum(" & mem & ")")
                End If
            End If
        Next
        TN.Nodes.Insert("显示所有行", "显示所有行 ( " & shou & "-" & che & "=" & shou - che & " )", 0)
        TN.ExpandAll()

    End Function

    ''' <summary>
    ''' Rebuilds the ribbon from the rows of 顶部设置. Each row names a tab (功能区), a group (功能组) and a
    ''' toggle button (按键名, 标题, 提示, icon 按键名.ico). Tabs and groups are created the first time their
    ''' name appears and reused after that, so rows sharing 功能区 and 功能组 land in one group. Each
    ''' button is followed by a separator, and GDict remembers every group so the trailing separator
    ''' can be removed at the end.
    ''' </summary>
    Public Function 顶部菜单生成(ByVal Args() As Object)

        ' All existing tabs are removed first, so the ribbon holds only what 顶部设置 describes.
        RibbonTabs.Clear()
        Dim GDict As New Dictionary(Of String, RibbonMenu.Group)
        For Each r As Row In Tables("顶部设置").Rows

            Dim tbItem As RibbonMenu.Tab '这里格子类型不同,变量需另起名,不相互干扰
            Dim gpItem As RibbonMenu.Group
            If RibbonTabs.Contains(r("功能区")) = False Then
                Dim a1 As New RibbonMenu.Tab(r("功能区"))
                a1.Text = r("功能区")   '这里放的是文字
                RibbonTabs.Add(a1)
            End If

            tbItem = RibbonTabs(r("功能区")) '用控件的名称,不是绑定的源数据
            If tbItem.Groups.Contains(r("功能组")) = False Then
                Dim b1 As New RibbonMenu.Group(r("功能组"))
                b1.Text = "   " & r("功能组") & "   "
                tbItem.Groups.Add(b1)
            End If

            gpItem = RibbonTabs(r("功能区"))(r("功能组"))
            ' Keys join the tab and group names with |, so groups of the same name under two
            ' different tabs are recorded separately.
            If GDict.ContainsKey(tbItem.Name & "|" & gpItem.Name) = False Then
                GDict.Add(tbItem.Name & "|" & gpItem.Name, gpItem)
            End If

            Dim c2 As New RibbonMenu.ToggleButton(r("按键名"))
            c2.Text = r("标题")
            c2.LargeImage = GetImage(r("按键名") & ".ico")
            c2.TextImageRelation = TextImageRelationEnum.ImageAboveText  ' "图标在上"
            c2.ToolTip = r("提示")
            gpItem.Items.Add(c2)

            ' Every separator is named abc; the cleanup loop recognises the trailing one by that
            ' name.
            Dim s As New RibbonMenu.Separator("abc")  '加分隔条
            gpItem.Items.Add(s)
            '设置英文名,不要乱输,要不以后就麻烦了
        Next

        ' Each recorded group has received at least one button followed by a separator, so its
        ' last item is a separator named abc. Dropping it leaves separators only between buttons.
        For Each k As String In GDict.Keys
            Dim pl As RibbonMenu.Group = GDict(k)
            If pl.Items(pl.Items.Count - 1).Name = "abc" Then
                pl.Items.RemoveAt(pl.Items.Count - 1)
            End If
        Next


    End Function

    ''' <summary>
    ''' Handles toolbar clicks: Args(0) is the form and Args(1) the item name, and the work is
    ''' chosen first by form name, then by item name. Most delete branches ask for a Yes/No
    ''' confirmation and act on the selected rows from the bottom of the selection up. Many branches
    ''' return 1 when there is no current row.
    ''' </summary>
    Public Function 工具栏点击(ByVal Args() As Object)
        Dim frm As WinForm.Form = Args(0)
        Dim ConName As String = frm.Name
        Dim ItemName As String = Args(1)
        Output.Show(ConName & "  " & ItemName)

        Select Case ConName
            Case "退货操作"
                Select Case ItemName
                    Case "新增"

                        ' Table2 is hidden while 新增退货操作窗口 is opened and 销售记录 is reloaded with only
                        ' negative-quantity rows, then shown again.
                        Forms("退货操作").Controls("Table2").Visible = False
                        Forms("新增退货操作窗口").Open(Integer.MaxValue, Integer.MaxValue)

                        DataTables("销售记录").LoadFilter = "数量<0"
                        DataTables("销售记录").Load()
                        Forms("退货操作").Controls("Table2").Visible = True

                    Case "删除"
                        Dim Table As Table = Forms("退货操作").Controls("Table2").Table
                        If Table.Current Is Nothing Then
                            Return 1
                        End If
                        Dim r As DialogResult = MessageBox.Show("确定删除行?", "删除提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                        If r = DialogResult.Yes Then
                            ' Walking from BottomPosition up to TopPosition means deleting a row
                            ' never shifts the positions still to be visited.
                            For i As Integer = Table.BottomPosition To Table.TopPosition Step -1
                                Dim rw As Row = Table.Rows(i)
                                ' 键 holds the _identify of the matching 销售记录 row. This row's 数量 is
                                ' added to that row's 已退 and saved, and the loaded copy is then
                                ' reloaded if present.
                                Dim dr1 As DataRow = DataTables("销售记录").SQLFind("[_identify]=" & rw("键"))
                                If dr1 IsNot Nothing Then
                                    dr1("已退") = dr1("已退") + rw("数量")
                                    dr1.Save()

                                    dr1 = DataTables("销售记录").Find("[_identify]=" & rw("键"))
                                    If dr1 IsNot Nothing Then
                                        dr1.Load()
                                    End If

                                End If
                                ' 数量 is zeroed and saved before the delete, so the stored row
                                ' first passes through a zero-quantity edit; the delete itself is
                                ' then saved.
                                rw("数量") = 0
                                rw.DataRow.Save()
                                rw.Delete()
                                rw.DataRow.Save()

                            Next
                        End If

                End Select

            Case "仓库管理"
                Select Case ItemName
                    Case "删除"
                        Dim z As Table = Tables("仓库管理")
                        If z.Current Is Nothing Then
                            Return 1
                        End If
                        Dim w As DialogResult = MessageBox.Show("确定删除行?", "删除提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                        If w = DialogResult.Yes Then
                            For st As Integer = z.BottomPosition To z.TopPosition Step -1
                                z.Rows(st).Delete()
                            Next
                        End If
                        ' Deletions here take effect at once because the whole 仓库管理 table is saved
                        ' right after.
                        DataTables("仓库管理").Save()

                    Case "保存数据"
                        DataTables("仓库管理").Save()


                End Select

            Case "进货管理"
                Select Case ItemName
                    Case "新增行"
                        DataTables("进货管理").AddNew()
                    Case "保存数据"
                        Dim rlist6 As New List(Of Row)
                        For Each rw As Row In Tables("进货管理").Rows
                            ' Only new or changed rows are checked. The first missing 大类, 小类, 单位
                            ' or 数量 shows a message and abandons the whole save.
                            If rw.DataRow.RowState <> DataRowState.Unchanged Then
                                Dim CompareField() As String = {"大类", "小类", "单位", "数量"}

                                Dim i As Integer

                                For i = 0 To CompareField.Length - 1
                                    If rw.IsNull(CompareField(i)) Then
                                        MessageBox.Show(CompareField(i) & " 不能为空,请填写后保存!")
                                        Return 1
                                    End If
                                Next
                            End If
                        Next

                        DataTables("进货管理").Save()

                    Case "新增"
                        Syscmd.Row.AddNew()
                        Forms("进货编辑").Open(Integer.MaxValue, Integer.MaxValue)

                    Case "删除"
                        If Tables("进货管理").Current Is Nothing Then
                            Return 1
                        End If
                        Dim r1 As DialogResult = MessageBox.Show("确定删除行?", "删除提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                        If r1 = DialogResult.Yes Then
                            For st As Integer = Tables("进货管理").BottomPosition To Tables("进货管理").TopPosition Step -1
                                Dim rw As Row = Tables("进货管理").Rows(st)
                                Output.Show("进货管理删除:" & rw.DataRow.RowState)
                                ' A row that was never saved is simply deleted; a stored row is
                                ' zeroed and saved before being deleted, in the same way as return
                                ' rows.
                                If rw.DataRow.RowState = DataRowState.Detached OrElse rw.DataRow.RowState = DataRowState.Added Then
                                    rw.Delete()
                                    Output.Show("进货管理删除: " & 1111)
                                    rw.Save()

                                Else
                                    rw("数量") = 0
                                    rw.Save()
                                    rw.Delete()
                                    rw.Save()

                                End If
                            Next
                        End If


                End Select

            Case "员工管理"
                Select Case ItemName
                    Case "新增"
                        DataTables("员工管理").AddNew()
                    ' Here and for 客户管理, deletions stay pending until 保存数据 saves the table.
                    Case "删除"
                        Dim s As Table = Tables("员工管理")
                        If s.Current Is Nothing Then
                            Return 1
                        End If
                        Dim r1 As DialogResult = MessageBox.Show("确定删除行?", "删除提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                        If r1 = DialogResult.Yes Then
                            For st As Integer = s.BottomPosition To s.TopPosition Step -1
                                s.Rows(st).Delete()
                            Next
                        End If

                    Case "保存数据"
                        DataTables("员工管理").Save()
                End Select


            Case "客户管理"
                Select Case ItemName
                    Case "新增"
                        DataTables("客户管理").AddNew()
                    Case "删除"
                        Dim s As Table = Tables("客户管理")
                        If s.Current Is Nothing Then
                            Return 1
                        End If
                        Dim r1 As DialogResult = MessageBox.Show("确定删除行?", "删除提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                        If r1 = DialogResult.Yes Then
                            For st As Integer = s.BottomPosition To s.TopPosition Step -1
                                s.Rows(st).Delete()
                            Next
                        End If

                    Case "保存数据"
                        DataTables("客户管理").Save()
                End Select


            Case "客户级别赠送管理"
                Select Case ItemName
                    Case "删除"
                        ' Deletions act on the grid 客户级别赠送管理_table2 and are saved at once through
                        ' 赠送管理.
                        Dim s As Table = Tables("客户级别赠送管理_table2")
                        If s.Current Is Nothing Then
                            Return 1
                        End If
                        Dim r1 As DialogResult = MessageBox.Show("确定删除行?", "删除提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                        If r1 = DialogResult.Yes Then
                            For st As Integer = s.BottomPosition To s.TopPosition Step -1
                                s.Rows(st).Delete()
                            Next
                        End If
                        DataTables("赠送管理").Save()

                    Case "保存数据"
                        DataTables("客户级别管理").Save()
                        DataTables("赠送管理").Save()
                End Select

            Case "客户级别管理"
                Select Case ItemName
                    Case "新增"
                        Tables("客户级别管理").AddNew()
                    Case "删除"
                        ' In this branch the confirmation comes before the current-row check.
                        Dim r1 As DialogResult = MessageBox.Show("确定删除行?", "删除提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                        If r1 = DialogResult.Yes Then
                            Dim s As Table = Tables("客户级别管理")
                            If s.Current Is Nothing Then
                                Return 1
                            End If
                            For st As Integer = s.BottomPosition To s.TopPosition Step -1
                                s.Rows(st).Delete()
                            Next

                        End If


                    ' After saving levels and gifts, xgjg brings the 客户折扣_ columns of 折扣提成管理 in
                    ' line with the levels. The table is then unloaded and loaded again so the
                    ' changed columns are picked up.
                    Case "保存数据"
                        DataTables("客户级别管理").Save()
                        DataTables("赠送管理").Save()
                        Functions.Execute("xgjg")
                        DataTables.Unload("折扣提成管理") 'Unload
                        DataTables.Load("折扣提成管理")

                End Select

            Case "财务记录"
                Select Case ItemName
                    Case "新增"
                        Tables("财务记录").AddNew()
                    Case "删除"
                        Syscmd.Row.Delete()
                    Case "保存数据"
                        DataTables("财务记录").Save()
                End Select

            Case "充值记录"
                Select Case ItemName
                    Case "新增"
                        Tables("充值记录").AddNew()
                        Forms("充值编辑").Open(Integer.MaxValue, Integer.MaxValue)
                    Case "删除"
                        MessageBox.Show("充值记录,不能删除,如果要删除,请用对冲方式!")
                End Select

            Case "零售物品"
                Dim tbl As Table = Forms("零售物品").Controls("Table1").Table
                Select Case ItemName
                    Case "删除"
                        If tbl.Current Is Nothing Then
                            Return 1
                        End If
                        Dim s As DialogResult = MessageBox.Show("确定删除行?", "删除提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                        Dim xx As String = "删除完成!"
                        If s = DialogResult.Yes Then
                            Dim ssw As String
                            Dim num As Integer
                            ' Each selected item is counted in 销售记录 by 记录码 in the database. Items
                            ' with any sale line are kept and change the final message, while the
                            ' others are deleted, so a mixed selection deletes some rows and still
                            ' reports the warning.
                            For i As Integer = tbl.BottomPosition To tbl.TopPosition Step -1
                                ssw = Replace(tbl.Rows(i)("记录码"), "'", "''")
                                num = DataTables("销售记录").SQLCompute("count(0)", "记录码='" & ssw & "'")
                                If num > 0 Then
                                    xx = "有明细的销售单,禁止删除,请检查!"
                                Else
                                    tbl.Rows(i).Delete()
                                End If
                            Next

                        End If
                        MessageBox.Show(xx)
                    Case "新增"
                        Tables("零售物品").AddNew()
                        Forms("零售添加物品窗口").Open(Integer.MaxValue, Integer.MaxValue)

                End Select

            Case "房间管理-销售记录"
                Select Case ItemName
                    Case "停止计时"
                        ' The first grid row carries the timing state in 单位. The button text and
                        ' icon swap between 停止计时 and 继续计时, but the item keeps the name 停止计时, so
                        ' Items("停止计时") still finds it on the next click.
                        Dim tbl As Table = Forms("房间管理-销售记录").Controls("Table1").Table
                        If tbl.Rows.Count = 0 Then
                            Return 1
                        End If
                        If tbl.Rows(0)("单位") = "计时中" Then
                            tbl.Rows(0)("单位") = "停止计时"
                            frm.Strips("工具栏1").Items("停止计时").Text = "继续计时"
                            frm.Strips("工具栏1").Items("停止计时").Image = GetImage("继续计时.ico")

                        ElseIf tbl.Rows(0)("单位") = "停止计时" Then
                            tbl.Rows(0)("单位") = "计时中"
                            frm.Strips("工具栏1").Items("停止计时").Text = "停止计时"
                            frm.Strips("工具栏1").Items("停止计时").Image = GetImage("停止计时.ico")

                        End If
                    Case "删除物品"
                        If Forms("房间管理-销售记录").Opened = False Then
                            Return 1
                        End If
                        Dim htable As Table = Forms("房间管理-销售记录").Controls("Table1").Table
                        If htable.Current Is Nothing Then
                            Return 1
                        End If
                        Dim r1 As DialogResult = MessageBox.Show("确定删除行?", "删除提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                        If r1 = DialogResult.Yes Then
                            Dim rw As Row
                            For st As Integer = htable.BottomPosition To htable.TopPosition Step -1
                                rw = htable.Rows(st)
                                ' The 初始费用 row is skipped so a room's base charge is never removed
                                ' along with the items.
                                If rw("大类") = "初始费用" Then Continue For
                                rw("数量") = 0
                                rw.Save()
                                rw.Delete()
                                rw.Save()
                            Next

                        End If
                    Case "增加物品"
                        Dim rw As Row = Tables("销售记录").Current
                        If rw Is Nothing Then
                            MessageBox.Show("请先选择已开启的房间!")
                            Return 1
                        End If
                        Forms("增加物品").Open(Integer.MaxValue, Integer.MaxValue)
                    Case "包厢结账"
                        Dim htable As Table = Forms("房间管理-销售记录").Controls("Table1").Table
                        If htable.Rows.Count > 0 Then
                            Dim rw As Row = htable.Rows(0)
                            ' Checkout is refused while the first row is a timed 计费 charge that is
                            ' still 计时中.
                            If rw("大类") = "初始费用" AndAlso rw("小类") = "计费" AndAlso rw("单位") = "计时中" Then
                                MessageBox.Show("此包厢为计时收费,请先 停止计时 !")
                                Return 1
                            End If
                        End If
                        Forms("包厢结账").Open(Integer.MaxValue, Integer.MaxValue)



                End Select

            Case "房间管理"
                Select Case ItemName
                    Case "开启包厢"
                        Dim ctrl As WinForm.ListView = frm.Controls("ListView1")
                        If ctrl.Current Is Nothing Then
                            Return 1
                        End If
                        ' Tag is the room DataRow stored by 包厢或座位汇总; only a room whose 状态 is 空闲
                        ' can be opened.
                        Dim dr As DataRow = ctrl.Current.Tag
                        If dr Is Nothing Then
                            Return 1
                        End If
                        If dr("状态") <> "空闲" Then
                            MessageBox.Show("此房间状态 不是 空闲!")
                            Return 1
                        End If

                        ' The 房间管理 table is moved to that room's row before 开启位置 opens.
                        Tables("房间管理").Position = Tables("房间管理").FindRow(dr)
                        Forms("开启位置").Open(Integer.MaxValue, Integer.MaxValue)


                    Case "新增包厢"
                        Tables("房间管理").AddNew()
                        Forms("房间编辑窗口").Open(Integer.MaxValue, Integer.MaxValue)

                    Case "删除包厢"
                        Dim ctrl As WinForm.ListView = frm.Controls("ListView1")
                        If ctrl.Current Is Nothing Then
                            MessageBox.Show("请先选择要删除的房间!")
                            Return 1
                        End If
                        Dim dr4 As DataRow = ctrl.Current.Tag
                        Dim r3 As DialogResult = MessageBox.Show("你确定要删除房间:  " & dr4("序号") & " ?", "删除提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                        If r3 = DialogResult.Yes Then
                            ' The room row is deleted and saved, and the whole list is rebuilt so
                            ' its item disappears.
                            dr4.Delete()
                            dr4.Save()

                            Functions.Execute("包厢或座位汇总")
                        End If

                End Select

        End Select
    End Function




    ''' <summary>
    ''' Builds a toolbar named 工具栏1 for the form in Args(0) from the 窗口按键设置 rows whose 窗口名 is the
    ''' form's name; with no such rows it returns 1. Buttons are named by 按键名 and use the 图标 column
    ''' as the icon file, or 按键名 when 图标 is null. The 综合工作 form also gets a drop-down of four load
    ''' presets, and then every item is styled and the bar is sized.
    ''' </summary>
    Public Function 工具栏生成(ByVal Args() As Object)
        Dim frm As WinForm.Form = Args(0)
        Output.Show(frm.Name)
        DataTables("窗口按键设置").LoadFilter = "窗口名='" & frm.Name & "'"
        DataTables("窗口按键设置").Load()
        If DataTables("窗口按键设置").DataRows.Count = 0 Then
            Return 1
        End If

        ' Existing strips are cleared only once there are rows to build from.
        frm.Strips.Clear()

        Dim stp As WinForm.Strip = frm.Strips.Add("工具栏1", StripTypeEnum2.OutLookToolStrip, DockStyle.None)
        Dim rc As Integer = 0
        For Each ro As Row In Tables("窗口按键设置").Rows
            rc = rc + 1
            stp.Items.Add(ro("按键名"), " " & ro("标题") & " ", IIf(ro.IsNull("图标"), ro("按键名") & ".ico", ro("图标") & ".ico"))
            ' A separator follows every button but the last. With 3 rows, rc is 1 and 2 after the
            ' first two buttons, both less than 3, and 3 after the last, so two separators appear.
            If rc < DataTables("窗口按键设置").DataRows.Count Then
                stp.Items.Add("", "", "", StripItemTypeEnum.Separator)
            End If

        Next


        If frm.Name = "综合工作" Then
            stp.Items.Add("", "", "", StripItemTypeEnum.Separator)

            stp.Items.Add("快捷加载数据", "快捷加载数据▼", "快速加载.ico", StripItemTypeEnum.Button)

            Dim stpi As WinForm.StripItem = stp.Items("快捷加载数据")

            stpi.Items.Add("本人本周", "本人本周", "本周.ico", StripItemTypeEnum.Button)
            stpi.Items.Add("本人本月", "本人本月", "本月.ico", StripItemTypeEnum.Button)
            stpi.Items.Add("所有人本周", "所有人本周", "本周.ico", StripItemTypeEnum.Button)
            stpi.Items.Add("所有人本月", "所有人本月", "本月.ico", StripItemTypeEnum.Button)
        End If


        ' Items named 123 or 空格 are turned into disabled spacers with no shortcut or tooltip; all
        ' others show their text at the bottom right.
        For Each stpi As WinForm.StripItem In frm.Strips("工具栏1").Items
            If stpi.Name = "123" OrElse stpi.Name = "空格" Then
                stpi.ShortcutKeys = Keys.None
                stpi.Enabled = False
                stpi.ToolTip = ""
            Else
                stpi.DisplayText = True
                stpi.TextPosition = TextPositionEnum.BottomRight

            End If
        Next
        frm.Panel.Parent.Parent.Font = New Font("微软雅黑", 10)
        ' The underlying control is taken as Object and set late-bound: white background, 25 by 25
        ' images and a 30-pixel bar.
        Dim b As Object = frm.Strips("工具栏1").BaseControl
        b.BackColor = Color.White
        b.ImageScalingSize = New Size(25, 25)
        b.Height = 30

    End Function

    ''' <summary>
    ''' Stores the current table's column layout in 表设置 under user 系统 and the table's name, updating
    ''' the row if it exists and adding it otherwise. Each column is written as name-index-print
    ''' width followed by |. Columns 编号 at index 0 with width 80 and 名称 at index 1 with width 120
    ''' give 编号-0-80|名称-1-120|.
    ''' </summary>
    Public Function 保存列设置(ByVal Args() As Object)

        Dim con As String = "系统"  '你的 变量 经理 自己设置一下
        Dim t As Table = CurrentTable
        Dim s As String = ""
        For Each column As Col In t.Cols
            ' Print width is rounded to an integer. A column name containing - or | would not
            ' split back into the same three parts when 加载表设置 reads the string.
            s = "" & s & column.Name & "-" & column.Index & "-" & CInt(column.PrintWidth) & "|"
        Next
        Dim dr As DataRow = DataTables("表设置").Find("用户名='" & con & "' and 表名='" & t.Name & "'")
        If dr IsNot Nothing Then
            dr("设置") = s
            dr.Save()
        Else
            dr = DataTables("表设置").AddNew
            dr("用户名") = con
            dr("表名") = t.Name
            dr("设置") = s
            dr.Save()
        End If
    End Function


    ''' <summary>
    ''' Applies the layout saved by 保存列设置 to the current table, taking the first 表设置 row with the
    ''' table's name whatever its 用户名. Each name-index-width entry moves the column to its saved
    ''' index and restores its print width. Entries are applied in saved order, which is index
    ''' order.
    ''' </summary>
    Public Function 加载表设置(ByVal Args() As Object)
        Dim drc As DataRow = DataTables("表设置").Find("表名='" & CurrentTable.Name & "'")
        If drc IsNot Nothing Then
            Dim a() As String = drc("设置").split("|")
            If a Is Nothing Then
                Return 1
            End If
            Dim b() As String
            For i As Integer = 0 To a.Length - 1
                b = a(i).Split("-")
                ' The empty piece after the final | has fewer than three parts and is skipped.
                ' Columns that no longer exist and indexes beyond the current column count are
                ' skipped as well.
                If b.Length < 3 Then Continue For
                If CurrentTable.Cols.Contains(b(0)) = False Then Continue For
                If b(1) >= CurrentTable.Cols.Count Then Continue For
                CurrentTable.Cols(b(0)).Move(b(1))
                CurrentTable.Cols(b(0)).PrintWidth = b(2)
            Next

        End If
    End Function


    ''' <summary>
    ''' Recomputes the balance figures of the customer whose 手机号码 is in Args(0); sums are taken in
    ''' the database and an empty sum counts as 0. 剩余金额 is total recharges minus positive 实收金额,
    ''' while 总消费金额 sums every 实收金额. Recharges of 1000 with sales of 300 and 50 and a -50 refund
    ''' give 剩余金额 650 and 总消费金额 300.
    ''' </summary>
    Public Function 客户金额更新(ByVal Args() As Object)
        Dim ssw As String = Replace(Args(0), "'", "''")
        Dim s As Object = DataTables("充值记录").SQLCompute("sum(金额)", "手机号码='" & ssw & "'")
        If s = Nothing Then
            s = 0
        End If

        Dim v2 As Object = DataTables("销售记录").SQLCompute("sum(实收金额)", "手机号码='" & ssw & "' and 实收金额>0")
        If v2 = Nothing Then
            v2 = 0
        End If


        Dim dr As DataRow = DataTables("客户管理").Find("手机号码='" & ssw & "'")

        ' A customer that is not loaded is appended from the database; a phone number with no
        ' customer row changes nothing.
        If dr Is Nothing Then
            DataTables("客户管理").AppendLoad("手机号码='" & ssw & "'")
            dr = DataTables("客户管理").Find("手机号码='" & ssw & "'")
        End If

        If dr IsNot Nothing Then
            dr("剩余金额") = s - v2


            Dim v4 As Object = DataTables("充值记录").SQLCompute("sum(金额)", "手机号码='" & ssw & "'")
            If v4 = Nothing Then
                v4 = 0
            End If

            Dim v8 As Object = DataTables("销售记录").SQLCompute("sum(实收金额)", "手机号码='" & ssw & "'")
            If v8 = Nothing Then
                v8 = 0
            End If
            dr("总充值金额") = v4
            dr("总消费金额") = v8

            dr.Save()
        End If

    End Function

    ''' <summary>
    ''' Keeps the columns of 折扣提成管理 in step with 客户级别管理 on connection db. Each level needs a float
    ''' column named 客户折扣_ plus the level, so a level 金卡 needs 客户折扣_金卡. Missing columns are added,
    ''' and columns whose level no longer exists are dropped.
    ''' </summary>
    Public Function xgjg(ByVal Args() As Object)

        Dim a As New Dictionary(Of String, String)     '存储已有的

        Dim c As New Foxtable.SQLCommand
        c.ConnectionName = "db"
        ' where 1=2 returns no rows but all columns, which is enough to read the existing column
        ' names.
        c.CommandText = "select * from {折扣提成管理} where 1=2"

        Dim d As Foxtable.DataTable = c.ExecuteReader()

        c.CommandText = "select * from {客户级别管理} "

        Dim dd As Foxtable.DataTable = c.ExecuteReader(True)

        ' Only columns carrying the 客户折扣_ prefix are recorded, so no other column is ever dropped.
        For Each dc As DataCol In d.DataCols
            If dc.Name.Contains("客户折扣_") = False Then Continue For
            If a.ContainsKey(dc.Name) = False Then
                a.Add(dc.Name, "")
            End If
        Next

        Dim s As String
        For Each dr As DataRow In dd.DataRows
            s = "客户折扣_" & dr("级别")
            If a.ContainsKey(s) = False Then
                c.CommandText = "alter table {折扣提成管理} add " & QuoteColumnName(s) & " float"
                c.ExecuteScalar()
            End If
        Next

        '下面是处理可能需要删除的代码.
        Dim ss As String
        ' The prefix is stripped to get back the level, which is looked up among the loaded levels
        ' with quotes doubled.
        For Each k As String In a.Keys
            ss = k.Replace("客户折扣_", "")
            Dim dr As DataRow = dd.SQLFind("级别='" & Replace(ss, "'", "''") & "'")
            If dr Is Nothing Then
                c.CommandText = "alter table {折扣提成管理} drop column " & QuoteColumnName(k)
                c.ExecuteScalar()
            End If
        Next


    End Function

    ''' <summary>
    ''' Wraps a column name in brackets for the SQL text, doubling any ] inside so the name cannot
    ''' close the brackets early: a]b becomes [a]]b].
    ''' </summary>
    Private Function QuoteColumnName(ByVal name As String) As String
        Return "[" & name.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Copies every row of the table named in Args(0) from connection db2 into the local table of
    ''' the same name, value by value by column name, saving each new row as it goes. Each source
    ''' column must exist in the target. Rows are not matched against existing ones, so running it
    ''' twice adds the rows twice.
    ''' </summary>
    Public Function 导入(ByVal Args() As Object)
        Dim c As New Foxtable.SQLCommand
        c.ConnectionName = "db2"
        Dim tbly As String = Args(0)
        c.CommandText = "select * from {" & tbly & "}"
        Dim d As Foxtable.DataTable = c.ExecuteReader()

        For Each dr1 As DataRow In d.DataRows
            Dim dr2 = DataTables(tbly).AddNew
            For Each dc1 As DataCol In d.DataCols
                dr2(dc1.Name) = dr1(dc1.Name)
            Next
            dr2.Save()
        Next
    End Function


End Module
