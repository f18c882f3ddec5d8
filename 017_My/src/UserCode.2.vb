Option Compare Text
Imports System.Drawing
Imports System.Windows.Forms
Imports Foxtable
'**以下为可用于菜单、快捷键和工具栏按钮的事件代码

Public Module UserCode
    Sub ARPKLXShmXypCMBN3(ByVal e As Foxtable.RibbonButtonEventArgs)
        Dim p As New Foxtable.Process
        p.File = "http://www.vendor-site.example"
        p.Start()
    End Sub

    Sub AY6f1nZk4Tn2l6mDL(ByVal e As Foxtable.RibbonButtonEventArgs)
        VisualStyle = Foxtable.VisualStyleEnum.Energy
        ' The style and the Panel1 colour are set together so the top bar matches the theme. The
        ' lookup must return a Panel, or the assignment fails.
        Dim p As Foxtable.WinForm.Panel = Forms("Top").Controls("Panel1")
        p.BackColor = Color.DodgerBlue
    End Sub

    Sub Ax1grCCreICGWtbN4(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("快速入门").Open()
    End Sub

    Sub A0jsund7vzS40pXAs(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.Load()
    End Sub

    Sub AzaD1XDza7T8wkCii(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("客服").Open()
    End Sub

    Sub AHhT7P0giUk79MRX6(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("关于").Open()
    End Sub

    Sub AkasPQVIWXktKoxoJ(ByVal e As Foxtable.RibbonButtonEventArgs)
        ' Only a False result shows the up-to-date message; a True result adds nothing here.
        If Syscmd.Project.Update(False, True) = False Then
            MessageBox.Show("您当前使用的已是最新版本", "提示")
        End If
    End Sub

    Sub AlDEvh9MZCjQYaNKU(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("系统设置").Open()
    End Sub

    Sub AntWHluNSPJy0pJx3(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("客服").Open()
    End Sub

    Sub AJ165lnEwMpKybTL1(ByVal e As Foxtable.RibbonButtonEventArgs)
        VisualStyle = Foxtable.VisualStyleEnum.Origin
        ' As with the other themes, the top bar colour is reset alongside the style.
        Dim p As Foxtable.WinForm.Panel = Forms("Top").Controls("Panel1")
        p.BackColor = Color.DimGray
    End Sub

    Sub Ae3jDO5qQ6KcH1OpH(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("初始化系统").Open()
    End Sub

    Sub ArsuCXm0yZTXNprQT(ByVal e As Foxtable.RibbonButtonEventArgs)
        Dim p As New Foxtable.Process
        p.File = "tencent://message/?uin= 10000001"
        p.Start()
    End Sub

    Sub AzzyAsD7iXW23jsOW(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("注册信息").Open()
    End Sub

    Sub AZGcjVEbiaSWxUt1S(ByVal e As Foxtable.RibbonButtonEventArgs)
        Dim r As DialogResult = MessageBox.Show("您确定退出系统吗?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        ' Any answer other than Yes leaves the application running.
        If r = System.Windows.Forms.DialogResult.Yes Then
            Syscmd.Project.Exit(True)
        End If
    End Sub

    Sub AwvodpgoV4krYNgbv(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("锁屏管理").Open()
    End Sub

    Sub AG5Ky5hBSNXTb8pFD(ByVal e As Foxtable.RibbonSplitButtonEventArgs)

        ' Only the style changes here, so Panel1 keeps whatever colour the last theme button gave
        ' it.
        VisualStyle = Foxtable.VisualStyleEnum.Office2010Gray


    End Sub

    Sub A2Nqe2KbtK4lXuehh(ByVal e As Foxtable.RibbonButtonEventArgs)
        VisualStyle = Foxtable.VisualStyleEnum.Office2007Blue
        ' As with the other themes, the top bar colour is reset alongside the style.
        Dim p As Foxtable.WinForm.Panel = Forms("Top").Controls("Panel1")
        p.BackColor = Color.DeepSkyBlue


    End Sub

    Sub AfcXOk4JJ13Gl7gKW(ByVal e As Foxtable.RibbonButtonEventArgs)
        Dim p As New Foxtable.Process
        p.File = "http://www.vendor-site.example/help.html"
        p.Start()
    End Sub

    Sub As0AQRnH8kVEhub2w(ByVal e As Foxtable.RibbonButtonEventArgs)
        Foxtable.Syscmd.Project.Load()
    End Sub
End Module
