' Event handlers for Foxtable forms. One fills a summary TopicBar with charge and refund totals
' from Waterfee for today, this month and the year to date. One rebuilds a per-form meter-reading
' list from CostSetting and the yibiao readings. Others switch the layout of a settings table,
' open forms, mark an audit row as posted, or turn a booking fee into a deposit and save the
' affected tables. Option Compare Text makes string tests such as cbState = "本月未抄表" ignore case.
Option Compare Text
Imports Foxtable.WinForm


Partial Public Module UserCode

    ''' <summary>
    ''' Each period runs four Compute sums over paid, split by opType ('收费' or '退费') and by Houston
    ''' 1 or 0, and then writes six link texts. The four variables are reused, so each profit line
    ''' must follow its own period's sums.
    ''' </summary>
    Public Sub A3Yb2ZKexeXTxe35i(e As Foxtable.FormEventArgs)
        '加载报表右上角的时间变量
        e.Form.Text = Format(DateTime.Today(), "yyyy 年 MM 月 dd日") & "  收费统计"
        Dim topicBar1 As TopicBar = e.Form.Controls("TopicBar1")
        Dim dt As DateTime = DateTime.Today
        Dim postedIncome As Double
        Dim unpostedIncome As Double
        Dim postedRefund As Double
        Dim unpostedRefund As Double

        '今日收费统计 已进账收入
        postedIncome = DataTables("Waterfee").Compute("sum(paid)", "payDate = #" & dt & "# and opType = '收费' and Houston = 1")
        topicBar1.Pages("今日收费统计").Links("已进账收入总计").Text = "已进账收入总计 : " & postedIncome & " 元"

        '今日 未进账收入
        unpostedIncome = DataTables("Waterfee").Compute("sum(paid)", "payDate = #" & dt & "# and opType = '收费' and Houston = 0")
        topicBar1.Pages("今日收费统计").Links("未进账收入总计").Text = "未进账收入总计 : " & unpostedIncome & " 元"

        '今日 已进账支出
        postedRefund = DataTables("Waterfee").Compute("sum(paid)", "payDate = #" & dt & "# and opType = '退费' and Houston = 1")
        topicBar1.Pages("今日收费统计").Links("已进账支出总计").Text = "已进账支出总计 : " & postedRefund & " 元"

        '今日 未进账支出
        unpostedRefund = DataTables("Waterfee").Compute("sum(paid)", "payDate = #" & dt & "# and opType = '退费' and Houston = 0")
        topicBar1.Pages("今日收费统计").Links("未进账支出总计").Text = "未进账支出总计 : " & unpostedRefund & " 元"

        '今日 未进账利润
        topicBar1.Pages("今日收费统计").Links("未进账利润").Text = "未进账利润总计 : " & (unpostedIncome + unpostedRefund) & " 元"

        '今日 已进账利润
        topicBar1.Pages("今日收费统计").Links("已进账利润").Text = "已进账利润总计 : " & (postedIncome + postedRefund) & " 元"


        '本月收费统计
        Dim dat As DateTime
        ' The month range runs from day 1 to DaysInMonth; a 30-day month gives day 1 to day 30,
        ' with both ends included by >= and <=.
        dat = New DateTime(dt.Year, dt.Month, 1)
        Dim dat2 As DateTime
        dat2 = New DateTime(dt.Year, dt.Month, DateTime.DaysInMonth(dt.Year, dt.Month))

        '本月收费统计 已进账收入
        postedIncome = DataTables("Waterfee").Compute("sum(paid)", "payDate >= #" & dat & "# and  payDate <= #" & dat2 & "# and opType = '收费' and Houston = 1")
        topicBar1.Pages("本月收费统计").Links("已进账收入总计").Text = "已进账收入总计 : " & postedIncome & " 元"

        '本月 未进账收入
        unpostedIncome = DataTables("Waterfee").Compute("sum(paid)", "payDate >= #" & dat & "# and  payDate <= #" & dat2 & "# and opType = '收费' and Houston = 0")
        topicBar1.Pages("本月收费统计").Links("未进账收入总计").Text = "未进账收入总计 : " & unpostedIncome & " 元"

        '本月 已进账支出
        postedRefund = DataTables("Waterfee").Compute("sum(paid)", "payDate >= #" & dat & "# and  payDate <= #" & dat2 & "# and opType = '退费' and Houston = 1")
        topicBar1.Pages("本月收费统计").Links("已进账支出总计").Text = "已进账支出总计 : " & postedRefund & " 元"

        '本月 未进账支出
        unpostedRefund = DataTables("Waterfee").Compute("sum(paid)", "payDate >= #" & dat & "# and  payDate <= #" & dat2 & "# and opType = '退费' and Houston = 0")
        topicBar1.Pages("本月收费统计").Links("未进账支出总计").Text = "未进账支出总计 : " & unpostedRefund & " 元"

        '本月 未进账利润
        topicBar1.Pages("本月收费统计").Links("未进账利润").Text = "未进账利润总计 : " & (unpostedIncome + unpostedRefund) & " 元"

        '本月 已进账利润
        topicBar1.Pages("本月收费统计").Links("已进账利润").Text = "已进账利润总计 : " & (postedIncome + postedRefund) & " 元"


        '本年第一天至本月最后一天
        dat = New DateTime(dt.Year, 1, 1)
        ' The year-to-date range stops at the end of the current month, so later months are left
        ' out, but later days of this month are included.
        dat2 = New DateTime(dt.Year, dt.Month, DateTime.DaysInMonth(dt.Year, dt.Month))

        '本年收费统计 已进账收入
        postedIncome = DataTables("Waterfee").Compute("sum(paid)", "payDate >= #" & dat & "# and  payDate <= #" & dat2 & "# and opType = '收费' and Houston = 1")
        topicBar1.Pages("本年收费统计").Links("已进账收入总计").Text = "已进账收入总计 : " & postedIncome & " 元"

        '本年 未进账收入
        unpostedIncome = DataTables("Waterfee").Compute("sum(paid)", "payDate >= #" & dat & "# and  payDate <= #" & dat2 & "# and opType = '收费' and Houston = 0")
        topicBar1.Pages("本年收费统计").Links("未进账收入总计").Text = "未进账收入总计 : " & unpostedIncome & " 元"

        '本年收费统计 已进账支出
        postedRefund = DataTables("Waterfee").Compute("sum(paid)", "payDate >= #" & dat & "# and  payDate <= #" & dat2 & "# and opType = '退费' and Houston = 1")
        topicBar1.Pages("本年收费统计").Links("已进账支出总计").Text = "已进账支出总计 : " & postedRefund & " 元"

        '本年 未进账支出
        unpostedRefund = DataTables("Waterfee").Compute("sum(paid)", "payDate >= #" & dat & "# and  payDate <= #" & dat2 & "# and opType = '退费' and Houston = 0")
        topicBar1.Pages("本年收费统计").Links("未进账支出总计").Text = "未进账支出总计 : " & unpostedRefund & " 元"

        '本年 未进账利润
        topicBar1.Pages("本年收费统计").Links("未进账利润").Text = "未进账利润总计 : " & (unpostedIncome + unpostedRefund) & " 元"

        '本年 已进账利润
        topicBar1.Pages("本年收费统计").Links("已进账利润").Text = "已进账利润总计 : " & (postedIncome + postedRefund) & " 元"

    End Sub

    ''' <summary>
    ''' Rebuilds this form's reading list. A first pass adds one row per matching cost setting, and
    ''' a second pass fills in the previous and current readings for each row.
    ''' </summary>
    Public Sub A50vuL01SCAEzsBCk(e As Foxtable.ControlEventArgs)
        Dim cb_yibiao As ComboBox = e.Form.Controls("仪表选择")
        Dim btn_save As Button = e.Form.Controls("btn_save")
        ' The save button is set before the building check, so it follows the reading state even
        ' when the handler returns early.
        If e.Form.Controls("抄表状态").Value = "本月未抄表" Then
            btn_save.Enabled = True
        Else
            btn_save.Enabled = False
        End If
        Dim cb_lf As ComboBox = e.Form.Controls("cbloufang") ' 楼房下拉框
        If cb_lf.Value = "请选择楼房" Then
            MessageBox.Show("请选择您要抄表的楼房!", "提示")
            Return
        End If

        Dim dt1 As DataTable = DataTables("fangwuTable") '房屋表
        Dim dtSet As DataTable = DataTables("CostSetting") ' 费用设置表
        Dim dtYibiao As DataTable = DataTables("yibiao") '抄表表
        ' The detail table name comes from the form name, so each form works on its own table.
        Dim dt2 As DataTable = DataTables(e.Form.Name & "_chaobiaoTable") '本窗口的抄表明细表
        Dim dr2 As DataRow '明细行
        Dim drCb As DataRow '房屋行

        Dim drFw As DataRow = cb_lf.SelectedItem
        Dim ybName As String = cb_yibiao.SelectedValue
        ' Keeps only the text before the first "(", for example "水表(1)" becomes "水表", so it can
        ' match freeName.
        ybName = ybName.Split("("c)(0)

        Dim dr3 As DataRow '抄表表最新一条
        Dim dr4 As DataRow '抄表表倒数第二条
        Dim dtime As DateTime
        Dim cbState As Object

        ' StopRedraw here pairs with ResumeRedraw at the end. After Clear, the second loop sees
        ' only the rows added by the first loop.
        dt2.StopRedraw()
        dt2.DataRows.Clear(True)

        '查询的条件检索
        Dim strSearch As String
        strSearch = "lfID = " & drFw.Item("ID") & "and freeName = '" & ybName & "' and  freeName <> '请选择'"
        Dim drs1 As List(Of DataRow) = dtSet.Select(strSearch)

        For Each dr In drs1
            drCb = dr.GetParentRow("fangwuTable")

            ' Rooms whose rentalState is False get no reading row.
            If drCb.Item("rentalState") = False Then Continue For

            ' Sorting by addDate DESC and then dushu DESC makes Find return the latest reading; on
            ' the same date, the higher reading wins.
            dr3 = dtYibiao.Find("roomID = " & dr.Item("roomID") & "and freeName = '" & dr.Item("freeName") & "'", "addDate DESC ,dushu DESC")
            If Not dr3 Is Nothing Then
                dtime = dr3.Item("addDate")
            Else
                ' Nothing gives DateTime.MinValue, which is year 1. A room with no readings is
                ' kept in the "本月未抄表" state and skipped in the "本月已抄表" state, because year 1 is
                ' before the current year.
                dtime = Nothing
            End If
            cbState = e.Form.Controls("抄表状态").Value
            ' In the "not yet read" state, rooms already read this month are skipped. In the
            ' "read" state, rooms whose latest reading is from an earlier month are skipped.
            If cbState = "本月未抄表" Then
                If dtime.Year = Date.Today.Year And dtime.Month = Date.Today.Month Then
                    Continue For
                End If

            ElseIf cbState = "本月已抄表" Then
                If dtime.Year < Date.Today.Year Or (dtime.Year = Date.Today.Year And dtime.Month < Date.Today.Month) Then
                    Continue For
                End If

            End If

            ' New rows start ticked (xuan = True) and dated today. The second loop may overwrite
            ' riqi.
            dr2 = dt2.AddNew

            dr2.Item("xuan") = True
            dr2.Item("lfID") = dr.Item("lfID") ' 楼房名称
            dr2.Item("senID") = dr.Item("senID") ' 所属区域
            dr2.Item("roomID") = dr.Item("roomID") ' 房号
            Dim rt As DataRow
            '租约
            rt = DataTables("RentManagement").Find("roomID = " & dr.Item("roomID") & " and ContractStatus = '在租'")

            If Not rt Is Nothing Then
                dr2.Item("rentID") = rt.Item("ID")
            End If

            dr2.Item("freeID") = dr.Item("ID") ' 费用设置id
            dr2.Item("roomName") = drCb.Item("fwName") ' 房间
            ' If the setting has a blank ybName, the fee name is shown in its place.
            If dr.Item("ybName") = "" Then
                dr2.Item("ybName") = dr.Item("freeName") ' 仪表替代
            Else
                dr2.Item("ybName") = dr.Item("ybName") ' 仪表替代
            End If

            dr2.Item("Price") = dr.Item("Price") ' 单价
            dr2.Item("freeName") = dr.Item("freeName") ' 费用名
            dr2.Item("freeType") = dr.Item("freeType")

            dr2.Item("riqi") = Date.Today()

        Next

        For Each dr In dt2.DataRows

            dr3 = dtYibiao.Find("roomID = " & dr.Item("roomID") & "and freeName = '" & dr.Item("freeName") & "'", "addDate DESC ,dushu DESC")
            ' The extra argument 1 takes the second row in the same order, which is the reading
            ' before the latest one.
            dr4 = dtYibiao.Find("roomID = " & dr.Item("roomID") & "and freeName = '" & dr.Item("freeName") & "'", "addDate DESC ,dushu DESC", 1)

            cbState = e.Form.Controls("抄表状态").Value
            ' Before this month's reading, the previous value is the latest reading, or 0 when the
            ' room has none.
            If cbState = "本月未抄表" Then
                If Not dr3 Is Nothing Then
                    dr.Item("preDushu") = dr3.Item("dushu")
                Else
                    dr.Item("preDushu") = 0
                End If
            ElseIf cbState = "本月已抄表" Then
                ' After this month's reading, the latest reading is the current one and the one
                ' before it is the previous value. dr3 is used without a check because the first
                ' pass skipped rooms with no readings in this state.
                If Not dr4 Is Nothing Then
                    dr.Item("preDushu") = dr4.Item("dushu")
                Else
                    dr.Item("preDushu") = 0
                End If

                dr.Item("dushu") = dr3.Item("dushu")
                dr.Item("riqi") = dr3.Item("addDate")
                dr.Item("cbID") = dr3.Item("ID")
            End If

        Next

        dt2.ResumeRedraw()
    End Sub

    ''' <summary>
    ''' The checkbox switches between a wide layout filtered on OKfree = 1 and a narrower one
    ''' filtered on selected = 1. Both layouts are limited to the current fangwuTable row's ID.
    ''' </summary>
    Public Sub AEksrATLghxE0jwe2(e As Foxtable.ControlEventArgs)
        Dim dt As Table = Tables(e.Form.Name & "_settingTable")

        If e.Sender.Checked = True Then
            dt.SetColVisibleWidth("selected|40|freeName|80|Price|80|Unit|80|freeType|70|ybName|70|公摊|40|chargeCycle|70|precision|70|senior|60|sortID|40|OKfree|30")
            dt.Filter = "roomID = " & Tables("fangwuTable").Current.Item("ID") & "and OKfree = 1"
        Else
            dt.SetColVisibleWidth("selected|50|freeName|150|Price|150|Unit|150|freeType|150|chargeCycle|70")
            dt.Filter = "roomID = " & Tables("fangwuTable").Current.Item("ID") & " and selected = 1"
        End If

        dt = Nothing
    End Sub

    Public Sub AA1piHoC2ENnnzBoo(e As Foxtable.ControlEventArgs)
        ' Opens the 临时抄表 form with Int32.MaxValue for both arguments.
        Forms("临时抄表").Open(Int32.MaxValue, Int32.MaxValue)
    End Sub

    Public Sub A0mpIW0Auq3oRwWcQ(e As Foxtable.ControlEventArgs)
        ' Opens the 费用查询 form with Int32.MaxValue for both arguments.
        Forms("费用查询").Open(Int32.MaxValue, Int32.MaxValue)
    End Sub

    Public Sub AVrGMlvbGJzI3cSTm(e As Foxtable.ControlEventArgs)
        ' When 询问 is checked, the current audit row is marked Houston = True without asking.
        ' Otherwise a Yes/No prompt decides.
        If (e.Form.Controls("询问").Checked = True) Then
            Tables("批量审查打单_Table_shenhe").Current.Item("Houston") = True
        Else
            Dim strMessage As String = "您确认该收费进账吗?" & vbCrLf & "确认进账后,该费用将不可修改!"
            Dim r As DialogResult = MessageBox.Show(strMessage, "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If r = DialogResult.Yes Then
                Tables("批量审查打单_Table_shenhe").Current.Item("Houston") = True
            End If
        End If

        ' 填数据 is clicked in every case, even when the user answered No.
        Dim btn As Button = e.Form.Controls("填数据")
        btn.PerformClick()
    End Sub

    ''' <summary>
    ''' Proceeds only after Yes. It turns the current lease's booking-fee charge into a deposit
    ''' priced from the room's 押金 cost setting.
    ''' </summary>
    Public Sub ADGwOcgJAair05YvK(e As Foxtable.ControlEventArgs)
        Dim result As DialogResult '确认弹窗
        result = MessageBox.Show("您确定将订单转为押金吗 ?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        Dim drSet As DataRow
        Dim rmTable As Table
        Dim bpTable As Table
        Dim bp As DataRow
        Dim drCh As DataRow
        Dim chTable As Table
        If result = DialogResult.Yes Then

            rmTable = Tables("RentManagement") '租约表
            bpTable = Tables("Waterfee")
            chTable = Tables("ChargeDetails") '费用缴费表
            Dim setTable As Table '费用设置表
            setTable = Tables("CostSetting")

            drSet = setTable.DataTable.Find("roomID = " & Tables("fangwuTable").Current.Item("ID") & "and freeName = '押金' and freeType = '押金'")
            bp = bpTable.DataTable.Find("roomID = " & Tables("fangwuTable").Current.Item("ID") & "and rentID = " & rmTable.Current.Item("ID") & " and ChargeType  = '订金' and opType = '收费'")

            ' Nothing changes unless a booking-fee charge exists for this room and the current
            ' lease and the room has that deposit setting; no message is shown in that case.
            If Not bp Is Nothing AndAlso Not drSet Is Nothing Then
                ' Receivable and paid are both set to the deposit price, and payDate becomes
                ' today, so the row moves into today's totals in the summary.
                bp.Item("ChargeType") = "押金"
                bp.Item("Receivable") = drSet.Item("Price") ' 应收金额
                bp.Item("paid") = drSet.Item("Price") ' 实收金额
                '缴费时间
                bp.Item("payDate") = Date.Today
                bp.Item("Startdate") = rmTable.Current.Item("CheckInDate")
                bp.Item("Enddate") = rmTable.Current.Item("outDate")
                ' The lease is marked as holding a deposit before the tables are saved.
                rmTable.Current.Item("yajin") = "已收押金"

                ' The matching ChargeDetails row is optional; when it is missing, only Waterfee
                ' and the lease change.
                drCh = chTable.DataTable.Find("roomID = " & Tables("fangwuTable").Current.Item("ID") & "and rentID = " & rmTable.Current.Item("ID") & " and freeName  = '订金' and opType = '收费'")
                If Not drCh Is Nothing Then
                    drCh.Item("freeType") = "押金"
                    drCh.Item("price") = drSet.Item("Price") '金额
                    drCh.Item("freeName") = "押金"
                    drCh.Item("addDate") = Date.Today '时间
                End If
                ' Four tables are saved one by one; customerInfo is saved as well, though this
                ' handler does not change it.
                rmTable.DataTable.Save()
                DataTables("customerInfo").Save()
                bpTable.DataTable.Save()
                chTable.DataTable.Save()
                ' Clicking sx refreshes the form before the success message is shown.
                Dim btn As Button = e.Form.Controls("sx")
                btn.PerformClick()
                MessageBox.Show("订金转为押金成功!", "提示")
            End If

        End If

    End Sub

End Module
