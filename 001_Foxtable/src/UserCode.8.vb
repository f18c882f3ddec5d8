' Event handlers for the forms of a Foxtable rental application: confirmation buttons, form load
' and close events, tab changes and cell formatting. Most handlers work on the Current row of
' shared tables such as RentManagement, fangwuTable, Waterfee and ChargeDetails, so they rely on
' another form having positioned those rows before the event fires. After changing data, many
' handlers call PerformClick on a refresh or query button of this form or another one, so that
' form's own handler reloads its view. Option Compare Text makes string comparisons
' case-insensitive, including the Select Case tests on button captions.
Option Compare Text
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Foxtable.Database
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports Foxtable.WinForm


Partial Public Module UserCode

    ''' <summary>
    ''' Asks for confirmation and does nothing on No. On Yes it rewrites the current row of four
    ''' tables in turn, saves each row with its own call, refreshes the 订房管理 form and closes.
    ''' Because each row is saved separately, the four tables are not updated as one unit.
    ''' </summary>
    Sub ACmey8qhiIZNVLjEs(ByVal e As ControlEventArgs)
        Dim dr As DialogResult = MessageBox.Show("您确认进行违约处理吗?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If dr = DialogResult.Yes Then
            With Tables("RentManagement")
                .Current("ContractStatus") = "违约"
                .Current("yajin") = "转违约金"
                .Current("outDate") = Date.Today
                ' The remark comes from this form's beizhu control, so it is read before the form
                ' closes at the end.
                .Current("RentalRemarks") = e.Form.Controls("beizhu").Value
                .Current.Save()
            End With
            ' Relabels the current Waterfee and ChargeDetails rows as penalty entries, leaving
            ' their amounts unchanged.
            With Tables("Waterfee")
                .Current("ChargeType") = "违约金"
                .Current("beizhu") = "订金转违约金"
                .Current.Save()
            End With
            With Tables("ChargeDetails")
                .Current("freeName") = "违约金"
                .Current("beizhu") = "订金转违约金"
                .Current.Save()
            End With
            With Tables("fangwuTable")
                ' Clearing IsBook removes the booking flag from the current room row.
                .Current("IsBook") = False
                .Current.Save()
            End With
            ' Clicking the 刷新 button runs that form's refresh handler so its list shows the
            ' changed rows.
            Dim btn As Foxtable.WinForm.Button = Forms("订房管理").Controls("刷新")
            btn.PerformClick()
            MessageBox.Show("处理完成!", "提示")
            e.Form.Close()
        End If

    End Sub
    Sub Av0NdLnLHT9Qc2kOT(ByVal e As ControlEventArgs)
        ' Shows or hides the signing panel to match the sender checkbox's state.
        e.Form.Controls("签字区面板").Visible = e.Sender.Checked
    End Sub

    ''' <summary>
    ''' 窗体_加载前
    ''' </summary>
    ''' <param name="e">有关事件的参数</param>
    Sub A55RRUT38GmkhbdQF(ByVal e As FormEventArgs)
        ' Reads the building row selected in the freeloufang combo on the 基础设置 form; with no
        ' selection it returns at once and both list boxes keep their previous lists.
        Dim cbo As Foxtable.WinForm.ComboBox = Forms("基础设置").Controls("freeloufang")
        Dim row As DataRow = cbo.SelectedItem
        If row Is Nothing Then Return
        Dim lb As Foxtable.WinForm.ListBox = e.Form.Controls("ListBox1")
        ' Fills the list with the distinct housingType values of rooms in the selected building;
        ' for a selected row with ID 3 the filter is "louID = 3".
        lb.ComboList = DataTables("fangwuTable").GetComboListString("housingType", "louID = " & row("ID"))
        ' Index 0 is set only when the list has items, so an empty list is left with no selection.
        If lb.Items.Count > 0 Then
            lb.SelectedIndex = 0
        End If
        Dim lb2 As Foxtable.WinForm.ListBox = e.Form.Controls("ListBox2")
        ' Excludes the placeholder entry and keeps only fee items with OKfree = 1 for the same
        ' building ID.
        lb2.ComboList = DataTables("CostSetting").GetComboListString("freeName", "freeName <> '请选择' and OKfree = 1 and lfID = " & row("ID"))
        If lb2.Items.Count > 0 Then
            lb2.SelectedIndex = 0
        End If

    End Sub
    Sub AlRYMEMb0AyAZj6Wp(ByVal e As FormEventArgs)


    End Sub

    ''' <summary>
    ''' 取消_点击
    ''' </summary>
    ''' <param name="e">有关事件的参数</param>
    Sub AcXCaaEP7OM828Zq0(ByVal e As ControlEventArgs)

        ' Reject discards unsaved edits on the current room row before the form closes.
        Tables("fangwuTable").Current.Reject()
        e.Form.Close()

    End Sub
    ''' <summary>
    ''' 保存_点击
    ''' </summary>
    ''' <param name="e">有关事件的参数</param>
    Sub AA3mYpyuG6KiLXPox(ByVal e As ControlEventArgs)
        ' Saves the current room row, then clicks btn_bgsx on the 日常管理 form so its view reloads
        ' before the success message.
        Tables("fangwuTable").Current.Save()
        Dim btn As Foxtable.WinForm.Button = Forms("日常管理").Controls("btn_bgsx")
        btn.PerformClick()
        MessageBox.Show("保存成功!", "提示")
        e.Form.Close()
    End Sub

    Sub A9UjMJJXxHe8RKrd4(ByVal e As ControlEventArgs)
        Forms("订房登记").Open()
    End Sub
    ''' <summary>
    ''' 关闭_点击
    ''' </summary>
    ''' <param name="e">有关事件的参数</param>
    Sub ASB1cTMN9rucAme8L(ByVal e As ControlEventArgs)

        e.Form.Close()

    End Sub


    '注意：不要删除或修改下面这一行
#Region "用户代码"

#Region "格式化表格【失败的退房操作】列"
    ''' <summary>
    ''' Uses the current room row, not the row being formatted, so every formatted cell shows the
    ''' same text: "NO . " plus the Serial of the first Waterfee row for that room. If no row
    ''' matches, e.Text is left as it was.
    ''' </summary>
    Public Sub Aul84ZeqtOXMb7iF6(ByVal e As Foxtable.FormattingEventArgs)
        '请在此处输入代码
        Dim table As Table = Tables("Waterfee")
        Dim row As DataRow
        row = table.DataTable.Find("roomID = " & Tables("fangwuTable").Current("ID"))
        If row Is Nothing Then
        Else
            e.Text = "NO . " & row("Serial")
        End If

    End Sub
