' Event handlers for Foxtable forms that manage rooms and their fees: they discard or save table
' edits, build a monthly meter-reading summary per room, toggle a room's late-fee item, open
' floor, contract and activation forms, and report a room's billing status. Most handlers work on
' shared tables such as fangwuTable, CostSetting and yibiao, and on the current row of
' Tables("fangwuTable"). Some handlers drive others by calling PerformClick on a button, so that
' button's own handler runs before the caller carries on. Option Compare Text makes the = string
' tests below, such as those against "全部", ignore case.
Option Compare Text

Partial Public Module UserCode

    '请在此加入自定义代码
    Sub Afb24orL3Fyt1XBIt(ByVal e As Foxtable.ControlEventArgs)
        ' Drops every unsaved edit to CostSetting before the form closes, so nothing half-edited
        ' stays pending in the table.
        DataTables("CostSetting").RejectChanges()
        e.Form.Close()
    End Sub
    ''' <summary>
    ''' Refills the form's 抄表统计 table with one row per room and selected cost item. Month columns
    ''' named 1 to 12 get a reading, a usage or an amount for the year in comb_xnf, and subtotals
    ''' and merged cells are added at the end.
    ''' </summary>
    Sub AsVgLn0kgJOff1k3L(ByVal e As Foxtable.ControlEventArgs)
        Dim comb As WinForm.ComboBox = e.Form.Controls.Item("Comb_选楼房")
        Dim row As DataRow = comb.SelectedItem
        If row Is Nothing Then
            MessageBox.Show("没有找到房间", "提示")
            Exit Sub
        End If
        Dim comb_xtjf As WinForm.ComboBox = e.Form.Controls.Item("comb_xyb")
        If comb_xtjf.Value Is Nothing Then
            MessageBox.Show("未添加仪表费用,请到基础设置中添加!", "提示")
            Exit Sub
        End If
        Dim fangjianRows As New List(Of DataRow)
        Dim yibiaoRows, Rows As New List(Of DataRow)
        Dim comb_lc As WinForm.ComboBox = e.Form.Controls("Comb_选楼层")
        Dim comb_nqz As WinForm.ComboBox = e.Form.Controls.Item("comb_xnf")
        Dim comb_yj As WinForm.ComboBox = e.Form.Controls.Item("comb_xlx")
        ' With 全部 every room of the building is taken. Otherwise the floor is looked up by parent
        ' ID and name, and only rooms under it are taken; if no floor matches, fangjianRows stays
        ' empty and the table ends up empty.
        If comb_lc.SelectedValue = "全部" Then
            fangjianRows = DataTables("fangwuTable").Select("louID = " & row.Item("ID") & " and levelType = '房间'", "ID")
        Else
            Dim louRow As DataRow = DataTables("fangwuTable").Find("fuID = " & row.Item("ID") & " and fwName = '" & comb_lc.SelectedValue & "'")
            If louRow IsNot Nothing Then
                fangjianRows = DataTables("fangwuTable").Select("louID = " & row.Item("ID") & " and levelType = '房间' and fuID = " & louRow.Item("ID"), "ID")
            End If
        End If
        Dim lbl_senID As WinForm.Label = e.Form.Controls("费用senID")
        Dim senID As String = lbl_senID.Text
        ' The label holds sen IDs joined by "|" in the same order as the combo items, so the
        ' selected index picks one out; for example "3|5|8" with the second item selected gives
        ' "5".
        senID = senID.Split("|")(comb_xtjf.SelectedIndex)
        Dim yibiaoTable As Foxtable.Table = Tables(e.Form.Name & "_抄表统计")

        ' Every existing row is cleared before the refill; redraw stays off until ResumeRedraw at
        ' the end.
        yibiaoTable.DataTable.DeleteFor("")
        yibiaoTable.StopRedraw()
        For Each fangjianrow As DataRow In fangjianRows
            ' 全部 takes each selected cost item of type 用量计费 or 限额计费; any other choice takes only
            ' the items with the chosen sen ID.
            If comb_xtjf.Value = "全部" Then
                Rows = DataTables("CostSetting").Select("roomID = " & fangjianrow.Item("ID") & " and selected = 1 and (freeType = '用量计费' or freeType = '限额计费')")
            Else
                Rows = DataTables("CostSetting").Select("roomID = " & fangjianrow.Item("ID") & " and selected = 1 and  senID = " & senID)
            End If
            For Each Rowitem As DataRow In Rows
                Dim row1 As Row = yibiaoTable.AddNew
                row1.Item("roomID") = fangjianrow.Item("ID")
                row1.Item("senID") = Rowitem.Item("senID")
                row1.Item("freeID") = Rowitem.Item("ID")
                ' The floor name comes from the room's parent row.
                Dim louRow As DataRow = DataTables("fangwuTable").Find("ID = " & fangjianrow.Item("fuID"))
                If louRow IsNot Nothing Then
                    row1.Item("LCName") = louRow.Item("fwName")
                End If
                row1.Item("fwName") = fangjianrow.Item("fwName")
                row1.Item("freeName") = Rowitem.Item("freeName")
                ' With no year chosen, the month cells stay blank.
                If comb_nqz.Value Is Nothing Then

                Else
                    For Each col As Col In yibiaoTable.Cols
                        ' Only numeric column names are months. rqz is the last day of that month,
                        ' from DaysInMonth, so month 2 of a leap year ends on day 29.
                        If Not IsNumeric(col.Name) Then

                        Else
                            Dim rqz As Date = New Date(comb_nqz.Value, CInt(col.Name), DateTime.DaysInMonth(comb_nqz.Value, CInt(col.Name)))
                            Select Case comb_yj.Value
                                Case "读数"
                                    '5.10日，由于跨月，需要增加开始日期的临界条件，如果读数day是15日，本月超过这个条件的只能查到上个月读数，就会导致错误
                                    Dim qsrq As Date = New Date(comb_nqz.Value, CInt(col.Name), 1)
                                    ' The search is sorted newest first, so Find returns the last
                                    ' reading dated inside the month; the building row held in row
                                    ' is no longer needed at this point.
                                    row = DataTables("yibiao").Find("roomID = " & fangjianrow.Item("ID") & " And senID = '" & Rowitem.Item("senID") & " ' and " & "[addDate] >= #" & qsrq & "# And " & "[addDate] <= #" & rqz & "#", "addDate DESC")
                                    If row IsNot Nothing Then
                                        row1.Item(col.Name) = row.Item("dushu")
                                    End If
                                Case "用量", "金额"
                                    ' All readings up to month end come newest first, with ID
                                    ' breaking ties on the same date; a usage needs at least two
                                    ' of them, otherwise the cell stays blank.
                                    Dim Rows_yb = DataTables("yibiao").Select("roomID = " & fangjianrow.Item("ID") & " And senID = '" & Rowitem.Item("senID") & " ' and " & "[addDate] <=  #" & rqz & "#", "addDate DESC,ID DESC")
                                    If Rows_yb.Count <= 1 Then
                                        Continue For
                                    End If
                                    Dim addDate As Date = Rows_yb.Item(0).Item("addDate")
                                    ' If the newest reading up to month end falls in an earlier
                                    ' month (or this month of an earlier year), nothing was read
                                    ' this month and the cell is left empty.
                                    If addDate.Month <> col.Name OrElse addDate.Year <> comb_nqz.Value Then
                                        Continue For
                                    End If

                                    Dim rowglr As DataRow = Rows_yb.Item(0)
                                    Dim rowqyzd As DataRow = Rows_yb.Item(1)

                                    Dim yongliang As Double
                                    ' The gl value of the newest reading decides which earlier
                                    ' readings it is subtracted from.
                                    Select Case rowglr.Item("gl")
                                        Case "换表"
                                            If Rows_yb.Count > 3 Then
                                                ' With four or more readings the usage is two
                                                ' differences added together: readings 50, 0, 980
                                                ' and 900 give (50 − 0) + (980 − 900) = 130. With
                                                ' fewer, only the two newest are used.
                                                yongliang = (rowglr.Item("dushu") - Rows_yb.Item(1).Item("dushu")) + Rows_yb.Item(2).Item("dushu") - Rows_yb.Item(3).Item("dushu")
                                            Else
                                                yongliang = rowglr.Item("dushu") - rowqyzd.Item("dushu")
                                            End If
                                        Case "补录"
                                            ' A back-filled reading is compared with the third
                                            ' newest, skipping the second; with no third, with the second.
                                            If Rows_yb.Count > 2 Then
                                                yongliang = rowglr.Item("dushu") - Rows_yb.Item(2).Item("dushu")
                                            Else
                                                yongliang = rowglr.Item("dushu") - rowqyzd.Item("dushu")
                                            End If
                                        Case Else
                                            ' The plain case subtracts the second newest reading
                                            ' from the newest, so 1250 and 1200 give 50.
                                            yongliang = (rowglr.Item("dushu") - rowqyzd.Item("dushu"))
                                    End Select
                                    ' 金额 multiplies the usage by the Price on the newest reading,
                                    ' so a usage of 50 at 0.6 gives 30.
                                    If comb_yj.Value = "用量" Then
                                        row1.Item(col.Name) = yongliang
                                    Else
                                        row1.Item(col.Name) = yongliang * rowglr.Item("Price")
                                    End If
                            End Select
                        End If
                    Next
                End If
            Next
        Next
        With yibiaoTable
            ' Old groups are cleared so that repeated runs do not stack subtotals. Subtotal() has
            ' to come after the groups are added.
            .SubtotalGroups.Clear()
            .GroupAboveData = e.Form.Controls("是否排序").Checked
            .TreeVisible = True
            .SpillNode = True
            ' The optional group adds a per-floor subtotal of the twelve month columns; the "*"
            ' group after it always adds a grand total.
            If e.Form.Controls("分组统计").Checked = True Then
                Dim Group As New SubtotalGroup
                Group.Aggregate = AggregateEnum.Sum
                Group.GroupOn = "LCName"
                Group.TotalOn = "1,2,3,4,5,6,7,8,9,10,11,12"
                Group.Caption = "{0} 小计"
                .SubtotalGroups.Add(Group)
            End If
            Dim Group2 As New SubtotalGroup
            Group2.Aggregate = AggregateEnum.Sum
            Group2.GroupOn = "*"
            Group2.TotalOn = "1,2,3,4,5,6,7,8,9,10,11,12"
            Group2.Caption = "总计"
            .SubtotalGroups.Add(Group2)
            .Subtotal()
            ' Repeated floor and room names are merged, and RestrictRows limits the merging within
            ' each row span.
            .MergeCols.Add("LCName")
            .MergeCols.Add("fwName")
            .MergeMode = MergeModeEnum.RestrictRows
            .AllowMerge = True
        End With
        yibiaoTable.ResumeRedraw()
    End Sub
    Sub AWd4zAsdsEtkU6NFh(ByVal e As Foxtable.ControlEventArgs)

        ' Looks up the late-fee cost item for the room that is current in fangwuTable.
        Dim costRow As DataRow = DataTables("CostSetting").Find("freeType = '滞纳金' and roomID = " & Tables("fangwuTable").Current.Item("ID"))
        If costRow Is Nothing AndAlso e.Sender.Checked Then
            ' The checkbox is flipped back, so it does not show a late fee that cannot be stored
            ' (the unchecking raises this again, which then only refreshes).
            e.Sender.Checked = Not (e.Sender.Checked)
            MessageBox.Show("未设置滞纳金费用项目 , 请到基础设置中设置!")
        Else
            ' Sets selected on every late-fee item of that room to the checkbox state, then clicks
            ' btn_sx so that button's handler runs after the change.
            DataTables("CostSetting").ReplaceFor("selected", e.Sender.Checked, "freeType = '滞纳金' and roomID = " & Tables("fangwuTable").Current.Item("ID"))
            Dim btn_sx As WinForm.Button = e.Form.Controls("btn_sx")
            btn_sx.PerformClick()
        End If
    End Sub

    Sub AWeYLipp41dWvAOkd(ByVal e As Foxtable.FormEventArgs)
        ' Both tables lose their unsaved edits when this form event fires.
        DataTables("RentManagement").RejectChanges()
        DataTables("customerInfo").RejectChanges()
    End Sub

    Sub AcfpBra3TyWfsCpte(ByVal e As Foxtable.ControlEventArgs)
        Dim fwTree As WinForm.TreeView = e.Form.Controls("fwTree")
        If fwTree.SelectedNode IsNot Nothing Then
            ' Only a node on level 1 of the tree is accepted; any other level, or no selection,
            ' just shows the prompt.
            If fwTree.SelectedNode.Level = 1 Then
                Dim btn_xz As WinForm.Button = e.Form.Controls("btn_sx")
                ' The btn_sx caption is changed before the 编辑楼房 form opens.
                btn_xz.Text = "新增楼层"
                Forms("编辑楼房").Open(Integer.MaxValue, Integer.MaxValue)
            Else
                MessageBox.Show("请选择要新增楼层的楼房", "提示")
            End If

        Else
            MessageBox.Show("请选择要新增楼层的楼房", "提示")
        End If
    End Sub
    Sub AkeOZF7hXGlih8oHw(ByVal e As Foxtable.ControlEventArgs)
        ' Saves the 公摊管理 changes first, then confirms and closes the form.
        DataTables("公摊管理").Save()
        MessageBox.Show("保持成功!", "提示")
        e.Form.Close()
    End Sub

    Sub AKvfLshYichF3qgU8(ByVal e As Foxtable.ControlEventArgs)
        ' The contract form opens only when the current room's rentalState is True.
        If Tables("fangwuTable").Current.Item("rentalState") = True Then

            Forms("合同打印").Open(Integer.MaxValue, Integer.MaxValue)

        Else

            MessageBox.Show("该房间还没出租,不可操作", "提示")

        End If
    End Sub


    ''' <summary>
    ''' Checks a code typed in TextBox1. It is decrypted, its part before the first "|" must equal
    ''' the stored TellNo setting, and its second part is stored as the Count setting.
    ''' </summary>
    Sub ATL19pncgM37zR9gv(ByVal e As Foxtable.ControlEventArgs)

        '验证码 = 登录号码 + "|" + 项目期限

        Dim yanzhengma As String = DecryptText(e.Form.Controls("TextBox1").Text, "<DECRYPT_KEY>", "<DECRYPT_SALT>")

        '登陆时需要读取登录号码
        Dim login As String = Functions.Execute("GetConfigInfo", "TellNo", "")

        ' Text without "|" is rejected before Split is indexed. With more than one "|", only the
        ' first two parts are used, so "a|b|c" stores "b".
        If Not yanzhengma.Contains("|") Then
            MessageBox.Show("无效的验证码!", "提示")
        Else
            If yanzhengma.Split("|")(0) = login Then
                '项目期限
                Functions.Execute("SetConfigInfo", "Count", yanzhengma.Split("|")(1))
                MessageBox.Show("验证通过,请重新登录", "提示")
                e.Form.Close()
            Else
                MessageBox.Show("无效的验证码!", "提示")
                Exit Sub
            End If
        End If
    End Sub

    Sub AZIc0LJPnv6mqQ7MN(ByVal e As Foxtable.ControlEventArgs)
        ' The 状态检查 button on the 日常管理 form is clicked first, so its handler runs before the
        ' current rows below are read.
        Dim btn_jzjc As WinForm.Button = Forms("日常管理").Controls("Btn_状态检查")
        btn_jzjc.PerformClick()
        Dim jzQk As WinForm.Label = e.Form.Controls("记账情况")

        Dim row As Row = Tables("fangwuTable").Current
        Dim row1 = Tables("RentManagement").Current
        ' Builds a three-line red message from the current room and rental rows: charges recorded,
        ' charges received and deposit returned.
        jzQk.ForeColor = Color.Red

        If row.Item("chargeState") = True Then
            jzQk.Text = "您还有费用未记账,请先记账!"
        Else
            jzQk.Text = "您所有的费用已记账!"
        End If

        If row.Item("IsHouston") = True Then
            jzQk.Text = jzQk.Text & vbCrLf & "您还有费用未进账,请先进账!"
        Else
            jzQk.Text = jzQk.Text & vbCrLf & "您所有的费用已进账!"
        End If

        ' Any yajin value other than 已退押金 counts as a deposit not yet returned.
        If row1.Item("yajin") <> "已退押金" Then
            jzQk.Text = jzQk.Text & vbCrLf & "该房间的押金还没退还,请先退费!"
        Else
            jzQk.Text = jzQk.Text & vbCrLf & "押金已退还!"
        End If

    End Sub

End Module
