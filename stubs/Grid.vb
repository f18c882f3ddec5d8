' Stand-in for the host platform, written from the project's calls: the grid tables
' (Foxtable.Table, Row, Col) over a WinForms DataGridView bound to a DataTable's rows.
Imports System.Windows.Forms
Imports SD = System.Data

Namespace Foxtable

    ''' <summary>The grid tables: Add replaces a table of the same name, so each name stands once.</summary>
    Public Class TableCollection
        Inherits NamedCollection(Of Table)

        Friend Sub New()
            MyBase.New("table", Function(t) t.Name)
        End Sub

        ''' <summary>Registers a table; a form's table opened again replaces the one before.</summary>
        Friend Overrides Sub Add(t As Table)
            list.RemoveAll(Named(t.Name))
            MyBase.Add(t)
            t.Registered = True
            If t.DataTable IsNot Nothing Then t.Raise("AfterLoadTableSetting", New TableEventArgs With {.Table = t})
        End Sub

        ''' <summary>A main table shown in a form is found under the form's name for it too (form_control).</summary>
        Friend ReadOnly Aliases As New Dictionary(Of String, Table)(StringComparer.OrdinalIgnoreCase)

        Default Public Shadows ReadOnly Property Item(name As Object) As Table
            Get
                Return If(Aliases.ContainsKey(CStr(name)), Aliases(CStr(name)), MyBase.Item(name))
            End Get
        End Property
    End Class

    Public Class Table
        Public ReadOnly Property Name As String
        Public ReadOnly Property Grid As New C1.Win.C1FlexGrid.C1FlexGrid
        Friend ReadOnly Binding As New BindingSource
        Private dataTableValue As DataTable
        Private ReadOnly definition As XElement
        Private part As String
        Private formName As String
        Private ReadOnly checkedRows As New HashSet(Of SD.DataRow)
        Friend Registered As Boolean

        ''' <summary>
        ''' Nothing in this stub reads ExtendLastCol, AllowResizeColumn, the merge settings,
        ''' ListMode, GrandTotal, TreeVisible, SpillNode, UseVisualStyle, FocusRect or
        ''' EnterKeyActionDown; they are only kept, and only GroupAboveData and SubtotalGroups take
        ''' effect. For example, the last column does not stretch to fill the grid as C1FlexGrid's
        ''' ExtendLastCol makes it do.
        ''' </summary>
        Public Property ExtendLastCol As Boolean
        Public Property AllowResizeColumn As Boolean = True
        Public Property MergeMode As MergeModeEnum
        Public ReadOnly Property MergeCols As New List(Of String)
        Public Property MergeSort As String
        Public Property AllowMerge As Boolean
        Public Property ListMode As Boolean
        Public Property GrandTotal As Boolean
        Public Property TreeVisible As Boolean
        Public Property GroupAboveData As Boolean
        Public Property SpillNode As Boolean
        Public ReadOnly Property SubtotalGroups As New List(Of SubtotalGroup)
        Public Property UseVisualStyle As Boolean
        Public Property FocusRect As Boolean
        Public Property EnterKeyActionDown As Boolean

        ''' <summary>A grid named as a main table or as Form_Control, over a DataTable (or none until DataSource is set).</summary>
        Public Sub New(name As String, dt As DataTable)
            Me.Name = name
            definition = FindDefinition(name)
            part = definition?.@Part
            Grid.AutoGenerateColumns = True
            Grid.AllowUserToAddRows = False
            Grid.DataSource = Binding
            If dt IsNot Nothing Then DataSource = dt
            If part Is Nothing AndAlso dt IsNot Nothing Then part = Host.TablePart(dt.Name)
            AddHandler Binding.CurrentChanged, Sub() If redrawStopped Then currentWaits = True Else Raise("CurrentChanged", New TableEventArgs With {.Table = Me})
            ' The current row stays current while a sort moves it.
            AddHandler Binding.ListChanged, Sub(s, e) If e.ListChangedType = System.ComponentModel.ListChangedType.ItemMoved AndAlso e.OldIndex = Binding.Position Then Binding.Position = e.NewIndex
            AddHandler Grid.CellClick, Sub(s, e) If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then RaiseCell("Click", e.RowIndex, e.ColumnIndex)
            AddHandler Grid.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then RaiseCell("DoubleClick", e.RowIndex, e.ColumnIndex)
            AddHandler Grid.CellBeginEdit, Sub(s, e) e.Cancel = RaiseCell("PrepareEdit", e.RowIndex, e.ColumnIndex).Cancel OrElse ShownRow(e.RowIndex).Locked
            AddHandler Grid.CellEndEdit, Sub(s, e) RaiseCell("AfterEdit", e.RowIndex, e.ColumnIndex)
            AddHandler Grid.KeyDown, Sub(s, e) Raise("KeyDown", New KeyEventArgs With {.Table = Me, .KeyCode = e.KeyCode})
            AddHandler Grid.CellPainting, AddressOf PaintCell
            AddHandler Grid.RowHeaderMouseClick, Sub(s, e) If e.RowIndex >= 0 AndAlso e.RowIndex < Binding.Count Then ToggleCheck(e.RowIndex)
            AddHandler Grid.CellMouseEnter, Sub(s, e) If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then RaiseCell("MouseEnterCell", e.RowIndex, e.ColumnIndex)
            AddHandler Grid.CellMouseLeave, Sub(s, e) If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then RaiseCell("MouseLeaveCell", e.RowIndex, e.ColumnIndex)
            AddHandler Grid.MouseUp, Sub(s, e) If e.Button = MouseButtons.Right Then Raise("BeforeShowContextMenu", New BeforeShowContextMenuEventArgs With {.Table = Me})
            AddHandler Grid.EditingControlShowing, Sub(s, e)
                                                       RemoveHandler e.Control.KeyPress, AddressOf EditKeyPress
                                                       AddHandler e.Control.KeyPress, AddressOf EditKeyPress
                                                   End Sub
            AddHandler Grid.RowPrePaint, Sub(s, e)
                                             Dim args As DrawRowEventArgs = Raise("BeforeDrawRow", New DrawRowEventArgs With {.Table = Me, .Height = Grid.Rows(e.RowIndex).Height})
                                             If args.Height > 0 AndAlso args.Height <> Grid.Rows(e.RowIndex).Height Then Grid.Rows(e.RowIndex).Height = args.Height
                                         End Sub
        End Sub

        Private Sub EditKeyPress(sender As Object, e As KeyPressEventArgs)
            e.Handled = Raise("KeyPressEdit", New KeyPressEditEventArgs With {.Table = Me, .Col = Cols(Grid.CurrentCell.ColumnIndex)}).Cancel
        End Sub

        ''' <summary>The project's definition of this table: a main Table, or a form's Table control.</summary>
        Private Function FindDefinition(name As String) As XElement
            If Host.Definition Is Nothing Then Return Nothing
            For Each t As XElement In Host.Definition.Elements("Table")
                If t.@Name = name Then Return t
            Next
            For Each f As XElement In Host.Definition.Elements("Form")
                For Each c As XElement In f.Descendants("Control")
                    If f.@Name & "_" & c.@Name = name Then formName = f.@Name : Return c
                Next
            Next
            Return Nothing
        End Function

        ''' <summary>Calls the handler that the definition names for the event, or the serving part's handler of that name.</summary>
        Friend Function Raise(Of T)(eventName As String, e As T) As T
            If definition Is Nothing Then Return e
            Dim reference As String = definition.Attribute(eventName)?.Value
            ' Part may name several parts ("006_My 002_part"): the first that has the handler serves it.
            If reference Is Nothing AndAlso part IsNot Nothing Then reference = part.Split(" "c).Select(Function(p) p & ":" & eventName).FirstOrDefault(Function(r) Host.FindHandler(r) IsNot Nothing)
            Dim m = Host.FindHandler(reference)
            If m Is Nothing Then Return e
            Dim formArg = GetType(T).GetProperty("Form")
            If formName IsNot Nothing AndAlso formArg IsNot Nothing Then formArg.SetValue(e, OO_00oOO.Forms(formName))
            Host.Invoke(m, e)
            Return e
        End Function

        Friend Function RaiseCell(eventName As String, row As Integer, col As Integer) As RowColEventArgs
            If row < 0 OrElse row >= Binding.Count Then Return New RowColEventArgs
            Return Raise(eventName, New RowColEventArgs With {.Table = Me, .Row = ShownRow(row), .Col = Cols(col)})
        End Function

        Private Sub PaintCell(sender As Object, e As DataGridViewCellPaintingEventArgs)
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse e.RowIndex >= Binding.Count Then Exit Sub
            If definition Is Nothing Then Exit Sub
            ' A check box cell of a row whose value is empty (DBNull) shows no text.
            Dim shown As String = If(IsDBNull(e.FormattedValue), "", CStr(If(e.FormattedValue, "")))
            Dim args As New DrawCellEventArgs With {.Table = Me, .Row = ShownRow(e.RowIndex), .Col = Cols(e.ColumnIndex), .Graphics = e.Graphics,
                .X = e.CellBounds.X, .Y = e.CellBounds.Y, .Width = e.CellBounds.Width, .Height = e.CellBounds.Height, .Text = shown}
            ' The handler paints over the cell's background; the text (its own, if it set one) goes on top.
            e.PaintBackground(e.CellBounds, True)
            Raise("DrawCell", args)
            If args.Text <> shown Then
                TextRenderer.DrawText(e.Graphics, args.Text, Grid.Font, e.CellBounds, Grid.ForeColor, TextFormatFlags.VerticalCenter)
            Else
                e.PaintContent(e.CellBounds)
            End If
            e.Handled = True
        End Sub

        Public ReadOnly Property DataTable As DataTable
            Get
                Return dataTableValue
            End Get
        End Property

        ''' <summary>The rows shown: a DataTable (e.g. from a DataTableBuilder).</summary>
        Public Property DataSource As Object
            Get
                Return dataTableValue
            End Get
            Set(value As Object)
                dataTableValue = DirectCast(value, DataTable)
                shown = Nothing
                Binding.DataSource = New SD.DataView(dataTableValue.Base)
                RemoveHandler dataTableValue.Base.ColumnChanging, AddressOf KeepEditedRow
                AddHandler dataTableValue.Base.ColumnChanging, AddressOf KeepEditedRow
                ' The grid makes the new source's columns only when bound again (Mono keeps the old ones).
                Grid.DataSource = Nothing
                Grid.DataSource = Binding
                If Registered Then Raise("AfterLoadTableSetting", New TableEventArgs With {.Table = Me})
                If dataTableValue.SubtotalGroups IsNot Nothing Then
                    SubtotalGroups.Clear()
                    SubtotalGroups.AddRange(dataTableValue.SubtotalGroups)
                    Subtotal()
                End If
            End Set
        End Property

        Private filterBeforeAdd As String
        Public Property Filter As String
            Get
                Return If(shown Is Nothing, If(filterBeforeAdd, Binding.Filter), keptFilter)
            End Get
            Set(value As String)
                ClearSubtotal()
                filterBeforeAdd = Nothing
                Binding.Filter = value
            End Set
        End Property

        Public Property Sort As String
            Get
                Return If(shown Is Nothing, Binding.Sort, keptSort)
            End Get
            Set(value As String)
                ClearSubtotal()
                Dim kept As SD.DataRow = If(Current Is Nothing, Nothing, RowAt(Binding.Position))
                Binding.Sort = value
                ' The current row stays current under the new sort.
                If kept IsNot Nothing Then Binding.Position = FindRow(New DataRow(kept, dataTableValue))
            End Set
        End Property

        Public Property Position As Integer
            Get
                Return Binding.Position
            End Get
            Set(value As Integer)
                Binding.Position = value
            End Set
        End Property

        Public ReadOnly Property Current As Row
            Get
                If Binding.Position < 0 OrElse Binding.Position >= Binding.Count Then Return Nothing
                Return ShownRow(Binding.Position)
            End Get
        End Property

        Public ReadOnly Property Rows As New TableRows(Me)
        Public ReadOnly Property Cols As New TableCols(Me)

        ''' <summary>The index of the row shown for a DataRow or a filter; -1 when it isn't shown.</summary>
        Public Function FindRow(target As Object) As Integer
            Dim dr As DataRow = If(TypeOf target Is DataRow, DirectCast(target, DataRow), dataTableValue.Find(CStr(target)))
            If dr Is Nothing Then Return -1
            For i As Integer = 0 To Binding.Count - 1
                If RowAt(i) Is dr.Base Then Return i
            Next
            Return -1
        End Function

        Public Function AddNew() As Row
            Dim dr As DataRow = dataTableValue.AddNew()
            Dim i As Integer = FindRow(dr)
            If i < 0 AndAlso shown Is Nothing AndAlso Not String.IsNullOrEmpty(Binding.Filter) AndAlso dr.Base.Table.Columns.Contains("_Identify") Then
                KeepShown(dr.Base)
                i = FindRow(dr)
            End If
            If i < 0 Then Return New Row(Me, dr.Base)
            Position = i
            Return ShownRow(i)
        End Function

        ''' <summary>A row added, or the current row edited, stays shown, whatever the filter, until the filter is set again.</summary>
        Private Sub KeepShown(r As SD.DataRow)
            If filterBeforeAdd Is Nothing Then filterBeforeAdd = Binding.Filter
            Binding.Filter = "(" & Binding.Filter & ") Or [_Identify] = " & CStr(r("_Identify"))
        End Sub

        Private Sub KeepEditedRow(sender As Object, e As SD.DataColumnChangeEventArgs)
            If sender IsNot dataTableValue.Base OrElse shown IsNot Nothing OrElse String.IsNullOrEmpty(Binding.Filter) OrElse Not e.Row.Table.Columns.Contains("_Identify") Then Exit Sub
            If Current Is Nothing OrElse RowAt(Binding.Position) IsNot e.Row OrElse Binding.Filter.EndsWith("[_Identify] = " & CStr(e.Row("_Identify"))) Then Exit Sub
            Dim i As Integer = Binding.Position
            KeepShown(e.Row)
            Binding.Position = i
        End Sub

        ''' <summary>Computes over the rows the table shows.</summary>
        Public Function Compute(expression As String, Optional filter As String = "") As Object
            Dim f As String = Me.Filter
            If Not String.IsNullOrEmpty(filter) Then f = If(String.IsNullOrEmpty(f), filter, "(" & f & ") And (" & filter & ")")
            Return dataTableValue.Compute(expression, f)
        End Function

        ''' <summary>Shows the named columns with their widths ("col|width|col|width"), hides the rest.</summary>
        Public Sub SetColVisibleWidth(spec As String)
            Dim p() As String = spec.Split("|"c)
            For Each c As DataGridViewColumn In Grid.Columns
                c.Visible = False
            Next
            ' Each goes to the front, the last first (Mono misplaces columns given ascending DisplayIndex values).
            For i As Integer = (p.Length \ 2) * 2 - 2 To 0 Step -2
                Dim c As DataGridViewColumn = Grid.Columns(p(i))
                If c Is Nothing Then Continue For
                c.Visible = True
                c.Width = CInt(p(i + 1))
                c.DisplayIndex = 0
            Next
        End Sub

        Public Sub AutoSizeCols(Optional mode As Integer = 0)
            Grid.AutoResizeColumns()
        End Sub

        ''' <summary>While the grid is not redrawn its current row shows no change: CurrentChanged waits for ResumeRedraw.</summary>
        Public Sub StopRedraw()
            redrawStopped = True
        End Sub
        Public Sub ResumeRedraw()
            redrawStopped = False
            If currentWaits Then Raise("CurrentChanged", New TableEventArgs With {.Table = Me})
            currentWaits = False
        End Sub
        Private redrawStopped, currentWaits As Boolean
        ' Subtotals: the grid shows a table of copies of the rows shown, with a group row after (or,
        ' GroupAboveData, before) each group's rows; the data rows stay as they are. Rows leaves the
        ' group rows out; Current and the grid's events give them, with IsGroup.
        Private shown As SD.DataTable
        Private ReadOnly shownRows As New Dictionary(Of SD.DataRow, SD.DataRow)
        Private dataView As Object
        Private keptFilter, keptSort As String

        ''' <summary>The data row shown at the index, or the group row there.</summary>
        Friend Function RowAt(index As Integer) As SD.DataRow
            Dim r As SD.DataRow = DirectCast(Binding(index), SD.DataRowView).Row
            Dim data As SD.DataRow = Nothing
            If shown IsNot Nothing AndAlso shownRows.TryGetValue(r, data) Then Return data
            Return r
        End Function

        ''' <summary>The row shown at the grid's index: a data row, or a group row.</summary>
        Friend Function ShownRow(index As Integer) As Row
            Return New Row(Me, RowAt(index))
        End Function

        ''' <summary>The grid's indexes of the data rows (Rows leaves the group rows out).</summary>
        Friend Function DataIndexes() As List(Of Integer)
            Return Enumerable.Range(0, Binding.Count).Where(Function(i) Not IsGroupRow(RowAt(i))).ToList()
        End Function

        Friend Function IsGroupRow(r As SD.DataRow) As Boolean
            Return shown IsNot Nothing AndAlso r.Table Is shown
        End Function

        ''' <summary>Shows the rows again without group rows, with the filter and sort they had.</summary>
        Public Sub ClearSubtotal()
            If shown Is Nothing Then Exit Sub
            shown = Nothing
            shownRows.Clear()
            Binding.Position = 0
            Binding.DataSource = dataView
            Binding.Filter = keptFilter
            Binding.Sort = keptSort
        End Sub

        ''' <summary>
        ''' Adds a group row per run of equal values of each SubtotalGroup (the code adds the innermost
        ''' group first, "*" being all rows; one without GroupOn adds none), holding the sums of its TotalOn columns and its Caption
        ''' ({0} the group's value) in the GroupOn column (for "*" the first of its columns shown). The rows are
        ''' ordered by the groups' values first. A date column groups by its DateGroup, by month where
        ''' it has none (the code's captions for such groups read "{0}月 小计").
        ''' </summary>
        Public Sub Subtotal(Optional above As Boolean = False)
            ClearSubtotal()
            If dataTableValue Is Nothing Then Exit Sub
            Dim groups As List(Of SubtotalGroup) = SubtotalGroups.Where(Function(g) Not String.IsNullOrEmpty(g.GroupOn)).Reverse().ToList()
            Dim rows As IEnumerable(Of SD.DataRow) = Enumerable.Range(0, Binding.Count).Select(Function(i) RowAt(i)).ToList()
            Dim ordered As IOrderedEnumerable(Of SD.DataRow) = rows.OrderBy(Function(r) 0)
            For Each g As SubtotalGroup In groups
                Dim gg As SubtotalGroup = g
                ordered = ordered.ThenBy(Function(r) GroupKey(gg, r).Item1, New KeyComparer)
            Next
            Dim result As New SD.DataTable(dataTableValue.Name)
            For Each c As SD.DataColumn In dataTableValue.Base.Columns
                result.Columns.Add(c.ColumnName, GetType(Object))
            Next
            Dim firstCol As String = result.Columns.Cast(Of SD.DataColumn)().Select(Function(c) c.ColumnName).FirstOrDefault(Function(n) Grid.Columns(n) Is Nothing OrElse Grid.Columns(n).Visible)
            dataView = Binding.DataSource
            keptFilter = Binding.Filter
            keptSort = Binding.Sort
            If groups.Count = 0 Then Exit Sub
            AddGroups(result, groups, 0, ordered.ToList(), firstCol)
            Binding.Filter = Nothing
            Binding.Sort = Nothing
            shown = result
            Binding.Position = 0
            Binding.DataSource = New SD.DataView(result)
        End Sub

        Private Sub AddGroups(result As SD.DataTable, groups As List(Of SubtotalGroup), level As Integer, rows As List(Of SD.DataRow), firstCol As String)
            If level = groups.Count Then
                For Each r As SD.DataRow In rows
                    Dim copy As SD.DataRow = result.Rows.Add(r.ItemArray)
                    shownRows(copy) = r
                Next
                Exit Sub
            End If
            Dim g As SubtotalGroup = groups(level)
            Dim i As Integer = 0
            While i < rows.Count
                Dim key As Tuple(Of Object, Object) = GroupKey(g, rows(i))
                Dim run As New List(Of SD.DataRow)
                While i < rows.Count AndAlso Object.Equals(GroupKey(g, rows(i)).Item1, key.Item1)
                    run.Add(rows(i))
                    i += 1
                End While
                Dim total As SD.DataRow = result.NewRow()
                For Each name As String In If(g.TotalOn, "").Split(","c).Select(Function(n) n.Trim()).Distinct()
                    If name = "" OrElse Not result.Columns.Contains(name) Then Continue For
                    total(name) = run.Where(Function(r) Not IsDBNull(r(name))).Sum(Function(r) CDbl(r(name)))
                Next
                Dim captionCol As String = If(g.GroupOn <> "*" AndAlso result.Columns.Contains(g.GroupOn), g.GroupOn, firstCol)
                total(captionCol) = String.Format(If(g.Caption, "{0}"), key.Item2)
                If GroupAboveData Then result.Rows.Add(total)
                AddGroups(result, groups, level + 1, run, firstCol)
                If Not GroupAboveData Then result.Rows.Add(total)
            End While
        End Sub

        ''' <summary>A row's group: the value it is grouped by and the value its caption shows.</summary>
        Private Shared Function GroupKey(g As SubtotalGroup, r As SD.DataRow) As Tuple(Of Object, Object)
            If g.GroupOn = "*" Then Return Tuple.Create(Of Object, Object)("", "")
            Dim v As Object = r(g.GroupOn)
            If Not TypeOf v Is Date Then Return Tuple.Create(v, v)
            Dim d As Date = CDate(v)
            Select Case g.DateGroup
                Case DateGroupEnum.Year : Return Tuple.Create(Of Object, Object)(d.Year, d.Year)
                Case DateGroupEnum.Quarter : Return Tuple.Create(Of Object, Object)(d.Year * 10 + (d.Month - 1) \ 3 + 1, (d.Month - 1) \ 3 + 1)
                Case DateGroupEnum.Week
                    Dim w As Integer = Globalization.CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(d, Globalization.CalendarWeekRule.FirstDay, DayOfWeek.Monday)
                    Return Tuple.Create(Of Object, Object)(d.Year * 100 + w, w)
                Case Else : Return Tuple.Create(Of Object, Object)(d.Year * 100 + d.Month, d.Month)
            End Select
        End Function

        ''' <summary>Orders group values: empty ones first, like values by their own order, others by text.</summary>
        Private Class KeyComparer
            Implements IComparer(Of Object)
            Public Function Compare(x As Object, y As Object) As Integer Implements IComparer(Of Object).Compare
                Dim nx As Boolean = x Is Nothing OrElse IsDBNull(x), ny As Boolean = y Is Nothing OrElse IsDBNull(y)
                If nx OrElse ny Then Return If(nx, 0, 1) - If(ny, 0, 1)
                If x.GetType() Is y.GetType() Then Return Comparer.Default.Compare(x, y)
                Return String.CompareOrdinal(x.ToString(), y.ToString())
            End Function
        End Class

        Public Sub StartEditing()
            Grid.BeginEdit(True)
        End Sub

        Public Sub FinishEditing()
            Grid.EndEdit()
            Binding.EndEdit()
        End Sub

        Public Sub [Select](row As Integer, col As Integer)
            Position = row
            If Grid.Rows.Count > row AndAlso Grid.Columns.Count > col Then Grid.CurrentCell = Grid.Rows(row).Cells(col)
        End Sub

        Public Sub ShowToolTip(text As String, row As Row, col As Col)
            Grid.Rows(row.Index).Cells(col.Index).ToolTipText = text
        End Sub

        ''' <summary>
        ''' Empty in this stub, so a tip that ShowToolTip put on a cell stays on that cell; the
        ''' host's HideToolTip takes the shown tip away.
        ''' </summary>
        Public Sub HideToolTip()
        End Sub

        ''' <summary>The rows ticked in the row header, in the order shown.</summary>
        Public Function GetCheckedRows() As List(Of Row)
            Return Rows.Where(Function(r) checkedRows.Contains(r.Base)).ToList()
        End Function

        ''' <summary>A click on a row's header ticks it (unless BeforeCheckRow cancels) or clears its tick.</summary>
        Private Sub ToggleCheck(rowIndex As Integer)
            Dim r As Row = ShownRow(rowIndex)
            If checkedRows.Remove(r.Base) Then
                Grid.Rows(rowIndex).HeaderCell.Value = Nothing
            ElseIf Not Raise("BeforeCheckRow", New RowColEventArgs With {.Table = Me, .Row = r}).Cancel Then
                checkedRows.Add(r.Base)
                Grid.Rows(rowIndex).HeaderCell.Value = "√"
            End If
        End Sub

        ''' <summary>Printing: the table's rows go as text to a file under the project folder.</summary>
        Public Sub Print(Optional preview As Boolean = False, Optional showDialog As Boolean = False)
            Dim doc As New PrintDoc
            For Each r As Row In Rows
                doc.Text.AppendLine(String.Join(vbTab, Cols.Select(Function(c) CStr(If(r(c.Name), "")))))
            Next
            doc.Print()
        End Sub

        Public Property Font As Font
            Get
                Return Grid.Font
            End Get
            Set(value As Font)
                Grid.Font = value
            End Set
        End Property

        Public Property DefaultRowHeight As Integer
            Get
                Return Grid.RowTemplate.Height
            End Get
            Set(value As Integer)
                Grid.RowTemplate.Height = value
            End Set
        End Property

        ''' <summary>
        ''' The grid here has a single header row, so the heights given for several header rows are
        ''' added into that one row's height (20 and 30 give 50), where the host sizes each header
        ''' row on its own.
        ''' </summary>
        Public Sub SetHeaderRowHeight(ParamArray heights() As Integer)
            Grid.ColumnHeadersHeight = heights.Sum()
        End Sub
    End Class

    Public Class TableRows
        Implements IEnumerable(Of Row)
        Private ReadOnly table As Table

        Friend Sub New(table As Table)
            Me.table = table
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return table.DataIndexes().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Row
            Get
                Return table.ShownRow(table.DataIndexes()(index))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Row) Implements IEnumerable(Of Row).GetEnumerator
            Return Enumerable.Range(0, Count).Select(Function(i) Item(i)).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class TableCols
        Implements IEnumerable(Of Col)
        Private ReadOnly table As Table
        ''' <summary>
        ''' Only stored in this stub: no column stays fixed while scrolling, where the host keeps
        ''' that many leftmost columns in place as C1FlexGrid's Cols.Frozen does.
        ''' </summary>
        Public Property Frozen As Integer

        Friend Sub New(table As Table)
            Me.table = table
        End Sub

        Default Public ReadOnly Property Item(name As Object) As Col
            Get
                Dim c As DataGridViewColumn = If(TypeOf name Is String, table.Grid.Columns(CStr(name)), table.Grid.Columns(CInt(name)))
                If c Is Nothing AndAlso TypeOf name Is String AndAlso table.DataTable IsNot Nothing AndAlso table.DataTable.Base.Columns.Contains(CStr(name)) Then
                    ' A column added to the DataTable since the grid was bound: the grid takes it up.
                    c = table.Grid.Columns(table.Grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = CStr(name), .DataPropertyName = CStr(name), .HeaderText = CStr(name)}))
                End If
                If c Is Nothing Then Throw New ArgumentException("No column named " & CStr(name))
                Return New Col(table, c)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return table.Grid.Columns.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Col) Implements IEnumerable(Of Col).GetEnumerator
            Return table.Grid.Columns.Cast(Of DataGridViewColumn)().Select(Function(c) New Col(table, c)).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Row
        Public ReadOnly Property Table As Table
        Friend ReadOnly Base As SD.DataRow
        Private Shared ReadOnly lockedRows As New HashSet(Of SD.DataRow)

        Friend Sub New(table As Table, base As SD.DataRow)
            Me.Table = table
            Me.Base = base
        End Sub

        Public ReadOnly Property DataRow As DataRow
            Get
                Return Table.DataTable.Wrap(Base)
            End Get
        End Property

        Default Public Property Item(col As Object) As Object
            Get
                Return DataRow(col)
            End Get
            Set(value As Object)
                DataRow(col) = value
            End Set
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return Table.FindRow(DataRow)
            End Get
        End Property

        Public ReadOnly Property IsGroup As Boolean
            Get
                Return Table.IsGroupRow(Base)
            End Get
        End Property

        Public Property Locked As Boolean
            Get
                Return lockedRows.Contains(Base)
            End Get
            Set(value As Boolean)
                If value Then lockedRows.Add(Base) Else lockedRows.Remove(Base)
            End Set
        End Property

        Public Function IsNull(col As Object) As Boolean
            Return DataRow.IsNull(col)
        End Function

        Public Sub Save()
            DataRow.Save()
        End Sub

        Public Sub Delete()
            DataRow.Delete()
        End Sub

        Public Sub Reject()
            DataRow.Reject()
        End Sub

        ''' <summary>A new row of the same table with this row's values.</summary>
        Public ReadOnly Property Clone As Row
            Get
                Dim r As Row = Table.AddNew()
                For Each c As SD.DataColumn In Base.Table.Columns
                    If c.ColumnName <> "_Identify" Then r.Base(c) = Base(c)
                Next
                Return r
            End Get
        End Property
    End Class

    Public Class Col
        Public ReadOnly Property Table As Table
        Friend ReadOnly Column As DataGridViewColumn
        Private Shared ReadOnly comboLists As New Dictionary(Of DataGridViewColumn, String)

        Friend Sub New(table As Table, column As DataGridViewColumn)
            Me.Table = table
            Me.Column = column
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return If(Column.DataPropertyName, Column.Name)
            End Get
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return Column.Index
            End Get
        End Property

        Public Property Caption As String
            Get
                Return Column.HeaderText
            End Get
            Set(value As String)
                Column.HeaderText = value
            End Set
        End Property

        Public WriteOnly Property ShortCaption As String
            Set(value As String)
                Column.HeaderText = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return Column.Visible
            End Get
            Set(value As Boolean)
                Column.Visible = value
            End Set
        End Property

        ''' <summary>The choices offered when the cell is edited, "a|b|c".</summary>
        Public Property ComboList As String
            Get
                Dim s As String = Nothing
                ' Unset, it is the list the project gives the main table's column (<Table><Col ComboList>).
                If Not comboLists.TryGetValue(Column, s) Then s = Host.Definition.Elements("Table").Where(Function(t) t.@Name = Table.Name).Elements("Col").FirstOrDefault(Function(c) c.@Name = Name)?.@ComboList
                Return s
            End Get
            Set(value As String)
                comboLists(Column) = value
            End Set
        End Property

        Public ReadOnly Property IsNumeric As Boolean
            Get
                Dim data As SD.DataColumnCollection = Table.DataTable?.Base.Columns
                Dim t As Type = If(data IsNot Nothing AndAlso data.Contains(Name), data(Name).DataType, Column.ValueType)
                Return t Is GetType(Integer) OrElse t Is GetType(Double) OrElse t Is GetType(Decimal) OrElse t Is GetType(Single) OrElse t Is GetType(Long) OrElse t Is GetType(Short)
            End Get
        End Property

        ''' <summary>
        ''' TextAlign, TextAlignFixed and GrandTotal are only stored here and change nothing the
        ''' grid shows; the host aligns the column's cells and header by them and puts the column in
        ''' the grand total.
        ''' </summary>
        Public Property TextAlign As TextAlignEnum
        Public Property TextAlignFixed As TextAlignEnum
        Public Property GrandTotal As Boolean
    End Class

End Namespace
