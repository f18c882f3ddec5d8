Imports System.Windows.Forms

''' <summary>Daily management: 日常管理's room list, the status check, 房间管理, 待办提醒, driven through their forms.</summary>
Public Class DailyTests

    Private Shared Function Control(form As String, name As String) As Object
        Return OO_00oOO.Forms(form).Controls(name)
    End Function

    ''' <summary>The texts of fwLvw's rooms with their icon keys ("101:key").</summary>
    Private Shared Function Listed() As String()
        Dim lvw As WinForm.ListView = Control("日常管理", "fwLvw")
        Return lvw.Rows.Select(Function(r) r.Text & ":" & r.ImageKey).ToArray()
    End Function

    ''' <summary>A fee of the room (按月计费, chosen): no form of the code sets one room's fees here, so a user
    ''' adds it as a row of the main table CostSetting with the main window's 增加行.</summary>
    Private Shared Sub Fee(room As Integer, name As String, price As Double, Optional type As String = "按月计费")
        OO_00oOO.MainTable = OO_00oOO.Tables("CostSetting")
        ' MainWindow is cast to Object so that AddRow is reached by late binding. The new row is
        ' then read as CostSetting's Current, so CostSetting has to be made the main table before
        ' the click.
        DirectCast(Host.MainWindow, Object).AddRow.PerformClick()
        Dim r As Row = OO_00oOO.Tables("CostSetting").Current
        r("roomID") = room
        r("freeName") = name
        ' type defaults to 按月计费, and callers pass 用量计费, 面积计费 or 押金 for the other kinds of fee.
        ' Price is read in the unit that type implies.
        r("freeType") = type
        r("Price") = price
        r("chargeCycle") = 1
        ' OKfree and selected are both set, so the fee counts as switched on for this room and not
        ' just stored.
        r("OKfree") = True
        r("selected") = True
        ' The row is saved at once, so that forms opened later read it from the DataTable.
        OO_00oOO.DataTables("CostSetting").Save()
    End Sub

    ''' <summary>A1栋's rooms 101 (let to 张三, fees 租金 1000 and 物业费 50, 租金 charged) and 102 (free).</summary>
    Private Shared Function RentedAndFreeRoom() As Integer()
        ' The building's only floor is the first fangwuTable row whose fuID is the building's ID.
        ' Floors and rooms share that table and point to their parent through fuID.
        Dim a As Integer = Given.Building("A栋", 1)
        Dim rooms As Integer() = Given.Rooms(a, CInt(OO_00oOO.DataTables("fangwuTable").Find("fuID = " & a)("ID")), 20, "单间", "101", "102")
        Given.Tenant(rooms(0), "张三")
        ' Fees are added in this order, so the receivables list 租金 before 物业费. Only 租金 gets a
        ' charge below, which leaves 物业费 never charged.
        Fee(rooms(0), "租金", 1000)
        Fee(rooms(0), "物业费", 50)
        Given.Charge(rooms(0), "0000001", "租金", 1)
        ' rooms(0) is the let room 101 and rooms(1) is the free room 102; callers index them this
        ' way.
        Return rooms
    End Function

    ''' <summary>The serials of the charges 房间管理 lists (its group rows left out).</summary>
    Private Shared Function Charges() As String()
        ' Group rows are skipped, so only charge rows give a Serial. If nothing is listed, the
        ' result is an empty array, not an error.
        Return OO_00oOO.Tables("房间管理_freeTable").Rows.Where(Function(r) Not r.IsGroup).Select(Function(r) CStr(r("Serial"))).ToArray()
    End Function

    ''' <summary>Room 101 of A栋's 1层 (20 ㎡, 单间), listed in 日常管理 opened from Top.</summary>
    Private Shared Sub DailyOnRoom101()
        Dim a As Integer = Given.Building("A栋", 1)
        Given.Rooms(a, CInt(OO_00oOO.DataTables("fangwuTable").Find("fuID = " & a)("ID")), 20, "单间", "101")
        ' The room is created first and 日常管理 is opened after it, so the list is built with 101
        ' already in it.
        OO_00oOO.Forms("Top").Controls("Btn_日常管理").PerformClick()
    End Sub

    <Fact>
    Public Sub RoomListShowsTheChosenBuildingAndFloorWithStatusesAndSearches()
        Run(Sub()
                OpenProject()
                Dim a As Integer = Given.Building("A栋", 2)
                ' Sorting by ID gives the floors in the order they were created, so floors(0) is
                ' 1层 and floors(1) is 2层.
                Dim floors As Integer() = OO_00oOO.DataTables("fangwuTable").Select("fuID = " & a, "ID").Select(Function(r) CInt(r("ID"))).ToArray()
                Dim rooms As Integer() = Given.Rooms(a, floors(0), 20, "单间", "101", "102")
                Given.Rooms(a, floors(1), 30, "套间", "201")
                ' Both buildings have a floor named 1层, so the lookup sorts by ID DESC and takes
                ' the newest one, which is B栋's.
                Given.Rooms(Given.Building("B栋", 1), OO_00oOO.DataTables("fangwuTable").Find("fwName = '1层'", "ID DESC")("ID"), 20, "单间", "B101")
                Given.Tenant(rooms(0), "张三", "13911112222")

                OO_00oOO.Forms("Top").Controls("Btn_日常管理").PerformClick()
                Assert.Equal("A栋", Control("日常管理", "fwLouFang").Value)
                ' The first building, A栋, is chosen on opening, so B101 is absent. The let room
                ' 101 has an empty icon key, and the free rooms show wz.
                Assert.Equal({"101:", "102:wz", "201:wz"}, Listed())

                Control("日常管理", "fwLouCeng").Value = "2层"
                ' The floor is changed first and the status check is clicked after it; the list is
                ' read only after the view switch that follows.
                Control("日常管理", "Btn_状态检查").PerformClick()
                OO_00oOO.Forms("日常管理").Strips("样式切换").Items("平铺").PerformClick()
                Assert.Equal({"201:wz"}, Listed())

                Control("日常管理", "fwLouCeng").Value = "全部"
                Control("日常管理", "Btn_状态检查").PerformClick()
                Control("日常管理", "TextBox1").Text = "1391111"
                ' The search matches a prefix of 张三's phone 13911112222, so only 101 is left.
                Assert.Equal({"101:"}, Listed())
                Control("日常管理", "TextBox1").Text = "C9"
                Assert.Empty(Listed())
                ' With no match the list is empty, and the label reads the search text followed by
                ' 找到 【n】 间房屋, here with n = 0.
                Assert.Equal("C9找到 【0】 间房屋", Control("日常管理", "选择说明").Text)

                ' Clearing the search restores all three rooms in the order 101, 102, 201, so row
                ' index 2 on the table page is 201.
                Control("日常管理", "TextBox1").Text = ""
                ' On page 表格 the row under the mouse becomes current (013).
                Dim table As Table = OO_00oOO.Tables("日常管理_房屋情况表")
                ' OnCellMouseEnter is a protected member of DataGridView. It is invoked through
                ' reflection to act as the mouse entering row 2, column 0.
                Dim enter As Reflection.MethodInfo = GetType(DataGridView).GetMethod("OnCellMouseEnter", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                enter.Invoke(table.Grid, {New DataGridViewCellEventArgs(0, 2)})
                Assert.Equal("201", table.Current("房屋名称"))
                OO_00oOO.Forms("日常管理").Strips("房屋查询").Items("记录窗口").PerformClick()
                ' Its tree lists the free rooms by building and floor.
                Dim tree As WinForm.TreeView = Control("记录窗口", "TreeView1")
                ' Only the first building node is read. Its floor nodes' children are flattened,
                ' so the let room 101 is missing and the free rooms 102 and 201 remain.
                Assert.Equal({"102", "201"}, tree.Nodes(0).Nodes.Cast(Of WinForm.TreeNode).SelectMany(Function(f) f.Nodes.Cast(Of WinForm.TreeNode)).Select(Function(n) n.Text).ToArray())
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub RoomManagementShowsTheRoomsChargesAndReceivablesAndItsMenuFitsTheRoom()
        Run(Sub()
                OpenProject()
                Dim rooms As Integer() = RentedAndFreeRoom()
                Given.Pick(rooms(0))
                ' 统计 is set to 合计所有 before the charges are read. Other modes, such as 按类型汇总 and
                ' 回收站, list a different set of charges.
                Control("房间管理", "统计").Value = "合计所有"
                Assert.Equal({"0000001"}, Charges())
                Dim due As Table = OO_00oOO.Tables("房间管理_Table_应收")
                Assert.Equal({"租金", "物业费"}, due.Rows.Select(Function(r) CStr(r("freeName"))).ToArray())
                ' Clicking 操作 on the first receivable (租金) opens the charging form 记账-收费.
                Given.ClickCell(due, 0, "操作")
                Assert.True(OO_00oOO.Forms("记账-收费").Opened)
                OO_00oOO.Forms("记账-收费").Close()

                Given.Menu("出租管理", "入住登记")
                ' For a let room, the 入住登记 item is captioned 合同管理 and opens 合同管理 in place of the
                ' check-in form.
                Assert.Equal("合同管理", OO_00oOO.Forms("房间管理").Strips("房间管理菜单").Items("出租管理").Items("入住登记").Text)
                Assert.True(OO_00oOO.Forms("合同管理").Opened)
                OO_00oOO.Forms("合同管理").Close()
                Given.Menu("押金管理")
                Assert.True(OO_00oOO.Forms("押金管理").Opened)
                OO_00oOO.Forms("押金管理").Close()

                Given.Pick(rooms(1))
                Given.Menu("押金管理")
                ' For the free room 102, 押金管理 is refused with a message and its form stays closed.
                Assert.Equal("请先出租,再收取租户的押金", Messages.Last())
                Assert.False(OO_00oOO.Forms("押金管理").Opened)
                Given.Menu("出租管理", "入住登记")
                ' For a free room, 入住登记 keeps its own name and opens its own form.
                Assert.True(OO_00oOO.Forms("入住登记").Opened)
                OO_00oOO.Forms("入住登记").Close()

                Given.Menu("视图", "预收视图")
                Dim split As WinForm.SplitContainer = Control("房间管理", "SplitContainer1")
                ' 预收视图 collapses Panel2 and shows Panel1, and the 视图 menu takes the chosen view's
                ' name as its caption. 已收视图 does the reverse.
                Assert.True(split.Panel2.Collapsed)
                Assert.False(split.Panel1.Collapsed)
                Assert.Equal("预收视图", OO_00oOO.Forms("房间管理").Strips("房间管理菜单").Items("视图").Text)
                Given.Menu("视图", "已收视图")
                Assert.True(split.Panel1.Collapsed)
                Assert.False(split.Panel2.Collapsed)
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub StatusCheckSetsEachRoomsFlagsFromContractsAndCharges()
        Run(Sub()
                OpenProject()
                Dim rooms As Integer() = RentedAndFreeRoom()
                Dim a As Integer = CInt(OO_00oOO.DataTables("fangwuTable").Find("ID = " & rooms(0))("louID"))
                ' Room 103 is added to 101's building (louID) and floor (fuID). A room row carries
                ' both parent IDs.
                Dim more As Integer() = Given.Rooms(a, CInt(OO_00oOO.DataTables("fangwuTable").Find("ID = " & rooms(0))("fuID")), 20, "单间", "103")
                ' 103 let two months ago for one month: its contract has run out.
                Given.Pick(more(0))
                ' A blank contract row and a blank tenant row are added before the check-in form
                ' is opened.
                OO_00oOO.Tables("RentManagement").AddNew()
                OO_00oOO.Tables("customerInfo").AddNew()
                Given.Menu("出租管理", "入住登记")
                Control("入住登记", "customerName").Value = "李四"
                Control("入住登记", "Tell").Value = "13700000000"
                Control("入住登记", "CheckInDate").Value = Date.Today.AddMonths(-2)
                Control("入住登记", "Term").Value = 1
                ' The check-in was two months ago with a term of 1 and an end date a month ago.
                ' The contract has therefore run out, which the status check is expected to show
                ' as contractStatus and icon dq.
                Control("入住登记", "outDay").Value = Date.Today.AddMonths(-1)
                Control("入住登记", "Btn_Save").PerformClick()
                ' 101's meter, unread this month, before a fee by area.
                Fee(rooms(0), "水费", 2, "用量计费")
                Fee(rooms(0), "管理费", 2, "面积计费")
                ' 102 marked through 标记备注.
                Given.Pick(rooms(1))
                Given.Menu("标记备注")
                Control("标记备注", "标记状态").PerformClick()
                ' 标记状态 toggles the mark, and its caption flips to 取消标记 once the room is marked.
                Assert.Equal("取消标记", Control("标记备注", "标记状态").Text)

                ' Reopening 日常管理 runs the status check, which writes the flags into each
                ' fangwuTable row read below.
                OO_00oOO.Forms("Top").Controls("Btn_日常管理").PerformClick()
                Dim flags As Func(Of Integer, String) = Function(id)
                                                            Dim r As DataRow = OO_00oOO.DataTables("fangwuTable").Find("ID = " & id)
                                                            ' The names of the true flag columns are joined in a
                                                            ' fixed order. A null flag counts as False through
                                                            ' If(r(c), False).
                                                            Return String.Join(",", {"rentalState", "chargeState", "IsHouston", "contractStatus", "flagState"}.Where(Function(c) CBool(If(r(c), False))))
                                                        End Function
                ' 101: 物业费 never charged, 租金's charge not posted yet.
                Assert.Equal("rentalState,chargeState,IsHouston", flags(rooms(0)))
                ' The free room 102 has only its mark set.
                Assert.Equal("flagState", flags(rooms(1)))
                ' 103 is let with a contract that has run out, and it has no charges, so
                ' chargeState is not set.
                Assert.Equal("rentalState,contractStatus", flags(more(0)))
                Assert.False(CBool(OO_00oOO.DataTables("fangwuTable").Find("ID = " & rooms(0))("Ischaobiao")))
                ' The icon keys follow the flags: Houston for 101, wz_bj for the free and marked
                ' room 102, and dq for 103 with its contract run out.
                Assert.Equal({"101:Houston", "102:wz_bj", "103:dq"}, Listed())
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub EditingAChargeHeaderUpdatesItsLinesAndArrears()
        Run(Sub()
                OpenProject()
                Dim rooms As Integer() = RentedAndFreeRoom()
                Given.Pick(rooms(0))
                Control("房间管理", "统计").Value = "合计所有"
                Dim charges As Table = OO_00oOO.Tables("Waterfee")
                ' Waterfee is positioned on charge 0000001 so that 收费详情 opens that charge.
                charges.Position = charges.FindRow("Serial = '0000001'")
                Control("房间管理", "收费详情").PerformClick()
                ' Returns one column's values from every ChargeDetails line of charge 0000001.
                Dim lines As Func(Of String, Object()) = Function(col) OO_00oOO.DataTables("ChargeDetails").Select("Serial = '0000001'").Select(Function(r) r(col)).ToArray()

                Control("收费详情", "实收金额").Value = 800
                ' Paying 800 of the 1000 租金 leaves arrears of 1000 − 800 = 200.
                Assert.Equal(200.0, CDbl(charges.Current("Arrears")))
                Control("收费详情", "收费日期").Value = Date.Today.AddDays(-1)
                ' Changing the header's date is copied into every line's addDate.
                Assert.Equal({CObj(Date.Today.AddDays(-1))}, lines("addDate"))
                ' Yes is set before the click, because 进账 asks for confirmation. Once confirmed,
                ' every line's Houston becomes True.
                Answer(DialogResult.Yes)
                Control("收费详情", "进账").PerformClick()
                Assert.Equal({CObj(True)}, lines("Houston"))
                Answer(DialogResult.Yes)
                Control("收费详情", "作废").PerformClick()
                ' A confirmed 作废 sets State to 作废 on every line of the charge.
                Assert.Equal({CObj("作废")}, lines("State"))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub ToDoShowsTheRoomCountsAndEachPeriodsIncomeWithSubtotals()
        Run(Sub()
                OpenProject()
                Dim rooms As Integer() = RentedAndFreeRoom()
                Fee(rooms(0), "押金", 500, "押金")
                Given.Pick(rooms(0))
                Given.Menu("押金管理")
                ' The deposit receipt row is given serial 0000002 so that it does not clash with
                ' the rent charge 0000001.
                Given.EditCell(OO_00oOO.Tables("押金管理_Table1"), 0, "Serial", "0000002")
                Control("押金管理", "收取").PerformClick()
                ' 日常管理 is reopened to rerun the status check before 待办提醒 counts rooms from the
                ' flags.
                OO_00oOO.Forms("Top").Controls("Btn_日常管理").PerformClick()

                OO_00oOO.Forms("Top").Controls("Btn_待办提醒").PerformClick()
                Dim counts As Table = OO_00oOO.Tables("待办提醒_Tab_待办提醒")
                Dim count As Func(Of String, Double) = Function(item) CDbl(counts.Rows.First(Function(r) CStr(r("提醒项目")) = item)("数量"))
                Assert.Equal(2.0, count("所有的房间数量 :"))
                Assert.Equal(1.0, count("已出租房间数量 :"))
                ' One room awaits posting, because 101's 租金 charge has not been posted (进账).
                ' Nothing is marked, so the marked count is 0.
                Assert.Equal(1.0, count("待进账房间数量 :"))
                Assert.Equal(0.0, count("已标记房间数量 :"))

                ' Each type's items and its subtotal row, then the grand total row, as the grid shows them.
                Dim income As Table = OO_00oOO.Tables("待办提醒_Tab_收支统计")
                ' Each grid row's four cells are joined with ":". Empty cells leave empty
                ' segments, so the subtotal row reads "房屋租金等费用 小计:::1000".
                Dim shown As Func(Of String()) = Function() income.Grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) String.Join(":", {"类型", "项目", "操作", "金额"}.Select(Function(c) Convert.ToString(r.Cells(c).Value)))).ToArray()
                ' The grand total is 1000 + 500 = 1500, with each fee type followed by its own
                ' subtotal row.
                Dim expected As String() = {"房屋租金等费用:租金:收费:1000", "房屋租金等费用 小计:::1000", "押金/订金费用:押金:收费:500", "押金/订金费用 小计:::500", ":总计::1500"}
                Assert.Equal(expected, shown())
                ' Both charges were made today, so today, the last 7 days and the last 30 days all
                ' cover them and show the same rows.
                For Each period As String In {"今天", "最近7天", "最近30天"}
                    Control("待办提醒", period).PerformClick()
                    Assert.Equal(expected, shown())
                Next
                Control("待办提醒", "昨天").PerformClick()
                ' Yesterday holds no income, so the grid is empty, with no subtotal or total rows
                ' either.
                Assert.Empty(shown())
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub AMemoAddedOnToDoIsTypedAndSavedWithItsDateAndText()
        Run(Sub()
                Dim folder As String = OpenProject()
                OO_00oOO.Forms("Top").Controls("Btn_待办提醒").PerformClick()
                Control("待办提醒", "添加备忘").PerformClick()
                Dim memos As Table = OO_00oOO.Tables("待办提醒_Tab_工作备忘")
                Given.EditCell(memos, 0, "日期", Date.Today)
                Given.EditCell(memos, 0, "内容", "催缴101房租")
                ' The project is closed before the file is read, so that the memo has been written
                ' to disk.
                CloseProject()
                Dim saved As New System.Data.DataSet
                ' The data file is read as XML with its schema, whatever its extension.
                saved.ReadXml(IO.Path.Combine(folder, "Source", "Data", "lorvedexData.mdb"), System.Data.XmlReadMode.ReadSchema)
                ' Single requires exactly one memo, so the added row must have been saved once and
                ' only once.
                Dim memo As System.Data.DataRow = saved.Tables("工作备忘").Rows.Cast(Of System.Data.DataRow).Single()
                Assert.Equal({Date.Today, "催缴101房租"}, {memo("日期"), memo("内容")})
            End Sub)
    End Sub

    <Fact>
    Public Sub ARoomTypePickedIsSearchedFor()
        Run(Sub()
                OpenProject()
                Dim a As Integer = Given.Building("A栋", 1)
                Dim floor As Integer = CInt(OO_00oOO.DataTables("fangwuTable").Find("fuID = " & a)("ID"))
                Given.Rooms(a, floor, 20, "单间", "101")
                Given.Rooms(a, floor, 30, "套间", "102", "103")
                OO_00oOO.Forms("Top").Controls("Btn_日常管理").PerformClick()
                Dim type As WinForm.ComboBox = Control("日常管理", "类型")
                type.OpenDropDown()
                ' Opening the drop-down fills it with the distinct room types, joined by "|".
                Assert.Equal("单间|套间", type.ComboList)
                type.Value = "套间"
                ' Picking a type writes it into the search box, which filters the list to the two
                ' 套间 rooms and sets the count text to 【2】.
                Assert.Equal("套间", Control("日常管理", "TextBox1").Text)
                Assert.Equal({"102:wz", "103:wz"}, Listed())
                Assert.Equal("套间找到 【2】 间房屋", Control("日常管理", "选择说明").Text)
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub RoomManagementRefusesAFreeRoomsDepositAndChargesOutOfOrderAndListsVoidedCharges()
        Run(Sub()
                OpenProject()
                Dim rooms As Integer() = RentedAndFreeRoom()
                Given.Pick(rooms(1))
                ' Each button's form has the same name as the button, so the one name serves both
                ' the click and the Opened check.
                For Each button As String In {"临时抄表", "押金管理", "费用查询"}
                    Control("房间管理", button).PerformClick()
                    Assert.Equal("该房间还没出租,不可操作", Messages.Last())
                    Assert.False(OO_00oOO.Forms(button).Opened)
                Next
                Control("房间管理", "空置管理").PerformClick()
                ' The room was just created, so the 空置管理 caption reports 0 days of vacancy.
                Assert.Equal("该房间已空置了0天", Control("房间管理", "空置管理").Text)
                OO_00oOO.Forms("房间管理").Close()

                Given.Pick(rooms(0))
                Dim due As Table = OO_00oOO.Tables("房间管理_Table_应收")
                ' Double-clicking the second receivable (物业费) while 租金 above it is still unpaid is
                ' refused with the order message.
                Given.DoubleClickCell(due, 1, due.Grid.Columns(0).Name)
                Assert.Equal("请按顺序收取费用", Messages.Last())
                Assert.False(OO_00oOO.Forms("记账-收费").Opened)

                ' The charges are read-only here (004's PrepareEdit).
                Given.EditCell(OO_00oOO.Tables("房间管理_freeTable"), 0, "paid", 1)
                ' The edit of paid in the list does not reach Waterfee; the stored paid stays
                ' 1000.
                Assert.Equal(1000.0, CDbl(OO_00oOO.DataTables("Waterfee").Find("Serial = '0000001'")("paid")))
                Control("房间管理", "统计").Value = "合计所有"
                Control("房间管理", "收费详情").PerformClick()
                Answer(DialogResult.Yes)
                ' The charge is voided with a confirmed 作废 so that the modes below can show where
                ' it goes.
                Control("收费详情", "作废").PerformClick()
                OO_00oOO.Forms("收费详情").Close()
                Control("房间管理", "统计").Value = "按类型汇总"
                ' The voided charge is left out of the 按类型汇总 list and shown only under 回收站, where
                ' 删除作废 becomes visible.
                Assert.Empty(Charges())
                Control("房间管理", "统计").Value = "回收站"
                Assert.Equal({"0000001"}, Charges())
                Assert.True(Control("房间管理", "删除作废").Visible)
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub AViewStyleIsShownAndStoredForTheNextOpening()
        Run(Sub()
                OpenProject()
                DailyOnRoom101()
                Dim lvw As WinForm.ListView = Control("日常管理", "fwLvw")
                Dim styles As WinForm.Strip = OO_00oOO.Forms("日常管理").Strips("样式切换")
                styles.Items("平铺").PerformClick()
                Assert.Equal(Windows.Forms.View.Tile, lvw.View)
                styles.Items("列表").PerformClick()
                ' 列表 uses the Details view, whose 房屋面积 column joins type and area as "单间 | 20 ㎡".
                Assert.Equal(Windows.Forms.View.Details, lvw.View)
                Assert.Equal("单间 | 20 ㎡", lvw.Rows(0)("房屋面积"))
                styles.Items("表格").PerformClick()
                ' 表格 switches TabControl1 to page 1, the grid page.
                Assert.Equal(1, Control("日常管理", "TabControl1").SelectedIndex)
                OO_00oOO.Forms("日常管理").Close()
                OO_00oOO.Forms("Top").Controls("Btn_日常管理").PerformClick()
                ' Closing and reopening the form brings back 表格 and page 1, so the style is stored
                ' between openings.
                Assert.Equal("表格", Control("日常管理", "展示样式").Text)
                Assert.Equal(1, Control("日常管理", "TabControl1").SelectedIndex)
                ' The strip is looked up again because the form was reopened. The style is set
                ' back to 平铺, so the stored style is 平铺 again when the project closes.
                styles = OO_00oOO.Forms("日常管理").Strips("样式切换")
                styles.Items("平铺").PerformClick()
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub APickedRoomIsLocatedWithItsContractAndTenantIn房间管理()
        Run(Sub()
                OpenProject()
                Dim rooms As Integer() = RentedAndFreeRoom()
                ' The free room 102, picked in the list: current, with a blank contract, and no charges shown.
                OO_00oOO.Forms("房间管理").Close()
                Given.Pick(rooms(1))
                Assert.Equal(rooms(1), CInt(OO_00oOO.Tables("fangwuTable").Current("ID")))
                ' A free room's current contract row has a null roomID, and no charges are listed
                ' for it.
                Assert.True(OO_00oOO.Tables("RentManagement").Current.IsNull("roomID"))
                Assert.Empty(Charges())
                ' Picked again, it takes the same blank contract and tenant: no second pair is written.
                Given.Pick(rooms(1))
                ' Picking the room again reuses the blank pair, so exactly one contract row has a
                ' null roomID and one tenant row has a null customerName.
                Assert.Single(OO_00oOO.DataTables("RentManagement").Select("roomID Is Null"))
                Assert.Single(OO_00oOO.DataTables("customerInfo").Select("customerName Is Null"))
                ' 101, double-clicked on the table page: its contract and tenant, its charge, its receivables.
                Dim table As Table = OO_00oOO.Tables("日常管理_房屋情况表")
                ' The table page is positioned on 101's row before its name cell is
                ' double-clicked, which loads that room in 房间管理.
                table.Position = table.FindRow("房间ID = " & rooms(0))
                Given.DoubleClickCell(table, table.Position, "房屋名称")
                Assert.Equal(rooms(0), CInt(OO_00oOO.Tables("fangwuTable").Current("ID")))
                Assert.Equal("张三", OO_00oOO.Tables("customerInfo").Current("customerName"))
                Assert.Equal(rooms(0), CInt(OO_00oOO.Tables("RentManagement").Current("roomID")))
                Assert.Equal({"0000001"}, Charges())
                ' The two receivables are 租金 and 物业费. 空置管理 is hidden because 101 is let.
                Assert.Equal(2, OO_00oOO.Tables("房间管理_Table_应收").Rows.Count)
                Assert.False(Control("房间管理", "空置管理").Visible)
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub NavigationPagesSetTheActionButtonResetTheSearchAndOpenTheirForms()
        Run(Sub()
                OpenProject()
                DailyOnRoom101()
                ' Search text is set first, so that switching pages can be seen resetting it to
                ' the prompt.
                Control("日常管理", "TextBox1").Text = "101"
                Dim tree As WinForm.TreeView = Control("日常管理", "TreeView1")
                tree.SelectedNode = tree.Nodes(1)
                Assert.True(Control("日常管理", "操作按钮").Visible)
                ' Tree node 1 shows the action button captioned 订房管理, writes the same text to the
                ' label, and puts the prompt back in the search box.
                Assert.Equal("订房管理", Control("日常管理", "操作按钮").Text)
                Assert.Equal("订房管理", Control("日常管理", "选择说明").Text)
                Assert.Equal("输入房号,租客姓名或电话查找", Control("日常管理", "TextBox1").Text)
                Control("日常管理", "操作按钮").PerformClick()
                Assert.True(OO_00oOO.Forms("订房管理").Opened)
                tree.SelectedNode = tree.Nodes(0)
                ' Node 0 hides the action button again.
                Assert.False(Control("日常管理", "操作按钮").Visible)
                tree.SelectedNode = tree.Nodes(3)
                ' Node 3 does not use the action button; selecting it opens 家具统计 directly.
                Assert.True(OO_00oOO.Forms("家具统计").Opened)
                CloseProject()
            End Sub)
    End Sub
End Class
