' Handles grid events for the paraValue column: a double-click there is cancelled, and a click
' sets that column's drop-down choices from the row's paraName.
Option Compare Text
Imports Foxtable

Public Module UserCode

    Public Sub DoubleClick(ByVal e As RowColEventArgs)
        If (e.Col.Name = "paraValue") Then
            ' Cancelling stops the default double-click handling for this column only.
            e.Cancel = True
        End If
    End Sub

    Public Sub Click(ByVal e As RowColEventArgs)
        If (e.Col.Name = "paraValue") Then
            Dim pn As Object = e.Row("paraName")
            ' pn is an Object, so these comparisons run late-bound, and Option Compare Text makes
            ' them case-insensitive.
            If (pn = "小数处理") Then
                e.Col.ComboList = "正常计算|四舍五入|小数抹零|小数进位"
            ElseIf (pn = "保留小数位数") Then
                e.Col.ComboList = "2 位|1 位|0 位|不处理"
            ElseIf (pn = "默认收费方式") Then
                e.Col.ComboList = "现金|转账|微信|支付宝"
            Else
                ' Any other parameter name still replaces the list set for the previous row.
                e.Col.ComboList = "..."
            End If
        End If
    End Sub
End Module
