' Event handlers for a rental-property workbook: they build the building, floor and room tree, add
' fee items, open room forms, print, and drive the report and key-management views. Many handlers
' take the selected room from Tables("fangwuTable").Current, so that row must point at the
' intended room before they run. Tree node names carry IDs such as room, contract and building,
' and other handlers parse them back. Several handlers call PerformClick on a refresh button so
' that its logic lives in one place. Because of Option Compare Text, every string comparison with
' = or > here ignores case.
Option Compare Text

Imports Foxtable.OO_00oOO

Partial Public Module UserCode

    ''' <summary>
    ''' Adds one fee item as a set of CostSetting rows: one for the building chosen in the combo and
    ''' one for each of its rooms, all with the same senID and sortID. Cancelling the confirmation
    ''' or having no selection adds nothing.
    ''' </summary>
    Public Sub Al8kYt3fg3NGSBhpr(ByVal e As Foxtable.ControlEventArgs)
        '------在这里写您的代码----------
        '新增收费项
        Dim combo As Foxtable.WinForm.ComboBox = e.Form.Controls("freeloufang")
        Dim selectRow As Foxtable.DataRow = combo.SelectedItem

        If selectRow Is Nothing Then Exit Sub

        Dim result As DialogResult = MessageBox.Show("您确认要新增费用项目吗?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        If result = DialogResult.No Then Exit Sub

        Dim costtable As Foxtable.DataTable = DataTables("CostSetting")
        costtable.StopRedraw()
        ' IDs are assigned by hand, counting up from the current maximum. For example, if max(ID)
        ' is 40 and the building has rooms 11 and 12, the building row gets 41 and the room rows
        ' get 42 and 43.
        Dim costid As Integer = costtable.Compute("max(ID)")
        ' senID and sortID are the maxima over this building's rows (its own, roomID = building ID,
        ' and its rooms', lfID = building ID) plus one. For example, if those rows top out at senID
        ' 3, the building row and every room row all get 4, which ties them into one fee item.
        Dim senID As Integer = costtable.Compute("max(senID)", "lfID = " & selectRow("ID") & " or roomID = " & selectRow("ID")) + 1
        Dim sortID As Integer = costtable.Compute("max(sortID)", "lfID = " & selectRow("ID") & " or roomID = " & selectRow("ID")) + 1
        Dim newrow As Foxtable.Row = Tables("CostSetting").AddNew
        newrow("roomID") = selectRow("ID")
        ' lfID = 0 marks the building-level row. Room rows instead carry the building ID in lfID
        ' and their own room ID in roomID.
        newrow("lfID") = 0
        newrow("senID") = senID
        newrow("sortID") = sortID
        costid += 1
        newrow("ID") = costid

        ' Only fangwuTable rows whose louID is this building and whose levelType is the room level
        ' receive a copy.
        For Each drRoom As Foxtable.DataRow In DataTables("fangwuTable").Select("louID = " & selectRow("ID") & " and levelType = '房间'")
            newrow = Tables("CostSetting").AddNew

            newrow("roomID") = drRoom("ID")
            newrow("lfID") = selectRow("ID")
            newrow("senID") = senID
            newrow("sortID") = sortID
            costid += 1
            newrow("ID") = costid
        Next

        ' All the rows are saved in one call after the loop, and the table is then allowed to
        ' redraw.
        costtable.Save()
        costtable.ResumeRedraw()
        MessageBox.Show("费用项目新增成功!")
    End Sub

    Public Sub ANwn4fAuhgcDByrGj(ByVal e As Foxtable.FormEventArgs)
        '------在这里写您的代码----------
        '判断是否开启快速入门
        e.Form.Controls("不再提示").Checked = DataTables("parameter").Find("paraName = '快速入门'").Item("moren")
    End Sub

    ''' <summary>
    ''' A double-click is routed to the refresh button instead of repeating its logic.
    ''' </summary>
    Public Sub Apu0zZmpxkhjMumBN(ByVal e As Foxtable.ControlEventArgs)
        '------在这里写您的代码----------
        '双击刷新
        Dim btn As Foxtable.WinForm.Button = e.Form.Controls("Btn_sx")
        btn.PerformClick()
    End Sub

    ''' <summary>
    ''' The deposit form opens only when the current room row is marked as rented.
    ''' </summary>
    Public Sub AwwBoSbQjbOaFkJV7(ByVal e As Foxtable.ControlEventArgs)
        '------在这里写您的代码----------
        If Tables("fangwuTable").Current("rentalState") = True Then
            Forms("押金管理").Open
        Else
            MessageBox.Show("该房间还没出租,不可操作", "提示")
        End If
    End Sub

    ''' <summary>
    ''' Builds a three-level tree. Buildings have fuID 0, floors have fuID equal to the building ID,
    ''' and rooms have fuID equal to the floor ID. Only in-use, unbooked rows are shown, and only
    ''' rented rooms.
    ''' </summary>
    Public Sub AK9pb3fZyGpjwaGG5(ByVal e As Foxtable.FormEventArgs)
        '------在这里写您的代码----------
        '初始化房屋结构
        Dim table As Foxtable.Table = Tables("fangwuTable")
        Dim tv As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        tv.Nodes.Clear()
        ' With an empty table the tree is left cleared. Redraw was never stopped, so it needs no
        ' resume.
        If table.DataTable.DataRows.Count = 0 Then Exit Sub
        tv.StopRedraw()
        '添加楼
        For Each dr As Foxtable.DataRow In table.DataTable.Select("[fuID] = 0 And usingState = 1 and IsBook = 0")
            Dim noLou As Foxtable.WinForm.TreeNode = tv.Nodes.Add(dr.Item("ID"), dr.Item("fwName"), "Home.ico")
            For Each drFloor As Foxtable.DataRow In table.DataTable.Select("[fuID] = " & dr.Item("ID") & " And usingState = 1 and IsBook = 0")
                Dim noFlor As Foxtable.WinForm.TreeNode = noLou.Nodes.Add(drFloor.Item("ID"), drFloor.Item("fwName"), "Home.ico")
                '添加房间
                For Each drRoom As Foxtable.DataRow In table.DataTable.Select("[fuID] = " & drFloor.Item("ID") & " and usingState = 1 and IsBook = 0" & " and rentalState = 1")
                    ' Looks up the room's active contract so its ID and customer name can be
                    ' placed on the node.
                    Dim dr_Contract As Foxtable.DataRow = DataTables("RentManagement").Find("roomID = " & drRoom("ID") & " and ContractStatus = '在租'")
                    Dim RentID As String = ""
                    Dim CustomerName As String = ""
                    If dr_Contract IsNot Nothing Then
                        RentID = dr_Contract("ID")
                        Dim dr_rowCuntomer As Foxtable.DataRow = DataTables("customerInfo").Find("ID = " & dr_Contract("customerID"))
                        If dr_rowCuntomer IsNot Nothing Then
                            CustomerName = dr_rowCuntomer("customerName")
                        End If
                    End If
                    ' The node name packs "roomID|rentID|buildingID". For example, room 12 in
                    ' building 3 under contract 7 gives "12|7|3", or "12||3" when there is no
                    ' active contract. The text shows the room name, then " |", then the customer
                    ' name.
                    noFlor.Nodes.Add(drRoom.Item("ID") & "|" & RentID & "|" & drRoom.Item("louID"), drRoom.Item("fwName") & " |" & CustomerName, "Field.ico")
                Next
                ' Floors are checked only after their room loop, so a floor with no rented rooms
                ' ends up with zero children.
                If noFlor.Nodes.Count = 0 Then
                    '删除无房间的楼层
                    noFlor.Delete()
                End If
            Next
            noLou.Expand()
        Next
        tv.ResumeRedraw()
    End Sub

    ''' <summary>
    ''' Hands a fixed URI to the system through Process, so whichever handler is registered for that
    ''' scheme opens it.
    ''' </summary>
    Public Sub AthifzOdpAEFlC7Iw(ByVal e As Foxtable.ControlEventArgs)
        '------在这里写您的代码----------
        Dim p As New Foxtable.Process
        p.File = "tencent://message/?uin= 10000000"
        p.Start()
    End Sub

    ''' <summary>
    ''' Shows the current room's deposit price from CostSetting. When there is no deposit row, the
    ''' cell text stays unchanged.
    ''' </summary>
    Public Sub AYroMctyROGwna52e(ByVal e As Foxtable.FormattingEventArgs)
        '------在这里写您的代码----------
        '押金
        Dim costTable As Foxtable.Table = Tables("CostSetting")
        Dim dr As Foxtable.DataRow = costTable.DataTable.Find("roomID = " & Tables("fangwuTable").Current("ID") & "and freeName = '押金'")
        If dr IsNot Nothing Then
            e.Text = dr("Price")
        End If
    End Sub

    ''' <summary>
    ''' Discards all unsaved edits, including added rows, in both tables, then closes the form.
    ''' </summary>
    Public Sub AJhq5jFFFPFAZHUM7(ByVal e As Foxtable.ControlEventArgs)
        '------在这里写您的代码----------
        DataTables("fangwuTable").RejectChanges
        DataTables("CostSetting").RejectChanges
        e.Form.Close
    End Sub

    '打印输出按钮的Click事件，请把代码写在相应的事件过程之间
    Public Sub AeqVrAgI2oi1IICky(ByVal e As Foxtable.ControlEventArgs)
        '------在这里写您的代码----------
        Dim d As Foxtable.PrintDoc = e.Form.GernatePrintDoc()

        ' The printer name comes from the PrinterName row of the print-settings table, which the
        ' next handler fills into the form.
        d.PrinterName = DataTables("打印设置").Find("项目 = 'PrinterName'")("参数")
        d.Preview()
    End Sub

    ''' <summary>
    ''' Loads the installed printers and then the stored print settings into the form's controls.
    ''' </summary>
    Public Sub APfWSNvuNy8IgaXZQ(ByVal e As Foxtable.FormEventArgs)
        '------在这里写您的代码----------
        '设置打印机选择控件
        '初始化打印设置的打印机选择
        Dim s As String = ""
        Dim Combo As Foxtable.WinForm.ComboBox = e.Form.Controls("PrinterName")
        For Each p As String In InstalledPrinters
            s = s & "|" & p
        Next

        ' Each printer is appended with a leading "|", and Trim removes the extra separators. For
        ' example, printers A and B give "|A|B", which becomes "A|B". With no printers the combo
        ' is left as it was.
        If s.Trim("|") > "" Then
            Combo.ComboList = s.Trim("|")
            Combo.SelectedIndex = 0
        End If

        '将设置中心的各项参数设置到打印设置窗口中
        Dim dt As Foxtable.DataTable = DataTables("打印设置")
        For Each dr As Foxtable.DataRow In dt.DataRows
            ' The Landscape setting picks one of two radio buttons. For every other row, 项目 must
            ' be the name of a control on this form, and 参数 becomes its value.
            If dr("项目") = "Landscape" Then
                If CType(dr("参数"), Boolean) = True Then
                    e.Form.Controls("Landscape").Checked = True
                Else
                    e.Form.Controls("Rad_纵向").Checked = True
                End If
            Else
                e.Form.Controls(dr("项目")).Value = dr("参数")
            End If
        Next
    End Sub

    Public Sub AuxjkiNVDlXJ8Nu25(ByVal e As Foxtable.ControlEventArgs)
        '------在这里写您的代码----------
        '双击刷新
        Dim btn As Foxtable.WinForm.Button = e.Form.Controls("Btn_sx")
        btn.PerformClick()
    End Sub

    Public Sub ADmwfPzbqjcuRiDum(ByVal e As Foxtable.ControlEventArgs)
        '------在这里写您的代码-
        '在点击CheckBox时，它是否被选中（即：默认是没打勾，
        'checked为true,但是你点了checkbox控件，系统会自动改变checked的值）
        '未选中：checked值为false  选中：checked为true

        Dim dr As Foxtable.DataRow = DataTables("Waterfee").Find("roomID = " & Tables("fangwuTable").Current("ID") & "and rentID = " & Tables("RentManagement").Current("ID") & " and ChargeType  = '押金' and opType = '收费' and State = '正常'")
        If dr IsNot Nothing Then
            ' The checkbox state is stored in Houston. Both tables are then saved, and the "sx"
            ' button is clicked so the display refreshes.
            dr("Houston") = e.Sender.Checked
            DataTables("Waterfee").Save()
            DataTables("ChargeDetails").Save()

            Dim btn As Foxtable.WinForm.Button = e.Form.Controls("sx")
            btn.PerformClick()
        Else
            ' With no collected deposit, the box is forced back to unchecked, so it can never show
            ' a state that was not stored.
            e.Sender.Checked = False
            MessageBox.Show("还没收费,无法进账!", "提示")
        End If
    End Sub

    Public Sub Atp1z84CUk9NFmg9S(ByVal e As Foxtable.TopicLinkEventArgs)
        '------在这里写您的代码----------
        Dim tabControl As Foxtable.WinForm.TabControl = e.Form.Controls("TabControl1")
        ' Each link selects a tab. The two chart links also click their refresh button first, and
        ' both of them land on tab 0. An unknown link name changes no tab, but the icons below are
        ' still reset.
        Select Case e.Link.Name
            Case "每月收费情况图"
                Dim B1 As Foxtable.WinForm.Button = e.Form.Controls("btn1_刷新")
                B1.PerformClick
                tabControl.SelectedIndex = 0
            Case "各项费用占比图"
                Dim B2 As Foxtable.WinForm.Button = e.Form.Controls("btn2_刷新")
                B2.PerformClick
                tabControl.SelectedIndex = 0
            Case "本月"
                tabControl.SelectedIndex = 1
            Case "按年"
                tabControl.SelectedIndex = 2
            Case "客户信息统计"
                tabControl.SelectedIndex = 3
            Case "时段"
                tabControl.SelectedIndex = 4
            Case "按流水"
                tabControl.SelectedIndex = 5
            Case "房间流水"
                tabControl.SelectedIndex = 6
        End Select
        Dim topicPage As Foxtable.WinForm.TopicPage
        Dim topicLink As Foxtable.WinForm.TopicLink
        ' The clicked link gets the Accept icon. The link named 统计图 keeps the Chart icon, and
        ' every other link returns to the default icon.
        For Each topicPage In e.Sender.Pages
            For Each topicLink In topicPage.Links
                If topicLink.Name = e.Link.Name Then
                    topicLink.ImageFile = "Accept.ico"
                Else
                    If topicLink.Name = "统计图" Then
                        topicLink.ImageFile = "Chart.ico"
                    Else
                        topicLink.ImageFile = "1601.ico"
                    End If
                End If
            Next
        Next
    End Sub

    Public Sub A2qQidUKJU3OeeRZx(ByVal e As Foxtable.FormEventArgs)
        '------在这里写您的代码----------
        Dim treeView As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        ' Selecting node 0 assumes that the tree already holds at least one node when the form
        ' loads.
        treeView.SelectedNode = treeView.Nodes(0)
    End Sub

    Public Sub AgnvmNWBpPq3k1BZi(ByVal e As Foxtable.ControlEventArgs)
        '------在这里写您的代码----------
        Dim Subg As Foxtable.SubtotalGroup
        Dim tb As Foxtable.Table = Tables("门匙管理_Table1")
        ' Clearing first keeps groups from piling up when the selection changes more than once.
        tb.SubtotalGroups.Clear()

        If e.Sender.SelectedValue = "不统计" Then
            ' The "不统计" choice drops the totals and instead merges repeated room and tenant cells,
            ' sorted by room and then key type.
            With tb
                .ClearSubtotal()
                .MergeMode = Foxtable.MergeModeEnum.StartColumn
                .MergeCols.Clear()
                .MergeCols.Add("房间名称")
                .MergeCols.Add("租客名称")
                .MergeSort = "房间名称,门匙类型"
                .AllowMerge = True
            End With
        Else
            tb.GroupAboveData = False
            tb.TreeVisible = True
            tb.SpillNode = True

            ' The first group sums 数量 and 价格 for each value of the chosen column. The second
            ' group, on "*", adds a grand total, and it is added after the per-group subtotals.
            Subg = New Foxtable.SubtotalGroup
            Subg.Aggregate = Foxtable.AggregateEnum.Sum
            Subg.GroupOn = e.Sender.Value
            Subg.TotalOn = "数量,价格"
            Subg.Caption = "{0} 小计"
            tb.SubtotalGroups.Add(Subg)

            Subg = New Foxtable.SubtotalGroup
            Subg.Aggregate = Foxtable.AggregateEnum.Sum
            Subg.GroupOn = "*"
            Subg.TotalOn = "数量,价格"
            Subg.Caption = "总计"
            tb.SubtotalGroups.Add(Subg)

            tb.Subtotal()
        End If
    End Sub

    Public Sub AALyANpTB8tzNd3io(ByVal e As Foxtable.ControlEventArgs)
        '------在这里写您的代码----------
        e.Form.Close
    End Sub

    Public Sub A9tDFXhLuTxxOqD4U(ByVal e As Foxtable.ControlEventArgs)
        '------在这里写您的代码----------
        Dim d As Foxtable.PrintDoc = e.Form.GernatePrintDoc()
        d.PrinterName = DataTables("打印设置").Find("项目 = 'PrinterName'")("参数")
        d.Print()
    End Sub

    Public Sub AkFmoBybbBq8IjxKc(ByVal e As Foxtable.ControlEventArgs)
        '------在这里写您的代码----------
        Dim f As Foxtable.WinForm.ComboBox = e.Form.Controls("comb_xyb")
        Dim combselect As Foxtable.WinForm.ComboBox = e.Form.Controls("comb_xnf")
        If combselect.Value IsNot Nothing And f.Value IsNot Nothing Then
            Dim date1 As Date
            Dim date2 As Date
            ' The range covers the chosen year from 1 January through 31 December. It is only used
            ' after the year and the item have both been chosen.
            date1 = New Date(combselect.Value, 1, 1)
            date2 = New Date(combselect.Value, 12, 31)
            Dim YF As String = "记录日期 >= #" & date1 & "# and 记录日期 <= #" & date2 & "#"
            Dim selectLY As String, costID As String
            If f.Value IsNot Nothing Then
                selectLY = Vars("gtyb")
                ' The cost ID is element SelectedIndex + 1 of Vars("gtyb") split on "|". For
                ' example, "|8|9" splits into "", "8" and "9", so the first combo item maps to
                ' "8".
                costID = selectLY.Split("|")(f.SelectedIndex + 1)
            Else
                Exit Sub
            End If

            Tables("公摊管理").Filter = "费用ID = " & costID & "and " & YF
        Else
            ' Without both selections the filter uses ID -1, which matches no row unless such an
            ' ID exists.
            Tables("公摊管理").Filter = "费用ID = -1"
        End If
    End Sub

    Public Sub AzixjQN0ek0R861Q0(ByVal e As Foxtable.ControlEventArgs)
        '------在这里写您的代码----------
        If Tables("fangwuTable").Current("rentalState") = True Then
            ' Like the deposit button, this opens the cost query form only for a rented room.
            Forms("费用查询").Open
        Else
            MessageBox.Show("该房间还没出租,不可操作", "提示")
        End If
    End Sub

    Public Sub AmBr6PH4ePeq4TX02(ByVal e As Foxtable.TreeViewEventArgs)
        '------在这里写您的代码----------
        If e.Node.Level = 2 Then
            Dim dropbox As Foxtable.WinForm.DropDownBox = Forms("发放门匙").Controls("DropBox1")
            dropbox.Value = e.Node.ParentNode.ParentNode.Text & " - " & e.Node.ParentNode.Text & " - " & e.Node.Text
        End If
    End Sub

    Public Sub AYhAgIEm4oHKccMeA(ByVal e As Foxtable.ControlEventArgs)
        '------在这里写您的代码----------
        If e.Sender.SelectedNode.Level = 2 Then
            e.Form.DropDownBox.CloseDropdown()
        End If
    End Sub

    Public Sub AoPZJunErebheZbKy(ByVal e As Foxtable.ControlEventArgs)
        '------在这里写您的代码----------
        With Tables("水电管理_抄表统计")
            ' Steps the statistics table back one record, then clicks Button1 so the views that
            ' depend on it refresh.
            .Position -= 1
        End With

        Dim btn As Foxtable.WinForm.Button = e.Form.Controls("Button1")
        btn.PerformClick
    End Sub

    Public Sub AqSYIYydsW0TNxp67(ByVal e As Foxtable.TreeViewEventArgs)
        '------在这里写您的代码----------
        If e.Node.Level = 2 Then
            ' Same path-building as the key-issue picker, but it writes to the booking form's
            ' dropdown.
            Dim dropbox As Foxtable.WinForm.DropDownBox = Forms("订房登记").Controls("DropBox1")
            dropbox.Value = e.Node.ParentNode.ParentNode.Text & " - " & e.Node.ParentNode.Text & " - " & e.Node.Text
        End If
    End Sub

    Public Sub Ap3PYyE1bHUllx2cm(ByVal e As Foxtable.ControlEventArgs)
        '------在这里写您的代码----------
        If e.Sender.SelectedNode.Level = 2 Then
            e.Form.DropDownBox.CloseDropdown()
        End If
    End Sub

    ''' <summary>
    ''' Adds a meter reading row for the selected fee of the current room and then opens the entry
    ''' form. Nothing is added unless the room is rented.
    ''' </summary>
    Public Sub A9mz95C6oIxaV4pyc(ByVal e As Foxtable.ControlEventArgs)
        '------在这里写您的代码----------
        If Tables("fangwuTable").Current("rentalState") = False Then
            MessageBox.Show("请先入住登记", "提示")
        Else
            Dim treeView As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
            If treeView.Nodes.Count > 0 Then
                Dim dr_CostSetting As Foxtable.DataRow
                Dim table As Foxtable.Table = Tables("yibiao")
                Dim costTable As Foxtable.DataTable = DataTables("CostSetting")
                ' The selected node's Name is used as a senID. Together with the room ID, it picks
                ' that room's own CostSetting row for the fee item.
                dr_CostSetting = costTable.Find("senID = " & treeView.SelectedNode.Name & _
                    "and roomID = " & Tables("fangwuTable").Current("ID"))
                ' If no setting matches, no row is added, but the entry form below still opens.
                If dr_CostSetting IsNot Nothing Then
                    Dim row As Foxtable.Row
                    row = table.AddNew
                    ' The new ID is the row's own _Identify counter (unique, never reused).
                    row("ID") = row("_Identify")
                    row("roomID") = dr_CostSetting("roomID")
                    row("lfID") = dr_CostSetting("lfID")
                    row("freeID") = dr_CostSetting("ID")
                    row("senID") = dr_CostSetting("senID")

                    Dim dr_Contract As Foxtable.DataRow = DataTables("RentManagement").Find("roomID = " & dr_CostSetting("roomID") & " and ContractStatus = '在租'")
                    If dr_Contract IsNot Nothing Then
                        ' The contract ID is filled in only when the room has an active contract.
                        ' Otherwise rentID is left as it is.
                        row("rentID") = dr_Contract("ID")
                    End If

                    row("freeType") = dr_CostSetting("freeType")
                    row("Price") = dr_CostSetting("Price")
                    row("addDate") = Date.Today
                    row("freeName") = dr_CostSetting("freeName")
                    row("ybName") = dr_CostSetting("ybName")
                End If
            Else
                ' An empty tree means no meter fees are set up. The user is warned, and the entry
                ' form is not opened.
                MessageBox.Show("未添加仪表费用,请到基础设置中设置!", "提示")
                Exit Sub
            End If
            Forms("录入").Open
        End If
    End Sub

End Module
