''' <summary>The leasing area: bookings, check-in, contracts, room change and check-out, driven through their forms.</summary>
Public Class LeasingTests

    ''' <summary>Room 101 on floor 1层 of building A栋, made through 基础设置.</summary>
    Private Shared Function FreeRoom() As Integer
        ' Given.Building returns the new building's integer ID, which then keys both the floor and
        ' the rooms made under it.
        Dim building As Integer = Given.Building("A栋", 0)
        ' Given.Rooms returns one ID per room name passed, so with the single name "101" the
        ' element at index 0 is room 101's ID.
        Return Given.Rooms(building, Given.Floor(building, "1层"), 20, "单间", "101")(0)
    End Function

    ''' <summary>Drops down 订房登记's room tree and clicks the first room (building, floor, room).</summary>
    Private Shared Sub PickTheFirstRoom()
        ' Opening the drop-down is what makes 订房选择房间 available, so it must come before its tree is
        ' looked up on the next line.
        Control("订房登记", "DropBox1").OpenDropDown()
        Dim tree As WinForm.TreeView = Control("订房选择房间", "TreeView1")
        ' The three levels are building, floor and room, so this picks the first room still
        ' offered. Test 120 shows that a booked room leaves the tree, so each repeated call lands
        ' on the next free room.
        tree.SelectedNode = tree.Nodes(0).Nodes(0).Nodes(0)
    End Sub

    ''' <summary>Opens 订房登记 from 订房管理 (日常管理's page 订房管理, building A栋, its 操作按钮).</summary>
    Private Shared Sub OpenBooking()
        OO_00oOO.Forms("Top").Controls("Btn_日常管理").PerformClick()
        ' The building filter must match the building that FreeRoom and the tests create, or the
        ' booking page lists nothing.
        Control("日常管理", "fwLouFang").Value = "A栋"
        Dim pages As WinForm.TreeView = Control("日常管理", "TreeView1")
        ' Nodes(1) is the second top-level page of 日常管理's tree, which the summary names as 订房管理.
        pages.SelectedNode = pages.Nodes(1)
        Control("日常管理", "操作按钮").PerformClick()
        Control("订房管理", "订房").PerformClick()
    End Sub

    ''' <summary>Books the first free room for 李四 with a deposit of 500 from 订房管理 (for 日常管理's building A栋).</summary>
    Private Shared Sub BookTheFirstRoom()
        OpenBooking()
        Control("订房登记", "客户名称").Value = "李四"
        Control("订房登记", "联系电话").Value = "13900000000"
        ' A positive deposit is required: BookingAndCheckInRefuseIncompleteEntries shows an unset
        ' deposit refused with "订金金额不可小于或等于0!".
        Control("订房登记", "订金").Value = 500
        Control("订房登记", "支付方式").Value = "现金"
        ' Without a picked room, 确定 stops at "请选择要预订的房间!", as the incomplete-entry test shows.
        PickTheFirstRoom()
        ' The Yes answer is set before 确定 is clicked, so that it is already in place for the
        ' confirmation the click raises.
        Answer(DialogResult.Yes)
        Control("订房登记", "确定").PerformClick()
    End Sub

    ''' <summary>
    ''' The result is typed Object, so Value, PerformClick, Checked and Text on it are resolved by
    ''' late binding at run time.
    ''' </summary>
    Private Shared Function Control(form As String, name As String) As Object
        Return OO_00oOO.Forms(form).Controls(name)
    End Function

    <Fact>
    Public Sub CheckInWritesTheContractAndTenantAndRentsTheRoom()
        Run(Sub()
                OpenProject()
                Dim room As Integer = FreeRoom()
                Given.Pick(room)
                ' A check-in cancelled once leaves the blank contract and tenant with their IDs for the next.
                Given.Menu("出租管理", "入住登记")
                ' The cancel runs on a fresh 入住登记 before the real entry, so the reopened form
                ' works on what the first opening left behind.
                Control("入住登记", "取消").PerformClick()
                Given.Menu("出租管理", "入住登记")
                Assert.True(OO_00oOO.Forms("入住登记").Opened)

                Control("入住登记", "customerName").Value = "张三"
                Control("入住登记", "Tell").Value = "13800000000"
                Control("入住登记", "CheckInDate").Value = Date.Today
                ' Term is set but outDay is not, so the save below must be refused and the form
                ' must stay open.
                Control("入住登记", "Term").Value = 12
                Control("入住登记", "Btn_Save").PerformClick()
                Assert.Equal("请设置合同截止日期!", Messages.Last())
                Assert.True(OO_00oOO.Forms("入住登记").Opened)

                ' The end date is twelve months after the check-in date, matching Term = 12.
                Control("入住登记", "outDay").Value = Date.Today.AddMonths(12)
                Control("入住登记", "Btn_Save").PerformClick()
                ' The success message holds the tenant's name followed by three spaces.
                Assert.Equal("张三   入住登记成功!", Messages.Last())
                Assert.False(OO_00oOO.Forms("入住登记").Opened)

                ' The lookup is by roomID because this room has exactly one contract; its ID then
                ' leads to the tenant through customerID.
                Dim contract As DataRow = OO_00oOO.DataTables("RentManagement").Find("roomID = " & room)
                Assert.Equal("在租", contract("ContractStatus"))
                Assert.NotNull(contract("ID"))
                Dim tenant As DataRow = OO_00oOO.DataTables("customerInfo").Find("ID = " & contract("customerID"))
                Assert.Equal("张三", tenant("customerName"))
                Assert.True(CBool(tenant("IsIn")))
                ' The room row's rentalState flag turns true only after a successful save.
                Assert.True(CBool(OO_00oOO.DataTables("fangwuTable").Find("ID = " & room)("rentalState")))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub ABookingTakesADepositListsAndSearchesAndABreachFreesTheRoom()
        Run(Sub()
                OpenProject()
                Dim room As Integer = FreeRoom()
                BookTheFirstRoom()
                ' Booking reports "保存成功!" and also writes the room flag, the 预订 contract and a
                ' deposit charge, all checked below.
                Assert.Equal("保存成功!", Messages.Last())

                Assert.True(CBool(OO_00oOO.DataTables("fangwuTable").Find("ID = " & room)("IsBook")))
                Dim contract As DataRow = OO_00oOO.DataTables("RentManagement").Find("roomID = " & room)
                Assert.Equal("预订", contract("ContractStatus"))
                Assert.Equal("李四", OO_00oOO.DataTables("customerInfo").Find("ID = " & contract("customerID"))("customerName"))
                ' The deposit is a Waterfee row linked to the booking through rentID = the
                ' contract's ID, typed 订金 and paid 500.
                Dim deposit As DataRow = OO_00oOO.DataTables("Waterfee").Find("rentID = " & contract("ID"))
                Assert.Equal("订金", deposit("ChargeType"))
                Assert.Equal(500.0, deposit("paid"))

                Dim list As Table = OO_00oOO.Tables("订房管理_Table1")
                Assert.Equal(1, list.Rows.Count)
                ' The booked-room column joins the building and room names with a hyphen, giving
                ' A栋 and 101 → "A栋-101".
                Assert.Equal("A栋-101", list.Rows(0)("预订房间"))
                ' TextBox1 filters the list live: "王五" matches nothing, while "1390" matches the
                ' start of 李四's phone 13900000000, so the search also covers the phone number.
                Control("订房管理", "TextBox1").Value = "王五"
                Assert.Equal(0, list.Rows.Count)
                Control("订房管理", "TextBox1").Value = "1390"
                Assert.Equal(1, list.Rows.Count)

                ' 打印收据 shows the booking's 订金 receipt; 违约 breaks it: its deposit becomes a penalty, the room is free.
                Given.ClickCell(list, 0, "打印收据")
                ' The receipt's serial number must be the deposit charge's own Serial.
                Assert.Equal(deposit("Serial"), Control("普通票据", "流水号").Value)
                Given.ClickCell(list, 0, "违约")
                Control("违约处理", "beizhu").Value = "未按期入住"
                Answer(DialogResult.Yes)
                Control("违约处理", "确定").PerformClick()
                Assert.Equal("处理完成!", Messages.Last())
                ' The contract and deposit rows fetched before the breach are read again here, so
                ' these checks see the values the breach wrote into them.
                Assert.Equal("违约", contract("ContractStatus"))
                Assert.Equal("违约金", deposit("ChargeType"))
                Assert.False(CBool(OO_00oOO.DataTables("fangwuTable").Find("ID = " & room)("IsBook")))
                ' Once breached, the booking drops out of the 订房管理 list, leaving zero rows.
                Assert.Equal(0, list.Rows.Count)
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub TheNextBookingsRoomTreeNoLongerOffersTheRoomBooked()
        Run(Sub()
                OpenProject()
                Dim building As Integer = Given.Building("A栋", 0)
                ' Rooms 101 and 102 are made on the same floor, so the first booking takes 101 and
                ' leaves only 102 free.
                Given.Rooms(building, Given.Floor(building, "1层"), 20, "单间", "101", "102")
                BookTheFirstRoom()
                ' A completed booking closes the room picker; it is reopened through 订房 and the
                ' drop-down below.
                Assert.False(OO_00oOO.Forms("订房选择房间").Opened)
                Control("订房管理", "订房").PerformClick()
                Control("订房登记", "DropBox1").OpenDropDown()
                Dim floor As WinForm.TreeNode = Control("订房选择房间", "TreeView1").Nodes(0).Nodes(0)
                ' Under floor 1层 only 102 remains, so the room booked a moment ago is left out of
                ' the tree.
                Assert.Equal({"102"}, floor.Nodes.Cast(Of WinForm.TreeNode).Select(Function(n) n.Text))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub ATermChangeIsSavedAndThePrintedContractHoldsItsValues()
        Run(Sub()
                ' OpenProject returns the project folder, and the printed contract is later read
                ' from its Print subfolder.
                Dim folder As String = OpenProject()
                Dim room As Integer = FreeRoom()
                Dim contract As Integer = Given.Tenant(room, "张三", "13800000000")
                ' For a room that already has a tenant, this menu item opens 合同管理 on the live
                ' contract, which is why the controls below are read from 合同管理.
                Given.Menu("出租管理", "入住登记")
                Assert.Equal("张三", Control("合同管理", "customerName").Value)
                Control("合同管理", "Term").Value = 24
                Control("合同管理", "修改租期").PerformClick()
                Assert.Equal("修改租期成功!", Messages.Last())
                Assert.Equal(24, CInt(OO_00oOO.DataTables("RentManagement").Find("ID = " & contract)("Term")))
                ' HasChanges being false shows that 修改租期 saved the new term rather than leaving it
                ' pending in the table.
                Assert.False(OO_00oOO.DataTables("RentManagement").HasChanges)

                Given.Menu("出租管理", "合同打印")
                Control("合同打印", "打印").PerformClick()
                ' Single() requires exactly one file in Print, so any extra or missing output
                ' fails the test here.
                Dim printed As String = IO.File.ReadAllText(IO.Directory.GetFiles(IO.Path.Combine(folder, "Print")).Single())
                Assert.Contains("租户: 张三", printed)
                Assert.Contains("房间: 101", printed)
                Assert.Contains("租期: 24", printed)
                Assert.Contains("合同编号: " & CStr(OO_00oOO.DataTables("RentManagement").Find("ID = " & contract)("bianhao")), printed)
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub ANormalCheckOutIsRefusedWhileTheDepositIsHeldAnAbnormalOneFreesTheRoom()
        Run(Sub()
                OpenProject()
                Dim room As Integer = FreeRoom()
                Dim contract As Integer = Given.Tenant(room, "张三")
                Given.Menu("出租管理", "退房管理")
                ' The move-out date is five days before today; the vacancy count at the end is
                ' measured from it.
                Control("退房登记", "DateTimePicker1").Value = Date.Today.AddDays(-5)
                ' Checking 退房方式 selects the normal check-out, whose caption reads 正常退房 and which
                ' requires the deposit to be refunded.
                Control("退房登记", "退房方式").Checked = True
                Assert.Equal("正常退房", Control("退房登记", "退房方式").Text)
                Assert.Contains("该房间的押金还没退还,请先退费!", CStr(Control("退房登记", "记账情况").Text))
                Control("退房登记", "确认").PerformClick()
                ' The refusal leaves the contract 在租, so nothing is written while the deposit is
                ' still held.
                Assert.Equal("您还没退还押金 !", Messages.Last())
                Dim rent As DataRow = OO_00oOO.DataTables("RentManagement").Find("ID = " & contract)
                Assert.Equal("在租", rent("ContractStatus"))

                ' Unchecked, the box selects the abnormal check-out, which goes ahead without the
                ' deposit being refunded.
                Control("退房登记", "退房方式").Checked = False
                Answer(DialogResult.Yes)
                Control("退房登记", "确认").PerformClick()
                Assert.Equal("退房成功!", Messages.Last())
                Assert.Equal("退房", rent("ContractStatus"))
                ' outDate takes the picker's date (today − 5), not the day the check-out was
                ' clicked.
                Assert.Equal(Date.Today.AddDays(-5), rent("outDate"))
                Assert.False(CBool(OO_00oOO.DataTables("fangwuTable").Find("ID = " & room)("rentalState")))
                Assert.False(OO_00oOO.Forms("退房登记").Opened)
                ' Picked again, the room counts its vacancy from the move-out.
                Given.Pick(room)
                ' Today minus (today − 5 days) gives the 5 days reported.
                Assert.Equal("该房间已空置了5天", Control("房间管理", "空置管理").Text)
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub BookingAndCheckInRefuseIncompleteEntries()
        Run(Sub()
                OpenProject()
                Dim room As Integer = FreeRoom()
                OpenBooking()
                Control("订房登记", "客户名称").Value = "李四"
                ' With no room picked, the room check fires first, before the deposit is even
                ' looked at.
                Control("订房登记", "确定").PerformClick()
                Assert.Equal("请选择要预订的房间!", Messages.Last())
                PickTheFirstRoom()
                Control("订房登记", "确定").PerformClick()
                ' With the room picked but the deposit left unset, the next check is the deposit
                ' amount.
                Assert.Equal("订金金额不可小于或等于0!", Messages.Last())
                Control("订房登记", "订金").Value = 500
                ' A check-in date of yesterday falls before the booking date, so the third check
                ' fires.
                Control("订房登记", "入住日期").Value = Date.Today.AddDays(-1)
                Control("订房登记", "确定").PerformClick()
                Assert.Equal("入住日期不能小于预订日期!", Messages.Last())
                ' After three refusals nothing was written: the room is not flagged as booked and
                ' there is no contract row.
                Assert.False(CBool(OO_00oOO.DataTables("fangwuTable").Find("ID = " & room)("IsBook")))
                Assert.Equal(0, OO_00oOO.DataTables("RentManagement").DataRows.Count)

                Given.Pick(room)
                Given.Menu("出租管理", "入住登记")
                Control("入住登记", "outDay").Value = Date.Today.AddMonths(12)
                Control("入住登记", "Btn_Save").PerformClick()
                ' An empty name is refused with a message box and also with an error shown on the
                ' customerName field.
                Assert.Equal("用户名称不可以为空", Messages.Last())
                Assert.Equal("请填写租户名称!", Control("入住登记", "customerName").Error)
                OO_00oOO.Forms("入住登记").Close()
                Assert.False(CBool(OO_00oOO.DataTables("fangwuTable").Find("ID = " & room)("rentalState")))
                ' Only 在租 contracts are counted, because opening 入住登记 can leave a blank contract
                ' behind, as the cancelled check-in in the first test shows.
                Assert.Equal(0, OO_00oOO.DataTables("RentManagement").Select("ContractStatus = '在租'").Count)
                CloseProject()
            End Sub)
    End Sub
    <Fact>
    Public Sub ARoomsPastTenantsArePickedFromTheDropDownAndTheRentedTreeNamesItsTenant()
        Run(Sub()
                OpenProject()
                Dim room As Integer = FreeRoom()
                Dim first As Integer = Given.Tenant(room, "张三")
                Given.Menu("出租管理", "退房管理")
                ' The check-out is dated today, and 退房方式 is left unchecked, so 张三's tenancy ends
                ' through the abnormal path and the room is free for 李四.
                Control("退房登记", "DateTimePicker1").Value = Date.Today
                Answer(DialogResult.Yes)
                Control("退房登记", "确认").PerformClick()
                Dim second As Integer = Given.Tenant(room, "李四")
                ' 102 rented to 王五, his contract marked 延期 in the main window: its node names no tenant.
                Dim at As DataRow = OO_00oOO.DataTables("fangwuTable").Find("ID = " & room)
                ' 102 is created with 101's building (louID) and floor (fuID) IDs, so both rooms
                ' appear under the same floor node.
                Dim other As Integer = Given.Rooms(at("louID"), at("fuID"), 20, "单间", "102")(0)
                Given.Tenant(other, "王五")
                ' This edit relies on RentManagement's current position being 王五's contract, the
                ' one just created by Given.Tenant.
                Given.EditCell(OO_00oOO.Tables("RentManagement"), OO_00oOO.Tables("RentManagement").Position, "ContractStatus", "延期")
                Given.Pick(room)

                OO_00oOO.Forms("Top").Controls("Btn_门匙管理").PerformClick()
                Control("门匙管理", "发放门匙").PerformClick()
                Control("发放门匙", "DropBox1").OpenDropDown()
                Dim node As WinForm.TreeNode = Control("选租客房间", "TreeView1").Nodes(0).Nodes(0).Nodes(0)
                ' A rented room's node text is the room name, a space, a bar and the live tenant's
                ' name.
                Assert.Equal("101 |李四", node.Text)
                ' The node's Name packs room ID, live contract ID and building ID joined by "|",
                ' for example 101's ID|李四's contract ID|A栋's ID.
                Assert.Equal(room & "|" & second & "|" & OO_00oOO.DataTables("fangwuTable").Find("ID = " & room)("louID"), node.Name)
                ' 102's contract is 延期, not 在租, so its node gets no tenant after the bar.
                Assert.Equal("102 |", node.ParentNode.Nodes(1).Text)

                Control("房间管理", "费用查询").PerformClick()
                Dim box As WinForm.DropDownBox = Control("费用查询", "DropDownBox")
                box.OpenDropDown()
                Dim history As Table = OO_00oOO.Tables("房间历史租客_Table1")
                ' The history holds 101's two contracts, 张三's and 李四's; 王五's contract belongs to
                ' 102 and is not listed.
                Assert.Equal(2, history.Rows.Count)
                history.Position = history.FindRow("合同ID = " & first)
                Assert.Equal("退房", history.Current("状态"))
                ' Closing the drop-down applies the selected history row: the box shows 张三,
                ' RentManagement and customerInfo move to that contract and tenant, and the fee
                ' table is filtered on its rentID.
                box.CloseDropdown()
                Assert.Equal("张三", box.Value)
                Assert.Equal(first, CInt(OO_00oOO.Tables("RentManagement").Current("ID")))
                Assert.Equal("张三", OO_00oOO.Tables("customerInfo").Current("customerName"))
                Assert.Contains("rentID = " & first, OO_00oOO.Tables("费用查询_freeTable").Filter)

                box.OpenDropDown()
                ' Typing "李" narrows the history to names containing it, which leaves only 李四.
                box.Text = "李"
                Assert.Equal({"李四"}, OO_00oOO.Tables("房间历史租客_Table1").Rows.Select(Function(r) CStr(r("客户姓名"))))
                ' 当前租客 picks the room's live tenant, moving the current contract back to 李四's.
                Control("房间历史租客", "当前租客").PerformClick()
                Assert.Equal("李四", box.Value)
                Assert.Equal(second, CInt(OO_00oOO.Tables("RentManagement").Current("ID")))
                CloseProject()
            End Sub)
    End Sub
    <Fact>
    Public Sub TheStatusCheckTakesTheRoomsLiveContractNotAnEndedOne()
        Run(Sub()
                OpenProject()
                Dim room As Integer = FreeRoom()
                ' 张三's tenancy is made with 1 and a start three months back, the ended and expired
                ' contract the final assertion must not use.
                Given.Tenant(room, "张三", , 1, Date.Today.AddMonths(-3))
                Given.Menu("出租管理", "退房管理")
                Answer(DialogResult.Yes)
                Control("退房登记", "确认").PerformClick()
                Given.Tenant(room, "李四")
                Given.Menu("出租管理", "入住登记")
                Control("合同管理", "Term").Value = 24
                ' Changing 李四's term to 24 makes the room's live contract a current one before the
                ' status check runs.
                Control("合同管理", "修改租期").PerformClick()
                Control("房间管理", "费用查询").PerformClick()
                Control("费用查询", "DropDownBox").OpenDropDown()
                Control("费用查询", "DropDownBox").CloseDropdown()
                ' The status check writes the room's contractStatus flag, which the assertion
                ' below reads.
                Control("日常管理", "Btn_状态检查").PerformClick()
                ' 李四's contract, not 张三's ended and expired one, tells whether the room's has run out.
                Assert.False(CBool(OO_00oOO.DataTables("fangwuTable").Find("ID = " & room)("contractStatus")))
                CloseProject()
            End Sub)
    End Sub
    <Fact>
    Public Sub ABookingAfterADeletedChargeTakesNewIDs()
        Run(Sub()
                OpenProject()
                Dim building As Integer = Given.Building("A栋", 0)
                Dim rooms As Integer() = Given.Rooms(building, Given.Floor(building, "1层"), 20, "单间", "101", "102", "103")
                BookTheFirstRoom()
                ' Two bookings in a row take 101 and then 102, since each call picks the first
                ' room still offered.
                BookTheFirstRoom()
                ' 101's deposit voided, then deleted from 房间管理's 回收站.
                Given.Pick(rooms(0))
                ' 合计所有 lists all of the room's charges, so 收费详情 opens on 101's deposit for 作废 to
                ' void.
                Control("房间管理", "统计").Value = "合计所有"
                Control("房间管理", "收费详情").PerformClick()
                Answer(DialogResult.Yes)
                Control("收费详情", "作废").PerformClick()
                OO_00oOO.Forms("收费详情").Close()
                ' 回收站 switches the list to voided charges, and 删除作废 then deletes them.
                Control("房间管理", "统计").Value = "回收站"
                Answer(DialogResult.Yes)
                Control("房间管理", "删除作废").PerformClick()
                ' The third booking takes 103, so Waterfee ends up holding 102's and 103's
                ' deposits.
                BookTheFirstRoom()
                Dim ids = OO_00oOO.DataTables("Waterfee").DataRows.Select(Function(w) CInt(w("ID")))
                ' Two distinct IDs across the two remaining rows show that the new charge did not
                ' take an ID already in use.
                Assert.Equal(2, ids.Distinct().Count())
                CloseProject()
            End Sub)
    End Sub
    <Fact>
    Public Sub CheckingInABookedRoomTurnsTheBookingIntoATenancy()
        Run(Sub()
                OpenProject()
                Dim room As Integer = FreeRoom()
                BookTheFirstRoom()
                Dim booking As DataRow = OO_00oOO.DataTables("RentManagement").Find("roomID = " & room)
                ' The booking's 入住 cell opens 入住登记 on its contract and tenant.
                Given.ClickCell(OO_00oOO.Tables("订房管理_Table1"), 0, "入住")
                Assert.Equal("李四", Control("入住登记", "customerName").Value)
                Control("入住登记", "outDay").Value = Date.Today.AddMonths(12)
                Control("入住登记", "Btn_Save").PerformClick()
                Assert.Equal("李四   入住登记成功!", Messages.Last())
                ' A single contract row shows that check-in reused the booking's contract instead
                ' of adding a new one.
                Assert.Equal(1, OO_00oOO.DataTables("RentManagement").DataRows.Count)
                Assert.Equal("在租", booking("ContractStatus"))
                Dim r As DataRow = OO_00oOO.DataTables("fangwuTable").Find("ID = " & room)
                Assert.True(CBool(r("rentalState")))
                ' Check-in sets rentalState and clears IsBook, which also removes the booking from
                ' the 订房管理 list.
                Assert.False(CBool(r("IsBook")))
                Assert.Equal(0, OO_00oOO.Tables("订房管理_Table1").Rows.Count)
                ' With no 押金 fee set for the room, 订金转押金 leaves the booking fee as it is.
                Given.Pick(room)
                Given.Menu("押金管理")
                Answer(DialogResult.Yes)
                Control("押金管理", "订金转押金").PerformClick()
                Assert.Equal("订金", OO_00oOO.DataTables("Waterfee").Find("roomID = " & room)("ChargeType"))
                CloseProject()
            End Sub)
    End Sub
    <Fact>
    Public Sub ANormalCheckOutWaitsUntilTheDepositIsChargedPostedAndRefunded()
        Run(Sub()
                OpenProject()
                Dim building As Integer = Given.Building("A栋", 0)
                Dim room As Integer = Given.Rooms(building, Given.Floor(building, "1层"), 20, "单间", "101")(0)
                Dim settings As WinForm.Form = OO_00oOO.Forms("基础设置")
                ' The 费用管理 tab is chosen by its key, and its 新增费用 button then adds the current row
                ' of 基础设置_FreeTable.
                settings.Controls("TabControl1").SelectedIndex = settings.Controls("TabControl1").TabPages.IndexOfKey("费用管理")
                Answer(DialogResult.Yes)
                settings.Controls("新增费用").PerformClick()
                Dim fee As Row = OO_00oOO.Tables("基础设置_FreeTable").Current
                fee("freeName") = "押金"
                fee("Price") = 1000
                ' The room gets a 押金 fee of 1000 with OKfree set, so the check-out below has a
                ' deposit to charge, post and refund.
                fee("OKfree") = True
                Dim contract As Integer = Given.Tenant(room, "张三")
                Given.Menu("出租管理", "退房管理")
                Control("退房登记", "DateTimePicker1").Value = Date.Today.AddDays(-5)
                Control("退房登记", "退房方式").Checked = True
                ' With the 押金 fee not yet charged, the status text starts with the unposted-fee
                ' warning, and the first refusal is "您还有费用未收取".
                Assert.StartsWith("您还有费用未记账,请先记账!", CStr(Control("退房登记", "记账情况").Text))
                Control("退房登记", "确认").PerformClick()
                Assert.Equal("您还有费用未收取", Messages.Last())

                Given.Menu("押金管理")
                ' A serial number is set on the current deposit row before 收取 is clicked.
                OO_00oOO.Tables("押金管理_Table1").Current("Serial") = "0000009"
                Control("押金管理", "收取").PerformClick()
                Assert.Equal("收取押金成功!", Messages.Last())
                ' Each retry of 确认 advances to the next unmet step: charged, then posted, then
                ' refunded.
                Control("退房登记", "确认").PerformClick()
                Assert.Equal("您还有费用未进账", Messages.Last())
                Control("押金管理", "进账").Checked = True
                Control("退房登记", "确认").PerformClick()
                Assert.Equal("您还没退还押金 !", Messages.Last())
                Answer(DialogResult.Yes)
                Control("押金管理", "退押金").PerformClick()
                Assert.Equal("退还押金成功!", Messages.Last())
                Assert.Contains("押金已退还!", CStr(Control("退房登记", "记账情况").Text))

                ' With 房间管理 closed, the check-out itself saves the tenant's move-out.
                OO_00oOO.Forms("房间管理").Close()
                Answer(DialogResult.Yes)
                Control("退房登记", "确认").PerformClick()
                Assert.Equal("退房成功!", Messages.Last())
                ' With 房间管理 closed, no customerInfo changes are left pending after the check-out.
                Assert.False(OO_00oOO.DataTables("customerInfo").HasChanges)
                Dim rent As DataRow = OO_00oOO.DataTables("RentManagement").Find("ID = " & contract)
                ' A finished normal check-out marks the contract 退房 and its yajin column 已退押金.
                Assert.Equal({"退房", "已退押金"}, {rent("ContractStatus"), rent("yajin")})
                Assert.False(CBool(OO_00oOO.DataTables("fangwuTable").Find("ID = " & room)("rentalState")))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub CheckInOpensShowingTheRoomsSelectedFees()
        Run(Sub()
                OpenProject()
                Dim room As Integer = FreeRoom()
                ' Making CostSetting the main table is what lets the main window's AddRow button
                ' add rows to it.
                OO_00oOO.MainTable = OO_00oOO.Tables("CostSetting")
                For Each fee As String In {"租金", "水费"}
                    ' The main window is cast to Object so that its AddRow member is reached
                    ' through late binding.
                    DirectCast(Host.MainWindow, Object).AddRow.PerformClick()
                    OO_00oOO.Tables("CostSetting").Current("roomID") = room
                    OO_00oOO.Tables("CostSetting").Current("freeName") = fee
                    ' Only 租金 is marked selected; 水费 is added unselected.
                    OO_00oOO.Tables("CostSetting").Current("selected") = (fee = "租金")
                Next
                Given.Pick(room)
                Given.Menu("出租管理", "入住登记")
                ' 入住登记's fee table lists only the room's selected fees, so 水费 is left out.
                Assert.Equal({"租金"}, OO_00oOO.Tables("入住登记_settingTable").Rows.Select(Function(r) CStr(r("freeName"))))
                CloseProject()
            End Sub)
    End Sub
End Class
