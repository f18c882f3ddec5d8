''' <summary>Issue 15's walk: one project opened once, the whole life of a tenancy through the forms, in order.</summary>
Public Class WalkTests

    ''' <summary>
    ''' The same late-bound lookup of a named control on a named form as in the other test classes.
    ''' </summary>
    Private Shared Function Control(form As String, name As String) As Object
        Return OO_00oOO.Forms(form).Controls(name)
    End Function

    <Fact>
    Public Sub AWholeTenancyFromSetUpToCheckOutAndTheIdleLock()
        Run(Sub()
                Dim folder As String = OpenProject()
                ' The Top form holds the buttons that open each work area; it is reused throughout
                ' the walk.
                Dim top As WinForm.Form = OO_00oOO.Forms("Top")

                ' Set-up: a building, two floors, rooms; fees on the building's fee page.
                Dim b As Integer = Given.Building("A栋", 2)
                ' The floors are the fangwuTable rows whose fuID is the building, sorted by ID, so
                ' floors(0) is the first floor. The first ID Rooms returns, room 101, is the room
                ' followed through the walk.
                Dim floors As Integer() = OO_00oOO.DataTables("fangwuTable").Select("fuID = " & b, "ID").Select(Function(r) CInt(r("ID"))).ToArray()
                Dim room As Integer = Given.Rooms(b, floors(0), 50, "单间", "101", "102")(0)
                Given.Rooms(b, floors(1), 30, "单间", "201")
                Dim settings As WinForm.Form = OO_00oOO.Forms("基础设置")
                settings.Controls("TabControl1").SelectedIndex = settings.Controls("TabControl1").TabPages.IndexOfKey("费用管理")
                Dim master As Table = OO_00oOO.Tables("基础设置_FreeTable")
                For Each fee As Object() In {New Object() {"租金", 1000}, New Object() {"物业费", 2}, New Object() {"水费", 2}, New Object() {"押金", 500}}
                    ' A Yes answer is set before each add-fee click. The added master row is then
                    ' found as the one with lfID 0 and no name yet, and is filled in.
                    Answer(DialogResult.Yes)
                    settings.Controls("新增费用").PerformClick()
                    master.Position = master.FindRow("lfID = 0 And freeName Is Null")
                    master.Current("freeName") = fee(0)
                    master.Current("Price") = fee(1)
                    master.Current("OKfree") = True
                Next
                ' Twelve enabled rows with a non-zero lfID is four fees times the three rooms set
                ' up above.
                Assert.Equal(12, OO_00oOO.DataTables("CostSetting").Select("lfID <> 0 And OKfree = True").Count)
                settings.Close()

                ' Booking 101 from 订房管理 (日常管理's building), then checking 张三 in two months ago.
                top.Controls("Btn_日常管理").PerformClick()
                ' Once the building and tree node 1 are chosen, the operation button is expected
                ' to bring up 订房管理, whose booking button is clicked next.
                Control("日常管理", "fwLouFang").Value = "A栋"
                Control("日常管理", "TreeView1").SelectedNode = Control("日常管理", "TreeView1").Nodes(1)
                Control("日常管理", "操作按钮").PerformClick()
                Control("订房管理", "订房").PerformClick()
                Control("订房登记", "客户名称").Value = "张三"
                Control("订房登记", "联系电话").Value = "13800000000"
                Control("订房登记", "订金").Value = 300
                Control("订房登记", "DropBox1").OpenDropDown()
                Dim rooms As WinForm.TreeView = Control("订房选择房间", "TreeView1")
                ' The room is picked as the first node three levels down the picker tree; the
                ' contract lookup below expects it to be room 101.
                rooms.SelectedNode = rooms.Nodes(0).Nodes(0).Nodes(0)
                Answer(DialogResult.Yes)
                Control("订房登记", "确定").PerformClick()
                Assert.Equal("保存成功!", Messages.Last())
                ' The contract row is found by room ID and kept. Later status and deposit checks
                ' read its current values.
                Dim contract As DataRow = OO_00oOO.DataTables("RentManagement").Find("roomID = " & room)
                Assert.Equal("预订", contract("ContractStatus"))
                Given.Pick(room)
                Given.Menu("出租管理", "入住登记")
                ' Checking in two months back, with move-out ten months ahead, must turn the
                ' booking's status into 在租.
                Control("入住登记", "CheckInDate").Value = Date.Today.AddMonths(-2)
                Control("入住登记", "outDay").Value = Date.Today.AddMonths(10)
                Control("入住登记", "Btn_Save").PerformClick()
                Assert.Equal("张三   入住登记成功!", Messages.Last())
                Assert.Equal("在租", contract("ContractStatus"))

                ' Meter readings in 批量抄表 (from 水电管理): last month's base, this month's reading.
                top.Controls("Btn_水电管理").PerformClick()
                ' Two batch readings are saved: 100 dated last month as the base, and 130 dated
                ' today. Ordered by addDate they read back as 100 then 130, a use of 30.
                For Each reading As Object() In {New Object() {Date.Today.AddMonths(-1), 100}, New Object() {Date.Today, 130}}
                    Control("水电管理", "批量抄表").PerformClick()
                    Control("批量抄表", "cbloufang").Value = "A栋"
                    Control("批量抄表", "btn_sx").PerformClick()
                    Dim batch As Table = OO_00oOO.Tables("批量抄表_chaobiaoTable")
                    Given.EditCell(batch, 0, "riqi", reading(0))
                    Given.EditCell(batch, 0, "dushu", reading(1))
                    Answer(DialogResult.Yes)
                    Control("批量抄表", "btn_save").PerformClick()
                    Assert.Equal("抄表成功!", Messages.Last())
                Next
                Assert.Equal({100.0, 130.0}, OO_00oOO.DataTables("yibiao").Select("roomID = " & room, "addDate").Select(Function(r) CDbl(r("dushu"))))

                ' A posted charge (租金, 物业费 on 50 ㎡ and the 30 of 水费; the booking's 订金 took serial 0000001), then a refund of 200.
                Given.Pick(room)
                Given.Menu("收费记账")
                Control("记账-收费", "收费免审").Checked = True
                Given.Charge(room, "0000002", "租金", 1, "物业费", 1, "水费", 30)
                Assert.Equal("收费成功!", Messages.Last())
                Assert.Equal(1160.0, CDbl(OO_00oOO.DataTables("Waterfee").Find("Serial = '0000002'")("Receivable")))
                Given.Menu("退费记账")
                Control("记账-退费", "增加").PerformClick()
                Given.EditCell(OO_00oOO.Tables("记账-退费_tfTable"), 0, "freeName", "租金")
                Given.EditCell(OO_00oOO.Tables("记账-退费_tfTable"), 0, "xiaoji", 200)
                ' (010 sums the lines as a cell's edit starts: the note's edit counts the amount typed before it.)
                Given.EditCell(OO_00oOO.Tables("记账-退费_tfTable"), 0, "beizhu", "多收")
                ' The refund is expected to post as serial 0000003, with paid at -200.
                Control("记账-退费", "退费").PerformClick()
                Assert.Equal("退费成功!", Messages.Last())
                Assert.Equal(-200.0, CDbl(OO_00oOO.DataTables("Waterfee").Find("Serial = '0000003'")("paid")))

                ' The deposit taken, posted and returned.
                Given.Pick(room)
                Given.Menu("押金管理")
                ' The deposit is taken under serial 0000004. With 进账 checked and a Yes answer set,
                ' returning it must leave the contract's yajin as 已退押金.
                Given.EditCell(OO_00oOO.Tables("押金管理_Table1"), 0, "Serial", "0000004")
                Control("押金管理", "收取").PerformClick()
                Assert.Equal("收取押金成功!", Messages.Last())
                Control("押金管理", "进账").Checked = True
                Answer(DialogResult.Yes)
                Control("押金管理", "退押金").PerformClick()
                Assert.Equal("退还押金成功!", Messages.Last())
                Assert.Equal("已退押金", contract("yajin"))

                ' Keys: a traditional key issued to 张三 through 门匙管理.
                top.Controls("Btn_门匙管理").PerformClick()
                ' The key form's drop-down opens the tenant-room picker, and its first leaf is
                ' chosen. The issued traditional key must carry this contract's ID.
                Control("门匙管理", "发放门匙").PerformClick()
                Control("发放门匙", "DropBox1").OpenDropDown()
                Dim tenants As WinForm.TreeView = Control("选租客房间", "TreeView1")
                tenants.SelectedNode = tenants.Nodes(0).Nodes(0).Nodes(0)
                Control("发放门匙", "btn_cf").PerformClick()
                Answer(DialogResult.Yes)
                Control("发放门匙", "确定").PerformClick()
                Assert.Equal("发放成功!", Messages.Last())
                Assert.Equal(CInt(contract("ID")), CInt(OO_00oOO.DataTables("门匙管理").Find("门匙类型 = '传统钥匙'")("合同ID")))

                ' Every report: 财务中心's tabs, 收费统计, 待办提醒, 水电管理 (opened anew: it lists the years read as it opens) and its analysis, 家具统计.
                top.Controls("Btn_财务中心").PerformClick()
                ' Tabs 0 to 6 are selected in turn so that each tab's report is loaded.
                For i As Integer = 0 To 6
                    Control("财务中心", "TabControl1").SelectedIndex = i
                Next
                ' The by-serial list holds 0000001, 0000002, 0000004 and 0000005, but not the
                ' refund 0000003.
                Assert.Equal({"0000001", "0000002", "0000004", "0000005"}, OO_00oOO.Tables("财务中心_Table_按流水").Rows.Select(Function(r) CStr(r("流水号"))))
                ' 审核进账 shows the main table Waterfee (its unposted charges); closed, 财务中心 gives it back its filter.
                Control("财务中心", "TabControl1").SelectedIndex = 0
                OO_00oOO.Forms("财务中心").Close()
                Dim charges As Table = OO_00oOO.Tables("Waterfee")
                charges.Position = charges.FindRow("Serial = '0000002'")
                ' After the form closes, the charge row must show paid 1160, its full receivable.
                Assert.Equal(1160.0, CDbl(charges.Current("paid")))
                top.Controls("Btn_收费统计").PerformClick()
                ' 1960 equals the 300 booking deposit plus the 1160 charge plus the 500 deposit.
                Assert.Equal("已进账收入总计 : 1960 元", Control("收费统计", "TopicBar1").Pages("今日收费统计").Links(0).Text)
                top.Controls("Btn_待办提醒").PerformClick()
                ' Exactly one room, 101, is expected to count as rented.
                Assert.Equal(1.0, CDbl(OO_00oOO.Tables("待办提醒_Tab_待办提醒").Rows.First(Function(r) CStr(r("提醒项目")) = "已出租房间数量 :")("数量")))
                OO_00oOO.Forms("水电管理").Close()
                top.Controls("Btn_水电管理").PerformClick()
                ' The meter summary has one column per month number, so row 101 holds 130 under
                ' today's month. The analysis chart's Y values are indexed by month in the same
                ' way.
                Control("水电管理", "comb_xnf").Value = CStr(Date.Today.Year)
                Control("水电管理", "btn_cx").PerformClick()
                Dim meters As Table = OO_00oOO.Tables("水电管理_抄表统计")
                Assert.Equal(130.0, CDbl(meters.Rows(meters.FindRow("fwName = '101'"))(CStr(Date.Today.Month))))
                meters.Position = meters.FindRow("fwName = '101'")
                OO_00oOO.Forms("水电管理").Strips("抄表管理").Items("水电分析").PerformClick()
                Control("单房水电分析", "Button1").PerformClick()
                Assert.Equal(130.0, CDbl(DirectCast(Control("单房水电分析", "Chart1"), WinForm.Chart).SeriesList.First().Y(Date.Today.Month)))
                top.Controls("Btn_家具统计").PerformClick()
                Assert.True(OO_00oOO.Forms("家具统计").Opened)

                ' The charge's receipt (picked in 费用查询, printed from 收费详情) and the contract, printed.
                Given.Pick(room)
                ' The receipt is picked by serial in the fee query and printed, then the contract
                ' is printed. Every file in the Print folder is joined so both outputs can be
                ' checked.
                Control("日常管理", "查费用").PerformClick()
                Control("费用查询", "统计").Value = "合计所有"
                OO_00oOO.Tables("费用查询_freeTable").Position = OO_00oOO.Tables("费用查询_freeTable").FindRow("Serial = '0000002'")
                Control("费用查询", "收费详情").PerformClick()
                Control("收费详情", "Button1").PerformClick()
                Control("普通票据", "打印").PerformClick()
                Given.Menu("出租管理", "合同打印")
                Control("合同打印", "打印").PerformClick()
                Dim printed As String = String.Join("", IO.Directory.GetFiles(IO.Path.Combine(folder, "Print")).Select(Function(p) IO.File.ReadAllText(p)))
                Assert.Contains("流水号: 0000002", printed)
                Assert.Contains("租户: 张三", printed)
                ' The contract lines are joined by a bare line feed, so the rent, deposit and
                ' property-fee lines must appear in this order.
                Assert.Contains("租金: 1000 元/月" & vbLf & "押金: 500" & vbLf & "物业费: 2" & vbLf, printed)

                ' Check-out, normal: the deposit is back, so the room is freed.
                Given.Pick(room)
                Given.Menu("出租管理", "退房管理")
                Control("退房登记", "DateTimePicker1").Value = Date.Today
                ' A normal check-out, after the deposit has been returned, frees the room: the
                ' contract reads 退房 and the room's rentalState is False.
                Control("退房登记", "退房方式").Checked = True
                Answer(DialogResult.Yes)
                Control("退房登记", "确认").PerformClick()
                Assert.Equal("退房成功!", Messages.Last())
                Assert.Equal("退房", contract("ContractStatus"))
                Assert.False(CBool(OO_00oOO.DataTables("fangwuTable").Find("ID = " & room)("rentalState")))
                ' After the status check, all three rooms are expected to show the wz image key.
                Control("日常管理", "Btn_状态检查").PerformClick()
                Assert.Equal({"101:wz", "102:wz", "201:wz"}, DirectCast(Control("日常管理", "fwLvw"), WinForm.ListView).Rows.Select(Function(r) r.Text & ":" & r.ImageKey))

                ' The idle lock, set to a minute, closes the screen.
                OO_00oOO.ConfigBar.Items("锁屏管理").PerformClick()
                Control("锁屏管理", "ComboBox1").Value = "1 分钟"
                Control("锁屏管理", "确定").PerformClick()
                ' With one minute set, input that is 61000 ms old is past the limit. The lock
                ' screen is awaited, and 日常管理 must have been closed.
                Host.LastInputTick = Environment.TickCount - 61000
                WaitFor(Function() OO_00oOO.Forms("锁屏界面").Opened)
                Assert.True(OO_00oOO.Forms("锁屏界面").Opened)
                Assert.False(OO_00oOO.Forms("日常管理").Opened)
                ' The project is closed before the file is read, so the read sees what closing
                ' wrote.
                CloseProject()

                ' All of it is saved.
                Dim saved As New System.Data.DataSet
                saved.ReadXml(IO.Path.Combine(folder, "Source", "Data", "lorvedexData.mdb"), System.Data.XmlReadMode.ReadSchema)
                ' Five Waterfee rows are serials 0000001 to 0000005. The two meter readings and
                ' the one key row must also be in the saved file.
                Assert.Equal(5, saved.Tables("Waterfee").Rows.Count)
                Assert.Equal({"退房"}, saved.Tables("RentManagement").Select("roomID = " & room).Select(Function(r) CStr(r("ContractStatus"))))
                Assert.Equal(2, saved.Tables("yibiao").Rows.Count)
                Assert.Equal(1, saved.Tables("门匙管理").Rows.Count)
            End Sub)
    End Sub
End Class
