''' <summary>
''' Buildings, floors and rooms for any test, made as a user of 基础设置 makes them (the project must be
''' open). Building and floor IDs are fangwuTable IDs, as the tree's node names are.
''' </summary>
Public Module Given

    ''' <summary>Adds a building (新增楼房 in 基础设置, name and NCfree fee items in 编辑楼房) and its floors
    ''' 1层 .. n层 (新增楼层 on the building's node); returns the building's ID.</summary>
    Public Function Building(name As String, Optional floors As Integer = 1, Optional feeItems As Integer = 0) As Integer
        Dim f As WinForm.Form = OO_00oOO.Forms("基础设置")
        If Not f.Opened Then OO_00oOO.Forms("Top").Controls("Btn_基础设置").PerformClick()
        f.Controls("新增楼房").PerformClick()
        Dim edit As WinForm.Form = OO_00oOO.Forms("编辑楼房")
        edit.Controls("TextName").Value = name
        edit.Controls("NCfree").Value = feeItems
        edit.Controls("确定").PerformClick()
        Dim id As Integer = IdOf(name, 0)
        For i As Integer = 1 To floors
            Floor(id, i & "层")
        Next
        Return id
    End Function

    ''' <summary>Adds a floor to the building (新增楼层 with its node selected); returns the floor's ID.</summary>
    Public Function Floor(building As Integer, name As String) As Integer
        Dim f As WinForm.Form = OO_00oOO.Forms("基础设置")
        SelectNode(building)
        f.Controls("新增楼层").PerformClick()
        Dim edit As WinForm.Form = OO_00oOO.Forms("编辑楼房")
        edit.Controls("TextName").Value = name
        edit.Controls("确定").PerformClick()
        Return IdOf(name, building)
    End Function

    ''' <summary>
    ''' Adds rooms of one area and type to a floor; returns their IDs. No form of the code makes rooms: a
    ''' user adds them as rows of the main table fangwuTable (the host's 增加行) and types the cells the
    ''' code reads rooms by (levelType 房间, fuID the floor, louID the building).
    ''' </summary>
    Public Function Rooms(building As Integer, floor As Integer, area As Double, type As String, ParamArray names() As String) As Integer()
        OO_00oOO.MainTable = OO_00oOO.Tables("fangwuTable")
        Dim ids As New List(Of Integer)
        For Each n As String In names
            DirectCast(Host.MainWindow, Object).AddRow.PerformClick()
            Dim r As Row = OO_00oOO.Tables("fangwuTable").Current
            r("fuID") = floor
            r("louID") = building
            r("fwName") = n
            r("levelType") = "房间"
            r("fwArea") = area
            r("housingType") = type
            r("usingState") = 1
            r("addDate") = Date.Today
            ids.Add(CInt(r("ID")))
        Next
        OO_00oOO.DataTables("fangwuTable").Save()
        Return ids.ToArray()
    End Function

    ''' <summary>Checks a tenant into a free room through 入住登记 (picked in 日常管理, then 房间管理's room menu), as a
    ''' user does; returns the contract's ID (checked in today unless checkIn is given).</summary>
    Public Function Tenant(room As Integer, name As String, Optional tell As String = "13800000000", Optional months As Integer = 12, Optional checkIn As Date = Nothing) As Integer
        Pick(room)
        Menu("出租管理", "入住登记")
        Dim f As WinForm.Form = OO_00oOO.Forms("入住登记")
        f.Controls("customerName").Value = name
        f.Controls("Tell").Value = tell
        If checkIn = Nothing Then checkIn = Date.Today
        f.Controls("CheckInDate").Value = checkIn
        f.Controls("Term").Value = months
        f.Controls("outDay").Value = checkIn.AddMonths(months)
        f.Controls("Btn_Save").PerformClick()
        Return CInt(OO_00oOO.Tables("RentManagement").Current("ID"))
    End Function

    ''' <summary>Selects the building's or floor's node in 基础设置's tree, as a click on it does.</summary>
    Public Sub SelectNode(id As Integer)
        Dim tree As WinForm.TreeView = OO_00oOO.Forms("基础设置").Controls("fwTree")
        tree.SelectedNode = Find(tree.Nodes, CStr(id))
    End Sub

    Private Function Find(nodes As WinForm.TreeNodes, name As String) As WinForm.TreeNode
        For Each n As WinForm.TreeNode In nodes
            If n.Name = name Then Return n
            Dim inner As WinForm.TreeNode = Find(n.Nodes, name)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    Private Function IdOf(name As String, parent As Integer) As Integer
        Return CInt(OO_00oOO.DataTables("fangwuTable").Select("fuID = " & parent & " and usingState = 1").First(Function(r) CStr(r("fwName")) = name)("ID"))
    End Function
    ''' <summary>
    ''' Charges the room under its latest contract through 记账-收费 (from 房间管理's menu), as a user does:
    ''' the room and contract picked, each named fee ticked with its quantity (name, quantity, name, quantity ..),
    ''' dated today, the serial typed, 确认 clicked. Returns the serial.
    ''' </summary>
    Public Function Charge(room As Integer, serial As String, ParamArray feeQuantities() As Object) As String
        Pick(room)
        Menu("收费记账")
        Dim f As WinForm.Form = OO_00oOO.Forms("记账-收费")
        Dim lines As Table = OO_00oOO.Tables("记账-收费_ChTable")
        For i As Integer = 0 To feeQuantities.Length - 1 Step 2
            Dim row As Integer = lines.FindRow("freeName = '" & CStr(feeQuantities(i)) & "'")
            ClickCell(lines, row, "select")
            EditCell(lines, row, "shuliang", feeQuantities(i + 1))
        Next
        f.Controls("dtp_收费日期").Value = Date.Today
        f.Controls("流水号").Value = serial
        f.Controls("确认").PerformClick()
        Return serial
    End Function

    ''' <summary>
    ''' Picks the room in 日常管理's room list (opened from Top, its building chosen, the status checked), as a
    ''' user does: 定位 makes the room, its live contract and tenant current and shows 房间管理.
    ''' </summary>
    Public Sub Pick(room As Integer)
        Dim daily As WinForm.Form = OO_00oOO.Forms("日常管理")
        If Not daily.Opened Then OO_00oOO.Forms("Top").Controls("Btn_日常管理").PerformClick()
        Dim rooms As DataTable = OO_00oOO.DataTables("fangwuTable")
        daily.Controls("fwLouFang").Value = rooms.Find("ID = " & CInt(rooms.Find("ID = " & room)("louID")))("fwName")
        daily.Controls("Btn_状态检查").PerformClick()
        Dim list As Windows.Forms.ListView = daily.BaseForm.Controls.Find("fwLvw", True).Single()
        list.SelectedItems.Clear()
        list.Items(CStr(room)).Selected = True
    End Sub

    ''' <summary>Right-clicks 房间管理 for its room menu and clicks the item.</summary>
    Public Sub Menu(ParamArray path() As String)
        Dim strip As WinForm.Strip = OO_00oOO.Forms("房间管理").Strips("房间管理菜单")
        Dim window As Windows.Forms.Form = OO_00oOO.Forms("房间管理").BaseForm
        window.ContextMenuStrip.Show(window, Drawing.Point.Empty)
        Dim item As WinForm.StripItem = strip.Items(path(0))
        For i As Integer = 1 To path.Length - 1
            item = item.Items(path(i))
        Next
        item.PerformClick()
        strip.Close()
    End Sub

    ''' <summary>A user's click on a grid cell.</summary>
    Public Sub ClickCell(table As Table, row As Integer, col As String)
        Dim g As Windows.Forms.DataGridView = table.Grid
        Dim m As Reflection.MethodInfo = GetType(Windows.Forms.DataGridView).GetMethod("OnCellClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        m.Invoke(g, {New Windows.Forms.DataGridViewCellEventArgs(g.Columns(col).Index, row)})
    End Sub

    ''' <summary>A user's double-click on a grid cell.</summary>
    Public Sub DoubleClickCell(table As Table, row As Integer, col As String)
        Dim g As Windows.Forms.DataGridView = table.Grid
        Dim m As Reflection.MethodInfo = GetType(Windows.Forms.DataGridView).GetMethod("OnCellDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        m.Invoke(g, {New Windows.Forms.DataGridViewCellEventArgs(g.Columns(col).Index, row)})
    End Sub

    ''' <summary>A user's edit of a grid cell: editing starts (PrepareEdit may refuse), the value is typed, the cell left.</summary>
    Public Sub EditCell(table As Table, row As Integer, col As String, value As Object)
        Dim g As Windows.Forms.DataGridView = table.Grid
        g.CurrentCell = g.Rows(row).Cells(col)
        If g.BeginEdit(True) Then
            If g.EditingControl IsNot Nothing Then g.EditingControl.Text = CStr(value) Else g.CurrentCell.Value = value
            table.FinishEditing()
        End If
    End Sub
End Module
