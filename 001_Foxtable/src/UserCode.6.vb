' Event handlers for Foxtable forms. They build a property tree from fangwuTable using the parent
' link fuID, set up a bookings grid, and add key or card issue rows for a tenant picked in another
' form. They also fill a year list from meter reading dates and list current tenants for a
' building. Several handlers call PerformClick on a button so that its own handler does the
' loading. Option Compare Text makes string comparisons such as fwName = e.Sender.Text and "全部"
' ignore case.
Option Compare Text

Partial Public Module UserCode
    ''' <summary>
    ''' Rebuilds fwTree under one root node. Each active row with fuID = 0 becomes a child of the
    ''' root, and the active rows whose fuID equals that row's ID become its children, both ordered
    ''' by ID. Each node's Name is the row's ID.
    ''' </summary>
    Public Sub Agsis6h0zL1ch2gYi(ByVal e As Foxtable.ControlEventArgs)
        Dim dt As Table = Tables("fangwuTable")
        Dim tv As WinForm.TreeView = Forms("基础设置").Controls("fwTree")
        tv.Nodes.Clear()
        Dim tNode As WinForm.TreeNode = tv.Nodes.Add("我的楼房", "我的物业", "Home.ico")
        Dim mNode As WinForm.TreeNode
        ' An empty table leaves only the root node, and the exit comes before StopRedraw, so no
        ' ResumeRedraw is owed.
        If dt.DataTable.DataRows.Count = 0 Then
            Exit Sub
        End If
        ' Paired with ResumeRedraw at the end, so the tree repaints once after every node is
        ' added.
        tv.StopRedraw()
        For Each dr As DataRow In dt.DataTable.Select("[fuID] = 0 and usingState = 1", "ID")
            mNode = tNode.Nodes.Add(dr.Item("ID"), dr.Item("fwName"), "Home.ico")
            For Each dr1 As DataRow In dt.DataTable.Select("[fuID] = " & dr.Item("ID") & " and usingState = 1", "ID")
                mNode.Nodes.Add(dr1.Item("ID"), dr1.Item("fwName"), "Field.ico")
            Next
            ' A building whose name equals the sender's caption is selected and expanded, so
            ' refreshing from a named control reopens that building.
            If dr.Item("fwName") = e.Sender.Text Then
                tv.SelectedNode = mNode
                mNode.ExpandAll()
            End If
        Next
        ' When the caption is neither a building name nor 刷新树, no node is selected.
        If e.Sender.Text = "刷新树" AndAlso tv.Nodes(0).Nodes.Count > 0 Then
            ' Selects the first active top-level building, Nodes(0).Nodes(0), where there is one.
            tv.SelectedNode = tv.Nodes(0).Nodes(0)
            tv.Nodes(0).Nodes(0).Expand()
        End If
        tv.ResumeRedraw()

    End Sub

    ''' <summary>
    ''' Defines an in-memory table with nine data columns and four action columns, builds it, and
    ''' binds it to this form's Table1. The 刷新 click then loads the data.
    ''' </summary>
    Public Sub ABKZpJfeT794LU6rv(ByVal e As Foxtable.FormEventArgs)
        Dim dtb As New DataTableBuilder("订房")
        With dtb
            .AddDef("合同ID", GetType(Double))
            .AddDef("房间ID", GetType(Double))
            .AddDef("订金流水号", GetType(String))
            .AddDef("订房日期", GetType(Date))
            .AddDef("预计入住日期", GetType(Date))
            .AddDef("预订房间", GetType(String))
            .AddDef("客户名称", GetType(String))
            .AddDef("联系电话", GetType(String))
            .AddDef("收取订金", GetType(Double))
            .AddDef("打印收据", GetType(String), "", "操作_打印收据")
            .AddDef("入住", GetType(String), "", "操作_入住")
            .AddDef("延期", GetType(String), "", "操作_延期")
            .AddDef("违约", GetType(String), "", "操作_违约")
            .Build(True)
        End With
        Dim Table As Table = Tables(e.Form.Name & "_Table1")
        With Table
            .DataSource = dtb.BuildDataSource()
            ' The argument alternates column name and width, for example 预订房间 at 140.
            .SetColVisibleWidth("预订房间|140|客户名称|110|联系电话|110|订房日期|105|预计入住日期|110|收取订金|90|打印收据|70|入住|50|延期|50|违约|50")
            .ExtendLastCol = True
            For Each c As Col In .Cols
                c.TextAlign = TextAlignEnum.Center
            Next
        End With
        Dim btn As WinForm.Button = e.Form.Controls("刷新")
        ' Runs the 刷新 button's click handler, so filling the grid stays in that one handler.
        btn.PerformClick()
    End Sub

    ''' <summary>
    ''' Throws away unsaved edits in both tables so that pending changes are not kept.
    ''' </summary>
    Public Sub AOAYEhkr7xum7rVu9(ByVal e As Foxtable.FormEventArgs)
        DataTables("RentManagement").RejectChanges()
        DataTables("customerInfo").RejectChanges()
    End Sub

    Public Sub AD85EpFOISmJ5jlxv(ByVal e As Foxtable.BeforeGetImageEventArgs)
        ' An empty image file name falls back to 2.jpg.
        If e.File = "" Then
            e.File = "2.jpg"
        End If
    End Sub

    ''' <summary>
    ''' Adds one hot-water card row (热水卡) for the tenant selected in 选租客房间. Only a level-2 node is
    ''' accepted. Its Name is split on "|" into room, contract and louID: "12|305|3" gives 房间ID 12,
    ''' 合同ID 305, louID 3. Type and price come from the matching 门匙设置 row.
    ''' </summary>
    Public Sub A1L6jJMZpnLVpmHzT(ByVal e As Foxtable.ControlEventArgs)
        If Forms("选租客房间").Opened Then
            Dim TreeView = CType(Forms("选租客房间").Controls("TreeView1"), WinForm.TreeView)
            If TreeView.SelectedNode Is Nothing Then
                MessageBox.Show("请选择客户!", "提示")
                Exit Sub
            End If
            If TreeView.SelectedNode.Level = 2 Then
                Dim id As String = TreeView.SelectedNode.Name
                Dim dt As Table = Tables("门匙设置")
                Dim Table As Table = Tables(e.Form.Name & "_Table1")
                Dim dr As DataRow = dt.DataTable.Find("门匙类型 = '热水卡'")

                Dim r As Row = Table.AddNew
                r("房间ID") = id.Split("|")(0)
                r("合同ID") = id.Split("|")(1)
                r("louID") = id.Split("|")(2)
                r("类型") = dr.Item("门匙类型")
                r("价格") = dr.Item("价格")
                r("数量") = 1
                r("发放日期") = Date.Today
            Else
                MessageBox.Show("请选择客户!", "提示")
                Exit Sub
            End If
        Else
            MessageBox.Show("请选择客户!", "提示")
        End If

    End Sub

    ''' <summary>
    ''' Shows only the charge-setting rows of the parameter table.
    ''' </summary>
    Public Sub AecG4kBTYqckDDwNZ(ByVal e As Foxtable.FormEventArgs)
        Tables(e.Form.Name & "_Table1").Filter = "paraType = '收费设置'"
    End Sub

    ''' <summary>
    ''' Same flow as the hot-water card handler, but uses the 电子钥匙 row of 门匙设置.
    ''' </summary>
    Public Sub A3q8QpJvpocHcNCr2(ByVal e As Foxtable.ControlEventArgs)
        If Forms("选租客房间").Opened Then
            Dim TreeView = CType(Forms("选租客房间").Controls("TreeView1"), WinForm.TreeView)
            If TreeView.SelectedNode Is Nothing Then
                MessageBox.Show("请选择客户!", "提示")
                Exit Sub
            End If
            If TreeView.SelectedNode.Level = 2 Then
                Dim id As String = TreeView.SelectedNode.Name
                Dim dt As Table = Tables("门匙设置")
                Dim Table As Table = Tables(e.Form.Name & "_Table1")
                Dim dr As DataRow = dt.DataTable.Find("门匙类型 = '电子钥匙'")
                Dim r As Row = Table.AddNew
                r("房间ID") = id.Split("|")(0)
                r("合同ID") = id.Split("|")(1)
                r("louID") = id.Split("|")(2)
                r("类型") = dr.Item("门匙类型")
                r("价格") = dr.Item("价格")
                r("数量") = 1
                r("发放日期") = Date.Today
            Else
                MessageBox.Show("请选择客户!", "提示")
                Exit Sub
            End If
        Else
            MessageBox.Show("请选择客户!", "提示")
        End If

    End Sub

    ''' <summary>
    ''' Fills comb_xnf with every year from the earliest to the latest addDate in yibiao for the
    ''' selected building. When the sender is not 全部, only the chosen meter counts. The list ends by
    ''' clicking btn_cx.
    ''' </summary>
    Public Sub AjOOLb2eTDmfkiZyl(ByVal e As Foxtable.ControlEventArgs)
        Dim Table As DataTable = DataTables("yibiao")
        Dim lfcomb As WinForm.ComboBox = e.Form.Controls("Comb_选楼房")
        Dim xnfcomb As WinForm.ComboBox = e.Form.Controls("comb_xnf")
        Dim dr_lf As DataRow = lfcomb.SelectedItem
        Dim meterID As WinForm.Label = e.Form.Controls("费用senID")
        Dim dr As DataRow
        Dim year As Integer
        Dim maxYear As Integer
        Dim datevalue As Date
        Dim senID As String
        If e.Sender.Value IsNot Nothing Then
            ' The label holds meter IDs joined by "|" in the same order as the combo items, so
            ' index 2 picks the third ID.
            senID = meterID.Text.Split("|")(e.Sender.SelectedIndex)
        Else
            Exit Sub
        End If
        If dr_lf Is Nothing Then Exit Sub
        If e.Sender.Value = "全部" Then
            ' Find with sort addDate returns the earliest row, and the DESC search below returns
            ' the latest. For example, 2021 and 2023 give the items 2021, 2022 and 2023.
            dr = Table.Find("lfID = " & dr_lf.Item("ID"), "addDate")
        Else
            dr = Table.Find("lfID = " & dr_lf.Item("ID") & "and senID = " & senID, "addDate")
        End If
        If dr IsNot Nothing Then
            datevalue = dr.Item("addDate")
            year = datevalue.Year
        Else
            ' Year 0 marks no readings. The combo is then left empty and no index is set.
            year = 0
        End If
        If e.Sender.Value = "全部" Then
            dr = Table.Find("lfID = " & dr_lf.Item("ID"), "addDate DESC")
        Else
            dr = Table.Find("lfID = " & dr_lf.Item("ID") & "and senID = " & senID, "addDate DESC")
        End If
        If dr IsNot Nothing Then
            datevalue = dr.Item("addDate")
            maxYear = datevalue.Year
        End If
        xnfcomb.ComboList = ""
        If year <> 0 Then
            For n As Integer = year To maxYear
                xnfcomb.ComboList = xnfcomb.ComboList & "|" & n
            Next
            xnfcomb.SelectedIndex = 0
        End If
        Dim Btn_cx As WinForm.Button = e.Form.Controls("btn_cx")
        Btn_cx.PerformClick()
    End Sub

    ''' <summary>
    ''' Appends one row to the tenant list for each 在租 contract of the building in Comb_lf. Rows
    ''' already in the list stay, so each run adds more.
    ''' </summary>
    Public Sub AdTzzZ7idamyYj4PA(ByVal e As Foxtable.ControlEventArgs)
        Dim lfcombo As WinForm.ComboBox = e.Form.Controls("Comb_lf")
        Dim dr As DataRow
        Dim dta As Table = Tables(e.Form.Name & "_Table_租户列表")
        Dim R As Foxtable.Row
        Dim L1 As New List(Of DataRow)
        dr = lfcombo.SelectedItem
        L1 = DataTables("RentManagement").Select("ContractStatus = '在租' and louID = " & dr.Item("ID"))
        For Each dr2 As DataRow In L1
            R = dta.AddNew
            ' A room or customer that can't be found leaves those cells empty while the row is
            ' still added.
            dr = DataTables("fangwuTable").Find("ID = " & dr2.Item("roomID"))
            If dr IsNot Nothing Then
                R.Item("房间名称") = dr.Item("fwName")
                R.Item("房间ID") = dr.Item("ID")
            End If
            dr = DataTables("customerInfo").Find("ID = " & dr2.Item("customerID"))
            If dr IsNot Nothing Then
                R.Item("租户名称") = dr.Item("customerName")
                R.Item("租户电话") = dr.Item("Tell")
                R.Item("租户ID") = dr.Item("ID")
            End If
        Next
    End Sub

    Public Sub AdlPWImyWQIxqZzBt(ByVal e As Foxtable.ControlEventArgs)
        ' Clears the search box so typing starts from empty.
        e.Form.Controls("TextBox1").Text = ""
    End Sub

    Public Sub ATYwika4BeDJEktRT(ByVal e As Foxtable.ControlEventArgs)
        ' Puts the prompt text back only when the box was left empty, which keeps typed search
        ' text.
        If e.Form.Controls("TextBox1").Text = "" Then
            e.Form.Controls("TextBox1").Text = "输入房号,租客姓名或电话查找"
        End If
    End Sub

End Module
