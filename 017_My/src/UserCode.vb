' Handlers for ribbon buttons, each ignoring its event arguments and doing one thing: opening a
' named form, launching an address through a process, switching the visual style, reloading or
' updating the project, or exiting after confirmation. Most style handlers also set the back color
' of Panel1 on the Top form right after the style, so that panel is state they share. Option
' Compare Text makes string comparisons in this module ignore case.
Option Compare Text
Imports Microsoft.VisualBasic
Imports System
Imports System.Drawing
Imports System.IO
Imports System.Math
Imports System.Reflection
Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D
Imports Foxtable
Imports Foxtable.Controls
Imports Foxtable.Event
Imports Foxtable.WinForm
Imports Foxtable.Chart.Core
Imports Foxtable.WinForm.DockStyleBonus
Imports Foxtable.Cell
Imports Foxtable.Calendar
Imports Foxtable.Entity
Imports Foxtable.Web
Imports Foxtable.RibbonGroup
Imports Foxtable.Global
Imports Foxtable.Syscmd

Partial Public Module UserCode
#Region "Ribbon事件"

Public Sub ARPKLXShmXypCMBN3(ByVal e As Foxtable.RibbonButtonEventArgs)
    ' The process is given an address instead of a program path, so starting it hands the address
    ' to whatever the system has registered to open it.
    Dim p As New foxtable.Process
    p.File = "http://www.vendor.example"
    p.start()
End Sub

Public Sub AY6f1nZk4Tn2l6mDL(ByVal e As Foxtable.RibbonButtonEventArgs)
    VisualStyle = VisualStyleEnum.Energy
    ' CType throws if Panel1 on the Top form is not a Panel.
    CType(Forms("Top").Controls("Panel1"),Panel).BackColor = Color.DodgerBlue
End Sub

Public Sub Ax1grCCreICGWtbN4(ByVal e As Foxtable.RibbonButtonEventArgs)
    ' MainTable is switched before the form is shown, so this table is already current when the
    ' form appears.
    MainTable = Tables("设备参数")
    Forms("快速入门").Show()
End Sub

Public Sub A0jsund7vzS40pXAs(ByVal e As Foxtable.RibbonButtonEventArgs)
    Foxtable.Syscmd.Project.Load()
End Sub

Public Sub AJKUGTPwiBhUDYktr(ByVal e As Foxtable.RibbonButtonEventArgs)
    Forms("备份管理").Open()
End Sub

Public Sub AzaD1XDza7T8wkCii(ByVal e As Foxtable.RibbonButtonEventArgs)
    Forms("客服").Open()
End Sub

Public Sub AHhT7P0giUk79MRX6(ByVal e As Foxtable.RibbonButtonEventArgs)
    Forms("关于").Open()
End Sub

Public Sub AkasPQVIWXktKoxoJ(ByVal e As Foxtable.RibbonButtonEventArgs)
    ' A False result from Update is treated as meaning no newer version exists, and only then is
    ' the notice shown.
    If Foxtable.Syscmd.Project.Update(False, True) = False Then MessageBox.Show("您当前使用的已是最新版本","提示")
End Sub

Public Sub AlDEvh9MZCjQYaNKU(ByVal e As Foxtable.RibbonButtonEventArgs)
    Forms("系统设置").Open()
End Sub

Public Sub A7rvA8R8sk4GeI0Pf(ByVal e As Foxtable.RibbonButtonEventArgs)
    Forms("Login").Open()
End Sub

Public Sub AntWHluNSPJy0pJx3(ByVal e As Foxtable.RibbonButtonEventArgs)
    Forms("客服").Open()
End Sub

Public Sub AJ165lnEwMpKybTL1(ByVal e As Foxtable.RibbonButtonEventArgs)
    VisualStyle = VisualStyleEnum.Origin
    ' DimGray goes with Origin, DodgerBlue with Energy and DeepSkyBlue with Office2007Blue. A new theme
    ' button should set both values the same way.
    CType(Forms("Top").Controls("Panel1"),Panel).BackColor = Color.DimGray
    
End Sub

Public Sub Ae3jDO5qQ6KcH1OpH(ByVal e As Foxtable.RibbonButtonEventArgs)
    Forms("初始化系统").Open()
End Sub

Public Sub ArsuCXm0yZTXNprQT(ByVal e As Foxtable.RibbonButtonEventArgs)
    Dim p As New foxtable.Process
    ' Same launch pattern as the web buttons, but this custom protocol address only opens if a
    ' handler for its scheme is registered.
    p.File = "tencent://message/?uin= 123456789"
    p.start()
End Sub

Public Sub AzzyAsD7iXW23jsOW(ByVal e As Foxtable.RibbonButtonEventArgs)
    Forms("注册信息").Open()
End Sub

Public Sub AZGcjVEbiaSWxUt1S(ByVal e As Foxtable.RibbonButtonEventArgs)
    Dim result As DialogResult
    result = MessageBox.Show("您确定退出系统吗?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
    ' Any answer other than Yes, including closing the box, leaves the program running.
    If result = DialogResult.Yes Then
        Foxtable.Syscmd.Project.Exit(True)
    End If
End Sub

Public Sub AktACguZW8ywyyIlH(ByVal e As Foxtable.RibbonButtonEventArgs)
    Forms("恢复备份").Open()
End Sub

Public Sub AwvodpgoV4krYNgbv(ByVal e As Foxtable.RibbonButtonEventArgs)
    Forms("锁屏管理").Open()
End Sub

''' <summary>
''' 单击了“风格选择”
''' </summary>
Public Sub AG5Ky5hBSNXTb8pFD(ByVal e As Foxtable.RibbonSplitButtonEventArgs)
    ' Only the style changes here, so Panel1 keeps whatever color the last theme button gave it.
    VisualStyle = VisualStyleEnum.Office2010Gray
End Sub

''' <summary>
''' 单击了“默认”
''' </summary>
Public Sub A2Nqe2KbtK4lXuehh(ByVal e As Foxtable.RibbonButtonEventArgs)
    VisualStyle = VisualStyleEnum.Office2007Blue
    CType(Forms("Top").Controls("Panel1"),Panel).BackColor = Color.DeepSkyBlue
End Sub

''' <summary>
''' 单击了“帮助”
''' </summary>
Public Sub AfcXOk4JJ13Gl7gKW(ByVal e As Foxtable.RibbonButtonEventArgs)
    Dim p As New foxtable.Process
    p.File = "http://www.vendor.example/help.html"
    p.start()
End Sub

''' <summary>
''' 单击了“升级”
''' </summary>
Public Sub As0AQRnH8kVEhub2w(ByVal e As Foxtable.RibbonButtonEventArgs)
    Foxtable.Syscmd.Project.Load()
End Sub


#End Region

End Module
