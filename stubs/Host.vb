' Stand-in for the host platform, written from the project's calls: it opens a project folder,
' loads the parts (NNN_*.dll beside it), connects the data sources, shows the main window with
' the main tables and the menu, and calls the parts' handlers as project/*.xml assigns them.
Imports System.Reflection
Imports System.Windows.Forms
Imports SD = System.Data

Namespace Foxtable

    Public Module Host
        Friend MainTable As Table
        ''' <summary>The tick count of the user's last key press or mouse move in the program.</summary>
        Public Property LastInputTick As Integer = Environment.TickCount
        ''' <summary>Modifier keys taken as held down, for a test that can't press them (Nothing: the keyboard's).</summary>
        Public Property ModifierKeysOverride As Keys?
        ''' <summary>The project's definitions: every project/*.xml file's elements.</summary>
        Friend Definition As XElement
        ''' <summary>When set (by tests), a handler's exception is thrown to the caller instead of shown.</summary>
        Public Property ThrowErrors As Boolean
        Public Property MainWindow As System.Windows.Forms.Form

        Private ReadOnly parts As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly connections As New List(Of Connection)
        Private idleTimer As Timer
        Private closing As Boolean
        Private context As ApplicationContext

        <STAThread>
        Public Sub Main(args() As String)
            Application.EnableVisualStyles()
            Open(If(args.Length > 0, args(0), "project"))
            context = New ApplicationContext(MainWindow)
            Application.Run(context)
        End Sub

        ''' <summary>Turns a Windows path into one this machine reads: a drive letter stands for the root.</summary>
        Friend Function LocalPath(path As String) As String
            If path Is Nothing Then Return Nothing
            If path.Length >= 2 AndAlso path(1) = ":"c AndAlso Char.IsLetter(path(0)) Then path = path.Substring(2)
            Return path.Replace("\"c, IO.Path.DirectorySeparatorChar)
        End Function

        ''' <summary>Opens the project folder: data sources, tables, main window, menu and idle timer.</summary>
        Public Sub Open(folder As String)
            folder = IO.Path.GetFullPath(folder)
            OO_00oOO.ProjectPath = folder.TrimEnd(IO.Path.DirectorySeparatorChar) & "\"
            LoadParts()
            Definition = New XElement("Project")
            For Each f As String In IO.Directory.GetFiles(folder, "*.xml").OrderBy(Function(n) n)
                Definition.Add(XElement.Load(f).Elements())
            Next
            closing = False
            LastInputTick = Environment.TickCount
            MainTable = Nothing
            OO_00oOO.DataTables.Clear()
            OO_00oOO.Tables.Clear()
            connections.Clear()
            For Each ds As XElement In Definition.Elements("DataSource")
                Dim e As New BeforeConnectOuterDataSourceEventArgs(ds.@Name, OO_00oOO.ProjectPath)
                RaiseProjectEvent("BeforeConnectOuterDataSource", e)
                Dim db As DatabaseFile = DatabaseFile.TryOpen(e.ConnectionString)
                If db Is Nothing Then Continue For
                OO_00oOO.Connections.Add(ds.@Name, db)
                connections.Add(OO_00oOO.Connections(ds.@Name))
                For Each t As SD.DataTable In db.Data.Tables
                    Dim le As New BeforeLoadInnerTableEventArgs(t.TableName)
                    RaiseProjectEvent("BeforeLoadInnerTable", le)
                    If Not String.IsNullOrEmpty(le.Filter) Then
                        For Each r As SD.DataRow In t.Select("Not (" & le.Filter & ")")
                            t.Rows.Remove(r)
                        Next
                        t.AcceptChanges()
                    End If
                    OO_00oOO.DataTables.Add(New DataTable(t, db))
                Next
            Next
            OO_00oOO.Forms.Load(Definition)
            MainWindow = New MainWindow()
            RaiseProjectEvent("AfterOpenProject", Nothing)
            ' Forms marked AutoOpen (the Top bar) open with the project, at the top of the screen.
            For Each f As XElement In Definition.Elements("Form").Where(Function(x) x.@AutoOpen = "True")
                OO_00oOO.Forms(f.@Name).Open(0, 0)
            Next
            idleTimer = New Timer With {.Interval = 1000}
            AddHandler idleTimer.Tick, Sub() RaiseProjectEvent("SystemIdle", Nothing)
            idleTimer.Start()
            Application.RemoveMessageFilter(InputWatcher.Instance)
            Application.AddMessageFilter(InputWatcher.Instance)
        End Sub

        ''' <summary>Raises BeforeCloseProject and closes every window of the project (the main window too, unless kept).</summary>
        Public Sub Close(Optional keepMainWindow As Boolean = False)
            If closing Then Exit Sub
            closing = True
            If idleTimer IsNot Nothing Then idleTimer.Dispose()
            RaiseProjectEvent("BeforeCloseProject", New BeforeCloseProjectEventArgs())
            For Each f As WinForm.Form In OO_00oOO.Forms
                If f.Opened Then f.Close()
            Next
            If Not keepMainWindow AndAlso MainWindow IsNot Nothing AndAlso Not MainWindow.IsDisposed Then MainWindow.Close()
        End Sub

        ''' <summary>Closes the project and opens it again in a new main window.</summary>
        Friend Sub Reload()
            Dim old As System.Windows.Forms.Form = MainWindow
            Close(True)
            Open(LocalPath(OO_00oOO.ProjectPath))
            If context IsNot Nothing Then context.MainForm = MainWindow
            MainWindow.Show()
            old.Close()
        End Sub

        ''' <summary>Closing the main window ends the program.</summary>
        Friend Sub ExitProject()
            Close()
        End Sub

        Friend Function AllConnections() As List(Of Connection)
            Return connections
        End Function

        Private Sub LoadParts()
            If parts.Count > 0 Then Exit Sub
            Dim dir As String = IO.Path.GetDirectoryName(GetType(Host).Assembly.Location)
            For Each file As String In IO.Directory.GetFiles(dir, "0*_*.dll")
                Dim asm As Assembly = Assembly.LoadFrom(file)
                Dim t As Type = If(asm.GetType("UserCode"), asm.GetType("Foxtable.UserCode"))
                If t IsNot Nothing Then parts(asm.GetName().Name) = t
            Next
        End Sub

        ''' <summary>Finds a handler named "part:Method" (a bare method name is part 001's).</summary>
        Friend Function FindHandler(reference As String) As MethodInfo
            If String.IsNullOrEmpty(reference) Then Return Nothing
            Dim part As String = "001_Foxtable", name As String = reference
            If reference.Contains(":") Then
                part = reference.Split(":"c)(0)
                name = reference.Split(":"c)(1)
            End If
            Dim t As Type = Nothing
            If Not parts.TryGetValue(part, t) Then Return Nothing
            Return t.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static).
                FirstOrDefault(Function(m) m.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Calls a handler with one argument; errors are shown as the host shows them.</summary>
        Friend Function Invoke(method As MethodInfo, arg As Object) As Object
            If method Is Nothing Then Return Nothing
            Try
                Dim args() As Object = If(method.GetParameters().Length = 0, New Object() {}, New Object() {arg})
                Return method.Invoke(Nothing, args)
            Catch ex As TargetInvocationException
                If ThrowErrors Then
                    Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                End If
                MessageBox.Show(ex.InnerException.Message, method.Name, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
            End Try
        End Function

        Friend Function Invoke(reference As String, arg As Object) As Object
            Return Invoke(FindHandler(reference), arg)
        End Function

        Friend Sub RaiseProjectEvent(name As String, e As Object)
            Dim pe As XElement = Definition.Element("ProjectEvents")
            If pe Is Nothing Then Exit Sub
            Dim reference As String = If(pe.Attribute(name)?.Value, pe.@Part & ":" & name)
            Invoke(reference, e)
        End Sub

        ''' <summary>Runs a global function by the name the project gives it.</summary>
        Friend Function CallFunction(name As String, args() As Object) As Object
            Dim f As XElement = Definition.Elements("Function").FirstOrDefault(Function(x) x.@Name = name)
            If f Is Nothing Then Throw New ArgumentException("No function named " & name)
            Return Invoke(f.@Handler, args)
        End Function

        ''' <summary>The part whose UserCode serves a table's events (a main table or a form's table).</summary>
        Friend Function TablePart(tableName As String) As String
            Dim t As XElement = Definition.Elements("Table").FirstOrDefault(Function(x) x.@Name = tableName)
            Return t?.@Part
        End Function

        ''' <summary>Raises a data event for the table's own part, and for the project where its global handler is on.</summary>
        Friend Sub RaiseDataEvent(table As DataTable, name As String, e As Object)
            Dim part As String = If(table.ServingPart, TablePart(table.Name))
            If table.ServedForm IsNot Nothing Then e.GetType().GetProperty("Form")?.SetValue(e, table.ServedForm)
            If part IsNot Nothing Then Invoke(part & ":" & name, e)
            Dim flag As PropertyInfo = GetType(GlobalHandler).GetProperty(name)
            If flag IsNot Nothing AndAlso CBool(flag.GetValue(table.GlobalHandler)) Then RaiseProjectEvent(name, e)
        End Sub

        ''' <summary>Rows related through a Relation of project/*.xml (children, or the parent).</summary>
        Friend Function RelatedRows(row As DataRow, other As String, children As Boolean) As List(Of DataRow)
            Dim me_ As String = row.DataTable.Name
            For Each rel As XElement In Definition.Elements("Relation")
                If children AndAlso rel.@Parent = me_ AndAlso rel.@Child = other Then
                    Return OO_00oOO.DataTables(other).Select(String.Format("[{0}] = '{1}'", rel.@ChildCol, CStr(row(rel.@ParentCol)).Replace("'", "''")))
                ElseIf Not children AndAlso rel.@Child = me_ AndAlso rel.@Parent = other Then
                    Return OO_00oOO.DataTables(other).Select(String.Format("[{0}] = '{1}'", rel.@ParentCol, CStr(row(rel.@ChildCol)).Replace("'", "''")))
                End If
            Next
            Return New List(Of DataRow)
        End Function

        Friend Function FindMenuItem(name As String) As ToolStripItem
            Return DirectCast(MainWindow, MainWindow).FindItem(name)
        End Function

        ''' <summary>Notes every key press and mouse move of the program, for LastInputTickCount.</summary>
        Private Class InputWatcher
            Implements IMessageFilter
            Public Shared ReadOnly Instance As New InputWatcher
            Private lastPointer As Point = Control.MousePosition
            Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
                ' A mouse move counts only where the pointer really moved (windows opening under it send moves too).
                Dim moved As Boolean = m.Msg = &H200 AndAlso Control.MousePosition <> lastPointer
                lastPointer = Control.MousePosition
                If moved OrElse (m.Msg >= &H100 AndAlso m.Msg <= &H109) OrElse (m.Msg > &H200 AndAlso m.Msg <= &H20E) Then
                    LastInputTick = Environment.TickCount
                End If
                Return False
            End Function
        End Class
    End Module

    ''' <summary>The main window: the menu of project/*.xml, the host's 增加行 command (a new row in the
    ''' shown main table, as the host's own table commands do) and a tab with a grid for each main table.</summary>
    Friend Class MainWindow
        Inherits System.Windows.Forms.Form
        Private ReadOnly menuBar As New MenuStrip
        Public ReadOnly AddRow As New ToolStripButton("增加行") With {.Name = "增加行"}
        Friend ReadOnly Tabs As New TabControl With {.Dock = DockStyle.Fill}

        Public Sub New()
            Text = IO.Path.GetFileName(OO_00oOO.ProjectPath.TrimEnd("\"c))
            Width = 1000
            Height = 700
            StartPosition = FormStartPosition.Manual
            Location = New Point(0, 130)
            Dim m As XElement = Host.Definition.Element("Menu")
            If m IsNot Nothing Then
                For Each g As XElement In m.Elements()
                    menuBar.Items.Add(MenuItem(g))
                Next
            End If
            For Each dt As DataTable In OO_00oOO.DataTables
                Dim page As New TabPage(dt.Name) With {.Name = dt.Name}
                Dim t As New Table(dt.Name, dt)
                t.Grid.Dock = DockStyle.Fill
                page.Controls.Add(t.Grid)
                Tabs.TabPages.Add(page)
                OO_00oOO.Tables.Add(t)
                If Host.MainTable Is Nothing Then Host.MainTable = t
            Next
            AddHandler Tabs.SelectedIndexChanged, Sub() Host.MainTable = OO_00oOO.Tables(Tabs.SelectedTab.Name)
            AddHandler AddRow.Click, Sub() Host.MainTable.AddNew()
            Controls.Add(Tabs)
            Dim bar As New ToolStrip
            bar.Items.Add(AddRow)
            Controls.Add(bar)
            Controls.Add(menuBar)
            MainMenuStrip = menuBar
        End Sub

        Private Function MenuItem(x As XElement) As ToolStripMenuItem
            Dim item As New ToolStripMenuItem(If(x.@Text, x.@Name)) With {.Name = x.@Name}
            For Each c As XElement In x.Elements()
                item.DropDownItems.Add(MenuItem(c))
            Next
            If x.@Click IsNot Nothing Then
                AddHandler item.Click, Sub() Host.Invoke(x.@Click, If(x.Parent.Name = "SplitButton", New RibbonSplitButtonEventArgs(), CObj(New RibbonButtonEventArgs())))
            End If
            Return item
        End Function

        Friend Function FindItem(name As String) As ToolStripItem
            Dim found As ToolStripItem = Find(menuBar.Items, name)
            If found Is Nothing Then Throw New ArgumentException("No menu item named " & name)
            Return found
        End Function

        Private Shared Function Find(items As ToolStripItemCollection, name As String) As ToolStripItem
            For Each item As ToolStripItem In items
                If item.Name = name Then Return item
                Dim inner As ToolStripItem = If(TypeOf item Is ToolStripMenuItem, Find(DirectCast(item, ToolStripMenuItem).DropDownItems, name), Nothing)
                If inner IsNot Nothing Then Return inner
            Next
            Return Nothing
        End Function

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            If Me Is Host.MainWindow Then Host.Close()
            MyBase.OnFormClosing(e)
        End Sub
    End Class

End Namespace
