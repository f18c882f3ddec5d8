' Event handlers for the finance and management forms of a Foxtable rental application. Each
' handler finds controls, tables and forms by name. It reads the current rows of shared tables
' such as fangwuTable, RentManagement, ChargeDetails and Waterfee, then writes or saves rows. Many
' handlers end by calling PerformClick on another button, so the refresh logic lives in that
' button's own handler and runs in the order the clicks are made. Option Compare Text makes string
' comparisons in this module, such as those against "全部年份" or "押金", ignore case.
Option Compare Text

Partial Public Module UserCode


#Region "财务中心"

#Region "收费备注_Table1"
    ''' <summary>
    ''' When the remark drop-down closes with a choice, its paraName goes into the drop-down box and
    ''' its paraValue into the remark box of the open billing form; if both forms are open, only
    ''' 记账-收费 is filled.
    ''' </summary>
    Public Sub AEmSs2npomCF8QhZC(ByVal e As Foxtable.DropDownClosedEventArgs)


        If e.Selected Then
            Dim bzTable As Table = Tables("收费备注_Table1")
            If bzTable.Current IsNot Nothing Then
                e.Form.DropDownBox.Value = bzTable.Current("paraName")
                If Forms("记账-收费").Opened Then
                    Forms("记账-收费").Controls("Text_sfbz").Value = bzTable.Current("paraValue")
                ElseIf Forms("记账-退费").Opened Then
                    Forms("记账-退费").Controls("Text_tfbz").Value = bzTable.Current("paraValue")
                End If
            End If

            ' Commits the value: inside a table-hosted drop-down the cell edit is finished,
            ' otherwise WriteValue pushes the box value to its bound field; without this the
            ' choice stays only in the control.
            If e.Form.DropTable IsNot Nothing Then
                e.Form.DropTable.FinishEditing()
            Else
                e.Form.DropDownBox.WriteValue()
            End If
        End If

    End Sub
#End Region

#Region "CostSetting_Form"
    Public Sub AIYLdI8aLbtWqFy39(ByVal e As Foxtable.ControlEventArgs)


        ' Writes every pending CostSetting edit to the database, then confirms to the user.
        DataTables("CostSetting").Save()
        MessageBox.Show("保存信息成功", "提示")

    End Sub
#End Region

#Region "日常管理_Btn_客服"
    Public Sub ARqkqjgrHW4x4q3bm(ByVal e As Foxtable.ControlEventArgs)


        Forms("客服").Open()

    End Sub
#End Region

#Region "记账-退费_应退余额"
    Public Sub AAM1hMMnSGRjbmW4a(ByVal e As Foxtable.ControlEventArgs)


        ' Paid amount is receivable minus balance; for example, receivable 500 and balance 120
        ' give 380.
        e.Form.Controls("实收金额").Value = e.Form.Controls("应收金额").Value - e.Form.Controls("本次余额").Value

    End Sub
#End Region

#Region "Form1_Panel_Essence"
    Public Sub AVEiuMJ57Hlr6LbVt(ByVal e As Foxtable.ControlEventArgs)


        ' Selecting all text on entry lets new input replace the old value instead of appending to
        ' it.
        e.Sender.SelectAll()

    End Sub
#End Region

#Region "Button1_Click"
    ''' <summary>
    ''' Rebuilds this form's reservation list for the building selected in the fwLouFang combo on
    ''' 日常管理, joining contract, room, customer and deposit data into one row per contract.
    ''' </summary>
    Public Sub ATSOvTv9bno4lw62z(ByVal e As Foxtable.ControlEventArgs)


        Dim form1Table As Table = Tables(e.Form.Name & "_Table1")

        Dim RentManagement As DataTable = DataTables("RentManagement")


        Dim fangwuTable As DataTable = DataTables("fangwuTable")

        Dim customerInfo As DataTable = DataTables("customerInfo")
        Dim Waterfee As DataTable = DataTables("Waterfee")
        Dim cxRow As DataRow
        Dim cusRow As DataRow
        Dim lfDbcombo As WinForm.ComboBox
        lfDbcombo = Forms("日常管理").Controls("fwLouFang")
        '选中的行，综合楼房 
        Dim louRow As DataRow
        louRow = lfDbcombo.SelectedItem
        ' With no building selected the handler leaves the existing rows untouched.
        If louRow Is Nothing Then '没选择楼房
            Exit Sub '退出不做任何操作
        End If


        '删除多余的数据行
        form1Table.DataTable.DeleteFor("")

        ' Only contracts with status 预订 or 延期 in the chosen building are listed; a building ID of
        ' 3 yields the filter "... and louID = 3".
        For Each LfcxRow As DataRow In RentManagement.Select("(ContractStatus = '预订' or ContractStatus = '延期') and louID = " & louRow("ID"))
            Dim formRow As Row = form1Table.AddNew


            formRow("合同ID") = LfcxRow("ID")
            formRow("订房日期") = LfcxRow("bookDate")
            formRow("预计入住日期") = LfcxRow("CheckInDate")

            ' fangwuTable holds rooms and buildings alike: a room's louID points at another row of
            ' the same table, so 预订房间 becomes building name, dash, room name, for example
            ' "A楼-101".
            cxRow = fangwuTable.Find("ID = " & LfcxRow("roomID"))
            If cxRow IsNot Nothing Then
                formRow("房间ID") = cxRow("ID")
                Dim FwRow As DataRow = fangwuTable.Find("ID = " & cxRow("louID"))
                formRow("预订房间") = FwRow("fwName") & "-" & cxRow("fwName")
            End If

            cusRow = customerInfo.Find("ID = " & LfcxRow("customerID"))
            If cusRow IsNot Nothing Then
                formRow("客户名称") = cusRow("customerName")
                formRow("联系电话") = cusRow("Tell")
            End If
            ' Find returns the first Waterfee row for the contract, so one deposit serial and
            ' amount are shown per contract.
            Dim waterRow As DataRow = Waterfee.Find("rentID = " & LfcxRow("ID"))
            If waterRow IsNot Nothing Then
                formRow("订金流水号") = waterRow("Serial")
                formRow("收取订金") = waterRow("paid")
            End If
            ' Fixed link texts for the action columns.
            formRow("打印收据") = "打印"
            formRow("入住") = "处理"
            formRow("延期") = "处理"
            formRow("违约") = "处理"

        Next
        With form1Table
            ' Adds a grand-total row that sums the collected deposits.
            .Cols("收取订金").GrandTotal = True
            .GrandTotal = True
        End With


    End Sub
#End Region

#Region "Button1_Click"
    ''' <summary>
    ''' Builds a cross-tab of ChargeDetails by year and month, optionally limited to one building
    ''' and one year, and shows it in the grid 财务中心_Table_annian.
    ''' </summary>
    Public Sub AyxM5z4ivLNUNnH3W(ByVal e As Foxtable.ControlEventArgs)


        Dim lfcombo As WinForm.ComboBox = e.Form.Controls("Comb_anlf") '楼房comb
        Dim nfcombo As WinForm.ComboBox = e.Form.Controls("Comb_annf")  '年份
        Dim LfRow As DataRow
        ' LfRow is only read when a specific building is chosen; for 全部楼房 it may stay Nothing
        ' unused.
        LfRow = DataTables("fangwuTable").Find("fwName = '" & lfcombo.Value & "'")

        Dim cb As CrossTableBuilder
        cb = New CrossTableBuilder("统计表3", DataTables("ChargeDetails"))


        Dim startDate As DateTime
        Dim endDate As DateTime

        With cb
            If nfcombo.Value = "全部年份" Then

            Else '除去楼房选择外，还有年份条件
                ' The year text converts to a number; 2023 gives a range from 1 Jan 2023 to 31 Dec
                ' 2023.
                startDate = New DateTime(nfcombo.Value, 1, 1)
                endDate = New DateTime(nfcombo.Value, 12, DateTime.DaysInMonth(nfcombo.Value, 12))
            End If



            ' With all years, as with one year, the filter keeps rows whose State is '正常'.
            If nfcombo.Value = "全部年份" Then
                If lfcombo.Value = "全部楼房" Then
                    .Filter = "Houston = 1 and State = '正常'"
                Else
                    .Filter = "louID = " & LfRow("ID") & " and Houston = 1 and State = '正常'"
                End If
            Else
                If lfcombo.Value = "全部楼房" Then
                    .Filter = "addDate >= #" & startDate & "# and addDate <= #" & endDate & "# and Houston = 1 and State ='正常'"
                Else
                    .Filter = "louID = " & LfRow("ID") & " and addDate >= #" & startDate & "# and addDate <= #" & endDate & "# and Houston = 1 and State = '正常'"
                End If
            End If


            ' Rows group by year and then month of addDate, columns by opType and then freeName,
            ' and cells sum xiaoji, with horizontal totals and subtotals.
            .HGroups.AddDef("addDate", DateGroupEnum.Year, "年份")
            .HGroups.AddDef("addDate", "月份")
            .VGroups.AddDef("opType")
            .VGroups.AddDef("freeName")
            .Totals.AddDef("xiaoji", "xiaoji", False)
            .HorizontalTotal = True
            .Subtotal = True
            .Build(True)
        End With


        With Tables("财务中心_Table_annian")

            .TreeVisible = True

            ' The checkbox decides whether group rows appear above or below their data.
            .GroupAboveData = e.Form.Controls("IsAbove_按年统计").Checked

            ' Merging on 年份 shows each year once across its month rows.
            .DataSource = cb.BuildDataSource
            .MergeMode = MergeModeEnum.Standard
            .MergeCols.Clear()
            .MergeCols.Add("年份")
            .MergeSort = "年份"
            .AllowMerge = True
            Dim c As Col
            For Each c In .Cols
                c.TextAlign = TextAlignEnum.Right
            Next
        End With

    End Sub
#End Region

#Region "Button1_Click"
    ''' <summary>
    ''' Records a deposit payment: a Waterfee row and a ChargeDetails row are built from the current
    ''' rows of fangwuTable, RentManagement and this form's table, so those three current rows must
    ''' already point at the intended room, contract and fee.
    ''' </summary>
    Public Sub Ah644Z6pDw8FSBABP(ByVal e As Foxtable.ControlEventArgs)


        Dim bangdinTable As Table = Tables("fangwuTable")

        Dim rentTable As Table = Tables("RentManagement")

        Dim chargeDetailsTable As Table = Tables("ChargeDetails")

        Dim waterfeeTable As Table = Tables("Waterfee")
        Dim formTable As Table = Tables(e.Form.Name & "_Table1")
        ' An empty fee list ends the handler before any row is added.
        If formTable.Rows.Count = 0 Then
            MessageBox.Show("没有可收取的费用!", "提示!")
            Exit Sub
        End If
        Dim dp As WinForm.DateTimePicker = e.Form.Controls("DateTimePicker1")
        Dim waterRow As Row = waterfeeTable.AddNew

        ' The same Serial goes to the ChargeDetails row below, linking the payment and its detail
        ' record.
        waterRow("Serial") = formTable.Current("Serial")
        ' The ID is the row's own _Identify counter, which no other row has or had.
        waterRow("ID") = waterRow("_Identify")
        waterRow("louID") = bangdinTable.Current("louID")
        waterRow("roomID") = bangdinTable.Current("ID")
        waterRow("rentID") = rentTable.Current("ID")

        waterRow("ChargeType") = "押金"
        waterRow("Receivable") = formTable.Current("Price")
        waterRow("paid") = formTable.Current("Price")
        waterRow("Arrears") = 0
        waterRow("payDate") = dp.Value
        waterRow("payment") = "现金"
        waterRow("State") = "正常"
        waterRow("Startdate") = rentTable.Current("CheckInDate")
        waterRow("Enddate") = rentTable.Current("outDate")
        waterRow("opType") = "收费"
        waterRow("beizhu") = ""
        ' Houston comes from the room's IsCheck; the cross-tab above counts only rows with Houston
        ' = 1.
        waterRow("Houston") = bangdinTable.Current("IsCheck")

        Dim cdRow As Row = chargeDetailsTable.AddNew
        cdRow("ID") = cdRow("_Identify")
        cdRow("louID") = bangdinTable.Current("louID")
        cdRow("roomID") = bangdinTable.Current("ID")
        cdRow("rentID") = rentTable.Current("ID")
        cdRow("freeType") = formTable.Current("freeType")
        cdRow("Serial") = waterRow("Serial")
        cdRow("freeName") = formTable.Current("freeName")
        cdRow("price") = formTable.Current("Price")
        cdRow("shuliang") = formTable.Current("shuliang")
        cdRow("xiaoji") = formTable.Current("xiaoji")
        cdRow("addDate") = dp.Value
        cdRow("Startdate") = rentTable.Current("CheckInDate")
        cdRow("Enddate") = rentTable.Current("outDate")
        cdRow("opType") = "收费"
        cdRow("beizhu") = formTable.Current("beizhu")
        cdRow("Houston") = bangdinTable.Current("IsCheck")
        cdRow("State") = "正常"
        ' Marks the contract as having a deposit; the delete handler below clears this field when
        ' a 押金 record is removed.
        rentTable.Current("yajin") = "已收押金"
        ' Saves both new-row tables fully, but from RentManagement only the current contract row.
        chargeDetailsTable.DataTable.Save()
        waterfeeTable.DataTable.Save()
        rentTable.Current.Save()
        MessageBox.Show("收取押金成功!", "提示")
        ' Refreshes the state display on 日常管理 and this form's own list by clicking their buttons.
        Dim sx As WinForm.Button = Forms("日常管理").Controls("Btn_状态检查")
        sx.PerformClick()
        Dim sxBtn As WinForm.Button = e.Form.Controls("sx")
        sxBtn.PerformClick()

    End Sub
