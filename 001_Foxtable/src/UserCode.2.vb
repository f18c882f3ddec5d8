' Event handlers for the forms of a room-rental program: booking a room, refunding fees, marking
' meter readings, paper presets for printing, grid and column setup, and switching views. The
' booking handler checks the form, then writes linked rows to the room, customer, rent, deposit
' and charge-detail tables, joining them through the new IDs and a shared Serial. The refund
' handler does the same with negated amounts. Several handlers finish by clicking a button on
' another form so that form runs its own refresh or query code, so those button names must match
' the other forms.
Option Compare Text
Imports System.Windows.Forms
Imports System.Collections.Generic
Partial Public Module UserCode

    '==签字==
    Public Sub AW3wqXwU32h9FlME2(ByVal e As Foxtable.ControlEventArgs)
        ' Books the selected room. Each table is saved straight after its own row is written, so a
        ' failure partway leaves the earlier saves in place. The rent row links to the customer
        ' row, and the deposit and detail rows link to the rent row, by reading each table's
        ' Current row right after AddNew.
        Dim tfT As Table = OO_00oOO.Tables.Item("fangwuTable")
        Dim zjT As Table = OO_00oOO.Tables.Item("RentManagement")
        Dim kht As Table = OO_00oOO.Tables.Item("customerInfo")
        Dim fyct As Table = OO_00oOO.Tables.Item("ChargeDetails")
        ' result is only set in the final Else branch. When no branch sets it, it keeps its
        ' default value, the Yes test below fails, and nothing is written.
        Dim result As DialogResult
        Dim kr As Row
        Dim fyr As Row
        '选择租客后执行租房操作
        If OO_00oOO.Forms.Item("订房选择房间").Opened = False Then
            MessageBox.Show("请选择要预订的房间!", "提示")
            Exit Sub
        End If
        ' In the booking tree only level-2 nodes are rooms. Node Name holds the room ID, and the
        ' room's grandparent node holds the building ID.
        Dim tree As Foxtable.WinForm.TreeView = OO_00oOO.Forms.Item("订房选择房间").Controls.Item("TreeView1")
        If tree.SelectedNode Is Nothing Then
            MessageBox.Show("请选择要预订的房间!", "提示")
            Exit Sub
        ElseIf tree.SelectedNode.Level <> 2 Then
            MessageBox.Show("请选择要预订的房间!", "提示")
        ElseIf e.Form.Controls.Item("客户名称").Value Is Nothing Then
            MessageBox.Show("请选择输入客户的名称!", "提示")
            Exit Sub
        ElseIf Date.Compare(e.Form.Controls.Item("入住日期").Value, e.Form.Controls.Item("预订日期").Value) < 0 Then
            MessageBox.Show("入住日期不能小于预订日期!", "提示")
            Exit Sub
        ElseIf e.Form.Controls.Item("订金").Value <= 0 Then
            MessageBox.Show("订金金额不可小于或等于0!", "提示")
            Exit Sub
        Else
            result = MessageBox.Show("确认预订该房间吗 ?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        End If
        '确认租客信息正确后执行租客保存操作
        If result = DialogResult.Yes Then
            ' The room is marked booked first. The filter is built from the node name with no
            ' quotes, so the name must be a numeric ID.
            tfT.DataTable.ReplaceFor("IsBook", 1, "ID = " & tree.SelectedNode.Name)
            tfT.DataTable.Save()
            kr = kht.AddNew
            ' The new ID is the row's own _Identify counter, which is never reused.
            kr.Item("ID") = kr.Item("_Identify")
            kr.Item("customerName") = e.Form.Controls.Item("客户名称").Value
            kr.Item("IDnumber") = e.Form.Controls.Item("身份证号").Value
            kr.Item("sex") = e.Form.Controls.Item("性别").Value
            kr.Item("Age") = e.Form.Controls.Item("年龄").Value
            kr.Item("Tell") = e.Form.Controls.Item("联系电话").Value
            kr.Item("addDate") = Date.Today
            kr.Item("IDaddress") = e.Form.Controls.Item("身份地址").Value
            kr.Item("IsIn") = False
            kht.DataTable.Save()

            '保存预订信息
            kr = zjT.AddNew
            kr.Item("ID") = kr.Item("_Identify")
            kr.Item("roomID") = tree.SelectedNode.Name
            ' This takes the ID of the customer row added just above, which must still be kht's
            ' current row.
            kr.Item("customerID") = kht.Current.Item("ID")
            kr.Item("CheckInDate") = e.Form.Controls.Item("入住日期").Value
            ' A booking starts with a fixed term of 12 and status 预订. The deposit is recorded as
            ' taken.
            kr.Item("Term") = 12
            kr.Item("ContractStatus") = "预订"
            kr.Item("yajin") = "已收订金"
            kr.Item("RentalRemarks") = ""
            kr.Item("bookDate") = e.Form.Controls.Item("预订日期").Value
            kr.Item("AddDate") = Date.Today
            ' louID is the name of the room node's grandparent, which is the building.
            kr.Item("louID") = tree.SelectedNode.ParentNode.ParentNode.Name
            zjT.DataTable.Save()
            '保存订金信息
            Dim djT As Table = OO_00oOO.Tables.Item("Waterfee")
            fyr = djT.AddNew
            fyr.Item("ID") = fyr.Item("_Identify")
            fyr.Item("roomID") = tree.SelectedNode.Name
            fyr.Item("rentID") = zjT.Current.Item("ID")
            fyr.Item("ChargeType") = "订金"
            fyr.Item("Receivable") = e.Form.Controls.Item("订金").Value
            fyr.Item("paid") = e.Form.Controls.Item("订金").Value
            fyr.Item("Arrears") = 0
            fyr.Item("payDate") = Date.Today
            fyr.Item("PrintTimes") = "打印"
            fyr.Item("Houston") = 1
            fyr.Item("payment") = e.Form.Controls.Item("支付方式").Value
            ' The Serial is the Waterfee row count padded to seven digits. For example, a count of
            ' 42 gives "0000042". The detail row below copies it to tie the two rows together.
            fyr.Item("Serial") = Format(OO_00oOO.DataTables.Item("Waterfee").DataRows.Count, "0000000")
            fyr.Item("opType") = "收费"
            fyr.Item("State") = "正常"
            fyr.Item("beizhu") = ""
            fyr.Item("louID") = tree.SelectedNode.ParentNode.ParentNode.Name
            djT.DataTable.Save()


            fyr = fyct.AddNew
            fyr.Item("ID") = fyr.Item("_Identify")
            fyr.Item("Serial") = djT.Current.Item("Serial")
            fyr.Item("freeName") = "订金"
            fyr.Item("price") = e.Form.Controls.Item("订金").Value
            fyr.Item("shuliang") = 1
            fyr.Item("Houston") = 1
            ' One unit at the deposit price, so the subtotal equals the price.
            fyr.Item("xiaoji") = fyr.Item("price") * 1
            fyr.Item("addDate") = Date.Today
            fyr.Item("rentID") = zjT.Current.Item("ID")
            fyr.Item("roomID") = tree.SelectedNode.Name
            fyr.Item("freeType") = "订金"
            fyr.Item("opType") = "收费"
            fyr.Item("beizhu") = ""
            fyr.Item("louID") = tree.SelectedNode.ParentNode.ParentNode.Name
            fyr.Item("State") = "正常"
            fyct.DataTable.Save()

            MessageBox.Show("保存成功!", "提示")
            ' The booking list is refreshed only if its form is open, and it is refreshed through
            ' its own 刷新 button.
            If OO_00oOO.Forms.Item("订房管理").Opened Then
                Dim btn As Foxtable.WinForm.Button = OO_00oOO.Forms.Item("订房管理").Controls.Item("刷新")
                btn.PerformClick()
            End If
            e.Form.Close()
        End If
    End Sub
    '==关闭==
    Public Sub AaZ88odmuM1ipW1Bw(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub
    '==全选==
    Public Sub AOQ49wbyhHFzLaz9O(ByVal e As Foxtable.ControlEventArgs)
        ' Each form has its own meter-reading table, named after the form.
        Dim xchaobiao As Table = OO_00oOO.Tables.Item(e.Form.Name & "_chaobiaoTable")
        If e.Sender.Checked = True Then
            ' An empty filter applies the new checkbox state to every row's xuan. The caption then
            ' flips so it shows the next action.
            xchaobiao.DataTable.ReplaceFor("xuan", e.Sender.Checked, "")
            e.Sender.Text = "全不选"
        Else
            xchaobiao.DataTable.ReplaceFor("xuan", e.Sender.Checked, "")
            e.Sender.Text = "全选"
        End If
    End Sub
    '==设置门匙==
    Public Sub A22iYPfbcYyK9CnQg(ByVal e As Foxtable.ControlEventArgs)
        OO_00oOO.Forms.Item("设置门匙").Open()
    End Sub
    '==取消==
    Public Sub AEdCDQ0qg2qti7de3(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub
    '==发放门匙==
    Public Sub AEPx5Obcc0W3fYbBm(ByVal e As Foxtable.ControlEventArgs)
        OO_00oOO.Forms.Item("发放门匙").Open()
    End Sub
    '==重置==
    Public Sub AYSiBAOoFlNvJavD8(ByVal e As Foxtable.ControlEventArgs)
        Dim btn As Foxtable.WinForm.Button = e.Form.Controls.Item("btn_cx")
        btn.PerformClick()
    End Sub
    '==按添加金额退费==
    Public Sub AW2pGbtIlr5KxcNX8(ByVal e As Foxtable.ControlEventArgs)
        ' Records a refund. One Waterfee row holds the negated totals from the form's total table,
        ' and one ChargeDetails row is added for each line in the form's refund table. All of
        ' these rows share the total's Serial. Room and rent come from the current rows of
        ' fangwuTable and RentManagement.
        Dim tfT As Table = OO_00oOO.Tables.Item("fangwuTable")
        Dim zjT As Table = OO_00oOO.Tables.Item("RentManagement")
        Dim fyct As Table = OO_00oOO.Tables.Item("ChargeDetails")
        Dim rental As Table = OO_00oOO.Tables.Item("Waterfee")
        Dim tfTab As Table = OO_00oOO.Tables.Item(e.Form.Name & "_tfTable")
        Dim tfzongjiTab As Table = OO_00oOO.Tables.Item(e.Form.Name & "_tfzongjiTab")
        '若退费记录没有数据，则不做保存动作
        If tfTab.Rows.Count = 0 Then
            MessageBox.Show("没有可收取的费用!", "提示!")
            Exit Sub
        End If
        '保存租金退费数据到费用管理表
        Dim r As Row
        With rental
            r = .AddNew
            r.Item("ID") = r.Item("_Identify")
            r.Item("louID") = tfT.Current.Item("louID")
            r.Item("roomID") = tfT.Current.Item("ID")
            r.Item("rentID") = zjT.Current.Item("ID")
            r.Item("ChargeType") = "退费"
            ' Amounts are negated so refunds offset charges in sums. For example, paid 300 is
            ' stored as -300.
            r.Item("Receivable") = -tfzongjiTab.Current.Item("Receivable")
            r.Item("paid") = -tfzongjiTab.Current.Item("paid")
            r.Item("payDate") = tfzongjiTab.Current.Item("payDate")
            r.Item("payment") = tfzongjiTab.Current.Item("payment")
            r.Item("Serial") = tfzongjiTab.Current.Item("Serial")
            r.Item("opType") = "退费"
            r.Item("PrintTimes") = "打印"
            r.Item("beizhu") = e.Form.Controls.Item("Text_tfbz").Value
            ' Houston copies the room's IsCheck flag. The same value goes on every detail row
            ' below.
            If tfT.Current.Item("IsCheck") = True Then
                r.Item("Houston") = True
            Else
                r.Item("Houston") = False
            End If
        End With
        '保存退费单价到收费详情表
        With fyct
            For Each ro As Foxtable.DataRow In tfTab.DataTable.Select("")
                r = .AddNew
                r.Item("ID") = r.Item("_Identify")
                r.Item("louID") = tfT.Current.Item("louID")
                r.Item("roomID") = ro.Item("roomID")
                r.Item("rentID") = zjT.Current.Item("ID")
                r.Item("freeType") = ro.Item("freeType")
                r.Item("Serial") = tfzongjiTab.Current.Item("Serial")
                r.Item("freeName") = ro.Item("freeName")
                ' Each line is stored as quantity 1 with price and subtotal both set to the
                ' negated line subtotal.
                r.Item("price") = -ro.Item("xiaoji")
                r.Item("shuliang") = 1
                r.Item("xiaoji") = -ro.Item("xiaoji")
                r.Item("addDate") = tfzongjiTab.Current.Item("payDate")
                r.Item("opType") = "退费"
                r.Item("beizhu") = ro.Item("beizhu")
                If tfT.Current.Item("IsCheck") = True Then
                    r.Item("Houston") = True
                Else
                    r.Item("Houston") = False
                End If
            Next
        End With
        ' The detail rows are saved before the summary row. The status check on the daily form is
        ' then run by clicking its button, without first checking that the form is open.
        fyct.DataTable.Save()
        rental.DataTable.Save()
        Dim btn As Foxtable.WinForm.Button = OO_00oOO.Forms.Item("日常管理").Controls.Item("Btn_状态检查")
        btn.PerformClick()
        MessageBox.Show("退费成功!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
        e.Form.Close()
    End Sub
    '==上一次==
    Public Sub AwxWYyzGsA6iqRuis(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Table = OO_00oOO.Tables.Item("批量审查打单_Table_shenhe")
        ' Moves to the previous review record. The 填数据 button then reloads the form fields from
        ' the new current row.
        t.Position -= 1
        t = Nothing

        Dim btn As Foxtable.WinForm.Button = e.Form.Controls.Item("填数据")
        btn.PerformClick()
    End Sub
    '==动态绑定物业费单元格的值==
    Public Sub ATXNWz1TJCMhFjIJX(ByVal e As Foxtable.FormattingEventArgs)
        Dim cst As Table = OO_00oOO.Tables.Item("CostSetting")
        ' The cell shows the 物业费 price from CostSetting for the current room. When no such row
        ' exists, the cell keeps its own text.
        Dim costRow As Foxtable.DataRow = cst.DataTable.Find("roomID = " & OO_00oOO.Tables.Item("fangwuTable").Current.Item("ID") & "and freeName = '物业费'")
        If costRow IsNot Nothing Then
            e.Text = costRow.Item("Price")
        End If
    End Sub
    '==取消==
    Public Sub ALusO0fOEqrRJrVgH(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub
    '==上一页==
    Public Sub A8leMsvDVohdbdDLU(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Table = OO_00oOO.Tables.Item("水电管理_抄表统计")
        ' Steps the statistics table back one row. btn_sx then refreshes the form for that row.
        t.Position -= 1
        t = Nothing

        Dim btn As Foxtable.WinForm.Button = e.Form.Controls.Item("btn_sx")
        btn.PerformClick()
    End Sub
    '==查询==
    Public Sub Ap7xp5TtZuHHS6TxZ(ByVal e As Foxtable.ControlEventArgs)
        Dim btn As Foxtable.WinForm.Button = e.Form.Controls.Item("btn_cx")
        btn.PerformClick()
    End Sub
    '==确定==
    Public Sub AMl4vxSgCOuzELEmG(ByVal e As Foxtable.ControlEventArgs)
        Dim c As Foxtable.WinForm.ComboBox = e.Form.Controls.Item("操作类型")
        Dim btn As Foxtable.WinForm.Button
        Dim t As Table = OO_00oOO.Tables.Item("yibiao")

        ' Maps the chosen operation to the meter row's gl flag. Any other value leaves gl
        ' unchanged, but the row is still saved.
        Select Case c.SelectedValue
            Case "更换仪表"
                t.Current.Item("gl") = "换表"
            Case "临时补录"
                t.Current.Item("gl") = "补录"
            Case "日常抄表"
                t.Current.Item("gl") = ""
        End Select
        t.Current.Save()
        t = Nothing
        If OO_00oOO.Forms.Item("日常管理").Opened Then
            btn = OO_00oOO.Forms.Item("日常管理").Controls.Item("Btn_状态检查")
            btn.PerformClick()
        End If
        MessageBox.Show("保存成功!", "提示")
        e.Form.Close()
    End Sub
    '自定义纸张大小
    Public Sub AkU4kBdoly8EXrKv0(ByVal e As Foxtable.ControlEventArgs)
        Dim number_w As Foxtable.WinForm.NumericComboBox = e.Form.Controls.Item("Width")
        Dim number_h As Foxtable.WinForm.NumericComboBox = e.Form.Controls.Item("Height")
        Dim number_left As Foxtable.WinForm.NumericComboBox = e.Form.Controls.Item("LeftMargin")
        Dim number_right As Foxtable.WinForm.NumericComboBox = e.Form.Controls.Item("RightMargin")
        Dim number_top As Foxtable.WinForm.NumericComboBox = e.Form.Controls.Item("TopMargin")
        Dim number_bottom As Foxtable.WinForm.NumericComboBox = e.Form.Controls.Item("BottomMargin")
        ' Each preset fills in size and margins and locks width and height. 自定义 only unlocks them
        ' and keeps whatever values are already there.
        Select Case e.Sender.Value
            Case "三等份"
                number_w.Value = 241
                number_h.Value = 93
                number_left.Value = 16
                number_right.Value = 15
                number_top.Value = 2
                number_bottom.Value = 0
                number_w.Enabled = False
                number_h.Enabled = False
            Case "二等份"
                number_w.Value = 241
                number_h.Value = 140
                number_left.Value = 16
                number_right.Value = 15
                number_top.Value = 6
                number_bottom.Value = 5
                number_w.Enabled = False
                number_h.Enabled = False
            Case "A4"
                number_w.Value = 210.6
                number_h.Value = 296.93
                number_left.Value = 1.8
                number_right.Value = 1
                number_top.Value = 6
                number_bottom.Value = 10
                number_w.Enabled = False
                number_h.Enabled = False
            Case "自定义"
                number_w.Enabled = True
                number_h.Enabled = True
        End Select
    End Sub
    '==生成图片==
    Public Sub AfkSaNiYhVXKWdMqN(ByVal e As Foxtable.BeforeGetImageEventArgs)

    End Sub
    '租客基本信息
    Public Sub ALch3p4Ddvm2gcmhg(ByVal e As Foxtable.FormEventArgs)
        ' Shows the current room-status row as a record grid. Every column except the excluded
        ' ones is listed, and captions are shortened to the part after the underscore.
        Dim rgd As Foxtable.WinForm.RecordGrid = e.Form.Controls.Item("RecordGrid1")
        rgd.Table = OO_00oOO.Tables.Item("日常管理_房屋情况表")
        Dim strCol As String
        For Each c As Col In OO_00oOO.Tables.Item("日常管理_房屋情况表").Cols
            ' Contains tests for a substring of the exclusion list, so any column whose name is
            ' part of that text is also left out.
            If "房间ID,租客ID,状态图标".Contains(c.Name) = False Then strCol &= "|" & c.Name
            ' Turns a caption such as "收入_水费" into the short caption "水费". These are the captions
            ' the statistics builder below creates.
            If c.Caption.Contains("_") Then c.ShortCaption = c.Caption.Split("_"c)(1)
        Next
        ' strCol starts with a separator, so trimming turns "|a|b" into "a|b".
        rgd.Columns = strCol.Trim("|"c)
        rgd.Build()
    End Sub
    '==查询==
    Public Sub AwiAsC0otT4mw0vop(ByVal e As Foxtable.ControlEventArgs)
        ' Builds a period statistics table. It has building, floor and room columns, one Double
        ' column for each opType/freeName pair found in ChargeDetails, and a total. It then sets
        ' defaults for the filters and runs the period query.
        Dim tbStatic As Foxtable.DataTable = OO_00oOO.DataTables("ChargeDetails")
        Dim bldr As New Foxtable.DataTableBuilder("统计")
        Dim fyT As List(Of String()) = New List(Of String())
        fyT = tbStatic.GetValues("opType|freeName")
        Dim strFy As String
        With bldr
            .AddDef("楼房名称", GetType(String))
            .AddDef("所在楼层", GetType(String))
            .AddDef("房间名称", GetType(String))
            For Each s As String() In fyT
                ' Charge types keep their name, and other types get a trailing dot. That way 订金 as
                ' a charge becomes column "订金" and as a refund becomes "订金.", and the two don't
                ' collide. Both get width 88.
                If s(0) = "收费" Then
                    .AddDef(s(1), GetType(Double), "", "收入_" & s(1))
                    strFy &= "|" & s(1) & "|88"
                Else
                    .AddDef(s(1) & ".", GetType(Double), "", "支出_" & s(1))
                    strFy &= "|" & s(1) & ".|88"
                End If
            Next
            .AddDef("合计", GetType(Double))
        End With
        Dim t As Table = OO_00oOO.Tables.Item("财务中心_Table_时段")
        t.DataSource = bldr.BuildDataSource()
        ' For example, with one charge and one refund of 订金 this gives
        ' "所在楼层|120|房间名称|120|订金|88|订金.|88|合计|150".
        t.SetColVisibleWidth("所在楼层|120|房间名称|120" & strFy & "|合计|150")
        For Each c As Col In t.Cols
            c.TextAlign = TextAlignEnum.MiddleCenter
        Next
        t.MergeMode = MergeModeEnum.CustomMerge

        ' Building and floor cells are merged. Sorting by the same columns keeps equal values next
        ' to each other so they can merge.
        t.MergeCols.Clear()
        t.MergeCols.Add("楼房名称")
        t.MergeCols.Add("所在楼层")
        t.MergeSort = "楼房名称,所在楼层"
        t.AllowMerge = True
        t.ListMode = True

        Dim comb_abs As Foxtable.WinForm.ComboBox = e.Form.Controls.Item("Comb_sdlf")
        ' Selects the first building if there is one.
        If comb_abs.Items.Count > 0 Then comb_abs.SelectedIndex = 0

        Dim time_st As Foxtable.WinForm.DateTimePicker = e.Form.Controls.Item("时段开始")
        Dim time_end As Foxtable.WinForm.DateTimePicker = e.Form.Controls.Item("时段结束")
        ' The default period runs from the first of this month to today. For example, on the 15th
        ' it covers days 1 to 15.
        time_st.Value = New Date(Date.Today.Year, Date.Today.Month, 1)
        time_end.Value = Date.Today

        Dim btnCx As Foxtable.WinForm.Button = e.Form.Controls.Item("btn_时段查询")
        ' Clicking the query button runs the period query with these defaults.
        btnCx.PerformClick()
    End Sub
    '==改变视图==
    Public Sub AyM6fhvIuBAd3WmTF(ByVal e As Foxtable.ControlEventArgs)
        Dim sp As Foxtable.WinForm.SplitContainer = e.Form.Controls.Item("SplitContainer1")
        Dim roomMenu As Foxtable.WinForm.Strip = e.Form.Strips.Item("房间管理菜单")
        ' The stored view name picks which panels show, and its default is 双视图. Any name not
        ' matched shows both panels, and the menu item shows the stored name as it is.
        Dim strShiTu As String = OO_00oOO.Functions.Execute("GetConfigInfo", "roomFeeView", "双视图")
        '改变视图
        Select Case strShiTu
            Case "预收视图"
                sp.Panel1.Collapsed = False
                sp.Panel2.Collapsed = True
            Case "已收视图"
                sp.Panel1.Collapsed = True
                sp.Panel2.Collapsed = False
            Case "双视图"
                sp.Panel1.Collapsed = False
                sp.Panel2.Collapsed = False
            Case Else
                sp.Panel1.Collapsed = False
                sp.Panel2.Collapsed = False
        End Select
        '改菜单名称
        roomMenu.Items.Item("视图").Text = strShiTu
    End Sub
End Module
