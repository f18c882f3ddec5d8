' Stand-in for the host platform, written from the project's calls: subtotal groups, and the
' builders that make tables in memory (DataTableBuilder, CrossTableBuilder) or in the database
' file (ADOXBuilder).
Imports System.Globalization
Imports SD = System.Data

Namespace Foxtable

    Public Class SubtotalGroup
        Public Property Aggregate As AggregateEnum
        Public Property GroupOn As String
        Public Property TotalOn As String
        Public Property Caption As String
        Public Property DateGroup As DateGroupEnum
    End Class

    ''' <summary>Registers built tables in DataTables; they belong to no database file.</summary>
    Friend Module BuiltTables
        ''' <summary>A table already registered under the name is emptied and takes the new columns and rows.</summary>
        Function Register(table As SD.DataTable) As DataTable
            If OO_00oOO.DataTables.Contains(table.TableName) Then
                Dim old As DataTable = OO_00oOO.DataTables(table.TableName)
                old.Base.Rows.Clear()
                old.Base.Columns.Clear()
                For Each c As SD.DataColumn In table.Columns
                    old.Base.Columns.Add(CopyColumn(c))
                Next
                For Each r As SD.DataRow In table.Rows
                    old.Base.ImportRow(r)
                Next
                old.Base.AcceptChanges()
                Return old
            End If
            Dim dt As New DataTable(table, Nothing)
            OO_00oOO.DataTables.Add(dt)
            Return dt
        End Function

        ''' <summary>A new column of the same name, type, caption, length and expression.</summary>
        Function CopyColumn(c As SD.DataColumn) As SD.DataColumn
            Return New SD.DataColumn(c.ColumnName, c.DataType) With {.Caption = c.Caption, .MaxLength = c.MaxLength, .Expression = c.Expression}
        End Function
    End Module

    ''' <summary>What the table builders share: the name, and Build and BuildDataSource over the table Make makes.</summary>
    Public MustInherit Class TableBuilder
        Protected ReadOnly name As String
        Private built As DataTable

        Protected Sub New(name As String)
            Me.name = name
        End Sub

        Protected MustOverride Function Make() As SD.DataTable

        ''' <summary>The subtotal groups a grid shows the built table with (none here).</summary>
        Protected Overridable Function Groups() As List(Of SubtotalGroup)
            Return Nothing
        End Function

        ''' <summary>Makes the table and registers it in DataTables under the builder's name.</summary>
        Public Sub Build(Optional replace As Boolean = False)
            built = Register(Make())
            built.SubtotalGroups = Groups()
        End Sub

        ''' <summary>The built table (made now, unregistered, when Build was not called).</summary>
        Public Function BuildDataSource() As DataTable
            If built Is Nothing Then built = New DataTable(Make(), Nothing) With {.SubtotalGroups = Groups()}
            Return built
        End Function
    End Class

    Public Class DataTableBuilder
        Inherits TableBuilder
        Private ReadOnly defs As New List(Of SD.DataColumn)

        Public Sub New(name As String)
            MyBase.New(name)
        End Sub

        Public Sub AddDef(name As String, type As Type, Optional length As Integer = 0, Optional expression As String = "", Optional caption As String = "")
            Dim c As New SD.DataColumn(name, type)
            If length > 0 AndAlso type Is GetType(String) Then c.MaxLength = length
            If expression <> "" Then c.Expression = expression
            If caption <> "" Then c.Caption = caption
            defs.Add(c)
        End Sub

        Public Sub AddDef(name As String, type As Type, expression As String, Optional caption As String = "")
            AddDef(name, type, 0, expression, caption)
        End Sub

        Protected Overrides Function Make() As SD.DataTable
            Dim t As New SD.DataTable(name)
            For Each c As SD.DataColumn In defs
                t.Columns.Add(CopyColumn(c))
            Next
            Return t
        End Function
    End Class

    ''' <summary>
    ''' A cross table: one row per distinct value of the HGroups columns, one column per distinct
    ''' value of the VGroups columns (and per total), each cell the sum of the Totals column.
    ''' </summary>
    Public Class CrossTableBuilder
        Inherits TableBuilder
        Private ReadOnly source As DataTable
        Public Property Filter As String
        Public ReadOnly Property HGroups As New CrossGroups
        Public ReadOnly Property VGroups As New CrossGroups
        Public ReadOnly Property Totals As New CrossTotals
        Public Property HorizontalTotal As Boolean
        Public Property Subtotal As Boolean

        Public Sub New(name As String, source As DataTable)
            MyBase.New(name)
            Me.source = source
        End Sub

        Public Class CrossGroup
            Public Column As String
            Public DateGroup As DateGroupEnum
            Public Caption As String
        End Class

        Public Class CrossGroups
            Friend ReadOnly List As New List(Of CrossGroup)
            Public Sub AddDef(col As String, dateGroup As DateGroupEnum, Optional caption As String = "")
                List.Add(New CrossGroup With {.Column = col, .DateGroup = dateGroup, .Caption = If(caption = "", col, caption)})
            End Sub
            Public Sub AddDef(col As String, Optional caption As String = "")
                AddDef(col, DateGroupEnum.None, caption)
            End Sub
        End Class

        Public Class CrossTotals
            Friend ReadOnly List As New List(Of CrossGroup)
            Public Sub AddDef(col As String, Optional caption As String = "", Optional flag As Boolean = False)
                List.Add(New CrossGroup With {.Column = col, .Caption = If(caption = "", col, caption)})
            End Sub
        End Class

        ''' <summary>
        ''' A group's value for a row. A date column groups by its DateGroup; one defined without
        ''' a DateGroup groups by month (the code's only such group follows a Year group and is
        ''' captioned 月份).
        ''' </summary>
        Private Function GroupValue(g As CrossGroup, r As SD.DataRow) As Object
            Dim v As Object = r(g.Column)
            If IsDBNull(v) OrElse Not TypeOf v Is Date Then Return v
            Dim d As Date = CDate(v)
            Select Case g.DateGroup
                Case DateGroupEnum.Year : Return d.Year
                Case DateGroupEnum.Quarter : Return (d.Month - 1) \ 3 + 1
                Case DateGroupEnum.Week : Return CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(d, CalendarWeekRule.FirstDay, DayOfWeek.Monday)
                Case Else : Return d.Month
            End Select
        End Function

        Private Shared Function CompareKeys(a() As Object, b() As Object) As Integer
            For i As Integer = 0 To a.Length - 1
                Dim x As Object = a(i), y As Object = b(i)
                Dim c As Integer
                If IsDBNull(x) OrElse IsDBNull(y) Then
                    c = If(IsDBNull(x), 0, 1) - If(IsDBNull(y), 0, 1)
                ElseIf x.GetType() Is y.GetType() Then
                    c = Comparer.Default.Compare(x, y)
                Else
                    c = String.CompareOrdinal(x.ToString(), y.ToString())
                End If
                If c <> 0 Then Return c
            Next
            Return 0
        End Function

        Private Shared Function KeyText(key() As Object) As String
            Return String.Join(ChrW(1), key.Select(Function(v) If(IsDBNull(v), "", v.ToString())))
        End Function

        ''' <summary>With Subtotal: a group per horizontal group but the last ("{0} 小计"), and 总计, over the sums.</summary>
        Protected Overrides Function Groups() As List(Of SubtotalGroup)
            If Not Subtotal Then Return Nothing
            Dim result As New List(Of SubtotalGroup)
            Dim sums As String = String.Join(",", Make().Columns.Cast(Of SD.DataColumn)().Skip(HGroups.List.Count).Select(Function(c) c.ColumnName))
            For i As Integer = HGroups.List.Count - 2 To 0 Step -1
                result.Add(New SubtotalGroup With {.GroupOn = HGroups.List(i).Caption, .TotalOn = sums, .Caption = "{0} 小计"})
            Next
            result.Add(New SubtotalGroup With {.GroupOn = "*", .TotalOn = sums, .Caption = "总计"})
            Return result
        End Function

        Protected Overrides Function Make() As SD.DataTable
            Dim src As SD.DataTable = source.Base
            Dim rows() As SD.DataRow = src.Select(If(Filter, ""), "", SD.DataViewRowState.CurrentRows)
            Dim hKeys As New Dictionary(Of String, Object())
            Dim vKeys As New Dictionary(Of String, Object())
            Dim sums As New Dictionary(Of String, Double)
            For Each r As SD.DataRow In rows
                Dim h() As Object = HGroups.List.Select(Function(g) GroupValue(g, r)).ToArray()
                Dim v() As Object = VGroups.List.Select(Function(g) GroupValue(g, r)).ToArray()
                Dim hk As String = KeyText(h), vk As String = KeyText(v)
                hKeys(hk) = h
                vKeys(vk) = v
                For Each t As CrossGroup In Totals.List
                    If IsDBNull(r(t.Column)) Then Continue For
                    Dim k As String = hk & ChrW(2) & vk & ChrW(2) & t.Caption
                    Dim s As Double = 0
                    sums.TryGetValue(k, s)
                    sums(k) = s + CDbl(r(t.Column))
                Next
            Next
            Dim hList As List(Of Object()) = hKeys.Values.ToList()
            hList.Sort(AddressOf CompareKeys)
            Dim vList As List(Of Object()) = vKeys.Values.ToList()
            vList.Sort(AddressOf CompareKeys)

            Dim result As New SD.DataTable(name)
            For Each g As CrossGroup In HGroups.List
                Dim type As Type = src.Columns(g.Column).DataType
                If type Is GetType(Date) Then type = GetType(Integer)
                result.Columns.Add(g.Caption, type)
            Next
            ' Column per vertical key and total: the key's values joined by "_", with the total's
            ' caption added when there are several totals or no vertical groups.
            Dim cellCols As New List(Of Tuple(Of String, String, CrossGroup))
            For Each t As CrossGroup In Totals.List
                For Each v() As Object In vList
                    Dim parts As List(Of String) = v.Select(Function(x) If(IsDBNull(x), "", x.ToString())).ToList()
                    If Totals.List.Count > 1 OrElse parts.Count = 0 Then parts.Add(t.Caption)
                    Dim colName As String = String.Join("_", parts)
                    If Not result.Columns.Contains(colName) Then result.Columns.Add(colName, GetType(Double))
                    cellCols.Add(Tuple.Create(colName, KeyText(v), t))
                Next
                If HorizontalTotal Then result.Columns.Add(If(Totals.List.Count > 1, "合计_" & t.Caption, "合计"), GetType(Double))
            Next

            For Each h() As Object In hList
                Dim row As SD.DataRow = result.NewRow()
                For i As Integer = 0 To h.Length - 1
                    row(i) = h(i)
                Next
                Dim hk As String = KeyText(h)
                For Each t As CrossGroup In Totals.List
                    Dim rowTotal As Double = 0, any As Boolean = False
                    For Each cc In cellCols.Where(Function(x) x.Item3 Is t)
                        Dim s As Double
                        If sums.TryGetValue(hk & ChrW(2) & cc.Item2 & ChrW(2) & t.Caption, s) Then
                            row(cc.Item1) = s
                            rowTotal += s
                            any = True
                        End If
                    Next
                    If HorizontalTotal AndAlso any Then row(If(Totals.List.Count > 1, "合计_" & t.Caption, "合计")) = rowTotal
                Next
                result.Rows.Add(row)
            Next
            result.AcceptChanges()
            Return result
        End Function
    End Class

    ''' <summary>Changes the database file of a connection: new tables and new columns.</summary>
    Public Class ADOXBuilder
        Private ReadOnly connectionName As String
        Private db As DatabaseFile

        Public Sub New(Optional connectionName As String = "lorvedexData")
            Me.connectionName = connectionName
        End Sub

        Public Sub Open()
            db = OO_00oOO.Connections(connectionName).Database
        End Sub

        Public Sub Close()
            db = Nothing
        End Sub

        ''' <summary>A table not yet in the database, with the host's _Identify counter column.</summary>
        Public Function NewTable(name As String) As ADOXTable
            Dim t As New SD.DataTable(name)
            t.Columns.Add(New SD.DataColumn("_Identify", GetType(Integer)) With {.AutoIncrement = True, .AutoIncrementSeed = 1, .AutoIncrementStep = 1})
            Return New ADOXTable(t, Nothing)
        End Function

        ''' <summary>Adds the table to the database and writes it to the file.</summary>
        Public Sub AddTable(table As ADOXTable, Optional flag1 As Boolean = True, Optional flag2 As Boolean = True)
            db.AddTable(table.Base)
            table.Database = db
        End Sub

        Public Function Tables(name As String) As ADOXTable
            Return New ADOXTable(db.Data.Tables(name), db)
        End Function
    End Class

    Public Class ADOXTable
        Friend ReadOnly Base As SD.DataTable
        Friend Database As DatabaseFile

        Friend Sub New(base As SD.DataTable, db As DatabaseFile)
            Me.Base = base
            Database = db
        End Sub

        ''' <summary>
        ''' Adds the column to the loaded table and to the file: the table is read back from the
        ''' file, given the column and written again, so pending edits of the loaded rows stay unsaved.
        ''' </summary>
        Public Sub AddColumn(name As String, type As ADOXType, Optional length As Integer = 0)
            Base.Columns.Add(MakeColumn(name, type, length))
            If Database Is Nothing Then Exit Sub
            Dim file As New DatabaseFile(Database.Path)
            Dim t As SD.DataTable = file.Data.Tables(Base.TableName)
            If Not t.Columns.Contains(name) Then t.Columns.Add(MakeColumn(name, type, length))
            Database.Save(t)
        End Sub

        ''' <summary>Text columns are strings of the given length (0 makes a memo); Long is the 32-bit integer.</summary>
        Private Shared Function MakeColumn(name As String, type As ADOXType, length As Integer) As SD.DataColumn
            Dim t As Type
            Select Case type
                Case ADOXType.String, ADOXType.Text, ADOXType.Memo : t = GetType(String)
                Case ADOXType.DateTime : t = GetType(Date)
                Case ADOXType.Byte : t = GetType(Byte)
                Case ADOXType.Short : t = GetType(Short)
                Case ADOXType.Integer, ADOXType.Long : t = GetType(Integer)
                Case ADOXType.Single : t = GetType(Single)
                Case ADOXType.Double : t = GetType(Double)
                Case ADOXType.Decimal : t = GetType(Decimal)
                Case Else : t = GetType(Boolean)
            End Select
            Dim c As New SD.DataColumn(name, t)
            If (type = ADOXType.String OrElse type = ADOXType.Text) AndAlso length > 0 Then c.MaxLength = length
            Return c
        End Function
    End Class

End Namespace
