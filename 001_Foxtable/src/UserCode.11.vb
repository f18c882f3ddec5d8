' Event handlers for Foxtable forms that manage rooms, tenants, contracts, keys, meter readings
' and message templates. Most handlers read controls on the form that raised the event, write or
' filter rows in the global Tables and DataTables, save them, and then refresh other forms by
' calling PerformClick on named buttons. Work is shared through the global Tables, DataTables,
' Forms and Vars collections, so a result often depends on which row is current and which other
' forms are open. Most cross-form refreshes run only after checking Opened on the target form.
' Option Compare Text makes the module's string comparisons, such as the placeholder and Form.Text
' checks, case-insensitive.
Option Compare Text

Imports System.Data.OleDb
Imports System.Math
Imports System.Net.Mail
Imports C1.Win.C1Command
Imports Foxtable.Commands
Imports Foxtable.Components
Imports Foxtable.Controls
Imports Foxtable.Export
Imports Foxtable.Runtime
Imports Foxtable.Sys
Imports Foxtable.Util
Imports Foxtable.WinForm

Partial Public Module UserCode

    ''' <summary>
    ''' Only nodes at level 1, the children of root nodes, run the query through btn_chaxun; a
    ''' double-click on any other level is ignored.
    ''' </summary>
    Public Sub AWmVFpUWimwLaJYMp(ByVal e As Foxtable.TreeViewEventArgs) 'TreeView1的节点被双击

        If e.Node.Level = 1 Then
            Dim btn As Foxtable.WinForm.Button
            btn = e.Form.Controls("btn_chaxun")
            btn.PerformClick()
        End If

    End Sub

    ''' <summary>
    ''' Clicks btn_sx on every text change, so the list is refreshed after each keystroke.
    ''' </summary>
    Public Sub A47zwmaDQ4T7tZFOS(ByVal e As Foxtable.ControlEventArgs) 'Txt_sjym的文本被更改

        Dim btn As Foxtable.WinForm.Button
        btn = e.Form.Controls("btn_sx")
        btn.PerformClick()

    End Sub

    ''' <summary>
    ''' The sender's text is copied to tj_sx's Text before the click, so the tj_sx click handler can
    ''' read which choice triggered it.
    ''' </summary>
    Public Sub AKOqdheHA4KoI4J60(ByVal e As Foxtable.ControlEventArgs) 'Btn_多行收件人的文本被更改

        Dim btn As Foxtable.WinForm.Button
        btn = e.Form.Controls("tj_sx")
        btn.Text = e.Sender.Text
        btn.PerformClick()

    End Sub


    Public Sub AsQeWn00sXAnVlmNO(ByVal e As Foxtable.ControlEventArgs) 'btn_gb被单击


        ' The global flag is set before Close, so it is already True when the form's closing
        ' events run, and it stays set in Vars afterwards.
        Vars("guanbi") = True
        e.Form.Close()

    End Sub

    Public Sub AltXAJm6BUdkwsjxK(ByVal e As Foxtable.FormEventArgs) 'Form_短信发送设置被载入

        Dim row As Foxtable.DataRow
        Dim dt As Foxtable.DataTable

        dt = DataTables("Login")
        ' Find returns the first row whose 当前用户 is 1, or Nothing; when no user is marked, the
        ' userName box keeps its existing text.
        row = dt.Find("当前用户 = 1")

        If Not row Is Nothing Then
            e.Form.Controls("userName").Text = row("用户名称")
        End If


    End Sub


    Public Sub AYSrHnsR8sNPtgamO(ByVal e As Foxtable.ControlEventArgs) 'btn_gb被单击

        e.Form.Close()

    End Sub


    Public Sub AGaRN0FnmEUfDhQ2T(ByVal e As Foxtable.ControlEventArgs) 'btn_复制被单击

        Clipboard.SetText(e.Form.Controls("TextBox1").Text)
        MessageBox.Show("复制成功!", "提示")

    End Sub

    Public Sub AIJT8HJ8qnAzEaCL6(ByVal e As Foxtable.FormEventArgs) 'Form_SMSSetting被载入

        Dim table As Table
        ' A table embedded in a form is named after the form plus "_Table1". Only 短信模板 parameter
        ' rows are shown, with paraName at 100 and paraValue at 200 wide, and then the drop-down
        ' box takes focus.
        table = Tables(e.Form.Name & "_" & "Table1")
        table.Filter = "paraType = '短信模板'"
        table.SetColVisibleWidth("paraName|100|paraValue|200")
        table.ExtendLastCol = True
        table = Nothing
        e.Form.DropDownBox.Select()

    End Sub

    Public Sub AtDEusm9UR1nT3T0g(ByVal e As Foxtable.DropDownClosedEventArgs) 'DropTable被关闭

        Dim table As Table
        ' Values are copied only when the selection is confirmed; a cancelled drop-down leaves
        ' everything unchanged.
        If e.Selected Then
            table = Tables(e.Form.Name & "_" & "Table1")
            If table.Current IsNot Nothing Then
                e.Form.DropDownBox.Value = table.Current("paraName")
                ' The template text goes to the message box and to at most one accounting note
                ' field. Because of the ElseIf, 记账-收费 wins when both it and 记账-退费 are open.
                Forms("短信管理").Controls("Txt_短信内容").Value = table.Current("paraValue")
                If Forms("记账-收费").Opened = True Then
                    Forms("记账-收费").Controls("Text_sfbz").Value = table.Current("paraValue")
                ElseIf Forms("记账-退费").Opened = True Then
                    Forms("记账-退费").Controls("Text_tfbz").Value = table.Current("paraValue")
                End If
            End If

            ' When a DropTable is set, FinishEditing commits the edited cell; otherwise WriteValue
            ' pushes the box's value into its bound field.
            If Not e.Form.DropTable Is Nothing Then
                e.Form.DropTable.FinishEditing()
            Else
                e.Form.DropDownBox.WriteValue()
            End If

        End If


    End Sub


    Public Sub AiT7QIoQYU4aDVeKa(ByVal e As Foxtable.ListViewRowEventArgs) 'fljlLvw的选定行被更改


    End Sub

    Public Sub APw4dU7w1kvc1zJe0(ByVal e As Foxtable.ControlEventArgs) 'fwLvw的选定行被更改

        Dim Btn As Foxtable.WinForm.Button '窗体菜单中的“定位”按钮
        Dim tb As Foxtable.Table
        Dim fwLvw As WinForm.ListView '房间列表
        Dim fwRow As Foxtable.DataRow 'Listview控件的行对象

        ' Returns early when no list item is selected, and again when the item's Tag carries no
        ' row.
        If e.Sender.Current Is Nothing Then Return
        tb = Tables("日常管理_房屋情况表")
        fwLvw = e.Form.Controls("fwLvw")
        ' Each list item's Tag holds the DataRow of its room. FindRow turns that row into a
        ' position in 日常管理_房屋情况表, which becomes current before the 定位 button runs.
        fwRow = fwLvw.Current.Tag

        If fwRow Is Nothing Then Return
        tb.Position = tb.FindRow(fwRow)
        Btn = e.Form.Controls("定位")
        Btn.PerformClick()

    End Sub


    Public Sub AE7ShA8cJPFgP38ZL(ByVal e As Foxtable.ControlEventArgs) 'btn_bysx被单击

        Dim btn As Foxtable.WinForm.Button '刷新
        btn = e.Form.Controls("btn_本月查询")
        btn.PerformClick() '刷新

    End Sub

    Public Sub Anf3R9cOjeYRC72Ao(ByVal e As Foxtable.ControlEventArgs) 'btn_qx被单击

        ' Discards unsaved edits to the parameter table before closing, so cancelling leaves the
        ' stored values as they were.
        DataTables("parameter").RejectChanges()
        e.Form.Close()

    End Sub

    Public Sub ACkFL7rKFRZ4SoV0K(ByVal e As Foxtable.ControlEventArgs) 'btn_default被单击

        Dim btn As Foxtable.WinForm.Button '刷新
        btn = e.Form.Controls("btn_cx")
        btn.PerformClick()

    End Sub

    Public Sub AAFr8TSpAoAZKip3D(ByVal e As Foxtable.ControlEventArgs) 'btn_night被单击

        Dim btn As Foxtable.WinForm.Button '刷新
        btn = e.Form.Controls("btn_cx")
        btn.PerformClick()

    End Sub


    Public Sub AvSZfm4sflDmZ6B71(ByVal e As Foxtable.FormEventArgs) 'Form_门锁发放节点被载入

        ' Defines the in-memory 发放 table that AvFC5QoJg4wvmGCiC fills with one row per issued key.
        ' BuildDataSource then binds it to this form's Table1, showing only the type, price,
        ' quantity and date columns.
        Dim builder As New DataTableBuilder("发放")
        With builder
            .AddDef("louID", GetType(Integer))
            .AddDef("房间ID", GetType(Integer))
            .AddDef("合同ID", GetType(Integer))
            .AddDef("类型", GetType(String))
            .AddDef("价格", GetType(Double))
            .AddDef("数量", GetType(Integer))
            .AddDef("发放日期", GetType(Date))
            .Build(True)
        End With

        Dim tb As Table
        tb = Tables(e.Form.Name & "_" & "Table1")
        tb.DataSource = builder.BuildDataSource()
        tb.SetColVisibleWidth("类型|90|价格|80|数量|70|发放日期|100")
        tb.ExtendLastCol = True
        '设置列特性，如对齐方式，格式等
        Dim Col As Col
        ' Centers both the cell text and the fixed header text of every column.
        For Each Col In tb.Cols    '枚举所有的列
            Col.TextAlign = TextAlignEnum.Center
            Col.TextAlignFixed = TextAlignEnum.Center
        Next
        tb = Nothing

    End Sub

    Public Sub AYPhEUSXnNkOleoRG(ByVal e As Foxtable.ControlEventArgs) 'Form_Parameter被载入

        Dim CB As WinForm.ComboBox
        CB = e.Form.Controls("ComboBox1")
        ' Reuses the 类型 column's ComboList from 设备参数, so this box offers the same choices as that
        ' column.
        CB.ComboList = Tables("设备参数").Cols("类型").ComboList

    End Sub

    Public Sub A6oMeOvL9LKS11BgS(ByVal e As Foxtable.ControlEventArgs) 'Txt_手机号码的获得了焦点

        e.Sender.ShowToolTip("请输入11位的手机号码!")

    End Sub

    Public Sub A5Msw0npdYWXMfaOS(ByVal e As Foxtable.ControlEventArgs) 'Txt_手机号码失去了焦点

        e.Sender.HideToolTip()

    End Sub

    Public Sub AiqHXBErkRQLWwuvZ(ByVal e As Foxtable.ControlEventArgs) 'btn_保存被单击

        Dim tb As Foxtable.DataTable
        Dim btn As Foxtable.WinForm.Button
        tb = DataTables("打印设置")
        ' Each 打印设置 row is a setting whose 项目 names a control on this form. Landscape is stored as
        ' a Boolean taken from the check box's Checked state; every other item copies that
        ' control's Value.
        For Each row As Foxtable.DataRow In tb.DataRows
            If row("项目") = "Landscape" Then
                If e.Form.Controls("Landscape").Checked Then
                    row("参数") = True
                Else
                    row("参数") = False
                End If
            Else
                row("参数") = e.Form.Controls(row("项目")).Value
            End If
        Next
        DataTables("打印设置").Save()
        ' When 普通票据 is open, clicking its 填数据 button refills it with the saved settings.
        If Forms("普通票据").Opened = True Then
            btn = Forms("普通票据").Controls("填数据")
            btn.PerformClick()
        End If

        MessageBox.Show("保存成功!", "提示")
        e.Form.Close()

    End Sub

    Public Sub AfGpLFnKVrEMbBlpM(ByVal e As Foxtable.ControlEventArgs) 'btn_baocun被单击

        ' Both tables are saved before 日常管理 runs its status check, so that check sees the stored
        ' data.
        DataTables("fangwuTable").Save()
        DataTables("CostSetting").Save()
        If Forms("日常管理").Opened = True Then
            Dim Btn As Foxtable.WinForm.Button '状态检查
            Btn = Forms("日常管理").Controls("Btn_状态检查")
            Btn.PerformClick()
        End If
        MessageBox.Show("保存成功!")
        e.Form.Close()

    End Sub

    Public Sub AbYDsyGAaAkP6QAXq(ByVal e As Foxtable.ControlEventArgs) 'Form_房间管理被载入

        Dim Tab As WinForm.TabControl
        Tab = e.Form.Controls("Tab_FreeSR")
        Tab.Visible = False
    End Sub

    Public Sub AvFC5QoJg4wvmGCiC(ByVal e As Foxtable.ControlEventArgs) 'btn_cf被单击

        ' A key is issued only when 选租客房间 is open and its selected node is at level 2; each other
        ' case shows the same prompt.
        If Forms("选租客房间").Opened = True Then
            Dim Tree As WinForm.TreeView
            Tree = Forms("选租客房间").Controls("TreeView1")
            If Not Tree.SelectedNode Is Nothing Then
                If Tree.SelectedNode.Level = 2 Then
                    ' The node name packs three ids as "房间ID|合同ID|louID". For example, "12|305|3"
                    ' gives room 12, contract 305 and lou 3. The new row takes its type and price
                    ' from the 门匙设置 row whose 门匙类型 is 传统钥匙, with quantity 1 and today's date.
                    Dim strID As String = Tree.SelectedNode.Name
                    Dim table As Table
                    Dim tb As Table
                    Dim row As Foxtable.DataRow
                    Dim rowfaFang As Foxtable.Row
                    tb = Tables("门匙设置")
                    table = Tables(e.Form.Name & "_" & "Table1")
                    row = tb.DataTable.Find("门匙类型 = '传统钥匙'")
                    rowfaFang = table.AddNew
                    rowfaFang("房间ID") = strID.Split("|")(0)
                    rowfaFang("合同ID") = strID.Split("|")(1)
                    rowfaFang("louID") = strID.Split("|")(2)
                    rowfaFang("类型") = row("门匙类型")
                    rowfaFang("价格") = row("价格")
                    rowfaFang("数量") = 1
                    rowfaFang("发放日期") = Date.Today
                Else
                    MessageBox.Show("请选择客户!", "提示")
                End If
            Else
                MessageBox.Show("请选择客户!", "提示")
            End If
        Else
            MessageBox.Show("请选择客户!", "提示")
        End If

    End Sub

    Public Sub AQ1isEsTYkCNeYXf6(ByVal e As Foxtable.ControlEventArgs) 'Txt_默认户型的文本被更改

        Dim btn As Foxtable.WinForm.Button '刷新
        btn = e.Form.Controls("btn_sx")
        btn.PerformClick() '刷新

    End Sub

    Public Sub A5uGQoif8Ogk7rCLT(ByVal e As Foxtable.ControlEventArgs) 'btn_baocun被单击

        Dim Less As WinForm.TextBox
        Dim limit As WinForm.TextBox
        Less = e.Form.Controls("Txt_Less")
        limit = e.Form.Controls("Txt_limit")
        Dim tb As Table

        tb = Tables("基础设置_FreeTable")
        ' Both values are stored in one Formula field as "Less|limit"; for example, 5 and 20 give
        ' "5|20". Only the current row is changed here, and nothing is saved.
        tb.Current("Formula") = Less.Value & "|" & limit.Value
        MessageBox.Show("保存成功!")

    End Sub


    Public Sub AI68MUOsD0aBwlJMB(ByVal e As Foxtable.ControlEventArgs) 'btn_cz被单击


        Dim row As Foxtable.DataRow
        Dim dt As Foxtable.DataTable
        Dim CB As WinForm.ComboBox
        ' The reset runs only while Control is held during the click; a plain click does nothing.
        ' Single quotes in the selected name are doubled, so a name containing an apostrophe keeps
        ' the filter valid.
        If ModifierKey = Keys.Control Then
            CB = e.Form.Controls("ComboBox1")
            dt = DataTables("Login")
            row = dt.Find("用户名称 = '" & Replace(CB.Value, "'", "''") & "'")
            If row Is Nothing Then Exit Sub
            row("登录密码") = "888"
            row.Save()
            MessageBox.Show("登录密码已经重置为:888,请重新登录!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub

    Public Sub AHM7w2LRUAW20pCU9(ByVal e As Foxtable.ControlEventArgs) 'cob_fwname的获得了焦点

        ' The list is rebuilt each time the box gains focus, so it shows current data: 全部楼房 first,
        ' then the fwName values of rows matching fuID = 0 and usingState = 1.
        e.Sender.ComboList = "全部楼房|" & DataTables("fangwuTable").GetComboListString("fwName", "fuID = 0 and usingState = 1")

    End Sub

    Public Sub A5b4CiqVEt0zOEwsi(ByVal e As Foxtable.ControlEventArgs) 'Btn_Save被单击

        Dim dateT As WinForm.DateTimePicker
        dateT = e.Form.Controls("outDay")
        ' Each failed check shows a message, sets the control's Error and returns before any row
        ' is written.
        If dateT.Value Is Nothing Then
            MessageBox.Show("请设置合同截止日期!", "提示", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
            dateT.Error = "未设置截止日期!"
            Return
        End If

        If e.Form.Controls("customerName").Value = "" Then
            MessageBox.Show("用户名称不可以为空", "")
            e.Form.Controls("customerName").Error = "请填写租户名称!"
            Return
        End If

        Dim rm As Table = Tables("RentManagement")
        Dim fw As Table = Tables("fangwuTable")
        Dim cus As Table = Tables("customerInfo")
        ' Links the current contract row to the current rows of fangwuTable and customerInfo, so
        ' those rows must already be the room and tenant being checked in. bianhao is the current
        ' time as 14 digits, from the year down to the second.
        With Tables("RentManagement")
            .Current("roomID") = fw.Current("ID")
            .Current("louID") = fw.Current("louID")
            .Current("customerID") = cus.Current("ID")
            .Current("ContractStatus") = "在租"
            .Current("modifyDate") = Date.Today
            .Current("AddDate") = Date.Today
            .Current("bianhao") = Format(Date.Now(), "yyyyMMddHHmmss")
            .Current.Save()
        End With

        ' Marks the room as rented and no longer booked, then flags the customer as moved in; each
        ' row is saved on its own.
        With Tables("fangwuTable")
            .Current("rentalState") = 1
            .Current("IsBook") = 0
            .Current.Save()  '修改状态为在租了
        End With
        With Tables("customerInfo")
            .Current("addDate") = Date.Today
            .Current("IsIn") = True
            .Current.Save()  '保存客户信息表
        End With

        ' Refreshes each dependent form that is open: the 日常管理 status check, then 房间管理's vacancy
        ' view followed by ys_刷新, then 订房管理.
        Dim Btn As Foxtable.WinForm.Button
        If Forms("日常管理").Opened = True Then
            Btn = Forms("日常管理").Controls("Btn_状态检查")
            Btn.PerformClick()
        End If

        If Forms("房间管理").Opened = True Then
            Btn = Forms("房间管理").Controls("空置管理")
            Btn.PerformClick()
            Btn = Forms("房间管理").Controls("ys_刷新")
            Btn.PerformClick()
        End If

        If Forms("订房管理").Opened = True Then
            Btn = Forms("订房管理").Controls("刷新")
            Btn.PerformClick()
        End If

        DataTables("CostSetting").Save()
        MessageBox.Show(e.Form.Controls("customerName").Value & "   入住登记成功!", "提示")
        e.Form.Close()

    End Sub

    Public Sub As0R1F8ZLXcEjhEyE(ByVal e As Foxtable.ControlEventArgs) 'btn_save被单击

        Dim dt As Foxtable.WinForm.DateTimePicker '抄表日期
        Dim du As Foxtable.WinForm.TextBox '读数
        dt = e.Form.Controls("DateTimePicker1")
        du = e.Form.Controls("dushu")
        Dim tb As Foxtable.DataTable
        Dim row As Foxtable.Row
        Dim rq As DateTime
        Dim result As DialogResult '删除时的对话框返回值

        ' The form's Text selects the mode. "删除" deletes the reading, "换表" adds a date check, and
        ' any other text only validates before saving.
        tb = DataTables("yibiao")
        rq = dt.Value
        row = Tables("批量抄表_chaobiaoTable").Current
        If e.Form.Text <> "删除" Then
            If du.Value Is Nothing Then
                MessageBox.Show(row("roomName") & "  未录入本月读数!请输入数值!")
                Return
            End If
            ' Rejects a date in a later year, or in a later month of the current year. A later day
            ' in the current month passes; for example, if today is in March, any April date is
            ' refused but a later March date is accepted.
            If rq.Year > Date.Today.Year Or _
               (rq.Year = Date.Today.Year And rq.Month > Date.Today.Month) Then
                MessageBox.Show(row("roomName") & "  的抄表日期似乎大于当前日期!请重新输入数值!")
                Return
            End If
            If e.Form.Text = "换表" Then
                Dim dtr As Foxtable.WinForm.DateTimePicker
                dtr = e.Form.Controls("DateTimePicker1")
                ' In replace mode the new meter's date must be strictly later than the old row's
                ' riqi; an equal date is refused.
                If dtr.Value <= row("riqi") Then
                    MessageBox.Show("换表时:新表的录入日期必须大于旧表的日期")
                    Return
                End If
            End If
        Else
            result = MessageBox.Show("您确定要删除该条记录吗?删除后将不可恢复!", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If result = Windows.Forms.DialogResult.Yes Then
                ' Deletes the yibiao rows whose ID equals the current row's cbID. Answering No
                ' returns without saving.
                tb.DeleteFor("ID = " & row("cbID"))
            Else
                Return
            End If
        End If
        ' Every path that has not returned reaches this Save. Outside delete mode it stores
        ' whatever changes yibiao already holds, since this handler writes no reading itself.
        tb.Save()

        Dim Btn As Foxtable.WinForm.Button
        ' Refreshes the 批量抄表 list through btn_sx before confirming and closing.
        Btn = Forms("批量抄表").Controls("btn_sx")
        Btn.PerformClick()
        MessageBox.Show("操作成功!", "提示")
        e.Form.Close()

    End Sub


    Public Sub AqvzdNVbifGXPigwC(ByVal e As Foxtable.ControlEventArgs) 'txt_find的文本被更改


        Dim btn As Foxtable.WinForm.Button
        Dim tb As Table
        tb = Tables(e.Form.Name & "_" & "房屋情况表")
        '获得当前客户信息资料表中 住户名称、电话、房间别名、类型 等符合查询条件的行
        If e.Sender.Text = "" Or e.Sender.Text = "输入房号,租客姓名或电话查找" Then
            tb.Filter = ""
        Else
            Dim ps As String
            ps = "'%" & Replace(e.Sender.Text, "'", "''") & "%'"
            tb.Filter = "住户名称 Like " & ps & "or 联系电话 Like " & ps _
                        & "or 房屋名称 Like " & ps & "or 房屋别名 Like " & ps _
                        & "or 房屋类型 Like " & ps & "or 性别 Like " & ps _
                        & "or 房屋别名 Like " & ps
            ' The label reports how many rows 日常管理_房屋情况表 shows after filtering.
            e.Form.Controls("选择说明").Text = e.Sender.Text & "找到 【" & Tables("日常管理_房屋情况表").Rows.Count & "】 间房屋"
        End If
        btn = e.Form.Controls("fw_sx_cz")
        btn.PerformClick()

    End Sub

    Public Sub AWv1Swqx1xzt0ep17(ByVal e As Foxtable.ControlEventArgs) 'txt_hufang的获得了焦点

        ' Gaining focus clears the placeholder, or selects existing text so the next typing
        ' replaces it. The lost-focus handler below restores the placeholder, which the filter
        ' handler treats the same as empty.
        If e.Sender.Text = "输入房号,租客姓名或电话查找" Then
            e.Sender.Text = ""
        Else
            e.Sender.SelectAll()
        End If

    End Sub

    Public Sub A9syjEAqJWf9L69uf(ByVal e As Foxtable.ControlEventArgs) 'txt_hufang的失去了焦点

        If e.Sender.Text = "" Then
            e.Sender.Text = "输入房号,租客姓名或电话查找"
        End If

    End Sub


    Public Sub AfqeWxtiXp4npgvUn(ByVal e As Foxtable.ControlEventArgs) 'Btn_Default的文本被更改

        Dim btn As Foxtable.WinForm.Button
        btn = e.Form.Controls("tj_sx")
        btn.Text = e.Sender.Text
        btn.PerformClick()

    End Sub

    Public Sub A1mwtSjM4OkO0X3Fz(ByVal e As Foxtable.FormattingEventArgs) 'Form_记账-水费账单的被格式

        Dim table As Foxtable.Table '水费表
        Dim row As Foxtable.DataRow '检查序号是否存在
        table = Tables("Waterfee")
        ' Find takes the first Waterfee row for the current room of fangwuTable. If there is none,
        ' the cell text is left as it was.
        row = table.DataTable.Find("roomID = " & Tables("fangwuTable").Current("ID"))
        If Not row Is Nothing Then
            e.Text = "NO . " & row("Serial")
        End If

    End Sub

    Public Sub AZIY6fAjd9t6dIwCA(ByVal e As Foxtable.ControlEventArgs) 'btn_gb被单击

        e.Form.Close()

    End Sub

End Module
