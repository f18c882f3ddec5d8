' Event handlers for a Foxtable rental-management application. The main handler builds a room
' cash-flow report. It selects Waterfee rows by date range, charge direction and the building,
' floor or room chosen in a tree. It copies each row into a report table with one numeric column
' per charge name, filled from ChargeDetails, and then adds monthly and grand-total subtotal rows.
' Selecting a tree node re-runs that query by clicking the search button. The other handlers issue
' keys from a packed "room|contract|building" node name, save a tier template as a delimited
' string, create an 订单 table through ADOX, toggle a room flag, and fill a shared-fee combo whose
' entries line up with IDs kept in Vars("gtyb").
Option Compare Text
Option Strict Off

Imports System.Windows.Forms
Imports Foxtable.Command
Imports Foxtable.Event

Partial Public Module UserCode
'****************Add your code below this line,Don't modify or delete this line****************

Sub 房间流水查询Click(ByVal e As Foxtable.ControlEventArgs)

    ' The report is rebuilt from scratch on every call, whether it comes from the search button or
    ' from a tree selection.
    Dim tabWater As Table = Tables("Waterfee")
    Dim tabChargeDeatils As Table = Tables("ChargeDetails")
    Dim tabfangwu As Table = Tables("fangwuTable")
    Dim tabRent As Table = Tables("RentManagement")
    Dim tabCust As Table = Tables("customerInfo")

    Dim listwater As New List(Of DataRow)
    Dim listChargeDeatils As New List(Of DataRow)
    Dim rowRong As DataRow
    Dim rowLou As DataRow
    Dim rowfang As DataRow
    Dim waterRow As DataRow
    Dim chargeRow As DataRow
    Dim rentRow As DataRow
    Dim custRow As DataRow

    Dim ComString As String
    Dim subRow As Row
    Dim sumAmout As Double
    Dim newRow As Row

    Dim comboLou As Foxtable.WinForm.ComboBox = e.Form.Controls("Comb_fjlslf")
    ' The building is found by matching the combo text to fwName. If nothing matches, listwater
    ' stays empty, so the report ends up with no data rows but still gets its subtotal groups.
    rowLou = tabfangwu.DataTable.Find("fwName = '" & comboLou.Value & "'")
    Dim dtbegin As Foxtable.WinForm.DateTimePicker = e.Form.Controls("房间流水开始")
    Dim dtover As Foxtable.WinForm.DateTimePicker = e.Form.Controls("房间流水结束")
    Dim comboJzlx As Foxtable.WinForm.ComboBox = e.Form.Controls("Comb_jzlx")
    Dim treelist As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView_房间流水")
    If rowLou IsNot Nothing Then
        ' Having no selected node is handled exactly like a level-0 node.
        Select Case If(treelist.SelectedNode Is Nothing, 0, treelist.SelectedNode.Level)
            Case 0
                Select Case comboJzlx.Value
                    Case "全部"
                        ' Date bounds are inclusive and use # date delimiters. Level 0 (or no node)
                        ' selects by building (louID), level 1 by every room whose fuID is the
                        ' node, and level 2 by the single room.
                        listwater = tabWater.DataTable.Select("payDate > = #" & dtbegin.Value & "# and payDate <= #" & dtover.Value & "# and Houston = 1 and State = '正常' and louID = " & rowLou("ID"), "payDate ,louID")
                    Case "收入"
                        ' 收入 keeps only opType 收费 and 支出 keeps only opType 退费. Any other combo
                        ' value matches no Case, so the list stays empty.
                        listwater = tabWater.DataTable.Select("payDate > = #" & dtbegin.Value & "# and payDate <= #" & dtover.Value & "# and Houston = 1 and State = '正常' and opType = '收费' and louID = " & rowLou("ID"), "payDate ,louID")
                    Case "支出"
                        listwater = tabWater.DataTable.Select("payDate > = #" & dtbegin.Value & "# and payDate <= #" & dtover.Value & "# and Houston = 1 and State = '正常' and opType = '退费' and louID = " & rowLou("ID"), "payDate ,louID")
                End Select
            Case 1
                ' A level-1 node's Name is used as a fuID, which picks out every room under it.
                ' Results are appended room by room, so the list is ordered by room first and by
                ' date only within each room.
                Dim listTemp As List(Of DataRow) = tabfangwu.DataTable.Select("fuID = " & treelist.SelectedNode.Name)
                Select Case comboJzlx.Value
                    Case "全部"
                        For Each rowRong In listTemp
                            listwater.AddRange(tabWater.DataTable.Select("payDate > = #" & dtbegin.Value & "# and payDate <= #" & dtover.Value & "# and Houston = 1 and State = '正常' and roomID = " & rowRong("ID"), "payDate ,louID"))
                        Next
                    Case "收入"
                        For Each rowRong In listTemp
                            listwater.AddRange(tabWater.DataTable.Select("payDate > = #" & dtbegin.Value & "# and payDate <= #" & dtover.Value & "# and Houston = 1 and State = '正常' and opType = '收费' " & " and roomID = " & rowRong("ID"), "payDate ,louID"))
                        Next
                    Case "支出"
                        For Each rowRong In listTemp
                            listwater.AddRange(tabWater.DataTable.Select("payDate > = #" & dtbegin.Value & "# and payDate <= #" & dtover.Value & "# and Houston = 1 and State = '正常'and opType = '退费' " & " and roomID = " & rowRong("ID"), "payDate ,louID"))
                        Next
                End Select
            Case 2
                Select Case comboJzlx.Value
                    Case "全部"
                        ' A level-2 node's Name is used directly as the roomID.
                        listwater = tabWater.DataTable.Select("payDate > = #" & dtbegin.Value & "# and payDate <= #" & dtover.Value & "# and Houston = 1 and State = '正常' and roomID = " & treelist.SelectedNode.Name, "payDate ,louID")
                    Case "收入"
                        listwater = tabWater.DataTable.Select("payDate > = #" & dtbegin.Value & "# and payDate <= #" & dtover.Value & "# and Houston = 1 and State = '正常' and opType = '收费' and roomID = " & treelist.SelectedNode.Name, "payDate ,louID")
                    Case "支出"
                        listwater = tabWater.DataTable.Select("payDate > = #" & dtbegin.Value & "# and payDate <= #" & dtover.Value & "# and Houston = 1 and State = '正常' and opType = '退费' and roomID = " & treelist.SelectedNode.Name, "payDate ,louID")
                End Select
        End Select
    End If
    Dim tabRoomWater As Table = Tables("财务中心_Table_房间流水")
    tabRoomWater.StopRedraw()
    tabRoomWater.DataTable.DeleteFor("")
    For Each waterRow In listwater
        newRow = tabRoomWater.AddNew()
        newRow("收费日期") = waterRow("payDate")
        newRow("流水号") = waterRow("Serial")
        ' The building name is filled only when the room row exists. The building lookup by louID
        ' is chained straight onto Find without its own check.
        rowfang = tabfangwu.DataTable.Find("ID = " & waterRow("roomID"))
        If rowfang IsNot Nothing Then
            newRow("楼房名称") = tabfangwu.DataTable.Find("ID = " & waterRow("louID"))("fwName")
            newRow("房间名称") = rowfang("fwName")
        End If
        newRow("收款方式") = waterRow("payment")
        ' The payer comes from two lookups, rent contract and then customer. If either lookup
        ' misses, 付款人 is left unset. rowfang is reused for both lookups.
        rowfang = tabRent.DataTable.Find("ID = " & waterRow("rentID"))
        If rowfang IsNot Nothing Then
            rowfang = tabCust.DataTable.Find("ID = " & rowfang("customerID"))
            If rowfang IsNot Nothing Then
                newRow("付款人") = rowfang("customerName")
            End If
        End If
        newRow("操作类型") = waterRow("opType")
        listChargeDeatils = tabChargeDeatils.DataTable.Select("Serial = " & waterRow("Serial"))
        sumAmout = 0
        ' Every numeric column of the report counts as a charge column and is matched by name
        ' against freeName in ChargeDetails. For example, details 水费 30 and 电费 50 set those two
        ' columns to 30 and 50, and 合计 becomes 80.
        For Each subCol As Col In tabRoomWater.Cols
            If subCol.IsNumeric Then
                For Each chargeRow In listChargeDeatils
                    If subCol.Name = chargeRow("freeName") Then
                        newRow(subCol.Name) = chargeRow("xiaoji")
                        sumAmout = sumAmout + chargeRow("xiaoji")
                        ' ComString gathers a column name once for each match across all rows and
                        ' is never reset inside the loop, so names can repeat. Two rows that both
                        ' have 水费 give "水费,水费,". Only 合计 is appended afterwards.
                        ComString = ComString & subCol.Name & ","
                    End If
                Next
                If newRow(subCol.Name) = 0 Then
                    newRow(subCol.Name) = 0
                End If
            End If
        Next
        ' 合计 is itself numeric and passes through the loop above, but it is overwritten here with
        ' the row's sum.
        newRow("合计") = sumAmout
    Next
    ComString = ComString & "合计"
    tabRoomWater.ResumeRedraw()

    Dim roomTab As Table
    roomTab = Tables("财务中心_Table_房间流水")
    Dim group As SubtotalGroup
    ' Earlier groups and subtotal rows are removed first, so repeated queries do not pile up extra
    ' subtotal rows.
    roomTab.SubtotalGroups.Clear()
    roomTab.ClearSubtotal()
    ' The checkbox decides whether subtotal rows appear above or below the rows they summarise.
    roomTab.GroupAboveData = e.Form.Controls("IsAbove_房间流水").Checked '分组行在上面
    roomTab.TreeVisible = True
    roomTab.SpillNode = True
    ' The first group subtotals per month of 收费日期, and {0} in the caption is replaced by that
    ' month.
    group = New SubtotalGroup()
    group.Aggregate = AggregateEnum.Sum
    group.GroupOn = "收费日期"
    group.DateGroup = DateGroupEnum.Month
    group.TotalOn = ComString
    group.Caption = "{0}月 小计"
    roomTab.SubtotalGroups.Add(group)
    group = New SubtotalGroup()
    group.Aggregate = AggregateEnum.Sum
    ' Grouping on "*" treats the whole table as one group, which produces the 总计 row.
    group.GroupOn = "*"
    group.TotalOn = ComString
    group.Caption = "总计"
    roomTab.SubtotalGroups.Add(group)
    ' Subtotal is called only after both groups are added, and the groups are applied in the order
    ' they were added.
    roomTab.Subtotal()

