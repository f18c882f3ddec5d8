' Handles events for the grid named after its form plus "_chaobiaoTable", keyed to the "抄表状态"
' combo box. DrawCell colours cells to show which ones can be edited, and Click and PrepareEdit
' decide whether an edit starts. AfterEdit spreads the first row's date to the other rows.
' DataColChanging recomputes usage from a new reading and rejects a date earlier than the check-in
' date of the current RentManagement row. Option Compare Text makes every string "=" here,
' including the combo value checks, case-insensitive.
Option Compare Text

Imports Foxtable

Public Module UserCode

    '该方法在自定义格被绘制时被调用
    Sub DrawCell(ByVal e As Foxtable.DrawCellEventArgs)
        Select Case e.Table.Name
            ' The table name must match the form's own name plus the suffix, so other grids using
            ' this handler get no custom painting.
            Case e.Form.Name + "_chaobiaoTable"
                Dim stateCombo As Foxtable.WinForm.ComboBox = e.Form.Controls("抄表状态")
                Select Case e.Col.Name
                    '读数格
                    Case "dushu"
                        '当读数为空，则绘制浅绿色
                        If e.Text = "" Then
                            ' The width and height are reduced by 2 so the grid lines stay visible
                            ' around the fill.
                            e.Graphics.FillRectangle(Brushes.LimeGreen, e.X, e.Y, e.Width - 2, e.Height - 2)
                        Else
                            e.Graphics.FillRectangle(Brushes.Azure, e.X, e.Y, e.Width - 2, e.Height - 2)
                        End If
                        '如果已经抄表，则绘制小麦色
                        If stateCombo.Value = "本月已抄表" Then
                            ' This paints over the fill above, so after reading an empty cell no
                            ' longer shows green.
                            e.Graphics.FillRectangle(Brushes.Wheat, e.X, e.Y, e.Width - 2, e.Height - 2)
                        End If
                    ' These are the columns PrepareEdit always cancels, so wheat marks them as
                    ' read-only.
                    Case "roomName", "ybName", "preDushu", "yongliang"
                        e.Graphics.FillRectangle(Brushes.Wheat, e.X, e.Y, e.Width - 2, e.Height - 2)
                    Case "gl"
                        e.Graphics.FillRectangle(Brushes.LimeGreen, e.X, e.Y, e.Width - 2, e.Height - 2)
                    Case "riqi"
                        ' Only row 0 shows its date as editable, because AfterEdit copies that
                        ' row's date to the rest.
                        If e.Row.Index = 0 And stateCombo.Value = "本月未抄表" Then
                            e.Graphics.FillRectangle(Brushes.LimeGreen, e.X, e.Y, e.Width - 2, e.Height - 2)
                        Else
                            e.Graphics.FillRectangle(Brushes.Wheat, e.X, e.Y, e.Width - 2, e.Height - 2)
                        End If
                End Select
        End Select
    End Sub

    '该方法在单元格上点击时被调用
    Sub Click(ByVal e As Foxtable.RowColEventArgs)
        Select Case e.Col.Name
            Case "dushu"
                Dim stateCombo As Foxtable.WinForm.ComboBox = e.Form.Controls("抄表状态")
                If stateCombo.SelectedValue = "本月未抄表" Then
                    ' This opens the editor on a single click, but PrepareEdit can still cancel
                    ' it.
                    e.Table.StartEditing()
                End If
        End Select
    End Sub

    '该方法在显示右键菜单时被调用
    Sub BeforeShowContextMenu(ByVal e As Foxtable.BeforeShowContextMenuEventArgs)
        ' Every context menu is suppressed.
        e.Cancel = True
    End Sub

    '该方法在单元格进入编辑状态前被调用
    Sub PrepareEdit(ByVal e As Foxtable.RowColEventArgs)
        Select Case e.Table.Name
            Case e.Form.Name + "_chaobiaoTable"
                Dim stateCombo As Foxtable.WinForm.ComboBox = e.Form.Controls("抄表状态")
                Select Case e.Col.Name
                    Case "roomName", "ybName", "preDushu", "yongliang"
                        e.Cancel = True
                    Case "dushu", "riqi"
                        If stateCombo.Value = "本月已抄表" Then
                            e.Cancel = True
                        End If
                End Select
        End Select
    End Sub

    '该方法在单元格编辑完成时被调用
    Sub AfterEdit(ByVal e As Foxtable.RowColEventArgs)
        Select Case e.Table.Name
            Case e.Form.Name + "_chaobiaoTable"
                ' Only the first row's date is copied, to every other row (each row is one fee
                ' setting, freeID), the room's other meters too.
                If e.Col.Name = "riqi" And e.Row.Index = 0 Then
                    '如果修改的是抄表表的第一行日期，则直接更改抄表表本次抄表的其他日期（整整换行了，用直接赋值法，用代码效率太低）
                    e.Table.DataTable.ReplaceFor("riqi", e.Row("riqi"), "freeID <> " & e.Row("freeID"))
                End If
        End Select
    End Sub

    '该方法在即将更改单元格数据时被调用
    Sub DataColChanging(ByVal e As Foxtable.DataColEventArgs)
        Select Case e.DataCol.Name
            Case "dushu"
                ' The value is computed from NewValue because the cell still holds the old
                ' reading. For example, 150 with preDushu 120 gives yongliang 30.
                e.DataRow("yongliang") = e.NewValue - e.DataRow("preDushu")
            Case "riqi"
                Dim wantedRow As Foxtable.Row = Tables("RentManagement").Current
                ' AndAlso skips the check when no rental row is current. Cancelling keeps the
                ' previous date.
                If Not wantedRow Is Nothing AndAlso wantedRow("CheckInDate") > e.NewValue Then
                    MessageBox.Show("该客户的入住日期是 : " & wantedRow("CheckInDate") & vbCrLf & "抄表日期不可以小于入住日期!", "提示")
                    e.Cancel = True
                End If
        End Select
    End Sub

End Module
