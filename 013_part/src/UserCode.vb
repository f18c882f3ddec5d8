' Handles grid events: cells get a wheat background, or light yellow when the text is "无", and
' double-clicks run the form's "定位" button.
Option Compare Text
Imports Foxtable


Public Module UserCode

    Public Sub DrawCell(ByVal e As Foxtable.DrawCellEventArgs)
        e.Graphics.FillRectangle(Brushes.Wheat, e.X, e.Y, e.Width - 1, e.Height - 1)

        If e.Text = "无" Then
            ' Drawn over the wheat fill, so it replaces it.
            e.Graphics.FillRectangle(Brushes.LightYellow, e.X, e.Y, e.Width - 1, e.Height - 1)

        End If

    End Sub


	Public Sub DoubleClick(ByVal e As Foxtable.RowColEventArgs)
		' The form must contain a button named "定位".
		Dim btn = CType(e.Form.Controls("定位"), Foxtable.WinForm.Button)
		btn.PerformClick()

	End Sub


	Public Sub BeforeShowContextMenu(ByVal e As Foxtable.BeforeShowContextMenuEventArgs)
		' Suppresses the context menu.
		e.Cancel = true

	End Sub


	Public Sub MouseEnterCell(ByVal e As Foxtable.RowColEventArgs)
		' Moves the selection to whichever cell the pointer enters.
		e.Table.Select(e.Row.Index, e.col.index)

	End Sub


End Module