End Sub

Sub 房间流水退出Click(ByVal e As Foxtable.ControlEventArgs)
    e.Form.Close()

End Sub

Sub 确定发放门匙Click(ByVal e As Foxtable.ControlEventArgs)
    ' A row is added only when 选租客房间 is open and a level-2 node is selected. Every failing check
    ' shows the same prompt.
    If Forms("选租客房间").Opened = True Then
        Dim treeList As Foxtable.WinForm.TreeView = Forms("选租客房间").Controls("TreeView1")
        If treeList.SelectedNode IsNot Nothing Then
            If treeList.SelectedNode.Level = 2 Then
                Dim key As String = treeList.SelectedNode.Name '房间ID
                Dim tabket As Table = Tables("门匙设置")
                ' The target table's name is built from the current form's name plus "_Table1", so
                ' each form that uses this handler writes to its own table.
                Dim tabsend As Table = Tables(e.Form.Name & "_Table1")
                Dim rowket As DataRow = tabket.DataTable.Find("门匙类型 = '门禁IC卡'")
                Dim newRow As Row = tabsend.AddNew

                ' The node Name packs three IDs separated by "|". For example, "12|7|3" gives 房间ID
                ' 12, 合同ID 7 and louID 3.
                newRow("房间ID") = key.Split("|")(0)
                newRow("合同ID") = key.Split("|")(1)
                newRow("louID") = key.Split("|")(2)
                ' Type and price come from the 门匙设置 row whose 门匙类型 is 门禁IC卡. Quantity is fixed at
                ' 1 and the date at today.
                newRow("类型") = rowket("门匙类型")
                newRow("价格") = rowket("价格")
                newRow("数量") = 1
                newRow("发放日期") = Date.Today
            Else
                MessageBox.Show("请选择客户!", "提示")
            End If
        Else
            MessageBox.Show("请选择客户!", "提示")
        End If
    Else
        MessageBox.Show("请选择客户!", "提示")
    End If
