' Handles events raised by the host: it picks connection strings for the lorvedexData and settings
' sources under the project's Source\Data folder, filters one table on load, turns on global
' handlers for each table in OO_00oOO.DataTables, locks the screen after idle time, copies
' _identify into ID for new rows, cancels context menus and saves on close. The 锁屏时间 row of 用户行为记录
' is shared state: SystemIdle reads its threshold and sets 属性二 to 是, so later idle calls exit
' early while it stays 是.
Option Compare Text
Imports Foxtable

Partial Public Module UserCode

'1.此文件用于放置在未注册的系统事件代码
'2.系统事件由软件自动调用

Sub BeforeConnectOuterDataSource(ByVal e As Foxtable.BeforeConnectOuterDataSourceEventArgs)
        ' pp ends with a backslash, so file names are appended directly.
        Dim pp As String = e.ProjectPath & "Source\Data\"

        ' Option Compare Text makes this comparison ignore case.
        If e.Name = "lorvedexData" Then
             Dim cn As String =pp & "Cstr.txt" 
             Dim Ok As Boolean =True            
            If FileSys.FileExists(cn) Then            
             Dim S As String =Filesys.Readalltext(cn,System.Text.Encoding.Default)
            
             S=DecryptText(S,"KEY_PLACEHOLDER_1","KEY_PLACEHOLDER_2")         
       
             ' The decrypted text is read as fields separated by |.
             Dim [Cstr]() As String =S.Split("|")
            
             ' Only the third field is used as the connection string; text with fewer than two
             ' separators has no index 2 and throws here.
             S=[Cstr](2)
           
             
             If Connections.TryConnect(S,"")  Then '调用TryConnect并不会弹出Access密码窗口
                 e.ConnectionString="" & S & ""                 
             Else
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
                    ' Reached only when both the stored string and the bundled file fail, so the
                    ' user is asked to supply one.
                    e.EditConnectionString()
                End If                            
            end if 
        ElseIf e.Name="settings" Then
            ' The settings source is assigned without a TryConnect check.
            e.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & pp & "settings.mdb;Persist Security Info=True;Jet OLEDB:Database Password=DB_PASSWORD_PLACEHOLDER"            
        End If
End Sub
Sub BeforeLoadInnerTable(ByVal e As Foxtable.BeforeLoadInnerTableEventArgs)
Dim TableName as String
TableName=e.DataTableName
' Select Case True runs the first Case whose expression is True; only 全国行政区 is filtered, loading
' rows whose _Identify is null.
Select Case true
case TableName="全国行政区"
e.Filter ="[_Identify] Is Null"
End Select

End Sub
''' <summary>
''' Each flag set here lets the matching global event run for that table.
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

    Public Sub SystemIdle()
        Dim Dr As DataRow = DataTables("用户行为记录").Find("行为名称 = '锁屏时间'", "", 0)
        If Dr Is Nothing Then Exit Sub
        ' A threshold of 0 turns locking off; 属性二 = 是 means the screen is already locked.
        If Dr("行为属性") = 0 OrElse Dr("属性二") = "是" Then Exit Sub

        ' With 行为属性 = 600, the lock runs once LastInputTickCount reaches 600.
        If LastInputTickCount >= Dr("行为属性") Then
            For Each v As WinForm.Form In Forms
                If v.Opened Then
                    v.Close()
                End If
            Next
            MainTable = Tables("用户行为记录")
            Dr("属性二") = "是"
            Forms("Top").Close()
            ConfigBar.Items("今日统计").Enabled = False
            ConfigBar.Items("帮助").Enabled = False
            ConfigBar.Items("锁屏").Enabled = False
            ConfigBar.Items("系统").Enabled = False
            Forms("锁屏界面").Open(Integer.MaxValue, Integer.MaxValue)
        End If

    End Sub

Sub DataColChanged(ByVal e As DataColEventArgs)
End Sub

Sub BeforeAddDataRow(ByVal e As DataRowEventArgs)
End Sub

Sub DataRowAdded(ByVal e As DataRowEventArgs)
	' The row is saved, then _identify is copied into ID and saved too; tables without an ID column
	' are only saved.
	e.DataTable.Save()
	If e.DataTable.DataCols.Contains("ID") Then
		e.DataRow("ID") = e.DataRow("_identify")
		e.DataRow.Save()
	End If
End Sub

Sub BeforeShowContextMenu(ByVal e As BeforeShowContextMenuEventArgs)
	'屏蔽下拉菜单
	e.Cancel = True
End Sub

    Public Sub AieGhNsjLOIn8syTi(ByVal e As Foxtable.BeforeConnectOuterDataSourceEventArgs)

    End Sub


    Public Sub ArkrqvKqaMjdLM6mc(ByVal e As Foxtable.BeforeLoadOuterTableEventArgs)

    End Sub


    Public Sub BeforeCloseProject(ByVal e As BeforeCloseProjectEventArgs)
        ' The project is saved each time it closes.
        Syscmd.Project.Save()
    End Sub

    Public Sub Timer_检查加密狗()
    End Sub


End Module
