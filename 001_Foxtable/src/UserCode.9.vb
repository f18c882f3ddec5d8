' Event handlers for a rental management app built on Foxtable forms. They cover buildings,
' floors, rooms, meters, rent, customers and contract printing. Many handlers do little
' themselves: they click a named button on the same form or another form with PerformClick, so the
' real work runs in that button's click code. Cancel, close and open handlers call RejectChanges
' or Reject on shared tables such as fangwuTable, RentManagement and customerInfo, so unsaved
' edits are discarded. Option Compare Text makes the string equality tests below, such as the
' Select Case titles, ignore case.
Option Compare Text

Imports System.Drawing
Imports System.Windows.Forms

Partial Public Module UserCode

    ''' <summary>
    ''' Runs the form's refresh by clicking its btn_sx button. The form must have a control with
    ''' that name.
    ''' </summary>
    Public Sub ClickRefresh(ByVal e As Foxtable.ControlEventArgs)
        Dim btn As WinForm.Button = CType(e.Form.Controls("btn_sx"), WinForm.Button)
        btn.PerformClick()
    End Sub

    Public Sub RoomState_AfterOpen(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("未租").Checked = True
    End Sub

    Public Sub StateOption_CheckedChanged(ByVal e As Foxtable.ControlEventArgs)
        ' Only the option that becomes checked acts, because unchecking the previous option also
        ' raises CheckedChanged. Its caption is passed through the 刷新 button's Text, so that
        ' button's click code can read which state was chosen.
        If e.Sender.Checked = True Then
            Dim btn As WinForm.Button = CType(e.Form.Controls("刷新"), WinForm.Button)
            btn.Text = e.Sender.Text
            btn.PerformClick()
        End If
    End Sub

    Public Sub CloseForm_Click(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    Public Sub Building_SelectedChanged(ByVal e As Foxtable.ControlEventArgs)
        Dim btnCheck As WinForm.Button
        Dim txtSearch As WinForm.TextBox
        Dim buildingRow As DataRow
        Dim cmbFloor As WinForm.ComboBox
        Dim cmbBuilding As WinForm.ComboBox = CType(e.Form.Controls("fwLouFang"), WinForm.ComboBox)
        ' The building combo's items are DataRows, so the selected building's ID is read straight
        ' from the row.
        buildingRow = CType(cmbBuilding.SelectedItem, DataRow)
        cmbFloor = CType(e.Form.Controls("fwLouCeng"), WinForm.ComboBox)
        ' The floor list holds fangwuTable rows whose fuID is the selected building's ID and whose
        ' usingState is 1, with ID as the value column.
        cmbFloor.ComboList = DataTables("fangwuTable").GetComboListString("fwName", "[fuID] = " & buildingRow.Item("ID") & "and usingState = 1", "ID")
        ' 全部 is inserted ahead of the floors at index 0 and selected, so the floor choice starts
        ' at all floors.
        cmbFloor.Items.Insert(0, "全部")
        cmbFloor.SelectedValue = "全部"
        ' The status check runs before the search filter is applied.
        btnCheck = CType(e.Form.Controls("Btn_状态检查"), WinForm.Button)
        btnCheck.PerformClick()
        Dim btnRefresh As WinForm.Button
        Dim t As Table = Tables(e.Form.Name & "_房屋情况表")
        txtSearch = CType(e.Form.Controls("TextBox1"), WinForm.TextBox)
        ' The hint text in the search box counts as empty, so it clears the filter instead of
        ' searching for the hint itself.
        If txtSearch.Text = "" Or txtSearch.Text = "输入房号,租客姓名或电话查找" Then
            t.Filter = ""
        Else
            ' Single quotes are doubled so the text cannot break the filter literal, then wrapped
            ' in % wildcards. For example, O'Neil becomes '%O''Neil%'.
            Dim likeValue As String = "'%" & txtSearch.Text.Replace("'", "''") & "%'"
            t.Filter = "住户名称 Like " & likeValue & "or 联系电话 Like " & likeValue & "or 房屋名称 Like " & likeValue & "or 房屋别名 Like " & likeValue & "or 房屋类型 Like " & likeValue & "or 性别 Like " & likeValue & "or 房屋别名 Like " & likeValue
            ' The count is read from 日常管理_房屋情况表, which is t only when this form is named 日常管理.
            e.Form.Controls("选择说明").Text = txtSearch.Text & "找到 【" & Tables("日常管理_房屋情况表").Rows.Count & "】 间房屋"
        End If
        ' The final refresh button is clicked after the filter is set, so it works on the filtered
        ' rows.
        btnRefresh = CType(e.Form.Controls("fw_sx_cz"), WinForm.Button)
        btnRefresh.PerformClick()
    End Sub

    Public Sub CustomerInfo_AfterOpen(ByVal e As Foxtable.FormEventArgs)
        ' Pending edits in both tables are discarded on open, so the form starts from saved data.
        DataTables("RentManagement").RejectChanges()
        DataTables("customerInfo").RejectChanges()
    End Sub

    Public Sub HouseManage_AfterOpen(ByVal e As Foxtable.FormEventArgs)
        ' The 基础设置 form's btn_sx caption is used as this form's title, and that title picks the
        ' mode. Any title other than the two cases leaves the label and btn_free unchanged.
        e.Form.Text = CStr(Forms("基础设置").Controls("btn_sx").Text)
        Dim tvsc As WinForm.TreeView
        Dim sm As WinForm.Label = CType(e.Form.Controls("shuoming"), WinForm.Label)
        tvsc = CType(Forms("基础设置").Controls("fwTree"), WinForm.TreeView)
        Select Case e.Form.Text
            Case "新增楼房"
                sm.Text = "在【我的楼房】下添加楼房"
                e.Form.Controls("btn_free").Visible = True
            Case "新增楼层"
                ' New-floor mode needs a node selected in 基础设置's fwTree, since its text names the
                ' building.
                sm.Text = "在【 " & tvsc.SelectedNode.Text & " 】添加楼层"
                e.Form.Controls("btn_free").Visible = False
        End Select
    End Sub

    '楼房管理关闭点取消的时候，先回滚，因为在楼房管理里添加楼房或楼层的时候，fangwuTable已经编辑
    Public Sub HouseManage_Closing(ByVal e As Foxtable.FormEventArgs)
        DataTables("fangwuTable").RejectChanges()
    End Sub

    Public Sub ValueAsText_Format(ByVal e As Foxtable.FormattingEventArgs)
        ' Shows the raw value converted with CStr instead of the column's own format.
        e.Text = CStr(e.Value)
    End Sub

    Public Sub IdCardBox_Enter(ByVal e As Foxtable.ControlEventArgs)
        e.Sender.ShowToolTip("请输入身份证号码!")
    End Sub

    Public Sub IdCardBox_Leave(ByVal e As Foxtable.ControlEventArgs)
        e.Sender.HideToolTip()
    End Sub

    Public Sub MeterBuilding_SelectedChanged(ByVal e As Foxtable.ControlEventArgs)
        Dim dt As DataTable
        Dim dr As DataRow
        Dim ymb As WinForm.ComboBox
        Dim str As String
        ymb = CType(e.Form.Controls("仪表选择"), WinForm.ComboBox) '仪表编号

        dt = DataTables("fangwuTable")
        dr = CType(e.Sender.SelectedItem, DataRow)
        ' Each entry is freeName, Price, Unit for the selected building's cost items that are
        ' marked selected and billed by usage, quota or tiers.
        Dim list As List(Of String()) = DataTables("CostSetting").GetValues("freeName|Price|Unit", " lfID = " & dr.Item("ID") & " and selected = 1 and (freeType= '用量计费 ' or freeType= '限额计费 ' or freeType= '阶梯计费 ')", "")
        If list.Count > 0 Then
            For Each item As String() In list

                ' Each item becomes "|name  (priceunit)". For example, 水, 3, 吨 gives "|水  (3吨)".
                ' The Trim below removes the leading separator.
                str &= "|" & item(0) & "  (" & item(1) & item(2) & ")"
            Next
            ymb.ComboList = str.Trim("|")
            ymb.SelectedIndex = 0
        Else
            ' With no metered cost items, the meter combo is left as it was and only the message
            ' appears.
            MessageBox.Show("未设置仪表,请到基础管理中设置仪表费用!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    Public Sub ArrangeRent_Setup(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Table = Tables(e.Form.Name & "_Table1") '按租金分类
        Dim lb1 As WinForm.ListBox '租金类型
        Dim lb2 As WinForm.ListBox '房型
        lb1 = CType(e.Form.Controls("ListBox2"), WinForm.ListBox)
        lb2 = CType(e.Form.Controls("ListBox1"), WinForm.ListBox)
        Dim FangRow As DataRow
        With t
            .ExtendLastCol = True
            .Cols("roomID").Caption = "房屋名称"
            .DataTable.BuildHeader()
            ' The 房型 column is added only when absent, so running setup again does not fail on a
            ' duplicate column. It is hidden in 基础设置_FreeTable.
            If .DataTable.DataCols.Contains("房型") = False Then
                .DataTable.DataCols.Add("房型", GetType(String))
                Tables("基础设置_FreeTable").Cols("房型").Visible = False
            End If
            .SetColVisibleWidth("roomID|110|freeName|110|Price|110|chargeCycle|80")
            For i As Integer = .Rows.Count - 1 To 0 Step -1 ' Backwards, so a deleted row shifts none still to come.
                Dim row As Row = .Rows(i)
                ' The first fangwuTable row with this room ID supplies the room type and the
                ' in-use flag.
                FangRow = DataTables("fangwuTable").Find("ID = " & row.Item("roomID"), "", 0)
                row.Item("房型") = FangRow.Item("housingType")
                ' Rows for rooms not in use are deleted from this table.
                If FangRow.Item("usingState") = False Then
                    row.Delete()
                End If

            Next
            ' Shows rows for the rent type chosen in ListBox2, the building held in Vars("lfID")
            ' and the room type chosen in ListBox1.
            .Filter = "freeName = '" & lb1.Value & "' And lfID = " & Vars("lfID") & " and 房型 = '" & lb2.SelectedValue & "'"
        End With
    End Sub

    Public Sub HouseEdit_Closing(ByVal e As Foxtable.FormEventArgs)
        ' Closing the edit form throws away unsaved edits to the current room row.
        Tables("fangwuTable").Current.Reject()
    End Sub

    Public Sub WaterSerial_Format(ByVal e As Foxtable.FormattingEventArgs)
        Dim t As Table = Tables("Waterfee")
        ' Shows the serial of the first Waterfee row for the current room. With no row, the text
        ' is left unchanged.
        Dim dr As DataRow = t.DataTable.Find("roomID = " & Tables("fangwuTable").Current.Item("ID"), "", 0)
        If dr IsNot Nothing Then
            e.Text = "NO . " & dr.Item("Serial")
        End If
    End Sub

    Public Sub SetPriceByType_Click(ByVal e As Foxtable.ControlEventArgs)
        ' Checks run in order: first at least one building must exist, then at least one overall
        ' cost with OKfree = 1 other than the 请选择 placeholder.
        If Tables(e.Form.Name & "_FreeTable").Rows.Count = 0 Then
            MessageBox.Show("请先添加楼房!", "提示")
        ElseIf DataTables("CostSetting").Find("freeName <> '请选择' and OKfree = 1", "", 0) Is Nothing Then
            MessageBox.Show("请先设置整体的费用!", "提示")
        Else
            Forms("按房型设置单价").Open(Integer.MaxValue, Integer.MaxValue)
        End If
    End Sub

    Public Sub RentPrice_Format(ByVal e As Foxtable.FormattingEventArgs)
        ' Shows the current room's 租金 price followed by its unit, and leaves the text unchanged
        ' when there is none.
        Dim dr As DataRow = DataTables("CostSetting").Find("roomID = " & Tables("fangwuTable").Current.Item("ID") & " and freeName = '租金'", "", 0)
        If dr IsNot Nothing Then
            e.Text = dr.Item("Price") & " " & dr.Item("Unit")
        End If
    End Sub

    Public Sub MeterChart_Draw(ByVal e As Foxtable.ControlEventArgs)
        Dim chart As WinForm.Chart = CType(e.Form.Controls("Chart1"), WinForm.Chart)
        chart.SeriesList.Clear()
        Dim curRow As Row
        Dim series As WinForm.ChartSeries = chart.SeriesList.Add()
        ' Length 13 lets indexes 1 to 12 stand for the months; index 0 is not set. The Y values
        ' come from columns named "1" to "12" of the current 抄表统计 row.
        series.Length = 13
        curRow = Tables("水电管理_抄表统计").Current
        If curRow IsNot Nothing Then
            Dim cmbBuilding As WinForm.ComboBox
            For month As Integer = 1 To 12
                series.X(month) = month
                series.Y(month) = curRow.Item("" & month)
            Next
            cmbBuilding = CType(Forms("水电管理").Controls("Comb_选楼房"), WinForm.ComboBox)
            ' The title names room, meter, year and type only when both the meter and year combos
            ' have values. Otherwise it asks for meter readings first.
            If Forms("水电管理").Controls("comb_xyb").Value IsNot Nothing And Forms("水电管理").Controls("comb_xnf").Value IsNot Nothing Then
                chart.HeaderText = curRow.Item("fwName") & "-" & Forms("水电管理").Controls("comb_xyb").Value & "-" & Forms("水电管理").Controls("comb_xnf").Value & "-" & Forms("水电管理").Controls("comb_xlx").Value & "分析"
            Else
                chart.HeaderText = "还没有抄表数据,请先抄表!"
            End If
            chart.HeaderFont = New Font("微软雅黑", 12.0F)
            series.DataLabelText = "{#YVAL}"
            chart.VisualEffect = True
        End If
    End Sub

    Public Sub PreviousRecord_Click(ByVal e As Foxtable.ControlEventArgs)
        Dim btnRefresh, btnFind As WinForm.Button
        With Tables("批量收房租_Table1")
            ' Steps back one row, reloads the record through 批量收房租's 查找记录 button, then refreshes
            ' this form. The refresh must come last so it shows the new record.
            .Position = .Position - 1
        End With
        btnFind = CType(Forms("批量收房租").Controls("查找记录"), WinForm.Button)
        btnFind.PerformClick()
        btnRefresh = CType(e.Form.Controls("btn_sx"), WinForm.Button)
        btnRefresh.PerformClick()
    End Sub

    Public Sub ScheduledSend_CheckedChanged(ByVal e As Foxtable.ControlEventArgs)
        With e.Form.Controls("Comb_定期发送")
            .Enabled = e.Sender.Checked
            ' The value is cleared on every toggle, so unchecking also drops any period chosen
            ' earlier.
            .Value = ""
        End With
    End Sub

    Public Sub SaveCustomer_Click(ByVal e As Foxtable.ControlEventArgs)
        ' Only the current customerInfo row is saved before the form closes.
        Tables("customerInfo").Current.DataRow.Save()
        MessageBox.Show("保存成功!", "提示")
        e.Form.Close()
    End Sub

    Public Sub QueryTree_AfterSelect(ByVal e As Foxtable.TreeViewEventArgs)
        Dim btn As WinForm.Button = CType(e.Form.Controls("btn_chaxun"), WinForm.Button)
        btn.PerformClick()
    End Sub

    Public Sub PrintContract_AfterOpen(ByVal e As Foxtable.FormEventArgs)
        Dim t As Table = Tables(e.Form.Name & "_Table1")
        ' The settings grid shows only rows whose purpose is 打印设置.
        t.Filter = "purpose = '打印设置'"
        t.ExtendLastCol = True
        t = Nothing

        Dim combxt As WinForm.ComboBox = CType(e.Form.Controls("合同模板"), WinForm.ComboBox)
        '获取文件中合同模板的名字
        If FileSys.DirectoryExists(ProjectPath & "soure\ht") = False Then
            MessageBox.Show("未找到合同问题,请联系客服为您解决!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim listfiles = FileSys.GetFiles(ProjectPath & "soure\ht")
        Dim htSoure As String = ""
        For Each fileName As String In listfiles
            Dim htFile = New Foxtable.FileInfo(fileName)
            ' Keeps files whose extension contains html and whose name has no hyphen, and takes
            ' the part before the first dot. For example, 租房合同.html gives 租房合同, while 租房合同-副本.html
            ' is skipped.
            If htFile.Extension.Contains("html") And htFile.Name.Contains("-") = False Then
                htSoure &= "|" & htFile.Name.Split(".")(0)
            End If
        Next
        combxt.ComboList = htSoure.Trim("|")
        If htSoure <> "" Then combxt.SelectedIndex = 0

        ' The font and size are restored from the HTValue of the contract rows named 字体样式 and
        ' 字体字号, when those rows exist.
        Dim dr = DataTables("contract").Find("Name = '字体样式'", "", 0)
        If dr IsNot Nothing Then
            Dim prtfont = CType(e.Form.Controls("FontPicker1"), WinForm.FontPicker)
            prtfont.Value = dr.Item("HTValue")
        End If
        dr = DataTables("contract").Find("Name = '字体字号'", "", 0)
        If dr IsNot Nothing Then
            Dim prtfont1 = CType(e.Form.Controls("ComboBox2"), WinForm.ComboBox)
            prtfont1.Value = dr.Item("HTValue")
        End If
        Dim list As List(Of DataRow)
        list = DataTables("contract").Select("Type = '用户设置'", "ID")
        '动态添加菜单
        Dim qstrip As WinForm.Strip
        ' Builds the 插入代码 context menu with one button for each 用户设置 row, ordered by ID. Each
        ' item's name, 【Code】, is the text that gets inserted.
        qstrip = e.Form.Strips.Add("插入代码", StripTypeEnum2.ContextMenu, DockStyle.None)
        For Each drnew As DataRow In list
            qstrip.Items.Add("【" & drnew.Item("Code") & "】", drnew.Item("Name") & " :【" & drnew.Item("Code") & "】", "new.ico", StripItemTypeEnum.Button, False)
        Next
        e.Form.Controls("默认内容").ContextStrip = e.Form.Strips("插入代码")
    End Sub

    Public Sub InsertCode_StripItemClick(ByVal e As Foxtable.StripItemEventArgs)
        Dim tools As WinForm.Button
        Dim strs As String
        ' One click handler serves two menus and tells them apart by the strip's name.
        Select Case e.Strip.Name
            Case "打印方式"
                tools = CType(e.Form.Controls("打印操作"), WinForm.Button)
                tools.Text = e.StripItem.Text
                tools.PerformClick()
            Case "插入代码"
                ' 光标位置 holds the caret index as text. While it still reads 光标位置, no position has
                ' been recorded.
                If e.Form.Controls("光标位置").Text <> "光标位置" Then
                    strs = e.Form.Controls("默认内容").Text
                    ' A code can be inserted only once, unless its name contains line. Inserting
                    ' any other 【Code】 a second time shows the duplicate message.
                    If strs.Contains(e.StripItem.Name) = False Or e.StripItem.Name.Contains("line") Then
                        e.Form.Controls("默认内容").Text = strs.Insert(e.Form.Controls("光标位置").Text, e.StripItem.Name)
                    Else
                        ' The menu is closed before the message box, so it is not left open behind
                        ' the dialog.
                        e.Strip.Close()
                        MessageBox.Show("已存在该项目!", "提示")

                    End If
                Else
                    e.Strip.Close()
                    MessageBox.Show("请选择要插入内容的位置")

                End If
        End Select
    End Sub

    Public Sub RefreshAfterChange(ByVal e As Foxtable.ControlEventArgs)
        Dim btn As WinForm.Button = CType(e.Form.Controls("btn_sx"), WinForm.Button)
        btn.PerformClick()
    End Sub

    Public Sub CancelHouseEdit_Click(ByVal e As Foxtable.ControlEventArgs)
        DataTables("fangwuTable").RejectChanges()
        e.Form.Close()
    End Sub

    Public Sub RentEdit_Closing(ByVal e As Foxtable.FormEventArgs)
        ' Rows are checked first because an empty table has no current row to reject.
        If DataTables("RentManagement").DataRows.Count > 0 Then
            Tables("RentManagement").Current.Reject()
        End If
        If DataTables("customerInfo").DataRows.Count > 0 Then
            DataTables("customerInfo").RejectChanges()
        End If
    End Sub

    Public Sub AddMemo_Click(ByVal e As Foxtable.ControlEventArgs)
        Tables("工作备忘").AddNew()
    End Sub

    Public Sub AuditDetail_AfterOpen(ByVal e As Foxtable.FormEventArgs)
        Dim btnFill As WinForm.Button = CType(e.Form.Controls("填数据"), WinForm.Button)
        ' The form's data is filled first. The previous and next buttons appear only when the
        ' active table is 批量审查打单_Table_shenhe.
        btnFill.PerformClick()
        If CurrentTable.Name = "批量审查打单_Table_shenhe" Then
            e.Form.Controls("上一条").Visible = True
            e.Form.Controls("下一条").Visible = True
        Else
            e.Form.Controls("上一条").Visible = False
            e.Form.Controls("下一条").Visible = False
        End If
    End Sub

    Public Sub MeterManage_AfterOpen(ByVal e As Foxtable.FormEventArgs)
        Dim cmbBuilding As WinForm.ComboBox = CType(e.Form.Controls("Comb_选楼房"), WinForm.ComboBox)
        ' The first building is selected only when fangwuTable has top-level rows with fuID = 0.
        If DataTables("fangwuTable").Select("fuID = 0").Count > 0 Then
            cmbBuilding.SelectedIndex = 0
        End If
    End Sub

End Module