End Sub

Sub 任务管理操作Click(ByVal e As Foxtable.ControlEventArgs)
    Dim tabfangwu As Table = Tables("fangwuTable")
    ' The branch is chosen by the caption of the sender's newly selected page. The 临时收费项目设置 page
    ' does nothing.
    Select Case e.Sender.SelectedPage.Text
        Case "临时收费项目设置"

        Case "临时收费记账"
            Dim btnup As Foxtable.WinForm.Button = e.Form.Controls("btn_sx")
            ' btn_sx is clicked before the filter is set, so the refresh it triggers runs first.
            btnup.PerformClick()
            Dim tempFeeTable As Table = Tables("临时收费_waterTab")
            ' The filter reads the ID of the current Waterfee row, so that table needs a current
            ' row at this point.
            tempFeeTable.Filter = "ID = " & Tables("Waterfee").Current("ID")
            tempFeeTable.ExtendLastCol = True
    End Select
End Sub

Sub 保存公摊计费的模版Click(ByVal e As Foxtable.ControlEventArgs)
    Dim tabJs As Table = Tables("基础设置_jtTable")
    Dim tabFree As Table = Tables("基础设置_FreeTable")
    Dim strTemp As String
    Dim str As String
    Dim i As Integer
    Dim j As Integer
    ' Each row of 基础设置_jtTable adds columns 1 to 3 (column 0 is skipped) joined by "-", and rows
    ' are joined by "|". For example, rows with 0,100,1.5 and 100,200,2 give
    ' "0-100-1.5|100-200-2".
    For i = 0 To tabJs.Rows.Count - 1
        For j = 1 To 3
            str = str & "-" & tabJs.Rows(i).Item(j)
        Next
        ' Trim removes the leading "-", along with any trailing dashes left by empty cells at the
        ' end of a row.
        strTemp = strTemp & "|" & str.Trim("-")
        str = ""
    Next
    ' The template goes into the current row of 基础设置_FreeTable, and then CostSetting is saved.
    tabFree.Current.Item("Formula") = strTemp.Trim("|")
    DataTables("CostSetting").Save()
    MessageBox.Show("保存成功!")
