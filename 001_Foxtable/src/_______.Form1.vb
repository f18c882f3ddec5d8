' Event handlers for Foxtable forms that manage buildings, floors, rooms, rents and charges. Most
' handlers do not reload data themselves: they set the current row, a filter or a sort on shared
' tables such as Waterfee, fangwuTable and RentManagement, then call PerformClick on a refresh or
' query button whose own handler redraws the view. That order matters, because a button clicked
' before the position or filter is set would show the previous row. Option Compare Text makes
' every "=" between strings in this module ignore case.
Option Compare Text
Imports System.Windows.Forms

Partial Public Module UserCode
    Public Sub AuQ8miw6oiXtzR8vF(ByVal e As Foxtable.ControlEventArgs)
        Dim chargeDetails As Foxtable.DataTable = DataTables.Item("ChargeDetails")
        Dim collist As New List(Of String())
        ' Each item is a two-element array: item(0) holds the opType value and item(1) the
        ' freeName value. These arrays replace the empty list created just above.
        collist = chargeDetails.GetValues("opType|freeName", "", "")
        '开始建表
        Dim tb As New Foxtable.DataTableBuilder("统计")
        tb.AddDef("收费日期", GetType(System.DateTime), "", "")
        tb.AddDef("流水号", GetType(String), "", "")
        tb.AddDef("楼房名称", GetType(String), "", "")
        tb.AddDef("房间名称", GetType(String), "", "")
        tb.AddDef("收款方式", GetType(String), "", "")
        tb.AddDef("付款人", GetType(String), "", "")
        tb.AddDef("操作类型", GetType(String), "", "")
        ' Collects a "|name|88" pair for each fee column so the width string below can list it.
        ' For example, fee items 水费 and 电费 give "|水费|88|电费|88".
        Dim fwsr As String
        For Each item() As String In collist
            ' Only 收费 rows become numeric columns, placed between the seven fixed text and date
            ' columns and the 合计 column.
            If item(0) = "收费" Then
                tb.AddDef(item(1), GetType(Double), "", "费用项目_" & item(1))
                fwsr += "|" & item(1) & "|88"
            End If

        Next
        tb.AddDef("合计", GetType(Double), "", "")
        Dim tab As Foxtable.Table = Tables("财务中心_Table_按流水")
        tab.DataSource = tb.BuildDataSource()
        ' The name|width pairs give the column order and widths, with every fee column 88 wide
        ' between 操作类型 and 合计.
        tab.SetColVisibleWidth("楼房名称|120|收费日期|120|房间名称|120|流水号|158|收款方式|80|付款人|80|操作类型|80" & fwsr & "|合计|150")
        For Each col As Foxtable.Col In tab.Cols
            col.TextAlign = Foxtable.TextAlignEnum.RightCenter
        Next
        ' Cells with equal values in 收费日期 and 楼房名称 are merged, and MergeSort keeps those rows next
        ' to each other so the merge can happen.
        tab.MergeMode = MergeModeEnum.Self
        tab.MergeCols.Clear()
        tab.MergeCols.Add("收费日期")
        tab.MergeCols.Add("楼房名称")
        tab.MergeSort = "收费日期,楼房名称 "
        tab.AllowMerge = True
        tab.ListMode = True
        Dim st As Foxtable.WinForm.DateTimePicker = e.Form.Controls("流水时段开始")
        Dim en As Foxtable.WinForm.DateTimePicker = e.Form.Controls("流水时段结束")
        ' The default period runs from 1 January of the current year to today.
        st.Value = New DateTime(DateTime.Today.Year, 1, 1)
        en.Value = DateTime.Today
        Dim btn As Foxtable.WinForm.Button = e.Form.Controls("btn_流水时段查询")
        ' The query button reads the two pickers just set, so it must be clicked after they have
        ' values.
        btn.PerformClick()

    End Sub

    Public Sub AIjCs34kN7E6gyRWU(ByVal e As Foxtable.FormEventArgs)
        Dim serial As String
        ' 费用查询 is checked first, so if both forms are open the serial comes from its freeTable.
        If Forms("费用查询").Opened = True Then
            serial = Tables("费用查询_freeTable").Current.Item("Serial")
        ElseIf Forms("房间管理").Opened = True Then
            serial = Tables("房间管理_freeTable").Current.Item("Serial")
        End If
        ' The charge picked becomes Waterfee's current row, which the bound fields, 进账, 作废 and 刷新 act on;
        ' where another form's filter hides it, that filter is widened to it.
        If Tables("Waterfee").FindRow("Serial = '" & serial & "'") < 0 Then Tables("Waterfee").Filter = "(" & Tables("Waterfee").Filter & ") Or Serial = '" & serial & "'"
        Tables("Waterfee").Position = Tables("Waterfee").FindRow("Serial = '" & serial & "'")
        Dim tab As Foxtable.Table
        ' The detail table's name is derived from the open form's name, so this handler works for
        ' any form that has a matching _xqTable.
        tab = Tables(e.Form.Name & "_xqTable")
        tab.ExtendLastCol = True
        tab.Filter = "Serial = " & serial
        Functions.Execute("DrowTable", tab.Name)
        tab = Nothing
        Dim btnRe As Foxtable.WinForm.Button
        btnRe = e.Form.Controls("刷新")
        ' The refresh runs last so that it sees the Waterfee position set above.
        btnRe.PerformClick()
    End Sub

    Public Sub ADbgIp79YuIisQwxh(ByVal e As Foxtable.ControlEventArgs)
        Dim tab As Foxtable.Table
        tab = Tables(e.Form.Name & "_freeTable")
        Dim sg As Foxtable.SubtotalGroup
        Dim tab2, tab3 As Foxtable.Table
        tab2 = Tables("fangwuTable")
        tab3 = Tables("RentManagement")
        ' 回收站 lists the voided (作废) charges of the current room and rent and shows the 删除作废
        ' button. Any other choice lists the 正常 charges and hides that button.
        If e.Sender.SelectedValue = "回收站" Then
            tab.Filter = "roomID = " & tab2.Current.Item("ID") & "and rentID = " & tab3.Current.Item("ID") & " and  State = '作废'"
            tab.Sort = "Serial DESC"
            e.Form.Controls("删除作废").Visible = True
        Else
            tab.Filter = "roomID = " & tab2.Current.Item("ID") & "and rentID = " & tab3.Current.Item("ID") & " and State = '正常'"
            tab.Sort = "Serial DESC"
            e.Form.Controls("删除作废").Visible = False
        End If

        ' From here tab3 is the raising form's _freeTable, so the subtotals go to the table shown.
        tab3 = tab
        tab3.SubtotalGroups.Clear()
        tab3.GroupAboveData = False
        tab3.TreeVisible = True
        tab3.SpillNode = True
        sg = New Foxtable.SubtotalGroup()
        sg.Aggregate = Foxtable.AggregateEnum.Sum
        sg.TotalOn = "Receivable,paid,Arrears"
        ' 合计所有, 回收站 and any value not listed leave this first group without a GroupOn column. Each
        ' other choice groups by Houston, opType, or payDate bucketed by week, month, quarter or
        ' year, and {0} in the caption takes the group value.
        Select Case e.Sender.SelectedValue
            Case "合计所有"
            Case "按进账汇总"
                sg.GroupOn = "Houston"
                sg.Caption = "{0}小计"
            Case "按每周汇总"
                sg.GroupOn = "payDate"
                sg.Caption = "{0}周 小计"
                sg.DateGroup = Foxtable.DateGroupEnum.Week
            Case "按每月汇总"
                sg.GroupOn = "payDate"
                sg.Caption = "{0}月 小计"
                sg.DateGroup = Foxtable.DateGroupEnum.Month
            Case "按季度汇总"
                sg.GroupOn = "payDate"
                sg.Caption = "{0}季 小计"
                sg.DateGroup = Foxtable.DateGroupEnum.Quarter
            Case "按每年汇总"
                sg.GroupOn = "payDate"
                sg.Caption = "{0}年 小计"
                sg.DateGroup = Foxtable.DateGroupEnum.Year
            Case "按类型汇总"
                sg.GroupOn = "opType"
                sg.Caption = "{0} 小计"
        End Select


        tab3.SubtotalGroups.Add(sg)
        ' A second group on "*" adds one grand-total row, captioned 总计, over the same three amount
        ' columns.
        sg = New Foxtable.SubtotalGroup()
        sg.Aggregate = Foxtable.AggregateEnum.Sum
        sg.GroupOn = "*"
        sg.TotalOn = "Receivable,paid,Arrears"
        sg.Caption = "总计"
        tab3.SubtotalGroups.Add(sg)
        tab3.Subtotal(False)
    End Sub

    Public Sub AhMdpXhTNiZLqPUo8(ByVal e As Foxtable.ControlEventArgs)
        ' Advances to the next item and wraps to the first after the last. With three items, index
        ' 2 goes back to 0.
        If e.Sender.SelectedIndex < e.Sender.Items.Count - 1 Then
            e.Sender.SelectedIndex += 1
        Else
            e.Sender.SelectedIndex = 0
        End If

    End Sub

    Public Sub AnXZ1HkM5ZX3JkNpW(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    Public Sub ApsXDafnzlb0j549z(ByVal e As Foxtable.TreeViewEventArgs)
        ' Only nodes below the root carry a fangwuTable ID in their Name, so only they move that
        ' table's current row.
        If e.Node.Level <> 0 Then
            Dim t As Foxtable.DataTable = DataTables("fangwuTable")
            Dim Dr As Foxtable.DataRow = t.Find("ID = " & e.Node.Name, "", 0)
            Dim tab As Foxtable.Table = Tables("fangwuTable")
            tab.Position = tab.FindRow(Dr)
        End If

        Dim tb As Foxtable.WinForm.TabControl = e.Form.Controls("Tab_loufang")
        Dim btn As Foxtable.WinForm.Button
        ' On tab 0 the btn_sx button refreshes the view. On tab 1 the 基础设置_TablePigai grid is
        ' filtered to rows with usingState = 1. Other tabs do nothing.
        Select Case tb.SelectedIndex
            Case 0
                btn = e.Form.Controls("btn_sx")
                btn.PerformClick()
            Case 1
                Dim bl As Foxtable.WinForm.ListBox = e.Form.Controls("Pigai")
                Select Case e.Sender.SelectedNode.Level
                    Case 1

                        ' For a building node, 房间名字 lists the rows whose fuID is the building's
                        ' ID. Any other ListBox value lists the building row itself.
                        If bl.Value = "房间名字" Then
                            Tables("基础设置_TablePigai").Filter = "fuID = " & e.Sender.SelectedNode.Name & "and usingState = 1"
                        Else
                            Tables("基础设置_TablePigai").Filter = "ID = " & e.Sender.SelectedNode.Name & "and usingState = 1"
                        End If

                    Case 2
                        Tables("基础设置_TablePigai").Filter = "fuID = " & e.Sender.SelectedNode.Name & "and usingState = 1"
                End Select

        End Select
    End Sub

    Public Sub AcSmPzAH9DySeQMLh(ByVal e As Foxtable.TreeNodeEditEventArgs)
        Dim fwlvw As Foxtable.WinForm.ListView = e.Form.Controls("fwLvw")
        Dim dt As Foxtable.DataTable = DataTables("fangwuTable")
        ' An empty name is rejected and e.Cancel keeps the old label.
        If e.NewText = "" Then
            MessageBox.Show("名称不可以为空!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            e.Cancel = True
        Else
            Select Case e.Node.Level
                Case 1

                    ' A building name must be unique among top-level rows (fuID = 0). Single
                    ' quotes are doubled so that a name containing one does not break the filter
                    ' string.
                    If Not dt.Find("[fwName] = '" & Replace(e.NewText, "'", "''") & "' and [fuID] =  0", "", 0) Is Nothing Then
                        MessageBox.Show("已经有相同名称的楼房了", "提示", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        e.Cancel = True
                    Else

                        dt.ReplaceFor("fwName", e.NewText, "[ID] = " & e.Node.Name)

                        If Forms("日常管理").Opened = True Then
                            ' e.Node.Text is compared here as the name before the edit, so 日常管理's
                            ' building box is updated only when it shows the renamed building.
                            If e.Node.Text = Forms("日常管理").Controls("fwLouFang").Value Then
                                Forms("日常管理").Controls("fwLouFang").Value = e.NewText
                            End If
                        End If

                    End If

                Case 2
                    ' A floor name only has to be unique among floors with the same parent
                    ' building, taken from the parent node's Name.
                    If Not dt.Find("[fwName] = '" & Replace(e.NewText, "'", "''") & "' and [fuID] =  " & e.Node.ParentNode.Name, "", 0) Is Nothing Then
                        MessageBox.Show("已经有相同名称的楼层了", "提示", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        e.Cancel = True
                    Else
                        fwlvw.Groups(0).Text = e.NewText
                        dt.ReplaceFor("fwName", e.NewText, "[ID] = " & e.Node.Name)

                        If Forms("日常管理").Opened = True Then
                            Dim cmbloufang As Foxtable.WinForm.ComboBox = Forms("日常管理").Controls("fwLouFang")
                            Dim cmbloucend As Foxtable.WinForm.ComboBox = Forms("日常管理").Controls("fwLouCeng")
                            ' If 日常管理 shows the renamed floor, only its value changes. Otherwise
                            ' the floor list is rebuilt from fangwuTable for that form's selected
                            ' building, with 全部 inserted at the top and selected.
                            If e.Node.Text = cmbloucend.Value Then
                                cmbloucend.Value = e.NewText
                            Else
                                Dim lfRow As Foxtable.DataRow = cmbloufang.SelectedItem
                                cmbloucend.ComboList = DataTables("fangwuTable").GetComboListString("fwName", "[fuID] = " & lfRow.Item("ID"), "")
                                cmbloucend.Items.Insert(0, "全部")
                                cmbloucend.SelectedValue = "全部"
                            End If
                        End If

                    End If
            End Select
        End If
    End Sub

    Public Sub ALgBzOV57r9Mkt5lk(ByVal e As Foxtable.TreeViewEventArgs)
        ' Focusing the tree before BeginEdit puts the selected node's label into edit mode.
        ' Committing the edit raises the tree's node-edit event.
        e.Sender.Select()
        e.Sender.BeginEdit()
    End Sub

    Public Sub A5xqAlrm8UlLOHDBn(ByVal e As Foxtable.ControlMouseEventArgs)
        If e.Button = MouseButtons.Right Then
            Dim cm As Foxtable.WinForm.Strip = e.Form.Strips("楼房树右键菜单")

            ' The menu depends on the selected node, not the node under the mouse. Root shows only
            ' 新增楼房. A building shows edit, add-floor and delete-building items. A floor shows
            ' edit, add-room and delete-floor items. Deeper levels keep whatever visibility was
            ' last set.
            Select Case e.Sender.SelectedNode.Level
                Case 0
                    cm.Items("新增楼房").Visible = True
                    cm.Items("编辑楼房").Visible = False
                    cm.Items("新增楼层").Visible = False
                    cm.Items("编辑楼层").Visible = False
                    cm.Items("新增房间").Visible = False
                    cm.Items("删除楼房").Visible = False
                    cm.Items("删除楼层").Visible = False
                    cm.Items("横线1").Visible = False
                Case 1
                    cm.Items("新增楼房").Visible = False
                    cm.Items("编辑楼房").Visible = True
                    cm.Items("新增楼层").Visible = True
                    cm.Items("编辑楼层").Visible = False
                    cm.Items("新增房间").Visible = False
                    cm.Items("删除楼房").Visible = True
                    cm.Items("删除楼层").Visible = False
                    cm.Items("横线1").Visible = True
                Case 2
                    cm.Items("新增楼房").Visible = False
                    cm.Items("编辑楼房").Visible = False
                    cm.Items("新增楼层").Visible = False
                    cm.Items("编辑楼层").Visible = True
                    cm.Items("新增房间").Visible = True
                    cm.Items("删除楼房").Visible = False
                    cm.Items("删除楼层").Visible = True
                    cm.Items("横线1").Visible = True

            End Select

            e.Sender.ShowContextStrip(e.X, e.Y, cm)
        End If

    End Sub

    Public Sub A6FZMwGNqqkzLBYKQ(ByVal e As Foxtable.ControlEventArgs)
        Dim fanws As Foxtable.Table = Tables("fangwuTable")
        Dim RM As Foxtable.Table = Tables("RentManagement")
        e.Form.TimerEnabled = True
        e.Form.TimerInterval = 300
        Dim btn As Foxtable.WinForm.Button = e.Form.Controls("空置管理")

        Dim _fdate As DateTime

        ' A rented room hides the button. A booked room only changes the button text, so its
        ' visibility stays as before.
        If fanws.Current.Item("rentalState") = True Then
            btn.Visible = False
            Return
        Else
            If fanws.Current.Item("IsBook") = True Then
                btn.Text = "该房间已被预订"
                Return
            Else
                btn.Visible = True
                ' The first row in outDate DESC order is the room's latest rent. If the room has
                ' no rent row, or that row has no outDate, the vacancy is counted from the room's
                ' addDate.
                Dim Dr As Foxtable.DataRow = RM.DataTable.Find("roomID = " & fanws.Current.Item("ID"), "outDate DESC", 0)
                If Dr Is Nothing Then
                    _fdate = fanws.Current.Item("addDate")
                Else
                    If Dr.IsNull("outDate") Then
                        _fdate = fanws.Current.Item("addDate")
                    Else
                        _fdate = Dr.Item("outDate")
                    End If
                End If
            End If
        End If
        Dim _tdate As DateTime = DateTime.Today

        ' ts.Days drops any partial day. For example, a start date 10 days ago at 14:00 against
        ' today at 00:00 gives 9 days 10 hours, which shows as 9.
        Dim ts = _tdate - _fdate

        btn.Text = "该房间已空置了" & ts.Days & "天"
    End Sub

    Public Sub AD9asG0j86xu5wuxc(ByVal e As Foxtable.FormEventArgs)
        Dim tb As New Foxtable.DataTableBuilder("设置楼层")
        ' A scratch grid for entering a new building's floors: floor name (length 8), room count,
        ' and unit (length 2).
        tb.AddDef("楼层名称", GetType(String), 8)
        tb.AddDef("房间数量", GetType(Integer))

        tb.AddDef("单位", GetType(String), 2)
        tb.Build(True)
        Dim t As Foxtable.Table = Tables("新增楼房_Table1")
        t.DataSource = tb.BuildDataSource()
        t.ExtendLastCol = True
        ' With EnterKeyActionDown set, Enter moves down a row, so floors can be typed one after
        ' another.
        t.EnterKeyActionDown = True
        t.SetColVisibleWidth("楼层名称|120|房间数量|80|单位|30")
        For Each col As Foxtable.Col In t.Cols
            col.TextAlign = Foxtable.TextAlignEnum.RightCenter
            col.TextAlignFixed = Foxtable.TextAlignEnum.RightCenter
        Next

        t = Nothing
    End Sub

    Public Sub AlQJaFQHnqHCQZ02L(ByVal e As Foxtable.ControlEventArgs)
        ' Only a charge not yet posted (Houston = False) can be posted. After the row is posted,
        ' this button does nothing for it.
        If Tables("Waterfee").Current.Item("Houston") = False Then
            Dim r As DialogResult = MessageBox.Show("您确认该收费进账吗?" & vbCrLf & "确认进账后,该费用将不可修改!", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If r = DialogResult.Yes Then
                Tables("Waterfee").Current.Item("Houston") = True
                ' The Waterfee row is saved first, then all of ChargeDetails, and then the view is
                ' refreshed.
                Tables("Waterfee").Current.Save()
                DataTables("ChargeDetails").Save()
                Dim btnre As Foxtable.WinForm.Button = e.Form.Controls("刷新")
                btnre.PerformClick()
            End If
        End If
    End Sub

    Public Sub A8Zbpg6lamO1Q8VYO(ByVal e As Foxtable.ControlEventArgs)
        Dim tb As Foxtable.Table
        ' With no rooms there is nothing to sort, so the button does nothing.
        If DataTables("fangwuTable").DataRows.Count = 0 Then
            Return
        Else

            tb = Tables(e.Form.Name & "_房屋情况表")
            ' Checked sorts floors ascending and shows the Descending icon, so the icon shows the
            ' order the next click will give. Unchecked sorts them descending.
            If e.Sender.Checked Then
                e.Sender.Image = GetImage("Descending.ico")
                tb.Sort = "楼层"
            Else
                e.Sender.Image = GetImage("Ascending.ico")
                tb.Sort = "楼层 DESC"
            End If
            Dim btn As Foxtable.WinForm.Button
            btn = e.Form.Controls("fw_sx_cz")
            btn.PerformClick()
        End If
    End Sub

    Public Sub AIGU0xzf9KzrcrPNq(ByVal e As Foxtable.ControlEventArgs)
        ' Opens the deposit print form, then closes the current one.
        Forms("押金A4打印").Open(System.Int32.MaxValue, System.Int32.MaxValue)
        e.Form.Close()
    End Sub


End Module