#End Region

#Region "btnPrint_HyperLinkClicked"
    ''' <summary>
    ''' The link text chooses the output: 直接打印 prints the page loaded in WebBrowser1, while the
    ''' other two open a contract file from a fixed folder with its associated program.
    ''' </summary>
    Public Sub ANKPckIVWMWNoOJk5(ByVal e As Foxtable.ControlEventArgs)

        Dim path As String = "C:\lorvedex\soure\"
        Select Case e.Sender.Text
            Case "直接打印"
                Dim web As WinForm.WebBrowser = e.Form.Controls("WebBrowser1")
                web.Print()
            Case "文档打印"
                Dim p As New Foxtable.Process()
                p.File = path & "hetong.doc"
                p.Start()
            Case "网页打印"
                Dim p As New Foxtable.Process()
                p.File = path & "hetong.html"
                p.Start()
        End Select
    End Sub
#End Region

#Region "Form_Opened"
    Public Sub AXUSl0CKE7Hmtt7qC(ByVal e As Foxtable.FormEventArgs)


        ' Data is filled first; the previous/next buttons appear only while 批量审查打单 is open.
        Dim form21_TableBtn As WinForm.Button = e.Form.Controls("填数据")
        form21_TableBtn.PerformClick()
        If Forms("批量审查打单").Opened Then
            e.Form.Controls("上一条").Visible = True
            e.Form.Controls("下一条").Visible = True
        Else
            e.Form.Controls("上一条").Visible = False
            e.Form.Controls("下一条").Visible = False
        End If

    End Sub
