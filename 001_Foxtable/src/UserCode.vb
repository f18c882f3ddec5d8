' Event handlers for a Foxtable rental-management project: each public Sub receives the arguments
' of a control, tree view, form or formatting event and works on tables, forms and controls looked
' up by name string. Many handlers do not load data themselves but trigger another handler by
' calling PerformClick on a named button, so a renamed control breaks that chain only at run time.
' State is shared through the global Tables, DataTables, Forms and Vars collections, mostly via
' the Current row of a table. Option Compare Text makes string comparisons here, including the
' Select Case on page titles, case-insensitive.
Option Compare Text

Partial Public Module UserCode

    Public Sub AkeHuU0u0InnLz0HK(ByVal e As Foxtable.TreeViewEventArgs)
        Dim queryButton As Foxtable.WinForm.Button = e.Form.Controls("btn_chaxun")
        ' Triggers the Click handler of btn_chaxun, so selecting a tree node re-runs that button's
        ' query.
        queryButton.PerformClick()
    End Sub

    Public Sub AznsmrhBMkk4ei3L2(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("默认内容").Text = ""
    End Sub

    Public Sub ARKTQD4hYqlK9xQkd(ByVal e As Foxtable.ControlEventArgs)
        ' Only when the current fangwuTable row has rentalState True may the 临时抄表 form open;
        ' otherwise a message box ends the action.
        If Tables("fangwuTable").Current("rentalState") = True Then
            Forms("临时抄表").Open
        Else
            MessageBox.Show("该房间还没出租,不可操作", "提示")
        End If
    End Sub

    Public Sub AMYaDbJTr335zpqLX(ByVal e As Foxtable.ControlEventArgs)

        Forms("打印设置").Open
    End Sub

    '租赁管理中工具条最下面的设置 30天
    Public Sub ArpC67sbe8biEHqLX(ByVal e As Foxtable.ControlEventArgs)
        ' Clamps the sender's value to the range 0 to 30 inclusive: 45 becomes 30, -3 becomes 0,
        ' and values already in range are left unchanged.
        If e.Sender.Value < 0 Then
            e.Sender.Value = 0
        ElseIf e.Sender.Value > 30 Then
            e.Sender.Value = 30
        End If

    End Sub

    Public Sub AtOajUrEBfTqDK0FV(ByVal e As Foxtable.FormattingEventArgs)
        Dim TableCostSet As Table = Tables("CostSetting")
        ' Finds the CostSetting row for the current fangwuTable room whose freeName is 押金; the
        ' room ID is concatenated into the filter as a number.
        Dim DataRowCostSet As DataRow = TableCostSet.DataTable.Find("roomID = " & Tables("fangwuTable").Current("ID") & "and freeName = '押金'")
        ' With no matching cost setting the cell keeps the text the grid supplied.
        If DataRowCostSet Is Nothing Then Exit Sub
        ' Shows that setting's Price in place of the cell's own value.
        e.Text = DataRowCostSet("Price")
    End Sub

    Public Sub AXpZfcwlWxdbuutTP(ByVal e As Foxtable.ControlEventArgs)
        Dim pageTitle As Object = e.Sender.SelectedPage.Text
        ' Each known tab title maps to a button whose Click handler loads that page's data; a
        ' title not listed here does nothing.
        Select Case pageTitle
            Case "审核进账"
                Dim audtBtn_button As Foxtable.WinForm.Button = e.Form.controls("Btn_审核进账")
                audtBtn_button.PerformClick()
            Case "本月情况"
                Dim thisMonthButton As Foxtable.WinForm.Button = e.Form.controls("Btn_本月情况")
                thisMonthButton.PerformClick()
            Case "按年统计"
                Dim yearCombobox As Foxtable.WinForm.ComboBox = e.Form.controls("Comb_annf")
                ' The year combo box is set to the current year before its filter button runs, so
                ' yearly statistics open on this year.
                yearCombobox.Value = Date.Today.Year
                Dim yander_year_button As Foxtable.WinForm.Button = e.Form.Controls("btn_tjsx")
                yander_year_button.PerformClick()
            Case "客户"
                Dim customerTJ_button As Foxtable.WinForm.Button = e.Form.Controls("Btn_客户")
                customerTJ_button.PerformClick()
            Case "时段"
                Dim timeTJ_button As Foxtable.WinForm.Button = e.Form.Controls("Btn_时段")
                timeTJ_button.PerformClick()
            Case "按流水"
                Dim customerTJliushui_button As Foxtable.WinForm.Button = e.Form.Controls("Btn_按流水")
                customerTJliushui_button.PerformClick()
            Case "房间流水"
                Dim fangjianliu_button As Foxtable.WinForm.Button = e.Form.Controls("Btn_房间流水")
                fangjianliu_button.PerformClick()
        End Select
    End Sub

    Public Sub AYBu1fKRrgRiV588I(ByVal e As Foxtable.FormEventArgs)
        ' Discards unsaved edits on the current 设备参数 row when this form event fires.
        Tables("设备参数").Current.Reject()

    End Sub

    Public Sub AmR1nrj47BJWd5dNo(ByVal e As Foxtable.ControlEventArgs)
        ' A Waterfee row whose Houston flag is True counts as 已入账, so payment and editing controls
        ' are disabled and 进账 is relabelled.
        If Tables("Waterfee").Current("Houston") = True Then '已入账
            e.Form.Controls("beizhu").Enabled = False
            e.Form.Controls("收费日期").Enabled = False
            e.Form.Controls("实收金额").Enabled = False
            e.Form.Controls("进账").Enabled = False
            e.Form.Controls("进账").Text = "已进账"
            e.Form.Controls("欠款").Enabled = False
            e.Form.Controls("保存更新").Enabled = False
            e.Form.Controls("收款方式").Enabled = False
        End If
        Dim voidci As Foxtable.WinForm.CheckBox = e.Form.Controls("作废")
        ' State 正常 offers voiding; any other value offers 恢复费用 and locks the remaining controls.
        ' Neither branch re-enables controls, so they keep whatever Enabled state they had before
        ' this handler ran.
        If Tables("Waterfee").Current("State") = "正常" Then
            voidci.Text = "作废"
        Else '该费用已作废
            voidci.Text = "恢复费用"
            e.Form.Controls("Button1").Enabled = False
            e.Form.Controls("进账").Enabled = False
            e.Form.Controls("保存更新").Enabled = False
            e.Form.Controls("收费日期").Enabled = False
            e.Form.Controls("实收金额").Enabled = False
            e.Form.Controls("欠款").Enabled = False
            e.Form.Controls("xqTable").Enabled = False
        End If

    End Sub

    '生成房间流水统计表
    Public Sub A39VWkxNLFQLdxLMZ(ByVal e As Foxtable.ControlEventArgs)
        Dim t As DataTable = DataTables("ChargeDetails")
        Dim list As New List(Of String())
        ' Each entry is a string array holding opType at index 0 and freeName at index 1.
        list = t.GetValues("opType|freeName")
        Dim dtb As New DataTableBuilder("统计")
        Dim colname As String
        '创建DataTableBuilder实例
        With dtb
            .AddDef("收费日期", GetType(Date))
            .AddDef("流水号", GetType(String))
            .AddDef("楼房名称", GetType(String))
            .AddDef("房间名称", GetType(String))
            .AddDef("收款方式", GetType(String))
            .AddDef("付款人", GetType(String))
            .AddDef("操作类型", GetType(String))
            ' Only pairs whose operation type is 收费 become columns: one Double column per fee
            ' name, captioned 费用项目_ plus the name.
            For Each proj As String() In list
                If proj(0) = "收费" Then
                    .AddDef(proj(1), GetType(Double), "", "费用项目_" & proj(1))
                    ' colname starts as Nothing, which VB concatenates as an empty string, so
                    ' after fees A and B it reads |A|80|B|80, giving each fee column a width of
                    ' 80.
                    colname = colname & "|" & proj(1) & "|" & "80"
                End If
            Next
            .AddDef("合计", GetType(Double))
        End With
        With Tables("财务中心_Table_房间流水")
            .DataSource = dtb.BuildDataSource '将所创建的数据添加到数据表中
            ' colname is spliced between the fixed columns and 合计, so the fee columns appear in
            ' list order, followed by the total.
            .SetColVisibleWidth("楼房名称|110|收费日期|110|房间名称|110|流水号|138|收款方式|80|付款人|80|操作类型|80" & colname & "|合计|120")
            For Each col As Col In .Cols
                col.TextAlign = TextAlignEnum.Center
            Next
            ' Cells with equal 收费日期 and 楼房名称 are merged; MergeSort orders rows by those two
            ' columns first so equal values lie next to each other.
            .MergeMode = MergeModeEnum.Standard
            .MergeCols.Clear()
            .MergeCols.Add("收费日期")
            .MergeCols.Add("楼房名称")
            .MergeSort = "收费日期,楼房名称 "
            .AllowMerge = True
            .ListMode = True
        End With
        Dim datetimepicker1 As Foxtable.WinForm.DateTimePicker = e.Form.Controls("房间流水开始")
        Dim datetimepicker2 As Foxtable.WinForm.DateTimePicker = e.Form.Controls("房间流水结束")
        ' Default range runs from 1 January of the current year to today, set before the query
        ' button fills the table.
        datetimepicker1.Value = New Date(Date.Today.Year, 1, 1)
        datetimepicker2.Value = Date.Today
        Dim cpmb_fjlsf As Foxtable.WinForm.ComboBox = e.Form.Controls("Comb_fjlslf")
        ' The first option is selected only when items exist, avoiding an out-of-range index on an
        ' empty list.
        If cpmb_fjlsf.Items.Count > 0 Then cpmb_fjlsf.SelectedIndex = 0
        Dim ChargeButton As Foxtable.WinForm.Button = e.Form.Controls("btn_房间流水查询")
        ChargeButton.PerformClick()
    End Sub

    Public Sub AMTvYVtGp8lb4rEFs(ByVal e As Foxtable.ControlEventArgs)
        Dim fwTable As DataTable = DataTables("fangwuTable")
        Dim gongTanTable As Table = Tables("公摊管理")
        Dim rentedcount As Integer
        ' Counts every fangwuTable row with rentalState = 1, independent of the building chosen
        ' below; the result becomes 公摊户数.
        rentedcount = fwTable.Compute("count([fwName])", "rentalState = 1")
        Dim louRow As DataRow
        Dim comb_lf As Foxtable.WinForm.ComboBox = e.Form.Controls("Comb_选楼房")
        Dim itemxyb As Foxtable.WinForm.ComboBox = e.Form.controls("comb_xyb")
        louRow = comb_lf.SelectedItem
        Dim feiyongIds As String
        ' Both a building and a meter must be selected; a missing building shows a message, while
        ' a missing meter exits silently.
        If louRow Is Nothing Then
            MessageBox.Show("未选择楼房信息", "提示")
            Exit Sub
        End If
        If itemxyb.Value IsNot Nothing Then
            feiyongIds = Vars("gtyb")
            ' Vars("gtyb") is split on |, and the element at SelectedIndex + 1 is the fee ID, so
            ' element 0 is skipped: with index 0 selected, the part after the first | is used.
            feiyongIds = feiyongIds.Split("|")(itemxyb.SelectedIndex + 1)
        Else
            Exit Sub
        End If
        Dim gongTanRow As Row
        Dim meterText As String
        gongTanRow = gongTanTable.AddNew
        meterText = itemxyb.Value
        ' The new 公摊管理 row takes its ID from its own _Identify value.
        gongTanRow("ID") = gongTanRow("_Identify")
        gongTanRow("louID") = louRow("ID")
        gongTanRow("费用ID") = feiyongIds
        ' Meter text must look like name(price元…): for 水表(3.5元/吨) the name is 水表 and the price is
        ' 3.5; text without "(" makes Split(...)(1) throw an index error.
        gongTanRow("仪表名称") = meterText.Split("(")(0)
        gongTanRow("费用单价") = meterText.Split("(")(1).Split("元")(0)
        gongTanRow("公摊户数") = rentedcount
        gongTanRow("记录日期") = Date.Today
        Forms("公摊记录").Open

    End Sub

    Public Sub AHVvKhDYHgx40bmpX(ByVal e As Foxtable.ControlEventArgs)
        Dim btn_Sx As Foxtable.WinForm.Button = e.Form.Controls("tj_sx") '获取自画按钮
        ' Copies the sender's text onto tj_sx before clicking it, so that button's handler can
        ' read the chosen option from its own Text.
        btn_Sx.Text = e.Sender.Text '将当前控件的内容传递给按钮
        btn_Sx.PerformClick() '模拟点击

    End Sub

    Public Sub Avzmri2aXalTrKenM(ByVal e As Foxtable.ControlEventArgs)
        Dim btn_Sx As Foxtable.WinForm.Button = e.Form.Controls("btn_sx") '获取自画按钮
        ' Sets the text of btn_sx to 新增楼房 before 编辑楼房 opens; that text is the only value passed
        ' along.
        btn_Sx.Text = "新增楼房"
        Forms("编辑楼房").Open '打开编辑楼房窗体

    End Sub

    Public Sub ATJhqgaSQ7llbAeg3(ByVal e As Foxtable.ControlEventArgs)
        ' Saves all pending RentManagement changes before confirming and closing the form.
        DataTables("RentManagement").Save()
        MessageBox.Show("修改租期成功!", "提示")
        e.Form.Close()
    End Sub

    Public Sub AajqmpxB94UEn1Bbz(ByVal e As Foxtable.ControlEventArgs)
        ' The source grid is found from the hosting form's name plus _Table1, so this handler
        ' works on any form that has such a grid.
        Dim table1_t As Table = Tables(e.Form.Name & "_Table1")
        Dim keyTable As Table = Tables("门匙管理")
        If table1_t.Rows.Count = 0 Then
            MessageBox.Show("没有数据!", "提示")
            Exit Sub
        Else
            Dim queding As DialogResult
            queding = MessageBox.Show("您确认发放吗?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If queding = DialogResult.Yes Then
                Dim keyRow As Row
                ' Copies each listed row into a new 门匙管理 record, mapping 类型 to 门匙类型 and setting
                ' status 正常 and an empty note.
                For Each row As Row In table1_t.Rows
                    keyRow = keyTable.AddNew
                    keyRow("ID") = keyRow("_Identify")
                    keyRow("louID") = row("louID")
                    keyRow("房间ID") = row("房间ID")
                    keyRow("合同ID") = row("合同ID")
                    keyRow("门匙类型") = row("类型")
                    keyRow("数量") = row("数量")
                    keyRow("价格") = row("价格")
                    keyRow("发放日期") = row("发放日期")
                    keyRow("门匙状态") = "正常"
                    keyRow("备注") = ""
                Next
                MessageBox.Show("发放成功!", "提示")
                ' If 门匙管理 is open it is refreshed, and its TextBox1 gets the second |-separated
                ' part of the node selected in 选租客房间; for example, A|101 gives 101.
                If Forms("门匙管理").Opened = True Then
                    Dim sxBtn_button As Foxtable.WinForm.Button = Forms("门匙管理").Controls("btn_sx")
                    sxBtn_button.PerformClick()
                    Dim roomtextBox As Foxtable.WinForm.TextBox = Forms("门匙管理").Controls("TextBox1")
                    Dim roomzshu As Foxtable.WinForm.TreeView = Forms("选租客房间").Controls("TreeView1")
                    roomtextBox.Value = roomzshu.SelectedNode.Text.Split("|")(1)

                End If
                e.Form.Close()
            End If
            ' Writes the added 门匙管理 rows to the underlying data table.
            keyTable.DataTable.Save()
        End If
    End Sub

    Public Sub AzP45zDtCqHgAZqXS(ByVal e As Foxtable.ControlEventArgs)
        Dim refbtn_button As Foxtable.WinForm.Button = e.Form.Controls("刷新")
        ' Refreshes through the 刷新 button, then returns TabControl1 to its first page.
        refbtn_button.PerformClick()
        Dim redioPage As Foxtable.WinForm.TabControl = e.Form.Controls("TabControl1")
        redioPage.SelectedIndex = 0


    End Sub

    Public Sub A0mGyU1WgPUT4sWtZ(ByVal e As Foxtable.ControlEventArgs)
        Dim remindTable As Table = Tables(e.Form.Name & "_Tab_待办提醒")
        Dim remindRow As Row
        ' Builds a new data source on each call, so earlier reminder rows are discarded before the
        ' counts are added.
        Dim dataTB As New DataTableBuilder("收支")
        With dataTB
            .AddDef("类型", GetType(String), "", "类型")
            .AddDef("提醒项目", GetType(String), "", "提醒项目")
            .AddDef("数量", GetType(Double), "", "数量")
        End With
        With remindTable
            .DataSource = dataTB.BuildDataSource
            .SetColVisibleWidth("提醒项目|180|数量|160")
        End With
        Dim fwTable As DataTable = DataTables("fangwuTable")
        remindRow = remindTable.AddNew
        remindRow("类型") = ""
        remindRow("提醒项目") = "待抄表房间数量 :"
        ' Every count is limited to rows with usingState = 1 and levelType 房间, plus one flag
        ' condition; the last row drops the flag to give the total.
        remindRow("数量") = fwTable.Compute("Count(fwName)", "usingState = 1 and levelType = '房间' and Ischaobiao = 1")
        remindRow = remindTable.AddNew
        remindRow("类型") = ""
        remindRow("提醒项目") = "已欠费房间数量 :"
        remindRow("数量") = fwTable.Compute("Count(fwName)", "usingState = 1 and levelType = '房间' and chargeState = 1")
        remindRow = remindTable.AddNew
        remindRow("类型") = ""
        remindRow("提醒项目") = "待进账房间数量 :"
        remindRow("数量") = fwTable.Compute("Count(fwName)", "usingState = 1 and levelType = '房间' and IsHouston = 1")
        remindRow = remindTable.AddNew
        remindRow("类型") = ""
        remindRow("提醒项目") = "合同到期房间数 :"
        remindRow("数量") = fwTable.Compute("Count(fwName)", "usingState = 1 and levelType = '房间' and contractStatus = 1")
        remindRow = remindTable.AddNew
        remindRow("类型") = ""
        remindRow("提醒项目") = "已预订房间数量 :"
        remindRow("数量") = fwTable.Compute("Count(fwName)", "usingState = 1 and levelType = '房间' and IsBook = 1")
        remindRow = remindTable.AddNew
        remindRow("类型") = ""
        remindRow("提醒项目") = "已标记房间数量 :"
        remindRow("数量") = fwTable.Compute("Count(fwName)", "usingState = 1 and levelType = '房间' and flagState = 1")
        remindRow = remindTable.AddNew
        remindRow("类型") = ""
        remindRow("提醒项目") = "已出租房间数量 :"
        remindRow("数量") = fwTable.Compute("Count(fwName)", "usingState = 1 and levelType = '房间' and rentalState = 1")
        remindRow = remindTable.AddNew
        remindRow("类型") = ""
        remindRow("提醒项目") = "所有的房间数量 :"
        remindRow("数量") = fwTable.Compute("Count(fwName)", "usingState = 1 and levelType = '房间'")
        e.Form.Controls("标题").Text = Format(Date.Today, "yyyy 年 MM 月 dd 日 待办提醒")
    End Sub

End Module
