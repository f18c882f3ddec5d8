Imports System.Reflection

''' <summary>Keys, equipment and furniture, SMS templates: driven through their forms from the Top bar.</summary>
Public Class KeysTests

    ''' <summary>Room 101 on floor 1层 of building A栋, made through 基础设置; its ID.</summary>
    Private Shared Function Room() As Integer
        ' The building is made with zero floors, so 1层 is added explicitly and its ID is passed on
        ' to Given.Rooms.
        Dim building As Integer = Given.Building("A栋", 0)
        Return Given.Rooms(building, Given.Floor(building, "1层"), 20, "单间", "101")(0)
    End Function

    Private Shared Function Control(form As String, name As String) As Object
        Return OO_00oOO.Forms(form).Controls(name)
    End Function

    ''' <summary>The grid window control of a form's control (a Table control's own grid).</summary>
    Private Shared Function GridOf(form As String, name As String) As DataGridView
        ' Find searches nested controls, and Single throws unless exactly one control has that
        ' name. This gives the real DataGridView of a Table control.
        Return DirectCast(OO_00oOO.Forms(form).BaseForm.Controls.Find(name, True).Single(), DataGridView)
    End Function

    ''' <summary>A user's action on a grid or tree: its protected On.. method with its event args.</summary>
    Private Shared Sub Act(grid As Windows.Forms.Control, method As String, e As EventArgs)
        ' The method is looked up by name and by the runtime type of e, which picks the overload
        ' that takes exactly that event-args type, for example
        ' OnCellClick(DataGridViewCellEventArgs). If no such method exists, m is Nothing and
        ' Invoke throws.
        Dim m As MethodInfo = grid.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {e.GetType()}, Nothing)
        m.Invoke(grid, {e})
    End Sub

    <Fact>
    Public Sub KeysOfTwoKindsAreIssuedToTheTenantPickedInTheDropDown()
        Run(Sub()
                OpenProject()
                Dim r As Integer = Room()
                Dim contract As Integer = Given.Tenant(r, "张三")
                OO_00oOO.Forms("Top").Controls("Btn_门匙管理").PerformClick()
                Control("门匙管理", "发放门匙").PerformClick()
                Dim lines As Table = OO_00oOO.Tables("发放门匙_Table1")

                ' No tenant picked yet: refused.
                Control("发放门匙", "btn_cf").PerformClick()
                ' btn_cf is refused while DropBox1 holds no tenant. 确定 with no key lines is
                ' refused next with 没有数据!.
                Assert.Equal("请选择客户!", Messages.Last())
                Control("发放门匙", "确定").PerformClick()
                Assert.Equal("没有数据!", Messages.Last())

                Control("发放门匙", "DropBox1").OpenDropDown()
                Dim tree As WinForm.TreeView = Control("选租客房间", "TreeView1")
                ' This node sits two levels down, not at the tenant's level, so 电子钥匙 is still
                ' refused with 请选择客户!.
                tree.SelectedNode = tree.Nodes(0).Nodes(0)
                Control("发放门匙", "电子钥匙").PerformClick()
                Assert.Equal("请选择客户!", Messages.Last())
                ' The node one level deeper is the tenant's room. Selecting it fills DropBox1 with
                ' building, floor and room, then the tenant's name.
                tree.SelectedNode = tree.Nodes(0).Nodes(0).Nodes(0)
                Assert.Equal("A栋 - 1层 - 101 |张三", Control("发放门匙", "DropBox1").Value)
                Control("发放门匙", "btn_cf").PerformClick()
                Control("发放门匙", "门禁IC卡").PerformClick()
                Assert.Equal(2, lines.Rows.Count)
                ' Two lines are added: btn_cf's line first, then 门禁IC卡's line, priced 30. The
                ' saved rows below show that the first line is 传统钥匙 at 20.
                Assert.Equal(30.0, lines.Rows(1)("价格"))

                ' Answered No, nothing is issued and the form stays.
                Answer(DialogResult.No)
                Control("发放门匙", "确定").PerformClick()
                Assert.Equal(0, OO_00oOO.DataTables("门匙管理").DataRows.Count)
                Answer(DialogResult.Yes)
                ' On Yes, both keys are saved, 发放成功! is shown and 发放门匙 closes.
                Control("发放门匙", "确定").PerformClick()
                Assert.Equal("发放成功!", Messages.Last())
                Assert.False(OO_00oOO.Forms("发放门匙").Opened)

                Dim keys As DataTable = OO_00oOO.DataTables("门匙管理")
                Assert.Equal(2, keys.DataRows.Count)
                Dim door As DataRow = keys.Find("门匙类型 = '门禁IC卡'")
                Assert.Equal(r, CInt(door("房间ID")))
                Assert.Equal(contract, CInt(door("合同ID")))
                Assert.Equal("正常", door("门匙状态"))
                Assert.Equal(20.0, keys.Find("门匙类型 = '传统钥匙'")("价格"))
                ' HasChanges is False, so the issued rows have already been saved, not merely
                ' added to the table.
                Assert.False(keys.HasChanges)
                ' The open 门匙管理 is set to the tenant.
                Assert.Equal("张三", Control("门匙管理", "TextBox1").Value)
                Dim grid As Table = OO_00oOO.Tables("门匙管理_Table1")
                ' The filter matches the text against either the room name or the tenant name, so
                ' typing 102 below hides both of 101's keys.
                Assert.Equal("房间名称 Like '%张三%' or 租客名称 Like '%张三%'", grid.Filter)

                ' 门匙管理 lists them (btn_sx refills its grid) with room, tenant and state; the filter picks by room or tenant.
                Assert.Equal(2, grid.Rows.Count)
                Assert.All(grid.Rows.Cast(Of Row), Sub(k) Assert.Equal({"101", "张三", "正常", "回挂"}, {k("房间名称"), k("租客名称"), k("状态"), k("回挂")}))
                Control("门匙管理", "TextBox1").Value = "102"
                Assert.Equal(0, grid.Rows.Count)
                Control("门匙管理", "TextBox1").Value = "101"
                Assert.Equal(2, grid.Rows.Count)
                ' Double-clicking a key row leaves the search text set to that tenant.
                Act(grid.Grid, "OnCellDoubleClick", New DataGridViewCellEventArgs(0, 0))
                Assert.Equal("张三", Control("门匙管理", "TextBox1").Value)

                ' Marked lost through 回挂管理 (the 回挂 cell opens it): the row turns to 挂失 and 回挂 no longer opens.
                grid.Position = grid.FindRow("门匙类型 = '门禁IC卡'")
                ' Clicking a row's 回挂 cell opens 回挂管理 for that key; the position is set first, so
                ' the 门禁IC卡 row is the one acted on.
                Given.ClickCell(grid, grid.Position, "回挂")
                Assert.True(OO_00oOO.Forms("回挂管理").Opened)
                Answer(DialogResult.Yes)
                Control("回挂管理", "挂失").PerformClick()
                Assert.False(OO_00oOO.Forms("回挂管理").Opened)
                ' door is the DataRow fetched before 挂失, and it now reads 挂失, so 回挂管理 changed that
                ' same stored row.
                Assert.Equal("挂失", door("门匙状态"))
                ' The row is found again because its index may have changed. With exactly two
                ' rows, 1 - lost is the other row's index (0 becomes 1, 1 becomes 0).
                Dim lost As Integer = grid.FindRow("门匙类型 = '门禁IC卡'")
                Assert.Equal("挂失", grid.Rows(lost)("状态"))
                Assert.Equal("正常", grid.Rows(1 - lost)("状态"))
                ' Once a key is 挂失, clicking its 回挂 cell no longer opens 回挂管理.
                Given.ClickCell(grid, lost, "回挂")
                Assert.False(OO_00oOO.Forms("回挂管理").Opened)
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub ATenantDoubleClickedInTheDropDownIsIssuedKeysAndTheDropDownClosesWithTheForm()
        Run(Sub()
                OpenProject()
                Dim contract As Integer = Given.Tenant(Room(), "张三")
                OO_00oOO.Forms("Top").Controls("Btn_门匙管理").PerformClick()
                Control("门匙管理", "发放门匙").PerformClick()
                Control("发放门匙", "DropBox1").OpenDropDown()
                Dim tree As WinForm.TreeView = Control("选租客房间", "TreeView1")
                tree.SelectedNode = tree.Nodes(0).Nodes(0).Nodes(0)
                Dim treeBase As Windows.Forms.TreeView = OO_00oOO.Forms("选租客房间").BaseForm.Controls.Find("TreeView1", True).Single()
                ' A left double-click (two clicks) on the selected tenant node both picks the
                ' tenant and closes the drop-down.
                Act(treeBase, "OnNodeMouseDoubleClick", New TreeNodeMouseClickEventArgs(treeBase.SelectedNode, MouseButtons.Left, 2, 0, 0))
                Assert.False(Control("发放门匙", "DropBox1").DroppedDown)
                Control("发放门匙", "btn_cf").PerformClick()
                Assert.Equal(1, OO_00oOO.Tables("发放门匙_Table1").Rows.Count)
                Answer(DialogResult.Yes)
                Control("发放门匙", "确定").PerformClick()
                Assert.Equal(contract, CInt(OO_00oOO.DataTables("门匙管理").DataRows(0)("合同ID")))
                ' Closing 发放门匙 through 确定 also closes the drop-down's 选租客房间 form.
                Assert.False(OO_00oOO.Forms("选租客房间").Opened)
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub EquipmentAddedToARoomTakesItsPriceAndTotalAndIsDeletedOnlyWhenConfirmed()
        Run(Sub()
                OpenProject()
                Dim r As Integer = Room()

                ' A type: a row added in the main window, edited in 编辑参数 (double-click in 设备参数).
                OO_00oOO.MainTable = OO_00oOO.Tables("设备参数")
                DirectCast(Host.MainWindow, Object).AddRow.PerformClick()
                Dim types As Table = OO_00oOO.Tables("设备参数")
                Given.EditCell(types, 0, "类型", "家具")
                OO_00oOO.Forms("Top").Controls("Btn_设备参数").PerformClick()
                Act(GridOf("设备参数", "Table1"), "OnDoubleClick", EventArgs.Empty)
                Dim kind As WinForm.ComboBox = Control("编辑参数", "ComboBox1")
                Assert.Equal("家具", kind.Value)
                ' Only 类型 has been typed on the row, and 保存 is refused with 请选择类型.
                Control("编辑参数", "保存").PerformClick()
                Assert.Equal("请选择类型", Messages.Last())
                kind.OpenDropDown()
                Assert.Equal("家具|家电", kind.ComboList)
                Control("编辑参数", "TextBox2").Value = "衣柜"
                Control("编辑参数", "价格").Value = 800
                Control("编辑参数", "保存").PerformClick()
                Assert.False(OO_00oOO.Forms("编辑参数").Opened)
                Assert.Equal("衣柜", types.Current("名称"))
                Assert.False(OO_00oOO.DataTables("设备参数").HasChanges)
                ' The tree shows one type's rows in the form's grid.
                Dim tree As WinForm.TreeView = Control("设备参数", "TreeView1")
                tree.SelectedNode = tree.Nodes(1)
                Assert.Equal(0, GridOf("设备参数", "Table1").Rows.Count)
                tree.SelectedNode = tree.Nodes(0)
                Assert.Equal(1, GridOf("设备参数", "Table1").Rows.Count)
                ' Closed without 保存, 编辑参数 drops its edits.
                Act(GridOf("设备参数", "Table1"), "OnDoubleClick", EventArgs.Empty)
                Control("编辑参数", "价格").Value = 900
                ' Values typed in 编辑参数 reach the row at once: the price reads 900 before 保存.
                Assert.Equal(900.0, types.Current("价格"))
                OO_00oOO.Forms("编辑参数").Close()
                ' Closing without 保存 puts back the 800 that was saved earlier.
                Assert.Equal(800.0, types.Current("价格"))

                ' The room's equipment: 新增 on 家具管理 (room menu), the name brings the price, the quantity the total.
                Given.Pick(r)
                Given.Menu("家具管理")
                Control("家具管理", "新增").PerformClick()
                Dim items As Table = OO_00oOO.Tables("shebei")
                Dim line As Row = items.Current
                Assert.Equal(r, CInt(line("roomID")))
                Given.EditCell(items, 0, "shebeiType", "家具")
                Given.EditCell(items, 0, "shebeiName", "衣柜")
                ' Choosing the name copies its 800 price from 设备参数. The total is also 800, which
                ' is quantity × price with a quantity of 1.
                Assert.Equal(800.0, line("price"))
                Assert.Equal(800.0, line("zongjia"))
                Given.EditCell(items, 0, "shuliang", 3)
                ' A quantity of 3 gives a total of 3 × 800 = 2400.
                Assert.Equal(2400.0, line("zongjia"))
                Control("家具管理", "保存").PerformClick()
                Assert.Equal("保存成功!", Messages.Last())

                ' 删除 in the form's grid asks first.
                Dim grid As DataGridView = GridOf("家具管理", "Table1")
                ' The cell args point at the 删除 column of row 0 and are reused for every delete
                ' click below.
                Dim delete As New DataGridViewCellEventArgs(grid.Columns("删除").Index, 0)
                Answer(DialogResult.No)
                ' Answered No, the row remains, so 删除 only deletes after a Yes.
                Act(grid, "OnCellClick", delete)
                Assert.Equal(1, OO_00oOO.DataTables("shebei").DataRows.Count)
                Answer(DialogResult.Yes)
                Act(grid, "OnCellClick", delete)
                Assert.Equal("删除成功!", Messages.Last())
                Assert.Equal(0, OO_00oOO.DataTables("shebei").DataRows.Count)
                ' Two lines, the first deleted, then another: each keeps an ID of its own.
                Control("家具管理", "新增").PerformClick()
                Control("家具管理", "新增").PerformClick()
                items.Position = 0
                Answer(DialogResult.Yes)
                Act(grid, "OnCellClick", delete)
                Control("家具管理", "新增").PerformClick()
                ' After adding two lines, deleting the first and adding a third, the two remaining
                ' rows still have distinct IDs.
                Assert.Equal(2, OO_00oOO.DataTables("shebei").DataRows.Select(Function(x) CInt(x("ID"))).Distinct().Count())
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub ATemplatePickedFromTheDropDownFillsTheSmsTextAndTheChargeRemark()
        Run(Sub()
                OpenProject()
                Dim r As Integer = Room()
                ' The phone number is given here so that 短信管理's tenant list can be checked against
                ' it.
                Given.Tenant(r, "张三", "13800000001")
                OO_00oOO.Forms("Top").Controls("Btn_短信管理").PerformClick()
                Dim tenants As Table = OO_00oOO.Tables("短信管理_Table_租户列表")
                Assert.Equal(1, tenants.Rows.Count)
                Assert.Equal("13800000001", tenants.Rows(0)("租户电话"))

                Control("短信管理", "短信模板").OpenDropDown()
                Dim templates As Table = OO_00oOO.Tables("短信模板_Table1")
                Assert.Equal(1, templates.Rows.Count)
                ' The default flag toggles with a click.
                Given.ClickCell(templates, 0, "moren")
                Assert.False(CBool(templates.Rows(0)("moren")))
                Given.ClickCell(templates, 0, "moren")
                Assert.True(CBool(templates.Rows(0)("moren")))
                ' Double-clicking the template row closes the drop-down and fills both the
                ' template name and the SMS text from that row's paraValue.
                Act(templates.Grid, "OnCellDoubleClick", New DataGridViewCellEventArgs(0, 0))
                Assert.False(Control("短信管理", "短信模板").DroppedDown)
                Assert.Equal("收租提醒", Control("短信管理", "短信模板").Value)
                Dim text As String = CStr(templates.DataTable.Find("paraName = '收租提醒'")("paraValue"))
                Assert.Equal(text, Control("短信管理", "Txt_短信内容").Value)

                ' On 记账-收费 the template is taken with Enter.
                Given.Pick(r)
                Given.Menu("收费记账")
                Control("记账-收费", "短信模板").OpenDropDown()
                ' 记账-收费's drop-down uses the same 短信模板_Table1. Pressing Enter on its grid takes
                ' the template's text into 收费 remark box Text_sfbz.
                Act(OO_00oOO.Tables("短信模板_Table1").Grid, "OnKeyDown", New Windows.Forms.KeyEventArgs(Keys.Enter))
                Assert.Equal(text, Control("记账-收费", "Text_sfbz").Value)
                CloseProject()
            End Sub)
    End Sub

    ''' <summary>Equipment types as rows typed in the main window (增加行 on 设备参数): type, name, price, type ..</summary>
    Private Shared Sub Types(ParamArray values() As String)
        OO_00oOO.MainTable = OO_00oOO.Tables("设备参数")
        Dim types As Table = OO_00oOO.Tables("设备参数")
        ' values is read in triples (type, name, price), so its length must be a multiple of 3, or
        ' values(i + 1) or values(i + 2) throws.
        For i As Integer = 0 To values.Length - 1 Step 3
            DirectCast(Host.MainWindow, Object).AddRow.PerformClick()
            ' After 增加行, Position is the new row, so all three cells are typed into that row.
            Given.EditCell(types, types.Position, "类型", values(i))
            Given.EditCell(types, types.Position, "名称", values(i + 1))
            Given.EditCell(types, types.Position, "价格", values(i + 2))
        Next
    End Sub

    <Fact>
    Public Sub EditParametersKeepsToItsRowWhenTheChosenTypeMovesIt()
        Run(Sub()
                OpenProject()
                Types("家电", "冰箱", "1500", "家具", "书桌", "260")
                OO_00oOO.Forms("Top").Controls("Btn_设备参数").PerformClick()
                ' 增加行 is pressed while 设备参数 is open, adding an empty row that is then opened in
                ' 编辑参数 and given the type 家电.
                DirectCast(Host.MainWindow, Object).AddRow.PerformClick()
                Act(GridOf("设备参数", "Table1"), "OnDoubleClick", EventArgs.Empty)
                Control("编辑参数", "ComboBox1").Value = "家电"
                ' The new row has no name yet, so TextBox2 reads Nothing after the type is chosen.
                Assert.Null(Control("编辑参数", "TextBox2").Value)
                Control("编辑参数", "TextBox2").Value = "电视机"
                Control("编辑参数", "价格").Value = 2200
                Control("编辑参数", "保存").PerformClick()
                Dim rows = OO_00oOO.DataTables("设备参数").Select("", "价格")
                ' Sorted by 价格, the three types read 260, 1500, 2200, so the new 电视机 row was saved
                ' with its type and price.
                Assert.Equal({"家具书桌260", "家电冰箱1500", "家电电视机2200"}, rows.Select(Function(r) CStr(r("类型")) & CStr(r("名称")) & CStr(r("价格"))))
                ' A type's row retyped on the page of its old type stays shown and current: 书桌 is saved, not 衣柜.
                Types("家具", "衣柜", "800")
                OO_00oOO.Tables("设备参数").Position = OO_00oOO.Tables("设备参数").FindRow("名称 = '书桌'")
                Act(GridOf("设备参数", "Table1"), "OnDoubleClick", EventArgs.Empty)
                ' Changing 书桌's type to 家电 moves it off the page of its old type. TextBox2 still
                ' shows 书桌, not 衣柜, which is the other row on that page.
                Control("编辑参数", "ComboBox1").Value = "家电"
                Assert.Equal("书桌", Control("编辑参数", "TextBox2").Value)
                Control("编辑参数", "价格").Value = 300
                Control("编辑参数", "保存").PerformClick()
                rows = OO_00oOO.DataTables("设备参数").Select("名称 In ('书桌', '衣柜')", "名称")
                ' 书桌 is saved as 家电 at 300, while 衣柜 keeps 家具 and 800.
                Assert.Equal({"家电书桌300", "家具衣柜800"}, rows.Select(Function(r) CStr(r("类型")) & CStr(r("名称")) & CStr(r("价格"))))
                CloseProject()
            End Sub)
    End Sub

    ''' <summary>A line of equipment for the room through 家具管理 (room menu): 新增, then type, name and quantity typed.</summary>
    Private Shared Sub Equip(room As Integer, type As String, name As String, quantity As Integer)
        Given.Pick(room)
        Given.Menu("家具管理")
        ' 新增 adds the line, and Position is that new line when its cells are typed. No 保存 is
        ' clicked.
        Control("家具管理", "新增").PerformClick()
        Dim items As Table = OO_00oOO.Tables("shebei")
        Given.EditCell(items, items.Position, "shebeiType", type)
        Given.EditCell(items, items.Position, "shebeiName", name)
        Given.EditCell(items, items.Position, "shuliang", quantity)
    End Sub

    <Fact>
    Public Sub FurnitureStatisticsListAChosenBuildingsEquipmentWithItsTotals()
        Run(Sub()
                OpenProject()
                Dim a As Integer = Given.Building("A栋", 0)
                ' Building A栋 gets rooms 101 and 102; B栋's room 201 gives the statistics a second
                ' building to exclude.
                Dim rooms() As Integer = Given.Rooms(a, Given.Floor(a, "1层"), 20, "单间", "101", "102")
                Dim b As Integer = Given.Building("B栋", 0)
                Dim other As Integer = Given.Rooms(b, Given.Floor(b, "1层"), 20, "单间", "201")(0)
                Types("家具", "衣柜", "800", "家电", "空调", "2000")
                Equip(rooms(0), "家具", "衣柜", 2)
                Equip(rooms(1), "家具", "衣柜", 1)
                Equip(rooms(1), "家电", "空调", 1)
                ' For A栋: 衣柜 2 × 800 plus 衣柜 1 × 800 plus 空调 1 × 2000 gives 4400 over 4 items. B栋
                ' adds 衣柜 5 × 800 = 4000.
                Equip(other, "家具", "衣柜", 5)

                OO_00oOO.Forms("Top").Controls("Btn_家具统计").PerformClick()
                Dim building As WinForm.ComboBox = Control("家具统计", "Com_lf")
                ' The building list puts 全部楼房 first, then the buildings in the order they were
                ' made.
                Assert.Equal("全部楼房|A栋|B栋", building.ComboList)
                Control("家具统计", "rad_按房间统计").Checked = True
                building.Value = "A栋"
                Dim stats As Table = OO_00oOO.Tables("家具统计_Table1")
                Assert.Equal(3, stats.DataTable.DataRows.Count)
                Assert.Equal(4.0, stats.DataTable.Compute("Sum(shuliang)"))
                Assert.Equal(4400.0, stats.DataTable.Compute("Sum(zongjia)"))
                ' Room 102 on 1层 has two lines, 衣柜 and 空调.
                Assert.Equal(2, stats.DataTable.Select("roomN = '102' And lc = '1层'").Count)
                building.Value = "全部楼房"
                Assert.Equal(4, stats.DataTable.DataRows.Count)
                ' With all buildings, the four lines total 4400 + 4000 = 8400.
                Assert.Equal(8400.0, stats.DataTable.Compute("Sum(zongjia)"))
                CloseProject()
            End Sub)
    End Sub
End Class