#End Region

#Region "送物品FormOpen"
    Public Sub AP10xej24IV6USbRq(ByVal e As Foxtable.FormEventArgs)
        '请在此处输入代码

    End Sub
#End Region

#Region "视图切换按钮"
    Public Sub AwNMdmqd8KA1VxIXA(ByVal e As Foxtable.ControlEventArgs)
        '请在此处输入代码
        Dim tab As TabControl = e.Form.Controls("TabControl1")
        Dim btn As Button
        Select e.Sender.Text
            Case "表格"
                tab.SelectedIndex = 1
            Case "图标", "平铺", "列表"
                tab.SelectedIndex = 0
                btn = e.Form.Controls("fw_sx_cz")
                btn.PerformClick()
        End Select

        Functions.Execute("SetConfigInfo", "roomStyle", e.Sender.Text)
    End Sub
#End Region

#Region "水电费时段查询"
    Public Sub AhC2UDmcIOf7F9rQm(ByVal e As Foxtable.ControlEventArgs)
        '请在此处输入代码
        With e.Sender
            ' The strip is attached and then shown at x 0 and y equal to the sender's height, just
            ' under its bottom edge.
            .ContextStrip = e.Form.Strips("样式切换")
            .ShowContextStrip(0, .Height, e.Form.Strips("样式切换"))
        End With
    End Sub
#End Region

#Region "支付订单系统中的图片背景修改"
    Public Sub AvCpJE8E5ZEV5DI4i(ByVal e As Foxtable.BeforeGetImageEventArgs)
        '请在此处输入代码
        e.File = "2.jpg"
    End Sub
#End Region

