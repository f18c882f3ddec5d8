''' <summary>财务中心's reports and 收费统计, opened from Top, on charges made through 记账-收费.</summary>
Public Class FinanceTests

    ''' <summary>
    ''' Looks a control up by name on the 财务中心 form, which must already be open; Charged opens it
    ''' through Top's Btn_财务中心.
    ''' </summary>
    Private Shared Function Control(name As String) As Object
        Return OO_00oOO.Forms("财务中心").Controls(name)
    End Function

    ''' <summary>
    ''' Table names are prefixed with the form, so Grid("按流水") reads the table named 财务中心_Table_按流水.
    ''' </summary>
    Private Shared Function Grid(name As String) As Table
        Return OO_00oOO.Tables("财务中心_Table_" & name)
    End Function

    ''' <summary>A fee item of the building shown on 基础设置's 费用管理 page (新增费用), named, switched on
    ''' and priced on its master row, which passes them to every room.</summary>
    Private Shared Sub Fee(name As String, price As Double)
        Dim f As WinForm.Form = OO_00oOO.Forms("基础设置")
        f.Controls("TabControl1").SelectedIndex = f.Controls("TabControl1").TabPages.IndexOfKey("费用管理")
        ' Queues Yes for the next message box, so the Harness timer clicks Yes on it instead of
        ' its default OK; it must be queued before the click that shows the box.
        Answer(DialogResult.Yes)
        f.Controls("新增费用").PerformClick()
        Dim master As Table = OO_00oOO.Tables("基础设置_FreeTable")
        ' Moves to the last row so that Current is the master row 新增费用 has just added; the name,
        ' switch and price are then written onto that row.
        master.Position = master.Rows.Count - 1
        master.Current("freeName") = name
        master.Current("OKfree") = True
        master.Current("Price") = price
    End Sub

    ''' <summary>A charge through 记账-收费; posted ones have 收费免审 ticked.</summary>
    Private Shared Sub Charge(room As Integer, serial As String, posted As Boolean, ParamArray feeQuantities() As Object)
        ' Given.Charge picks the room and opens 收费记账 again itself. This earlier pick opens 记账-收费
        ' first, so 收费免审 can be set before the fee lines are filled.
        Given.Pick(room)
        Given.Menu("收费记账")
        OO_00oOO.Forms("记账-收费").Controls("收费免审").Checked = posted
        Given.Charge(room, serial, feeQuantities)
    End Sub

    ''' <summary>
    ''' Building A座, floor 1层, rooms 101 (张三) and 102 (李四), fees 租金 1000 and 水费 3;
    ''' posted charges 1001 (101: 租金 1, 水费 10 = 1030) and 1002 (102: 租金 1 = 1000), and 1003 (102: 租金 1)
    ''' not posted. 财务中心 is opened from Top (with ledgerFirst, before the building, on 房间流水).
    ''' </summary>
    Private Shared Function Charged(Optional ledgerFirst As Boolean = False) As Integer()
        OpenProject()
        If ledgerFirst Then
            OO_00oOO.Forms("Top").Controls("Btn_财务中心").PerformClick()
            ' Selects tab index 6, which is 房间流水, while no building exists yet, so this report
            ' first appears before any building, room or charge is made.
            Control("TabControl1").SelectedIndex = 6
        End If
        ' Made with zero floors, so the single floor 1层 is added next and its ID is taken from
        ' Given.Floor.
        Dim b As Integer = Given.Building("A座", 0)
        Dim rooms() As Integer = Given.Rooms(b, Given.Floor(b, "1层"), 20, "单间", "101", "102")
        Given.Tenant(rooms(0), "张三")
        Given.Tenant(rooms(1), "李四")
        Fee("租金", 1000)
        Fee("水费", 3)
        ' Receipt 1001 totals 1030: 租金 1 × 1000 plus 水费 10 × 3 = 30.
        Charge(rooms(0), "1001", True, "租金", 1, "水费", 10)
        Charge(rooms(1), "1002", True, "租金", 1)
        ' Unposted because 收费免审 is left clear, so 1003 (1000) is absent from the ledger reports
        ' and counts only as 未进账 in 收费统计.
        Charge(rooms(1), "1003", False, "租金", 1)
        OO_00oOO.Forms("Top").Controls("Btn_财务中心").PerformClick()
        Return rooms
    End Function

    ''' <summary>The grid's rows as shown, subtotal rows among them, each as "col=value" of the named columns.</summary>
    Private Shared Function Shown(t As Table, ParamArray cols() As String) As String()
        ' Reads the DataGridView rows rather than the table's rows, so subtotal and total rows are
        ' included. Convert.ToString turns an empty cell into "", so it shows as "流水号=".
        Return t.Grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) String.Join(" ", cols.Select(Function(c) c & "=" & Convert.ToString(r.Cells(c).Value)))).ToArray()
    End Function

    <Fact>
    Public Sub LedgerListsEachPostedReceiptUnderItsChargeColumnsWithMonthlySubtotals()
        Run(Sub()
                Charged()
                Control("TabControl1").SelectedIndex = 5
                Dim m As String = Date.Today.Month & "月 小计"
                ' Only the posted receipts 1001 and 1002 are listed. They are followed by two
                ' summary rows of 2030 each (1030 + 1000): the month subtotal, then 总计.
                Assert.Equal({"流水号=1001 房间名称=101 付款人=张三 租金=1000 水费=30 合计=1030",
                              "流水号=1002 房间名称=102 付款人=李四 租金=1000 水费=0 合计=1000",
                              "流水号= 房间名称= 付款人= 租金=2000 水费=30 合计=2030",
                              "流水号= 房间名称= 付款人= 租金=2000 水费=30 合计=2030"},
                             Shown(Grid("按流水"), "流水号", "房间名称", "付款人", "租金", "水费", "合计"))
                Assert.Equal({"收费日期=" & m, "收费日期=总计"}, Shown(Grid("按流水"), "收费日期").Skip(2))
                ' The table still has 2 rows while the grid shows 4, so the subtotal rows exist
                ' only in the grid.
                Assert.Equal(2, Grid("按流水").Rows.Count)
                ' Subtotals above their rows; only refunds (支出): none.
                Control("IsAbove_按流水").Checked = True
                Control("btn_流水时段查询").PerformClick()
                ' With IsAbove ticked, the two summary rows move to the top in the order 总计, then
                ' the month subtotal.
                Assert.Equal({"流水号=", "流水号=", "流水号=1001", "流水号=1002"}, Shown(Grid("按流水"), "流水号"))
                Assert.Equal({"收费日期=总计", "收费日期=" & m}, Shown(Grid("按流水"), "收费日期").Take(2))
                Control("Comb_jzlx").Value = "支出"
                Control("btn_流水时段查询").PerformClick()
                Assert.Empty(Shown(Grid("按流水"), "流水号"))
                Control("Comb_jzlx").Value = "全部"
                Control("流水时段结束").Value = Date.Today.AddYears(-1)
                ' No query button is clicked after the end date is moved a year back. The grid is
                ' expected to be empty from the date change alone.
                Assert.Empty(Shown(Grid("按流水"), "流水号"))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub MonthPeriodAndRoomReportsGiveEachRoomsReceiptsWithSubtotals()
        Run(Sub()
                Dim rooms() As Integer = Charged()
                Control("TabControl1").SelectedIndex = 1
                ' Room 102's only posted receipt, 1002, has no 水费, so it shows 0. Its floor
                ' subtotal and the grand total repeat 2030.
                Assert.Equal({"所在楼层=1层 房间名称=101 当前住户=张三 租金=1000 水费=30 合计=1030",
                              "所在楼层=1层 房间名称=102 当前住户=李四 租金=1000 水费=0 合计=1000",
                              "所在楼层=1层 小计 房间名称= 当前住户= 租金=2000 水费=30 合计=2030",
                              "所在楼层=总计 房间名称= 当前住户= 租金=2000 水费=30 合计=2030"},
                             Shown(Grid("本月情况"), "所在楼层", "房间名称", "当前住户", "租金", "水费", "合计"))

                Control("TabControl1").SelectedIndex = 4
                ' 时段 groups by building and floor, giving a floor subtotal, then a building
                ' subtotal, then 总计, all equal to 2030.
                Assert.Equal({"楼房名称=A座 所在楼层=1层 房间名称=101 合计=1030", "楼房名称=A座 所在楼层=1层 房间名称=102 合计=1000",
                              "楼房名称= 所在楼层=1层 小计 房间名称= 合计=2030", "楼房名称=A座 小计 所在楼层= 房间名称= 合计=2030",
                              "楼房名称= 所在楼层=总计 房间名称= 合计=2030"},
                             Shown(Grid("时段"), "楼房名称", "所在楼层", "房间名称", "合计"))
                Control("Check_时段筛选").Checked = True
                ' Sets a week-long window that ends a year before today; all receipts are dated
                ' today, so nothing falls inside it.
                Control("时段开始").Value = Date.Today.AddYears(-1).AddDays(-7)
                Control("时段结束").Value = Date.Today.AddYears(-1)
                Assert.Empty(Shown(Grid("时段"), "房间名称"))

                Control("TabControl1").SelectedIndex = 6
                Dim m As String = Date.Today.Month & "月 小计"
                Assert.Equal({"收费日期=" & Convert.ToString(Date.Today) & " 流水号=1001 合计=1030", "收费日期=" & Convert.ToString(Date.Today) & " 流水号=1002 合计=1000",
                              "收费日期=" & m & " 流水号= 合计=2030", "收费日期=总计 流水号= 合计=2030"},
                             Shown(Grid("房间流水"), "收费日期", "流水号", "合计"))
                Dim tree As WinForm.TreeView = Control("TreeView_房间流水")
                ' Picks the second node two levels down the tree. The expected rows show that it
                ' narrows the ledger to room 102's receipt 1002, with its subtotals of 1000.
                tree.SelectedNode = tree.Nodes(0).Nodes(0).Nodes(1)
                Assert.Equal({"收费日期=" & Convert.ToString(Date.Today) & " 流水号=1002 合计=1000", "收费日期=" & m & " 流水号= 合计=1000", "收费日期=总计 流水号= 合计=1000"},
                             Shown(Grid("房间流水"), "收费日期", "流水号", "合计"))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub RoomLedgerOfATypedBuildingListsItsReceiptsWithNoTreeNodeChosen()
        Run(Sub()
                Charged(True)
                ' The underlying Windows Forms ComboBox is found by name, searching nested
                ' controls. Its Text is set as typed input, not as a chosen list item.
                Dim box As Windows.Forms.ComboBox = OO_00oOO.Forms("财务中心").BaseForm.Controls.Find("Comb_fjlslf", True).Single()
                box.Text = "A座"
                Control("btn_房间流水查询").PerformClick()
                ' With a typed building and no tree node selected, the query still lists both
                ' posted receipts, followed by the month subtotal and 总计 rows.
                Assert.Equal({"流水号=1001", "流水号=1002", "流水号=", "流水号="}, Shown(Grid("房间流水"), "流水号"))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub YearlyTableSumsTheYearsPostedChargesByMonthAndFee()
        Run(Sub()
                Charged()
                Control("TabControl1").SelectedIndex = 2
                ' Every charge is dated today, so the yearly table has one month row, followed by
                ' the year subtotal and 总计.
                Dim y As Integer = Date.Today.Year, m As Integer = Date.Today.Month
                Assert.Equal({"年份=" & y & " 月份=" & m & " 收费_租金=2000 收费_水费=30 合计=2030",
                              "年份=" & y & " 小计 月份= 收费_租金=2000 收费_水费=30 合计=2030",
                              "年份=总计 月份= 收费_租金=2000 收费_水费=30 合计=2030"},
                             Shown(Grid("annian"), "年份", "月份", "收费_租金", "收费_水费", "合计"))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub AllYearsGiveTheYearlyTableOfEveryPostedCharge()
        Run(Sub()
                Charged()
                Control("TabControl1").SelectedIndex = 2
                Dim years As WinForm.ComboBox = Control("Comb_annf")
                ' Opening the drop-down is what fills ComboList; the expected list is the current
                ' year and 全部年份, separated by "|".
                years.OpenDropDown()
                Assert.Equal(Date.Today.Year & "|全部年份", years.ComboList)
                years.Value = "全部年份"
                Assert.Equal("年份=总计 收费_租金=2000 收费_水费=30 合计=2030", Shown(Grid("annian"), "年份", "收费_租金", "收费_水费", "合计").Last())
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub AuditListsChargesByGroupAndStateAndPostsTheCurrentOne()
        Run(Sub()
                Dim rooms() As Integer = Charged()
                Dim listed As Table = OO_00oOO.Tables("Waterfee")
                ' Rebuilt on each call, so it always reads the current rows of Waterfee after a
                ' tree change or a 审核进账 refresh.
                Dim serials As Func(Of String()) = Function() Enumerable.Range(0, listed.Rows.Count).Select(Function(i) CStr(listed.Rows(i)("Serial"))).ToArray()
                Dim group As WinForm.TreeView = Control("Tree_分组"), state As WinForm.TreeView = Control("Tree_状态")
                ' As opened, the list holds only the unposted charge 1003.
                Assert.Equal({"1003"}, serials())
                state.SelectedNode = state.Nodes(1)
                Control("Btn_审核进账").PerformClick()
                ' Choosing the second state node and refreshing lists the posted charges 1001 and
                ' 1002 instead.
                Assert.Equal({"1001", "1002"}, serials())
                group.SelectedNode = group.Nodes(2)
                state.SelectedNode = state.Nodes(0)
                Control("Btn_审核进账").PerformClick()
                Assert.Empty(serials())
                group.SelectedNode = group.Nodes(1)
                Control("Btn_审核进账").PerformClick()
                Assert.Equal({"1003"}, serials())
                ' Queues Yes for the confirmation box that 进账 shows; without it, the Harness would
                ' answer OK.
                Answer(DialogResult.Yes)
                Control("进账").PerformClick()
                Assert.Empty(serials())
                ' Posting 1003 sets Houston both on its Waterfee row and on its ChargeDetails row.
                Assert.True(CBool(OO_00oOO.DataTables("Waterfee").Find("Serial = '1003'")("Houston")))
                Assert.True(CBool(OO_00oOO.DataTables("ChargeDetails").Find("Serial = '1003'")("Houston")))
                ' A new unposted charge, 1004 (水费 5 × 3), shows up in the same view once 审核进账
                ' refreshes it.
                Charge(rooms(0), "1004", False, "水费", 5)
                Control("Btn_审核进账").PerformClick()
                Assert.Equal({"1004"}, serials())
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub ChargeStatisticsShowTodaysMonthsAndYearsPostedAndUnpostedSums()
        Run(Sub()
                Charged()
                OO_00oOO.Forms("Top").Controls("Btn_收费统计").PerformClick()
                Dim f As WinForm.Form = OO_00oOO.Forms("收费统计")
                Assert.Equal(Format(Date.Today, "yyyy 年 MM 月 dd日") & "  收费统计", f.Text)
                Dim bar As WinForm.TopicBar = f.Controls("TopicBar1")
                For Each page As String In {"今日收费统计", "本月收费统计", "本年收费统计"}
                    ' Every charge is dated today, so the day, month and year pages agree. Posted
                    ' income is 2030, unposted is 1000 (charge 1003), and with no 支出 the 利润 lines
                    ' equal the income lines.
                    Assert.Equal({"已进账收入总计 : 2030 元", "未进账收入总计 : 1000 元", "已进账支出总计 : 0 元", "未进账支出总计 : 0 元", "未进账利润总计 : 1000 元", "已进账利润总计 : 2030 元"},
                                 bar.Pages(page).Links.Select(Function(l) l.Text))
                Next
                CloseProject()
            End Sub)
    End Sub
End Class