End Sub

Sub 创建订单表Click(ByVal e As Foxtable.ControlEventArgs)
    Dim builder As New ADOXBuilder("yf") '使用您自己的连接名称
    builder.Open()
    ' Because of Option Compare Text, the name check against 订单 ignores case.
    Dim tablename As List(Of String) = Connections("yf").GetTableNames()
    Dim cc As Boolean
    Dim name As String
    cc = False
    For Each name In tablename
        If name = "订单" Then
            cc = True
            Exit For
        End If
    Next
    Dim table As ADOXTable
    ' The 订单 table is created only when absent, and only a new one receives the columns: an
    ' existing one has them already.
    If cc = False Then
        table = builder.NewTable("订单")
        ' The table is registered with the builder before its columns are defined.
        builder.AddTable(table, True, True)
        With table
            .AddColumn("日期", ADOXType.DateTime, 16) 'DateTime类型，长度字段可以省略

            '文本列要制定长度
            '如果指定长度为0，将创建备注列
            .AddColumn("产品", ADOXType.Text, 12)
            .AddColumn("客户", ADOXType.Text, 20)

            .AddColumn("数量", ADOXType.Long, 16) '长度字段对数字等列可以省略
            .AddColumn("备注", ADOXType.Memo, 16) '长度字段对备注等列可以省略
        End With
    Else
        table = builder.Tables("订单")
    End If
    builder.Close()
End Sub