#Region "流水时段查询"
    Public Sub ALVi5kR34RzIsP8Ks(ByVal e As Foxtable.ControlEventArgs)
        '请在此处输入代码
        Dim btn As Button
        ' Forwards the click to another button so both controls run the same query code.
        btn = e.Form.Controls("btn_流水时段查询")
        btn.PerformClick()
    End Sub
#End Region

#Region "时段查询"
    Public Sub ADTiCg57a8bkTO6uy(ByVal e As Foxtable.ControlEventArgs)
        '请在此处输入代码
        Dim btn As Button
        btn = e.Form.Controls("btn_时段查询")
        btn.PerformClick()
    End Sub
#End Region

#Region "已交租月份列格式化"
    Public Sub A02oH3zIastmvrFMD(ByVal e As Foxtable.FormattingEventArgs)
        '请在此处输入代码
        e.Text = e.Value
    End Sub
#End Region

#Region "全选按钮单击内容"
    Public Sub A9eBw3TdebuNHIo21(ByVal e As Foxtable.ControlEventArgs)
        '请在此处输入代码
        Tables(e.Form.Name & "_Table_租户列表").DataTable.ReplaceFor("选", e.Sender.Checked)
    End Sub
#End Region

#Region "FormOpen"
    Public Sub AAjkrOl9WhN3Bmbr0(ByVal e As Foxtable.FormEventArgs)
        '请在此处输入代码
        Dim linpu As ComboBox = e.Form.Controls("Comb_lf")
        ' The first combo item is selected before Btn_sx is clicked, so the first refresh runs
        ' with a building already chosen.
        linpu.SelectedIndex = 0

        Dim sx As Button
        sx = e.Form.Controls("Btn_sx")
        sx.PerformClick()
    End Sub
#End Region

#Region "格式化表格【押金】列"
    Public Sub AtxJTwpv82mvZ2BFL(ByVal e As Foxtable.FormattingEventArgs)
        '请在此处输入代码
        Dim table As Table = Tables("CostSetting")
        Dim row As DataRow
        ' Same pattern as the formatting handler above: shows the 押金 Price for the current room
        ' from CostSetting, whichever row is being drawn.
        row = table.DataTable.Find("roomID = " & Tables("fangwuTable").Current("ID") & "and freeName = '押金'")
        If row Is Nothing Then
        Else
            e.Text = row("Price")
        End If

    End Sub
#End Region

#Region "水电费查询"
    Public Sub Ahoy6KYaJoaIHIjH5(ByVal e As Foxtable.ControlEventArgs)
        '请在此处输入代码
        Dim table As Table = Tables("parameter")
        Dim row As DataRow
        ' Moves the parameter table's position to the row whose paraCode is 'dyz'. btn_sx is then
        ' clicked before btn_chaxun, so the refresh runs before the query.
        row = table.DataTable.Find("paraCode = 'dyz'")
        table.Position = table.FindRow(row)
        table = Nothing
        Dim btn As Button
        btn = e.Form.Controls("btn_sx")
        btn.PerformClick()
        btn = e.Form.Controls("btn_chaxun")
        btn.PerformClick()

    End Sub
#End Region

#Region "双击编辑费用"
    Public Sub Aw52kEFNhWGHJskF0(ByVal e As Foxtable.ControlEventArgs)
        '请在此处输入代码
        If Tables("设备参数").Current Is Nothing Then
            MessageBox.Show("请选择要编辑的费用!", "提示")
        Else
            Forms("编辑参数").Open()
        End If

    End Sub
#End Region

#Region "返回"
    Public Sub Af80qhJOZQlULX2Go(ByVal e As Foxtable.ControlEventArgs)
        '请在此处输入代码
        DataTables("Login").RejectChanges()
        e.Form.Close()
    End Sub
#End Region

