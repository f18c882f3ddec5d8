Option Compare Text
Imports Foxtable


Public Module UserCode

    Public Sub AieGhNsjLOIn8syTi(ByVal e As Foxtable.BeforeConnectOuterDataSourceEventArgs)

    End Sub


    Public Sub ArkrqvKqaMjdLM6mc(ByVal e As Foxtable.BeforeLoadOuterTableEventArgs)

    End Sub


    Public Sub SystemIdle()
        Dim Dr As DataRow = DataTables("用户行为记录").Find("行为名称 = '锁屏时间'", "", 0)
        If Dr Is Nothing Then Exit Sub
        ' A threshold of 0 turns locking off, and 属性二 "是" marks the screen as already locked, so
        ' repeated idle calls exit here.
        If Dr("行为属性") = 0 OrElse Dr("属性二") = "是" Then Exit Sub

        If LastInputTickCount >= Dr("行为属性") Then
            For Each v As WinForm.Form In Forms
                If v.Opened Then
                    v.Close()
                End If
            Next
            MainTable = Tables("用户行为记录")
            ' Set before the lock window opens, so later idle checks stop at the guard above.
            Dr("属性二") = "是"
            Forms("Top").Close()
            ConfigBar.Items("今日统计").Enabled = False
            ConfigBar.Items("帮助").Enabled = False
            ConfigBar.Items("锁屏").Enabled = False
            ConfigBar.Items("系统").Enabled = False
            Forms("锁屏界面").Open(Integer.MaxValue, Integer.MaxValue)
        End If

    End Sub

    Public Sub BeforeCloseProject(ByVal e As BeforeCloseProjectEventArgs)
        Syscmd.Project.Save()
    End Sub

    Public Sub Timer_检查加密狗()
    End Sub


End Module
