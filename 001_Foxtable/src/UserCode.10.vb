' Event handlers for the program's Foxtable forms, each called with the event's arguments. They
' read controls on e.Form and then do one of three things: write to shared tables through OO
' (ReplaceFor followed by Save), reshape a table's view (columns, filter, subtotals), or hand the
' work to another button by setting its Text and calling PerformClick. Those relays depend on the
' target controls existing under the exact names used here, and on their Click handlers reading
' the Text set just before the click. Option Compare Text makes the string comparisons in the
' Select Case blocks case-insensitive.
Option Compare Text
Imports OO = Foxtable.OO_00oOO

Partial Public Module UserCode

    ''' <summary>
    ''' Turns the lock-time choice into milliseconds and stores it in every 锁屏时间 row of 用户行为记录. For
    ''' example, "3 分钟" gives 180 * 1000 = 180000. "手动锁屏" stores 0, and any value that matches no
    ''' case also leaves ms at its default of 0.
    ''' </summary>
    Public Sub A8cZZgk9XGARC9SMn(ByVal e As Foxtable.ControlEventArgs)
        Dim combox1 As Foxtable.WinForm.ComboBox = CType(e.Form.Controls("ComboBox1"), Foxtable.WinForm.ComboBox)   '用户布局 锁屏时间 界面
        Dim ms As Integer
        Select Case combox1.Value
            Case "1 分钟"
                ms = (60 * 1000)
            Case "3 分钟"
                ms = (180 * 1000)
            Case "5 分钟"
                ms = (300 * 1000)
            Case "10分钟"
                ms = (600 * 1000)
            Case "30分钟"
                ms = (1800 * 1000)
            Case "手动锁屏"
                ms = 0
        End Select
        ' ReplaceFor changes only the rows in memory; the Save on the next line writes them back
        ' before the form closes.
        OO.DataTables("用户行为记录").ReplaceFor ("行为属性" ,ms,"行为名称 = '锁屏时间'")
        OO.DataTables("用户行为记录").Save   ()
        MessageBox.Show ("设置成功","提示" )
        e.Form.Close 
    End Sub

    Public Sub A9F9wNPbFPmASNNfD(ByVal e As Foxtable.ControlEventArgs)    '设备参数 保存 按钮（设备参数 系统设置－高级设置 用户管理）
        ' Or evaluates both sides, and saving needs both ComboBox1 and TextBox2 to be non-empty.
        ' Only the current row of 设备参数 is saved; edits to other rows stay pending.
        If e.Form.Controls("ComboBox1").Value  = "" Or e.Form.Controls("TextBox2").Value = "" Then
            MessageBox.Show("请选择类型" ,"提示")
        Else
            OO.Tables("设备参数").Current.Save  
            e.Form.Close 
        End If
    End Sub

    ''' <summary>
    ''' Enter runs the same code as clicking the sx button, so the two paths cannot drift apart.
    ''' </summary>
    Public Sub AciVxdHHC636sflMo(ByVal e As Foxtable.ControlEventArgs)    '授信金额管理 回车键事件
        Dim btn As Foxtable.WinForm.Button = CType(e.Form.Controls("sx"), Foxtable.WinForm.Button)  '按钮
        btn.PerformClick               
    End Sub

    Public Sub AEdOYvXTqvLPCmAqi(ByVal e As Foxtable.FormattingEventArgs)    '账单缴费 收缴账单 缴费时间 格式化事件
        ' Shows the date as year, month and day with 年, 月 and 日 after each part; month and day are
        ' zero-padded to two digits.
        e.Text = Format (e.Value ,"yyyy年MM月dd日") 
    End Sub

    ''' <summary>
    ''' The sender's text is copied onto tj_sx before the click, so the button's Click handler can
    ''' tell from its own Text which search started it.
    ''' </summary>
    Public Sub AFWqd1Xhz4DBT0DQV(ByVal e As Foxtable.ControlEventArgs)    '基础设置，客户档案，搜索界面，合同到期客户，回车键事件
        Dim btn As Foxtable.WinForm.Button = CType(e.Form.Controls("tj_sx"),Foxtable.WinForm.Button) 
        btn.Text  =e.Sender .Text   
        btn.PerformClick 
    End Sub

    Public Sub A4stqacFKchWpHf9t(ByVal e As Foxtable.ControlEventArgs)    '日常管理，应收账款查询，查费用按钮
        OO.Forms ("费用查询").Open (Integer.MaxValue,Integer.MaxValue )
    End Sub

    Public Sub A3TeoxRPX9jwlMoGf(ByVal e As Foxtable.FormEventArgs)    '公摊管理，关闭按钮(公摊管理)
        ' Discards unsaved edits in 公摊管理, so rows changed but not saved return to their saved
        ' values.
        oo.DataTables("公摊管理").RejectChanges()
    End Sub

    ''' <summary>
    ''' The tooltip's prefix is read from reminderMode of fangwuTable's current row, while the
    ''' explanation text is chosen by the value being formatted.
    ''' </summary>
    Public Sub AeA7EKDNK5ufb4Oza(ByVal e As Foxtable.FormattingEventArgs)  ' 房屋表 提醒方式 格式化事件
        Dim rw As Foxtable.Row = OO.Tables("fangwuTable").Current
        If e.Value = "按自然月提醒" Then
            e.Sender.ToolTip = rw.Item("reminderMode") & ": 即每月(或多个月后)的1号提醒收费"
        Else
            e.Sender.ToolTip = rw.Item("reminderMode") & ": 即每隔一个月(可以设置多个月)提醒收费"
        End If
    End Sub

    Public Sub AVVRJ1GS2Yynk1l29(ByVal e As Foxtable.ControlEventArgs)    '水电读表, 保存按钮
        oo.DataTables("shebei").Save
        MessageBox.Show("保存成功!","提示")
    End Sub

    Public Sub Awxmp1uEFBrrYt6zb(ByVal e As Foxtable.ControlEventArgs)    '客户档案 房号链接, 打开房间管理
        oo.Forms("房间管理").Open(Integer.MaxValue,Integer.MaxValue)
    End Sub

    ''' <summary>
    ''' First picks the visible columns for the chosen attribute, given as name|width pairs with
    ''' fwName kept at width 120; a value outside the list leaves the columns as they are. Then it
    ''' filters by the tree node's level. Level 1 with 房间名字 shows the node's children (fuID); level
    ''' 1 with any other choice shows the node's own row (ID). Level 2 shows the children. Every
    ''' filter keeps only rows with usingState = 1, and other levels keep the old filter.
    ''' </summary>
    Public Sub AZwOk7ANwnFT4Jehq(ByVal e As Foxtable.ControlEventArgs)    ' 预调单表 文本选择值改变事件
        Select Case e.Sender.SelectedValue 
            Case "房间名字"
                oo.Tables("基础设置_TablePigai").SetColVisibleWidth ("fwName|120|alias|120")
            Case "房间面积"
                oo.Tables("基础设置_TablePigai").SetColVisibleWidth ("fwName|120|fwArea|120")
            Case "房间类型"
                oo.Tables("基础设置_TablePigai").SetColVisibleWidth ("fwName|120|housingType|120")
            Case "收费提醒"
                oo.Tables("基础设置_TablePigai").SetColVisibleWidth ("fwName|120|reminderMode|100|tiqianDay|100|IndSetting|60")
            Case "收费周期"
                oo.Tables("基础设置_TablePigai").SetColVisibleWidth ("fwName|120|Remindcycle|120")
            Case "收费免审"
                oo.Tables("基础设置_TablePigai").SetColVisibleWidth ("fwName|120|IsCheck|120")
            Case "物业类型" 
                oo.Tables("基础设置_TablePigai").SetColVisibleWidth ("fwName|120|roompic|120")
        End Select  
        Dim tree As Foxtable.WinForm.TreeView = CType(e.Form.Controls("fwTree"), Foxtable.WinForm.TreeView) '创建控件树
        ' A node must be selected; SelectedNode.Name holds the row ID that is put into the filter.
        Select Case tree.SelectedNode.Level 
            Case 1   
                If e.Sender.Value  = "房间名字" Then 
                    oo.Tables("基础设置_TablePigai").Filter = "fuID = " & tree.SelectedNode.Name  & "and usingState = 1"
                    Else
                    oo.Tables("基础设置_TablePigai").Filter = "ID = " & tree.SelectedNode.Name  & "and usingState = 1"
                    End IF
            Case 2 
                oo.Tables("基础设置_TablePigai").Filter = "fuID = " & tree.SelectedNode.Name  & "and usingState = 1"
        End Select            
    End Sub

    Public Sub AAhbuWGxQ1H4XobrW(ByVal e As Foxtable.ControlEventArgs)    '批量审查打单 按钮
        ' The position moves first, so that the 填数据 click that follows reads the next row as
        ' Current.
        oo.Tables("批量审查打单_Table_shenhe").Position +=1   '设置表当前行
        Dim btn1 As Foxtable.WinForm.Button = CType(e.Form.Controls("填数据"),Foxtable.WinForm.Button) 
        btn1.PerformClick 

    End Sub

    ''' <summary>
    ''' Runs on closing. If CostSetting has unsaved edits, Yes saves them and then closes and
    ''' reopens Top (and 水电管理 if it is open), so those forms are rebuilt after the save. No rolls
    ''' every edit back, so nothing half-edited carries over.
    ''' </summary>
    Public Sub ARksRMHyTMT0QYLyU(ByVal e As Foxtable.FormEventArgs)    '添加费用，关闭按钮，关闭事件，还原费用设置表
        If oo.DataTables("CostSetting").HasChanges Then
            If MessageBox.Show ("费用设置表已经被修改,是否保存?" ,"提示",MessageBoxButtons.YesNo ,MessageBoxIcon.Question )=Windows.Forms.DialogResult.Yes Then
                oo.DataTables("CostSetting").Save 
                oo.Forms ("Top").Close 
                oo.Forms ("Top").Open (Integer.MaxValue,Integer.MaxValue)
                If OO.Forms("水电管理").Opened Then
                    oo.Forms ("水电管理").Close 
                    oo.Forms ("水电管理").Open (Integer.MaxValue,Integer.MaxValue)
                End If                
            Else  
                 oo.DataTables("CostSetting").RejectChanges()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The control's Name is the key. A control named X writes its value into paraValue of the row
    ''' whose paraName = 'X', so each control must be named after its parameter row. Every change is
    ''' saved at once.
    ''' </summary>
    Public Sub AgW3xPXhKcUjnKOh0(ByVal e As Foxtable.ControlEventArgs)    '参数设置 值改变事件（参数设置—进账设置）
        Dim dt As Foxtable.DataTable = oo.DataTables("parameter")
        dt.ReplaceFor("paraValue",e.Sender.Value ,"paraName = '" & e.Sender.Name & "'")
        dt.Save
        dt = Nothing
    End Sub 

    ''' <summary>
    ''' Same keying as the value handler, but it stores the check state in moren.
    ''' </summary>
    Public Sub At3OmGCy8RYKSZ7QN(ByVal e As Foxtable.ControlEventArgs)    '参数设置 默认值 改变事件（参数设置—进账设置）
        Dim dt As Foxtable.DataTable = oo.DataTables("parameter")
        dt.ReplaceFor("moren",e.Sender.Checked ,"paraName = '" & e.Sender.Name & "'")     
        dt.Save
        dt = Nothing
    End Sub

    Public Sub A4H2qjZujYf0l85qw(ByVal e As Foxtable.StripItemEventArgs)    '房屋管理 左侧树形菜单项（房屋管理）
        Dim btn As Foxtable.WinForm.Button = CType(e.Form.Controls("btn_sx"),Foxtable.WinForm.Button) 
        Dim tree As Foxtable.WinForm.TreeView = CType(e.Form.Controls("fwTree"), Foxtable.WinForm.TreeView) '创建控件树
        Dim dt As Foxtable.Table = oo.Tables("fangwuTable")
        ' The menu closes before any action, so message boxes and forms opened below are not
        ' covered by it.
        e.Strip.Close 
        Select Case e.StripItem.Name
            ' The add actions leave the item text on btn_sx, so code that reads that button can
            ' tell 新增楼房, 新增楼层 and 新增房间 apart.
            Case "新增楼房"
                btn.Text = e.StripItem.Text 
                oo.Forms("编辑楼房").Open(Integer.MaxValue,Integer.MaxValue)  
            Case "编辑楼房"
                tree.BeginEdit 
            Case "删除楼房"
                ' Deletion is soft: usingState is set to False and the rows stay in the table.
                ' Find returns the first active row whose fuID is this node, and any such row
                ' aborts. Otherwise the building row (ID) and the rows tied to it by louID are
                ' cleared. The tree node is removed only after Save succeeds.
                Dim result As DialogResult
                result = MessageBox.Show("您确定要删除选中的楼房吗 ?删除后数据将不可恢复,请谨慎操作","提示",MessageBoxButtons.YesNo,MessageBoxIcon.Question)
                If result = Windows.Forms.DialogResult.Yes Then 
                    Dim dr As DataRow = dt.DataTable .Find("fuID  = " & tree.SelectedNode.Name  & "and usingState = 1")
                    If dr IsNot nothing Then
                        MessageBox.Show("楼房下有楼层,不允许删除楼房,请先删除楼层!","提示")
                        Return 
                    End If
                    dt.DataTable.ReplaceFor ("usingState",False,"ID = " & tree.SelectedNode.Name  )
                    dt.DataTable .ReplaceFor("usingState",False,"louID = " & tree.SelectedNode.Name  )
                    dt.DataTable .Save   
                    tree.SelectedNode.Delete    
                    MessageBox.Show("删除成功!","提示")
                End If
            Case "新增楼层"
                btn.Text = e.StripItem.Text 
                oo.Forms("编辑楼房").Open(Integer.MaxValue,Integer.MaxValue)   
            Case "编辑楼层"
                tree.BeginEdit 
            Case "删除楼层"
                Dim result As DialogResult
                result = MessageBox.Show("您确定要删除选中的楼房吗 ?删除后数据将不可恢复,请谨慎操作","提示",MessageBoxButtons.YesNo,MessageBoxIcon.Question)
                If result = Windows.Forms.DialogResult.Yes Then 
                    Dim dr As DataRow = dt.DataTable .Find("fuID  = " & tree.SelectedNode.Name  & "and usingState = 1")
                    If dr IsNot nothing Then
                        MessageBox.Show("楼层下有房间,不允许删除楼层,请先删除房间!","提示")
                        Return 
                    End IF
                    ' For a floor, the rows cleared are the floor itself (ID) and the rows whose
                    ' fuID points at it.
                    dt.DataTable.ReplaceFor ("usingState",False,"ID = " & tree.SelectedNode.Name  )
                    dt.DataTable.ReplaceFor ("usingState",False,"fuID = " & tree.SelectedNode.Name  )
                    dt.DataTable .Save   
                    tree.SelectedNode.Delete    
                    MessageBox.Show("删除成功!","提示")
                End If
            Case "新增房间"
                btn.Text = e.StripItem.Text 
                Oo.Forms("编辑房间").Open(Integer.MaxValue,Integer.MaxValue)
        End Select
    End Sub     

    Public Sub AWbihwnyRdSjEXNYK(ByVal e As Foxtable.ControlEventArgs)    '打印费用通知单 关闭按钮事件
        e.Form.Close
    End Sub

    Public Sub ADCyyDRPyI2bWhlNO(ByVal e As Foxtable.ControlEventArgs)    '费用设置界面 NC 数量 按钮(费用设置)
        Dim count As Integer =10
        ' The prompt starts at 10. NCfree changes only when InputValue returns True; cancelling
        ' leaves it as it was.
        If oo.InputValue (count,"费用项目数量" , "请输入费用项目数量:" ) = true Then
            e.Form.Controls("NCfree").Value =count   
        End If 

    End Sub

    Public Sub A8XFyIwzyuc0CCVaK(ByVal e As Foxtable.TabPageChangingEventArgs)   '费用设置 添加费用的 切换界面（费用设置）
          ' Tab index 2 is never shown. Selecting it opens the 费用设置 window and cancels the switch,
          ' so the current tab stays selected.
          If e.NewIndex  = 2 Then 
              oo.Forms("费用设置").Open(Integer.MaxValue,Integer.MaxValue)    '打开费用设置窗口
              e.Cancel  = True
          End If 
    End Sub

    Public Sub AZDIKThdPTlUyqc3d(ByVal e As Foxtable.ControlEventArgs)    '表抄导入 选楼房 值改变事件（表抄导入界面 日常管理）
        Dim combo As Foxtable.WinForm.ComboBox = CType(e.Form.Controls("Comb_选楼层"), Foxtable.WinForm.ComboBox)   '动态下拉框（选楼层）
        Dim dr As Foxtable.DataRow = CType(e.Sender.SelectedItem , Foxtable.DataRow)
        ' The floor list takes fangwuTable rows whose fuID equals the chosen building's ID, with
        ' fwName shown and ID as the value. 全部 is inserted first and selected.
        combo.ComboList = OO.DataTables("fangwuTable").GetComboListString ("fwName","[fuID] = " & dr.Item("ID"),"ID")   'GetComboListString 返回下拉框中选项的数据源（选楼层）
        combo.Items.Insert (0,"全部")                          '楼层选项下拉框增加全部选项
        combo.SelectedValue  = "全部"
        Dim rd As Foxtable.DataRow = CType(e.Sender.SelectedItem , Foxtable.DataRow)
        Dim combo2 As Foxtable.WinForm.ComboBox = CType(e.Form.Controls("comb_xyb"), Foxtable.WinForm.ComboBox)   '动态下拉框（下一步）
        Dim label1 As Foxtable.WinForm.Label = CType(e.Form.Controls("费用senID"), Foxtable.WinForm.Label)   '动态label(senid)
        Dim dt As Foxtable.DataTable = OO.DataTables("CostSetting")
        Dim drl As List(Of DataRow)
        ' Both lists are reset so that items from the previous building do not carry over.
        label1.Text = ""
        combo2.ComboList = ""
        ' Only selected cost items of this room with one of the three metered fee types are
        ' listed. combo2 gets "freeName (Price Unit )" and label1 gets the matching senID, in the
        ' same order.
        drl = dt.Select (" roomID = " &rd.Item("ID")&"and selected= 1 and (freeType= '用量计费 ' or freeType= '限额计费 ' or freeType= '阶梯计费 ')")   '筛选用量计费、限额计费和阶梯计费
        For Each drw As DataRow In drl
            combo2.ComboList = combo2.Combolist + "|" & drw.Item("freeName") &" ("& drw.Item("Price") &" "& drw.Item("Unit") &" )"
            label1.Text = label1.Text & "|" & drw.Item("senID")
        Next
        combo2.ComboList = combo2.Combolist & "|全部"
        ' Trim removes the leading "|". Two matches with senIDs a and b give "|a|b" → "a|b" →
        ' "a|b|全部". With no matches, both controls end up as "|全部".
        label1.Text = label1.Text.Trim("|") & "|全部"
        combo2.SelectedIndex = 0
    End Sub

    Public Sub AVKHQz8UiNmKT1Ziv(ByVal e As Foxtable.ControlEventArgs)    '收款员表 计算方法 值改变事件
        ' Rebuilds the subtotals of this form's _freeTable: the old groups are cleared, one
        ' grouping level is set from the chosen method, and a grand total follows. Every level
        ' sums Receivable, paid and Arrears.
        Dim tb As Foxtable.Table = OO.Tables(e.Form.Name & "_freeTable")
        tb.SubtotalGroups.Clear  
        tb.GroupAboveData  =False
        tb.TreeVisible =True  '是否树形显示
        tb.SpillNode =True    '是否左侧溢出显示
        Dim sg As Foxtable.SubtotalGroup
        sg = New Foxtable.SubtotalGroup 
            sg.Aggregate  = AggregateEnum.Sum  '聚合方式 
            sg.TotalOn  = "Receivable,paid,Arrears" '需要聚合的列信息
            ' 合计所有 sets no GroupOn or Caption on this first level. The date choices group payDate
            ' by week, month, quarter or year, and {0} in Caption becomes the group's value.
            Select Case e.Sender.SelectedValue  
                Case "合计所有"
                   
                Case "按进账汇总" 
                    sg.GroupOn  = "Houston"           '时间合计属性
                    sg.Caption  = "{0}小计"
                Case "按每周汇总" 
                    sg.GroupOn  = "payDate" '分组列信息
                    sg.Caption = "{0}周 小计" '标题模板
                    sg.DateGroup = DateGroupEnum.Week   ' 日期分组方式
                Case "按每月汇总"   
                    sg.GroupOn  = "payDate" '分组列信息
                    sg.Caption = "{0}月 小计" '标题模板
                    sg.DateGroup = DateGroupEnum.Month   ' 日期分组方式
                Case "按季度汇总"   
                    sg.GroupOn  = "payDate" '分组列信息
                    sg.Caption = "{0}季 小计" '标题模板
                    sg.DateGroup = DateGroupEnum.Quarter   ' 日期分组方式
                Case "按每年汇总"   
                    sg.GroupOn  = "payDate" '分组列信息
                    sg.Caption = "{0}年 小计" '标题模板
                    sg.DateGroup = DateGroupEnum.Year   ' 日期分组方式
                Case "按类型汇总" 
                    sg.GroupOn  = "opType"
                    sg.Caption = "{0} 小计" 
            End Select
        tb.SubtotalGroups.Add (sg)
        sg = New Foxtable.SubtotalGroup
        sg.Aggregate  = AggregateEnum.Sum   '聚合方式
        ' GroupOn "*" makes this second level one 总计 row over all rows.
        sg.GroupOn  = "*"
        sg.TotalOn  = "Receivable,paid,Arrears"
        sg.Caption  = "总计"
        tb.SubtotalGroups.Add (sg)
        tb.Subtotal  (false)
    End Sub

    Public Sub A5lpk9npFbkhxymK3(ByVal e As Foxtable.ControlEventArgs)    '参数设置 进账设置 单元格值改变事件
        ' Moves to the next item and wraps at the end. With 3 items, index 0 becomes 1 and index 2
        ' becomes 0.
        if e.Sender.SelectedIndex < e.Sender.Items.Count -1  Then
            e.Sender.SelectedIndex =  e.Sender.SelectedIndex+1 
        Else
            e.Sender.SelectedIndex =  0 
        End if
    End Sub

    Public Sub Afd3QfVAAk0ztatct(ByVal e As Foxtable.ControlEventArgs)    '视图统计页面, 删除按钮
        ' Deletes only this form's _tfTable current row, when there is one. Nothing is saved here,
        ' so the deletion stays pending until the table is saved.
        Dim dt As Foxtable.Table = OO.Tables(e.Form.Name & "_tfTable")
        If dt.Current  IsNot Nothing  Then dt.Current.Delete ()
        dt = Nothing
    End Sub

    Public Sub ALAl803JsviJJfUwO(ByVal e As Foxtable.ControlEventArgs)    '收入变化窗口
        Dim tab As Foxtable.WinForm.TabControl = CType(e.Form.Controls("Tab_FreeSR"), Foxtable.WinForm.TabControl)
        tab.Visible=False
    End Sub

    Public Sub AsdRyOOpTbVbQ6RP3(ByVal e As Foxtable.ControlEventArgs)    '关闭按钮
        e.form.close
    End Sub

    Public Sub AOVQFkFtTZVpknV9v(ByVal e As Foxtable.ControlEventArgs)    '打开帮助网页
        ' The process is started with a help page address as its File, so the system's default
        ' handler opens it.
        Dim prc As New Foxtable.Process
        prc.File = "http://www.help-site.example/help.html?ly=help"
        prc.Start()
    End Sub

    Public Sub AoxPfNJ4ZQGj8H3gK(ByVal e As Foxtable.ControlEventArgs)    '水电管理，填表抄数据窗口修改，  命令0
    ' The 确认 click runs first. After it, Houston is set to False on Waterfee rows whose Serial
    ' equals OO.Vars("Serial"). That variable must already be set, and this change is left
    ' unsaved.
    Dim btn As Foxtable.WinForm.Button = CType(e.Form.Controls("确认"),Foxtable.WinForm.Button)
    btn.PerformClick
    OO.DataTables("Waterfee").ReplaceFor ("Houston",False,"Serial = '" & OO.Vars("Serial") & "'")
    End Sub

    Public Sub ASLjiSQg6JiTXcQiR(ByVal e As Foxtable.ControlEventArgs)    '自定义查询，回车键事件
        Dim btn As Foxtable.WinForm.Button = CType(e.Form.Controls("btn_sx"),Foxtable.WinForm.Button) 
        btn.PerformClick 
    End Sub

    Public Sub AgdBJmz0Uv8EKR09J(ByVal e As Foxtable.FormEventArgs)    '房屋查询，前置事件
        Dim combo As Foxtable.WinForm.ComboBox = CType(e.Form.Controls("fwLouFang"), Foxtable.WinForm.ComboBox) '创建下拉菜单	

        ' Clears the form's own _房屋情况表 rows, so no result from an earlier opening is shown.
        oo.DataTables(e.Form.Name & "_房屋情况表").DataRows.Clear  (True)   '清空表格
        ' The button text is set from the roomStyle setting through GetConfigInfo, with 平铺 passed
        ' as the default. The click below then draws the rooms in that style.
        e.Form.Controls("展示样式").Text =oo.Functions.Execute ("GetConfigInfo","roomStyle","平铺")
        ' The first building is selected only when the list has items, since setting index 0 on an
        ' empty list would fail.
        If combo.Items.Count >0  then combo.SelectedIndex =  0   '设置动态下列框下拉菜单的默认值
        Dim btn As Foxtable.WinForm.Button = CType(e.Form.Controls("展示样式"), Foxtable.WinForm.Button)
        btn.PerformClick 
    End Sub

    Public Sub ATQM7WyZzikbLtacU(ByVal e As Foxtable.StripItemEventArgs)    '菜单 房屋情况表
        ' Dispatches on the strip first and then on the item. Empty cases such as 设置列 and 导出表格 do
        ' nothing instead of falling into Case Else.
        Select Case e.Strip.Name 
            Case "房屋查询"
                Select Case e.StripItem.Name
                    Case "打印表格"
                        oo.Tables("日常管理_房屋情况表").Print(True,False)           
                    Case "设置列"
                    Case "设置表样式"
                        Syscmd.Table.ModifyUserCellStyle           
                    Case "记录窗口"
                        oo.Forms("记录窗口").Open(Integer.MaxValue,Integer.MaxValue)         
                    Case "导出表格"          
                    ' Any other 房屋查询 item hands its text to btn_bgsx, whose click handler does the
                    ' work.
                    Case else
                        Dim btn As Foxtable.WinForm.Button = CType(e.Form.Controls("btn_bgsx"),Foxtable.WinForm.Button) 
                        btn.Text = e.StripItem.Text 
                        btn.PerformClick
                End Select         
            ' Switching style goes through the same 展示样式 button the form uses when it opens, with
            ' the chosen style as its text.
            Case "样式切换"
                Dim btn As Foxtable.WinForm.Button = CType(e.Form.Controls("展示样式"),Foxtable.WinForm.Button) 
                btn.Text = e.StripItem.Text 
                btn.PerformClick
        End Select
       
    End Sub

End Module