#Region "全选"
    Public Sub AEkmBnCqpj1kdfBvR(ByVal e As Foxtable.ControlEventArgs)
        '请在此处输入代码
        Dim table As Table = Tables(e.Form.Name & "_chaobiaoTable")
        Dim chk As CheckBox
        chk = e.Form.Controls("全选")
        ' Checked shows every room with the xuan tick column and the 全选 box so rooms can be
        ' picked. Unchecked filters to xuan = 1, the ticked rooms only, and hides both again. The
        ' button caption flips between the two modes.
        If e.Sender.Checked = True Then
            table.Filter = ""
            table.SetColVisibleWidth("xuan|30|roomName|120|ybName|110|riqi|110|dushu|110|preDushu|110|yongliang|100")
            chk.Visible = True
            e.Sender.Text = "筛选完成"
        Else
            table.Filter = "xuan = 1"
            table.SetColVisibleWidth("roomName|120|ybName|110|riqi|110|dushu|110|preDushu|110|yongliang|100")
            chk.Visible = False
            e.Sender.Text = "筛选房间"

        End If

    End Sub
#End Region

#Region "发放停用"
    Public Sub AAEmA0iZnv4CVy249(ByVal e As Foxtable.FormEventArgs)
        '请在此处输入代码
        Dim sxbtn As Button
        ' Builds an in-memory 门匙 table whose captions carry group prefixes such as 发放信息_ and 操作_.
        ' It then binds the table to the form's grid and clicks btn_sx to fill it.
        Dim tp1 As New DataTableBuilder("门匙")
        With tp1
            .AddDef("ID", GetType(Integer))
            .AddDef("房间ID", GetType(Integer))
            .AddDef("合同ID", GetType(Integer))
            .AddDef("房间名称", GetType(String), "", "发放信息_房间名称")
            .AddDef("租客名称", GetType(String), "", "发放信息_租客名称")
            .AddDef("门匙类型", GetType(String), "", "发放信息_钥匙/门卡")
            .AddDef("数量", GetType(Byte), "", "发放信息_数量")
            .AddDef("价格", GetType(Double), "", "发放信息_价格")
            .AddDef("发放日期", GetType(Date), "", "发放信息_发放日期")
            .AddDef("回挂日期", GetType(Date), "", "发放信息_回收/挂失日期")
            .AddDef("状态", GetType(String), "", "发放信息_状态")
            .AddDef("回挂", GetType(String), "", "操作_回收/挂失/损坏")
            .Build(True)
        End With
        ' Rows merge on room and tenant. MergeSort orders by room and then key type, so rows for
        ' one room sit next to each other and can merge.
        With Tables(e.Form.Name & "_Table1")
            .DataSource = tp1.BuildDataSource
            .SetColVisibleWidth("房间名称|160|租客名称|130|门匙类型|100|数量|60|价格|60|发放日期|120|回挂日期|120|状态|70|回挂|60")
            .ExtendLastCol = True
            .MergeMode = MergeModeEnum.Row
            .MergeCols.Clear()
            .MergeCols.Add("房间名称")
            .MergeCols.Add("租客名称")
            .MergeSort = "房间名称,门匙类型"
            .AllowMerge = True
            .ListMode = True

            ' Centres both cell text and fixed header text in every column.
            For Each col As Foxtable.Col In .Cols
                col.TextAlign = TextAlignEnum.Center
                col.TextAlignFixed = TextAlignEnum.Center
            Next

        End With
        sxbtn = e.Form.Controls("btn_sx")
        sxbtn.PerformClick()

        ' The tenant name is copied only when the 日常管理 list view has a current item; otherwise
        ' TextBox1 keeps its value.
        Dim lvw As ListView = Forms("日常管理").Controls("fwLvw")
        If lvw.Current Is Nothing Then

        Else
            e.Form.Controls("TextBox1").Value = Tables("日常管理_房屋情况表").Current("住户名称")
        End If
    End Sub
#End Region

