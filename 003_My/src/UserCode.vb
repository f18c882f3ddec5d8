Option Compare Text
Imports Foxtable

Public Module UserCode
Sub Click(ByVal e As Foxtable.RowColEventArgs)
' Only clicks in the moren column do anything; each click flips its value, so two clicks restore
' it.
If e.Col.Name="moren" Then
    e.Row("moren")=Not e.Row("moren")
End If
End Sub

Sub DoubleClick(ByVal e As Foxtable.RowColEventArgs)

    ' Double-clicking any cell closes the named form's drop-down box.
    Forms("短信模板").DropDownBox.CloseDropdown()

End Sub

Sub KeyDown(ByVal e As Foxtable.KeyEventArgs)
    ' Enter takes the template like a double-click.
    If e.KeyCode = System.Windows.Forms.Keys.Enter Then
        Forms("短信模板").DropDownBox.CloseDropdown()
    End If
End Sub


End Module
