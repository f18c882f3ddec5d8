Option Compare Text
Imports Foxtable

Public Module UserCode

'1.此文件用于放置在未注册的系统事件代码
'2.系统事件由软件自动调用

Sub BeforeConnectOuterDataSource(ByVal e As Foxtable.BeforeConnectOuterDataSourceEventArgs)
        Dim pp As String = e.ProjectPath & "Source\Data\"

        If e.Name = "lorvedexData" Then
             Dim cn As String =pp & "Cstr.txt" 
             Dim Ok As Boolean =True            
            If FileSys.FileExists(cn) Then            
             Dim S As String =Filesys.Readalltext(cn,System.Text.Encoding.Default)
            
             S=DecryptText(S,"KEY_PLACEHOLDER_1","KEY_PLACEHOLDER_2")         
       
             Dim [Cstr]() As String =S.Split("|")
            
             ' The connection string is the third "|"-separated field, so a file with fewer than
             ' three fields throws here.
             S=[Cstr](2)
           
             
             If Connections.TryConnect(S,"")  Then '调用TryConnect并不会弹出Access密码窗口
                 e.ConnectionString="" & S & ""                 
             Else
                 e.EditConnectionString()
                 Ok =False
             End If              
            Else
                Ok =False  
            End If
            
            ' Falls back to the bundled lorvedexData.mdb when Cstr.txt is missing or its string
            ' fails TryConnect; the user edits the string only if the fallback also fails.
            If not Ok   Then       
                Dim Str
                    Str="Provider=Microsoft.Jet.OLEDB.4.0;Data Source= " & pp & "lorvedexData.mdb;Persist Security Info=True;Jet OLEDB:Database Password=DB_PASSWORD_PLACEHOLDER"
                                   
                If Connections.TryConnect(Str,"")Then '调用TryConnect并不会弹出Access密码窗口
                    
                       e.ConnectionString=Str
                Else
                    e.EditConnectionString()
                End If                            
            end if 
        ElseIf e.Name="settings" Then
            e.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & pp & "settings.mdb;Persist Security Info=True;Jet OLEDB:Database Password=DB_PASSWORD_PLACEHOLDER"            
        End If
End Sub
Sub BeforeLoadInnerTable(ByVal e As Foxtable.BeforeLoadInnerTableEventArgs)
Dim TableName as String
TableName=e.DataTableName
Select Case true
case TableName="全国行政区"
e.Filter ="[_Identify] Is Null"
End Select

End Sub
''' <summary>
''' Enables the shared handlers only for tables that exist when this runs.
''' </summary>
Sub SetGlobalHandlers()
	Dim dt As Foxtable.DataTable
    For Each dt In OO_00oOO.DataTables
		dt.GlobalHandler.DataRowAdding = true
		dt.GlobalHandler.DataRowAdded = true
		dt.GlobalHandler.BeforeAddDataRow = true
		dt.GlobalHandler.BeforeSaveDataRow = true
		dt.GlobalHandler.BeforeShowContextMenu = true
		dt.GlobalHandler.MouseEnterCell = true
		dt.GlobalHandler.BeforeLoad = true
		dt.GlobalHandler.DataColChanging = true
	Next
End Sub

Sub SystemIdle()
	Dim ldr As Foxtable.DataRow = OO_00oOO.DataTables("用户行为记录").Find("行为名称 = '锁屏时间'")
	If ldr Is Nothing Then
		Exit Sub
	End If
	' Locks only when the threshold is nonzero, the screen is not already locked, and idle ticks
	' have reached the threshold.
	If ldr("行为属性") = 0 OrElse ldr("属性二") = "是" OrElse OO_00oOO.LastInputTickCount < ldr("行为属性") Then
	Else
		Dim f As Foxtable.WinForm.Form
		For Each f In OO_00oOO.Forms
			If f.Opened Then
				f.Close()
			End If
		Next

		OO_00oOO.MainTable = OO_00oOO.Tables("用户行为记录")
		' Marking the row locked makes later idle calls stop at the check above.
		ldr("属性二") = "是"
		OO_00oOO.Forms("Top").Close()
		OO_00oOO.ConfigBar.Items("帮助").Enabled = False '禁用菜单，保证只能驱动锁屏事件隐藏窗口，不会再弹出新的窗口
		OO_00oOO.ConfigBar.Items("锁屏").Enabled = False '禁用锁屏命令，保证只能驱动锁屏事件隐藏窗口，不会再弹出新的窗口
		OO_00oOO.ConfigBar.Items("系统").Enabled = False '禁用系统命令，保证只能驱动锁屏事件隐藏窗口，不会再弹出新的窗口

		OO_00oOO.Forms("锁屏界面").Open
	End If
End Sub

Sub DataColChanged(ByVal e As DataColEventArgs)
End Sub

Sub BeforeAddDataRow(ByVal e As DataRowEventArgs)
End Sub

Sub DataRowAdded(ByVal e As DataRowEventArgs)
	' The row is saved before _identify is copied into ID; tables without an ID column are only
	' saved.
	e.DataTable.Save()
	If e.DataTable.DataCols.Contains("ID") Then
		e.DataRow("ID") = e.DataRow("_identify")
	End If
End Sub

Sub BeforeShowContextMenu(ByVal e As BeforeShowContextMenuEventArgs)
	'屏蔽下拉菜单
	e.Cancel = True
End Sub
End Module