#Region "操作按钮"
    Public Sub AwobA05Wi8Apl6zrA(ByVal e As Foxtable.ControlEventArgs)
        '请在此处输入代码
        Dim table As Table = Tables(e.Form.Name & "_Tab_收支统计")
        ' Rebuilds the income/expense grid and takes a date filter from the button caption. It
        ' adds one row per distinct freeName/opType pair of ChargeDetails in two groups, sums
        ' xiaoji for each pair, and then adds subtotals.
        Dim tp As New DataTableBuilder("收支")
        Dim startdate, enddate As Date

        With tp
            .AddDef("类型", GetType(String), "", "类型")
            .AddDef("项目", GetType(String), "", "项目")
            .AddDef("操作", GetType(String), "", "操作")
            .AddDef("金额", GetType(Double), "", "金额")
        End With
        With table
            .DataSource = tp.BuildDataSource
            .SetColVisibleWidth("项目|160|操作|160|金额|200")
            .MergeMode = MergeModeEnum.All
            .MergeCols.Clear()
            .MergeCols.Add("项目")
            .MergeSort = "项目"
            .AllowMerge = True
        End With

        Dim DT1 As DataTable = DataTables("ChargeDetails")

        Dim valueList As List(Of String())
        Dim value() As String
        Dim value1() As String
        Dim filter As String

        Select Case e.Sender.Text
            Case "本月"

                ' The month range runs from the 1st to the month's last day. DaysInMonth gives 28
                ' or 29 for February, so a leap February ends on the 29th.
                startdate = New Date(Date.Today.Year, Date.Today.Month, 1)
                enddate = New Date(Date.Today.Year, Date.Today.Month, Date.DaysInMonth(Date.Today.Year, Date.Today.Month))


                ' Dates go inside # delimiters for the DataTable expression, and <= makes the last
                ' day inclusive.
                filter = "addDate >= #" & startdate & "# and addDate <= #" & enddate & "#"
            Case "今天"

                filter = "addDate = #" & Date.Today & "# "
            Case "昨天"
                filter = "addDate = #" & Date.Today.AddDays(-1) & "# "
            Case "最近7天"
                ' With today the 10th, "最近7天" keeps addDate from the 3rd onward; the 30-day case
                ' works the same way.
                filter = "addDate >= #" & Date.Today.AddDays(-7) & "# "
            Case "最近30天"
                filter = "addDate >= #" & Date.Today.AddDays(-30) & "# "
        End Select
        ' Old rows are cleared so repeated clicks do not stack results.
        table.DataTable.DataRows.Clear(True)
        ' The first group covers deposit and booking-fee items. Its amounts, like the second
        ' group's, count only rows whose State is 正常.
        valueList = DT1.GetValues("freeName|opType", filter & "and (freeType = '押金' or freeType = '订金')", "")
        For Each value In valueList
            Dim row As Row = table.AddNew()
            row("类型") = "押金/订金费用"
            row("项目") = value(0)
            row("操作") = value(1)
            row("金额") = DT1.Compute("Sum(xiaoji)", filter & "and freeName = '" & value(0) & "' and opType = '" & value(1) & "' and State = '正常'")
        Next
        ' The second group covers every other fee type. It filters on State here as well, so pairs
        ' with no normal rows are not listed.
        valueList = DT1.GetValues("freeName|opType", filter & "and (freeType <> '押金' and freeType <> '订金')and State ='正常'", "")
        For Each value1 In valueList
            Dim row As Row = table.AddNew()
            row("类型") = "房屋租金等费用"
            row("项目") = value1(0)
            row("操作") = value1(1)
            row("金额") = DT1.Compute("Sum(xiaoji)", filter & "and freeName = '" & value1(0) & "' and opType = '" & value1(1) & "' and State = '正常'")
        Next


        ' Subtotals are set up on the 待办提醒_Tab_收支统计 table: one sum per 类型 and a grand total.
        Dim table1 As Table = Tables("待办提醒_Tab_收支统计")
        table1.SubtotalGroups.Clear()
        ' GroupAboveData False places each subtotal row below its data rows.
        table1.GroupAboveData = False
        table1.TreeVisible = True
        table1.SpillNode = False

        Dim sg As Foxtable.SubtotalGroup = New Foxtable.SubtotalGroup()
        sg.Aggregate = Foxtable.AggregateEnum.Sum
        sg.GroupOn = "类型"
        sg.TotalOn = "金额"
        ' {0} in the caption is filled with the group's 类型 value, e.g. "押金/订金费用 小计".
        sg.Caption = "{0} 小计"
        table1.SubtotalGroups.Add(sg)

        Dim sg1 As Foxtable.SubtotalGroup = New Foxtable.SubtotalGroup()
        sg1.Aggregate = Foxtable.AggregateEnum.Sum
        ' GroupOn "*" groups all rows together, giving the single 总计 line.
        sg1.GroupOn = "*"
        sg1.TotalOn = "金额"
        sg1.Caption = "总计"
        table1.SubtotalGroups.Add(sg1)

        table1.Subtotal()
    End Sub
