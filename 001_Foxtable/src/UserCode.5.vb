' Event handlers for Foxtable forms in a property-rental application. They filter meter readings,
' rebuild a cash-flow table with monthly subtotals, add buildings or floors and redraw the
' building tree, copy contract values into controls, discard unsaved edits on close, and flip a
' button's colour. The handlers share state only through named tables and by reading controls of
' other forms by name. Option Compare Text makes every string comparison here case-insensitive,
' including the name matches in the tree rebuild.
Option Compare Text
Imports Foxtable.WinForm

Partial Public Module UserCode

    '由"租住管理"中的"详情"按钮在点击时触发
    Public Sub AegZ7QAeae85xQIXJ(ByVal e As Foxtable.ControlEventArgs)
        ' The selected node's Name is used directly as the senID in the filter. When no node is
        ' selected, the senID condition is left out.
        Dim tv As TreeView = e.Form.Controls("TreeView1")
        Dim tb As Table = Tables("yibiao")
        '是从水电管理查看抄表时的记录
        If MainTable.Name = "yibiao" Then

            Dim ComboBox1 As ComboBox = [Forms]("水电管理").Controls("comb_xnf")
            Dim startdate As Date
            Dim enddate As Date
            Dim dd As String

            ' The year combo's value becomes a whole-year range. For example, 2024 gives
            ' 2024-01-01 to 2024-12-31, since DaysInMonth for December is always 31. The dates are
            ' concatenated into #…# literals in their default string form.
            If ComboBox1.Value Is Nothing = False Then
                startdate = New Date(ComboBox1.Value, 1, 1) '年初(1月1号)
                enddate = New Date(ComboBox1.Value, 12, DateTime.DaysInMonth(ComboBox1.Value, 12)) '年末（判断是否是闰年）
                dd = " and [addDate] >= #" & startdate & "# And [addDate] <= #" & enddate & "#"
                ' With no meter node selected, the room's readings of every meter are shown.
                tb.Filter = "roomID = " & Tables("水电管理_抄表统计").Current("roomID") & If(tv.SelectedNode Is Nothing, "", " and senID = " & tv.SelectedNode.Name) & dd
            Else
                ' With no year chosen, every reading of the room is shown, narrowed to the
                ' selected meter if there is one.
                tb.Filter = "roomID = " & Tables("水电管理_抄表统计").Current("roomID") & If(tv.SelectedNode Is Nothing, "", " and senID = " & tv.SelectedNode.Name)
            End If

            Dim Combo_选楼房 As ComboBox = [Forms]("水电管理").Controls("Comb_选楼房")
            ' The title combines the building combo, the room name from the statistics row, and
            ' rentalState taken from fangwuTable's current row: true shows 已租 and false shows 未租.
            e.Form.Text = Combo_选楼房.Value & "-" & Tables("水电管理_抄表统计").Current("fwName") & " - 抄表管理" & " [ " & IIf(Tables("fangwuTable").Current("rentalState"), "已租", "未租") & " ]"
        Else
            If tv.SelectedNode Is Nothing = False Then
                tb.Filter = "roomID = " & Tables("fangwuTable").Current("ID") & " and senID = " & tv.SelectedNode.Name
            Else
                tb.Filter = "roomID = " & Tables("fangwuTable").Current("ID")
            End If
        End If

        ' Sorting by ID descending puts the most recently added readings first.
        tb.Sort = "ID DESC"

        tb = Nothing

    End Sub

    '由"yibiao"中的"关闭"按钮在点击时触发
    Public Sub AS9mdBngyafSoiauC(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    '由"yibiao"在刷新之后触发
    Public Sub AiJ8Vtc92fIKRawI0(ByVal e As Foxtable.FormEventArgs)
        ' Refreshing simulates clicks on two buttons so that their click handlers run before the
        ' tabs are redrawn.
        Dim btn_tj As Button = e.Form.Controls("tj_sx") '获取按钮x
        btn_tj.PerformClick()

        Dim btn_tx As Button = e.Form.Controls("tx_sx") '获取按钮x
        btn_tx.PerformClick()

        Dim name As String = "待办提醒,收支统计,工作备忘"
        Dim Table_names As String() '表的名称
        Table_names = name.Split(",")

        For i = 0 To Table_names.Length - 1

            ' DrowTable receives the form name, "_Tab_", and the tab name. For form yibiao the
            ' first call passes "yibiao_Tab_待办提醒".
            Functions.Execute("DrowTable", e.Form.Name & "_Tab_" & Table_names(i))
        Next
    End Sub

    '由"租金设置"中的"保存"按钮在点击时触发
    Public Sub AuyV7zIMi5qkX5axg(ByVal e As Foxtable.ControlEventArgs)
        ' Only CostSetting is saved. Pending changes in other tables are left as they are.
        DataTables("CostSetting").Save()
        MessageBox.Show("保存成功!", "提示")
    End Sub

    '由"租金设置"中的"返回"按钮在点击时触发
    Public Sub AJXjhUuRqNWAdNt9B(ByVal e As Foxtable.ControlEventArgs)
        ' Returning delegates all of its work to whatever the btn_sx click handler does.
        Dim btn_sx As Button = e.Form.Controls("btn_sx") '获取按钮x
        btn_sx.PerformClick()
    End Sub

    '由"财务中心_租住按流水"中的"刷新"按钮在点击时触发
    Public Sub AXecsMAKPR3fNFptz(ByVal e As Foxtable.ControlEventArgs)

        Dim Waterfee As Table = Tables("Waterfee")
        Dim ChargeDetails As Table = Tables("ChargeDetails")
        Dim fwTable As Table = Tables("fangwuTable")
        Dim RentManagement As Table = Tables("RentManagement")
        Dim customerInfo As Table = Tables("customerInfo")

        Dim fws1 As List(Of DataRow) = New List(Of DataRow)
        Dim dats1 As List(Of DataRow) = New List(Of DataRow)
        Dim ComboBox_louname As ComboBox = e.Form.Controls("Comb_lslf")

        ' If the chosen building name is not found, r2 stays Nothing, no rows are selected, and
        ' the result table ends up empty.
        Dim r2 As DataRow = fwTable.DataTable.Find("fwName = '" & ComboBox_louname.Value & "'") '查找到楼房的ID


        Dim 时段开始 As DateTimePicker = e.Form.Controls("流水时段开始")
        Dim 时段结束 As DateTimePicker = e.Form.Controls("流水时段结束")
        Dim ComBox1 As ComboBox = e.Form.Controls("Comb_jzlx")

        If ComboBox_louname.Value = "全部楼房" Then
            ' 全部 adds no opType condition, 收入 keeps only 收费 and 支出 keeps only 退费. Any other value
            ' leaves fws1 empty. Every branch requires Houston = 1 and State '正常', and sorts by
            ' payDate then louID.
            Select Case ComBox1.Value
                Case "全部"
                    fws1 = Waterfee.DataTable.Select("payDate > = #" & 时段开始.Value & "# and payDate <= #" & 时段结束.Value & "# and Houston = 1 and State = '正常'", "payDate ,louID")
                Case "收入"
                    fws1 = Waterfee.DataTable.Select("payDate > = #" & 时段开始.Value & "# and payDate <= #" & 时段结束.Value & "# and Houston = 1 and opType = '收费' and State = '正常'", "payDate ,louID")
                Case "支出"
                    fws1 = Waterfee.DataTable.Select("payDate > = #" & 时段开始.Value & "# and payDate <= #" & 时段结束.Value & "# and Houston = 1 and opType = '退费' and State = '正常'", "payDate ,louID")
            End Select
        Else
            If r2 Is Nothing = False Then

                Select Case ComBox1.Value
                    Case "全部"
                        fws1 = Waterfee.DataTable.Select("payDate > = #" & 时段开始.Value & "# and payDate <= #" & 时段结束.Value & "# and Houston = 1 and State = '正常' and louID = " & r2("ID"), "payDate ,louID")
                    Case "收入"
                        fws1 = Waterfee.DataTable.Select("payDate > = #" & 时段开始.Value & "# and payDate <= #" & 时段结束.Value & "# and Houston = 1 and State = '正常' and opType = '收费' and louID = " & r2("ID"), "payDate ,louID")
                    Case "支出"
                        fws1 = Waterfee.DataTable.Select("payDate > = #" & 时段开始.Value & "# and payDate <= #" & 时段结束.Value & "# and Houston = 1 and State = '正常' and opType = '退费' and louID = " & r2("ID"), "payDate ,louID")
                End Select
            End If
        End If
        Dim t_按流水 As Table = Tables("财务中心_Table_按流水")
        t_按流水.StopRedraw()
        ' All existing rows are deleted before refilling. StopRedraw here is paired with
        ' ResumeRedraw after the loop.
        t_按流水.DataTable.DeleteFor("")

        Dim r1 As DataRow
        Dim r3 As DataRow
        Dim cell_name As String
        For Each r1 In fws1

            Dim row1 As Foxtable.Row = t_按流水.AddNew
            row1("收费日期") = r1("payDate")
            row1("流水号") = r1("Serial")
            ' r2 is reused for the room row. The building name is looked up separately by louID,
            ' and only when the room itself is found.
            r2 = fwTable.DataTable.Find("ID = " & r1("roomID"))
            If r2 Is Nothing = False Then
                row1("楼房名称") = fwTable.DataTable.Find("ID = " & r1("louID")).Item("fwName")
                row1("房间名称") = r2("fwName")
            End If
            row1("收款方式") = r1("payment")
            ' The payer is resolved in two steps: rentID gives RentManagement.customerID, which
            ' gives customerInfo.customerName. If either lookup misses, 付款人 stays blank.
            r3 = RentManagement.DataTable.Find("ID = " & r1("rentID"))
            If r3 Is Nothing = False Then
                r3 = customerInfo.DataTable.Find("ID = " & r3("customerID"))
                If r3 Is Nothing = False Then
                    row1("付款人") = r3("customerName")
                End If
            End If

            row1("操作类型") = r1("opType")
            ' Each charge line of this serial fills the numeric column whose name equals its
            ' freeName, and its xiaoji is added to the row total. For example, lines 水费 30 and 电费
            ' 50 fill those two columns and give 合计 80.
            dats1 = ChargeDetails.DataTable.Select("Serial = " & r1("Serial"))
            Dim 小计 As Double = 0
            For Each col As Col In t_按流水.Cols
                If col.IsNumeric() Then
                    For Each r As DataRow In dats1
                        If col.Name = r("freeName") Then
                            row1(col.Name) = r("xiaoji")
                            小计 = 小计 + r("xiaoji")
                            ' A column name is appended on every match across all rows, so
                            ' cell_name can list a column several times before it is used as
                            ' TotalOn.
                            cell_name = cell_name & col.Name & ","
                        End If
                    Next
                    If row1(col.Name) = 0 Then
                        row1(col.Name) = 0
                    End If
                End If
            Next
            row1("合计") = 小计

        Next
        ' 合计 is appended last so that both subtotal groups also sum the row totals.
        cell_name = cell_name & "合计"

        t_按流水.ResumeRedraw()

        Dim t As Table = Tables("财务中心_Table_按流水")
        With t
            ' Old groups and subtotals are cleared before two groups are added: one per month of
            ' 收费日期, with {0} becoming the month, and a grand total over all rows ("*").
            .SubtotalGroups.Clear()
            .ClearSubtotal()
            ' The checkbox decides whether group rows appear above or below their data.
            .GroupAboveData = e.Form.Controls("IsAbove_按流水").Checked
            .TreeVisible = True  '将表格设置为树表状态
            .SpillNode = True  '将所有没有子节点的子节点也显示成可折叠的 
            Dim sgf As New SubtotalGroup '设置月度合计
            sgf.Aggregate = AggregateEnum.SUM
            sgf.GroupOn = "收费日期"
            sgf.DateGroup = DateGroupEnum.Month
            sgf.TotalOn = cell_name
            sgf.Caption = "{0}月 小计"
            .SubtotalGroups.Add(sgf)
            Dim sg As New SubtotalGroup '设置总计
            sg.Aggregate = AggregateEnum.SUM
            sg.GroupOn = "*"    '对全F1_表格所有行进行合计
            sg.TotalOn = cell_name
            sg.Caption = "总计"
            .SubtotalGroups.Add(sg)
            .Subtotal(False)
        End With
    End Sub

    Public Sub ARiTIrNjWmdIthXl4(ByVal e As Foxtable.ControlEventArgs)
        ' The caption of the base-settings button picks the mode. If it is neither 新增楼房 nor 新增楼层,
        ' nothing is added, but both saves and the tree rebuild still run.
        e.Form.Text = [Forms]("基础设置").Controls("btn_sx").Text

        Dim ftable As Table = Tables("fangwuTable")
        Dim textname As TextBox = e.Form.Controls("TextName")
        Dim fw_tree As TreeView = [Forms]("基础设置").Controls("fwTree")

        Dim r1 As DataRow
        '*****新增楼房 /楼层代码
        If e.Form.Text = "新增楼房" Then '判断弹出添加窗体的时原始屏幕状态
            ' A building name must be unique among top-level rows (fuID = 0). Single quotes are
            ' doubled so the name stays a valid filter literal.
            r1 = ftable.DataTable.Find("fwName = '" & Replace(textname.Value, "'", "''") & "' and fuID = 0")
            If r1 Is Nothing = False Then
                MessageBox.Show("已经存在相同名称的楼房了,请使用其他名字!", "提示")
                Exit Sub
            End If

            Dim row As Row = ftable.AddNew
            ' The ID is the row's own _Identify counter, not the current row count of fangwuTable.
            row("ID") = row("_Identify")
            row("louID") = 0
            row("fuID") = 0
            row("fwName") = textname.Value
            row("levelType") = "楼房"
            ' NCfree creates that many CostSetting rows linked to the new building by roomID. For
            ' example, 3 gives senID and sortID values 1, 2 and 3; 0 or less creates none.
            Dim lc As Integer = e.Form.Controls("NCfree").Value
            Dim cst As DataTable = DataTables("CostSetting")
            Dim rr As DataRow
            For chang As Integer = 1 To lc
                rr = cst.AddNew(1)
                rr("selected") = False
                rr("roomID") = row("ID")
                rr("senID") = chang
                rr("lfID") = 0
                rr("sortID") = chang
                rr("ID") = rr("_Identify")
            Next

        ElseIf e.Form.Text = "新增楼层" Then '判断弹出添加窗体的时原始屏幕状态
            ' A floor name only has to be unique within the selected building, so a building's node
            ' must be selected.
            If fw_tree.SelectedNode Is Nothing OrElse fw_tree.SelectedNode.Level <> 1 Then
                MessageBox.Show("请选择要新增楼层的楼房", "提示")
                Exit Sub
            End If
            r1 = ftable.DataTable.Find("fwName = '" & Replace(textname.Value, "'", "''") & "' and fuID = " & fw_tree.SelectedNode.Name)
            If r1 Is Nothing = False Then
                MessageBox.Show("已经存在相同名称的楼层了,请使用其他名字!", "提示")
                Exit Sub
            End If

            Dim row As Row = ftable.AddNew
            row("ID") = row("_Identify")
            ' A floor points both fuID and louID at the selected building, whose node Name is the
            ' building's ID.
            row("fuID") = fw_tree.SelectedNode.Name
            row("louID") = fw_tree.SelectedNode.Name
            row("fwName") = textname.Value
            row("housingType") = "单间"
            row("roompic") = "H_fw_"
            row("usingState") = 1
            row("addDate") = Date.Today
            row("addPeople") = User.Name
            row("remindDate") = 1
            row("levelType") = "楼层"

        End If

        ' Both tables are saved whichever mode ran.
        DataTables("fangwuTable").Save()
        DataTables("CostSetting").Save()

        ' The tree is rebuilt as root "我的楼房", then buildings with fuID 0 and usingState 1, then
        ' their floors with usingState 1. Node keys are row IDs, which is what SelectedNode.Name
        ' supplies to the floor filter.
        fw_tree.Nodes.Clear()
        fw_tree.StopRedraw()
        Dim f_t As TreeNode = fw_tree.Nodes.Add("我的楼房", "我的楼房", "Home.ico")
        For Each fws As DataRow In ftable.DataTable.Select("[fuID] = 0 and usingState = 1")
            Dim f_f As TreeNode = f_t.Nodes.Add(fws("ID"), fws("fwName"), "Home.ico")

            For Each dats As DataRow In ftable.DataTable.Select("[fuID] = " & fws("ID") & " and usingState = 1")
                f_f.Nodes.Add(dats("ID"), dats("fwName"), "Field.ico")
                ' A matching floor selects and expands its building node, not the floor node. If
                ' several names match, the last match wins.
                If dats("fwName") = textname.Value Then
                    fw_tree.SelectedNode = f_f
                    f_f.ExpandAll()
                End If
            Next

            If fws("fwName") = textname.Value Then
                fw_tree.SelectedNode = f_f
                f_f.ExpandAll()
            End If
        Next
        fw_tree.ResumeRedraw()
        e.Form.Close()
    End Sub

    '由"selectcontract_v2"中的"选定"按钮在点击时触发
    Public Sub AJ72p4ocZbkoFjswq(ByVal e As Foxtable.ControlEventArgs)

        Dim dats As List(Of DataRow) = New List(Of DataRow)
        ' Each contract row names a control in Name and its value in HTValue. Rows naming a
        ' control this form lacks are skipped.
        dats = DataTables("contract").Select("")

        For Each r As DataRow In dats
            '为基础设置赋值
            If e.Form.Controls.Contains(r("Name")) Then
                e.Form.Controls(r("Name")).Value = r("HTValue")
            End If
        Next

        Dim tb As TabControl = e.Form.Controls("TabControl1")
        ' After filling the controls, the second tab (index 1) is shown.
        tb.SelectedIndex = 1
    End Sub

    '由"cust_rent"在关闭之后触发
    Public Sub AUesBORnX22fUyz7l(ByVal e As Foxtable.FormEventArgs)
        ' Closing cust_rent discards every unsaved edit in both tables, so anything not saved
        ' before closing is lost.
        DataTables("RentManagement").RejectChanges()
        DataTables("customerInfo").RejectChanges() '放弃编辑
    End Sub

    Public Sub A1IUvqXoMwfrMSZyj(ByVal e As Foxtable.FormEventArgs)

        ' Each call toggles the colour between red and green. Any colour other than red becomes
        ' red.
        Dim bt As Button = e.Form.Controls("空置管理")

        If bt.ForeColor = Color.Red Then
            bt.ForeColor = Color.Green
        Else
            bt.ForeColor = Color.Red
        End If

    End Sub

End Module
