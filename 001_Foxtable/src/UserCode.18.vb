Option Compare Text

Partial Public Module UserCode

    '计算过账到当前
    Public Sub AYNJB1KWxFZUkTVri(ByVal e As Foxtable.ControlEventArgs)

        Dim LvouFang1 As WinForm.ComboBox = e.Form.Controls("fwLouFang") '参数lvw控件名；

        '当前所选楼房节点
        Dim louCurrent As DataRow = LvouFang1.SelectedItem
        If louCurrent Is Nothing Then '判断选中行是否为空
            Exit Sub '跳出程序
        End If

        Dim fangwutable As Table = Tables("fangwuTable")
        Dim CostSetting As Table = Tables("CostSetting")
        Dim ChargeDetails As Table = Tables("ChargeDetails")
        Dim RentManagement As Table = Tables("RentManagement")
        Dim yibiao As Table = Tables("yibiao")

        Dim QCRows As New List(Of DataRow)
        Dim costRows As New List(Of DataRow)
        Dim chargeRows As New List(Of DataRow)
        Dim RoomRentManagement As DataRow
        Dim ChargeRow As DataRow

        Dim RentManRow As DataRow

        Dim amount As Integer

        Dim monthstart As DateTime
        Dim monthend As DateTime
        Dim nextchargeDate As DateTime
        Dim addcostDate As DateTime

        ' Only rows of this building with levelType '房间' and usingState 1 are checked. Each room's
        ' three flags are reset first, so a room skipped below (not rented, or no active contract)
        ' is saved with all three set to False.
        QCRows = fangwutable.DataTable.Select("louID = " & louCurrent.Item("ID") & " and levelType = '房间' and usingState = 1  ") '取出所有在用房间
        For Each QCRow In QCRows
            QCRow.Item("chargeState") = False '收费状态
            QCRow.Item("IsHouston") = False '欠费状态
            QCRow.Item("Ischaobiao") = False '是否超表

            ' A room that is not rented keeps the reset flags and skips all fee, arrears, contract
            ' and balance checks.
            If QCRow.Item("rentalState") = False Then '是否已出租
                Continue For
            End If
            ' The active contract row ('在租') for this room; its ID limits every later meter,
            ' charge and Waterfee lookup to this tenancy.
            RoomRentManagement = RentManagement.DataTable.Find("roomID = " & QCRow.Item("ID") & "and ContractStatus = '在租'")
            If RoomRentManagement Is Nothing Then
                Continue For
            End If

            '先通过该房间获取在托管的费用信息
            costRows = CostSetting.DataTable.Select("roomID = " & QCRow.Item("ID") & " and OKfree = 1 and selected = 1 and freeType <> '滞纳金'")
            ' amount starts as the count of enabled fee settings, late fees excluded. Each fee
            ' found settled or not yet due subtracts one, so anything left means some fee is due.
            ' Example: 3 fees, a paid deposit and one fee due next month leave amount = 1, so
            ' chargeState becomes True.
            amount = costRows.Count
            For Each costRow In costRows
                ' The Is test matches only the first fee, so Ischaobiao is set once per room that
                ' has fees. Any metered fee without a reading this month then clears it, and
                ' nothing sets it back.
                If costRow Is costRows(0) Then QCRow.Item("Ischaobiao") = 1 '是否超表
                ' Usage, tiered and quota fees go on to the meter-reading check; any other type
                ' jumps to Fist and skips it.
                If costRow.Item("freeType") = "用量计费" OrElse costRow.Item("freeType") = "阶梯计费" Then
                    '2 用量,阶梯
                ElseIf costRow.Item("freeType") = "限额计费" Then

                Else
                    GoTo Fist
                End If
                '月份
                monthstart = New Date(Date.Today.Year, Date.Today.Month, 1)
                ' The reading window runs from the 1st to the last day of the current month.
                monthend = New Date(Date.Today.Year, Date.Today.Month, Date.DaysInMonth(Date.Today.Year, Date.Today.Month))

                '算连接租户管理获取信息
                RentManRow = yibiao.DataTable.Find("[roomID] = " & costRow.Item("roomID") & " and [freeName] = '" & costRow.Item("freeName") & "'and rentID =  " & RoomRentManagement.Item("ID") & " and [addDate] >= #" & monthstart & "# And [addDate] <= #" & monthend & "#", " addDate DESC")
                If RentManRow Is Nothing Then QCRow.Item("Ischaobiao") = 0 '本月未抄表

                '算水费流水
