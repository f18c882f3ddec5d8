Imports System.Windows.Forms

''' <summary>Charging, refunds, deposits, voiding and receipts, driven through their forms.</summary>
Public Class ChargesTests

    ''' <summary>
    ''' Returns the control as Object, so callers reach members such as PerformClick, Checked, Value
    ''' and Text by late binding rather than by casting; the form is looked up by its name first,
    ''' then the control by its name within it.
    ''' </summary>
    Private Shared Function Control(form As String, name As String) As Object
        Return OO_00oOO.Forms(form).Controls(name)
    End Function

    ''' <summary>Room 101 (50 ㎡) of building A栋 let to 张三 (and the rooms named after it, let to 李四); the
    ''' building's fees, set on 基础设置's fee page as a user does: 租金 (1000 a month), 物业费 (2 a ㎡) and 押金 (500).</summary>
    Private Shared Function RentedRoom(ParamArray others() As String) As Integer
        Dim building As Integer = Given.Building("A栋", 0)
        ' Rooms are created in the order given, with 101 first and then any extra names, and the
        ' method relies on that order: rooms(0) becomes the returned room and Skip(1) yields the
        ' others.
        Dim rooms As Integer() = Given.Rooms(building, Given.Floor(building, "1层"), 50, "住宅", {"101"}.Concat(others).ToArray())
        Dim room As Integer = rooms(0)
        Dim f As WinForm.Form = OO_00oOO.Forms("基础设置")
        ' The fee page is selected by its tab key before any fee is added, so that 新增费用 and the
        ' fee grid below act on the 费用管理 page.
        f.Controls("TabControl1").SelectedIndex = f.Controls("TabControl1").TabPages.IndexOfKey("费用管理")
        Dim master As Table = OO_00oOO.Tables("基础设置_FreeTable")
        ' Each pair holds a fee name and its price, so three fee rows are added, one per pass.
        For Each fee As Object() In {New Object() {"租金", 1000}, New Object() {"物业费", 2}, New Object() {"押金", 500}}
            ' The Yes answer is set before the click, not after it, so it is ready for any prompt
            ' the click raises.
            Answer(DialogResult.Yes)
            f.Controls("新增费用").PerformClick()
            ' The new fee is found as the building-wide row (lfID = 0) that has no name yet. Each
            ' pass names its row, so the next pass's search lands on the row its own click added.
            master.Position = master.FindRow("lfID = 0 And freeName Is Null")
            master.Current("freeName") = fee(0)
            master.Current("Price") = fee(1)
            ' OKfree is set last, after the name and price are in place.
            master.Current("OKfree") = True
        Next
        ' Only 101 gets 张三; every extra room gets 李四, which lets tests tell the rooms apart by
        ' tenant.
        Given.Tenant(room, "张三")
        For Each other As Integer In rooms.Skip(1)
            Given.Tenant(other, "李四")
        Next
        Return room
    End Function

    ''' <summary>A fresh project with the rented room charged one month's 租金 (serial 0000001), picked again.</summary>
    Private Shared Sub OpenCharged()
        OpenProject()
        Dim room As Integer = RentedRoom()
        Given.Charge(room, "0000001", "租金", 1)
        Given.Pick(room)
    End Sub

    ''' <summary>The charges a grid shows, its subtotal rows left out.</summary>
    Private Shared Function Shown(t As Table) As Integer
        ' Grouped grids add subtotal rows, and IsGroup filters them out so the count is one per
        ' charge.
        Return t.Rows.Where(Function(r) Not r.IsGroup).Count()
    End Function

    Private Shared Function Lines(serial As String) As List(Of DataRow)
        ' Lines come back ordered by ID, which is insertion order, so tests can compare them
        ' against an expected sequence.
        Return OO_00oOO.DataTables("ChargeDetails").Select("Serial = '" & serial & "'", "ID")
    End Function

    <Fact>
    Public Sub ChargingARoomWritesOneHeaderAndALinePerPickedFeeUnderOneSerial()
        Run(Sub()
                OpenProject()
                Dim room As Integer = RentedRoom()
                Given.Pick(room)
                Given.Menu("收费记账")
                Dim fees As Table = OO_00oOO.Tables("记账-收费_ChTable")
                ' The fee list offers 租金 and 物业费 but not 押金, which these tests take through 押金管理
                ' instead.
                Assert.Equal({"租金", "物业费"}, fees.Rows.Select(Function(r) CStr(r("freeName"))))
                ' With no fee ticked, 确认 is refused and nothing is written.
                Control("记账-收费", "确认").PerformClick()
                Assert.Equal("没有可收取的费用!", Messages.Last())
                Control("记账-收费", "DropBox1").OpenDropDown()
                ' Moving the remark table to its first row while the drop-down is open is what
                ' fills the box with 默认备注 when it closes.
                OO_00oOO.Tables("收费备注_Table1").Position = 0
                Control("记账-收费", "DropBox1").CloseDropdown()
                Assert.Equal("默认备注", Control("记账-收费", "DropBox1").Text)
                ' Ticking 收费免审 only relabels the button. The box is unticked again so the charge
                ' below goes through the ordinary path.
                Control("记账-收费", "收费免审").Checked = True
                Assert.Equal("确认收费", Control("记账-收费", "确认").Text)
                Control("记账-收费", "收费免审").Checked = False
                Given.ClickCell(fees, 0, "select")
                Control("记账-收费", "流水号").Value = "0000001"
                ' A ticked fee that still has quantity zero is refused, and the Waterfee count of
                ' 0 shows that no header was written.
                Control("记账-收费", "确认").PerformClick()
                Assert.Equal("有数量为零的费用,请检查更正!", Messages.Last())
                Assert.Equal(0, OO_00oOO.DataTables("Waterfee").DataRows.Count)

                ' 租金 at quantity 2 gives 2 × 1000 = 2000. 物业费 at quantity 3 is price × area ×
                ' months, 2 × 50 × 3 = 300, and its remark spells out that product.
                Given.EditCell(fees, 0, "shuliang", 2)
                Given.ClickCell(fees, 1, "select")
                Given.EditCell(fees, 1, "shuliang", 3)
                Assert.Equal(300.0, fees.Rows(1)("xiaoji"))
                Assert.Equal("2 X 50 ㎡ X 3 个月的物业费", fees.Rows(1)("beizhu"))
                Assert.Equal(2300.0, Control("记账-收费", "应收金额").Value)
                ' The receivable is 2000 + 300 = 2300. Entering 100 as 本次余额 lowers the paid amount
                ' to 2300 − 100 = 2200.
                Control("记账-收费", "本次余额").Value = 100
                Assert.Equal(2200.0, Control("记账-收费", "实收金额").Value)
                Control("记账-收费", "dtp_收费日期").Value = Date.Today
                Control("记账-收费", "确认").PerformClick()
                Assert.Equal("记账成功!", Messages.Last())

                ' A single header carries receivable 2300, paid 2200 and arrears 100. The arrears
                ' also become a third line named 欠款 after the two fee lines.
                Dim header As DataRow = OO_00oOO.DataTables("Waterfee").Find("Serial = '0000001'")
                Assert.Equal(1, OO_00oOO.DataTables("Waterfee").DataRows.Count)
                Assert.Equal({2300.0, 2200.0, 100.0}, {header("Receivable"), header("paid"), header("Arrears")})
                Assert.Equal(room, header("roomID"))
                Assert.Equal({"租金:2000", "物业费:300", "欠款:100"}, Lines("0000001").Select(Function(r) r("freeName") & ":" & r("xiaoji")))
                ' No pending changes on ChargeDetails means the lines were saved, not just added.
                Assert.False(OO_00oOO.DataTables("ChargeDetails").HasChanges)
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub ARefundWritesANegativeHeaderAndLinesTotalledFromTheRefundLines()
        Run(Sub()
                OpenCharged()
                Given.Menu("退费记账")
                Dim refund As Table = OO_00oOO.Tables("记账-退费_tfTable")
                ' Each 增加 adds a blank refund row, and its name and amount are then typed in.
                Control("记账-退费", "增加").PerformClick()
                Given.EditCell(refund, 0, "freeName", "租金")
                Given.EditCell(refund, 0, "xiaoji", 200)
                Control("记账-退费", "增加").PerformClick()
                Given.EditCell(refund, 1, "freeName", "物业费")
                Given.EditCell(refund, 1, "xiaoji", 50)
                Given.EditCell(refund, 1, "beizhu", "多收")
                ' The total row sums the refund lines (200 + 50 = 250) into both receivable and
                ' paid. It also takes the next serial, 0000002, after the charge made by
                ' OpenCharged.
                Dim total As Row = OO_00oOO.Tables("记账-退费_tfzongjiTab").Current
                Assert.Equal({250.0, 250.0}, {total("Receivable"), total("paid")})
                Assert.Equal("0000002", total("Serial"))
                ' Refund amounts are entered as positives but stored as negatives: the header
                ' holds −250 and the lines −200 and −50, marked with opType 退费.
                Control("记账-退费", "退费").PerformClick()
                Assert.Equal("退费成功!", Messages.Last())

                Dim header As DataRow = OO_00oOO.DataTables("Waterfee").Find("Serial = '0000002'")
                Assert.Equal({-250.0, -250.0}, {header("Receivable"), header("paid")})
                Assert.Equal("退费", header("opType"))
                Assert.Equal({"租金:-200", "物业费:-50"}, Lines("0000002").Select(Function(r) r("freeName") & ":" & r("xiaoji")))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub ADepositIsTakenForARentedRoomOnlyAndRefundedIntoReversedRows()
        Run(Sub()
                OpenProject()
                Dim room As Integer = RentedRoom()
                Dim building As Integer = CInt(OO_00oOO.DataTables("fangwuTable").Find("ID = " & room)("louID"))
                ' The second room sits in the same building and on the same floor (louID and fuID
                ' read from 101) but has no tenant.
                Dim free As Integer = Given.Rooms(building, CInt(OO_00oOO.DataTables("fangwuTable").Find("ID = " & room)("fuID")), 30, "住宅", "102")(0)
                Given.Pick(free)
                Given.Menu("押金管理")
                ' Opening 押金管理 for an un-let room is refused with a message, and the form stays
                ' closed.
                Assert.Equal("请先出租,再收取租户的押金", Messages.Last())
                Assert.False(OO_00oOO.Forms("押金管理").Opened)

                Given.Pick(room)
                Given.Menu("押金管理")
                Dim deposit As Table = OO_00oOO.Tables("押金管理_Table1")
                ' The serial is typed into the grid before 收取, and the deposit charge is recorded
                ' under it.
                Given.EditCell(deposit, 0, "Serial", "0000001")
                Control("押金管理", "收取").PerformClick()
                Assert.Equal("收取押金成功!", Messages.Last())
                ' Taking the deposit marks the current contract 已收押金.
                Assert.Equal("已收押金", OO_00oOO.Tables("RentManagement").Current("yajin"))
                Answer(DialogResult.Yes)
                Control("押金管理", "退押金").PerformClick()
                Assert.Equal("退还押金成功!", Messages.Last())

                ' Collection and refund each add a Waterfee row with ChargeType 押金, paid +500 then
                ' −500. The detail lines mirror them, and the contract ends up marked 已退押金.
                Dim rows As List(Of DataRow) = OO_00oOO.DataTables("Waterfee").Select("ChargeType = '押金'", "ID")
                Assert.Equal({"收费:500", "退费:-500"}, rows.Select(Function(r) r("opType") & ":" & r("paid")))
                Assert.Equal({"500", "-500"}, OO_00oOO.DataTables("ChargeDetails").Select("freeType = '押金'", "ID").Select(Function(r) CStr(r("xiaoji"))))
                Assert.Equal("已退押金", OO_00oOO.DataTables("RentManagement").Find("roomID = " & room)("yajin"))
                ' Deleting the voided deposit clears and saves its contract's mark; the rows added after keep unique IDs.
                Control("日常管理", "查费用").PerformClick()
                Dim charges As Table = OO_00oOO.Tables("费用查询_freeTable")
                ' 0000001 is the deposit charge here, since no other charge was made under that
                ' serial.
                charges.Position = charges.FindRow("Serial = '0000001'")
                Control("费用查询", "收费详情").PerformClick()
                Answer(DialogResult.Yes)
                Control("收费详情", "作废").PerformClick()
                Control("费用查询", "统计").Value = "回收站"
                ' In the recycle view the voided deposit is the only row, so position 0 selects
                ' it.
                charges.Position = 0
                Answer(DialogResult.Yes)
                Control("费用查询", "删除作废").PerformClick()
                Assert.Null(OO_00oOO.DataTables("RentManagement").Find("roomID = " & room)("yajin"))
                Assert.False(OO_00oOO.DataTables("RentManagement").HasChanges)
                ' After the deletion, another deposit, a rent charge, a deposit refund and a rent
                ' refund each add rows to Waterfee and ChargeDetails. These are the rows whose IDs
                ' are checked below.
                Control("押金管理", "收取").PerformClick()
                Given.Charge(room, "0000009", "租金", 1)
                Answer(DialogResult.Yes)
                Control("押金管理", "退押金").PerformClick()
                Given.Menu("退费记账")
                Control("记账-退费", "增加").PerformClick()
                Given.EditCell(OO_00oOO.Tables("记账-退费_tfTable"), 0, "freeName", "租金")
                Given.EditCell(OO_00oOO.Tables("记账-退费_tfTable"), 0, "xiaoji", 100)
                Control("记账-退费", "退费").PerformClick()
                For Each t As String In {"Waterfee", "ChargeDetails"}
                    ' An empty filter selects every row of the table, and comparing the count with
                    ' the distinct count fails on any repeated ID.
                    Dim ids As List(Of Object) = OO_00oOO.DataTables(t).Select("").Select(Function(r) r("ID")).ToList()
                    Assert.Equal(ids.Count, ids.Distinct().Count())
                Next
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub AVoidedChargeIsRestoredAndOnceDeletedLeavesTheRecycleView()
        Run(Sub()
                OpenCharged()
                Control("日常管理", "查费用").PerformClick()
                Dim charges As Table = OO_00oOO.Tables("费用查询_freeTable")
                ' 合计所有 lists every charge, which is the single one made by OpenCharged.
                Control("费用查询", "统计").Value = "合计所有"
                Assert.Equal(1, Shown(charges))
                Control("费用查询", "收费详情").PerformClick()
                Answer(DialogResult.Yes)
                ' Voiding relabels the button 恢复费用 and sets 作废 on every detail line of the serial,
                ' so Distinct yields just that one state.
                Control("收费详情", "作废").PerformClick()
                Assert.Equal("恢复费用", Control("收费详情", "作废").Text)
                Assert.Equal({"作废"}, Lines("0000001").Select(Function(r) CStr(r("State"))).Distinct())

                Control("费用查询", "统计").Value = "回收站"
                ' The voided charge shows in the recycle view, where 删除作废 becomes visible.
                Assert.Equal(1, Shown(charges))
                Assert.True(Control("费用查询", "删除作废").Visible)
                Answer(DialogResult.Yes)
                ' The same button now restores the charge, setting the header back to 正常.
                Control("收费详情", "作废").PerformClick()
                Assert.Equal("正常", OO_00oOO.DataTables("Waterfee").Find("Serial = '0000001'")("State"))
                ' Switching the view away and back makes the grid reload. After the restore, the
                ' recycle view is empty.
                Control("费用查询", "统计").Value = "合计所有"
                Control("费用查询", "统计").Value = "回收站"
                Assert.Equal(0, Shown(charges))

                ' Here the charge is voided again, the view refreshed and the charge deleted. The
                ' recycle view then stays empty and the Waterfee header is gone.
                Answer(DialogResult.Yes)
                Control("收费详情", "作废").PerformClick()
                Control("费用查询", "统计").Value = "合计所有"
                Control("费用查询", "统计").Value = "回收站"
                charges.Position = 0
                Answer(DialogResult.Yes)
                Control("费用查询", "删除作废").PerformClick()
                Control("费用查询", "统计").Value = "合计所有"
                Control("费用查询", "统计").Value = "回收站"
                Assert.Equal(0, Shown(charges))
                Assert.Null(OO_00oOO.DataTables("Waterfee").Find("Serial = '0000001'"))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub APrintedReceiptHoldsTheChargesSerialRoomLinesAndTotal()
        Run(Sub()
                ' OpenProject returns the project folder, and the receipt is written to its Print
                ' subfolder. Single fails unless exactly one file is there.
                Dim folder As String = OpenProject()
                Dim room As Integer = RentedRoom()
                ' Rent is charged for 2 months and 物业费 for 3, so the receipt shows 2 × 1000 = 2000
                ' and 3 at price 2 = 300.
                Given.Charge(room, "0000001", "租金", 2, "物业费", 3)
                Control("房间管理", "收费详情").PerformClick()
                Control("收费详情", "Button1").PerformClick()
                Assert.Equal({"租金", "物业费"}, OO_00oOO.Tables("普通票据_Table1").Rows.Select(Function(r) CStr(r("freeName"))))
                Control("普通票据", "打印").PerformClick()
                Dim printed As String = IO.File.ReadAllText(IO.Directory.GetFiles(IO.Path.Combine(folder, "Print")).Single())
                Assert.Contains("流水号: 0000001", printed)
                Assert.Contains("房间名称: 101", printed)
                ' The receipt lines are tab-separated in the order name, price, quantity,
                ' subtotal. The 物业费 line shows price 2 and quantity 3 beside 300, with the 50 ㎡
                ' area not printed as a column.
                Assert.Matches("租金\t1000\t2\t2000", printed)
                Assert.Matches("物业费\t2\t3\t300", printed)
                ' The printed total is 2000 + 300 = 2300.
                Assert.Contains("应收金额: 2300", printed)
                ' The bill (收费详情's 记账-水费账单): the room's first serial and the charge's lines.
                Control("收费详情", "记账-水费账单").PerformClick()
                Assert.Equal("NO . 0000001", Control("记账-水费账单", "NO").Text)
                Assert.Equal({"租金", "物业费"}, OO_00oOO.Tables("记账-水费账单_Table1").Rows.Select(Function(r) CStr(r("freeName"))))
                CloseProject()
            End Sub)
    End Sub
    <Fact>
    Public Sub AChargesPaymentIsEditedUntilItIsPostedWithItsLinesFromItsDetails()
        Run(Sub()
                OpenCharged()
                ' A new charge starts unposted, with Houston false.
                Assert.False(CBool(OO_00oOO.DataTables("Waterfee").Find("Serial = '0000001'")("Houston")))
                ' 收费详情 posts the charge and its lines after asking, and locks the payment fields.
                Control("日常管理", "查费用").PerformClick()
                Control("费用查询", "收费详情").PerformClick()
                Answer(DialogResult.Yes)
                ' Until posted, only paid, payDate and payment are edited; the arrears follow paid.
                Dim header As Table = OO_00oOO.Tables("收费详情_sfzongjiTab")
                Dim row As Integer = header.FindRow("Serial = '0000001'")
                ' Edits to Receivable are ignored, leaving 1000. Paid accepts 800, and the arrears
                ' follow as 1000 − 800 = 200.
                Given.EditCell(header, row, "Receivable", 5000)
                Given.EditCell(header, row, "paid", 800)
                Assert.Equal({1000.0, 800.0, 200.0}, {header.Rows(row)("Receivable"), header.Rows(row)("paid"), header.Rows(row)("Arrears")})
                Control("收费详情", "进账").PerformClick()
                ' The last message is the confirmation prompt that 进账 raises before it posts.
                Assert.Equal("您确认该收费进账吗?" & vbCrLf & "确认进账后,该费用将不可修改!", Messages.Last())
                ' Once posted, the paid field refuses the edit and keeps 800. The header and every
                ' line carry Houston true, the amount box is disabled and the button reads 已进账.
                Given.EditCell(header, row, "paid", 1000)
                Assert.Equal(800.0, header.Rows(row)("paid"))
                Assert.True(CBool(OO_00oOO.DataTables("Waterfee").Find("Serial = '0000001'")("Houston")))
                Assert.All(Lines("0000001"), Sub(r) Assert.True(CBool(r("Houston"))))
                Assert.False(Control("收费详情", "实收金额").Enabled)
                Assert.Equal("已进账", Control("收费详情", "进账").Text)
                CloseProject()
            End Sub)
    End Sub
    <Fact>
    Public Sub TheRentSheetsConfirmedRoomsAreChargedRowByRowAndTheReviewPostsTheUnpostedCharges()
        Run(Sub()
                OpenProject()
                Dim room As Integer = RentedRoom("102")
                ' 102 is looked up by name because RentedRoom returns only 101's ID.
                Dim other As Integer = CInt(OO_00oOO.DataTables("fangwuTable").Find("fwName = '102'")("ID"))
                ' 103, ticked as rented in the main table with no contract, is left off the sheet.
                Dim r101 As DataRow = OO_00oOO.DataTables("fangwuTable").Find("ID = " & room)
                Given.Rooms(r101("louID"), r101("fuID"), 50, "住宅", "103")
                ' This sets rentalState on the fangwuTable's current row, which is expected to be
                ' 103 after Given.Rooms added it.
                OO_00oOO.Tables("fangwuTable").Current("rentalState") = True
                OO_00oOO.Forms("Top").Controls("Btn_批量收房租").PerformClick()
                Control("批量收房租", "Comb_lf").Value = "A栋"
                Dim sheet As Table = OO_00oOO.Tables("批量收房租_Table1")
                ' The sheet names its rent column after the fee's senID, read from the
                ' building-wide (lfID = 0) 租金 row in CostSetting.
                Dim rent As String = CStr(OO_00oOO.DataTables("CostSetting").Find("freeName = '租金' And lfID = 0")("senID"))
                ' Serials are handed out down the sheet, 0000001 for 101 and 0000002 for 102, each
                ' row with the 1000 rent.
                Assert.Equal({"101:张三:1000:0000001", "102:李四:1000:0000002"}, sheet.Rows.Select(Function(r) r("房间名称") & ":" & r("租户名称") & ":" & r(rent) & ":" & r("流水号")))

                ' 查找记录 picks the first row's room; 全部确认 ticks the rows and opens its charge.
                sheet.Position = 0
                Control("批量收房租", "查找记录").PerformClick()
                Control("批量收房租", "收费确认").Checked = True
                Assert.All(sheet.Rows, Sub(r) Assert.True(CBool(r("收费确认"))))
                ' The check expects the room's two fees on the confirm form and charges only 租金 at
                ' quantity 1. It then finds the header by the serial the form showed, with the
                ' room and receivable 1000, and a single rent line for that room.
                Dim chargeShown = Sub(charged As Integer)
                                      Dim fees As Table = OO_00oOO.Tables("批量记账确认_ChTable")
                                      Assert.Equal({"租金:" & charged, "物业费:" & charged}, fees.Rows.Select(Function(r) r("freeName") & ":" & r("roomID")))
                                      Given.ClickCell(fees, 0, "select")
                                      Given.EditCell(fees, 0, "shuliang", 1)
                                      Dim serial As String = Control("批量记账确认", "流水号").Text
                                      Control("批量记账确认", "确认").PerformClick()
                                      Assert.Equal("记账成功!", Messages.Last())
                                      Dim header As DataRow = OO_00oOO.DataTables("Waterfee").Find("Serial = '" & serial & "'")
                                      Assert.Equal({charged, 1000.0}, {header("roomID"), header("Receivable")})
                                      Assert.Equal({"租金:1000:" & charged}, Lines(serial).Select(Function(r) r("freeName") & ":" & r("xiaoji") & ":" & r("roomID")))
                                  End Sub
                ' No late fee is set for the room: 滞纳金 is refused and flips back.
                Control("批量记账确认", "滞纳金").Checked = True
                Assert.Equal("未设置滞纳金费用项目 , 请到基础设置中设置!", Messages.Last())
                ' The refused tick is undone, so the box reads unchecked again.
                Assert.False(Control("批量记账确认", "滞纳金").Checked)
                chargeShown(room)
                ' 确认 closes the form; 全部确认 (unticked and ticked again) opens it, 切换房间 goes on to the next row's room.
                Control("批量收房租", "收费确认").Checked = False
                Control("批量收房租", "收费确认").Checked = True
                Control("批量记账确认", "切换房间").PerformClick()
                chargeShown(other)
                ' With both listed rooms charged, the month's query leaves the sheet empty.
                Control("批量收房租", "btn_本月查询").PerformClick()
                Assert.Equal(0, sheet.Rows.Count)

                ' 批量审查打单 (Top) lists the unposted charges; 全部进账 posts them with their lines.
                OO_00oOO.Forms("Top").Controls("Btn_批量审查打单").PerformClick()
                Dim review As Table = OO_00oOO.Tables("批量审查打单_Table_shenhe")
                ' The review lists both unposted charges in serial order.
                Assert.Equal({"0000001", "0000002"}, review.Rows.Select(Function(r) CStr(r("Serial"))))
                Answer(DialogResult.Yes)
                Control("批量审查打单", "进账").PerformClick()
                ' Posting saves Waterfee and sets Houston on every listed header and on the lines
                ' of both serials.
                Assert.False(OO_00oOO.DataTables("Waterfee").HasChanges)
                Assert.All(review.Rows, Sub(r) Assert.True(CBool(r("Houston"))))
                Assert.All(Lines("0000001").Concat(Lines("0000002")), Sub(r) Assert.True(CBool(r("Houston"))))
                ' A second 进账 finds nothing left to post and says so.
                Control("批量审查打单", "进账").PerformClick()
                Assert.Equal("没有需要审核的费用", Messages.Last())
                ' 财务中心's 按流水 counts them.
                OO_00oOO.Forms("Top").Controls("Btn_财务中心").PerformClick()
                ' The fifth tab index is selected to reach the 按流水 table.
                Control("财务中心", "TabControl1").SelectedIndex = 5
                Assert.Equal({"0000001", "0000002"}, OO_00oOO.Tables("财务中心_Table_按流水").Rows.Select(Function(r) CStr(r("流水号"))))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub ChargeDetailsActsOnTheChargePickedAmongTheRoomsOwn()
        Run(Sub()
                OpenProject()
                Dim room As Integer = RentedRoom("102")
                Given.Charge(room, "0000001", "租金", 1)
                Given.Charge(CInt(OO_00oOO.DataTables("fangwuTable").Find("fwName = '102'")("ID")), "0000002", "物业费", 1)
                Given.Pick(room)
                Control("日常管理", "查费用").PerformClick()
                Dim charges As Table = OO_00oOO.Tables("费用查询_freeTable")
                ' Only the picked room's charge is listed; 102's charge under 0000002 does not
                ' appear.
                Assert.Equal({"0000001"}, charges.Rows.Select(Function(r) CStr(r("Serial"))))
                ' Clicking a cell makes that charge the current row, and 收费详情 then opens on it,
                ' showing its paid amount of 1000.
                Given.ClickCell(charges, 0, "Serial")
                Control("费用查询", "收费详情").PerformClick()
                Assert.Equal(1000.0, CDbl(Control("收费详情", "实收金额").Value))
                Answer(DialogResult.Yes)
                Control("收费详情", "进账").PerformClick()
                ' Only the charge acted on is posted, while 0000002 stays unposted.
                Assert.Equal({True, False}, {"0000001", "0000002"}.Select(Function(s) CBool(OO_00oOO.DataTables("Waterfee").Find("Serial = '" & s & "'")("Houston"))))
                ' With 批量审查打单 listing the unposted 0000002, 收费详情 opened again shows and acts on 0000001.
                OO_00oOO.Forms("Top").Controls("Btn_批量审查打单").PerformClick()
                ' Closing and reopening 收费详情 while the review lists 0000002 checks that the form
                ' still takes the charge picked in 费用查询, with the current Waterfee row on 0000001.
                OO_00oOO.Forms("收费详情").Close()
                Control("费用查询", "收费详情").PerformClick()
                Assert.Equal(1000.0, CDbl(Control("收费详情", "实收金额").Value))
                Assert.Equal("0000001", OO_00oOO.Tables("Waterfee").Current("Serial"))
                Assert.Contains("0000002", OO_00oOO.Tables("批量审查打单_Table_shenhe").Rows.Select(Function(r) CStr(r("Serial"))))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub AnExtraFeeLineIsChargedUnderTheCurrentChargesSerial()
        Run(Sub()
                OpenCharged()
                Control("房间管理", "收费详情").PerformClick()
                Control("收费详情", "临时收费").PerformClick()
                Control("临时收费", "添加一行").PerformClick()
                Dim extra As Table = OO_00oOO.Tables("临时收费_ChTable")
                Control("临时收费", "添加一行").PerformClick()
                ' Each entry holds the grid row index, name, price and quantity.
                For Each line As Object() In {New Object() {0, "清洁费", 35, 2}, New Object() {1, "维修费", 120, 1}}
                    Given.EditCell(extra, line(0), "freeName", line(1))
                    Given.EditCell(extra, line(0), "Price", line(2))
                    Given.EditCell(extra, line(0), "shuliang", line(3))
                Next
                ' The totals are 35 × 2 = 70 plus 120 × 1 = 120, giving 190 both receivable and
                ' paid.
                Assert.Equal({190.0, 190.0}, {CDbl(Control("临时收费", "应收金额").Value), CDbl(Control("临时收费", "实收金额").Value)})
                Control("临时收费", "提交收费").PerformClick()
                Assert.Equal("收费成功!", Messages.Last())
                ' The extra lines are appended under the existing serial 0000001 after its rent
                ' line, and no new serial is made.
                Assert.Equal({"租金:1000", "清洁费:70", "维修费:120"}, Lines("0000001").Select(Function(r) r("freeName") & ":" & r("xiaoji")))
                ' The added line takes its room from the current fangwuTable row.
                Assert.Equal(OO_00oOO.Tables("fangwuTable").Current("ID"), Lines("0000001").Last()("roomID"))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub ClearingThePastTenantsBoxListsNone()
        Run(Sub()
                OpenCharged()
                Control("日常管理", "查费用").PerformClick()
                Dim box As WinForm.DropDownBox = Control("费用查询", "DropDownBox")
                box.OpenDropDown()
                ' The rented room has one past tenant listed when the box opens.
                Assert.Equal(1, OO_00oOO.Tables("房间历史租客_Table1").Rows.Count)
                ' Setting the text to empty empties the list rather than showing every tenant.
                box.Text = ""
                Assert.Equal(0, OO_00oOO.Tables("房间历史租客_Table1").Rows.Count)
                CloseProject()
            End Sub)
    End Sub
End Class
