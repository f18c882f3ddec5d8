''' <summary>Buildings, floors and rooms: 基础设置's tree and menu, 编辑楼房, the batch edit grid.</summary>
Public Class RoomsTests

    ''' <summary>
    ''' Every form is reached by its name as a string through OO_00oOO.Forms, so a renamed form
    ''' fails at run time in each test that uses it, not at compile time.
    ''' </summary>
    Private Shared Function Form(name As String) As WinForm.Form
        Return OO_00oOO.Forms(name)
    End Function

    Private Shared Function Tree() As WinForm.TreeView
        ' The tree's Nodes(0) is the root; buildings are its children and floors theirs, which is
        ' how the assertions below walk it.
        Return Form("基础设置").Controls("fwTree")
    End Function

    Private Shared Function Rows(filter As String) As List(Of DataRow)
        ' Reads the whole fangwuTable DataTable, so rows deleted by setting usingState to 0 still
        ' match; an empty filter selects every row, and sorting by ID puts rows in the order their
        ' IDs rise.
        Return OO_00oOO.DataTables("fangwuTable").Select(filter, "ID")
    End Function

    <Fact>
    Public Sub AddsABuildingWithItsFeeItemsAndFloorsAndRefusesADuplicateName()
        Run(Sub()
                OpenProject()
                Form("Top").Controls("Btn_基础设置").PerformClick()
                Form("基础设置").Controls("新增楼房").PerformClick()
                Dim edit As WinForm.Form = Form("编辑楼房")
                Assert.Equal("新增楼房", edit.Text)
                Assert.Equal("在【我的楼房】下添加楼房", edit.Controls("shuoming").Text)
                ' Type queues the text "3" for the prompt that btn_free raises; the assertion
                ' below then expects fee items with senID 1, 2 and 3 for the new building.
                Type("3")
                edit.Controls("btn_free").PerformClick()
                edit.Controls("TextName").Value = "A座"
                edit.Controls("确定").PerformClick()
                Assert.False(edit.Opened)

                ' A building is the only row with fuID 0 here, so Single() throws if a second
                ' top-level row was added.
                Dim building As DataRow = Rows("fuID = 0").Single()
                Assert.Equal("A座", building("fwName"))
                Assert.Equal("楼房", building("levelType"))
                Dim fees As List(Of DataRow) = OO_00oOO.DataTables("CostSetting").Select("roomID = " & building("ID"), "senID")
                Assert.Equal({1, 2, 3}, fees.Select(Function(r) CInt(r("senID"))))
                ' Fees added with the building carry lfID 0.
                Assert.All(fees, Sub(r) Assert.Equal(0, CInt(r("lfID"))))

                Given.Floor(CInt(building("ID")), "1层")
                Given.Floor(CInt(building("ID")), "2层")
                Dim node As WinForm.TreeNode = Tree().Nodes(0).Nodes(0)
                Assert.Equal("A座", node.Text)
                Assert.Equal({"1层", "2层"}, node.Nodes.Select(Function(n) n.Text))
                Assert.Equal({"1层", "2层"}, Rows("fuID = " & building("ID")).Select(Function(r) CStr(r("fwName"))))
                ' Each floor points back to its building through louID as well as through fuID.
                Assert.All(Rows("fuID = " & building("ID")), Sub(r) Assert.Equal(building("ID"), r("louID")))

                ' The same names again: the building and the floor are refused, nothing is added.
                Form("基础设置").Controls("新增楼房").PerformClick()
                edit.Controls("TextName").Value = "A座"
                edit.Controls("确定").PerformClick()
                Assert.Equal("已经存在相同名称的楼房了,请使用其他名字!", Messages.Last())
                edit.Close()
                ' 新增楼层 reads the selected node when it opens, which is how the building's name
                ' gets into shuoming.
                Given.SelectNode(CInt(building("ID")))
                Form("基础设置").Controls("新增楼层").PerformClick()
                Assert.Equal("在【 A座 】添加楼层", edit.Controls("shuoming").Text)
                edit.Controls("TextName").Value = "1层"
                edit.Controls("确定").PerformClick()
                Assert.Equal("已经存在相同名称的楼层了,请使用其他名字!", Messages.Last())
                edit.Close()
                ' Three rows in all (the building and its two floors): both refused names added
                ' nothing.
                Assert.Equal(3, Rows("").Count)

                ' 新增楼层's 确定 refuses a node picked meanwhile that is no building (here the root).
                Form("基础设置").Controls("新增楼层").PerformClick()
                ' The root is selected after the dialog opened, so 确定 checks the node that is
                ' selected when it is pressed, not the one selected when the dialog opened.
                Tree().SelectedNode = Tree().Nodes(0)
                edit.Controls("TextName").Value = "3层"
                edit.Controls("确定").PerformClick()
                Assert.Equal("请选择要新增楼层的楼房", Messages.Last())
                Given.SelectNode(CInt(building("ID")))
                ' With the building selected again, the same open dialog's 确定 adds 3层, making
                ' three floors.
                edit.Controls("确定").PerformClick()
                Assert.Equal(3, Rows("fuID = " & building("ID")).Count)
                ' 新增费用 numbers on from the building's own three items.
                Form("基础设置").Controls("TabControl1").SelectedIndex = 2
                ' 新增费用 asks a question first, so the Yes has to be queued before the click.
                Answer(DialogResult.Yes)
                Form("基础设置").Controls("新增费用").PerformClick()
                ' The new item takes senID 4, one past the three items the building was created
                ' with.
                Assert.Equal(4, CInt(OO_00oOO.DataTables("CostSetting").Compute("max(senID)")))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub RoomsOfTheSelectedFloorAreListedWithTheirAreaAndType()
        Run(Sub()
                OpenProject()
                Dim b As Integer = Given.Building("A座", 0)
                Dim f1 As Integer = Given.Floor(b, "1层")
                Dim f2 As Integer = Given.Floor(b, "2层")
                Dim basic As WinForm.Form = Form("基础设置")

                ' 新增房间 wants a floor; on a floor it opens 编辑房间 in that mode.
                Given.SelectNode(b)
                ' With a building selected, 新增房间 is refused and 编辑房间 does not open.
                basic.Controls("新增房间").PerformClick()
                Assert.Equal("请选择要新增房间的楼层!", Messages.Last())
                Given.SelectNode(f1)
                basic.Controls("新增房间").PerformClick()
                Assert.True(Form("编辑房间").Opened)
                ' In room-adding mode, 基础设置's btn_sx shows the text 新增房间.
                Assert.Equal("新增房间", basic.Controls("btn_sx").Text)
                Form("编辑房间").Controls("btnReturn").PerformClick()
                Assert.False(Form("编辑房间").Opened)

                Given.Rooms(b, f1, 25.5, "单间", "101", "102")
                Given.Rooms(b, f2, 40, "一房一厅", "201")
                ' Page 1 of Tab_loufang holds the batch edit grid, which lists the rooms of the
                ' selected floor (f1, selected above).
                basic.Controls("Tab_loufang").SelectedIndex = 1
                Dim pigai As WinForm.ListBox = basic.Controls("Pigai")
                Dim grid As Table = OO_00oOO.Tables("基础设置_TablePigai")
                ' 房间名字 is the mode chosen when the page opens; each Pigai choice shows the grid
                ' column for that field and hides the others.
                Assert.Equal("房间名字", pigai.Value)
                pigai.Value = "房间面积"
                Assert.Equal({"101", "102"}, grid.Rows.Select(Function(r) CStr(r("fwName"))))
                Assert.All(grid.Rows, Sub(r) Assert.Equal(25.5, CDbl(r("fwArea"))))
                Assert.True(grid.Cols("fwArea").Visible)
                Assert.False(grid.Cols("housingType").Visible)
                pigai.Value = "房间类型"
                Assert.True(grid.Cols("housingType").Visible)
                Assert.All(grid.Rows, Sub(r) Assert.Equal("单间", r("housingType")))
                Given.SelectNode(f2)
                ' Selecting another floor reloads the grid with that floor's rooms only.
                Assert.Equal({"201"}, grid.Rows.Select(Function(r) CStr(r("fwName"))))
                Assert.Equal("一房一厅", grid.Rows(0)("housingType"))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub TheRoomListOfAFloorDeletesOnlyARoomThatIsNotRented()
        Run(Sub()
                OpenProject()
                Dim b As Integer = Given.Building("A座", 0)
                Dim f1 As Integer = Given.Floor(b, "1层")
                Dim rooms As Integer() = Given.Rooms(b, f1, 20, "单间", "101", "102")
                Given.Tenant(rooms(0), "张三")
                Dim basic As WinForm.Form = Form("基础设置")
                Given.SelectNode(f1)
                ' The ListView is taken from the underlying Windows Forms form, so its Items,
                ' Groups and selection can be driven directly.
                Dim list As ListView = basic.BaseForm.Controls.Find("fwLvw", True).Single()
                Assert.Equal({"101", "102"}, list.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text))
                Assert.Equal("1层", list.Groups(0).Header)

                list.Items(0).Selected = True
                basic.Controls("新增房间").PerformClick()
                ' 编辑房间 was opened with room 101 selected in the list, and 101 has a tenant, so its
                ' deletion is refused.
                Form("编辑房间").Controls("删除").PerformClick()
                Assert.Equal("该房间还在出租中,不可删除!", Messages.Last())
                list.Items(1).Selected = True
                Answer(DialogResult.Yes)
                Form("编辑房间").Controls("删除").PerformClick()
                ' Deleting a room only sets usingState to false; its row stays in the table.
                Assert.False(CBool(Rows("ID = " & rooms(1))(0)("usingState")))
                Assert.Equal({"101"}, list.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text))
                CloseProject()
            End Sub)
    End Sub

    ''' <summary>Picks an item of the tree's menu on the node of that row ID.</summary>
    Private Shared Sub MenuOn(id As Integer, item As String)
        ' MenuOn answers no prompts; callers queue Answer before calling it.
        Given.SelectNode(id)
        Form("基础设置").Strips("楼房树右键菜单").Items(item).PerformClick()
    End Sub

    ''' <summary>Right-clicks the node of that row ID (0: the root); returns the menu items then shown.</summary>
    Private Shared Function RightClick(id As Integer) As String()
        ' The root has no fangwuTable row, so 0 stands for it and the root is selected on the tree
        ' directly.
        If id = 0 Then Tree().SelectedNode = Tree().Nodes(0) Else Given.SelectNode(id)
        Dim t As System.Windows.Forms.TreeView = Form("基础设置").BaseForm.Controls.Find("fwTree", True).Single()
        ' OnMouseUp is protected, so it is invoked by reflection; a right-button MouseUp lets the
        ' form's handler set which menu items are visible for the selected node.
        GetType(System.Windows.Forms.Control).GetMethod("OnMouseUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(t, {New MouseEventArgs(MouseButtons.Right, 1, 10, 10, 0)})
        Dim menu As WinForm.Strip = Form("基础设置").Strips("楼房树右键菜单")
        ' Only these seven items are checked, in this fixed order, so the arrays the callers
        ' expect must follow that order.
        Dim shown() As String = {"新增楼房", "编辑楼房", "删除楼房", "新增楼层", "编辑楼层", "删除楼层", "新增房间"}.Where(Function(n) menu.Items(n).Visible).ToArray()
        ' The menu is closed so that each right-click starts with the menu shut.
        menu.Close()
        Return shown
    End Function

    ''' <summary>Types the text into the tree's label edit box and ends the edit, as Enter does.</summary>
    Private Shared Sub TypeLabel(text As String)
        Dim t As System.Windows.Forms.TreeView = Form("基础设置").BaseForm.Controls.Find("fwTree", True).Single()
        ' This assumes a label edit is open: the tree then hosts exactly one TextBox, and Single()
        ' throws if there is none.
        t.Controls.OfType(Of System.Windows.Forms.TextBox)().Single().Text = text
        ' EndEdit(False) commits the edit rather than cancelling it, so the tree's label-edit
        ' handling checks and saves the name.
        t.SelectedNode.EndEdit(False)
    End Sub

    <Fact>
    Public Sub TheTreeMenuDeletesOnlyEmptyBuildingsAndFloorsAndRefusesUsedNames()
        Run(Sub()
                OpenProject()
                Dim a As Integer = Given.Building("A座", 0)
                Dim f1 As Integer = Given.Floor(a, "1层")
                Dim f2 As Integer = Given.Floor(a, "2层")
                Dim b As Integer = Given.Building("B座", 0)
                Given.Rooms(a, f1, 30, "单间", "101")
                Assert.Equal({"新增楼房"}, RightClick(0))
                Assert.Equal({"编辑楼房", "删除楼房", "新增楼层"}, RightClick(a))
                Assert.Equal({"编辑楼层", "删除楼层", "新增房间"}, RightClick(f1))

                ' A Yes is queued before each delete, so a confirmation is answered; the refusal
                ' messages come after it.
                Answer(DialogResult.Yes)
                MenuOn(a, "删除楼房")
                Assert.Equal("楼房下有楼层,不允许删除楼房,请先删除楼层!", Messages.Last())
                Answer(DialogResult.Yes)
                MenuOn(f1, "删除楼层")
                Assert.Equal("楼层下有房间,不允许删除楼层,请先删除房间!", Messages.Last())
                Answer(DialogResult.No)
                MenuOn(f2, "删除楼层")
                ' With No as the answer, f2 is still in use (usingState 1).
                Assert.Equal(1, Rows("ID = " & f2 & " and usingState = 1").Count)
                Answer(DialogResult.Yes)
                MenuOn(f2, "删除楼层")
                Assert.Equal("删除成功!", Messages.Last())
                ' No pending changes, so the deletion is already saved.
                Assert.False(OO_00oOO.DataTables("fangwuTable").HasChanges)
                Answer(DialogResult.Yes)
                MenuOn(b, "删除楼房")
                Assert.Equal("删除成功!", Messages.Last())
                ' Both deletions only clear usingState; the rows of f2 and B座 remain.
                Assert.Equal(2, Rows("usingState = 0 and ID in (" & f2 & "," & b & ")").Count)
                Assert.Equal({"A座"}, Tree().Nodes(0).Nodes.Select(Function(n) n.Text))
                Assert.Equal({"1层"}, Tree().Nodes(0).Nodes(0).Nodes.Select(Function(n) n.Text))

                ' Renaming: an empty name, or the name of another building (a deleted one too), is refused.
                MenuOn(a, "编辑楼房")
                TypeLabel("")
                Assert.Equal("名称不可以为空!", Messages.Last())
                MenuOn(a, "编辑楼房")
                ' B座 was deleted above, yet its name is still refused because the check also
                ' covers rows with usingState 0.
                TypeLabel("B座")
                Assert.Equal("已经有相同名称的楼房了", Messages.Last())
                Assert.Equal("A座", Tree().Nodes(0).Nodes(0).Text)
                Assert.Equal("A座", Rows("ID = " & a).Single()("fwName"))
                ' A new name is taken, also by 日常管理 showing that building.
                Form("Top").Controls("Btn_日常管理").PerformClick()
                Form("日常管理").Controls("fwLouFang").Value = "A座"
                MenuOn(a, "编辑楼房")
                TypeLabel("A栋")
                Assert.Equal("A栋", Tree().Nodes(0).Nodes(0).Text)
                Assert.Equal("A栋", Rows("ID = " & a).Single()("fwName"))
                ' The new name also reaches 日常管理's fwLouFang, because that form was showing the
                ' renamed building.
                Assert.Equal("A栋", Form("日常管理").Controls("fwLouFang").Value)
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub AFloorWithNoRoomsIsRenamedInTheTree()
        Run(Sub()
                OpenProject()
                Dim a As Integer = Given.Building("A座", 0)
                Dim top As Integer = Given.Floor(a, "三层")
                MenuOn(top, "编辑楼层")
                TypeLabel("顶层")
                Assert.Equal("顶层", Rows("ID = " & top).Single()("fwName"))
                ' The floor's group in the room list takes the new name too.
                Assert.Equal("顶层", Form("基础设置").Controls("fwLvw").Groups(0).Text)
                ' With every building deleted, 刷新树 shows the root alone.
                Answer(DialogResult.Yes)
                MenuOn(top, "删除楼层")
                Answer(DialogResult.Yes)
                MenuOn(a, "删除楼房")
                ' After the last building is deleted, 刷新树 rebuilds the tree with the root alone.
                Form("基础设置").Controls("btn_tree").PerformClick()
                Assert.Empty(Tree().Nodes(0).Nodes)
                CloseProject()
            End Sub)
    End Sub

    ''' <summary>
    ''' Clicks a cell of the grid (or, click False, presses F2 on it); where its editing starts, types
    ''' the value and ends the edit. False where no editing started.
    ''' </summary>
    Private Shared Function EditCell(grid As Table, row As Integer, col As String, value As Object, Optional click As Boolean = True) As Boolean
        Dim g As DataGridView = grid.Grid
        g.CurrentCell = g.Rows(row).Cells(col)
        If click Then
            ' OnCellClick is protected and is invoked by reflection, so the form's CellClick
            ' handlers run and decide whether editing starts.
            GetType(DataGridView).GetMethod("OnCellClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(g, {New DataGridViewCellEventArgs(g.CurrentCell.ColumnIndex, row)})
        Else
            ' BeginEdit(True) starts editing the way F2 does, selecting the cell's content.
            g.BeginEdit(True)
        End If
        ' If the form or the column keeps the cell out of edit mode, nothing is typed; callers
        ' assert False here to show that a cell is locked.
        If Not g.IsCurrentCellInEditMode Then Return False
        If g.EditingControl IsNot Nothing Then
            g.EditingControl.Text = CStr(value)
        Else
            ' Check-box cells have no editing control, so the value goes in through
            ' IDataGridViewEditingCell, and the cell is marked dirty so that EndEdit commits it.
            DirectCast(g.CurrentCell, IDataGridViewEditingCell).EditingCellFormattedValue = value
            g.NotifyCurrentCellDirty(True)
        End If
        ' Committing the edit runs the grid's end-edit handlers, which write the value to
        ' fangwuTable, where the asserts read it.
        g.EndEdit()
        Return True
    End Function

    <Fact>
    Public Sub BatchEditsRoomNamesAndAreasAndCopiesABuildingsSettingsToRoomsWithoutTheirOwn()
        Run(Sub()
                OpenProject()
                Dim a As Integer = Given.Building("A座", 0)
                Dim f1 As Integer = Given.Floor(a, "1层")
                Dim rooms() As Integer = Given.Rooms(a, f1, 20, "单间", "101", "102")
                Dim basic As WinForm.Form = Form("基础设置")
                Dim pigai As WinForm.ListBox = basic.Controls("Pigai")
                Dim grid As Table = OO_00oOO.Tables("基础设置_TablePigai")
                Given.SelectNode(f1)
                basic.Controls("Tab_loufang").SelectedIndex = 1

                ' 房间名字: a click on a name edits it.
                Assert.True(EditCell(grid, 0, "fwName", "101A"))
                Assert.Equal("101A", Rows("ID = " & rooms(0)).Single()("fwName"))
                ' 房间面积: a click on an area edits it; a name stays locked even through F2.
                pigai.Value = "房间面积"
                Assert.True(EditCell(grid, 1, "fwArea", "35.5"))
                Assert.Equal(35.5, CDbl(Rows("ID = " & rooms(1)).Single()("fwArea")))
                ' In 房间面积 mode the name column cannot be edited even through F2, so the name stays
                ' 102.
                Assert.False(EditCell(grid, 1, "fwName", "X", False))
                Assert.Equal("102", Rows("ID = " & rooms(1)).Single()("fwName"))
                ' Room 102 gets its own setting (收费提醒 shows IndSetting).
                pigai.Value = "收费提醒"
                ' Ticking IndSetting gives 102 its own settings, which keeps the building's later
                ' changes away from that room.
                Assert.True(EditCell(grid, 1, "IndSetting", True, False))
                Assert.Equal(1, Rows("IndSetting = 1").Count)

                ' The building's own row: its new type goes to its floor and to 101, not to 102.
                Given.SelectNode(a)
                pigai.Value = "房间类型"
                ' With a building selected, the grid shows the building's own row only.
                Assert.Equal(a, CInt(grid.Rows.Single()("ID")))
                ' A new type on the building's row is copied to its floor and to each room whose
                ' IndSetting is off, so 102 keeps 单间.
                Assert.True(EditCell(grid, 0, "housingType", "一房一厅", False))
                Assert.Equal("一房一厅", Rows("ID = " & f1).Single()("housingType"))
                Assert.Equal("一房一厅", Rows("ID = " & rooms(0)).Single()("housingType"))
                Assert.Equal("单间", Rows("ID = " & rooms(1)).Single()("housingType"))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub TheFloorCountOfANewBuildingStaysWithin0To30()
        Run(Sub()
                OpenProject()
                Form("新增楼房").Open()
                Dim count As WinForm.NumericComboBox = Form("新增楼房").Controls("楼层数量")
                Dim floors As Table = OO_00oOO.Tables("新增楼房_Table1")
                count.Value = 3
                ' Setting the count fills the floor list at once, naming floors 第 n 层 with the
                ' unit 套.
                Assert.Equal({"第 1 层", "第 2 层", "第 3 层"}, floors.Rows.Select(Function(r) CStr(r("楼层名称"))))
                Assert.All(floors.Rows, Sub(r) Assert.Equal("套", r("单位")))
                ' Values out of range are clamped: 40 becomes 30 floors and -2 becomes 0, leaving
                ' the list empty.
                count.Value = 40
                Assert.Equal(30, CInt(count.Value))
                Assert.Equal(30, floors.Rows.Count)
                Assert.Equal("第 30 层", floors.Rows(29)("楼层名称"))
                count.Value = -2
                Assert.Equal(0, CInt(count.Value))
                Assert.Equal(0, floors.Rows.Count)
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub ThePagesOf基础设置LoadTheTreeAndThePersonalSettings()
        Run(Sub()
                OpenProject()
                Dim a As Integer = Given.Building("A座", 1)
                Form("基础设置").Close()
                Form("基础设置").Open()
                ' Right after the form reopens the tree has no nodes; it is loaded only when page
                ' 0 is selected further down.
                Assert.Equal(0, Tree().Nodes.Count)
                Dim pages As WinForm.TabControl = Form("基础设置").Controls("TabControl1")
                pages.SelectedIndex = 1
                Dim seal As WinForm.CheckBox = Form("基础设置").Controls("票据印章")
                Assert.False(seal.Checked)
                seal.Checked = True
                ' Ticking 票据印章 saves its moren flag to the parameter table at once, so no changes
                ' are left pending.
                Assert.True(CBool(OO_00oOO.DataTables("parameter").Find("paraName = '票据印章'")("moren")))
                Assert.False(OO_00oOO.DataTables("parameter").HasChanges)

                pages.SelectedIndex = 0
                ' The tree node's Name holds the row ID as a string; page 0 selects the building
                ' again, with its floor below it.
                Assert.Equal(CStr(a), Tree().SelectedNode.Name)
                Assert.Equal({"1层"}, Tree().SelectedNode.Nodes.Select(Function(n) n.Text))
                CloseProject()
            End Sub)
    End Sub
End Class
