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
    Private Shared Sub Fee(room As Integer, name As String, price As Double)
        OO_00oOO.MainTable = OO_00oOO.Tables("CostSetting")
        DirectCast(Host.MainWindow, Object).AddRow.PerformClick()
        Dim r As Row = OO_00oOO.Tables("CostSetting").Current
        r("roomID") = room
        r("freeName") = name
        r("freeType") = "按月计费"
        r("Price") = price
        r("chargeCycle") = 1
        r("OKfree") = True
        r("selected") = True
        OO_00oOO.DataTables("CostSetting").Save()
    End Sub

    ''' <summary>A1栋's rooms 101 (let to 张三, fees 租金 1000 and 物业费 50, 租金 charged) and 102 (free).</summary>
    Private Shared Function RentedAndFreeRoom() As Integer()
        Dim a As Integer = Given.Building("A栋", 1)
        Dim rooms As Integer() = Given.Rooms(a, CInt(OO_00oOO.DataTables("fangwuTable").Find("fuID = " & a)("ID")), 20, "单间", "101", "102")
        Given.Tenant(rooms(0), "张三")
        Fee(rooms(0), "租金", 1000)
        Fee(rooms(0), "物业费", 50)
        Given.Charge(rooms(0), "0000001", "租金", 1)
        Return rooms
    End Function

    ''' <summary>Right-clicks 房间管理 for its room menu and clicks the item.</summary>
    Private Shared Sub Menu(ParamArray path() As String)
        Dim strip As WinForm.Strip = OO_00oOO.Forms("房间管理").Strips("房间管理菜单")
        Control("房间管理", "SplitContainer1").ShowContextStrip(0, 0, strip)
        Dim item As WinForm.StripItem = strip.Items(path(0))
        For i As Integer = 1 To path.Length - 1
            item = item.Items(path(i))
        Next
        item.PerformClick()
        strip.Close()
    End Sub

    <Fact>
    Public Sub RoomListShowsTheChosenBuildingAndFloorWithStatusesAndSearches()
        Run(Sub()
                OpenProject()
                Dim a As Integer = Given.Building("A栋", 2)
                Dim floors As Integer() = OO_00oOO.DataTables("fangwuTable").Select("fuID = " & a, "ID").Select(Function(r) CInt(r("ID"))).ToArray()
                Dim rooms As Integer() = Given.Rooms(a, floors(0), 20, "单间", "101", "102")
                Given.Rooms(a, floors(1), 30, "套间", "201")
                Given.Rooms(Given.Building("B栋", 1), OO_00oOO.DataTables("fangwuTable").Find("fwName = '1层'", "ID DESC")("ID"), 20, "单间", "B101")
                Given.Tenant(rooms(0), "张三", "13911112222")

                OO_00oOO.Forms("Top").Controls("Btn_日常管理").PerformClick()
                Assert.Equal("A栋", Control("日常管理", "fwLouFang").Value)
                Assert.Equal({"101:", "102:wz", "201:wz"}, Listed())

                Control("日常管理", "fwLouCeng").Value = "2层"
                Control("日常管理", "Btn_状态检查").PerformClick()
                Control("日常管理", "展示样式").PerformClick()
                Assert.Equal({"201:wz"}, Listed())

                Control("日常管理", "fwLouCeng").Value = "全部"
                Control("日常管理", "Btn_状态检查").PerformClick()
                Control("日常管理", "TextBox1").Text = "1391111"
                Assert.Equal({"101:"}, Listed())
                Control("日常管理", "TextBox1").Text = "C9"
                Assert.Empty(Listed())
                Assert.Equal("C9找到 【0】 间房屋", Control("日常管理", "选择说明").Text)
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub RoomManagementShowsTheRoomsChargesAndReceivablesAndItsMenuFitsTheRoom()
        Run(Sub()
                OpenProject()
                Dim rooms As Integer() = RentedAndFreeRoom()
                Given.Pick(rooms(0))
                OO_00oOO.Forms("房间管理").Open()
                Control("房间管理", "统计").Value = "合计所有"
                Assert.Equal({"0000001"}, OO_00oOO.Tables("房间管理_freeTable").Rows.Where(Function(r) Not r.IsGroup).Select(Function(r) CStr(r("Serial"))).ToArray())
                Dim due As Table = OO_00oOO.Tables("房间管理_Table_应收")
                Assert.Equal({"租金", "物业费"}, due.Rows.Select(Function(r) CStr(r("freeName"))).ToArray())
                Given.ClickCell(due, 0, "操作")
                Assert.True(OO_00oOO.Forms("记账-收费").Opened)
                OO_00oOO.Forms("记账-收费").Close()

                Menu("出租管理", "入住登记")
                Assert.Equal("合同管理", OO_00oOO.Forms("房间管理").Strips("房间管理菜单").Items("出租管理").Items("入住登记").Text)
                Assert.True(OO_00oOO.Forms("合同管理").Opened)
                OO_00oOO.Forms("合同管理").Close()
                Menu("押金管理")
                Assert.True(OO_00oOO.Forms("押金管理").Opened)
                OO_00oOO.Forms("押金管理").Close()

                Given.Pick(rooms(1))
                Menu("押金管理")
                Assert.Equal("请先出租,再收取租户的押金", Messages.Last())
                Assert.False(OO_00oOO.Forms("押金管理").Opened)
                Menu("出租管理", "入住登记")
                Assert.True(OO_00oOO.Forms("入住登记").Opened)
                OO_00oOO.Forms("入住登记").Close()

                Menu("视图", "预收视图")
                Dim split As WinForm.SplitContainer = Control("房间管理", "SplitContainer1")
                Assert.True(split.Panel2.Collapsed)
                Assert.False(split.Panel1.Collapsed)
                Assert.Equal("预收视图", OO_00oOO.Forms("房间管理").Strips("房间管理菜单").Items("视图").Text)
                Menu("视图", "已收视图")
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
                Dim more As Integer() = Given.Rooms(a, CInt(OO_00oOO.DataTables("fangwuTable").Find("ID = " & rooms(0))("fuID")), 20, "单间", "103")
                ' 103 let two months ago for one month: its contract has run out.
                Given.Pick(more(0))
                OO_00oOO.Tables("RentManagement").AddNew()
                OO_00oOO.Tables("customerInfo").AddNew()
                Menu("出租管理", "入住登记")
                Control("入住登记", "customerName").Value = "李四"
                Control("入住登记", "Tell").Value = "13700000000"
                Control("入住登记", "CheckInDate").Value = Date.Today.AddMonths(-2)
                Control("入住登记", "Term").Value = 1
                Control("入住登记", "outDay").Value = Date.Today.AddMonths(-1)
                Control("入住登记", "Btn_Save").PerformClick()
                ' 102 marked through 标记备注.
                Given.Pick(rooms(1))
                Menu("标记备注")
                Control("标记备注", "标记状态").PerformClick()
                Assert.Equal("取消标记", Control("标记备注", "标记状态").Text)

                OO_00oOO.Forms("Top").Controls("Btn_日常管理").PerformClick()
                Dim flags As Func(Of Integer, String) = Function(id)
                                                            Dim r As DataRow = OO_00oOO.DataTables("fangwuTable").Find("ID = " & id)
                                                            Return String.Join(",", {"rentalState", "chargeState", "IsHouston", "contractStatus", "flagState"}.Where(Function(c) CBool(If(r(c), False))))
                                                        End Function
                ' 101: 物业费 never charged, 租金's charge not posted yet.
                Assert.Equal("rentalState,chargeState,IsHouston", flags(rooms(0)))
                Assert.Equal("flagState", flags(rooms(1)))
                Assert.Equal("rentalState,contractStatus", flags(more(0)))
                Assert.Equal({"101:Houston", "102:wz_bj", "103:dq"}, Listed())
                CloseProject()
            End Sub)
    End Sub
End Class
