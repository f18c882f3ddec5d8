' Event handlers for forms that track buildings, rooms, tenants and charges, each wired to one
' control or form event. Many handlers only click another button with PerformClick, so the real
' refresh logic lives in that button's handler and runs on every such event. Shared state is the
' current row of named tables, chiefly Waterfee and RentManagement. Charge submission and voiding
' read those current rows, so they must point at the right record before the click. Option Compare
' Text makes string comparisons with = case-insensitive throughout the module.
Option Compare Text

Partial Public Module UserCode

    Public Sub A3bisDJpDV2FEBc2q(ByVal e As Foxtable.ControlEventArgs)
        Dim btn As Foxtable.WinForm.Button
        Dim lbl As Foxtable.WinForm.Label = e.Form.Controls("记账情况")
        btn = e.Form.Controls("btn_记账")
        ' Checking shows the accounting button and clicks it at once, so its handler runs on every
        ' check. Unchecking hides it and writes a green hint into 记账情况 instead; the label's
        ' checked-state text is not set here.
        If e.Sender.Checked Then
            e.Sender.Text = "正常退房"
            btn.Visible = True
            btn.PerformClick()
        Else
            e.Sender.Text = "异常退房"
            btn.Visible = False
            lbl.ForeColor = Color.Green
            lbl.Text = "如客户中途无故离开,可以进行异常退房处理!"
        End If
    End Sub

    '抄表调整 窗体 加载 时
    Public Sub AflMRLeW1NZOU1gcj(ByVal e As Foxtable.FormEventArgs)
        ' Clearing the filter shows every yibiao row whenever the form loads.
        OO_00oOO.Tables("yibiao").Filter = ""

    End Sub

    'dropbox1 TextChanged 改变后
    Public Sub AZRzTHoob5gXxLVRe(ByVal e As Foxtable.ControlEventArgs)
        Dim btn As Foxtable.WinForm.Button
        ' Every text change re-runs the sx button's handler.
        btn = e.Form.Controls("sx")
        btn.PerformClick()

    End Sub

    'DropDown控件 DropDown 弹出时
    Public Sub ARakfzqUhP1SlZ3Vp(ByVal e As Foxtable.ControlEventArgs)
        Dim dp As Foxtable.WinForm.DropDownBox
        dp = e.Sender
        ' Any opened list is closed immediately by this handler.
        If dp.DroppedDown Then
            dp.CloseDropdown(False)
        End If

    End Sub

    Public Sub Ag3yb8lrgqyDxc0yl(ByVal e As Foxtable.ControlEventArgs)
        OO_00oOO.Forms("普通票据").Open(Integer.MaxValue, Integer.MaxValue)

    End Sub

    '收费_搜索 ComboBox 改变后
    Public Sub A0Wr8tjfksMOPNx5l(ByVal e As Foxtable.ControlEventArgs)
        Dim MinYear, MaxYear As Integer
        Dim dr As Foxtable.DataRow
        Dim myTable As Foxtable.DataTable = OO_00oOO.DataTables("Waterfee")
        Dim cob As Foxtable.WinForm.ComboBox
        cob = e.Form.Controls("Comb_anlf")
        ' The placeholder text leaves the year list as it was.
        If cob.Value = "请选择楼房" Then

        Else
            ' Apostrophes are doubled so a building name containing one still forms a valid filter
            ' expression.
            Dim ts As Foxtable.DataRow = OO_00oOO.DataTables("fangwuTable").Find("fwName = '" & Replace(cob.Value & "", "'", "''") & "'")
            ' When no fangwuTable row has this name, the filter is empty and Find searches all
            ' Waterfee rows.
            Dim louFilter As String = If(ts Is Nothing, "", "louID = " & ts("ID"))
            ' Sorting by payDate returns the building's earliest payment (every building's for
            ' 全部楼房). The DESC sort below returns the latest.
            dr = myTable.Find(louFilter, "payDate")

            If dr IsNot Nothing Then
                Dim t As Date = dr("payDate")
                MinYear = t.Year
            Else
                ' Zero marks that the building has no payments; MaxYear then also stays at its
                ' default 0.
                MinYear = 0
            End If

            dr = myTable.Find(louFilter, "payDate DESC")

            If dr IsNot Nothing Then
                Dim t As Date = dr("payDate")
                MaxYear = t.Year
            End If

            If MinYear = 0 Then
                ' With no payments the list is emptied completely, without a 全部年份 entry.
                e.Sender.ComboList = ""
            Else
                Dim str As String

                For i = MinYear To MaxYear
                    ' str starts as Nothing, which & treats as empty, so payments in 2021 and 2023
                    ' build "|2021|2022|2023" and the line below gives "2021|2022|2023|全部年份";
                    ' years between with no payments are still listed.
                    str &= "|" & i
                Next

                e.Sender.ComboList = str.Trim("|") & "|全部年份"
            End If
        End If
    End Sub

    '收费_搜索 提交收费 单击时
    Public Sub AgcXkKAbpEAzfAHZT(ByVal e As Foxtable.ControlEventArgs)
        '获取房屋数据表
        Dim dtFw = OO_00oOO.DataTables("fangwuTable")
        '获取"房间费用设置"
        Dim dtCostSetting = OO_00oOO.DataTables("CostSetting")
        '获取"收费明细"
        Dim dtChargeDetails = OO_00oOO.DataTables("ChargeDetails")
        '获取"收费时间轴"
        Dim dtWaterfee = OO_00oOO.DataTables("Waterfee")
        '获取"收费时间轴"对应的Table
        Dim tbWaterfee = OO_00oOO.Tables("Waterfee")
        Dim BookTable As Foxtable.Table = OO_00oOO.Tables("临时收费_ChTable")
        Dim Bookrow As Foxtable.Row
        Dim dr As Foxtable.DataRow

        ' An empty temporary table stops here, before any row is added or any table saved.
        If BookTable.Rows.Count = 0 Then
            MessageBox.Show("没有可收取的费用!", "提示!")
            Exit Sub
        End If

        ' Each temporary row becomes one new ChargeDetails row. Tenant, serial and date come from
        ' the current rows of RentManagement and Waterfee, not from the temporary row.
        For Each Bookrow In BookTable.Rows
            '新增一条收费明细
            dr = dtChargeDetails.AddNew()
            dr("ID") = dr("_Identify")
            dr("roomID") = Bookrow("roomID")
            '写入租客ID
            dr("customerID") = OO_00oOO.Tables("RentManagement").Current("ID")
            dr("freeType") = Bookrow("freeType")
            dr("Serial") = tbWaterfee.Current("Serial")
            dr("freeName") = Bookrow("freeName")
            dr("price") = Bookrow("Price")
            dr("shuliang") = Bookrow("shuliang")
            dr("xiaoji") = Bookrow("xiaoji")
            dr("addDate") = tbWaterfee.Current("payDate")
            dr("opType") = "收费"
            ' dr is reused: from here it is the CostSetting row named by freeID, whose UpdateDate
            ' gets the payment date; a missing setting row is skipped.
            dr = dtCostSetting.Find("ID = " & Bookrow("freeID"))
            If dr IsNot Nothing Then
                dr("UpdateDate") = tbWaterfee.Current("payDate")
            End If
        Next
        ' Nothing in this handler edits fangwuTable or Waterfee, so those saves store only changes
        ' made before the click.
        dtFw.Save()
        dtCostSetting.Save()
        dtChargeDetails.Save()
        dtWaterfee.Save()
        Dim tabControl As Foxtable.WinForm.TabControl
        tabControl = OO_00oOO.Forms("日常管理").Controls("TabControl1")
        ' Only the refresh button matching the selected tab page is clicked; any other page text
        ' refreshes nothing.
        Select Case tabControl.SelectedPage.Text
            Case "图形"
                Dim btn = OO_00oOO.Forms("日常管理").Controls("fw_sx_cz")
                btn.PerformClick()
            Case "表格"
                Dim btn1 = OO_00oOO.Forms("日常管理").Controls("btn_bgsx")
                btn1.PerformClick()
        End Select
        MessageBox.Show("收费成功!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
        e.Form.Close()
    End Sub

    Public Sub AD9Ej6Crgv1axnHo2(ByVal e As Foxtable.ControlEventArgs)
        Dim dp As Foxtable.WinForm.DropDownBox = e.Sender
        ' Filtering only happens while the list is open.
        If dp.DroppedDown = False Then Return
        Dim t As Foxtable.Table = OO_00oOO.Tables("房间历史租客_Table1")
        If dp.Text = "" Then
            ' Empty text lists no past tenants rather than all of them, as long as no row has 合同ID
            ' -1.
            t.Filter = "合同ID = -1"
        Else
            ' The pattern wraps the typed text in % with quotes doubled, so typing 138 keeps rows
            ' where any of the four listed columns contains 138.
            Dim str As String = "'%" & Replace(dp.Text, "'", "''") & "%'"
            t.Filter = "客户姓名 Like " & str & " Or 联系电话 Like " & str & " Or 入住日期 Like " & str & " Or 退房日期 Like " & str

        End If
    End Sub

    'DropDown控件2 TextChanged 改变后
    Public Sub A7bRlvkXsDhpLjl9Y(ByVal e As Foxtable.ControlEventArgs)
        If e.Sender.Value = "" Then
            ' An empty box is reset to the placeholder text.
            e.Sender.Value = "查看历史租客"
        End If
    End Sub

    'DropDown控件2 DropDown 弹出时
    Public Sub AEi4jTl3wpcJ6hFcO(ByVal e As Foxtable.ControlEventArgs)
        Dim dp As Foxtable.WinForm.DropDownBox
        dp = e.Sender
        If dp.DroppedDown Then
            dp.CloseDropdown(False)
        End If

    End Sub

    Public Sub AtfuuhfWkgeuwAm8W(ByVal e As Foxtable.ControlKeyPressEventArgs)
        Dim dp As Foxtable.WinForm.DropDownBox = e.Sender
        ' Any key press opens the list, which the filter handler AD9Ej6Crgv1axnHo2 needs, since it
        ' ignores text while the list is closed.
        If dp.DroppedDown = False Then dp.OpenDropDown()

    End Sub

    'DropDown控件 KeyUp 鍵盤放開時
    Public Sub AK9dQQsORQQWmbUMu(ByVal e As Foxtable.ControlKeyEventArgs)
        Dim dp As Foxtable.WinForm.DropDownBox = e.Sender
        If dp.DroppedDown Then
            Dim t As Foxtable.Table = OO_00oOO.Tables("房间历史租客_Table1")
            ' While the list is open, Up and Down move the current history row, and Cancel keeps
            ' the key from also acting on the box.
            Select Case e.KeyCode
                Case Keys.Up
                    t.Position -= 1
                    e.Cancel = True
                Case Keys.Down
                    t.Position += 1
                    e.Cancel = True
            End Select
        End If
    End Sub

    '租户_2_列表 窗体 加载 时
    Public Sub AiCnKulhIEakL2gUZ(ByVal e As Foxtable.FormEventArgs)
        Dim btn As Foxtable.WinForm.Button
        btn = e.Form.Controls("Button1")
        ' Loading the form runs Button1's handler once to fill it.
        btn.PerformClick()
    End Sub

    '执行搜索2 按钮 单击时
    Public Sub A6jnHtIUnxtW7ydnu(ByVal e As Foxtable.ControlEventArgs)
        Dim btn As Foxtable.WinForm.Button
        btn = e.Form.Controls("btn_时段查询")
        btn.PerformClick()

    End Sub

    '按月份搜索_2 ComboBox 改变后
    Public Sub AUcXpsNc6RulROdxm(ByVal e As Foxtable.ControlEventArgs)
        Dim dr As Foxtable.DataRow
        Dim treeView As Foxtable.WinForm.TreeView = e.Form.Controls("Tree_月份")
        Dim tNode As Foxtable.WinForm.TreeNode
        Dim tmNode As Foxtable.WinForm.TreeNode
        Dim MinDate, MaxDate, StartDate, EndDate As Date
        Dim MinYear, MaxYear As Integer
        Dim cbx As Foxtable.WinForm.ComboBox = e.Form.Controls("Comb_lf")
        ' The combo's items are building rows. With no selection the handler exits before
        ' clearing, so the previous tree stays.
        Dim row As Foxtable.DataRow = cbx.SelectedItem
        If row Is Nothing Then Exit Sub
        dr = OO_00oOO.DataTables("Waterfee").Find("louID = " & row("ID"), "payDate")

        If dr IsNot Nothing Then
            MinDate = dr("payDate")
            MinYear = MinDate.Year
        Else
            MinYear = 0
        End If

        dr = OO_00oOO.DataTables("Waterfee").Find("louID = " & row("ID"), "payDate DESC")

        If dr IsNot Nothing Then
            MaxDate = dr("payDate")
            MaxYear = MaxDate.Year
        End If

        ' The tree is cleared before the empty check, so a building without payments shows an
        ' empty tree.
        treeView.Nodes.Clear()

        If MinYear = 0 Then Exit Sub

        ' Payments from 2022 to 2024 give three year nodes. A month node is added only if some
        ' payment falls between that month's first and last day, found with one Find per month.
        For x As Integer = MinYear To MaxYear
            '首先添加年份 作为父节点
            tNode = treeView.Nodes.Add(x, x & "年")
            For y As Integer = 1 To 12 '为了循环月份，整个用多重循环
                StartDate = New Date(x, y, 1) '循环开始日期，即每个月的第一天
                EndDate = New Date(x, y, Date.DaysInMonth((x), y)) '循环结束日期，即每个月的最后一天
                dr = OO_00oOO.DataTables("Waterfee").Find("louID = " & row("ID") & " and payDate >= #" & StartDate & "# and payDate <= #" & EndDate & "#") '查找收费记录，条件—日期范围,
                If dr IsNot Nothing Then '如果找到，则为月份创建一个新节点
                    tmNode = tNode.Nodes.Add(y, y & " 月份") '增加月份作为子节点
                    ' The current month is selected only when it has payments, and only the
                    ' current year's node is expanded.
                    If x = Date.Today.Year And y = Date.Today.Month Then '如果是当年当月，自动选中，即树形图定位到当前月的位置。
                        treeView.SelectedNode = tmNode
                    End If
                End If
            Next
            If x = Date.Today.Year Then '默认展开当年的
                tNode.Expand()
            End If
        Next

    End Sub

    '改 统计表_2 单据按钮 单击时
    Public Sub A1Xfg8Swp3K7uWIxH(ByVal e As Foxtable.ControlEventArgs)
        Dim row = OO_00oOO.Tables("Waterfee").Current
        ' The button caption chooses the action: 作废 voids the current Waterfee row, any other
        ' caption restores it.
        If e.Sender.Text = "作废" Then
            Dim result As DialogResult = MessageBox.Show("您确认该收费作废吗?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If result = DialogResult.Yes Then
                row("State") = "作废"
                row.Save()
                ' Voiding a deposit clears the tenant's yajin; restoring one sets it to 已收押金.
                If row("ChargeType") = "押金" Then
                    OO_00oOO.Tables("RentManagement").Current("yajin") = Nothing
                End If
                OO_00oOO.Tables("RentManagement").Current.Save()
                OO_00oOO.DataTables("ChargeDetails").Save()
                Dim btn = e.Form.Controls("刷新")
                btn.PerformClick()
            End If
        Else
            Dim result As DialogResult = MessageBox.Show("您确认该收费恢复吗?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If result = DialogResult.Yes Then
                ' Unlike voiding, the restored row is saved only after the tenant row.
                row("State") = "正常"
                If row("ChargeType") = "押金" Then
                    OO_00oOO.Tables("RentManagement").Current("yajin") = "已收押金"
                End If
                OO_00oOO.Tables("RentManagement").Current.Save()
                OO_00oOO.Tables("Waterfee").Current.Save()
                OO_00oOO.DataTables("ChargeDetails").Save()
                Dim btn = e.Form.Controls("刷新")
                btn.PerformClick()
            End If


        End If

    End Sub

    '缴费_搜索 全部照收 单击时
    Public Sub AECcalSZEH1QfyZqH(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("Text_sfbz").Text = ""
        e.Form.Controls("DropBox1").Text = ""
    End Sub

    '收费 提示 单击时
    Public Sub A6ilnUoklLPMGrpcI(ByVal e As Foxtable.ControlEventArgs)
        ' Discards every unsaved change in ChargeDetails and Waterfee, then closes without saving.
        OO_00oOO.DataTables("ChargeDetails").RejectChanges()
        OO_00oOO.DataTables("Waterfee").RejectChanges()
        e.Form.Close()
    End Sub

    '方式按月统计查询_2 ComboBox 改变后
    Public Sub A22B3u9Z6HinUVoU4(ByVal e As Foxtable.ControlEventArgs)
        Dim btn As Foxtable.WinForm.Button
        btn = e.Form.Controls("btn_sx")
        btn.PerformClick()
    End Sub

    '房间管理 窗体 关闭 后
    Public Sub APNudIleQELt6rO8I(ByVal e As Foxtable.FormEventArgs)
        If OO_00oOO.Forms("房间管理").Opened Then
            ' The Boolean False assigned to Text is stored as the string "False".
            OO_00oOO.Forms("房间管理").Controls("dingwei").Text = False
        End If
    End Sub


    '表格形式的房屋情况表 窗体 加载 时
    Public Sub ALT7t4sA1DNp5dI1I(ByVal e As Foxtable.FormEventArgs)
        Dim rs As Foxtable.WinForm.RecordGrid
        rs = e.Form.Controls("RecordGrid1")

        rs.Table = OO_00oOO.Tables("日常管理_房屋情况表")
        Dim str As String
        Dim tb As Foxtable.Table = OO_00oOO.Tables("日常管理_房屋情况表")

        ' Every column except the three named ones becomes a grid column.
        For Each col As Foxtable.Col In tb.Cols
            If "房间ID,租客ID,状态图标".Contains(col.Name) = False Then
                str &= "|" & col.Name

            End If
            If col.Caption.Contains("_") Then
                ' Split takes the text after the first underscore, so a caption "费用_水费_本月" gets
                ' the short caption 水费.
                col.ShortCaption = col.Caption.Split("_")(1)
            End If
        Next
        tb = Nothing
        rs.Columns = str.Trim("|")         '动态设置列     

        ' Build runs after Columns is set, so the grid is built with that column list.
        rs.Build()
        Dim table = OO_00oOO.Tables("fangwuTable")
        Dim treeView As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        Dim tNode, tmNode As Foxtable.WinForm.TreeNode
        treeView.Nodes.Clear()
        ' With no buildings the tree stays empty and redraw is never stopped.
        If table.DataTable.DataRows.Count = 0 Then Exit Sub
        treeView.StopRedraw()    '提高树形菜单的显示速度
        ' Three levels: every root with fuID 0, then its children with usingState 1 and
        ' rentalState 0, then their children under the same state filter; deeper rows are not
        ' shown.
        For Each row As Foxtable.DataRow In table.DataTable.Select("fuID = 0")
            tNode = treeView.Nodes.Add(row("ID"), row("fwName"))
            For Each crow As Foxtable.DataRow In table.DataTable.Select("[fuID] = " & row("ID") & " And usingState = 1 and rentalState = 0")
                tmNode = tNode.Nodes.Add(crow("ID"), crow("fwName"), "Home.ico")
                For Each ccrow As Foxtable.DataRow In table.DataTable.Select("[fuID] = " & crow("ID") & " and usingState = 1 and rentalState = 0")
                    tmNode.Nodes.Add(ccrow("ID"), ccrow("fwName"), "Field.ico") '加楼层记录
                Next

            Next
        Next

        ' Paired with StopRedraw above so the tree repaints once after all nodes are added.
        treeView.ResumeRedraw()
    End Sub

    '房屋收取按钮点击_3 按钮 单击时
    Public Sub AEs1lpl981iuFxyeR(ByVal e As Foxtable.ControlEventArgs)
        ' Clicking only closes the 抄表调整 form.
        OO_00oOO.Forms("抄表调整").Close()
    End Sub

    '收费时间轴 ComboBox 改变后
    Public Sub Acakh7Wnd3LX4PFLX(ByVal e As Foxtable.ControlEventArgs)
        Dim btn As Foxtable.WinForm.Button
        btn = e.Form.Controls("btn_房间流水查询")
        ' Changing the selection re-runs the room ledger query button.
        btn.PerformClick()

    End Sub

    '是否搜索_1 CheckBox 勾选後
    Public Sub ACFygsmwRY2ACYlhJ(ByVal e As Foxtable.ControlEventArgs)
        Dim dc = e.Form.Controls("DateTimePicker1")
        ' Both checking and unchecking reset the picker to the current time; only Enabled follows
        ' the box.
        dc.Enabled = e.Sender.Checked
        dc.Value = Now
    End Sub

    '房屋留言 按钮 单击时
    Public Sub AB6DGvtLMmwbUNsiK(ByVal e As Foxtable.ControlEventArgs)
        Dim tb As Foxtable.Table
        tb = OO_00oOO.Tables("日常管理_房屋情况表")
        ' Moves the current house-status row one position up.
        tb.Position -= 1
        tb = Nothing
    End Sub

    '改 租户列表_Form 窗体 加载 时
    Public Sub ACvxz1C7QVyIbIaXi(ByVal e As Foxtable.FormEventArgs)

        Dim dbd As Foxtable.DataTableBuilder
        ' Builds an empty in-memory table with six columns for the tenant list.
        dbd = New Foxtable.DataTableBuilder("zuhu")
        dbd.AddDef("选", GetType(Boolean))
        dbd.AddDef("房间ID", GetType(Int32))
        dbd.AddDef("租户ID", GetType(Int32))
        dbd.AddDef("房间名称", GetType(String))
        dbd.AddDef("租户名称", GetType(String))
        dbd.AddDef("租户电话", GetType(String))

        ' The table name is derived from the form name, so this works for any form with a matching
        ' _Table_租户列表 table.
        With OO_00oOO.Tables(e.Form.Name & "_Table_租户列表")
            .DataSource = dbd.BuildDataSource
            ' Only the four listed columns are shown, which hides both ID columns.
            .SetColVisibleWidth("选|40|房间名称|90|租户名称|90|租户电话|100")
            .ExtendLastCol = True
        End With
        ' Without buildings nothing is selected and no search runs.
        If OO_00oOO.DataTables("fangwuTable").DataRows.Count = 0 Then Exit Sub
        Dim cbx As Foxtable.WinForm.ComboBox = e.Form.Controls("Comb_lf")
        ' The first building is selected before the sx button's handler runs the search.
        cbx.SelectedIndex = 0
        Dim btn As Foxtable.WinForm.Button = e.Form.Controls("btn_sx")
        btn.PerformClick()

    End Sub

    '按月份搜索 ComboBox 改变后
    Public Sub ASojeoeO0015k8mw5(ByVal e As Foxtable.ControlEventArgs)
        Dim cxbz As String
        Dim MinDate, MaxDate As Date
        Dim MinYear, MaxYear As Integer
        Dim r As Foxtable.DataRow
        Dim t As Foxtable.DataTable = OO_00oOO.DataTables("公摊管理")
        Dim cbx As Foxtable.WinForm.ComboBox = e.Form.Controls("Comb_选楼房")
        Dim CYP As Foxtable.WinForm.ComboBox = e.Form.Controls("comb_xnf")
        ' An empty selection stops here, leaving the year list unchanged.
        If e.Sender.Value Is Nothing Then
            Exit Sub
        Else
            cxbz = OO_00oOO.Vars.Var("gtyb")
            ' The +1 skips element 0, so for a gtyb value like "|3|5", SelectedIndex 1 picks "5".
            cxbz = cxbz.Split("|")(e.Sender.SelectedIndex + 1)
        End If
        Dim loudong As Foxtable.DataRow = cbx.SelectedItem
        If loudong Is Nothing Then Exit Sub


        ' Sorting by 记录日期 returns the earliest record for this building and fee; the DESC sort
        ' below returns the latest.
        r = t.Find("louID = " & loudong("ID") & "and 费用ID = " & cxbz, "记录日期")

        If r IsNot Nothing Then
            MinDate = r("记录日期")
            MinYear = MinDate.Year
        Else
            MinYear = 0
        End If

        r = t.Find("louID = " & loudong("ID") & "and 费用ID = " & cxbz, "记录日期 DESC")

        If r IsNot Nothing Then
            MaxDate = r("记录日期")
            MaxYear = MaxDate.Year
        End If

        ' The year list is rebuilt from scratch on every change.
        CYP.ComboList = ""
        If MinYear <> 0 Then
            For x As Integer = MinYear To MaxYear
                CYP.ComboList &= "|" & x
            Next
            ' The first year is selected only when a record exists.
            CYP.SelectedIndex = 0
        End If

        Dim Btn = e.Form.Controls("btn_cx")
        ' The query button's handler runs even when the year list is empty.
        Btn.PerformClick()


    End Sub
End Module
