''' <summary>财务中心's reports and 收费统计, opened from Top, on charges made through 记账-收费.</summary>
Public Class FinanceTests

    Private Shared Function Control(name As String) As Object
        Return OO_00oOO.Forms("财务中心").Controls(name)
    End Function

    Private Shared Function Grid(name As String) As Table
        Return OO_00oOO.Tables("财务中心_Table_" & name)
    End Function

    ''' <summary>A room's fee setting, picked for charging: no form of main makes one, so it is a row the
    ''' user adds to the main table CostSetting with the host's 增加行, as rooms are.</summary>
    Private Shared Sub Fee(room As Integer, name As String, price As Double)
        OO_00oOO.MainTable = OO_00oOO.Tables("CostSetting")
        DirectCast(Host.MainWindow, Object).AddRow.PerformClick()
        Dim r As Row = OO_00oOO.Tables("CostSetting").Current
        r("roomID") = room
        r("freeName") = name
        r("freeType") = "固定计费"
        r("Price") = price
        r("precision") = 2
        r("selected") = True
        r("OKfree") = True
        OO_00oOO.DataTables("CostSetting").Save()
    End Sub

    ''' <summary>A charge through 记账-收费; posted ones have 收费免审 ticked.</summary>
    Private Shared Sub Charge(room As Integer, serial As String, posted As Boolean, ParamArray feeQuantities() As Object)
        Given.Pick(room)
        OO_00oOO.Forms("记账-收费").Open()
        OO_00oOO.Forms("记账-收费").Controls("收费免审").Checked = posted
        Given.Charge(room, serial, feeQuantities)
    End Sub

    ''' <summary>
    ''' Building A座, floor 1层, rooms 101 (张三: 房租 1000, 水费 3) and 102 (李四: 房租 800), each rented;
    ''' posted charges 1001 (101: 房租 1, 水费 10 = 1030) and 1002 (102: 房租 1 = 800), and 1003 (102: 房租 1)
    ''' not posted. 财务中心 is opened from Top.
    ''' </summary>
    Private Shared Function Charged() As Integer()
        OpenProject()
        Dim b As Integer = Given.Building("A座", 0)
        Dim rooms() As Integer = Given.Rooms(b, Given.Floor(b, "1层"), 20, "单间", "101", "102")
        Given.Tenant(rooms(0), "张三")
        Given.Tenant(rooms(1), "李四")
        Fee(rooms(0), "房租", 1000)
        Fee(rooms(0), "水费", 3)
        Fee(rooms(1), "房租", 800)
        Charge(rooms(0), "1001", True, "房租", 1, "水费", 10)
        Charge(rooms(1), "1002", True, "房租", 1)
        Charge(rooms(1), "1003", False, "房租", 1)
        OO_00oOO.Forms("Top").Controls("Btn_财务中心").PerformClick()
        Return rooms
    End Function

    ''' <summary>The rows shown, each as "col=value" of the named columns (a group row starts with "+").</summary>
    Private Shared Function Shown(t As Table, ParamArray cols() As String) As String()
        Return t.Rows.Select(Function(r) If(r.IsGroup, "+", "") & String.Join(" ", cols.Select(Function(c) c & "=" & CStr(If(r(c), ""))))).ToArray()
    End Function

    <Fact>
    Public Sub LedgerListsEachPostedReceiptUnderItsChargeColumnsWithMonthlySubtotals()
        Run(Sub()
                Charged()
                Control("TabControl1").SelectedIndex = 5
                Dim m As String = Date.Today.Month & "月 小计"
                Assert.Equal({"流水号=1001 房间名称=101 付款人=张三 房租=1000 水费=30 合计=1030",
                              "流水号=1002 房间名称=102 付款人=李四 房租=800 水费=0 合计=800",
                              "+流水号= 房间名称= 付款人= 房租=1800 水费=30 合计=1830",
                              "+流水号= 房间名称= 付款人= 房租=1800 水费=30 合计=1830"},
                             Shown(Grid("按流水"), "流水号", "房间名称", "付款人", "房租", "水费", "合计"))
                Assert.Equal({m, "总计"}, {Grid("按流水").Rows(2)("收费日期"), Grid("按流水").Rows(3)("收费日期")})
                Control("流水时段结束").Value = Date.Today.AddYears(-1)
                Assert.Equal(0, Grid("按流水").Rows.Count)
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub MonthPeriodAndRoomReportsGiveEachRoomsReceiptsWithSubtotals()
        Run(Sub()
                Dim rooms() As Integer = Charged()
                Control("TabControl1").SelectedIndex = 1
                Assert.Equal({"所在楼层=1层 房间名称=101 当前住户=张三 房租=1000 水费=30 合计=1030",
                              "所在楼层=1层 房间名称=102 当前住户=李四 房租=800 水费=0 合计=800",
                              "+所在楼层=1层 小计 房间名称= 当前住户= 房租=1800 水费=30 合计=1830",
                              "+所在楼层=总计 房间名称= 当前住户= 房租=1800 水费=30 合计=1830"},
                             Shown(Grid("本月情况"), "所在楼层", "房间名称", "当前住户", "房租", "水费", "合计"))

                Control("TabControl1").SelectedIndex = 4
                Assert.Equal({"楼房名称=A座 所在楼层=1层 房间名称=101 合计=1030", "楼房名称=A座 所在楼层=1层 房间名称=102 合计=800",
                              "+楼房名称= 所在楼层=1层 小计 房间名称= 合计=1830", "+楼房名称=A座 小计 所在楼层= 房间名称= 合计=1830",
                              "+楼房名称= 所在楼层=总计 房间名称= 合计=1830"},
                             Shown(Grid("时段"), "楼房名称", "所在楼层", "房间名称", "合计"))
                Control("Check_时段筛选").Checked = True
                Control("时段开始").Value = Date.Today.AddYears(-1).AddDays(-7)
                Control("时段结束").Value = Date.Today.AddYears(-1)
                Assert.Equal(0, Grid("时段").Rows.Count)

                Control("TabControl1").SelectedIndex = 6
                Dim m As String = Date.Today.Month & "月 小计"
                Assert.Equal({"收费日期=" & Date.Today & " 流水号=1001 合计=1030", "收费日期=" & Date.Today & " 流水号=1002 合计=800",
                              "+收费日期=" & m & " 流水号= 合计=1830", "+收费日期=总计 流水号= 合计=1830"},
                             Shown(Grid("房间流水"), "收费日期", "流水号", "合计"))
                Dim tree As WinForm.TreeView = Control("TreeView_房间流水")
                tree.SelectedNode = tree.Nodes(0).Nodes(0).Nodes(1)
                Assert.Equal({"收费日期=" & Date.Today & " 流水号=1002 合计=800", "+收费日期=" & m & " 流水号= 合计=800", "+收费日期=总计 流水号= 合计=800"},
                             Shown(Grid("房间流水"), "收费日期", "流水号", "合计"))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub YearlyTableSumsTheYearsPostedChargesByMonthAndFee()
        Run(Sub()
                Charged()
                Control("TabControl1").SelectedIndex = 2
                Dim y As Integer = Date.Today.Year, m As Integer = Date.Today.Month
                Assert.Equal({"年份=" & y & " 月份=" & m & " 收费_房租=1800 收费_水费=30 合计=1830",
                              "+年份=" & y & " 小计 月份= 收费_房租=1800 收费_水费=30 合计=1830",
                              "+年份=总计 月份= 收费_房租=1800 收费_水费=30 合计=1830"},
                             Shown(Grid("annian"), "年份", "月份", "收费_房租", "收费_水费", "合计"))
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
                    Assert.Equal({"已进账收入总计 : 1830 元", "未进账收入总计 : 800 元", "已进账支出总计 : 0 元", "未进账支出总计 : 0 元", "未进账利润总计 : 800 元", "已进账利润总计 : 1830 元"},
                                 bar.Pages(page).Links.Select(Function(l) l.Text))
                Next
                CloseProject()
            End Sub)
    End Sub
End Class