#End Region

#Region "格式化表格【待办事件】列"
    Public Sub ArugFOY8pD8b7yBje(ByVal e As Foxtable.FormattingEventArgs)
        '请在此处输入代码
        e.Text = e.Value
    End Sub
#End Region

#Region "按钮_2"
    Public Sub AyHV47UZbWlUzCgUo(ByVal e As Foxtable.ControlEventArgs)
        '请在此处输入代码
        e.Form.Close()
    End Sub
#End Region

#Region "添加一行"
    Public Sub AvUAFQ44ImtxHQXx4(ByVal e As Foxtable.ControlEventArgs)
        '请在此处输入代码
        With Tables("临时收费_ChTable")
            ' Adds one blank row to the temporary-charge grid for the user to fill in.
            .AddNew()
        End With

    End Sub
#End Region

#Region "FormClosing1"
    Public Sub Ar5KUOtDQ9ynXGUsW(ByVal e As Foxtable.FormEventArgs)
        '请在此处输入代码
        DataTables("yibiao").RejectChanges()
        Tables("yibiao").Sort = "ID DESC"

    End Sub
#End Region

#Region "新增费用数量"
    Public Sub A7FnvyGiOcDAjcGfT(ByVal e As Foxtable.TabPageChangingEventArgs)
        '请在此处输入代码
        If e.NewIndex = 2 Then
            Dim quantity As Integer = 10
            If InputValue(quantity, "费用项目数量", "请输入费用项目数量:") Then
                e.Form.Controls("NCfree").Value = quantity
            End If
            e.Cancel = True
        End If

    End Sub
#End Region

#Region "选择对话框"
    Public Sub ARqHlLOhE7GwD5SQw(ByVal e As Foxtable.ControlEventArgs)
        '请在此处输入代码
        Dim tab As TabControl = e.Form.Controls("TabControl")
        Dim btnadd As Button = e.Form.Controls("btnAdd")
        Dim btnreturn As Button = e.Form.Controls("btnReturn")
        Dim procbar As ProgressBar = e.Form.Controls("ProgressBar1")
        Dim numbox As NumericComboBox = e.Form.Controls("Num_lcNum")
        ' Two fixed layouts: the taller one adds 120 to the form height and the button tops, and
        ' 122 to the tab height and progress bar top.
        Select Case e.Sender.SelectedPage.Text
            Case "每层房间数相同", "..."
                e.Form.BaseForm.Height = 336
                tab.Height = 138
                procbar.Top = 243
                btnadd.Top = 270
                btnreturn.Top = 270
            Case "每层房间数不同"
                e.Form.BaseForm.Height = 456
                tab.Height = 260
                procbar.Top = 365
                btnadd.Top = 390
                btnreturn.Top = 390
        End Select


    End Sub
#End Region

#Region "收费确定"
    Public Sub AmkSFVIogTFzvDklW(ByVal e As Foxtable.ControlEventArgs)
        '请在此处输入代码
        Tables(e.Form.Name & "_Table1").DataTable.ReplaceFor("收费确认", e.Sender.Checked)
        Forms("批量记账确认").Open()

    End Sub
#End Region

#Region "按钮_3(楼栋列表)"
    Public Sub A565tE9Ave8jiMQIX(ByVal e As Foxtable.ControlEventArgs)
        '请在此处输入代码
        Forms(e.Sender.Text).Open()
    End Sub
#End Region

#Region "修改1"
    Public Sub AS2oWyXtlra6n3KiR(ByVal e As Foxtable.ControlEventArgs)
        '请在此处输入代码
        Dim table As Table = Tables("yibiao")

        ' Opens the entry form only when a meter row is current.
        If table.Current Is Nothing Then
            MessageBox.Show("请选择要修改的数据!", "提示")
        Else
            Forms("录入").Open()
        End If

    End Sub
#End Region

#Region "返回_2"
    Public Sub AbClDGbTG93HHgLry(ByVal e As Foxtable.ControlEventArgs)
        '请在此处输入代码
        e.Form.Close()

    End Sub
