' Reacts to a cell click: name and area cells open for editing only when the Pigai list box
' selects the matching field, while housing type cells get their dropdown choices from
' GetConfigInfo. Option Compare Text makes these string tests case-insensitive.
Option Compare Text
Imports Foxtable
Imports Foxtable.Util
Imports System

Public Module UserCode
    Public Sub Click(ByVal e As Foxtable.RowColEventArgs)
        '请不要修改或删除本行代码 Please don't modify or delete this line
        Dim Pigai As Foxtable.WinForm.ListBox = CType(e.Form.Controls("Pigai"), Foxtable.WinForm.ListBox)
        Select Case e.Col.Name
            Case "fwName"
                If Pigai.Value = "房间名字" Then
                    e.Table.StartEditing()
                End If
            Case "fwArea"
                If Pigai.Value = "房间面积" Then
                    e.Table.StartEditing()
                End If
            Case "housingType"
                ' The choices are rebuilt on every click on this column, with a pipe-separated
                ' list of types passed to GetConfigInfo.
                e.Col.ComboList = Functions.Execute("GetConfigInfo", "房屋类型", "单间|一房一厅|两房一厅|三房一厅|三房两厅|铺面|摊位|车位|办公室|仓库|工厂|广告位")
        End Select
    End Sub

End Module
