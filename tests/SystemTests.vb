Imports System.Drawing

''' <summary>The main menu, Top, login, the idle lock and registration, driven from the menu.</summary>
Public Class SystemTests

    ''' <summary>
    ''' Finds a menu item on the config bar by its text and fires its click, as a user would.
    ''' </summary>
    Private Shared Sub Click(item As String)
        OO_00oOO.ConfigBar.Items(item).PerformClick()
    End Sub

    ''' <summary>
    ''' Looks a control up by name on a named form and returns it as Object, so each test can reach
    ''' the control's members late-bound.
    ''' </summary>
    Private Shared Function Control(form As String, name As String) As Object
        Return OO_00oOO.Forms(form).Controls(name)
    End Function

    <Fact>
    Public Sub MenuItemsOpenTheirForms()
        Run(Sub()
                OpenProject()
                ' Each pair is a menu item and the form it should open. Several items share a
                ' form, and the user-switch item opens Login. Each form is closed again before the
                ' next click.
                Dim opens As String(,) = {{"系统设置", "系统设置"}, {"客服", "客服"}, {"联系客服", "客服"}, {"关于", "关于"},
                    {"注册信息", "注册信息"}, {"锁屏管理", "锁屏管理"}, {"备份管理", "备份管理"}, {"恢复备份", "恢复备份"},
                    {"初始化系统", "初始化系统"}, {"切换用户", "Login"}}
                For i As Integer = 0 To opens.GetLength(0) - 1
                    Click(opens(i, 0))
                    ' The item text is the assertion message, so a failure names the menu item
                    ' that did not open its form.
                    Assert.True(OO_00oOO.Forms(opens(i, 1)).Opened, opens(i, 0))
                    OO_00oOO.Forms(opens(i, 1)).Close()
                Next
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub ThemeItemsSetTheStyleAndTopsPanelColour()
        Run(Sub()
                OpenProject()
                ' Each theme item also sets the Top panel's colour. Blue gives DodgerBlue. The
                ' style picker changes the style but keeps the colour. Grey gives DimGray, and the
                ' default item resets the style to 0 with DeepSkyBlue.
                Click("蓝色风格")
                Assert.Equal(VisualStyleEnum.Energy, OO_00oOO.VisualStyle)
                Assert.Equal(Color.DodgerBlue, Control("Top", "Panel1").BackColor)
                Click("风格选择")
                Assert.Equal(VisualStyleEnum.Office2010Gray, OO_00oOO.VisualStyle)
                Assert.Equal(Color.DodgerBlue, Control("Top", "Panel1").BackColor)
                Click("灰色风格")
                Assert.Equal(Color.DimGray, Control("Top", "Panel1").BackColor)
                Click("默认")
                Assert.Equal(CType(0, VisualStyleEnum), OO_00oOO.VisualStyle)
                Assert.Equal(Color.DeepSkyBlue, Control("Top", "Panel1").BackColor)
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub LinkUpdateReloadAndExitItems()
        Run(Sub()
                OpenProject()
                ' The list is cleared first, so it holds only the three links the next clicks
                ' start, in click order.
                Process.Started.Clear()
                Click("官网")
                Click("帮助文档")
                Click("QQ客服")
                Assert.Equal({"http://www.vendor.example", "http://www.vendor.example/help.html", "tencent://message/?uin= 123456789"}, Process.Started)
                ' The update check is expected to report that the version in use is the latest.
                Click("检查更新")
                Assert.Equal("您当前使用的已是最新版本", Messages.Last())

                ' Reload and upgrade each replace the main window. The old one must be disposed
                ' and a new, visible one takes its place.
                For Each item As String In {"重新载入", "升级"}
                    Dim before As Form = Host.MainWindow
                    Click(item)
                    Assert.NotSame(before, Host.MainWindow)
                    Assert.True(before.IsDisposed)
                    Assert.True(Host.MainWindow.Visible)
                Next

                ' The answer is set before the click that asks for it. A No leaves the window
                ' open; a Yes disposes it.
                Answer(DialogResult.No)
                Click("退出")
                Assert.Equal("您确定退出系统吗?", Messages.Last())
                Assert.True(Host.MainWindow.Visible)
                Answer(DialogResult.Yes)
                Click("退出")
                Assert.True(Host.MainWindow.IsDisposed)
            End Sub)
    End Sub

    <Fact>
    Public Sub QuickStartShowsTheEquipmentTableAndStoresItsCheckBox()
        Run(Sub()
                OpenProject()
                ' Quick start is expected to switch the main table to 设备参数. Its checkbox must show
                ' the moren field of the 快速入门 parameter row, and toggling the box must write back
                ' to that field.
                Click("快速入门")
                Assert.Equal("设备参数", OO_00oOO.MainTable.Name)
                Dim box As Object = Control("快速入门", "不再提示")
                Dim row As DataRow = OO_00oOO.DataTables("parameter").Find("paraName = '快速入门'")
                Assert.Equal(row("moren"), box.Checked)
                box.Checked = Not box.Checked
                Assert.Equal(box.Checked, row("moren"))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub LoginListsUsersPreselectsTheStoredOneAndSavesTheCurrentUser()
        Run(Sub()
                OpenProject()
                ' A second user is added and stored as the config's UserName, so the login combo
                ' should list two names and preselect that one.
                Dim users As DataTable = OO_00oOO.DataTables("Login")
                users.AddNew()("用户名称") = "张三"
                users.Save()
                OO_00oOO.Functions.Execute("SetConfigInfo", "UserName", "张三")
                Click("切换用户")
                Dim names As Object = Control("Login", "ComboBox1")
                Assert.Equal(2, names.Items.Count)
                Assert.Equal("张三", names.Value)

                ' Moving the grid to the user fills the name box. Marking that user current and
                ' saving must leave exactly one current user, no pending changes and the same name
                ' in the config.
                Dim grid As Table = OO_00oOO.Tables("Login_Table1")
                grid.Position = grid.FindRow("用户名称 = '张三'")
                Assert.Equal("张三", Control("Login", "txt_用户名").Value)
                grid.Current("当前用户") = True
                Control("Login", "保存").PerformClick()
                Assert.Equal("保存成功!", Messages.Last())
                Assert.False(users.HasChanges)
                Assert.Equal(1, users.Select("当前用户 = True").Count)
                Assert.Equal("张三", users.Find("当前用户 = True")("用户名称"))
                Assert.Equal("张三", OO_00oOO.Functions.Execute("GetConfigInfo", "UserName", ""))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub CtrlClickOnResetSetsTheChosenUsersPasswordTo888()
        Run(Sub()
                OpenProject()
                Click("切换用户")
                ' A plain click on reset, without Ctrl, leaves the stored password untouched.
                Control("Login", "ComboBox1").Value = "admin"
                OO_00oOO.DataTables("Login").Find("用户名称 = 'admin'")("登录密码") = "secret"
                Control("Login", "btn_cz").PerformClick()
                Assert.Equal("secret", OO_00oOO.DataTables("Login").Find("用户名称 = 'admin'")("登录密码"))
                ' With Ctrl held and no user chosen, reset shows no message. With a user chosen,
                ' it sets that user's password to 888. The override is cleared in Finally so later
                ' steps see no modifier key.
                Host.ModifierKeysOverride = Keys.Control
                Try
                    Control("Login", "ComboBox1").Value = Nothing
                    Control("Login", "btn_cz").PerformClick()
                    Assert.Equal(0, Messages.Count)
                    Control("Login", "ComboBox1").Value = "admin"
                    Control("Login", "btn_cz").PerformClick()
                Finally
                    Host.ModifierKeysOverride = Nothing
                End Try
                Assert.Equal("888", OO_00oOO.DataTables("Login").Find("用户名称 = 'admin'")("登录密码"))
                Assert.Equal("登录密码已经重置为:888,请重新登录!", Messages.Last())
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub AnIdleProgramLocksOnlyWithALockTimeSet()
        Run(Sub()
                ' Manual locking is set, so an hour of idle input must not lock. After the wait
                ' the About form is still open and no lock screen has appeared.
                OpenProject()
                Click("锁屏管理")
                Control("锁屏管理", "ComboBox1").Value = "手动锁屏"
                Control("锁屏管理", "确定").PerformClick()
                Click("关于")
                Host.LastInputTick = Environment.TickCount - 3600000
                Wait(1500)
                Assert.True(OO_00oOO.Forms("关于").Opened)
                Assert.False(OO_00oOO.Forms("锁屏界面").Opened)

                Click("锁屏管理")
                ' Choosing one minute stores 60000 ms in the 锁屏时间 row. Input that is 61000 ms old
                ' is one second past the limit, so the lock screen is awaited.
                Control("锁屏管理", "ComboBox1").Value = "1 分钟"
                Control("锁屏管理", "确定").PerformClick()
                Dim setting As DataRow = OO_00oOO.DataTables("用户行为记录").Find("行为名称 = '锁屏时间'")
                Assert.Equal(60000, CInt(setting("行为属性")))
                Host.LastInputTick = Environment.TickCount - 61000
                WaitFor(Function() OO_00oOO.Forms("锁屏界面").Opened)
                ' Locking is expected to close the open form, set 属性二 to 是, disable the four menu
                ' groups and make 用户行为记录 the main table.
                Assert.False(OO_00oOO.Forms("关于").Opened)
                Assert.True(OO_00oOO.Forms("锁屏界面").Opened)
                Assert.Equal("是", setting("属性二"))
                For Each item As String In {"今日统计", "帮助", "锁屏", "系统"}
                    Assert.False(OO_00oOO.ConfigBar.Items(item).Enabled, item)
                Next
                Assert.Equal("用户行为记录", OO_00oOO.MainTable.Name)

                ' Once locked, later idle calls leave newly opened forms alone.
                OO_00oOO.Forms("关于").Open()
                Wait(1500)
                Assert.True(OO_00oOO.Forms("关于").Opened)
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub RegistrationAndVerificationRefuseEveryCode()
        Run(Sub()
                OpenProject()
                Click("注册信息")
                ' An empty registration is refused with a message, and the support form opens.
                Control("注册信息", "注册").PerformClick()
                Assert.Equal("无效的注册码!请联系客服人员为您解决!", Messages.Last())
                Assert.True(OO_00oOO.Forms("客服").Opened)

                ' Filled-in codes are refused as well. The message count stays at 2 across the
                ' last two clicks, so the third click adds no message, and TextBox4 (null read as
                ' empty) stays empty.
                Control("注册信息", "TextBox1").Value = "13800000000"
                Control("注册信息", "TextBox2").Value = "13800000000"
                Control("注册信息", "注册").PerformClick()
                Assert.Equal(2, Messages.Count)
                Control("注册信息", "TextBox2").Value = "ABCD-1234-EFGH"
                Control("注册信息", "注册").PerformClick()
                Assert.Equal(2, Messages.Count)
                Assert.Equal("", CStr(If(Control("注册信息", "TextBox4").Value, "")))

                ' Verification refuses the code with its own message and leaves the registration
                ' form open.
                Control("注册信息", "TextBox1").Value = "ABCD-1234-EFGH"
                Control("注册信息", "验证").PerformClick()
                Assert.Equal("无效的验证码!", Messages.Last())
                Assert.True(OO_00oOO.Forms("注册信息").Opened)
                CloseProject()
            End Sub)
    End Sub
End Class
