' Builds a monthly rent and utility billing grid for the building chosen in a combo box. The
' building's selected, enabled, non-deposit cost items define the grid's columns. Each rented room
' with an in-rent contract that has no fee record this month gets one row. Metered items take
' their usage from meter readings; fixed items take price times charge cycle. Floor subtotals and
' a grand total follow two check boxes, and the short handlers either show a print menu or click
' another button. Option Compare Text makes the freeType string comparisons case-insensitive.
Option Compare Text

Partial Public Module UserCode

#Region "窗体代码"

    Sub AiJPWQ3zjk9x8nGAs(ByVal e As Foxtable.ControlEventArgs)
        ' Opens the 打印方式 strip at a y offset equal to the sender's height, so it appears below the
        ' control, and shifted 100 pixels left.
        e.Sender.ShowContextStrip(-100, e.Sender.Height, e.Form.Strips("打印方式"))
    End Sub
    Sub ANNupx9T0fsHDHMwt(ByVal e As Foxtable.ControlEventArgs)
        Dim btn As Foxtable.WinForm.Button = e.Form.Controls("刷新")
        ' Clicking the 刷新 button runs its own handler, so both controls follow one code path.
        btn.performclick
    End Sub
    Sub AtChpaS27kecL5age(ByVal e As Foxtable.ControlEventArgs)
        Dim cmb As Foxtable.WinForm.ComboBox = e.Form.Controls("Comb_lf")
        Dim dr As Foxtable.DataRow = cmb.selecteditem
        Dim CostSettingTable As Foxtable.Table = Tables("CostSetting")
        Dim drsArr As List(Of Foxtable.DataRow)
        ' These cost items define the dynamic columns and, through senIDs, the per-row charge
        ' loop.
        drsArr = CostSettingTable.datatable.select("roomID = " & dr("ID") & "and OKfree = 1 and selected = 1 and freeType <> '押金'")
        Dim FeeBuilder as Foxtable.DataTableBuilder
        Dim secTitle as String
        Dim senIDs as String = ""
        Dim totalsection as String = ""
        FeeBuilder = new DataTableBuilder("房租")
        With FeeBuilder
            .AddDef("楼层",GetType(String),"","楼层")
            .AddDef("房间名称",GetType(String),"","房间名称") 
            .AddDef("房间ID",GetType(Integer),"","房间ID")
            .AddDef("合同ID",GetType(Integer),"","合同ID")            
            .AddDef("租户名称",GetType(String),"","租户")
            .AddDef("收费日期",GetType(Date),"","收费日期")
            .AddDef("流水号",GetType(String),"","流水号")

            ' Metered items are added first, so their five-column groups come before any fixed
            ' item. For senID 5, freeName 水, Price 3 and Unit 元/吨, this gives column 本月读数_5 with
            ' caption 水(3元/吨)_本月读数.
            For Each drow As Foxtable.DataRow In drsArr
                If drow("freeType") = "用量计费" Or drow("freeType") = "限额计费" Or drow("freeType") = "阶梯计费" Then
                    secTitle = drow("freeName") & "(" & drow("Price") & drow("Unit") & ")"
                    .AddDef("本月读数_" & drow("senID"),GetType(Double),"",secTitle & "_本月读数")
                    .AddDef("上月读数_" & drow("senID"),GetType(Double),"",secTitle & "_上月读数")
                    .addDef("本月用量_" & drow("senID"),GetType(Double),"",secTitle & "_本月用量")
                    .addDef("费用金额_" & drow("senID"),GetType(Double),"",secTitle & "_费用金额")
                    .addDef("公式_" & drow("senID"),GetType(String),"",secTitle & "_公式") 
                    ' Holds a comma-separated list of the columns to subtotal. For metered items
                    ' only usage and amount are summed, not the raw readings.
                    totalsection = totalsection & "本月用量_" & drow("senID") & "," & "费用金额_" & drow("senID") & ","
                    ' Pipe-delimited senIDs in column order, later split into mySens to drive the
                    ' per-row calculation.
                    senIDs = senIDs & drow("senID") & "|"
                End If
            Next
            For Each drow As Foxtable.DataRow In drsArr
                If drow("freeType") <> "用量计费" And drow("freeType") <> "限额计费" And drow("freeType") <> "阶梯计费" Then
                    .AddDef(drow("senID"),GetType(Double),"","固定收费项目_" & drow("freeName"))
                    totalsection = totalsection & drow("senID") & ","
                    senIDs = senIDs & drow("senID") & "|"
                End If
            Next
            .AddDef("房间合计",GetType(Double),"","房间合计")
            ' The last name gets no trailing comma, so totalsection ends cleanly.
            totalsection = totalsection & "房间合计"

            ' This AddDef overload also takes a length of 100 for the note column.
            .AddDef("记账说明", GetType(String), 100,"","记账说明")
            .addDef("收费确认",GetType(Boolean),"","收费确认")
        End With
        Dim FeeTable As Foxtable.Table = Tables(e.Form.Name & "_Table1")

        With FeeTable
            .datasource = FeeBuilder.BuildDataSource()
            .cols("房间ID").visible = false
            .cols("合同ID").visible = false
            ' Keeps the identity columns through 流水号 in view while the wide fee columns scroll.
            .cols.frozen = 7
            dim col as foxtable.col
            For Each col in .Cols
               col.TextAlign = TextAlignEnum.BottomRight
               ' The 公式 columns hold explanatory text for each metered item and stay hidden.
               If col.name.contains("公式") then
                    col.visible = false
               End If
            Next col

            ' Adjacent equal floor and room-name cells merge, with MergeSort ordering rows so that
            ' equal values sit together.
            .MergeMode=MergeModeEnum.Any
                     .MergeCols.Clear()
                     .MergeCols.Add("楼层")
                     .MergeCols.Add("房间名称")
                     .MergeSort = "楼层,房间名称" '设置排序列
                     .AllowMerge = True
        End With

        dim fwtable as foxtable.table = tables("fangwuTable")
        dim drsFang as list(of foxtable.datarow)
         ' Only rooms of this building that are marked as rented are candidates.
         drsFang = fwtable.datatable.select("louID = " & dr("ID") & "and levelType = '房间' and rentalState = 1" )
        Dim tenantTable As Foxtable.Table = Tables("RentManagement")
        dim CustomerTable as foxtable.table = tables("customerInfo")
        dim waterTable as foxtable.table = tables("Waterfee")
        ' Serial numbers continue from the current Waterfee row count. With 120 rows, the first
        ' new row gets 0000121.
        Dim waterID As Integer = waterTable.datatable.datarows.count
        Dim yibiaoTable As Foxtable.Table = Tables("yibiao")
        dim tenantrow as foxtable.datarow
        dim tenantcurlow as foxtable.datarow
        dim waterCurrow as foxtable.datarow
        dim totalmoney as double
        ' With no cost items the grid keeps its empty schema and no rows or subtotals are made.
        If senids = "" Then Exit Sub
        ' Trimming the trailing pipe keeps Split from yielding an empty last element: "5|7|"
        ' becomes {"5","7"}.
        senids = senids.Trim("|")
        Dim mySens() As String = senIDs.Split("|")
        Dim yibiao As New List(Of Foxtable.DataRow)
        Dim drBiao As Foxtable.DataRow
        Dim lowdu, highdu, newLowdu, newHighdu As Double
        Dim rowyibiao As Foxtable.DataRow
        dim row as foxtable.row             
        Dim today As Date = Date.Today
        Dim yearOfToday As Integer = today.Year
        Dim monthoftoday As Integer = today.Month
        ' staday and endday bound the current calendar month. DaysInMonth handles every month
        ' length, including leap-year February.
        Dim staday As New Date(yearOfToday, monthoftoday, 1)
        Dim endday As New Date(yearOfToday, monthoftoday, Date.DaysInMonth(yearOfToday, monthoftoday))

        FeeTable.StopRedraw
        For Each dr1 As Foxtable.DataRow In drsFang 
            If dr1("rentalState") = false Then  '排除已退订的房间
                Continue For
            End If
            ' Only the first in-rent contract found for the room is used.
            tenantcurlow = tenantTable.datatable.find("ContractStatus = '在租'" & " and roomID = " & dr1("ID") )
            If tenantcurlow Is Nothing Then  '排除没有在租合同的房间
                Continue For
            End If
            ' Any fee record for this contract dated this month marks the room as billed, so
            ' reruns in the same month do not add it again.
            waterCurrow = waterTable.datatable.find("rentID = " & tenantcurlow("ID") & " and payDate >= #" & staday & "# and payDate <= #" & endday & "#")
            If waterCurrow IsNot nothing Then  '排除已收过的房间
                Continue For
            End If
            If today < tenantcurlow("AddDate") then '排除已经不在租的
                Continue For
            End if
            row = FeeTable.addnew
            row("房间ID") = dr1("ID")
            ' The room's parent row through fuID supplies the floor. tenantrow is then reused for
            ' the customer row, and contract ID and tenant name are filled only when that parent
            ' row exists.
            tenantrow = fwtable.datatable.find("ID = " & dr1("fuID"))
            If tenantrow IsNot Nothing Then row("楼层") = tenantrow("fwName")
            row("房间名称") = dr1("fwName")
            row("收费日期") = today
            If tenantrow IsNot Nothing Then
                row("合同ID") = tenantcurlow("ID")
                tenantrow = CustomerTable.datatable.find("ID = " & tenantcurlow("customerID"))
                If tenantrow isNot nothing then
                    row("租户名称") = tenantrow("customerName")
                End If
            End If

            waterID = waterID + 1
            row("流水号") = format(waterID,"0000000")

            totalmoney = 0
            For i = 0 To mySens.Length - 1
                ' If no cost setting matches this senID and building, the item's cells stay empty
                ' and add nothing to the total.
                drBiao = costSettingTable.datatable.find("senID = " & mySens(i) & " and lfID = " & dr("ID"))
                If drBiao IsNot Nothing Then
                    If drBiao("freeType") <> "用量计费" And drBiao("freeType") <> "限额计费" And drBiao("freeType") <> "阶梯计费" Then
                        ' Fixed charge is Price × chargeCycle, so 1500 × 3 gives 4500.
                        row(mySens(i)) = drBiao("Price") * drBiao("chargeCycle")
                        totalmoney = totalmoney + row(mySens(i)) 
                    Else
                        lowdu = 0
                        highdu = 0
                        newLowdu = 0
                        newHighdu = 0
                        ' Readings for this room, contract and item up to month end, newest first
                        ' with ties broken by ID. yibiao(0) is the latest reading and yibiao(1)
                        ' the one before.
                        yibiao = yibiaoTable.datatable.select("roomID = " & dr1("ID") & " and rentID = " & tenantcurlow("ID") & "and senID = " & drBiao("senID") & _
                            " And [addDate] <= #" & endday & "#", "addDate" & " DESC , " & "ID" & " DESC")
                        Dim checkInDate As Date = tenantcurlow("CheckInDate")
                        ' Select Case True runs the first case whose condition holds, choosing by
                        ' the number of readings.
                        Select Case True
                            Case yibiao.count = 0
                                row("公式_" & mySens(i)) = "未录入表底"
                                row("本月读数_" & mySens(i)) = 0
                                row("上月读数_" & mySens(i)) = 0
                            Case yibiao.count = 1
                                ' With a single reading, usage stays 0. The note says this month
                                ' is unread if check-in was before this month, and last month
                                ' otherwise.
                                If checkInDate.Year < yearOfToday Or (checkInDate.Year = yearOfToday And checkInDate.Month < monthoftoday) Then
                                    row("本月读数_" & mySens(i)) = 0
                                    row("上月读数_" & mySens(i)) = 0 
                                    row("公式_" & mySens(i)) = "表底 : " & yibiao(0)("dushu") & " , 本月未抄表!"
                                Else                                      
                                    row("本月读数_" & mySens(i)) = 0
                                    row("上月读数_" & mySens(i)) = 0 
                                    row("公式_" & mySens(i)) = "表底 : " & yibiao(0)("dushu") & " , 上月未抄表!"  
                                End If

                            Case yibiao.count >= 2
                                ' Looks for a reading of this item name for the contract within
                                ' the current month. Only if one exists are the two latest
                                ' readings used; otherwise usage stays 0.
                                rowyibiao = yibiaoTable.datatable.find("rentID = " & tenantcurlow("ID") & "and freeName = '" & drBiao("freeName") & "' and addDate >= #" & staday & "# and addDate <= #" & endday & "#")
                                If rowyibiao IsNot Nothing Then                 
                                    ' lowdu - highdu is the usage, so readings 1250 and 1200 give
                                    ' 50.
                                    lowdu = yibiao(0)("dushu")
                                    highdu = yibiao(1)("dushu")
                                    row("本月读数_" & mySens(i)) = yibiao(0)("dushu")
                                    row("上月读数_" & mySens(i)) = yibiao(1)("dushu")
                                    row("公式_" & mySens(i)) = "读数 " & "  本次 : " & lowdu & "  上次 : " & highdu
                                Else 
                                    row("公式_" & mySens(i)) = "本月未抄表! 上次读数 : " & yibiao(0)("dushu")
                                End If      
                                ' A 换表 mark on the latest reading, with at least four readings,
                                ' replaces the values above whether or not a current-month reading
                                ' was found. Usage then comes from two pairs: new meter 30 − 0 and
                                ' old meter 980 − 950 give 30 + 30 = 60.
                                If yibiao(0)("gl") = "换表" And yibiao.count >= 4 Then              
                                    lowdu = yibiao(0)("dushu")
                                    highdu = yibiao(1)("dushu")
                                    newLowdu = yibiao(2)("dushu")
                                    newHighdu = yibiao(3)("dushu")
                                    row("本月读数_" & mySens(i)) = lowdu - highdu
                                    row("上月读数_" & mySens(i)) = newLowdu - newHighdu 
                                    row("公式_" & mySens(i)) = "换表用量   新表: " & lowdu - highdu & "     旧表: " & newLowdu - newHighdu
                                End If
                        End Select
                        ' With zero or one reading all four values are 0, so usage and amount are
                        ' 0.
                        row("本月用量_" & mySens(i)) = lowdu - highdu + (newLowdu - newHighdu)   '本月度用量
                        ' Amount is usage × Price, so 50 × 3 gives 150.
                        row("费用金额_" & mySens(i)) = row("本月用量_" & mySens(i)) * drBiao("Price")  '用量金额
                        totalmoney = totalmoney + row("费用金额_" & mySens(i))
                    End If
                End If
            Next
            ' The room total adds every fixed charge and metered amount computed above.
            row("房间合计") = totalmoney
        Next        
        FeeTable.ResumeRedraw

        ' This table is the grid filled above only when the form is named 批量收房租.
        dim tableAll as foxtable.table = tables("批量收房租_Table1")    
        tableAll.SubtotalGroups.Clear()
        ' The 排序 check box decides whether subtotal rows appear above their data.
        tableAll.GroupAboveData = e.form.controls("排序").checked
        tableAll.TreeVisible=True
        tableAll.SpillNode=True 
        '新建分组列表 
        Dim group1 As New SubtotalGroup '新建分组
        group1.Aggregate = AggregateEnum.sum '汇总方式
        ' Subtotals each floor over the totalsection columns; group2 with "*" adds one grand
        ' total.
        group1.GroupOn = "楼层" '分组列
        group1.TotalOn = totalsection'汇总列
        group1.Caption = "{0} 小计"
        tableAll.SubtotalGroups.Add(group1) '添加到分组列表
        
        Dim group2 As New SubtotalGroup '新建分组
        group2.Aggregate = AggregateEnum.sum '汇总方式
        group2.GroupOn = "*" '分组列
        group2.TotalOn = totalsection'汇总列
        group2.Caption = "总计"
        tableAll.SubtotalGroups.Add(group2) '添加到分组列表
        ' When 分组 is unchecked the groups are cleared, so no subtotal rows appear.
        If e.form.controls("分组").checked Then
            tableAll.subtotal()        
        Else
            tableAll.SubtotalGroups.Clear()         
        End If
        Tables(e.form.name & "_Table1").AutoSizeCols(10)
    End Sub
    Sub AAozI8N97NTvMVqLn(ByVal e As Foxtable.ControlEventArgs)
        Dim btn As Foxtable.WinForm.Button = e.Form.Controls("btn_本月查询")
        ' Clicking 本月查询 runs the same handler as that button.
        btn.performclick
    End Sub

#End Region

End Module