Fist:
                ' Find with "addDate DESC" returns the newest normal charge for this fee name and
                ' contract, or Nothing when there is none.
                ChargeRow = ChargeDetails.DataTable.Find("[roomID] = " & QCRow.Item("ID") & " and [freeName] = '" & costRow.Item("freeName") & "'and rentID =  " & RoomRentManagement.Item("ID") & "and  State = '正常'", " addDate DESC") '通过房间获取该费用流水,取最近的
                Select Case costRow.Item("freeType")
                    Case "押金"
                        If ChargeRow Is Nothing Then
                        Else

                            ' A deposit with any charge record counts as settled. With no record
                            ' it stays counted as due.
                            amount -= 1
                            Exit Select
                        End If

                    Case Else
                        If ChargeRow Is Nothing Then
                            '收费判断改为最近水费表
                            If costRow.Item("freeType") = "用量计费" OrElse costRow.Item("freeType") = "阶梯计费" Then
                            ElseIf costRow.Item("freeType") = "限额计费" Then
                            Else
                                ' With no charge record, a fee that is not metered stays counted
                                ' as due. Continue For moves to the next fee without subtracting.
                                Continue For
                            End If

                            chargeRows = yibiao.DataTable.Select("[roomID] = " & costRow.Item("roomID") & " and [freeName] = '" & costRow.Item("freeName") & "'and rentID =  " & RoomRentManagement.Item("ID"), " addDate DESC") '通过房间获取该费用的抄表记录
                            ' A metered fee with zero or one reading under this contract is not
                            ' counted as due.
                            If chargeRows.Count <= 1 Then '如果抄表记录数<=1
                                amount -= 1
                            End If
                            '判断如果流水记录为空则启用数量-1
                        Else
                            '取最近下次收款时间:最后一次收费日期+周期 =nextchargeDate
                            nextchargeDate = ChargeRow.Item("addDate")
                            ' Next due date = last charge date + chargeCycle months. Example: last
                            ' charge 15 March with a cycle of 3 gives 15 June.
                            nextchargeDate = nextchargeDate.AddMonths(costRow.Item("chargeCycle"))
                            '--------------------------
                            '获取最近一条租金流水,取合同信息去计算提前提醒天数后的日期 =reminderMode
                            If QCRow.Item("reminderMode") = "按自然月提醒" Then
                                ' Natural-month mode moves the date to the 1st of that month, so
                                ' 15 June becomes 1 June. Modes other than the two handled here
                                ' leave the date unchanged.
                                nextchargeDate = New Date(nextchargeDate.Year, nextchargeDate.Month, 1)

                            ElseIf QCRow.Item("reminderMode") = "按租赁月提醒" Then
                                ' Lease-month mode pulls the date forward by tiqianDay days, so
                                ' tiqianDay = 5 turns 15 June into 10 June.
                                nextchargeDate = nextchargeDate.AddDays(-QCRow.Item("tiqianDay"))
                                '--------------------------
                            End If
                            ' A fee counts as settled only when its due date is strictly after
                            ' today. A fee due today still counts as due.
                            If nextchargeDate > Date.Today Then '比较日期前面已收费
                                amount -= 1
                            End If
                        End If

                End Select
            Next
            ' chargeState is True when at least one fee is still due.
            QCRow.Item("chargeState") = IIf(amount = 0, False, True)

            '欠费状态查询
            ChargeRow = ChargeDetails.DataTable.Find("[roomID] = " & QCRow.Item("ID") & " and [Houston] = 0 and rentID = " & RoomRentManagement.Item("ID") & "and  State = '正常' ", " addDate DESC")
            ' IsHouston is True when the contract has any normal charge record with Houston = 0.
            QCRow.Item("IsHouston") = IIf(ChargeRow IsNot Nothing, True, False) '欠费

            ' Looks up the active contract again through DataTables to get CheckInDate and Term.
            RentManRow = DataTables("RentManagement").Find("roomID = " & QCRow.Item("ID") & " and ContractStatus = '在租'", "", 0)
            '租客状态查询
            If RentManRow IsNot Nothing Then
                addcostDate = RentManRow.Item("CheckInDate")
                addcostDate = addcostDate.AddMonths(RentManRow.Item("Term"))
                ' Expiry = CheckInDate + Term months. Example: check-in 1 Jan with a term of 12
                ' expires on 1 Jan of the next year, and contractStatus turns True from the day
                ' after.
                QCRow.Item("contractStatus") = IIf(addcostDate < Date.Today, True, False) '合同是否已到期
            End If


            ' The newest normal Waterfee record for this contract, taken by highest Serial.
            Dim WaterfeeRow As DataRow = DataTables("Waterfee").Find("rentID = " & RoomRentManagement.Item("ID") & " and State = '正常'", "Serial DESC", 0)
            If WaterfeeRow IsNot Nothing Then
                '有余额标记
                If WaterfeeRow.Item("Receivable") - WaterfeeRow.Item("paid") <> 0 Then
                    ' A non-zero Receivable minus paid, of either sign, flags the room and forces
                    ' chargeState True, overriding the result of the fee count.
                    QCRow.Item("flagState") = True
                    QCRow.Item("flagType") = "有余额"
                    QCRow.Item("chargeState") = True
                End If
                '没有余额恢复
                If WaterfeeRow.Item("Receivable") - WaterfeeRow.Item("paid") = 0 And QCRow.Item("flagType") = "有余额" Then
                    ' The flag is cleared only when it was set by this balance rule (flagType
                    ' '有余额'). Other flag types stay as they are.
                    QCRow.Item("flagState") = False
                    QCRow.Item("flagType") = ""
                End If
            End If

        Next

        ' One Save after the loop writes every room's flag changes, including the resets on
        ' skipped rooms.
        fangwutable.DataTable.Save()

        Dim btnbg As WinForm.Button = e.Form.Controls("btn_bgsx")
        ' Runs btn_bgsx's Click handler only after the flags are saved.
        btnbg.PerformClick()

    End Sub

    Public Sub AK2mFm6r4hZ6jm9zS(ByVal e As Foxtable.ControlEventArgs)
        ' Makes the control that raised the event read-only.
        e.Sender.ReadOnly = BooleanEnum.True

    End Sub

    Public Sub A6O3LTDRFca9JQfhR(ByVal e As Foxtable.FormEventArgs)
        ' The table is found by the form name plus "_Table1", so this works for any form that
        ' follows that naming.
        Tables(e.Form.Name & "_Table1").Filter = "paraType = '合同打印'" '过滤不同打印模板

    End Sub

    Public Sub AV9Mo7OOvArD6wvNl(ByVal e As Foxtable.ControlEventArgs)
        '14.【切换房间】['导航按钮'（uz里）]
        Dim btnss As WinForm.Button
        Dim btnFind As WinForm.Button


        ' Moves to the next row of 批量收房租_Table1, then clicks 查找记录 and btn_sx so both act on the
        ' new position, in that order.
        Tables("批量收房租_Table1").Position += 1
        btnFind = Forms("批量收房租").Controls("查找记录")
        btnFind.PerformClick()

        '收租
        btnss = e.Form.Controls("btn_sx")
        btnss.PerformClick()

    End Sub

    Public Sub A69k9j28Jvs04sqIS(ByVal e As Foxtable.ControlEventArgs)
        Dim LvouFang As WinForm.ComboBox = e.Form.Controls("Comb_sdlf")

        Dim fangwutable As Table = Tables("fangwuTable")
        Dim ChargeDetails As Table = Tables("ChargeDetails")

        Dim shishis As DateTime = e.Form.Controls("时段开始").Value
        Dim shishie As DateTime = e.Form.Controls("时段结束").Value
        Dim ChargeCur As DataRow
        Dim rowSum As Double
        Dim DeCharges As New List(Of DataRow)
        Dim louCurrent As DataRow = LvouFang.SelectedItem
        Dim QCRows As New List(Of DataRow)

        Dim grp As SubtotalGroup
        Dim totalCols As String

        Dim Row As Row
        Dim Table1 As Table


        Dim 时段房间 As Table = Tables("财务中心_Table_时段")

        ' With '全部楼房' selected nothing happens, and the period table keeps its previous contents.
        If LvouFang.Value = "全部楼房" Then
        Else

            ' With no building selected QCRows stays empty. The table is still cleared, and the
            ' subtotals are rebuilt over 合计 alone, because an unset totalCols plus "合计" gives
            ' "合计".
            If louCurrent IsNot Nothing Then
                QCRows = fangwutable.DataTable.Select("louID = " & louCurrent.Item("ID") & " and usingState = 1 and levelType = '房间'") '取出所有在用房间
            End If


            时段房间.StopRedraw()
            时段房间.DataTable.DeleteFor("")


            For Each QCRow In QCRows
                ' Only normal charges with Houston = 1 and addDate inside the chosen period, both
                ' ends included.
                DeCharges = ChargeDetails.DataTable.Select("roomID = " & QCRow.Item("ID") & " And Houston = 1 and State = '正常' And addDate >= #" & shishis & "# and addDate <= #" & shishie & "#")

                ' Every room gets a row, even one with no charges in the period.
                Row = 时段房间.AddNew()

                ' fuID points to the parent floor row, and louID to the building row. Both names
                ' are filled only when the floor row exists.
                ChargeCur = fangwutable.DataTable.Find("ID = " & QCRow.Item("fuID"), "", 0)
                If ChargeCur IsNot Nothing Then
                    Row.Item("楼房名称") = fangwutable.DataTable.Find("ID = " & QCRow.Item("louID"), "", 0).Item("fwName")
                    Row.Item("所在楼层") = ChargeCur.Item("fwName")
                End If
                Row.Item("房间名称") = QCRow.Item("fwName")
                '查找对象名称
                ChargeCur = DataTables("RentManagement").Find("roomID = " & QCRow.Item("ID"), "", 0)

                If ChargeCur IsNot Nothing Then

                    ChargeCur = DataTables("customerInfo").Find("ID = " & ChargeCur.Item("customerID"), "", 0)
                    If ChargeCur IsNot Nothing Then
                    End If
                End If

                ' rowSum is reset for each room and becomes its 合计.
                rowSum = 0
                For Each col As Col In 时段房间.Cols
                    ' Only numeric columns are fee columns. A column named like a freeName gathers
                    ' '收费' amounts. A column whose name contains "." gathers '退费' amounts for the
                    ' name with its end dots trimmed, so a column "Rent." collects refunds of
                    ' freeName "Rent".
                    If col.IsNumeric = False Then
                        Continue For
                    End If

                    For Each DeCharge In DeCharges
                        If DeCharge.Item("opType") = "收费" And DeCharge.Item("freeName") = col.Name Then
                            Row.Item(col.Name) = Row.Item(col.Name) + DeCharge.Item("xiaoji")
                            rowSum += DeCharge.Item("xiaoji")
                            ' The column name is appended each time a charge matches, so the list
                            ' can repeat names. It ends with 合计 and is used as TotalOn for every
                            ' group.
                            totalCols = totalCols & col.Name & ","
                        End If
                        If col.Name.Contains(".") Then
                            If DeCharge.Item("opType") = "退费" And DeCharge.Item("freeName") = col.Name.Trim(".") Then
                                Row.Item(col.Name) = Row.Item(col.Name) + DeCharge.Item("xiaoji")
                                rowSum += DeCharge.Item("xiaoji")
                                totalCols = totalCols & col.Name & ","
                            End If
                        End If
                    Next

                    If Row.Item(col.Name) = 0 Then
                        Row.Item(col.Name) = 0
                    End If

                Next

                Row.Item("合计") = rowSum

            Next
            totalCols = totalCols & "合计"
            时段房间.ResumeRedraw()

            ' With Check_时段筛选 checked, rooms whose 合计 is 0 are hidden.
            Tables("财务中心_Table_时段").Filter = IIf(e.Form.Controls("Check_时段筛选").Checked, "合计 <> 0", "")

            Table1 = Tables("财务中心_Table_时段")
            ' Old groups and subtotals are cleared first, so repeated runs do not stack groups.
            Table1.SubtotalGroups.Clear()
            Table1.ClearSubtotal()

            Table1.GroupAboveData = e.Form.Controls("IsAbove_时段").Checked
            Table1.TreeVisible = True
            Table1.SpillNode = True
            ' Three levels (floor, building, then "*" for the grand total) all sum the same
            ' columns.
            grp = New SubtotalGroup
            grp.Aggregate = AggregateEnum.Sum
            grp.GroupOn = "所在楼层"
            grp.TotalOn = totalCols
            grp.Caption = "{0} 小计"
            Table1.SubtotalGroups.Add(grp)

            grp = New SubtotalGroup
            grp.Aggregate = AggregateEnum.Sum
            grp.GroupOn = "楼房名称"
            grp.TotalOn = totalCols
            grp.Caption = "{0} 小计"
            Table1.SubtotalGroups.Add(grp)

            grp = New SubtotalGroup
            grp.Aggregate = AggregateEnum.Sum
            grp.GroupOn = "*"
            grp.TotalOn = totalCols
            grp.Caption = "总计"
            Table1.SubtotalGroups.Add(grp)

            Table1.Subtotal(False)


        End If

    End Sub

    Public Sub ALluFYJFm53sIyuDH(ByVal e As Foxtable.ControlEventArgs)
        Dim openFileDialog1 As New System.Windows.Forms.OpenFileDialog()
        ' Lets the user pick an image, copies it into a fixed folder under its own file name, and
        ' stores that path in the '印章' parameter row.
        openFileDialog1.Filter = "图片文件|*.jpg;*.png;*.gif"
        openFileDialog1.Title = "选择合同印章图片,建议使用 PNG 格式!"

        If openFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            ' 选择所要复制的目的文件夹，根据实际情况自行指定
            Dim appDir As String = "C:\lorvedex\soure\"
            ' The file name is the last segment after splitting the full path on backslashes.
            Dim filePath As String = openFileDialog1.FileName.Split("\")(openFileDialog1.FileName.Split("\").Length - 1)
            ' An existing file with the same name is not overwritten; the copy already in the
            ' folder is used, and its path is still stored.
            If Not FileSys.FileExists(appDir & filePath) Then '不存在则复制过去
                FileSys.CopyFile(openFileDialog1.FileName, appDir & filePath, False)
            End If

            '输出文件目录
            Dim yinzhangRow = DataTables("parameter").Find("paraName = '印章'", "", 0)
            If yinzhangRow IsNot Nothing Then
                ' Only the row in memory changes here. The handler that calls RejectChanges on
                ' parameter discards this value.
                yinzhangRow.Item("paraValue") = appDir & filePath
                Dim yinzhang As WinForm.PictureBox = e.Form.Controls("印章")
                yinzhang.ImageFile = yinzhangRow.Item("paraValue")
            End If

        End If

    End Sub

    Public Sub AknImtHRzTrRSYzmV(ByVal e As Foxtable.ControlEventArgs)
        Dim orginalStr As String

        Dim passStr As String = e.Form.Controls("TextBox3").Value

        ' When TextBox2 equals TextBox1 the user gets a warning and the 客服 form, and nothing is
        ' decrypted.
        If e.Form.Controls("TextBox2").Value = e.Form.Controls("TextBox1").Value Then
            System.Windows.Forms.MessageBox.Show("无效的注册码!请联系客服人员为您解决!", "提示", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
            Forms("客服").Open
            Exit Sub
        End If
        '解密
        orginalStr = DecryptText(e.Form.Controls("TextBox2").Value, "<AES_KEY>", passStr & "<IV_SUFFIX>")
        If orginalStr.Contains("evmelor") Then
            orginalStr = orginalStr.Split("|")(1)
            e.Form.Controls("TextBox4").Value = orginalStr
        End If

    End Sub

    Public Sub AI3c5SLxElSqPptjU(ByVal e As Foxtable.ControlEventArgs)
        ' Drops every unsaved edit to parameter before the form closes.
        DataTables("parameter").RejectChanges()
        e.Form.Close()

    End Sub

    Public Sub AgJBnXaCdg8vNY7kv(ByVal e As Foxtable.ControlEventArgs)
        Dim LvFang As WinForm.ListView

        LvFang = Forms("基础设置").Controls("fwLvw")
        ' The current list item's Tag holds the room's DataRow. With no current item this line
        ' fails.
        Dim ObjFangwu As DataRow = LvFang.Current.Tag

        ' A room that is rented or flagged cannot be deleted.
        If ObjFangwu.Item("rentalState") = True Then
            System.Windows.Forms.MessageBox.Show("该房间还在出租中,不可删除!", "提示")

            Exit Sub
        End If
        If ObjFangwu.Item("flagState") = True Then
            System.Windows.Forms.MessageBox.Show("该房间还在标记中,不可删除!", "提示")
            Exit Sub
        End If


        Dim dr As System.Windows.Forms.DialogResult = System.Windows.Forms.MessageBox.Show("您确认要删除该房间吗?删除后数据不可恢复,请谨慎操作!", "提示", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Error)
        If dr = System.Windows.Forms.DialogResult.Yes Then

            ' usingState is set on the row before the list item is deleted, then fangwuTable is
            ' saved.
            ObjFangwu.Item("usingState") = False
            LvFang.Current.Delete()
            DataTables("fangwuTable").Save()
        End If
        ' The form closes whether or not the deletion was confirmed.
        e.Form.Close()
    End Sub

    Public Sub AYzXXJLL0XjCcBa56(ByVal e As Foxtable.ControlEventArgs)
        '从附加表添加新记录
        Dim Table2 As Table = Tables("shebei")
        Dim Table4 As Table = Tables("fangwuTable")
        Dim Row1 As Row = Table2.AddNew
        ' The new shebei row copies its ID from _Identify and takes roomID from fangwuTable's
        ' current row, so a current room row must exist.
        Row1.Item("ID") = Row1.Item("_Identify")
        Row1.Item("roomID") = Table4.Current.Item("ID")

    End Sub

End Module
