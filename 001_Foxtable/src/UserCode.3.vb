' Event handlers for Foxtable forms that print or preview a form, fill grids from rental and fee
' tables, filter grids from search boxes and keep a few controls in step. Several handlers read
' Tables("fangwuTable").Current to limit lookups to the selected room, so that table needs a
' current row before they run. Grids named after the form plus "_Table1" are filled by one handler
' and read by others, such as the tenant history grid that the drop-down close handler reads.
' Option Compare Text makes the = and <> string tests in this module ignore case.
Option Compare Text

Partial Public Module UserCode
    Public Sub A74bPHYSbmr9jGhJu(ByVal e As Foxtable.ControlEventArgs)
        Dim doc As PrintDoc = e.Form.GernatePrintDoc
        ' The printer is read from the 参数 column of the 打印设置 row whose 项目 is PrinterName, so that
        ' row must exist before the form is printed.
        doc.PrinterName = CStr(DataTables("打印设置").Find("项目 = 'PrinterName'").Item("参数"))
        doc.Print()
    End Sub

    Public Sub ACtf7BdgjPp7OMQ68(ByVal e As Foxtable.FormEventArgs)
        Dim rentTable As Table = Tables("RentManagement")
        Dim customerTable As Table = Tables("customerInfo")
        Dim fwTable As Table = Tables("fangwuTable")
        Dim currentTable As Table = Tables(e.Form.Name & "_Table1")
        ' Builds an in-memory table for the history grid, with one row per contract; the two date
        ' columns are stored as String.
        Dim LiShiTableBuilder As New DataTableBuilder("历史租客")
        With LiShiTableBuilder
            .AddDef("合同ID", GetType(Double))

            .AddDef("客户姓名", GetType(String))
            .AddDef("联系电话", GetType(String))
            .AddDef("入住日期", GetType(String))


            .AddDef("退房日期", GetType(String))
            .AddDef("状态", GetType(String))
            .Build()
        End With
        With currentTable
            .DataSource = LiShiTableBuilder.BuildDataSource()
            ' The argument alternates column names and widths.
            .SetColVisibleWidth("合同ID|50|客户姓名|80|联系电话|100|入住日期|78|退房日期|78|状态|40")
        End With
        ' Picks every RentManagement contract whose roomID matches the ID of the current
        ' fangwuTable row, so a fangwuTable row must be current.
        For Each rentRow As Foxtable.DataRow In rentTable.DataTable.Select("roomID = " & fwTable.Current.Item("ID"))
            Dim historyRow As Row = currentTable.AddNew()
            historyRow.Item("合同ID") = rentRow.Item("ID")
            ' Reads element 0 of the customerInfo child rows, so each contract needs at least one
            ' related customer row.
            historyRow.Item("客户姓名") = rentRow.GetChildRows("customerInfo")(0).Item("customerName")
            historyRow.Item("联系电话") = rentRow.GetChildRows("customerInfo")(0).Item("Tell")
            historyRow.Item("入住日期") = rentRow.Item("CheckInDate")
            ' modifyDate fills the check-out column.
            historyRow.Item("退房日期") = rentRow.Item("modifyDate")
            historyRow.Item("状态") = rentRow.Item("ContractStatus")

        Next
        ' Moves to the first row so that Current is set when the drop-down close handler reads
        ' this grid.
        currentTable.Position = 0
    End Sub

    ''' <summary>
    ''' Runs only when the drop-down closes with a selection; it moves RentManagement and
    ''' customerInfo to the chosen contract and customer, then limits the fee grid to that contract.
    ''' </summary>
    Public Sub A0U3ae8rh6oCh4qYx(ByVal e As Foxtable.DropDownClosedEventArgs)
        If e.Selected = True Then
            Dim currentHistroy As Table = Tables(e.Form.Name & "_Table1")
            If currentHistroy.Current IsNot Nothing Then

                e.Form.DropDownBox.Value = currentHistroy.Current.Item("客户姓名")
                Dim rentTable As Table = Tables("RentManagement")
                Dim customerTable As Table = Tables("customerInfo")
                ' 合同ID was copied from RentManagement.ID when the history grid was filled, so
                ' FindRow locates the same contract and its index becomes the Position.
                rentTable.Position = rentTable.FindRow("ID = " & currentHistroy.Current.Item("合同ID"))
                ' Must come after the Position change above, because customerID is read from the
                ' newly current contract.
                customerTable.Position = customerTable.FindRow("ID = " & rentTable.Current.Item("customerID"))

                With Tables("费用查询_freeTable")
                    ' For example, room 5 and contract 12 limit 费用查询_freeTable to the fee rows of
                    ' contract 12 in room 5; the three GrandTotal columns below then total only
                    ' those rows.
                    .Filter = "roomID = " & Tables("fangwuTable").Current.Item("ID") & "and rentID = " & rentTable.Current.Item("ID")
                    .Cols("Receivable").GrandTotal = True
                    .Cols("paid").GrandTotal = True
                    .Cols("Arrears").GrandTotal = True
                    .GrandTotal = True
                End With

            Else
                ' With no current history row, the drop-down text is cleared.
                e.Form.DropDownBox.Value = ""
            End If
            ' Commits the value through the grid when the drop-down edits a table cell, and
            ' otherwise writes it to the field the box is bound to.
            If e.Form.DropTable IsNot Nothing Then
                e.Form.DropTable.FinishEditing()
            Else
                e.Form.DropDownBox.WriteValue()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the tree with a 全部房间 root, then two levels from fangwuTable: rows whose fuID is the
    ''' selected item's ID, and below each of them its own children. Only rows with usingState = 1
    ''' are included, and rows are ordered by ID.
    ''' </summary>
    Public Sub AjFXeBqtN5RkS5OqW(ByVal e As Foxtable.ControlEventArgs)
        Dim fwTable As Table = Tables("fangwuTable")
        Dim roomTree As Foxtable.WinForm.TreeView
        roomTree = CType(e.Form.Controls("TreeView_房间流水"), Foxtable.WinForm.TreeView)
        Dim treeNodes As Foxtable.WinForm.TreeNode
        roomTree.Nodes.Clear()
        treeNodes = roomTree.Nodes.Add("全部房间", "全部房间", "Home.ico")
        ' When fangwuTable has no rows, or no item is selected, the tree keeps only the root node.
        If fwTable.DataTable.DataRows.Count = 0 Then Exit Sub
        Dim current As Foxtable.DataRow = e.Sender.SelectedItem
        If current IsNot Nothing Then
            Dim nodes As Foxtable.WinForm.TreeNode
            roomTree.StopRedraw()
            For Each floorRow As Foxtable.DataRow In fwTable.DataTable.Select("[fuID] = " & current.Item("ID") & " And usingState = 1", "ID")
                ' Each node's key is the row ID as text and its caption is fwName, so a node can
                ' be traced back to its row by ID.
                nodes = treeNodes.Nodes.Add(CStr(floorRow.Item("ID")), CStr(floorRow.Item("fwName")), "Home.ico")
                For Each sRow As Foxtable.DataRow In fwTable.DataTable.Select("[fuID] = " _
                        & floorRow.Item("ID") & " and usingState = 1", "ID")
                    nodes.Nodes.Add(CStr(sRow.Item("ID")), CStr(sRow.Item("fwName")), "Field.ico")
                Next
            Next
            roomTree.ResumeRedraw()
            ' The root is selected and the tree expanded only after redrawing resumes.
            roomTree.SelectedNode = roomTree.Nodes(0)
            roomTree.ExpandAll()
        End If
    End Sub

    Public Sub AtZZjF1vbMCoEDjWR(ByVal e As Foxtable.ControlEventArgs)
        Dim roomTree As Foxtable.WinForm.TreeView               '构建变量用于操作窗口里的树控件
        roomTree = CType(e.Form.Controls("fwTree"), Foxtable.WinForm.TreeView)   '获取窗口里的树控件
        ' Nothing happens when no node is selected.
        If roomTree.SelectedNode IsNot Nothing Then
            If roomTree.SelectedNode.Level = 2 Then             '只有楼层下才能添加房间 所以 Level属性为2
                Dim xzfc As Foxtable.WinForm.Button             '构建变量操作 新增房间根本的控件 , 设置其名称为 新增房间
                xzfc = CType(e.Form.Controls("btn_sx"), Foxtable.WinForm.Button)
                ' The btn_sx caption is set before the 编辑房间 form opens.
                xzfc.Text = "新增房间"
                Forms("编辑房间").Open()  '打开编辑窗口
            Else
                MessageBox.Show("请选择要新增房间的楼层!", "提示")
                '楼层信息的Level属性为2，楼房为1，根节点为 0
            End If
        End If
    End Sub

    Public Sub AHwsxVTZehmpv6Uev(ByVal e As Foxtable.ControlEventArgs)
        Dim txt_房间名称 As Foxtable.WinForm.TextBox  '构建变量, 操作房间名称输入框
        txt_房间名称 = e.Sender
        Dim CurrentTable As Table = Tables(e.Form.Name & "_Table1")
        Dim tongjiValue As Object                       '构建变量, 用于暂存出组合控件里 被选择的种类状态, 因为要保证统计方式设置为 不统计
        ' An empty box removes the filter. The placeholder text leaves the current filter
        ' unchanged.
        If txt_房间名称.Text = "" Then
            CurrentTable.Filter = ""
        ElseIf txt_房间名称.Text = "输入房间名称查找" Then              '如果 房间名称输入框的 文本为 "输入房间名称查找"
        Else
            ' Single quotes are doubled to keep the Like literal valid; typing 101 gives 房间名称 Like
            ' '%101%' or 租客名称 Like '%101%'.
            Dim fk As String = ("'" + "%" & txt_房间名称.Text.Replace("'", "''") & "%" + "'")
            CurrentTable.Filter = ("房间名称 Like " & fk & " or 租客名称 Like " & fk)
        End If
        Dim tongji As Foxtable.WinForm.ComboBox
        tongji = CType(e.Form.Controls("tonji"), Foxtable.WinForm.ComboBox)
        ' Setting 不统计 and then restoring the saved value changes the combo twice, so its change
        ' handling runs again on the newly filtered rows and ends on the original choice. If the
        ' value was already 不统计, neither assignment changes it.
        tongjiValue = tongji.Value
        tongji.Value = "不统计"
        tongji.Value = tongjiValue
    End Sub

    Public Sub AQl2iVLauGascEz8Q(ByVal e As Foxtable.ControlEventArgs)
        e.Sender.Text = ""
    End Sub

    Public Sub AJNGBU86If6t9b8UM(ByVal e As Foxtable.ControlEventArgs)
        DataTables("Login").Save()   '保存表格数据
        ' Saving Login comes first, so the stored user name matches the saved data.
        Functions.Execute("SetConfigInfo", "UserName", e.Form.Controls("txt_用户名").Value) 'SetConfigInfo函数用于保存登录名,构建的三个参数依次为 函数名称, 函数第一个参数, 函数第二个参数
        MessageBox.Show("保存成功!", "提示")
    End Sub

    Public Sub A3hA39Ru7C8y2LZpA(ByVal e As Foxtable.ControlEventArgs)
        Dim comb弹出仪表名称 As Foxtable.WinForm.ComboBox       '构建变量 操作组合控件
        comb弹出仪表名称 = e.Form.Controls("comb_xyb")          '获取组合控件
        ' 批量抄表 opens only when comb_xyb has a value.
        If comb弹出仪表名称.Value <> "" Then                    '如果组合控件的中已选择值不为空
            Forms("批量抄表").Open()
        Else
            MessageBox.Show("未添加仪表费用,请到基础设置中添加!", "提示")
        End If
    End Sub

    Public Sub Acsq4O7cMqcugizsR(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("Lab_房间标题").Text = "当前设置的是: 【" & e.Sender.Value & " 】 所有房间的费用项目 , 必须设置整体的费用后,才可设置单个的费用"
        Dim lfTable As Table = Tables("基础设置_FreeTable")    '构建变量, 操作费用参数表格
        ' SelectedItem must not be Nothing, because its ID is read next.
        Dim CurrentRow As Foxtable.DataRow = e.Sender.SelectedItem               '构建变量, 获取预收费用表的当前行
        lfTable.Filter = ("roomID = " & CurrentRow.Item("ID")) '给费用参数表添加筛选条件 , 行ID = 预收费用行的ID
        ' The same room ID is stored in the global Vars so that other code can read the chosen row
        ' after this handler ends.
        Vars.Var("lfID") = CurrentRow.Item("ID")
    End Sub

    Public Sub AHLG686E00L2rO5Pr(ByVal e As Foxtable.ControlEventArgs)
        ' The checkbox state sets the confirm button's caption.
        If CBool(e.Sender.Checked) = True Then
            e.Form.Controls("确认").Text = "确认收费"
        Else
            e.Form.Controls("确认").Text = "确认记账"
        End If
    End Sub

    Public Sub APtyRx26j7KzZIXEF(ByVal e As Foxtable.ControlEventArgs)
        Dim zdbd As Foxtable.WinForm.Button
        Dim chargDetailTable As Foxtable.DataTable = DataTables("ChargeDetails")
        Dim rowList As New List(Of String())
        ' Each entry is an opType and freeName pair from ChargeDetails, and each pair adds one
        ' money column.
        rowList = chargDetailTable.GetValues("opType|freeName")
        Dim monthList, moneyfields As String
        Dim combbylf, combbynf, combbyyf As Foxtable.WinForm.ComboBox
        Dim tjTableBuilder As New Foxtable.DataTableBuilder("统计")
        With tjTableBuilder
            .AddDef("所在楼层", GetType(String))
            .AddDef("房间名称", GetType(String))
            .AddDef("当前住户", GetType(String))
            For Each item As String() In rowList
                ' A fee with opType 水费 收费 style entries: for fee 水费, opType 收费 adds column 水费 with
                ' caption 收入_水费, and any other opType adds column 水费. with caption 支出_水费.
                If item(0) = "收费" Then
                    '因为在费用参数表中,已经设置,收费的费用名称不同于支出的费用,收费的后面不带点,支出的后面带点,所以能用一个不带点的费用名称,当做所有的支出费用和收费费用的关联索引
                    .AddDef(item(1), GetType(Double), "", "收入_" & item(1))
                    ' moneyfields starts empty and gains a |name|88 pair for each fee, for example
                    ' "|水费|88|水费.|88". The leading bar joins it to the fixed column list below.
                    moneyfields = moneyfields & "|" & item(1) & "|88"
                Else
                    .AddDef(item(1) & ".", GetType(Double), "", "支出_" & item(1))
                    moneyfields = moneyfields & "|" & item(1) & ".|88"
                End If
            Next
            .AddDef("合计", GetType(Double))
        End With
        Dim tongjiTable As Table
        tongjiTable = Tables("财务中心_Table_本月情况")
        With tongjiTable
            .DataSource = tjTableBuilder.BuildDataSource()
            .SetColVisibleWidth("所在楼层|120|房间名称|120|当前住户|120" + moneyfields + "|合计|150")
            For Each column As Col In .Cols
                column.TextAlign = TextAlignEnum.Center
            Next
            ' Cells are merged on 所在楼层, sorted by that column, so the rooms of one floor share a
            ' single floor cell.
            .MergeMode = MergeModeEnum.Standard
            .MergeCols.Clear()
            .MergeCols.Add("所在楼层")
            .MergeSort = "所在楼层"
            .AllowMerge = True
            .ListMode = True
        End With
        combbyyf = e.Form.Controls("Comb_byyf")
        combbynf = e.Form.Controls("Comb_bynf")
        combbylf = e.Form.Controls("Comb_bylf")

        For i As Integer = 1 To 12
            ' Builds "|1|2|…|12"; the Trim below removes the leading bar.
            monthList += "|" & CStr(i)
        Next

        monthList = monthList.Trim("|"c)
        combbyyf.ComboList = monthList
        ' A year is selected only if the list has items, so an empty list causes no error.
        If combbylf.Items.Count > 0 Then
            combbylf.SelectedIndex = 0
        End If
        combbynf.Value = DateTime.Today.Year
        combbyyf.Value = DateTime.Today.Month
        zdbd = CType(e.Form.Controls("btn_本月查询"), Foxtable.WinForm.Button)
        ' The click runs only after year, month and the first item are set, so the query runs with
        ' those defaults.
        zdbd.PerformClick()
    End Sub

    Public Sub AMr5JPe6dXZ1X43FY(ByVal e As Foxtable.ControlEventArgs)
        Dim result As DialogResult
        Dim gongTanTable As Table = Tables("公摊管理")
        If gongTanTable.Current IsNot Nothing Then
            result = MessageBox.Show("您确认要删除选中的记录吗?删除后数据将无法恢复!", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If result = Windows.Forms.DialogResult.Yes Then
                gongTanTable.Current.Delete()
                ' The deletion is saved at once and cannot be undone from this form.
                gongTanTable.DataTable.Save()
                MessageBox.Show("删除成功!", "提示")
            End If
        Else
            MessageBox.Show("请选择要删除的行", "提示")
        End If
    End Sub

    Public Sub A1xEOP7Z01RND0wQR(ByVal e As Foxtable.ControlEventArgs)
        Dim txt_房间名称 As Foxtable.WinForm.TextBox  '构建变量, 操作房间名称输入框
        txt_房间名称 = e.Sender
        Dim CurrentTable As Table = Tables(e.Form.Name & "_Table1")
        If txt_房间名称.Text = "" Then
            CurrentTable.Filter = ""
        ElseIf txt_房间名称.Text = "输入房间名称或客户姓名电话等信息查找" Then              '如果 房间名称输入框的 文本为 "输入房间名称或客户姓名电话等信息查找"
        Else
            ' Quotes are doubled as in the room search, and the same pattern is matched against
            ' booked room, customer name and phone.
            Dim fk As String = ("'" + "%" & txt_房间名称.Text.Replace("'", "''") & "%" + "'")
            CurrentTable.Filter = "预订房间 Like " + fk + " or 客户名称 Like " + fk + " or 联系电话 Like " + fk
        End If
    End Sub

    Public Sub A4OpGGH5Y7TntDIZ2(ByVal e As Foxtable.ControlEventArgs)
        ' Together with the leave handler below, this makes the prompt act as a placeholder:
        ' entering clears the prompt, and otherwise selects existing text for overtyping.
        If e.Sender.Text = "输入房间名称或客户姓名电话等信息查找" Then
            e.Sender.Text = ""
        Else
            e.Sender.SelectAll()
        End If
    End Sub

    Public Sub AjxGXH8FnuhfDjTNU(ByVal e As Foxtable.ControlEventArgs)
        ' An empty box gets the prompt back, which the search handler ignores.
        If e.Sender.Text = "" Then
            e.Sender.Text = "输入房间名称或客户姓名电话等信息查找"
        End If
    End Sub

    Public Sub A7MNoRrdWdOtBk1v8(ByVal e As Foxtable.ControlEventArgs)
        ' Saves parameter before closing, so edits made in the form are kept.
        DataTables("parameter").Save()
        MessageBox.Show("保存成功!", "提示")
        e.Form.Close()
    End Sub

    Public Sub ANFGMOrzCLGD8hAkj(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("DateTimePicker1").Value = DateTime.Today
    End Sub

    Public Sub A0tS6gdpZOaEq7CuX(ByVal e As Foxtable.ControlEventArgs)
        ' The button caption follows the sender's text, with 处理 appended.
        e.Form.Controls("Button1").Text = e.Sender.Text & "处理"
    End Sub

    Public Sub AGUdXm1nprjPPp71F(ByVal e As Foxtable.ControlEventArgs)
        ' Margins are set before GernatePrintDoc so the preview uses them.
        e.Form.Page.LeftMargin = 0
        e.Form.Page.RightMargin = 0
        e.Form.Page.TopMargin = 20
        e.Form.Page.BottomMargin = 20
        Dim Doc As PrintDoc = e.Form.GernatePrintDoc
        ' 以下代码使用预览功能进行预览
        Doc.Preview()
    End Sub

    Public Sub A2697nyi9DUhvJm0q(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    Public Sub AfaVJuRzXwlo1Zi8A(ByVal e As Foxtable.ControlEventArgs)
        ' Clamps the floor count to the range 0 to 30.
        If e.Sender.Value < 0 Then
            e.Sender.Value = 0
        ElseIf e.Sender.Value > 30 Then
            e.Sender.Value = 30
        End If
        Dim dynamicTable As Table = Tables("新增楼房_Table1")
        Dim newRow As Row
        dynamicTable.DataTable.DeleteFor("")
        Dim lcIndex As Integer
        ' A value of 3 adds 第 1 层, 第 2 层 and 第 3 层, each with unit 套; a value of 0 adds no rows.
        For lcIndex = 0 To e.Sender.Value - 1
            newRow = dynamicTable.AddNew()
            newRow.Item("楼层名称") = "第 " & CStr(lcIndex + 1) & " 层"
            newRow.Item("单位") = "套"
        Next
    End Sub

    Public Sub A43mi7LXuS7vIkiUz(ByVal e As Foxtable.ControlEventArgs)
        ' Moves to the next item and wraps around; with 3 items the index goes 0, 1, 2, 0.
        If e.Sender.SelectedIndex < e.Sender.Items.Count - 1 Then
            e.Sender.SelectedIndex = e.Sender.SelectedIndex + 1
        Else
            e.Sender.SelectedIndex = 0
        End If
    End Sub

    Public Sub AltdfigTWyD1KEOZp(ByVal e As Foxtable.ControlEventArgs)
        Dim historyTable As Table = Tables(e.Form.Name & "_Table1")
        ' Leaves only rows with status 在租; the drop-down closes only if one remains.
        historyTable.Filter = "状态 = '在租'"
        If historyTable.Current IsNot Nothing Then
            Forms("房间历史租客").DropDownBox.CloseDropdown()
        Else
            MessageBox.Show("当前房屋未出租,无当前租客!", "提示")
        End If
    End Sub

    Public Sub AkoNcpPvByRrFmKZp(ByVal e As Foxtable.FormattingEventArgs)
        Dim csTable As Table = Tables("CostSetting")
        Dim csRow As Foxtable.DataRow
        ' Finds the 押金 CostSetting row for the current room. When there is none, the default cell
        ' text is kept.
        csRow = csTable.DataTable.Find("roomID = " & Tables("fangwuTable").Current.Item("ID") & "and freeName = '押金'")
        If csRow IsNot Nothing Then
            e.Text = CStr(csRow.Item("Price"))
        End If
    End Sub

    Public Sub ASUyfSGFnto9ZjV3e(ByVal e As Foxtable.ControlEventArgs)
        Dim cz刷新按钮 As Foxtable.WinForm.Button
        cz刷新按钮 = e.Form.Controls("刷新")
        ' Reuses the refresh button's Click handler instead of repeating its code.
        cz刷新按钮.PerformClick()
    End Sub

    Public Sub AOikjLZgfMHODnEdh(ByVal e As Foxtable.FormattingEventArgs)
        Dim csTable As Table = Tables("CostSetting")
        Dim csRow As Foxtable.DataRow
        ' Same deposit lookup as the formatting handler above, applied to another field.
        csRow = csTable.DataTable.Find("roomID = " & Tables("fangwuTable").Current.Item("ID") & "and freeName = '押金'")
        If csRow IsNot Nothing Then
            e.Text = CStr(csRow.Item("Price"))
        End If
    End Sub

    Public Sub Aw9OMIwGuc7bXsZIC(ByVal e As Foxtable.FormEventArgs)
        With Tables("收费备注_Table1")
            ' Limits the shared parameter table to 收费备注 entries and shows three columns, the last
            ' one stretched to fill the grid before focus moves to the drop-down box.
            .Filter = "paraType = '收费备注'"
            .SetColVisibleWidth("paraName|158|paraValue|500|moren|80")
            .ExtendLastCol = True
        End With
        e.Form.DropDownBox.Select()
    End Sub

End Module
