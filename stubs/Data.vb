' Stand-in for the host platform, written from the project's calls: the data layer over
' System.Data, and the replacement for the Access/Jet engine (a database is a DataSet XML file).
Imports SD = System.Data

Namespace Foxtable

    ''' <summary>A database file: the DataSet XML file that a connection string's Data Source names.</summary>
    Friend Class DatabaseFile
        Public ReadOnly Path As String
        Public ReadOnly Data As New SD.DataSet
        ''' <summary>What the file holds: each table as it was last saved.</summary>
        Private ReadOnly saved As New SD.DataSet

        Public Sub New(path As String)
            Me.Path = path
            Data.ReadXml(path, SD.XmlReadMode.ReadSchema)
            For Each t As SD.DataTable In Data.Tables
                If Not t.Columns.Contains("_Identify") Then
                    Dim c As SD.DataColumn = t.Columns.Add("_Identify", GetType(Integer))
                    c.SetOrdinal(0)
                    Dim n As Integer = 0
                    For Each r As SD.DataRow In t.Rows
                        n += 1
                        r(c) = n
                    Next
                End If
                Dim id As SD.DataColumn = t.Columns("_Identify")
                Dim max As Object = t.Compute("Max(_Identify)", "")
                id.AutoIncrement = True
                id.AutoIncrementSeed = If(IsDBNull(max), 1, CInt(max) + 1)
                id.AutoIncrementStep = 1
            Next
            Data.AcceptChanges()
            saved = Data.Copy()
        End Sub

        ''' <summary>Reads a connection string's Data Source and finds the file there.</summary>
        Public Shared Function PathOf(connectionString As String) As String
            For Each part As String In connectionString.Split(";"c)
                Dim kv() As String = part.Split(New Char() {"="c}, 2)
                If kv.Length = 2 AndAlso kv(0).Trim().Equals("Data Source", StringComparison.OrdinalIgnoreCase) Then
                    Return Host.LocalPath(kv(1).Trim())
                End If
            Next
            Return Nothing
        End Function

        Public Shared Function TryOpen(connectionString As String) As DatabaseFile
            Dim p As String = PathOf(If(connectionString, ""))
            If p Is Nothing OrElse Not IO.File.Exists(p) Then Return Nothing
            Try
                Return New DatabaseFile(p)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>Writes one table's rows, as they are now, to the file.</summary>
        Public Sub Save(table As SD.DataTable)
            table.AcceptChanges()
            If saved.Tables.Contains(table.TableName) Then saved.Tables.Remove(table.TableName)
            saved.Tables.Add(table.Copy())
            saved.WriteXml(Path, SD.XmlWriteMode.WriteSchema)
        End Sub

        Public Sub AddTable(table As SD.DataTable)
            Data.Tables.Add(table)
            Save(table)
        End Sub
    End Class

    Public Class ConnectionCollection
        Private ReadOnly open As New Dictionary(Of String, Connection)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(name As String) As Connection
            Get
                Return open(name)
            End Get
        End Property

        Friend Sub Add(name As String, db As DatabaseFile)
            open(name) = New Connection(name, db)
        End Sub

        Public Function Contains(name As String) As Boolean
            Return open.ContainsKey(name)
        End Function

        ''' <summary>Succeeds when the file the connection string names reads as a database. The password is ignored.</summary>
        Public Function TryConnect(connectionString As String, Optional password As String = "") As Boolean
            Return DatabaseFile.TryOpen(connectionString) IsNot Nothing
        End Function
    End Class

    Public Class Connection
        Public ReadOnly Property Name As String
        Friend ReadOnly Database As DatabaseFile

        Friend Sub New(name As String, db As DatabaseFile)
            Me.Name = name
            Database = db
        End Sub

        Public Function GetTableNames() As List(Of String)
            Dim names As New List(Of String)
            For Each t As SD.DataTable In Database.Data.Tables
                names.Add(t.TableName)
            Next
            Return names
        End Function
    End Class

    Public Class GlobalHandler
        Public Property DataRowAdding As Boolean
        Public Property DataRowAdded As Boolean
        Public Property BeforeAddDataRow As Boolean
        Public Property BeforeSaveDataRow As Boolean
        Public Property BeforeShowContextMenu As Boolean
        Public Property MouseEnterCell As Boolean
        Public Property BeforeLoad As Boolean
        Public Property DataColChanging As Boolean
        Public Property DataColChanged As Boolean
    End Class

    Public Class DataTableCollection
        Inherits NamedCollection(Of DataTable)

        Friend Sub New()
            MyBase.New("table", Function(t) t.Name)
        End Sub

        ''' <summary>A data table by name; a form's own table (Tables(form &amp; "_" &amp; control)) by its name too.</summary>
        Default Public Shadows ReadOnly Property Item(name As Object) As DataTable
            Get
                If Not Contains(CStr(name)) AndAlso OO_00oOO.Tables.Contains(CStr(name)) Then Return OO_00oOO.Tables(name).DataTable
                Return MyBase.Item(name)
            End Get
        End Property

        ''' <summary>Loads a table that stands in a data source but was not loaded yet.</summary>
        Public Sub Load(name As String)
            If Contains(name) Then Exit Sub
            For Each c As Connection In Host.AllConnections()
                If c.Database.Data.Tables.Contains(name) Then
                    Add(New DataTable(c.Database.Data.Tables(name), c.Database))
                    Exit Sub
                End If
            Next
        End Sub
    End Class

    Public Class DataTable
        Friend ReadOnly Base As SD.DataTable
        Friend ReadOnly Database As DatabaseFile
        Public ReadOnly Property GlobalHandler As New GlobalHandler
        Public ReadOnly Property DataRows As DataRows
        Public ReadOnly Property DataCols As DataCols
        ''' <summary>For a form's own table: the part serving its data events, and the form they name.</summary>
        Friend ServingPart As String
        Friend ServedForm As WinForm.Form
        ''' <summary>For a cross table built with Subtotal: the groups a grid shows it with.</summary>
        Friend SubtotalGroups As List(Of SubtotalGroup)

        Friend Sub New(base As SD.DataTable, db As DatabaseFile)
            Me.Base = base
            Database = db
            DataRows = New DataRows(Me)
            DataCols = New DataCols(Me)
            AddHandler base.ColumnChanging, AddressOf OnColumnChanging
            AddHandler base.ColumnChanged, AddressOf OnColumnChanged
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Base.TableName
            End Get
        End Property

        Friend Function Wrap(r As SD.DataRow) As DataRow
            If r Is Nothing Then Return Nothing
            Return New DataRow(r, Me)
        End Function

        Private Function Rows(filter As String, sort As String) As SD.DataRow()
            Return Base.Select(If(filter, ""), If(sort, ""), SD.DataViewRowState.CurrentRows)
        End Function

        Public Function Find(filter As String, Optional sort As String = "", Optional index As Integer = 0) As DataRow
            Dim found() As SD.DataRow = Rows(filter, sort)
            If index < 0 OrElse index >= found.Length Then Return Nothing
            Return Wrap(found(index))
        End Function

        ''' <summary>
        ''' Searches only the rows already loaded, exactly as Find does. The host's SQLFind looks in
        ''' the back-end database, so a row that was not loaded can be found there but not here.
        ''' </summary>
        Public Function SQLFind(filter As String, Optional sort As String = "", Optional index As Integer = 0) As DataRow
            Return Find(filter, sort, index)
        End Function

        Public Function [Select](filter As String, Optional sort As String = "") As List(Of DataRow)
            Return Rows(filter, sort).Select(Function(r) Wrap(r)).ToList()
        End Function

        Public Function Compute(expression As String, Optional filter As String = "") As Object
            Dim v As Object = Base.Compute(expression, If(filter, ""))
            If IsDBNull(v) Then Return Nothing
            Return v
        End Function

        Public Sub ReplaceFor(col As String, value As Object, Optional filter As String = "")
            For Each r As SD.DataRow In Rows(filter, "")
                r(col) = If(value, DBNull.Value)
            Next
        End Sub

        Public Sub DeleteFor(filter As String)
            For Each r As SD.DataRow In Rows(filter, "")
                r.Delete()
            Next
        End Sub

        Public Sub Save()
            If Database Is Nothing Then Base.AcceptChanges() Else Database.Save(Base)
        End Sub

        Public Sub RejectChanges()
            Base.RejectChanges()
        End Sub

        Public ReadOnly Property HasChanges As Boolean
            Get
                Return Base.GetChanges() IsNot Nothing
            End Get
        End Property

        Public Function AddNew(Optional count As Integer = 1) As DataRow
            Dim last As DataRow = Nothing
            For i As Integer = 1 To count
                Dim r As SD.DataRow = Base.NewRow()
                Base.Rows.Add(r)
                last = Wrap(r)
                Host.RaiseDataEvent(Me, "DataRowAdded", New DataRowEventArgs(Me, last))
            Next
            Return last
        End Function

        ''' <summary>The column's distinct values, "|"-separated.</summary>
        Public Function GetComboListString(col As String, Optional filter As String = "", Optional sort As String = "") As String
            Return String.Join("|", Distinct(col, filter, sort).Select(Function(v) v(0)))
        End Function

        ''' <summary>Distinct values: a List(Of String) for one column, a List(Of String()) for "a|b".</summary>
        Public Function GetValues(cols As String, Optional filter As String = "", Optional sort As String = "") As Object
            Dim values As List(Of String()) = Distinct(cols, filter, sort)
            If cols.Contains("|") Then Return values
            Return values.Select(Function(v) v(0)).ToList()
        End Function

        Private Function Distinct(cols As String, filter As String, sort As String) As List(Of String())
            Dim names() As String = cols.Split("|"c)
            If String.IsNullOrEmpty(sort) Then sort = names(0)
            Dim seen As New HashSet(Of String)
            Dim result As New List(Of String())
            For Each r As SD.DataRow In Rows(filter, sort)
                Dim v() As String = names.Select(Function(n) If(IsDBNull(r(n)), "", r(n).ToString())).ToArray()
                If v.All(Function(s) s = "") Then Continue For
                If seen.Add(String.Join(ChrW(1), v)) Then result.Add(v)
            Next
            Return result
        End Function

        ''' <summary>
        ''' BuildHeader, StopRedraw and ResumeRedraw have empty bodies in this stub, which draws no
        ''' grid. In the host they rebuild the column headers and pause and resume the table's
        ''' display.
        ''' </summary>
        Public Sub BuildHeader()
        End Sub
        Public Sub StopRedraw()
        End Sub
        Public Sub ResumeRedraw()
        End Sub

        ''' <summary>Reads the table's rows again from its file ("Select * From {name}").</summary>
        Public Sub Fill(sql As String, connectionName As String, Optional append As Boolean = False)
            ' The sql text and connectionName are ignored. The rows always come from this table's
            ' own file, with every row of the same-named table, whereas the host runs the given
            ' query against the named connection.
            Dim fresh As New DatabaseFile(Database.Path)
            If Not append Then Base.Rows.Clear()
            If fresh.Data.Tables.Contains(Name) Then Base.Merge(fresh.Data.Tables(Name), False, SD.MissingSchemaAction.Add)
            Base.AcceptChanges()
        End Sub

        ''' <summary>The values before each change in progress (changes nest when handlers change cells).</summary>
        Private ReadOnly oldValues As New Stack(Of Object)

        ''' <summary>DataColChanging and DataColChanged are raised only when a cell's value really changes.</summary>
        Private Sub OnColumnChanging(sender As Object, e As SD.DataColumnChangeEventArgs)
            If e.Column.ColumnName = "_Identify" Then Exit Sub
            Dim old As Object = Wrap(e.Row)(e.Column.ColumnName)
            oldValues.Push(old)
            If Equals(old, If(IsDBNull(e.ProposedValue), Nothing, e.ProposedValue)) Then Exit Sub
            Dim args As New DataColEventArgs(Me, Wrap(e.Row), New DataCol(e.Column, Me), e.ProposedValue)
            Try
                Host.RaiseDataEvent(Me, "DataColChanging", args)
            Catch
                oldValues.Pop()
                Throw
            End Try
            e.ProposedValue = If(args.Cancel, e.Row(e.Column), If(args.NewValue, DBNull.Value))
        End Sub

        Private Sub OnColumnChanged(sender As Object, e As SD.DataColumnChangeEventArgs)
            If e.Column.ColumnName = "_Identify" Then Exit Sub
            Dim old As Object = oldValues.Pop()
            Dim row As DataRow = Wrap(e.Row)
            If e.Row.RowState = SD.DataRowState.Detached OrElse Equals(old, row(e.Column.ColumnName)) Then Exit Sub
            ' The change is committed first, as the host's is: the handler's filters and finds see the new value.
            If e.Row.HasVersion(SD.DataRowVersion.Proposed) Then e.Row.EndEdit()
            Host.RaiseDataEvent(Me, "DataColChanged", New DataColEventArgs(Me, row, New DataCol(e.Column, Me), e.ProposedValue) With {.OldValue = old})
        End Sub
    End Class

    Public Class DataRow
        Friend ReadOnly Base As SD.DataRow
        Public ReadOnly Property DataTable As DataTable

        Friend Sub New(base As SD.DataRow, table As DataTable)
            Me.Base = base
            DataTable = table
        End Sub

        ''' <summary>A cell's value; an empty cell reads as Nothing, and Nothing empties it.</summary>
        Default Public Property Item(col As Object) As Object
            Get
                Dim v As Object = If(TypeOf col Is String, Base(CStr(col)), Base(CInt(col)))
                If IsDBNull(v) Then Return Nothing
                Return v
            End Get
            Set(value As Object)
                If value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value) = "" AndAlso Column(col).DataType IsNot GetType(String)) Then value = DBNull.Value
                If TypeOf col Is String Then Base(CStr(col)) = value Else Base(CInt(col)) = value
            End Set
        End Property

        Private Function Column(col As Object) As SD.DataColumn
            Return If(TypeOf col Is String, Base.Table.Columns(CStr(col)), Base.Table.Columns(CInt(col)))
        End Function

        Public Function IsNull(col As Object) As Boolean
            Return Item(col) Is Nothing
        End Function

        Public Sub Save()
            DataTable.Save()
        End Sub

        Public Sub Delete()
            Base.Delete()
        End Sub

        Public Sub Reject()
            Base.RejectChanges()
        End Sub

        Public Function GetChildRows(tableName As String) As List(Of DataRow)
            Return Host.RelatedRows(Me, tableName, True)
        End Function

        Public Function GetParentRow(tableName As String) As DataRow
            Return Host.RelatedRows(Me, tableName, False).FirstOrDefault()
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is DataRow AndAlso DirectCast(obj, DataRow).Base Is Base
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Base.GetHashCode()
        End Function
    End Class

    Public Class DataCol
        Friend ReadOnly Base As SD.DataColumn
        Public ReadOnly Property DataTable As DataTable

        Friend Sub New(base As SD.DataColumn, table As DataTable)
            Me.Base = base
            DataTable = table
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Base.ColumnName
            End Get
        End Property
    End Class

    Public Class DataRows
        Implements IEnumerable(Of DataRow)
        Private ReadOnly table As DataTable

        Friend Sub New(table As DataTable)
            Me.table = table
        End Sub

        Private Function Current() As List(Of DataRow)
            Return table.Select("")
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Current().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As DataRow
            Get
                Return Current()(index)
            End Get
        End Property

        ''' <summary>Removes every row; with permanent the rows are also gone from the file at the next save.</summary>
        Public Sub Clear(Optional permanent As Boolean = False)
            If permanent Then
                For Each r As DataRow In Current()
                    r.Delete()
                Next
            Else
                table.Base.Rows.Clear()
                table.Base.AcceptChanges()
            End If
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of DataRow) Implements IEnumerable(Of DataRow).GetEnumerator
            Return Current().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class DataCols
        Implements IEnumerable(Of DataCol)
        Private ReadOnly table As DataTable

        Friend Sub New(table As DataTable)
            Me.table = table
        End Sub

        Public Function Contains(name As String) As Boolean
            Return table.Base.Columns.Contains(name)
        End Function

        Default Public ReadOnly Property Item(name As Object) As DataCol
            Get
                Dim c As SD.DataColumn = If(TypeOf name Is String, table.Base.Columns(CStr(name)), table.Base.Columns(CInt(name)))
                Return New DataCol(c, table)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return table.Base.Columns.Count
            End Get
        End Property

        ''' <summary>
        ''' The length argument is ignored, so a string column gets no MaxLength here, unlike the
        ''' host, where it sets the text column's length.
        ''' </summary>
        Public Function Add(name As String, type As Type, Optional length As Integer = 0) As DataCol
            Return New DataCol(table.Base.Columns.Add(name, type), table)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of DataCol) Implements IEnumerable(Of DataCol).GetEnumerator
            Return table.Base.Columns.Cast(Of SD.DataColumn)().Select(Function(c) New DataCol(c, table)).GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
