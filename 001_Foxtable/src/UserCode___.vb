' Event handlers for the rental-management forms. Strip and menu clicks open forms or switch the
' room-fee view. Row and cell clicks move fangwuTable, RentManagement, customerInfo, Waterfee and
' ChargeDetails to the records the click refers to, so forms opened afterwards work on those
' current rows. The charge save writes one Waterfee header row and ChargeDetails rows under one
' serial, saves them, then runs other forms' handlers by clicking their buttons (Btn_状态检查, ys_刷新,
' btn_sx). Option Compare Text makes the module's string comparisons, including Select Case on
' item names, ignore case.
Option Compare Text
Imports System.Data.SqlClient


Partial Public Module UserCode

    ''' <summary>
    ''' Dispatches on the clicked item's Name. The 入住登记 item opens 合同管理 or 入住登记 depending on its
    ''' Text, which RoomMenu_MenuOpening sets from the current room's rentalState.
    ''' </summary>
    Public Sub Portal_StripItemClick(ByVal e As Foxtable.StripItemEventArgs)  '门户_点击后
        Select Case e.StripItem.Name
            Case "入住登记"
                If e.StripItem.Text = "合同管理" Then

                    ThisApplication.Forms("合同管理").Open()
                ElseIf e.StripItem.Text = "入住登记" Then
                    ThisApplication.Forms("入住登记").Open()
                End If

            Case "合同打印"
                ThisApplication.Forms("合同打印").Open()

            Case "订房登记"
                ThisApplication.Forms("订房登记").Open()

            Case "换房管理"
                ThisApplication.Forms("换房管理").Open()

            Case "退房管理"
                ThisApplication.Forms("退房登记").Open()

            Case "收费记账"
                ' Moves 房间管理_Table_应收 to its first row before 记账-收费 opens, so the form starts on
                ' that row and not on whatever row was last selected.
                ThisApplication.Tables("房间管理_Table_应收").Position = 0
                ThisApplication.Forms("记账-收费").Open()

            Case "押金管理"
                ' A deposit is taken only for a rented room. When the current room's rentalState
                ' is false, a message is shown and the form stays closed.
                If ThisApplication.Tables("fangwuTable").Current("rentalState") Then
                    ThisApplication.Forms("押金管理").Open()
                Else
                    MessageBox.Show("请先出租,再收取租户的押金")
                End If

            Case "临时抄表"
                ThisApplication.Forms("临时抄表").Open()

            Case "退费记账"
                ThisApplication.Forms("记账-退费").Open()

            Case "费用设置"
                ThisApplication.Forms("费用设置").Open()

            Case "文件柜"
                ThisApplication.Forms("文件柜").Open()

            Case "房间信息"
                ThisApplication.Forms("修改房屋信息").Open()

            Case "家具管理"
                ThisApplication.Forms("家具管理").Open()
            Case "标记备注"
                ThisApplication.Forms("标记备注").Open()
            Case "收费提醒设置"
                ThisApplication.Forms("收费提醒设置").Open()
        End Select
        ' A second Select runs after the first. The three view items match none of the first
        ' Select's cases, so only this block handles them.
        Select Case e.StripItem.Name
            Case "双视图", "预收视图", "已收视图"

                ' Stores the item's name as the roomFeeView setting through the SetConfigInfo
                ' function. It then clicks the form's 视图设置 button, so that button's handler runs
                ' after the setting is stored.
                ThisApplication.Functions.Execute("SetConfigInfo", New Object() {"roomFeeView", e.StripItem.Name})
                Dim btn As Foxtable.WinForm.Button
                btn = e.Form.Controls("视图设置")
                btn.PerformClick()


        End Select
    End Sub
    Public Sub RoomMenu_MenuOpening(ByVal e As Foxtable.StripItemEventArgs)    '房间管理菜单_打开菜单时

        ' Runs on every strip opening, but only 房间管理菜单 is changed. The item is shown as 合同管理 for a
        ' rented room and 入住登记 otherwise, and Portal_StripItemClick reads that Text to choose the
        ' form.
        If e.Strip.Name = "房间管理菜单" Then
            Dim isRented As Boolean = ThisApplication.Tables("fangwuTable").Current("rentalState")
            e.Form.Strips("房间管理菜单").Items("出租管理").Items("入住登记").Text = IIf(isRented, "合同管理", "入住登记")
        End If
    End Sub
    Public Sub LoginForm_LoginClick(ByVal e As Foxtable.ControlEventArgs)    '登录窗体_登录按钮_鼠标单击
        e.Form.Controls("login").Text = False
        e.Form.Close()
    End Sub
    Public Sub Date_Formatting(ByVal e As Foxtable.FormattingEventArgs)    '天数格式化
        ' The pattern pads month and day to two digits, so month 3, day 5 appears as 03月05日 after
        ' the year.
        e.Text = Format(e.Value, "yyyy年MM月dd日")
    End Sub
    ''' <summary>
    ''' Posts a charge from the form's _ChTable. All rows written share the form's 流水号 as Serial and
    ''' take the current room and contract from fangwuTable and RentManagement.
    ''' </summary>
    Public Sub Charge_SaveClick(ByVal e As Foxtable.ControlEventArgs)  '保存_鼠标单击
        Dim btn As Foxtable.WinForm.Button
        Dim 房间表 As Table = ThisApplication.Tables("fangwuTable")
        Dim 租赁管理表 As Table = ThisApplication.Tables("RentManagement")
        Dim 收费详情表 As Table = ThisApplication.Tables("ChargeDetails")
        Dim 水费表 As Table = ThisApplication.Tables("Waterfee")
        Dim 查表 As Table = ThisApplication.Tables(e.Form.Name & "_ChTable")
        Dim r As Row
        ' Find returns Nothing when no row is ticked. In that case there is nothing to charge and
        ' no row is written.
        If 查表.DataTable.Find("select = 1") Is Nothing Then
            MessageBox.Show("没有可收取的费用!", "提示!")
        Else
            For Each r In 查表.Rows
                ' This check runs before any row is added. A zero quantity on any ticked fee
                ' aborts the whole save with nothing written; unticked rows may be zero.
                If r("shuliang") = 0 And r("select") Then
                    MessageBox.Show("有数量为零的费用,请检查更正!", "提示")
                    Exit Sub
                End If
            Next
            Dim dp开始 As Foxtable.WinForm.DateTimePicker = e.Form.Controls("stardate")
            Dim dp结束 As Foxtable.WinForm.DateTimePicker = e.Form.Controls("enddate")

            Dim table As Table = 水费表
            Dim ttable As Table = ThisApplication.Tables("RentManagement")
            ' The header row goes into Waterfee through the table variable. It records the whole
            ' payment, with type 房费 and operation 收费.
            Dim tr As Row = table.AddNew()

            ' The ID is the row's own _Identify counter, which no other row has or had. The
            ' header row and each detail row are numbered from their own table's counter.
            tr.Item("ID") = tr.Item("_Identify")   '公用部分
            tr.Item("louID") = 房间表.Current("louID")
            tr.Item("roomID") = 房间表.Current("ID")
            tr.Item("rentID") = 租赁管理表.Current("ID")
            tr.Item("ChargeType") = "房费"
            tr.Item("Receivable") = e.Form.Controls("应收金额").Value   '应收金额
            tr.Item("paid") = e.Form.Controls("实收金额").Value   '实收金额
            tr.Item("payDate") = e.Form.Controls("dtp_收费日期").Value   '收费日期
            tr.Item("payment") = e.Form.Controls("Com_收费方式").Value   '收费方式
            tr.Item("Serial") = e.Form.Controls("流水号").Text
            tr.Item("opType") = "收费"   '操作类型
            tr.Item("beizhu") = e.Form.Controls("Text_sfbz").Value   '收费备注
            '新增加内容
            tr.Item("Startdate") = dp开始.Value   '收费开始日期
            tr.Item("Enddate") = dp结束.Value  '收费结束日期
            tr.Item("State") = "正常"   '审核财务全部类型
            ' Houston holds the exemption checkbox. PostEntry_Click later sets it True for rows
            ' still at 0, and the closing message depends on it.
            tr.Item("Houston") = e.Form.Controls("收费免审").Checked  '许可记入账

            Dim 余额行 As Foxtable.DataRow = 查表.DataTable.Find("freeName = '欠款'")
            tr.Item("Arrears") = e.Form.Controls("本次余额").Value   '应补欠款
            table = Nothing
            ' The serial is also kept in the application variable Serial, so it is still available
            ' after this form closes.
            ThisApplication.Vars("Serial") = e.Form.Controls("流水号").Text
            Dim dr As Foxtable.DataRow

            ' Uses the same select = 1 filter as the earlier Find. Each ticked row yields one
            ' detail row, copying its room, fee type, name, price, quantity, subtotal and note.
            For Each dr In 查表.DataTable.Select("select = 1")

                Dim ToTran = 收费详情表.AddNew()  '明细部分

                ToTran.Item("ID") = ToTran.Item("_Identify")
                ToTran.Item("louID") = 房间表.Current("louID")
                ToTran.Item("roomID") = dr("roomID")
                ToTran.Item("rentID") = 租赁管理表.Current("ID")
                ToTran.Item("freeType") = dr("freeType")
                ToTran.Item("Serial") = e.Form.Controls("流水号").Text
                ToTran.Item("freeName") = dr("freeName")
                ToTran.Item("price") = dr("Price")
                ToTran.Item("shuliang") = dr("shuliang")
                ToTran.Item("xiaoji") = dr("xiaoji")
                ToTran.Item("addDate") = e.Form.Controls("dtp_收费日期").Value
                ToTran.Item("opType") = "收费"   '操作类型
                ToTran.Item("beizhu") = dr("beizhu")   '收费备注
                '新增加内容
                ToTran.Item("Startdate") = dp开始.Value   '收费开始日期
                ToTran.Item("Enddate") = dp结束.Value  '收费结束日期
                ToTran.Item("Houston") = e.Form.Controls("收费免审").Checked  '许可记入账
                ToTran.Item("State") = "正常"   '审核财务全部类型
            Next
            ' A non-zero balance adds one more detail row of type 余额 with quantity 1. For example,
            ' a balance of 50 gives price 50, shuliang 1 and xiaoji 50. A zero balance adds no
            ' row.
            If e.Form.Controls("本次余额").Value <> 0 Then
                Dim ToTran = 收费详情表.AddNew()  '明细部分
                ToTran.Item("ID") = ToTran.Item("_Identify")
                ToTran.Item("louID") = 房间表.Current("louID")
                ToTran.Item("roomID") = 房间表.Current("ID")
                ToTran.Item("rentID") = 租赁管理表.Current("ID")
                ToTran.Item("freeType") = "余额"
                ToTran.Item("Serial") = e.Form.Controls("流水号").Text

                If (e.Form.Controls("本次余额").Value > 0) Then
                    ToTran.Item("freeName") = "欠款"
                Else
                    ToTran.Item("freeName") = "欠款"
                End If
                ToTran.Item("price") = e.Form.Controls("本次余额").Value
                ToTran.Item("shuliang") = 1
                ToTran.Item("xiaoji") = e.Form.Controls("本次余额").Value
                ToTran.Item("addDate") = e.Form.Controls("dtp_收费日期").Value
                ToTran.Item("opType") = "收费"   '操作类型
                ToTran.Item("Startdate") = dp开始.Value   '收费开始日期
                ToTran.Item("Enddate") = dp结束.Value  '收费结束日期
                ToTran.Item("beizhu") = ToTran.Item("freeName")
                ToTran.Item("Houston") = e.Form.Controls("收费免审").Checked
            End If
            收费详情表.DataTable.Save()
            水费表.DataTable.Save()
            租赁管理表.Current.Save()
            ' Runs after the detail rows, header rows and current contract are saved, so the 日常管理
            ' status-check handler sees the stored charge.
            Dim btnd As Foxtable.WinForm.Button = ThisApplication.Forms("日常管理").Controls("Btn_状态检查")
            btnd.PerformClick()  '执行事件
            If e.Form.Controls("收费免审").Checked Then
                MessageBox.Show("收费成功!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show("记账成功!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            ' Only when 房间管理 is open: its fee table gets grand totals for Receivable, paid and
            ' Arrears. It is then filtered to the current room, contract and State 正常, sorted
            ' newest serial first, and its ys_刷新 handler runs.
            If ThisApplication.Forms("房间管理").Opened Then
                Dim wt As Table
                wt = ThisApplication.Tables("房间管理_freeTable")
                With wt
                    .Cols("Receivable").GrandTotal = True
                    .Cols("paid").GrandTotal = True
                    .Cols("Arrears").GrandTotal = True
                    .GrandTotal = True
                    .Filter = "roomID = " & 房间表.Current("ID") & "and rentID = " & 租赁管理表.Current("ID") & "and State = '正常'"
                    .Sort = "Serial DESC"
                End With
                Dim RoomMgBtu As Foxtable.WinForm.Button
                RoomMgBtu = ThisApplication.Forms("房间管理").Controls("ys_刷新")
                RoomMgBtu.PerformClick()
            End If

            ' The form's btn_sx handler runs before the form is closed.
            btn = e.Form.Controls("btn_sx")
            btn.PerformClick()
            e.Form.Close()
        End If

    End Sub
    Public Sub BatchRent_FindClick(ByVal e As Foxtable.ControlEventArgs)  '查找记录_鼠标单击
        ' The rent sheet's current row picks its room and contract in the main tables, which
        ' 批量记账确认 charges.
        Dim 房租表 As Table = ThisApplication.Tables(e.Form.Name & "_Table1")
        ' With no current row nothing is selected, so the main tables are left where they are.
        If 房租表.Current Is Nothing Then Exit Sub
        Dim 房间表 As Table = ThisApplication.Tables("fangwuTable")
        Dim 租赁管理表 As Table = ThisApplication.Tables("RentManagement")
        房间表.Position = 房间表.FindRow(房间表.DataTable.Find("ID = " & 房租表.Current("房间ID")))
        租赁管理表.Position = 租赁管理表.FindRow(租赁管理表.DataTable.Find("ID = " & 房租表.Current("合同ID")))
    End Sub
    Public Sub Locate_Click(ByVal e As Foxtable.ControlEventArgs)  '定位_鼠标单击
        ' The room picked in the room table becomes current with its live contract and that contract's
        ' tenant; a free room gets a blank contract and tenant, which 入住登记 fills. 房间管理 shows it.
        Dim 房屋表 As Table = ThisApplication.Tables(e.Form.Name & "_房屋情况表")
        If 房屋表.Current Is Nothing Then Exit Sub
        Dim 房间表 As Table = ThisApplication.Tables("fangwuTable")
        Dim 租赁管理表 As Table = ThisApplication.Tables("RentManagement")
        Dim 客户表 As Table = ThisApplication.Tables("customerInfo")
        房间表.Position = 房间表.FindRow("ID = " & 房屋表.Current("房间ID"))
        ' Only a contract in state 在租, 预订 or 延期 counts as live. A room whose contracts are all in
        ' other states is treated as free.
        Dim 合同 As Foxtable.DataRow = 租赁管理表.DataTable.Find("roomID = " & 房屋表.Current("房间ID") & " and ContractStatus in ('在租', '预订', '延期')")
        If 合同 Is Nothing Then
            ' The blank contract (no room) and tenant (no name) already in the tables are taken; new
            ' ones are added only where there are none.
            Dim 空合同 As Foxtable.DataRow = 租赁管理表.DataTable.Find("roomID Is Null")
            Dim 空客户 As Foxtable.DataRow = 客户表.DataTable.Find("customerName Is Null")
            ' Each table ends on a blank row, either the existing one found above or the one
            ' AddNew adds and makes current.
            If 空合同 Is Nothing Then 租赁管理表.AddNew() Else 租赁管理表.Position = 租赁管理表.FindRow(空合同)
            If 空客户 Is Nothing Then 客户表.AddNew() Else 客户表.Position = 客户表.FindRow(空客户)
        Else
            租赁管理表.Position = 租赁管理表.FindRow(合同)
            客户表.Position = 客户表.FindRow("ID = " & 合同("customerID"))
        End If
        If ThisApplication.Forms("房间管理").Opened Then
            ' An open 房间管理 is refreshed as the code's other handlers do: vacancy, receivables, charges.
            Dim 房间管理 As Foxtable.WinForm.Form = ThisApplication.Forms("房间管理")
            房间管理.Controls("空置管理").PerformClick()
            房间管理.Controls("ys_刷新").PerformClick()
            ' Max with 0 turns no selection (-1) into the first entry. Clearing to -1 and setting
            ' the index back makes the index change again even when it is the same value, so the
            ' statistics handler reruns.
            Dim 统计 As Foxtable.WinForm.ComboBox = 房间管理.Controls("统计")
            Dim 选择 As Integer = Math.Max(统计.SelectedIndex, 0)
            统计.SelectedIndex = -1
            统计.SelectedIndex = 选择
        Else
            ' A closed 房间管理 is opened instead of refreshed.
            ThisApplication.Forms("房间管理").Open()
        End If
    End Sub
    Public Sub BookingAction_CellClick(ByVal e As Foxtable.RowColEventArgs)  '订房操作_单元格单击
        ' An action cell acts on its booking: the room, contract and tenant current, and for 违约 and 打印收据
        ' its 订金 charge current in Waterfee and ChargeDetails. 延期 has no form to open.
        If e.Row Is Nothing OrElse e.Col.Name <> "入住" AndAlso e.Col.Name <> "违约" AndAlso e.Col.Name <> "打印收据" Then Exit Sub
        Dim 房间表 As Table = ThisApplication.Tables("fangwuTable")
        Dim 租赁管理表 As Table = ThisApplication.Tables("RentManagement")
        Dim 客户表 As Table = ThisApplication.Tables("customerInfo")
        Dim 水费表 As Table = ThisApplication.Tables("Waterfee")
        Dim 收费详情表 As Table = ThisApplication.Tables("ChargeDetails")
        房间表.Position = 房间表.FindRow("ID = " & e.Row("房间ID"))
        租赁管理表.Position = 租赁管理表.FindRow("ID = " & e.Row("合同ID"))
        客户表.Position = 客户表.FindRow("ID = " & 租赁管理表.Current("customerID"))
        水费表.Position = 水费表.FindRow("Serial = '" & e.Row("订金流水号") & "'")
        收费详情表.Position = 收费详情表.FindRow("Serial = '" & e.Row("订金流水号") & "'")
        Select Case e.Col.Name
            Case "入住"
                ThisApplication.Forms("入住登记").Open()
            Case "违约"
                ThisApplication.Forms("违约处理").Open()
            Case "打印收据"
                ThisApplication.Forms("普通票据").Open()
        End Select
    End Sub
    ''' <summary>
    ''' Builds an in-memory 客户 table of text and date columns and binds it to 财务中心_Table_客户信息. It
    ''' then centres and sizes the columns, selects the first Comb_khlf entry and clicks btn_客户查询,
    ''' so that query runs as the form loads.
    ''' </summary>
    Public Sub CustomerInfoForm_Load(ByVal e As Foxtable.ControlEventArgs)    '客户信息窗体_Load
        Dim builder As New DataTableBuilder("客户")
        With builder
            .AddDef("所属房间", GetType(String))
            .AddDef("客户名称", GetType(String))
            .AddDef("联系电话", GetType(String))
            .AddDef("性别", GetType(String))
            .AddDef("身份证号", GetType(String))
            .AddDef("身份证地址", GetType(String))

            .AddDef("入住日期", GetType(DateTime))
            .AddDef("状态", GetType(String))
            .AddDef("合同租期", GetType(String))
            .AddDef("实际租期", GetType(String))
            .AddDef("退房日期", GetType(DateTime))
            .Build(True)
        End With
        Dim table As Table = ThisApplication.Tables("财务中心_Table_客户信息")
        With table
            .DataSource = builder.BuildDataSource()
            For Each c As Col In .Cols   '整个表都居中对齐
                c.TextAlign = Foxtable.TextAlignEnum.Center
            Next
            .SetColVisibleWidth("所属房间|120|客户名称|80|联系电话|110|性别|60|身份证号|180|身份证地址|200|入住日期|100" & _
                                "|状态|60|合同租期|80|实际租期|100|退房日期|100")
        End With
        Dim comb As Foxtable.WinForm.ComboBox
        comb = e.Form.Controls("Comb_khlf")
        ' An empty combo is left unselected, because index 0 would be out of range.
        If comb.Items.Count > 0 Then
            comb.SelectedIndex = 0
        End If
        Dim btnd As Foxtable.WinForm.Button
        btnd = e.Form.Controls("btn_客户查询")
        btnd.PerformClick()
    End Sub
    Public Sub BuildingFilter_DropDown(ByVal e As Foxtable.ControlEventArgs)    'Comb楼房筛选_下拉时
        ' The list is rebuilt on every drop-down. It is a fixed 全部楼房 entry followed by the
        ' |-joined fwName values of rows with fuID 0 and usingState 1.
        e.Sender.ComboList = "全部楼房|" & ThisApplication.DataTables("fangwuTable").GetComboListString("fwName", "fuID = 0 and usingState = 1", "")    '组装下拉列表
    End Sub
    Public Sub Type_ValueChanged(ByVal e As Foxtable.ControlEventArgs)  '类型_Value改变时
        ' While fangwuTable has no rows the change is ignored. Otherwise the new value is copied
        ' into TextBox1.
        If ThisApplication.DataTables("fangwuTable").DataRows.Count = 0 Then
            Exit Sub
        End If
        e.Form.Controls("TextBox1").Text = e.Sender.Value
    End Sub
    Public Sub BatchEdit_DropDown(ByVal e As Foxtable.ControlEventArgs)    '批改_下拉时
        ' Each drop-down advances the selection one entry and wraps from the last back to 0. For
        ' example, with three items index 2 becomes 0, and an unselected -1 becomes 0.
        If e.Sender.SelectedIndex < e.Sender.Items.Count - 1 Then
            e.Sender.SelectedIndex = e.Sender.SelectedIndex + 1
        Else
            e.Sender.SelectedIndex = 0
        End If

    End Sub
    Public Sub BuildingName_DropDown(ByVal e As Foxtable.ControlEventArgs)  '楼房名_下拉时
        Dim comb As Foxtable.WinForm.ComboBox
        comb = e.Form.Controls("fwLouFang")
        ' The building combo's SelectedItem is taken as a DataRow, and no selection stops here.
        ' The list becomes the housingType values of rooms whose louID is that row's ID.
        Dim fwrow As Foxtable.DataRow = comb.SelectedItem
        If fwrow Is Nothing Then Exit Sub
        e.Sender.ComboList = ThisApplication.DataTables("fangwuTable").GetComboListString("housingType", _
                "louID = " & fwrow("ID"), "")    '组装下拉列表
    End Sub
    Public Sub Form_CancelClick(ByVal e As Foxtable.ControlEventArgs)  '窗体_放弃按钮
        e.Form.Close()
    End Sub
    Public Sub StateForm_Load(ByVal e As Foxtable.ControlEventArgs)  '状态窗体_Load
        ' Runs only when the sender's selected index is 1. The table is set to stretch its last
        ' column and passed by name to the DrowTable function, and the Pigai list then selects its
        ' first entry.
        If e.Sender.SelectedIndex = 1 Then
            Dim table As Table = ThisApplication.Tables("基础设置_TablePigai")
            With table
                .ExtendLastCol = True
                ThisApplication.Functions.Execute("DrowTable", .Name)
            End With
            Dim list As Foxtable.WinForm.ListBox
            list = e.Form.Controls("Pigai")
            list.SelectedIndex = 0
        End If
    End Sub
    Public Sub RoomList_RefreshClick(ByVal e As Foxtable.ControlEventArgs)  '房间列表_刷新按钮_鼠标单击
        ' Lists the rooms of the building or floor selected in fwTree, a group per floor named by
        ' its ID (a floor's own list has its group even with no rooms). Each item's Tag is the
        ' room's fangwuTable row, which 删除 reads.
        Dim tree As Foxtable.WinForm.TreeView = e.Form.Controls("fwTree")
        Dim lvw As Foxtable.WinForm.ListView = e.Form.Controls("fwLvw")
        ' Both lists are cleared first, so no selection or the root node (level 0) leaves the view
        ' empty.
        lvw.Groups.Clear()
        lvw.Rows.Clear()
        If tree.SelectedNode Is Nothing OrElse tree.SelectedNode.Level = 0 Then Exit Sub
        ' A building node (level 1) matches rooms by louID and a floor node (level 2) by fuID. In
        ' both cases the node's Name holds the ID.
        Dim key As String = If(tree.SelectedNode.Level = 1, "louID", "fuID")
        Dim floor As String = ""
        If tree.SelectedNode.Level = 2 Then
            floor = tree.SelectedNode.Name
            Dim grp As Foxtable.WinForm.ListViewGroup = lvw.Groups.Add()
            grp.Name = floor
            grp.Text = tree.SelectedNode.Text
        End If
        For Each room As Foxtable.DataRow In ThisApplication.DataTables("fangwuTable").Select("levelType = '房间' and usingState = 1 and " & key & " = " & tree.SelectedNode.Name, "fuID, ID")
            ' Rooms arrive sorted by fuID, so a new group starts each time the floor changes. For
            ' example, floors 7, 7, 9 give groups 7 and 9. For a floor node, floor is preset to
            ' its name, so the group added above is not added twice.
            If floor <> CStr(room("fuID")) Then
                floor = room("fuID")
                Dim grp As Foxtable.WinForm.ListViewGroup = lvw.Groups.Add()
                grp.Name = room("fuID")
                ' The group's caption is the fwName of the floor row whose ID is the room's fuID.
                grp.Text = ThisApplication.DataTables("fangwuTable").Find("ID = " & room("fuID"))("fwName")
            End If
            Dim item As Foxtable.WinForm.ListViewRow = lvw.Rows.Add()
            ' Group takes the group's Name, which is the floor ID set when the group was added.
            item.Group = room("fuID")
            item.Text = room("fwName")
            item.Tag = room
        Next
    End Sub
    Public Sub MeterMode_StripItemClick(ByVal e As Foxtable.StripItemEventArgs)  '抄表方式_点击后
        ' The item's text is the mode that the 抄表 form takes from btn_sx's text when it opens.
        e.Form.Controls("btn_sx").Text = e.StripItem.Text
        ThisApplication.Forms("抄表").Open()
    End Sub
    Public Sub PostEntry_Click(ByVal e As Foxtable.ControlEventArgs)   '进账_鼠标单击
        ' True only when at least one charge is still unposted (Houston unset); once every one is
        ' posted, a further click shows the nothing-to-review message instead.
        If ThisApplication.Tables(e.Form.Name & "_Table_shenhe").DataTable.Find("Houston = 0 ") Is Nothing = False Then
            Dim r As DialogResult
            r = MessageBox.Show("您确认选择的收费进账吗?" & vbCrLf & "确认进账后,该费用将不可修改!", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If r = Windows.Forms.DialogResult.Yes Then
                ' Posts by setting Houston to True through ReplaceFor, and only after the user
                ' answers Yes to the warning that posted fees can no longer be changed.
                ThisApplication.Tables(e.Form.Name & "_Table_shenhe").DataTable.ReplaceFor("Houston", True)
            End If
        Else
            MessageBox.Show("没有需要审核的费用", "提示")
        End If


    End Sub




End Module