#End Region

#Region "SB_B1"
    Public Sub AqT8fEUzTwFxfpjlh(ByVal e As Foxtable.ControlEventArgs)


        Forms("设备参数").Open()

    End Sub
#End Region

#Region "记住密码_ValueChanged"
    Public Sub AxUUGTER33JT52BjC(ByVal e As Foxtable.ControlEventArgs)


        ' The checkbox mirrors the result of the GetConfigInfo function, called with the sender's
        ' value and False.
        e.Form.Controls("记住密码").Checked = Functions.Execute("GetConfigInfo", e.Sender.Value, False)

    End Sub
#End Region

#Region "BC_Form"
    Public Sub A0vEVXxzyRcM3F6hF(ByVal e As Foxtable.FormEventArgs)


        ' Discards all unsaved edits to both tables, returning them to their last saved state.
        DataTables("fangwuTable").RejectChanges()
        DataTables("CostSetting").RejectChanges()

    End Sub
#End Region

#Region "Form1_Btn_Delete"
    Public Sub AsGZZZBYvt6MxwynX(ByVal e As Foxtable.ControlEventArgs)


        ' Deletes the current fee record of this form's _freeTable after a yes/no confirmation.
        Dim table As Table = Tables(e.Form.Name & "_freeTable")
        '判断表
        If table.Current Is Nothing Then
            MessageBox.Show("请选择要删除的费用记录!")
            Exit Sub
        End If
        '2.让操作者知情，得到用户选择做判断
        Dim result As DialogResult = MessageBox.Show("您确认删除该条费用记录吗?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result = DialogResult.No Then '.No答案是否
            Exit Sub
        End If
        '删除前判断费用类型为押金,把该费用的合同的押金字段设为空并保存
        If table.Current("ChargeType") = "押金" Then
            Dim rentRow As DataRow = DataTables("RentManagement").Find("ID = " & table.Current("rentID"))
            rentRow("yajin") = Nothing
            rentRow.Save()
        End If
        ' The row is marked deleted and then the whole table is saved, which also writes any other
        ' pending edits in it.
        table.Current.Delete()
        table.DataTable.Save()

    End Sub
#End Region

#Region "预订_Form2"
    Public Sub ArFr1KTuY5s0xH6py(ByVal e As Foxtable.FormEventArgs)


        ' Both dates default to today when the booking form opens.
        e.Form.Controls("入住日期").Value = Date.Today
        e.Form.Controls("预订日期").Value = Date.Today

    End Sub
#End Region

#Region "Btn_审核进账_PerformClicked"
    Public Sub AKdXR3EAJg23Ocl9a(ByVal e As Foxtable.ControlEventArgs)


        Dim sx As WinForm.Button = e.Form.Controls("Btn_sx")
        sx.PerformClick()

    End Sub
#End Region

#Region "Form1_Opened1"
    Public Sub AYWl4jWxgYAsqP9Bo(ByVal e As Foxtable.FormEventArgs)


        ' The first node of each tree is selected before Btn_审核进账 is clicked; its handler clicks
        ' Btn_sx, so the refresh sees these selections.
        Dim treeView As WinForm.TreeView = e.Form.Controls("Tree_分组")
        treeView.SelectedNode = treeView.Nodes(0)
        Dim treeView1 As WinForm.TreeView = e.Form.Controls("Tree_状态")
        treeView1.SelectedNode = treeView1.Nodes(0)
        Dim sethet As WinForm.Button = e.Form.Controls("Btn_审核进账")
        sethet.PerformClick()

    End Sub
#End Region

#Region "Btn_next_Click"
    Public Sub AUY72DLeQyQ5F4E0g(ByVal e As Foxtable.ControlEventArgs)


        With Tables("水电管理_抄表统计")
            ' Moves one row down in 水电管理_抄表统计 and reruns the form's refresh for the new row.
            .Position = .Position + 1
        End With
        Dim btn As WinForm.Button = e.Form.Controls("btn_sx")
        btn.PerformClick()

    End Sub
#End Region

#Region "Button2_Click"
    Public Sub Ab1OePxB0QAi55vkV(ByVal e As Foxtable.ControlEventArgs)


        With Tables("水电管理_抄表统计")
            ' Same step forward, but the follow-up work runs through Button1's handler.
            .Position = .Position + 1
        End With
        Dim btn As WinForm.Button = e.Form.Controls("Button1")
        btn.PerformClick()

    End Sub
#End Region

#Region "Form_Opened"
    Public Sub AOUiSXuOt09hA5WOk(ByVal e As Foxtable.FormEventArgs)


        Dim treeView As WinForm.TreeView = e.Form.Controls("TreeView1")
        ' Selecting the first node on open triggers the tree's AfterSelect filter at once.
        treeView.SelectedNode = treeView.Nodes(0)

    End Sub
#End Region

#Region "TreeView1_AfterSelect"
    Public Sub A2uCXHdmo7EqoUEvM(ByVal e As Foxtable.TreeViewEventArgs)


        ' Shows only equipment parameters whose 类型 equals the selected node's Name.
        Tables("设备参数").Filter = "类型 = '" & e.Node.Name & "'"
        Tables("设备参数").Sort = "类型"
    End Sub
#End Region

#Region "账单_Form"
    Public Sub AwpaUDK0yoY757faj(ByVal e As Foxtable.FormEventArgs)

        ' Fills the data first, then calls DrowTable with this form's Table1 name.
        Dim btn As WinForm.Button = e.Form.Controls("填数据")
        btn.PerformClick()
        Functions.Execute("DrowTable", e.Form.Name & "_Table1")
    End Sub
#End Region

#Region "box_Value_Changed"
    Public Sub A2xLbaqDMihJ40pFd(ByVal e As Foxtable.ControlEventArgs)


        Dim row As DataRow
        ' The font choice is stored in the contract row named 字体样式 and then applied by clicking
        ' 刷新; if that row is missing, nothing is stored but the refresh still runs.
        row = Foxtable.DataTables("contract").Find("Name = '字体样式'")
        If row IsNot Nothing Then
            row("HTValue") = e.Sender.Value
            row.Save()
        End If
        Dim btn As WinForm.Button
        btn = e.Form.Controls("刷新")
        btn.PerformClick()

    End Sub
#End Region

#Region "Form25_Form_Opened"
    Public Sub AeeRTJq7YJNeq8WVa(ByVal e As Foxtable.ControlEventArgs)


        ' Sets 微软雅黑 as the default font value.
        e.Sender.Value = "微软雅黑"

    End Sub
#End Region

#Region "CheckBox1_ValueChanged"
    Public Sub AjtVNR3zbe49OVhf4(ByVal e As Foxtable.ControlEventArgs)


        ' Keeps the box permanently checked: an uncheck is reversed at once, and the event this
        ' raises again finds it checked and does nothing.
        If e.Sender.Checked = False Then
            e.Sender.Checked = True
        End If

    End Sub
#End Region

#Region "现有入住_Opened"
    Public Sub A3rDKgRAccckmDMUc(ByVal e As Foxtable.FormEventArgs)


        Dim combList As String
        Dim lfcombo1 As WinForm.ComboBox = Forms("日常管理").Controls("fwLouFang")
        Dim lfcombo2 As WinForm.ComboBox = e.Form.Controls("Com_lf")
        '填充楼房下拉框
        combList = DataTables("fangwuTable").GetComboListString("fwName", "fuID = 0 and usingState = 1", "")
        ' 全部楼房 is prepended only when the list holds a "|", meaning two or more buildings; "A楼|B楼"
        ' becomes "全部楼房|A楼|B楼".
        lfcombo2.ComboList = IIf(combList.Contains("|"), "全部楼房|" + combList, combList)
        ' Starts on the same building as the combo on 日常管理.
        lfcombo2.SelectedValue = lfcombo1.SelectedValue
    End Sub
#End Region

#Region "qiehuanf_Btn_Click"
    Public Sub Ahlqbu7eOUeWdgUIg(ByVal e As Foxtable.ControlEventArgs)


        ' The clicked button's text is copied onto tj_sx before it is clicked, so the choice
        ' reaches that handler through tj_sx's Text.
        Dim treeSxButton As WinForm.Button = e.Form.Controls("tj_sx")
        treeSxButton.Text = e.Sender.Text
        treeSxButton.PerformClick()

    End Sub
#End Region

#End Region
End Module
