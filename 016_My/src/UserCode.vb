' When a 当前用户 value changes, sets 当前用户 to False on every row whose 用户名称 differs from the Login
' form's ComboBox1 selection.
Option Compare Text

Imports Foxtable

Public Module UserCode

    Public Sub DataColChanged(ByVal e As Foxtable.DataColEventArgs)

        If e.DataCol.Name = "当前用户" Then
            Dim cb As Foxtable.WinForm.ComboBox = Forms("Login").Controls("ComboBox1")
            ' Doubling single quotes keeps a name with an apostrophe inside the filter's quoted
            ' literal.
            e.DataTable.ReplaceFor("当前用户", False, "用户名称 <> '" & Replace(CStr(cb.Value), "'", "''") & "'")
        End If

    End Sub

End Module
