''' <summary>Fee settings and parameters: the parameter grids, print settings, the fee grids.</summary>
Public Class FeesTests

    Private Shared Function Control(form As String, name As String) As Object
        Return OO_00oOO.Forms(form).Controls(name)
    End Function

    ''' <summary>Starts typing into a cell; False where the grid refuses the edit.</summary>
    Private Shared Function CanEdit(t As Table, row As Integer, col As String) As Boolean
        ' The cell is selected and editing is started, then the code reads whether the grid really
        ' entered edit mode.
        t.Select(row, t.Cols(col).Index)
        t.StartEditing()
        Dim editing As Boolean = t.Grid.IsCurrentCellInEditMode
        ' The edit is cancelled and then ended, so no value is written and the grid leaves edit
        ' mode before the next check.
        t.Grid.CancelEdit()
        t.Grid.EndEdit()
        Return editing
    End Function


    ''' <summary>The fee grid of 基础设置's 费用管理 page (a building's master fee rows).</summary>
    Private Shared ReadOnly Property Master As Table
        Get
            ' The table is fetched by name on every use, so it follows whichever 基础设置 form is
            ' open.
            Return OO_00oOO.Tables("基础设置_FreeTable")
        End Get
    End Property

    Private Shared ReadOnly Property Fees As DataTable
        Get
            ' Holds the master fee row as well as one row per room, so one fee item over three
            ' rooms gives 4 rows.
            Return OO_00oOO.DataTables("CostSetting")
        End Get
    End Property

    ''' <summary>Opens the project; a building with one floor and rooms 101, 102 (单间), 103 (套房); 基础设置's 费用管理 page shows its fee grid,
    ''' and 新增费用 has added one fee item (a master row and a row per room). Returns the rooms' IDs.</summary>
    Private Shared Function BuildingWithAFeeItem() As Integer()
        OpenProject()
        Dim b As Integer = Given.Building("A座", 0)
        Dim floor As Integer = Given.Floor(b, "1层")
        ' The IDs come back in the order 101, 102 (20 ㎡, 单间), then 103 (40 ㎡, 套房). Later checks
        ' index rooms in this order.
        Dim rooms() As Integer = Given.Rooms(b, floor, 20, "单间", "101", "102").Concat(Given.Rooms(b, floor, 40, "套房", "103")).ToArray()
        Dim f As WinForm.Form = OO_00oOO.Forms("基础设置")
        ' The page is chosen by its key, not its index.
        f.Controls("TabControl1").SelectedIndex = f.Controls("TabControl1").TabPages.IndexOfKey("费用管理")
        ' Yes is set before 新增费用, which asks for confirmation; the success message confirms the
        ' item was added.
        Answer(DialogResult.Yes)
        f.Controls("新增费用").PerformClick()
        Assert.Equal("费用项目新增成功!", Messages.Last())
        Return rooms
    End Function

    <Fact>
    Public Sub ChoosingAFeeNameSetsItsDefaultsAndSwitchingItOnSelectsIt()
        Run(Sub()
                BuildingWithAFeeItem()
                Assert.Equal(1, Master.Rows.Count)
                Master.Current("freeName") = "水费"
                For Each r As DataRow In Fees.Select("")
                    ' Choosing 水费 fills its defaults into the master row and every room row: unit
                    ' 元/立方, usage billing, meter 水表, precision 2, rate 1 and cycle 1.
                    Assert.Equal({"水费", "元/立方", "用量计费", "水表"}, {r("freeName"), r("Unit"), r("freeType"), r("ybName")})
                    Assert.Equal({2.0, 1.0, 1.0}, {CDbl(r("precision")), CDbl(r("Rate")), CDbl(r("chargeCycle"))})
                Next
                Master.Current("freeType") = "--------"
                ' The separator entry "--------" is refused, so freeType keeps 用量计费.
                Assert.Equal("用量计费", Master.Current("freeType"))
                Master.Current("freeName") = "押金"
                ' 押金 takes cycle 0, while 物业费 is charged by area per square metre with cycle 1.
                Assert.Equal({"元", "押金", "0"}, {Master.Current("Unit"), Master.Current("freeType"), CStr(Master.Current("chargeCycle"))})
                Master.Current("freeName") = "物业费"
                Assert.Equal({"元/平方", "面积计费", "1"}, {Master.Current("Unit"), Master.Current("freeType"), CStr(Master.Current("chargeCycle"))})
                ' Switching OKfree on or off sets selected the same way on every fee row, the
                ' master's included.
                Master.Current("OKfree") = True
                Assert.All(Fees.Select(""), Sub(r) Assert.True(CBool(r("selected"))))
                Master.Current("OKfree") = False
                Assert.All(Fees.Select(""), Sub(r) Assert.False(CBool(r("selected"))))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub AMasterFeeRowPushesItsEditsToTheRoomsWithoutTheirOwnSetting()
        Run(Sub()
                Dim rooms() As Integer = BuildingWithAFeeItem()
                Dim price As Func(Of Integer, Object) = Function(room) Fees.Find("roomID = " & room)("Price")
                ' The first room's price is kept from before any master edit, so the rollback at
                ' the end can be checked against it.
                Dim before As Object = price(rooms(0))
                Master.Current("freeName") = "租金"
                Master.Current("Price") = 500
                ' With no room holding its own setting, a master edit of 500 reaches all three
                ' rooms.
                Assert.Equal({500.0, 500.0, 500.0}, {price(rooms(0)), price(rooms(1)), price(rooms(2))})

                ' Room 102 gets its own setting in 费用设置: that marks the master, whose edits then spare it.
                Given.Pick(rooms(1))
                Given.Menu("费用设置")
                Dim all As Table = OO_00oOO.Tables("费用设置_Table1")
                ' Setting IndSetting on 102's own row marks the master. The next master edit, 600,
                ' then reaches 101 only, and 102 keeps 500.
                all.Rows(all.FindRow("roomID = " & rooms(1)))("IndSetting") = True
                Assert.True(CBool(Master.Current("IndSetting")))
                Master.Current("Price") = 600
                Assert.Equal({600.0, 500.0}, {price(rooms(0)), price(rooms(1))})
                ' With no room keeping its own setting, the master's mark goes and its edits reach every room.
                all.Rows(all.FindRow("roomID = " & rooms(1)))("IndSetting") = False
                Assert.False(CBool(Master.Current("IndSetting")))
                Master.Current("Price") = 700
                Assert.Equal({700.0, 700.0}, {price(rooms(0)), price(rooms(1))})

                ' Closing 费用设置 asks to save the edits; No drops them.
                Answer(DialogResult.No)
                OO_00oOO.Forms("费用设置").Close()
                Assert.Equal("费用设置表已经被修改,是否保存?", Messages.Last())
                ' Answering No rolls back every CostSetting edit, including those made through the
                ' master row, so the price is back to its first value.
                Assert.False(Fees.HasChanges)
                Assert.Equal(before, price(rooms(0)))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub PricesPerRoomTypeAndTierPricesIntoTheFormula()
        Run(Sub()
                Dim rooms() As Integer = BuildingWithAFeeItem()
                ' Without a fee switched on, prices per type are refused; a 新增费用 answered No adds nothing.
                Master.Current("freeName") = "租金"
                OO_00oOO.Forms("基础设置").Controls("按房型设置单价").PerformClick()
                ' Prices per room type are refused until the fee is switched on with OKfree.
                Assert.Equal("请先设置整体的费用!", Messages.Last())
                Answer(DialogResult.No)
                OO_00oOO.Forms("基础设置").Controls("新增费用").PerformClick()
                ' A 新增费用 answered No leaves the count at 4: the master row plus three room rows.
                Assert.Equal(4, Fees.Select("").Count)
                Master.Current("OKfree") = True
                OO_00oOO.Forms("基础设置").Controls("按房型设置单价").PerformClick()
                Dim f As WinForm.Form = OO_00oOO.Forms("按房型设置单价")
                Assert.True(f.Opened)
                Assert.Equal("租金", f.Controls("ListBox2").Value)
                Dim t As Table = OO_00oOO.Tables("按房型设置单价_Table1")
                f.Controls("ListBox1").Value = "单间"
                ' Choosing a type lists only its rooms: two 单间 rooms, then one 套房 room.
                Assert.Equal(2, t.Rows.Count)
                For Each r As Row In t.Rows
                    r("Price") = 800
                Next
                f.Controls("ListBox1").Value = "套房"
                Assert.Equal(1, t.Rows.Count)
                t.Rows(0)("Price") = 1200
                ' Prices set per type reach each room's fee row: 800, 800 and 1200.
                Assert.Equal({800.0, 800.0, 1200.0}, rooms.Select(Function(room) Fees.Find("roomID = " & room)("Price")))
                f.Close()

                ' Tiers: each row's from, to and price, joined into the current fee's Formula and saved.
                Master.Current("freeName") = "阶梯电费"
                Dim tiers As Table = OO_00oOO.Tables("基础设置_jtTable")
                For Each tier As Double() In {New Double() {0, 100, 0.5}, New Double() {100, 200, 0.8}}
                    Dim r As Row = tiers.AddNew()
                    r("起始用量") = tier(0) : r("结束用量") = tier(1) : r("单价") = tier(2)
                Next
                OO_00oOO.Forms("基础设置").Controls("保存阶梯").PerformClick()
                Assert.Equal("保存成功!", Messages.Last())
                Assert.False(Fees.HasChanges)
                ' Each tier becomes "from-to-price", and the tiers are joined with "|", for
                ' example 0-100-0.5|100-200-0.8, on every row of the fee.
                Assert.All(Fees.Select(""), Sub(r) Assert.Equal("0-100-0.5|100-200-0.8", r("Formula")))

                ' A limit fee keeps its least and limit amounts as the Formula.
                OO_00oOO.Forms("基础设置").Controls("Txt_Less").Value = "10"
                OO_00oOO.Forms("基础设置").Controls("Txt_limit").Value = "100"
                OO_00oOO.Forms("基础设置").Controls("btn_baocun").PerformClick()
                ' The least and limit amounts are stored as "least|limit", here 10|100.
                Assert.Equal("10|100", Master.Current("Formula"))

                ' A deleted room's fee rows go as 按房型设置单价 opens; a new building's fee items still take IDs of their own.
                Dim basic As WinForm.Form = OO_00oOO.Forms("基础设置")
                basic.Controls("TabControl1").SelectedIndex = 0
                Given.SelectNode(CInt(OO_00oOO.DataTables("fangwuTable").Find("ID = " & rooms(0))("fuID")))
                ' The floor node is selected first so that the room list holds its rooms; the
                ' first room is selected before 新增房间 opens the room editor.
                DirectCast(basic.BaseForm.Controls.Find("fwLvw", True).Single(), ListView).Items(0).Selected = True
                basic.Controls("新增房间").PerformClick()
                ' Yes is set before 删除, which asks to confirm the deletion.
                Answer(DialogResult.Yes)
                OO_00oOO.Forms("编辑房间").Controls("删除").PerformClick()
                ' Opening 按房型设置单价 is the step that removes the deleted room's fee rows.
                basic.Controls("按房型设置单价").PerformClick()
                Given.Building("B座", 0, 1)
                ' The distinct IDs equal the row count, so the new building's fee rows do not
                ' reuse existing IDs.
                Assert.Equal(Fees.Select("").Count, Fees.Select("").Select(Function(r) r("ID")).Distinct().Count())
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub TheRoomMenuOpensTheFeeAndReminderSettingsOfTheCurrentRoom()
        Run(Sub()
                Dim rooms() As Integer = BuildingWithAFeeItem()
                Given.Pick(rooms(0))
                Given.Menu("费用设置")
                Assert.True(OO_00oOO.Forms("费用设置").Opened)
                Given.Menu("收费提醒设置")
                Dim mode As Object = Control("收费提醒设置", "reminderMode")
                mode.Value = "按租赁月提醒"
                Control("收费提醒设置", "tiqianDay").Value = 3
                Dim room As DataRow = OO_00oOO.DataTables("fangwuTable").Find("ID = " & rooms(0))
                ' Changes in 收费提醒设置 go straight into the room's fangwuTable row, here the mode and
                ' 3 days.
                Assert.Equal({"按租赁月提醒", "3"}, {room("reminderMode"), CStr(room("tiqianDay"))})
                OO_00oOO.Forms("收费提醒设置").Close()
                Given.Menu("收费提醒设置")
                ' On reopening, the mode control's tooltip explains the stored mode.
                Assert.Equal("按租赁月提醒: 即每隔一个月(可以设置多个月)提醒收费", Control("收费提醒设置", "reminderMode").ToolTip)
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub ParameterGridsGiveValueListsLockNamesAndTrimUses()
        Run(Sub()
                OpenProject()
                OO_00oOO.ConfigBar.Items("系统设置").PerformClick()
                Dim t As Table = OO_00oOO.Tables("系统设置_Table1")
                ' The 系统设置 grid shows only the three charge parameters.
                Assert.Equal(3, t.Rows.Count)
                Dim lists As String(,) = {{"小数处理", "正常计算|四舍五入|小数抹零|小数进位"}, {"保留小数位数", "2 位|1 位|0 位|不处理"}, {"默认收费方式", "现金|转账|微信|支付宝"}}
                For i As Integer = 0 To 2
                    Dim r As Integer = t.FindRow("paraName = '" & lists(i, 0) & "'")
                    ' Each value cell is clicked before its ComboList is read, because the list is
                    ' set per row.
                    Given.ClickCell(t, r, "paraValue")
                    Assert.Equal(lists(i, 1), t.Cols("paraValue").ComboList)
                Next
                ' Names and moren are locked in this grid; only paraValue can be edited.
                Assert.False(CanEdit(t, 0, "paraName"))
                Assert.False(CanEdit(t, 0, "moren"))
                Assert.True(CanEdit(t, 0, "paraValue"))
                ' 取消 drops the edit, 保存 stores it.
                Dim params As DataTable = OO_00oOO.DataTables("parameter")
                t.Rows(t.FindRow("paraName = '默认收费方式'"))("paraValue") = "微信"
                Control("系统设置", "btn_qx").PerformClick()
                ' 取消 drops the edit, so the stored value stays 现金.
                Assert.Equal("现金", params.Find("paraName = '默认收费方式'")("paraValue"))
                OO_00oOO.ConfigBar.Items("系统设置").PerformClick()
                ' The form was closed by 取消, so the grid is fetched again after reopening.
                t = OO_00oOO.Tables("系统设置_Table1")
                t.Rows(t.FindRow("paraName = '默认收费方式'"))("paraValue") = "微信"
                Control("系统设置", "保存").PerformClick()
                Assert.Equal("保存成功!", Messages.Last())
                ' 保存 writes the value and commits it, leaving no pending changes.
                Assert.False(params.HasChanges)
                Assert.Equal("微信", params.Find("paraName = '默认收费方式'")("paraValue"))

                ' The main parameter table leaves the names editable; a use loses its outer dashes.
                Dim main As Table = OO_00oOO.Tables("parameter")
                Assert.True(CanEdit(main, main.FindRow("paraName = '房屋用途'"), "paraName"))
                main.Rows(main.FindRow("paraName = '房屋用途'"))("paraValue") = "--商铺-住宅-"
                ' Outer dashes are trimmed and inner ones kept: "--商铺-住宅-" becomes "商铺-住宅".
                ' Nothing stays null.
                Assert.Equal("商铺-住宅", OO_00oOO.DataTables("parameter").Find("paraName = '房屋用途'")("paraValue"))
                main.Rows(main.FindRow("paraName = '房屋用途'"))("paraValue") = Nothing
                Assert.Null(OO_00oOO.DataTables("parameter").Find("paraName = '房屋用途'")("paraValue"))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub ThePersonalSettingsPageShowsAndStoresTheChargeParameters()
        Run(Sub()
                OpenProject()
                Given.Building("A座")
                Dim f As WinForm.Form = OO_00oOO.Forms("基础设置")
                f.Controls("TabControl1").SelectedIndex = f.Controls("TabControl1").TabPages.IndexOfKey("个性设置")
                Assert.Equal("正常计算", f.Controls("小数处理").Value)
                Assert.Equal("2 位", f.Controls("保留小数位数").Value)
                Dim params As DataTable = OO_00oOO.DataTables("parameter")
                f.Controls("保留小数位数").Value = "0 位"
                Assert.Equal("0 位", params.Find("paraName = '保留小数位数'")("paraValue"))
                ' A change on this page is written to parameter and committed at once.
                Assert.False(params.HasChanges)
                ' Opening the list steps to the next value and wraps at the end.
                f.Controls("默认收费方式").Value = "支付宝"
                f.Controls("默认收费方式").OpenDropDown()
                ' 支付宝 is the last value of 现金|转账|微信|支付宝, so opening the list wraps round to 现金.
                Assert.Equal("现金", params.Find("paraName = '默认收费方式'")("paraValue"))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub PrintSettingsPresetsFillSizesAndSaveStoresThem()
        Run(Sub()
                ' From a charge's receipt: 房间管理's 收费详情, its 打印票据, then 打印设置.
                Dim rooms() As Integer = BuildingWithAFeeItem()
                Master.Current("freeName") = "租金"
                Master.Current("OKfree") = True
                Given.Tenant(rooms(0), "张三")
                ' The charge needs the fee switched on and a tenant on the room, so both are set
                ' up before it.
                Given.Charge(rooms(0), "0000001", "租金", 1)
                Control("房间管理", "收费详情").PerformClick()
                Control("收费详情", "Button1").PerformClick()
                ' The path is 收费详情, then its Button1 (打印票据), then 打印设置 on 普通票据.
                Control("普通票据", "打印设置").PerformClick()
                ' The installed printers are listed; the stored (empty) printer name replaces the first.
                Assert.Equal(1, Control("打印设置", "PrinterName").Items.Count)
                Assert.Equal("PDF", Control("打印设置", "PrinterName").Items(0))
                Assert.Null(Control("打印设置", "PrinterName").Value)
                Control("打印设置", "PrinterName").Value = "PDF"
                ' Choosing the printer fills its width of 210.6 and portrait orientation.
                Assert.Equal(210.6, Control("打印设置", "Width").Value)
                Assert.True(Control("打印设置", "Rad_纵向").Checked)
                Control("打印设置", "纸张").Value = "三等份"
                Assert.Equal({241.0, 93.0, 16.0, 15.0, 2.0, 0.0}, {"Width", "Height", "LeftMargin", "RightMargin", "TopMargin", "BottomMargin"}.Select(Function(n) CDbl(Control("打印设置", n).Value)).ToArray())
                ' A preset paper size fills all six sizes and margins and locks Width; 自定义 unlocks
                ' it for editing.
                Assert.False(Control("打印设置", "Width").Enabled)
                Control("打印设置", "纸张").Value = "自定义"
                Assert.True(Control("打印设置", "Width").Enabled)
                Control("打印设置", "Width").Value = 200
                Control("打印设置", "Landscape").Checked = True
                Control("打印设置", "btn_保存").PerformClick()
                Assert.Equal("保存成功!", Messages.Last())
                Dim settings As DataTable = OO_00oOO.DataTables("打印设置")
                Assert.False(settings.HasChanges)
                ' Each setting is stored as a 项目/参数 row. Height keeps the 93 from the 三等份 preset
                ' because it was not edited under 自定义.
                Assert.Equal({"PDF", "True", "200", "93"}, {"PrinterName", "Landscape", "Width", "Height"}.Select(Function(n) CStr(settings.Find("项目 = '" & n & "'")("参数"))))
                CloseProject()
            End Sub)
    End Sub
End Class
