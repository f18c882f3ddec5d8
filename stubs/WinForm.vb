' Stand-in for the host platform, written from the project's calls: the project's forms
' (Forms, WinForm.Form) and the strips (menus) on them. Controls: WinFormControls.vb, WinFormViews.vb.
'
' Form definitions are elements of project/*.xml (root <Project>); no coordinates, the controls
' flow in reading order, and input controls get a caption label (Caption, else Name):
'   <Form Name="Login" Text="title" Width="640" Height="480" AfterLoad="016_My:AfterLoad"
'         BeforeClose=".." AfterClose=".." TimerTick=".." DropDownClosed=".." AutoOpen="True (opens with the project)"
'         ContextMenu="a Strip's Name (the form's right-click menu)">
'     <Control Name="UserName" Type="ComboBox" Caption=".." Text=".." Value=".." ComboList="a|b"
'              DataTable="fangwuTable" DisplayField="fwName" Filter=".." Sort=".."
'              BindingField="table.column" Width=".." Height=".." Enabled="False" Visible="False"
'              Click=".." ValueChanged=".." .. />
'     <Control Name="Table1" Type="Table" DataTable="Login" Part="016_My" Filter=".." />
'       (Part="006_My 002_part": each grid event goes to the first of these parts that has its handler)
'     <Control Name="Table1" Type="Table" MainTable="shebei" />  (the main table itself, shown in the form)
'     <Control Name="Panel1" Type="Panel"><Control .. /></Control>
'     <Control Name="SplitContainer1" Type="SplitContainer"><Panel1><Control/></Panel1><Panel2/></Control>
'     <Control Name="TabControl1" Type="TabControl"><Page Name="p1" Text=".."><Control/></Page></Control>
'     <Control Name="TopicBar1" Type="TopicBar" LinkClick=".."><Page Name=".." Text=".."><Link Name=".." Text=".."/></Page></Control>
'     <Control Name="Tree1" Type="TreeView"><Node Name="key" Text=".."><Node .. /></Node></Control>
'     <Control Name="DropBox1" Type="DropDownBox" DropForm="收费备注" DropDownOpening=".." />
'     <Strip Name="menu" Type="ContextMenu|Menu|Toolbar" ItemClick=".." Opening="..">
'       <Item Name="a" Text=".." Click=".." Type="Separator"><Item .. /></Item>
'     </Strip>
'   </Form>
' Type is the WinForm class name (Button, TextBox, Label, CheckBox, RadioButton, ComboBox, ListBox,
' DateTimePicker, NumericComboBox, DropDownBox, FontPicker, PictureBox, ProgressBar, WebBrowser,
' Panel, SplitContainer, TabControl, TreeView, ListView, Chart, TopicBar, RecordGrid, Table).
' An event attribute holds a handler "part:Method" (bare "Method" = part 001); the handler gets the
' event args its parameter type names, filled with Form, Sender and the event's values.
' Control events: Click DoubleClick TextChanged ValueChanged Enter Leave KeyDown KeyUp KeyPress
' MouseDown MouseUp MouseClick MouseDoubleClick Formatting, and per type CheckedChanged,
' SelectedIndexChanged, SelectedIndexChanging (tabs), DropDownOpening, DropDownClosed,
' AfterSelectNode, NodeMouseClick, NodeMouseDoubleClick, AfterLabelEdit, LinkClick.
Imports System.Reflection
Imports SWF = System.Windows.Forms

Namespace Foxtable

    Public Class FormCollection
        Inherits NamedCollection(Of WinForm.Form)

        Friend Sub New()
            MyBase.New("form", Function(f) f.Name)
        End Sub

        Friend Sub Load(definition As XElement)
            Clear()
            For Each x As XElement In definition.Elements("Form")
                Add(New WinForm.Form(x))
            Next
        End Sub
    End Class

End Namespace

Namespace Foxtable.WinForm

    Public Class Form
        Friend ReadOnly Definition As XElement
        Private window As SWF.Form
        Private body As SWF.FlowLayoutPanel
        Private timer As SWF.Timer
        Private textValue As String
        Private timerOn As Boolean
        Private timerMs As Integer = 1000
        Friend ReadOnly Items As New Dictionary(Of String, ControlBase)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly StripList As New Dictionary(Of String, Strip)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>True while the controls are made: their initial values raise no events.</summary>
        Friend Building As Boolean

        Public ReadOnly Property Name As String
        Public ReadOnly Property Opened As Boolean
        Public ReadOnly Property Controls As FormControls
        Public ReadOnly Property Strips As FormStrips
        Public ReadOnly Property Page As New FormPage
        ''' <summary>The box that dropped this form down, while the form is open (hidden once the drop-down closes).</summary>
        Public Property DropDownBox As DropDownBox
        ''' <summary>No grid cell drops a form down here.</summary>
        Public ReadOnly Property DropTable As Foxtable.Table

        Friend Sub New(definition As XElement)
            Me.Definition = definition
            Name = definition.@Name
            textValue = If(definition.@Text, Name)
            Controls = New FormControls(Me)
            Strips = New FormStrips(Me)
        End Sub

        Public Property Text As String
            Get
                Return If(window Is Nothing, textValue, window.Text)
            End Get
            Set(value As String)
                textValue = value
                If window IsNot Nothing Then window.Text = value
            End Set
        End Property

        Public ReadOnly Property BaseForm As SWF.Form
            Get
                Build()
                Return window
            End Get
        End Property

        Public Property TimerEnabled As Boolean
            Get
                Return timerOn
            End Get
            Set(value As Boolean)
                timerOn = value
                If timer IsNot Nothing Then timer.Enabled = value AndAlso Opened
            End Set
        End Property

        Public Property TimerInterval As Integer
            Get
                Return timerMs
            End Get
            Set(value As Integer)
                timerMs = value
                If timer IsNot Nothing Then timer.Interval = Math.Max(1, value)
            End Set
        End Property

        Public Sub Open()
            Open(Integer.MaxValue, Integer.MaxValue)
        End Sub

        ''' <summary>Shows the form non-modally at (x, y); Integer.MaxValue centres it.</summary>
        Public Sub Open(x As Integer, y As Integer)
            If Opened Then
                window.Show()
                window.Activate()
                Exit Sub
            End If
            Dim built As Boolean = window IsNot Nothing
            Build()
            ' A form made before (its controls read while closed) makes its own query tables anew too.
            If built Then
                For Each t As Table In Items.Values.OfType(Of Table)().Where(Function(c) c.Def.@Query IsNot Nothing).ToList()
                    t.Refill()
                Next
            End If
            If x = Integer.MaxValue OrElse y = Integer.MaxValue Then
                window.StartPosition = SWF.FormStartPosition.CenterScreen
            Else
                window.StartPosition = SWF.FormStartPosition.Manual
                window.Location = New Point(x, y)
            End If
            window.Show()
            _Opened = True
            timer.Interval = Math.Max(1, timerMs)
            timer.Enabled = timerOn
            Fire(Definition.@AfterLoad, Me, Nothing)
        End Sub

        Public Sub Show()
            Open()
        End Sub

        Public Sub Close()
            If window Is Nothing Then Exit Sub
            If Opened Then window.Close() Else Teardown()
        End Sub

        ''' <summary>The form's text and its controls' values, as a document to print.</summary>
        Public Function GernatePrintDoc() As PrintDoc
            Dim doc As New PrintDoc
            doc.Text.AppendLine(Text)
            For Each c As ControlBase In Items.Values
                If TypeOf c Is Button Then Continue For
                If TypeOf c Is Table Then
                    ' A grid prints its rows as shown, one line each.
                    Dim t As Foxtable.Table = DirectCast(c, Table).Table
                    For Each r As Foxtable.Row In t.Rows
                        doc.Text.AppendLine(String.Join(vbTab, t.Grid.Columns.Cast(Of SWF.DataGridViewColumn).Where(Function(col) col.Visible).Select(Function(col) CStr(If(r(col.Name), "")))))
                    Next
                    Continue For
                End If
                doc.Text.AppendLine(c.Name & ": " & CStr(If(c.Value, "")))
            Next
            Return doc
        End Function

        ''' <summary>Makes the window and its controls from the definition, once per opening.</summary>
        Friend Sub Build()
            If window IsNot Nothing Then Exit Sub
            Building = True
            window = New SWF.Form With {.Text = textValue, .Name = Name,
                .Width = If(CInt(If(Definition.@Width, "0")) > 0, CInt(Definition.@Width), 800),
                .Height = If(CInt(If(Definition.@Height, "0")) > 0, CInt(Definition.@Height), 600)}
            body = New SWF.FlowLayoutPanel With {.Dock = SWF.DockStyle.Fill, .AutoScroll = True}
            window.Controls.Add(body)
            For Each s As XElement In Definition.Elements("Strip")
                Strips.Make(s.@Name, s)
            Next
            body.BringToFront()
            AddControls(body, Definition)
            ' The form's ContextMenu is its right-click menu, on the form and on each of its controls.
            If Definition.@ContextMenu IsNot Nothing Then SetMenu(window, DirectCast(StripList(Definition.@ContextMenu).Base, SWF.ContextMenuStrip))
            timer = New SWF.Timer
            AddHandler timer.Tick, Sub() Fire(Definition.@TimerTick, Me, Nothing)
            AddHandler window.FormClosing, Sub() Fire(Definition.@BeforeClose, Me, Nothing)
            AddHandler window.FormClosed, Sub()
                                              Fire(Definition.@AfterClose, Me, Nothing)
                                              Teardown()
                                          End Sub
            For Each c As ControlBase In Items.Values.ToList()
                c.Loaded()
            Next
            Building = False
        End Sub

        Private Shared Sub SetMenu(c As SWF.Control, menu As SWF.ContextMenuStrip)
            If c.ContextMenuStrip Is Nothing Then c.ContextMenuStrip = menu
            For Each child As SWF.Control In c.Controls
                SetMenu(child, menu)
            Next
        End Sub

        ''' <summary>The control or strip of that name (the form makes its controls first, if not yet); an error if none.</summary>
        Friend Function Find(Of T)(list As Dictionary(Of String, T), name As String, kind As String) As T
            Build()
            Dim found As T = Nothing
            If Not list.TryGetValue(name, found) Then Throw New ArgumentException("No " & kind & " named " & name & " on form " & Me.Name)
            Return found
        End Function

        ''' <summary>Whether the list has that name (the form makes its controls first, if not yet).</summary>
        Friend Function Has(Of T)(list As Dictionary(Of String, T), name As String) As Boolean
            Build()
            Return list.ContainsKey(name)
        End Function

        ''' <summary>Makes the Control elements under a definition element and puts them in a container.</summary>
        Friend Sub AddControls(container As SWF.Control, parent As XElement)
            For Each x As XElement In parent.Elements("Control")
                Dim t As Type = GetType(Form).Assembly.GetType("Foxtable.WinForm." & x.@Type)
                If t Is Nothing OrElse Not GetType(ControlBase).IsAssignableFrom(t) Then Throw New ArgumentException("Unknown control type " & x.@Type & " of " & x.@Name)
                Dim c As ControlBase = DirectCast(Activator.CreateInstance(t, True), ControlBase)
                Items(x.@Name) = c
                c.Init(Me, x)
                Dim placed As SWF.Control = c.Base
                If c.HasCaption Then
                    ' The caption stays on the line of its control.
                    placed = New SWF.FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Margin = New SWF.Padding(0)}
                    placed.Controls.Add(New SWF.Label With {.Text = If(x.@Caption, x.@Name), .AutoSize = True, .Margin = New SWF.Padding(3, 8, 0, 3)})
                    placed.Controls.Add(c.Base)
                End If
                container.Controls.Add(placed)
            Next
        End Sub

        Private Sub Teardown()
            If window Is Nothing Then Exit Sub
            ' A drop-down form closes with the form that owns its box.
            For Each f As Form In OO_00oOO.Forms
                If f.DropDownBox IsNot Nothing AndAlso f.DropDownBox.Owner Is Me Then f.Close()
            Next
            For Each c As ControlBase In Items.Values
                c.Unbind()
            Next
            ' A closed form's grids let go of their rows (a built table is emptied and remade on the next opening).
            For Each t As Table In Items.Values.OfType(Of Table)()
                If t.Def.@MainTable IsNot Nothing Then
                    ' A main table shown in the form gets back the filter it had.
                    t.Table.Filter = t.KeptFilter
                    Continue For
                End If
                Dim view As IDisposable = TryCast(t.Table.Binding.DataSource, IDisposable)
                t.Table.Binding.DataSource = Nothing
                view?.Dispose()
            Next
            timer.Dispose()
            Dim w As SWF.Form = window
            window = Nothing
            _Opened = False
            Items.Clear()
            StripList.Clear()
            DropDownBox = Nothing
            If Not w.IsDisposed Then w.Dispose()
        End Sub

    End Class

    ''' <summary>Raising the handlers that the definitions name.</summary>
    Friend Module FormEvents
        ''' <summary>Calls a handler with the args its parameter takes, filled with the form, sender and named values.</summary>
        Friend Function Fire(reference As String, form As Form, sender As Object, ParamArray values() As Object) As Object
            If String.IsNullOrEmpty(reference) OrElse (form IsNot Nothing AndAlso form.Building) Then Return Nothing
            Dim m As MethodInfo = Host.FindHandler(reference)
            If m Is Nothing Then Return Nothing
            Dim e As Object = Nothing
            Dim ps() As ParameterInfo = m.GetParameters()
            If ps.Length > 0 Then
                e = Activator.CreateInstance(ps(0).ParameterType)
                SetArg(e, "Form", form)
                SetArg(e, "Sender", sender)
                For i As Integer = 0 To values.Length - 2 Step 2
                    SetArg(e, CStr(values(i)), values(i + 1))
                Next
            End If
            Host.Invoke(m, e)
            Return e
        End Function

        Private Sub SetArg(e As Object, name As String, value As Object)
            Dim p As PropertyInfo = e.GetType().GetProperty(name)
            If p Is Nothing OrElse Not p.CanWrite Then Exit Sub
            If value Is Nothing OrElse p.PropertyType.IsInstanceOfType(value) Then
                p.SetValue(e, value)
            ElseIf p.PropertyType Is GetType(String) Then
                p.SetValue(e, CStr(value))
            End If
        End Sub

        Friend Function GetArg(e As Object, name As String) As Object
            If e Is Nothing Then Return Nothing
            Dim p As PropertyInfo = e.GetType().GetProperty(name)
            Return If(p Is Nothing, Nothing, p.GetValue(e))
        End Function
    End Module

    Public Class FormPage
        Public Property LeftMargin As Integer
        Public Property RightMargin As Integer
        Public Property TopMargin As Integer
        Public Property BottomMargin As Integer
    End Class

    Public Class FormControls
        Private ReadOnly form As Form

        Friend Sub New(form As Form)
            Me.form = form
        End Sub

        ''' <summary>A control of the form; a form not opened yet makes its controls now, and Open shows them.</summary>
        Default Public ReadOnly Property Item(name As Object) As Object
            Get
                Return form.Find(form.Items, CStr(name), "control")
            End Get
        End Property

        Public Function Contains(name As Object) As Boolean
            Return form.Has(form.Items, CStr(name))
        End Function
    End Class

    Public Class FormStrips
        Private ReadOnly form As Form

        Friend Sub New(form As Form)
            Me.form = form
        End Sub

        Default Public ReadOnly Property Item(name As String) As Strip
            Get
                Return form.Find(form.StripList, name, "strip")
            End Get
        End Property

        Public Function Contains(name As String) As Boolean
            Return form.Has(form.StripList, name)
        End Function

        ''' <summary>A new empty strip; its handlers come from a Strip element of that name, if the form has one.</summary>
        Public Function Add(name As String, type As StripTypeEnum2, dock As SWF.DockStyle) As Strip
            form.Build()
            Dim x As XElement = form.Definition.Elements("Strip").FirstOrDefault(Function(s) s.@Name = name)
            Dim def As New XElement("Strip", New XAttribute("Name", name), New XAttribute("Type", type.ToString()))
            If x IsNot Nothing Then def.Add(x.Attributes().Where(Function(a) a.Name <> "Name" AndAlso a.Name <> "Type"))
            Return Make(name, def)
        End Function

        Friend Function Make(name As String, def As XElement) As Strip
            Dim old As Strip = Nothing
            If form.StripList.TryGetValue(name, old) Then old.Base.Dispose()
            Dim s As New Strip(form, def)
            form.StripList(name) = s
            If Not TypeOf s.Base Is SWF.ContextMenuStrip Then form.BaseForm.Controls.Add(s.Base)
            Return s
        End Function
    End Class

    ''' <summary>A context menu, menu bar or tool bar of a form.</summary>
    Public Class Strip
        Friend ReadOnly Base As SWF.ToolStrip
        Friend ReadOnly Owner As Form
        Friend ReadOnly Definition As XElement
        Public ReadOnly Property Name As String
        Public ReadOnly Property Items As StripItems

        Friend Sub New(form As Form, def As XElement)
            Owner = form
            Definition = def
            Name = def.@Name
            Select Case def.@Type
                Case "Menu", "MenuBar"
                    Base = New SWF.MenuStrip With {.Dock = SWF.DockStyle.Top}
                Case "Toolbar", "ToolBar"
                    Base = New SWF.ToolStrip With {.Dock = SWF.DockStyle.Top}
                Case Else
                    Base = New SWF.ContextMenuStrip
                    AddHandler DirectCast(Base, SWF.ContextMenuStrip).Opening, Sub() Fire(def.@Opening, form, Me, "Strip", Me)
            End Select
            Base.Name = Name
            Items = New StripItems(Me, Base.Items)
            For Each x As XElement In def.Elements("Item")
                Items.Make(x)
            Next
        End Sub

        Public Sub Close()
            If TypeOf Base Is SWF.ToolStripDropDown Then DirectCast(Base, SWF.ToolStripDropDown).Close()
        End Sub

        Friend Sub Clicked(item As StripItem)
            Fire(If(item.Definition?.@Click, Definition.@ItemClick), Owner, Me, "Strip", Me, "StripItem", item)
        End Sub
    End Class

    Public Class StripItems
        Private ReadOnly strip As Strip
        Private ReadOnly list As SWF.ToolStripItemCollection

        Friend Sub New(strip As Strip, list As SWF.ToolStripItemCollection)
            Me.strip = strip
            Me.list = list
        End Sub

        ''' <summary>An item by name: among these items first, then among their sub-items.</summary>
        Default Public ReadOnly Property Item(name As String) As StripItem
            Get
                Dim found() As SWF.ToolStripItem = list.Find(name, False)
                If found.Length = 0 Then found = list.Find(name, True)
                If found.Length = 0 Then Throw New ArgumentException("No strip item named " & name)
                Return DirectCast(found(0).Tag, StripItem)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        Public Function Add(name As String, text As String, Optional image As String = "", Optional type As StripItemTypeEnum = StripItemTypeEnum.Button, Optional beginGroup As Boolean = False) As StripItem
            If beginGroup Then list.Add(New SWF.ToolStripSeparator)
            Return Make(New XElement("Item", New XAttribute("Name", name), New XAttribute("Text", text)))
        End Function

        Friend Function Make(x As XElement) As StripItem
            Dim it As New StripItem(strip, x)
            list.Add(it.Base)
            Return it
        End Function
    End Class

    Public Class StripItem
        Friend ReadOnly Base As SWF.ToolStripItem
        Friend ReadOnly Definition As XElement
        Private ReadOnly subItems As StripItems

        Friend Sub New(strip As Strip, x As XElement)
            Definition = x
            If x.@Type = "Separator" Then
                Base = New SWF.ToolStripSeparator
            ElseIf TypeOf strip.Base Is SWF.ContextMenuStrip OrElse TypeOf strip.Base Is SWF.MenuStrip OrElse x.Elements("Item").Any() Then
                Dim mi As New SWF.ToolStripMenuItem(If(x.@Text, x.@Name))
                subItems = New StripItems(strip, mi.DropDownItems)
                Base = mi
            Else
                Base = New SWF.ToolStripButton(If(x.@Text, x.@Name))
            End If
            Base.Name = x.@Name
            Base.Tag = Me
            If subItems IsNot Nothing Then
                For Each c As XElement In x.Elements("Item")
                    subItems.Make(c)
                Next
            End If
            AddHandler Base.Click, Sub()
                                       If subItems Is Nothing OrElse subItems.Count = 0 Then strip.Clicked(Me)
                                   End Sub
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Base.Name
            End Get
        End Property

        Public Property Text As String
            Get
                Return Base.Text
            End Get
            Set(value As String)
                Base.Text = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return Base.Available
            End Get
            Set(value As Boolean)
                Base.Available = value
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return Base.Enabled
            End Get
            Set(value As Boolean)
                Base.Enabled = value
            End Set
        End Property

        Public ReadOnly Property Items As StripItems
            Get
                Return subItems
            End Get
        End Property

        ''' <summary>Raises the item's click as a user's click does.</summary>
        Public Sub PerformClick()
            Base.PerformClick()
        End Sub
    End Class

End Namespace
