''' <summary>Meter readings and shared costs: 水电管理, 批量抄表, the single reading, 临时抄表, 公摊.</summary>
Public Class MetersTests

    Private Shared Function Form(name As String) As WinForm.Form
        Return OO_00oOO.Forms(name)
    End Function

    Private Shared ReadOnly Property Readings As DataTable
        Get
            Return OO_00oOO.DataTables("yibiao")
        End Get
    End Property

    Private Shared ReadOnly Property Batch As Table
        Get
            Return OO_00oOO.Tables("批量抄表_chaobiaoTable")
        End Get
    End Property

    ''' <summary>
    ''' Opens the project; building A座 with rooms 101 and 102 on its floor, the shared meter fee 水费
    ''' at 2 元 (SharedMeterFees), tenants checked into both
    ''' rooms two months ago. Returns the rooms' IDs.
    ''' </summary>
    Private Shared Function RentedRoomsWithAWaterMeter() As Integer()
        OpenProject()
        Dim b As Integer = Given.Building("A座", 0)
        Dim rooms() As Integer = Given.Rooms(b, Given.Floor(b, "1层"), 20, "单间", "101", "102")
        SharedMeterFees("A座", "水费")
        Given.Tenant(rooms(0), "张三", checkIn:=Date.Today.AddMonths(-2))
        Given.Tenant(rooms(1), "李四", checkIn:=Date.Today.AddMonths(-2))
        Return rooms
    End Function

    ''' <summary>Adds the named fees at 2 元 to the building (新增费用 on 基础设置's fee page, each named,
    ''' switched on and shared in its grid).</summary>
    Private Shared Sub SharedMeterFees(building As String, ParamArray names() As String)
        Dim f As WinForm.Form = Form("基础设置")
        f.Controls("TabControl1").SelectedIndex = f.Controls("TabControl1").TabPages.IndexOfKey("费用管理")
        f.Controls("freeloufang").Value = building
        Dim fee As Table = OO_00oOO.Tables("基础设置_FreeTable")
        For Each name As String In names
            Answer(DialogResult.Yes)
            f.Controls("新增费用").PerformClick()
            fee.Position = fee.Rows.Count - 1
            fee.Current("freeName") = name
            fee.Current("Price") = 2
            fee.Current("OKfree") = True
            fee.Current("公摊") = True
        Next
        f.Close()
    End Sub

    ''' <summary>The rooms of RentedRoomsWithAWaterMeter read last month (100, 120) and this month (130, 165) in 批量抄表.</summary>
    Private Shared Function RoomsReadTwoMonths() As Integer()
        Dim rooms() As Integer = RentedRoomsWithAWaterMeter()
        ReadMeters(Date.Today.AddMonths(-1), 100, 120)
        ReadMeters(Date.Today, 130, 165)
        Return rooms
    End Function

    ''' <summary>水电管理, opened from Top where it is not open.</summary>
    Private Shared Function MeterManagement() As WinForm.Form
        If Not Form("水电管理").Opened Then Form("Top").Controls("Btn_水电管理").PerformClick()
        Return Form("水电管理")
    End Function

    ''' <summary>水电管理 opened anew on the rooms read two months (RoomsReadTwoMonths), showing this year.</summary>
    Private Shared Function ThisYearsReadings() As WinForm.Form
        RoomsReadTwoMonths()
        MeterManagement().Close()
        Dim f As WinForm.Form = MeterManagement()
        f.Controls("comb_xnf").Value = CStr(Date.Today.Year)
        f.Controls("btn_cx").PerformClick()
        Return f
    End Function

    ''' <summary>Opens 批量抄表 from 水电管理 and lists A座's rooms not read this month.</summary>
    Private Shared Sub OpenBatch()
        MeterManagement().Controls("批量抄表").PerformClick()
        Form("批量抄表").Controls("cbloufang").Value = "A座"
        Form("批量抄表").Controls("btn_sx").PerformClick()
    End Sub

    ''' <summary>Enters the readings of the listed rooms in 批量抄表, dated on the first row, and saves them.</summary>
    Private Shared Sub ReadMeters(day As Date, ParamArray values() As Double)
        OpenBatch()
        EditCell(Batch, 0, "riqi", day)
        For i As Integer = 0 To values.Length - 1
            EditCell(Batch, i, "dushu", values(i))
        Next
        Answer(DialogResult.Yes)
        Form("批量抄表").Controls("btn_save").PerformClick()
    End Sub

    <Fact>
    Public Sub MeterManagementShowsEachRoomsReadingsOrUsagePerMonth()
        Run(Sub()
                Dim f As WinForm.Form = ThisYearsReadings()
                Assert.Equal("A座", f.Controls("Comb_选楼房").Value)
                Assert.Equal("全部|1层", f.Controls("Comb_选楼层").ComboList)
                Assert.Equal("水费 (2 元/立方 )", f.Controls("comb_xyb").Value)
                Dim month As String = CStr(Date.Today.Month)
                Dim stats As DataTable = OO_00oOO.Tables("水电管理_抄表统计").DataTable
                Assert.Equal({"101", "102"}, stats.Select("", "fwName").Select(Function(r) CStr(r("fwName"))))
                Assert.Equal({130.0, 165.0}, stats.Select("", "fwName").Select(Function(r) CDbl(r(month))))
                f.Controls("comb_xlx").Value = "用量"
                f.Controls("btn_cx").PerformClick()
                Assert.Equal({30.0, 45.0}, stats.Select("", "fwName").Select(Function(r) CDbl(r(month))))
                f.Controls("comb_xlx").Value = "金额"
                f.Controls("btn_cx").PerformClick()
                Assert.Equal({60.0, 90.0}, stats.Select("", "fwName").Select(Function(r) CDbl(r(month))))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub BatchReadingAppendsReadingsWithTheirUsageAndRefusesADateBeforeCheckIn()
        Run(Sub()
                Dim rooms() As Integer = RentedRoomsWithAWaterMeter()
                OpenBatch()
                Assert.Equal(2, Batch.Rows.Count)
                Assert.Equal({"101", "102"}, Batch.DataTable.Select("", "roomName").Select(Function(r) CStr(r("roomName"))))

                ' A date before the tenant's check-in is refused and the row keeps its date.
                EditCell(Batch, 0, "riqi", Date.Today.AddMonths(-3))
                Assert.Equal("该客户的入住日期是 : " & Date.Today.AddMonths(-2) & vbCrLf & "抄表日期不可以小于入住日期!", Messages.Last())
                Assert.Equal(Date.Today, CDate(Batch.Rows(0)("riqi")))

                ' The base readings, last month; the first row's date goes to every row.
                Dim lastMonth As Date = Date.Today.AddMonths(-1)
                EditCell(Batch, 0, "riqi", lastMonth)
                Assert.All(Batch.DataTable.Select(""), Sub(r) Assert.Equal(lastMonth, CDate(r("riqi"))))
                EditCell(Batch, 0, "dushu", 100)
                EditCell(Batch, 1, "dushu", 120)
                Answer(DialogResult.Yes)
                Form("批量抄表").Controls("btn_save").PerformClick()
                Assert.Equal("抄表成功!", Messages.Last())
                Assert.Equal(2, Readings.Select("").Count)

                ' This month: the list shows the last readings; usage is reading minus the last one.
                Assert.Equal({100.0, 120.0}, Batch.DataTable.Select("", "roomName").Select(Function(r) CDbl(r("preDushu"))))
                EditCell(Batch, 0, "dushu", 130)
                EditCell(Batch, 1, "dushu", 165)
                Assert.Equal({30.0, 45.0}, Batch.DataTable.Select("", "roomName").Select(Function(r) CDbl(r("yongliang"))))
                Answer(DialogResult.Yes)
                Form("批量抄表").Controls("btn_save").PerformClick()
                Dim saved As List(Of DataRow) = Readings.Select("addDate = #" & Date.Today.ToString("MM/dd/yyyy") & "#", "roomID")
                Assert.Equal({130.0, 165.0}, saved.Select(Function(r) CDbl(r("dushu"))))
                Assert.Equal({rooms(0), rooms(1)}, saved.Select(Function(r) CInt(r("roomID"))))
                Assert.All(saved, Sub(r) Assert.Equal({"水费", "2"}, {CStr(r("freeName")), CStr(r("Price"))}))
                ' Both rooms are read this month: nothing is left to read.
                Assert.Equal(0, Batch.Rows.Count)
                CloseProject()
            End Sub)
    End Sub

    ''' <summary>Opens 抄表 on the batch row of the room with the 抄表方式 item of that mode.</summary>
    Private Shared Function OneReading(room As String, mode As String) As WinForm.Form
        Batch.Position = Batch.FindRow("roomName = '" & room & "'")
        Form("批量抄表").Strips("抄表方式").Items(mode).PerformClick()
        Assert.Equal(mode, Form("抄表").Text)
        Assert.Equal(room, Form("抄表").Controls("房间名称").Value)
        Return Form("抄表")
    End Function

    <Fact>
    Public Sub OneReadingIsEnteredCorrectedDeletedOrStartsANewMeterAndItsKindIsAdjusted()
        Run(Sub()
                Dim rooms() As Integer = RentedRoomsWithAWaterMeter()
                ReadMeters(Date.Today.AddMonths(-1), 100, 120)
                Dim of101 As Func(Of List(Of DataRow)) = Function() Readings.Select("roomID = " & rooms(0), "addDate, ID")

                ' Entry: a new reading of the room, dated as its batch row.
                Dim one As WinForm.Form = OneReading("101", "单个录入")
                one.Controls("dushu").Value = 130
                one.Controls("DateTimePicker1").Value = Date.Today.AddMonths(1)
                one.Controls("btn_save").PerformClick()
                Assert.Equal("101  的抄表日期似乎大于当前日期!请重新输入数值!", Messages.Last())
                one.Controls("DateTimePicker1").Value = Date.Today
                one.Controls("btn_save").PerformClick()
                Assert.Equal("操作成功!", Messages.Last())
                Assert.False(one.Opened)
                Assert.Equal({100.0, 130.0}, of101().Select(Function(r) CDbl(r("dushu"))))
                Assert.Equal(Date.Today, CDate(of101().Last()("addDate")))

                ' Correction of this month's reading, then its deletion (asked first).
                Form("批量抄表").Controls("抄表状态").Value = "本月已抄表"
                Form("批量抄表").Controls("btn_sx").PerformClick()
                one = OneReading("101", "更正")
                Assert.Equal("130", one.Controls("dushu").Value)
                one.Controls("dushu").Value = 135
                one.Controls("btn_save").PerformClick()
                Assert.Equal({"135", "更正"}, {CStr(of101().Last()("dushu")), CStr(of101().Last()("gl"))})
                Answer(DialogResult.No)
                OneReading("101", "删除").Controls("btn_save").PerformClick()
                Assert.Equal("您确定要删除该条记录吗?删除后将不可恢复!", Messages.Last())
                Assert.Equal(2, of101().Count)
                Answer(DialogResult.Yes)
                Form("抄表").Controls("btn_save").PerformClick()
                Assert.Equal({100.0}, of101().Select(Function(r) CDbl(r("dushu"))))

                ' A new meter: its first reading must be dated after the old one's.
                Form("批量抄表").Controls("抄表状态").Value = "本月未抄表"
                Form("批量抄表").Controls("btn_sx").PerformClick()
                EditCell(Batch, 0, "riqi", Date.Today.AddDays(-1))
                one = OneReading("101", "换表")
                one.Controls("dushu").Value = 5
                one.Controls("btn_save").PerformClick()
                Assert.Equal("换表时:新表的录入日期必须大于旧表的日期", Messages.Last())
                Assert.True(one.Opened)
                one.Controls("DateTimePicker1").Value = Date.Today
                one.Controls("btn_save").PerformClick()
                Assert.Equal({"5", "换表", CStr(Date.Today)}, {CStr(of101().Last()("dushu")), CStr(of101().Last()("gl")), CStr(of101().Last()("addDate"))})

                ' A back-filled reading with only the base before it: 水电管理's usage and cost are its difference.
                one = OneReading("102", "补录")
                one.Controls("dushu").Value = 165
                one.Controls("btn_save").PerformClick()
                MeterManagement().Close()
                Dim f As WinForm.Form = MeterManagement()
                f.Controls("comb_xnf").Value = CStr(Date.Today.Year)
                Dim cost = Function(kind As String)
                               f.Controls("comb_xlx").Value = kind
                               f.Controls("btn_cx").PerformClick()
                               Return CDbl(OO_00oOO.Tables("水电管理_抄表统计").DataTable.Find("fwName = '102'")(CStr(Date.Today.Month)))
                           End Function
                Assert.Equal({45.0, 90.0}, {cost("用量"), cost("金额")})

                ' 抄表调整: the kind of the reading picked in its list.
                Given.Pick(rooms(1))
                Given.Menu("临时抄表")
                Form("临时抄表").Controls("抄表调整").PerformClick()
                Dim list As Table = OO_00oOO.Tables("抄表调整_Table1")
                list.Position = list.FindRow("roomID = " & rooms(1))
                Form("抄表调整").Controls("操作类型").Value = "临时补录"
                Form("抄表调整").Controls("确定").PerformClick()
                Assert.Equal("保存成功!", Messages.Last())
                Assert.Equal("补录", CStr(Readings.Find("roomID = " & rooms(1))("gl")))
                Assert.False(Readings.HasChanges)
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub AReadingPickedForAMeteredChargeLineFillsItsQuantityDatesAndNote()
        Run(Sub()
                Dim rooms() As Integer = RoomsReadTwoMonths()

                ' The 水费 line of room 101's charge: its note opens 临时抄表 on the room's readings.
                Given.Pick(rooms(0))
                Form("记账-收费").Open()
                Dim lines As Table = OO_00oOO.Tables("记账-收费_ChTable")
                Dim line As Integer = lines.FindRow("freeName = '水费'")
                ClickCell(lines, line, "beizhu")
                Assert.True(Form("临时抄表").Opened)
                Dim picker As Table = OO_00oOO.Tables("临时抄表_Table1")
                Assert.Equal({100.0, 130.0}, picker.DataTable.Select("roomID = " & rooms(0), "dushu").Select(Function(r) CDbl(r("dushu"))))
                Assert.Equal(2, picker.Rows.Count)

                ' This month's reading gets its previous reading and period in 录入 (抄表调整's 修改).
                Form("临时抄表").Controls("抄表调整").PerformClick()
                Dim list As Table = OO_00oOO.Tables("抄表调整_Table1")
                list.Position = list.FindRow("roomID = " & rooms(0) & " And dushu = 130")
                Form("抄表调整").Controls("修改").PerformClick()
                Dim edit As WinForm.Form = Form("录入")
                Assert.Equal("130", edit.Controls("dushu").Value)
                edit.Controls("dushu2").Value = 100
                edit.Controls("starDate").Value = Date.Today.AddMonths(-1)
                edit.Controls("endate").Value = Date.Today
                edit.Controls("确定").PerformClick()
                Assert.Equal("保存成功!", Messages.Last())
                ' 录入 closed (its closing sorts the readings anew) and opened again edits the same reading.
                edit.Close()
                Form("抄表调整").Controls("修改").PerformClick()
                Assert.Equal("130", edit.Controls("dushu").Value)
                edit.Close()
                Form("抄表调整").Controls("关闭").PerformClick()

                ' Picking it fills the line: usage as quantity (so the amount), the period, both readings.
                Given.DoubleClickCell(picker, picker.FindRow("dushu = 130"), "dushu")
                Assert.False(Form("临时抄表").Opened)
                Dim filled As Row = lines.Rows(line)
                Assert.Equal({30.0, 60.0}, {CDbl(filled("shuliang")), CDbl(filled("xiaoji"))})
                Assert.Equal({Date.Today.AddMonths(-1), Date.Today}, {CDate(filled("Startdate")), CDate(filled("Enddate"))})
                Assert.Equal("本次:130  上次:100", filled("beizhu"))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub ASharedMeterRecordSplitsTheRestOfItsUsageOverTheHouseholdsAndIsLockedOnceConfirmed()
        Run(Sub()
                RentedRoomsWithAWaterMeter()
                MeterManagement().Controls("公摊").PerformClick()
                Dim f As WinForm.Form = Form("公摊管理")
                f.Controls("Comb_选楼房").Value = "A座"
                Assert.Equal("水费 (2 元/立方 )", f.Controls("comb_xyb").Value)
                f.Controls("新增").PerformClick()

                ' The record: price from the fee, the rented rooms as households; the usage typed in.
                Dim record As WinForm.Form = Form("公摊记录")
                Assert.Equal({"2", "2"}, {record.Controls("费用单价").Value, record.Controls("公摊户数").Value})
                record.Controls("总表用量").Value = 100
                record.Controls("房间总用量").Value = 75
                Dim records As Table = OO_00oOO.Tables("公摊管理")
                Assert.Equal({25.0, 50.0, 12.5, 25.0}, {"公摊总用量", "公摊总费用", "每户用量", "每户费用"}.Select(Function(c) CDbl(records.Current(c))))
                record.Controls("保存").PerformClick()
                Assert.Equal("保持成功!", Messages.Last())
                Assert.False(OO_00oOO.DataTables("公摊管理").HasChanges)

                ' Confirming is asked; once confirmed the record is saved and locked.
                Dim row As Integer = records.FindRow("总表用量 = 100")
                Answer(DialogResult.No)
                ClickCell(records, row, "确认")
                Assert.Equal("是否确认公摊费用记录?", Messages.Last())
                Assert.False(records.Rows(row).Locked)
                Answer(DialogResult.Yes)
                ClickCell(records, row, "确认")
                Assert.True(CBool(records.Rows(row)("确认")))
                Assert.True(records.Rows(row).Locked)
                Assert.False(OO_00oOO.DataTables("公摊管理").HasChanges)

                ' Opened again, the building's fee lists the years recorded and shows that year's records.
                f.Close()
                MeterManagement().Controls("公摊").PerformClick()
                f.Controls("Comb_选楼房").Value = "A座"
                Assert.Equal(CStr(Date.Today.Year), f.Controls("comb_xnf").Value)
                Assert.StartsWith("费用ID = 1and 记录日期 >= #", records.Filter)
                Assert.Equal({100.0}, records.Rows.Select(Function(r) CDbl(r("总表用量"))))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub TheAnalysisChartsTheMonthsOfTheRoomPickedInMeterManagementAndStepsToTheNext()
        Run(Sub()
                Dim meters As WinForm.Form = ThisYearsReadings()
                Dim stats As Table = OO_00oOO.Tables("水电管理_抄表统计")
                stats.Position = stats.FindRow("fwName = '101'")
                meters.Strips("抄表管理").Items("水电分析").PerformClick()
                Dim f As WinForm.Form = Form("单房水电分析")
                Assert.True(f.Opened)
                f.Controls("Button1").PerformClick()
                Dim chart As WinForm.Chart = f.Controls("Chart1")
                Dim month As Integer = Date.Today.Month
                Assert.Equal("101-水费 (2 元/立方 )-" & Date.Today.Year & "-读数分析", chart.HeaderText)
                Assert.Equal(130.0, CDbl(chart.SeriesList.First().Y(month)))
                f.Controls("Button2").PerformClick()
                Assert.StartsWith("102-", chart.HeaderText)
                Assert.Equal(165.0, CDbl(chart.SeriesList.First().Y(month)))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub BatchReadingSavesOnlyThePickedRoomsAndRefusesMissingOrFallingReadings()
        Run(Sub()
                Dim rooms() As Integer = RentedRoomsWithAWaterMeter()
                Dim refused As Action = Sub() Form("批量抄表").Controls("btn_save").PerformClick()
                Dim save As Action = Sub()
                                         Answer(DialogResult.Yes)
                                         refused()
                                     End Sub
                OpenBatch()
                ' A first reading must be dated before this month (the meter's base).
                EditCell(Batch, 0, "dushu", 100)
                EditCell(Batch, 1, "dushu", 50)
                refused()
                Assert.StartsWith("101  未录入表底读数!请先录入表底读数!", Messages.Last())
                Assert.Equal(0, Readings.Select("").Count)
                EditCell(Batch, 0, "riqi", Date.Today.AddMonths(-1))
                save()
                Assert.Equal(2, Readings.Select("").Count)

                ' This month: a reading missing or below the last one stops the save.
                EditCell(Batch, 0, "dushu", 130)
                refused()
                Assert.Equal("102  未录入本月读数!请输入数值!", Messages.Last())
                EditCell(Batch, 1, "dushu", 40)
                refused()
                Assert.Equal("102  的本月读数小于上月读数!请重新输入数值!", Messages.Last())
                Assert.Equal(2, Readings.Select("").Count)

                ' Only the rooms picked (筛选房间, 全选 off, 101 ticked) are read.
                Dim batchForm As WinForm.Form = Form("批量抄表")
                batchForm.Controls("筛选房间").Checked = True
                Assert.True(batchForm.Controls("全选").Visible)
                batchForm.Controls("全选").Checked = True
                batchForm.Controls("全选").Checked = False
                Batch.Rows(0)("xuan") = True
                batchForm.Controls("筛选房间").Checked = False
                Assert.Equal(1, Batch.Rows.Count)
                save()
                Assert.Equal("抄表成功!", Messages.Last())
                Assert.Equal({130.0}, Readings.Select("addDate = #" & Date.Today.ToString("MM/dd/yyyy") & "#").Select(Function(r) CDbl(r("dushu"))))

                ' Rooms read this month are shown only: nothing to save, no reading to change.
                batchForm.Controls("抄表状态").Value = "本月已抄表"
                batchForm.Controls("btn_sx").PerformClick()
                Assert.False(batchForm.Controls("btn_save").Enabled)
                Assert.Equal(1, Batch.Rows.Count)
                EditCell(Batch, 0, "dushu", 999)
                Assert.Equal(130.0, CDbl(Batch.Rows(0)("dushu")))

                ' Once a reading below the newest is deleted, new ones (batch, single) still take IDs of their own.
                Dim unique As Action = Sub() Assert.Equal(Readings.Select("").Count, Readings.Select("").Select(Function(r) r("ID")).Distinct().Count)
                Dim delete101 As Action = Sub()
                                              batchForm.Controls("抄表状态").Value = "本月已抄表"
                                              batchForm.Controls("btn_sx").PerformClick()
                                              Answer(DialogResult.Yes)
                                              OneReading("101", "删除").Controls("btn_save").PerformClick()
                                              batchForm.Controls("抄表状态").Value = "本月未抄表"
                                              batchForm.Controls("btn_sx").PerformClick()
                                          End Sub
                batchForm.Controls("抄表状态").Value = "本月未抄表"
                ReadMeters(Date.Today, 60)
                delete101()
                ReadMeters(Date.Today, 131)
                unique()
                delete101()
                Dim one As WinForm.Form = OneReading("101", "单个录入")
                one.Controls("dushu").Value = 132
                one.Controls("btn_save").PerformClick()
                unique()

                ' The first row's date goes to the room's second meter of the fee too.
                delete101()
                SharedMeterFees("A座", "水费")
                OpenBatch()
                EditCell(Batch, 0, "riqi", Date.Today.AddDays(-1))
                Assert.Equal({Date.Today.AddDays(-1), Date.Today.AddDays(-1)}, Batch.DataTable.Select("").Select(Function(r) CDate(r("riqi"))))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub AMonthCellTipsItsReadingsAndADoubleClickOpensTheRoomsReadings()
        Run(Sub()
                ThisYearsReadings()
                Dim stats As Table = OO_00oOO.Tables("水电管理_抄表统计")
                Dim row As Integer = stats.FindRow("fwName = '102'")
                Dim g As DataGridView = stats.Grid
                Dim cell As New DataGridViewCellEventArgs(g.Columns(CStr(Date.Today.Month)).Index, row)
                GetType(DataGridView).GetMethod("OnCellMouseEnter", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(g, {cell})
                Assert.Equal("   抄表日期: " & Date.Today & "   读数: 165     " & vbCrLf, g.Rows(row).Cells(cell.ColumnIndex).ToolTipText)

                stats.Position = row
                Given.DoubleClickCell(stats, row, "fwName")
                Assert.Equal("102", OO_00oOO.Tables("fangwuTable").Current("fwName"))
                Assert.True(Form("临时抄表").Opened)
                Dim picker As Table = OO_00oOO.Tables("临时抄表_Table1")
                Assert.Equal({120.0, 165.0}, Enumerable.Range(0, picker.Rows.Count).Select(Function(i) CDbl(picker.Rows(i)("dushu"))).OrderBy(Function(v) v))
                ' With the main window on yibiao, 刷新 there shows the room's readings (no meter node is picked).
                OO_00oOO.MainTable = OO_00oOO.Tables("yibiao")
                Form("临时抄表").Controls("btn_sx").PerformClick()
                Assert.Contains(165.0, OO_00oOO.Tables("yibiao").Rows.Select(Function(r) CDbl(r("dushu"))))
                Assert.DoesNotContain(130.0, OO_00oOO.Tables("yibiao").Rows.Select(Function(r) CDbl(r("dushu"))))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub EachBuildingsSharedFeesAreListedAnewSoARecordTakesThePickedFee()
        Run(Sub()
                OpenProject()
                ' Fee IDs (senID) count up over a building's rooms' fees, so each building has a room.
                For Each name As String In {"A座", "B座"}
                    Dim b As Integer = Given.Building(name, 0)
                    Given.Rooms(b, Given.Floor(b, "1层"), 20, "单间", name & "101")
                Next
                SharedMeterFees("A座", "水费")
                SharedMeterFees("B座", "水费", "电费")
                MeterManagement().Controls("公摊").PerformClick()
                Dim f As WinForm.Form = Form("公摊管理")
                f.Controls("Comb_选楼房").Value = "A座"
                f.Controls("Comb_选楼房").Value = "B座"
                Assert.Equal("水费 (2 元/立方 )|电费 (2 元/度 )", f.Controls("comb_xyb").ComboList)
                f.Controls("comb_xyb").SelectedIndex = 1
                f.Controls("新增").PerformClick()
                Dim record As Row = OO_00oOO.Tables("公摊管理").Current
                Assert.Equal({"电费", "2"}, {CStr(record("仪表名称")).Trim(), CStr(record("费用ID"))})
                ' A record added after one was deleted takes an ID of its own.
                f.Controls("新增").PerformClick()
                OO_00oOO.Tables("公摊管理").Position = 0
                Answer(DialogResult.Yes)
                f.Controls("删除").PerformClick()
                f.Controls("新增").PerformClick()
                Dim ids As List(Of Object) = OO_00oOO.DataTables("公摊管理").Select("").Select(Function(r) r("ID")).ToList()
                Assert.Equal({2, 2}, {ids.Count, ids.Distinct().Count()})
                ' B座 renamed in the main table: a fee chosen then finds no building and changes nothing.
                Dim rooms As Table = OO_00oOO.Tables("fangwuTable"), filter As String = OO_00oOO.Tables("公摊管理").Filter
                Given.EditCell(rooms, rooms.FindRow("fwName = 'B座'"), "fwName", "B栋")
                f.Controls("comb_xyb").SelectedIndex = 0
                Assert.Equal(filter, OO_00oOO.Tables("公摊管理").Filter)
                CloseProject()
            End Sub)
    End Sub
End Class
