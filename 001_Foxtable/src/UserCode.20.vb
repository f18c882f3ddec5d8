' Event handlers for several Foxtable forms, each reading controls and tables by name and acting
' on the current row or form. The largest handler rebuilds the room ListView from the form's
' "_房屋情况表" table. It groups rooms by floor, picks an icon key from status flags, and builds a
' tooltip and detail columns for each room, looking up RentManagement and fangwuTable for booking
' dates and vacancy length. The checkout handler checks the current room and rent rows, writes the
' checkout, saves the tables, and refreshes other forms by clicking their buttons. Option Compare
' Text makes string = and <> in this file ignore case.
Option Compare Text

Partial Public Module UserCode


	Public Sub Aq07UehkKcP4ut8PN(ByVal e as Foxtable.ControlEventArgs) '按钮
		' The query logic stays in one handler; the form must contain a button named btn_cx.
		Dim btnQuery As Foxtable.WinForm.Button=e.Form.Controls.Item("btn_cx")  '查询
		btnQuery.PerformClick()
	End Sub

	Public Sub AbOzQVe3HRDsTWPD5(ByVal e as Foxtable.ControlEventArgs) '按钮
		e.Form.Close()
	End Sub

	Public Sub AOO4GEa03Wwul7mpr(ByVal e as Foxtable.ControlEventArgs) '单击
		'使用窗体格式生成打印单件
		Dim printDoc As Foxtable.PrintDoc

		' 生成打印单据对象
		printDoc = e.Form.GernatePrintDoc()
		printDoc.Preview()
	End Sub

	Public Sub A8f7DzwZJXhsorErH(ByVal e as Foxtable.ControlEventArgs) '单击
		' Returning here leaves the list view as it was, so with no rows in fangwuTable the old
		' contents stay on screen.
		If Foxtable.OO_00oOO.DataTables("fangwuTable").DataRows.Count=0 Then  '没有房屋信息不显示
			Exit Sub
		End If
		' The table name is built from the form name, so any form with a matching "_房屋情况表" table
		' and controls can use this handler.
		Dim tblRooms As Foxtable.Table=Foxtable.OO_00oOO.Tables.Item(e.Form.Name & "_房屋情况表") '虚表
		Dim dtFrom, dtToday As DateTime
		Dim lvwRooms As Foxtable.WinForm.ListView =  e.Form.Controls.Item("fwLvw") '房屋列表
		' Redraw stays off until ResumeRedraw at the end, so clearing and refilling groups,
		' columns and rows repaints once.
		lvwRooms.StopRedraw() '禁止重绘
		lvwRooms.Groups.Clear() '清空原有数据
		lvwRooms.Rows.Clear()
		lvwRooms.Columns.Clear()
		Dim listMyList As New List(Of String)
		Dim objchk As Foxtable.WinForm.CheckBox = e.Form.Controls.Item("排序") '楼层排序方式
		' The sort on 房间ID sets the order of the floor values, and groups are added in that order,
		' so the checkbox reverses the floor order on screen.
		If objchk.Checked Then '判断按楼号顺序排序列出还是逆顺序排序列出
			listMyList =  tblRooms.DataTable.GetValues("楼层", "", "房间ID DESC")
		Else
			listMyList =  tblRooms.DataTable.GetValues("楼层", "", "房间ID")
		End If
		For Each sFloorID As String In listMyList
			Dim grpFloor As Foxtable.WinForm.ListViewGroup = lvwRooms.Groups.Add
			grpFloor.Name = sFloorID
			' The caption counts rows for that floor; for example, floor value "3" with five rows
			' gives "3( 5 间 )".
			grpFloor.Text = sFloorID & "( " & tblRooms.DataTable.Compute("Count(房屋名称)","楼层 = '" & sFloorID & "'") & " 间 )"
		Next
		Dim objBtnstyle As Foxtable.WinForm.Button = e.Form.Controls.Item("展示样式") '展示样式
		' Any text other than 平铺 or 列表 falls through to the large icon view, and only the tile
		' view sets TitleSize.
		If objBtnstyle.Text = "平铺" Then '平铺
			lvwRooms.TitleSize =  new Size(260,100)
			lvwRooms.View = View.Tile
		Elseif objBtnstyle.Text = "列表" Then
			lvwRooms.View = View.Details     '列表
			lvwRooms.GridLines = True  '显示分隔线
		Else
			lvwRooms.View = View.LargeIcon    '大图标
		End If
		' These names are also the keys used by my_room_item.Item(...) further down, so the two
		' must match.
		Dim sColName() As String = {"房屋名称","房屋面积","住户信息","入住日期"}
		Dim nColWidth() As Int32 = {160,160,200,200}
		Dim nIndex As Integer
		For nIndex = 0 To sColName.Length - 1 '初始化列表项
			Dim cColumn As Foxtable.WinForm.ListViewColumn = lvwRooms.Columns.Add() '添加列表的列
			cColumn.Name = sColName(nIndex) '添加列
			cColumn.Text = sColName(nIndex)
			cColumn.Width = nColWidth(nIndex) '列宽
		Next
		For Each rowRoom As Foxtable.Row In tblRooms.Rows '遍历虚表
			' The icon key starts from 状态图标, and a suffix is added from the flags. For example, a
			' rented row with 是否标记 "1", 是否到期 "0" and 是否欠费 "1" gets "bj_qf" added.
			Dim sImageKey As String = rowRoom.Item("状态图标")
			' Rows whose 是否出租 is neither "1" nor "0" keep the base key with no suffix.
			Select Case rowRoom.Item("是否出租")
				Case "1"
					If rowRoom.Item("是否标记") = "1" And rowRoom.Item("是否到期") = "1" And rowRoom.Item("是否欠费") = "1" Then
						sImageKey &= "bj_qf_dq" '已标记已欠费到期
					End If
					If rowRoom.Item("是否标记") = "0" And rowRoom.Item("是否到期") = "1" And rowRoom.Item("是否欠费") = "1" Then
						sImageKey &= "qf_dq" '欠费到期
					End If
					If rowRoom.Item("是否标记") = "1" And rowRoom.Item("是否到期") = "0" And rowRoom.Item("是否欠费") = "1" Then
						sImageKey &= "bj_qf" '已标记欠费
					End If
					If rowRoom.Item("是否标记") = "1" And rowRoom.Item("是否到期") = "1" And rowRoom.Item("是否欠费") = "0" Then
						sImageKey &= "bj_dq" '已标记到期
					End If
					If rowRoom.Item("是否标记") = "0" And rowRoom.Item("是否到期") = "0" And rowRoom.Item("是否欠费") = "1" Then
						sImageKey &= "qf" '欠费
					End If
					If rowRoom.Item("是否标记") = "1" And rowRoom.Item("是否到期") = "0" And rowRoom.Item("是否欠费") = "0" Then
						sImageKey &= "bj" '已标记
					End If
					If rowRoom.Item("是否标记") = "0" And rowRoom.Item("是否到期") = "1" And rowRoom.Item("是否欠费") = "0" Then
						sImageKey &= "dq" '到期
					End If
					If rowRoom.Item("是否标记") = "0" And rowRoom.Item("是否到期") = "0" And rowRoom.Item("是否欠费") = "0" Then
						'正常
						sImageKey &= ""
					End If
					' 是否进账 "1" replaces the whole key, whatever flags were added above.
					If rowRoom.Item("是否进账") = "1" Then
						sImageKey = "Houston"
					End If
				Case "0"
					' A vacant room gets "wz_bj" when marked and "wz" otherwise. A booking then
					' replaces the key with "ding".
					sImageKey &= iif(rowRoom.Item("是否标记"),"wz_bj","wz")
					If rowRoom.Item("是否预订") = "1" Then
						sImageKey = "ding"
					End If
			End Select

			Dim sFileName As String = sImageKey & ".ico"

			' The image is registered under the key with the file name key + ".ico", and each row
			' registers its own key.
			lvwRooms.Images.AddImage(sImageKey,sFileName,sFileName)
			Dim my_room_item As Foxtable.WinForm.ListViewRow = lvwRooms.Rows.Add
			Dim cDrRoom As Foxtable.DataRow = rowRoom.DataRow

			Dim strSplitRow As String = New String("-"c,30)
			Dim MyToolTip As String = ""

			' The tooltip starts with the building value from the fwLouFang control. Tenant lines
			' are added only when the room is rented or booked.
			MyToolTip &= e.Form.Controls("fwLouFang").Value & " - "
			MyToolTip &= cDrRoom.Item("房屋名称") & vbCrLf
			If cDrRoom.Item("是否出租") = True Or cDrRoom.Item("是否预订") = True Then
				MyToolTip &= strSplitRow & vbCrLf
				MyToolTip &= "客户姓名 : " & cDrRoom.Item("住户名称") & vbCrLf
				MyToolTip &= "联系电话 : " & cDrRoom.Item("联系电话") & vbCrLf
				MyToolTip &= "入住日期 : " & cDrRoom.Item("入住日期") & vbCrLf
			End If
			MyToolTip &= strSplitRow & vbCrLf
			MyToolTip &= "房屋面积 : " & cDrRoom.Item("房屋面积") & " ㎡" & vbCrLf
			MyToolTip &= "房屋类型 : " & cDrRoom.Item("房屋类型") & vbCrLf
			MyToolTip &= "标记状态 : " & iif(cDrRoom.Item("是否标记"),"已标记","未标记") & vbCrLf
			MyToolTip &= "出租状态 : " & iif(cDrRoom.Item("是否出租"),"已出租","未出租") & vbCrLf
			MyToolTip &= "是否欠费 : " & iif(cDrRoom.Item("是否欠费"),"已欠费","未欠费") & vbCrLf
			MyToolTip &= strSplitRow & vbCrLf
			Dim colItem As Foxtable.Col
			For Each colItem In Foxtable.OO_00oOO.Tables(e.Form.Name & "_房屋情况表").Cols

				' Charge and meter columns are found by caption, and the text after the first
				' underscore is used as the label. For example, a caption "收费项目_水费" adds the line
				' "水费 : value".
				If colItem.Caption.Contains("收费项目") Then
					MyToolTip &= colItem.Caption.Split("_"c)(1) & " : " & cDrRoom.Item(colItem.Name) & vbCrLf
				End If
				If colItem.Caption.Contains("当前水电表底") Then
					MyToolTip &= colItem.Caption.Split("_"c)(1) & "底数" & " : " & cDrRoom.Item(colItem.Name) & vbCrLf
				End If
			Next
			my_room_item.ToolTipText = MyToolTip
			my_room_item.ImageKey = sImageKey '设置图标
			' The group is matched by floor value against the group Name set when the groups were
			' built.
			my_room_item.Group = rowRoom.Item("楼层")
			my_room_item.Name = rowRoom.Item("房间ID")
			if rowRoom.Item("房屋别名") = "" then
				my_room_item.Text = rowRoom.Item("房屋名称")
			Else
				my_room_item.Text =  rowRoom.Item("房屋名称") & "[ " & rowRoom.Item("房屋别名") & " ]"
			End If

			' The detail columns are filled only for the tile and list views; the large icon view
			' shows only the text.
			If objBtnstyle.Text = "平铺" Or objBtnstyle.Text = "列表" then

				my_room_item.Item("房屋面积") = rowRoom.Item("房屋类型") & " | " & rowRoom.Item("房屋面积") & " ㎡"
				IF rowRoom.Item("是否出租") = True then
					my_room_item.Item("住户信息") = rowRoom.Item("住户名称") & " | " & rowRoom.Item("性别") & " | " & rowRoom.Item("联系电话")
					my_room_item.Item("入住日期") = rowRoom.Item("入住日期") & "入住"
				Elseif rowRoom.Item("是否预订") = True then
					my_room_item.Item("住户信息") = rowRoom.Item("住户名称") & " | " & rowRoom.Item("联系电话")
					' For a booked room, the booking date comes from a RentManagement row in 预订 or
					' 延期 status. If there is no such row, the date column stays blank.
					Dim drfind as Foxtable.DataRow=Foxtable.OO_00oOO.DataTables("RentManagement").Find("roomID = " & rowRoom.Item("房间ID") & " and (ContractStatus = '预订' or ContractStatus = '延期')")
					If drfind IsNot Nothing Then
						my_room_item.Item("入住日期") =  drfind.Item("bookDate") & " 预订"
					End If
				Else
					' For a vacant room, sorting on outDate DESC puts the latest checkout first.
					' Vacancy counts from that outDate, or from the room's addDate when there is
					' no rent row or outDate is null.
					Dim my_rent_dr As Foxtable.DataRow = Foxtable.OO_00oOO.DataTables("RentManagement").Find("roomID = " & rowRoom.Item("房间ID"),"outDate DESC")
					Dim my_room_dr As Foxtable.DataRow = Foxtable.OO_00oOO.DataTables("fangwuTable").Find("ID = " & rowRoom.Item("房间ID"))
					If my_rent_dr is Nothing then
						dtFrom = my_room_dr.Item("addDate")
					Else
						If my_rent_dr.IsNull("outDate") then ' 如果 退房日期为空 则取加入时间
							dtFrom = my_room_dr.Item("addDate")
						Else '如果 退房日期不为空 则取退房日期
							dtFrom = my_rent_dr.Item("outDate")
						End If
					End If
					dtToday = DateTime.Today
					Dim mn_day as TimeSpan = dtToday - dtFrom
					' Days counts whole days from dtFrom to today at midnight. For example, an
					' outDate ten days ago gives "空置了10天".
					my_room_item.Item("入住日期") = "空置了" & mn_day.Days & "天"
				End If
			End If
			' The Tag keeps the source DataRow with the list item.
			my_room_item.Tag = rowRoom.DataRow
		Next
		lvwRooms.ResumeRedraw() '搞定！
	End Sub

	Public Sub ATqmWR05PAl7nv0ee(ByVal e as Foxtable.ControlEventArgs) '按钮
		' 待处理 means no handling type has been chosen. The status written later is the first two
		' characters of the button text, so the text needs at least two characters.
		If e.Sender.Text = "待处理" Then
			System.Windows.Forms.MessageBox.Show("请选择处理类型" ,"提示")
		Else
			Dim dr As DialogResult
			dr = MessageBox.Show("您确认处理吗?", "提示",MessageBoxButtons.YesNo, MessageBoxIcon.Question)
			If dr = DialogResult.Yes Then
				' Only the 门匙管理 rows whose ID equals the current row of 门匙管理_Table1 are changed.
				' The 门匙管理 form's btn_sx button is then clicked before this form closes.
				Foxtable.OO_00oOO.DataTables("门匙管理").ReplaceFor("门匙状态", e.Sender.Text.SubString(0,2), "ID = " & Foxtable.OO_00oOO.Tables("门匙管理_Table1").Current("ID"))
				Dim my_Btn_shx As Foxtable.WinForm.Button = Foxtable.OO_00oOO.Forms("门匙管理").Controls("btn_sx")
				my_Btn_shx.PerformClick()
				e.Form.Close()
			End If
		End If
	End Sub

	Public Sub AxPoe4LfMWSvbE4Ml(ByVal e as Foxtable.ControlEventArgs) '按钮
		' Deletion needs a current row in 设备参数 and a Yes answer.
		If Not Foxtable.OO_00oOO.Tables("设备参数").Current Is Nothing Then
			Dim dlg As DialogResult
			dlg = MessageBox.Show("您确认删除该费用吗?", "提示",MessageBoxButtons.YesNo, MessageBoxIcon.Question)
			If dlg = DialogResult.Yes Then
				Foxtable.OO_00oOO.Tables("设备参数").Current.Delete()
			End If
		Else
			System.Windows.Forms.MessageBox.Show("请选择要删除的费用!","提示")
		End If
	End Sub

	Public Sub AA3T8ramm2Q0Yosdz(ByVal e as Foxtable.FormEventArgs) '加载
		Dim my_df As Foxtable.DataTable = Foxtable.OO_00oOO.DataTables("Login")
		Dim comboxList As Foxtable.WinForm.ComboBox=e.Form.Controls("ComboBox1")  ' combo控件
		' The combo lists every 用户名称 in Login, and the preset value comes from the GetConfigInfo
		' function with "UserName".
		comboxList.ComboList = my_df.GetComboListString("用户名称", "", "")
		comboxList.Value = Foxtable.OO_00oOO.Functions.Execute("GetConfigInfo", "UserName", "")
	End Sub

	Public Sub ATJ1BbMwJTzA7GY9c(ByVal e as Foxtable.ControlEventArgs) '检查选中状态时
		' The checkbox state is written straight into the moren field of the parameter row named
		' 快速入门, so that row must exist.
		Foxtable.OO_00oOO.DataTables("parameter").Find("paraName = '快速入门'").Item("moren") = e.Sender.Checked
	End Sub

	Public Sub ALiwNDZzfCEQ9n6Oq(ByVal e as Foxtable.ControlEventArgs) '按钮
		Dim roomRow As Foxtable.Row = Foxtable.OO_00oOO.Tables("fangwuTable").Current
		Dim rentTable As Foxtable.Table = Foxtable.OO_00oOO.Tables("RentManagement")
		Dim chkCheckoutMode As Foxtable.WinForm.CheckBox = e.Form.Controls("退房方式")
		' Normal checkout is blocked by uncollected fees, fees not yet entered, or a deposit not
		' returned. Abnormal checkout skips all three checks.
		if chkCheckoutMode.Checked = true then '正常退房
			If  roomRow.Item("chargeState") = True then
				System.Windows.Forms.MessageBox.Show("您还有费用未收取","提示")
				exit Sub
			End If
			If  roomRow.Item("IsHouston") = True then
				System.Windows.Forms.MessageBox.Show("您还有费用未进账","提示")
				exit Sub
			End If
			if rentTable.Current.Item("yajin") <> "已退押金" then
				System.Windows.Forms.MessageBox.Show("您还没退还押金 !","提示")
				exit Sub
			end if
		End If
		Dim dr As DialogResult
		Dim confirmText As String
		if chkCheckoutMode.Checked = true then '正常退房
			confirmText = "您确定要退房登记吗?" & vbCrLf & "退房前请确认费用的清算! "
		else
			confirmText = "您正在进行异常退房处理!"
		end if
		dr = MessageBox.Show(confirmText, "提示",MessageBoxButtons.YesNo, MessageBoxIcon.Question)
		If dr = DialogResult.Yes Then
			Dim btnStatusCheck As Foxtable.WinForm.Button
			Dim dtpOutDate As Foxtable.WinForm.DateTimePicker
			' The room is marked as unrented and the customer as moved out. The rent record is
			' then closed and saved, before the customer and room tables are saved.
			roomRow.Item("rentalState") = 0
			' The room row is changed here but saved later by fangwuTable.Save, while the rent row
			' below is saved on its own.
			Foxtable.OO_00oOO.Tables("customerInfo").Current.Item("IsIn") = False


			With rentTable
				.Current.Item("ContractStatus") = "退房"
				' modifyDate and outDate both take the picker value, so the vacancy count shown in
				' the room list starts from this date.
				dtpOutDate = e.Form.Controls("DateTimePicker1")
				.Current.Item("modifyDate") =  dtpOutDate.Value
				.Current.Item("outDate") =  dtpOutDate.Value
				.Current.Save()
			End With
			Foxtable.OO_00oOO.DataTables("customerInfo").Save()
			Foxtable.OO_00oOO.DataTables("fangwuTable").Save()
			' Clicking 日常管理's status-check button refreshes that form after the save.
			btnStatusCheck = Foxtable.OO_00oOO.Forms("日常管理").Controls("Btn_状态检查")
			btnStatusCheck.PerformClick()
			If Foxtable.OO_00oOO.Forms("房间管理").Opened Then
				' When 房间管理 is open, its free-room table is filtered on roomID = 0, and new
				' RentManagement and customerInfo rows are added.
				Foxtable.OO_00oOO.Tables("房间管理_freeTable").Filter = "roomID = 0"
				Foxtable.OO_00oOO.Tables("RentManagement").AddNew()
				Foxtable.OO_00oOO.Tables("customerInfo").AddNew()
			End If
			System.Windows.Forms.MessageBox.Show("退房成功!","提示")

			e.Form.Close() '关闭窗体
		End If

	End Sub

End Module