''' <summary>
''' Selecting a node re-runs the room cash-flow query by clicking the search button.
''' </summary>
Sub TreeView_房间流水AfterSelect(ByVal e As Foxtable.TreeViewEventArgs)
    Dim btnSearch As Foxtable.WinForm.Button = e.Form.Controls("btn_房间流水查询")
    btnSearch.PerformClick()
End Sub

Sub 标记状态Click(ByVal e As Foxtable.ControlEventArgs)
    Dim tabfangwu As Table = Tables("fangwuTable")
    ' The flag toggles on the current room. Clearing it also empties flagType, and the button
    ' caption names the next action.
    If tabfangwu.Current("flagState") = True Then
        tabfangwu.Current("flagState") = False
        tabfangwu.Current("flagType") = ""
        e.Sender.Text = "添加标记"
    Else
        tabfangwu.Current("flagState") = True
        e.Sender.Text = "取消标记"
    End If
    ' The change is saved at once, and then the status check on 日常管理 is clicked so it reflects the
    ' new flag.
    tabfangwu.Current.Save()
    tabfangwu = Nothing
    Dim btn_state As Foxtable.WinForm.Button = Forms("日常管理").Controls("Btn_状态检查")
    btn_state.PerformClick()
End Sub

Sub 确定发放电卡Click(ByVal e As Foxtable.ControlEventArgs)
    ' The same flow as the IC-card issue, except that type and price come from the 门匙设置 row for
    ' 电卡.
    If Forms("选租客房间").Opened = True Then
        Dim treeList As Foxtable.WinForm.TreeView = Forms("选租客房间").Controls("TreeView1")
        If treeList.SelectedNode IsNot Nothing Then
            If treeList.SelectedNode.Level = 2 Then
                Dim key As String = treeList.SelectedNode.Name '房间ID
                Dim tabket As Table = Tables("门匙设置")
                Dim tabsend As Table = Tables(e.Form.Name & "_Table1")
                Dim rowket As DataRow = tabket.DataTable.Find("门匙类型 = '电卡'")
                Dim newRow As Row = tabsend.AddNew

                newRow("房间ID") = key.Split("|")(0)
                newRow("合同ID") = key.Split("|")(1)
                newRow("louID") = key.Split("|")(2)
                newRow("类型") = rowket("门匙类型")
                newRow("价格") = rowket("价格")
                newRow("数量") = 1
                newRow("发放日期") = Date.Today
            Else
                MessageBox.Show("请选择客户!", "提示")
            End If
        Else
            MessageBox.Show("请选择客户!", "提示")
        End If
    Else
        MessageBox.Show("请选择客户!", "提示")
    End If
End Sub

Sub 关闭窗口Click(ByVal e As Foxtable.ControlEventArgs)
    e.Form.Close()
End Sub

Sub 打开打印设置Click(ByVal e As Foxtable.ControlEventArgs)
    Forms("打印设置").Open(Integer.MaxValue, Integer.MaxValue)
End Sub

Sub 执行条件筛选Click(ByVal e As Foxtable.ControlEventArgs)
    ' This only forwards the click to btn_tjsx, which does the filtering.
    Dim btnFilter As Foxtable.WinForm.Button = e.Form.Controls("btn_tjsx")
    btnFilter.PerformClick()
End Sub

Sub 打开退费记账Click(ByVal e As Foxtable.ControlEventArgs)
    Forms("记账-退费").Open(Integer.MaxValue, Integer.MaxValue)
End Sub

Sub 选择性质Changed(ByVal e As Foxtable.ControlEventArgs)
    Dim comxyb As Foxtable.WinForm.ComboBox = e.Form.Controls("comb_xyb")
    Dim tabCost As Foxtable.DataTable = DataTables("CostSetting")
    ' The sender's selected item is a data row whose ID is matched against CostSetting roomID.
    Dim FZ As Foxtable.DataRow = e.Sender.SelectedItem
    Dim listFree As New List(Of Foxtable.DataRow)
    Dim rowFree As Foxtable.DataRow
    ' The combo list and Vars("gtyb") are cleared first, so they stay empty when no fee matches.
    Vars("gtyb") = ""
    comxyb.ComboList = ""
    ' The query keeps fees for this room that have selected = 1 and 公摊 = 1 and one of three
    ' freeType values.
    listFree = tabCost.Select(" roomID = " & FZ("ID") & "and selected= 1 and 公摊 = 1 and (freeType= '用量计费 ' or freeType= '限额计费 ' or freeType= '阶梯计费 ')")
    If listFree.Count = 0 Then
    Else
        For Each rowFree In listFree
            ' The combo text and Vars("gtyb") each get one "|"-prefixed entry per fee, in the same
            ' order, so the k-th combo entry lines up with the k-th senID. Two fees give, for
            ' example, "|5|8" in Vars("gtyb").
            comxyb.ComboList = comxyb.ComboList & "|" & rowFree("freeName") & " (" & rowFree("Price") & " " & rowFree("Unit") & " )"
            Vars("gtyb") = Vars("gtyb") & "|" & rowFree("senID")
        Next
        comxyb.ComboList = comxyb.ComboList
        Vars("gtyb") = Vars("gtyb")
        ' After the list is rebuilt, the first entry is selected.
        comxyb.SelectedIndex = 0
    End If
End Sub
'****************Add your code above this line,Don't modify or delete this line****************
End Module