#End Region

#Region "保存"
    Public Sub A4q78CeLjFaju9L2L(ByVal e As Foxtable.ControlEventArgs)
        '请在此处输入代码
        DataTables("ChargeDetails").Save()
        DataTables("Waterfee").Save()
        MessageBox.Show("保存成功!", "提示")
    End Sub
#End Region

#Region "新建"
    Public Sub AIc9EqQvziX84pUPQ(ByVal e As Foxtable.ControlEventArgs)
        '请在此处输入代码

    End Sub
#End Region

#Region "退到押金"
    Public Sub ABGzZjRmnjE1KjNYO(ByVal e As Foxtable.ControlEventArgs)
        '请在此处输入代码
        Dim dialog As DialogResult = MessageBox.Show("您确定退还押金吗 ?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If dialog = DialogResult.Yes Then
            Dim T1 As Table = Tables("RentManagement")
            Dim T2 As Table = Tables("Waterfee")
            Dim T3 As Table = Tables("ChargeDetails")
            Dim r1, r2 As DataRow
            Dim t2row, t3row As Row
            Dim t3rowindex, t2rowindex As Integer
            ' Matches on both the current room's ID and the current rental's ID, so a room's
            ' deposits from other rentals are not picked.
            r2 = DataTables("Waterfee").Find("roomID = " & Tables("fangwuTable").Current("ID") & "and rentID = " & Tables("RentManagement").Current("ID") & " and ChargeType  = '押金' and opType = '收费'")
            If r2 Is Nothing Then
            Else
                t2rowindex = T2.FindRow(r2)
                t2row = T2.Rows(t2rowindex)
                ' Only the clone is edited below; the original charge row keeps its values.
                t2row = t2row.Clone

                ' The new ID is the row's own _Identify counter; the Serial comes from the Waterfee
                ' row count at this point: with 57 rows it is "0000057", padded to seven digits.
                t2row("ID") = t2row("_Identify")
                t2row("Serial") = Format(DataTables("Waterfee").DataRows.Count, "0000000")
                ' A 500 deposit gives a refund row of -500 for both Receivable and paid, so the
                ' two rows sum to zero.
                t2row("Receivable") = -t2row("Receivable")
                t2row("paid") = -t2row("paid")
                t2row("opType") = "退费"
                t2row("payDate") = Date.Today
                t2row("Houston") = True
                t2row("State") = "正常"

                r1 = DataTables("ChargeDetails").Find("roomID = " & Tables("fangwuTable").Current("ID") & "and rentID = " & Tables("RentManagement").Current("ID") & " and freeType  = '押金' and opType = '收费'")


                ' Without a matching ChargeDetails row, only Waterfee gets a refund entry.
                If r1 Is Nothing Then
                Else
                    t3rowindex = T3.FindRow(r1)
                    t3row = T3.Rows(t3rowindex)
                    t3row = t3row.Clone
                    t3row("ID") = t3row("_Identify")
                    ' The ChargeDetails refund reuses the Waterfee refund's Serial, tying the two
                    ' entries together.
                    t3row("Serial") = t2row("Serial")
                    t3row("price") = -t3row("price")
                    t3row("xiaoji") = -t3row("xiaoji")
                    t3row("opType") = "退费"
                    t3row("addDate") = Date.Today
                    t3row("State") = "正常"
                End If

                T1.Current("yajin") = "已退押金"
                ' Saves Waterfee, ChargeDetails and then RentManagement, each with its own Save
                ' call.
                T2.DataTable.Save()
                T3.DataTable.Save()
                T1.DataTable.Save()
                Dim btn As Button = e.Form.Controls("sx")
                btn.PerformClick()
                Call MessageBox.Show("退还押金成功!", "提示")
                ' The checkout form's 记账 button is clicked only when that form is already open, so
                ' its figures take the refund into account.
                If Forms("退房登记").Opened = True Then
                    Dim losebtn As Button
                    losebtn = Forms("退房登记").Controls("btn_记账")
                    losebtn.PerformClick()
                End If


            End If
        End If


    End Sub
#End Region

#End Region

End Module
