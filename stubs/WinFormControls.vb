' Stand-in for the host platform, written from the project's calls: the form controls, each a
' real WinForms control made from its <Control> element (format: top of WinForm.vb).
Imports SWF = System.Windows.Forms
Imports SD = System.Data

Namespace Foxtable.WinForm

    ''' <summary>What every control has: name, text and value, looks, events, and its BindingField.</summary>
    Public MustInherit Class ControlBase
        Friend Base As SWF.Control
        Friend Owner As Form
        Friend Def As XElement
        Private lastValue As Object
        Private quiet As Boolean
        Private bindTable As Foxtable.Table
        Private bindCol As String
        Private bindSpec As String
        Private visibleValue As Boolean = True
        Private tip As SWF.ToolTip
        Private errors As SWF.ErrorProvider
        Private stripValue As Strip
        Private readOnlyValue As Object

        Friend MustOverride Function MakeBase() As SWF.Control

        ''' <summary>Input controls get a caption label before them.</summary>
        Friend Overridable ReadOnly Property HasCaption As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>The control whose keys, mouse and focus events are the control's events.</summary>
        Friend Overridable ReadOnly Property EventSource As SWF.Control
            Get
                Return Base
            End Get
        End Property

        Friend Sub Init(form As Form, x As XElement)
            Owner = form
            Def = x
            Base = MakeBase()
            Base.Name = x.@Name
            If x.@Width IsNot Nothing Then Base.Width = CInt(x.@Width)
            If x.@Height IsNot Nothing Then Base.Height = CInt(x.@Height)
            If x.@Text IsNot Nothing Then Text = x.@Text
            Setup()
            If x.@Value IsNot Nothing Then Value = x.@Value
            If x.@Enabled = "False" Then Enabled = False
            If x.@Visible = "False" Then Visible = False
            Dim s As SWF.Control = EventSource
            AddHandler s.Click, Sub() Raise("Click")
            AddHandler s.DoubleClick, Sub() Raise("DoubleClick")
            AddHandler s.TextChanged, Sub() Raise("TextChanged")
            AddHandler s.Enter, Sub() Raise("Enter")
            AddHandler s.Leave, Sub() Raise("Leave")
            AddHandler s.Validated, Sub() CheckValue()
            AddHandler s.KeyDown, Sub(o, k) KeyEvent("KeyDown", k)
            AddHandler s.KeyUp, Sub(o, k) KeyEvent("KeyUp", k)
            AddHandler s.KeyPress, Sub(o, k)
                                       If CBool(If(GetArg(Raise("KeyPress", "KeyChar", k.KeyChar), "Cancel"), False)) Then k.Handled = True
                                   End Sub
            For Each name As String In {"MouseDown", "MouseUp", "MouseClick", "MouseDoubleClick"}
                Dim n As String = name
                Dim h As SWF.MouseEventHandler = Sub(o, m) Raise(n, "Button", m.Button, "X", m.X, "Y", m.Y)
                GetType(SWF.Control).GetEvent(n).AddEventHandler(s, h)
            Next
            lastValue = Value
        End Sub

        ''' <summary>The type's own attributes and events.</summary>
        Friend Overridable Sub Setup()
        End Sub

        ''' <summary>Called when all the form's controls exist: binds the BindingField, formats the text.</summary>
        Friend Sub Loaded()
            If Def.@BindingField IsNot Nothing Then
                BindingField = Def.@BindingField
            ElseIf Def.@Formatting IsNot Nothing Then
                ShowFormatted(Value)
            End If
            lastValue = Value
        End Sub

        Private Sub KeyEvent(name As String, k As SWF.KeyEventArgs)
            If CBool(If(GetArg(Raise(name, "KeyCode", k.KeyCode), "Cancel"), False)) Then
                k.Handled = True
                k.SuppressKeyPress = True
            End If
        End Sub

        ''' <summary>Calls the handler the definition names for the event; returns the args it got.</summary>
        Friend Function Raise(evt As String, ParamArray values() As Object) As Object
            ' A click remakes the tables its Refill names first, so that its handler sees them.
            If evt = "Click" AndAlso Owner IsNot Nothing Then
                For Each t As Table In Owner.Items.Values.OfType(Of Table)().Where(Function(x) If(x.Def.@Refill, "").Split(" "c).Contains(Def.@Name)).ToList()
                    t.Refill()
                Next
            End If
            Return Fire(Def.Attribute(evt)?.Value, Owner, Me, values)
        End Function

        ''' <summary>After a change of value: writes it to the bound column and raises ValueChanged.</summary>
        Friend Sub CheckValue()
            If quiet OrElse Owner Is Nothing Then Exit Sub
            Dim v As Object = Value
            If Equals(v, lastValue) Then Exit Sub
            lastValue = v
            If Owner.Building Then Exit Sub
            Push()
            Raise("ValueChanged")
        End Sub

        Private Sub Push()
            If bindTable Is Nothing OrElse bindTable.Current Is Nothing Then Exit Sub
            Dim v As Object = Value
            quiet = True
            Try
                bindTable.Current(bindCol) = If(v Is Nothing OrElse (TypeOf v Is String AndAlso CStr(v) = ""), DBNull.Value, v)
            Finally
                quiet = False
            End Try
        End Sub

        ''' <summary>Shows the bound column of the table's current row.</summary>
        Private Sub Pull()
            If quiet Then Exit Sub
            quiet = True
            Try
                Dim raw As Object = If(bindTable.Current Is Nothing, Nothing, bindTable.Current(bindCol))
                If IsDBNull(raw) Then raw = Nothing
                If Def.@Formatting IsNot Nothing Then ShowFormatted(raw) Else Value = raw
                lastValue = Value
            Finally
                quiet = False
            End Try
        End Sub

        Private Sub ShowFormatted(raw As Object)
            ' Formatting runs whenever the value is shown, also while the form is made (no form passed, so it is not held back).
            Dim e As Object = Fire(Def.@Formatting, Nothing, Me, "Form", Owner, "Value", raw, "Text", CStr(If(raw, "")))
            Text = CStr(If(GetArg(e, "Text"), If(raw, "")))
        End Sub

        Private Sub SourceChanged(sender As Object, e As EventArgs)
            Pull()
        End Sub

        Friend Sub Unbind()
            If bindTable Is Nothing Then Exit Sub
            RemoveHandler bindTable.Binding.CurrentChanged, AddressOf SourceChanged
            RemoveHandler bindTable.Binding.ListChanged, AddressOf SourceChanged
            bindTable = Nothing
        End Sub

        ''' <summary>"table.column": the control shows and edits that column of the table's current row.</summary>
        Public Property BindingField As String
            Get
                Return bindSpec
            End Get
            Set(value As String)
                Unbind()
                bindSpec = value
                If String.IsNullOrEmpty(value) Then Exit Property
                Dim i As Integer = value.IndexOf("."c)
                bindTable = OO_00oOO.Tables(value.Substring(0, i))
                bindCol = value.Substring(i + 1)
                AddHandler bindTable.Binding.CurrentChanged, AddressOf SourceChanged
                AddHandler bindTable.Binding.ListChanged, AddressOf SourceChanged
                Pull()
            End Set
        End Property

        ''' <summary>Writes the control's value to its bound column now.</summary>
        Public Sub WriteValue()
            Push()
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Def.@Name
            End Get
        End Property

        Public Overridable Property Text As String
            Get
                Return Base.Text
            End Get
            Set(value As String)
                Base.Text = value
                CheckValue()
            End Set
        End Property

        ''' <summary>The text, or Nothing when empty.</summary>
        Public Overridable Property Value As Object
            Get
                Return If(Text = "", Nothing, Text)
            End Get
            Set(value As Object)
                Text = If(value Is Nothing OrElse IsDBNull(value), "", CStr(value))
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

        Public Property Visible As Boolean
            Get
                Return visibleValue
            End Get
            Set(value As Boolean)
                visibleValue = value
                Base.Visible = value
            End Set
        End Property

        Public Property Top As Integer
            Get
                Return Base.Top
            End Get
            Set(value As Integer)
                Base.Top = value
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return Base.Width
            End Get
            Set(value As Integer)
                Base.Width = value
            End Set
        End Property

        Public Property Height As Integer
            Get
                Return Base.Height
            End Get
            Set(value As Integer)
                Base.Height = value
            End Set
        End Property

        Public Property ForeColor As Color
            Get
                Return Base.ForeColor
            End Get
            Set(value As Color)
                Base.ForeColor = value
            End Set
        End Property

        Public Property BackColor As Color
            Get
                Return Base.BackColor
            End Get
            Set(value As Color)
                Base.BackColor = value
            End Set
        End Property

        Public Property Font As Font
            Get
                Return Base.Font
            End Get
            Set(value As Font)
                Base.Font = value
            End Set
        End Property

        Public Property [ReadOnly] As Object
            Get
                Return readOnlyValue
            End Get
            Set(value As Object)
                readOnlyValue = value
                If TypeOf Base Is SWF.TextBoxBase Then DirectCast(Base, SWF.TextBoxBase).ReadOnly = CBool(value)
            End Set
        End Property

        Public Property ContextStrip As Strip
            Get
                Return stripValue
            End Get
            Set(value As Strip)
                stripValue = value
                EventSource.ContextMenuStrip = TryCast(value?.Base, SWF.ContextMenuStrip)
            End Set
        End Property

        ''' <summary>The error mark shown beside the control ("" clears it).</summary>
        Public Property [Error] As String
            Get
                Return If(errors Is Nothing, "", errors.GetError(Base))
            End Get
            Set(value As String)
                If errors Is Nothing Then errors = New SWF.ErrorProvider
                errors.SetError(Base, value)
            End Set
        End Property

        Public Property ToolTip As String
            Get
                Return If(tip Is Nothing, "", tip.GetToolTip(EventSource))
            End Get
            Set(value As String)
                If tip Is Nothing Then tip = New SWF.ToolTip
                tip.SetToolTip(EventSource, value)
            End Set
        End Property

        Public Sub ShowToolTip(text As String)
            If tip Is Nothing Then tip = New SWF.ToolTip
            tip.Show(text, EventSource, 0, EventSource.Height, 3000)
        End Sub

        Public Sub HideToolTip()
            If tip IsNot Nothing Then tip.Hide(EventSource)
        End Sub

        Public Sub ShowContextStrip(x As Integer, y As Integer, strip As Strip)
            DirectCast(strip.Base, SWF.ContextMenuStrip).Show(EventSource, New Point(x, y))
        End Sub

        Public Sub [Select]()
            EventSource.Select()
        End Sub

        ''' <summary>Selects the text of a text, combo, numeric or drop-down box (the code calls it on e.Sender when it gets focus).</summary>
        Public Sub SelectAll()
            Dim s As SWF.Control = EventSource
            If TypeOf s Is SWF.TextBoxBase Then
                DirectCast(s, SWF.TextBoxBase).SelectAll()
            ElseIf TypeOf s Is SWF.ComboBox Then
                DirectCast(s, SWF.ComboBox).SelectAll()
            ElseIf TypeOf s Is SWF.UpDownBase Then
                DirectCast(s, SWF.UpDownBase).Select(0, s.Text.Length)
            End If
        End Sub

        ''' <summary>Raises the control's Click as a user's click does, if it is enabled.</summary>
        Public Sub PerformClick()
            If Base.Enabled Then Raise("Click")
        End Sub

        Public Property Image As Image
            Get
                If TypeOf Base Is SWF.ButtonBase Then Return DirectCast(Base, SWF.ButtonBase).Image
                If TypeOf Base Is SWF.PictureBox Then Return DirectCast(Base, SWF.PictureBox).Image
                Return Base.BackgroundImage
            End Get
            Set(value As Image)
                If TypeOf Base Is SWF.ButtonBase Then
                    DirectCast(Base, SWF.ButtonBase).Image = value
                ElseIf TypeOf Base Is SWF.PictureBox Then
                    DirectCast(Base, SWF.PictureBox).Image = value
                Else
                    Base.BackgroundImage = value
                End If
            End Set
        End Property

        ''' <summary>An image file: a path, or a name in the project's Images folder.</summary>
        Public WriteOnly Property ImageFile As String
            Set(value As String)
                Image = LoadImage(value)
            End Set
        End Property

        Friend Shared Function LoadImage(file As String) As Image
            If String.IsNullOrEmpty(file) Then Return Nothing
            If IO.File.Exists(Host.LocalPath(file)) Then Return Image.FromFile(Host.LocalPath(file))
            Return OO_00oOO.GetImage(file)
        End Function
    End Class

    Public Class Button
        Inherits ControlBase
        Friend Overrides Function MakeBase() As SWF.Control
            Return New SWF.Button With {.AutoSize = True}
        End Function
    End Class

    Public Class Label
        Inherits ControlBase
        Friend Overrides Function MakeBase() As SWF.Control
            Return New SWF.Label With {.AutoSize = True, .Margin = New SWF.Padding(3, 8, 3, 3)}
        End Function
    End Class

    Public Class TextBox
        Inherits ControlBase
        Friend Overrides ReadOnly Property HasCaption As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Overrides Function MakeBase() As SWF.Control
            Return New SWF.TextBox With {.Width = 160, .Multiline = Def.@Multiline = "True", .PasswordChar = If(Def.@PasswordChar Is Nothing, ChrW(0), Def.@PasswordChar(0))}
        End Function

        Private ReadOnly Property Box As SWF.TextBox
            Get
                Return DirectCast(Base, SWF.TextBox)
            End Get
        End Property

        Public Property SelectionStart As Integer
            Get
                Return Box.SelectionStart
            End Get
            Set(value As Integer)
                Box.SelectionStart = value
            End Set
        End Property

    End Class

    ''' <summary>A font name.</summary>
    Public Class FontPicker
        Inherits TextBox
    End Class

    ''' <summary>A check box: its value is Checked, and a change of it raises CheckedChanged.</summary>
    Public Class CheckBox
        Inherits ControlBase
        Friend Overrides Function MakeBase() As SWF.Control
            Dim c As New SWF.CheckBox With {.AutoSize = True}
            AddHandler c.CheckedChanged, Sub()
                                             Raise("CheckedChanged")
                                             CheckValue()
                                         End Sub
            Return c
        End Function

        Public Property Checked As Boolean
            Get
                Return DirectCast(Base, SWF.CheckBox).Checked
            End Get
            Set(value As Boolean)
                DirectCast(Base, SWF.CheckBox).Checked = value
            End Set
        End Property

        Public Overrides Property Value As Object
            Get
                Return Checked
            End Get
            Set(value As Object)
                Checked = Not (value Is Nothing OrElse IsDBNull(value)) AndAlso CBool(value)
            End Set
        End Property
    End Class

    ''' <summary>One of the choices of its container: checking it clears the others.</summary>
    Public Class RadioButton
        Inherits ControlBase
        Friend Overrides Function MakeBase() As SWF.Control
            Dim c As New SWF.RadioButton With {.AutoSize = True}
            AddHandler c.CheckedChanged, Sub() Raise("CheckedChanged")
            Return c
        End Function

        Public Property Checked As Boolean
            Get
                Return DirectCast(Base, SWF.RadioButton).Checked
            End Get
            Set(value As Boolean)
                DirectCast(Base, SWF.RadioButton).Checked = value
            End Set
        End Property
    End Class

    ''' <summary>The rows a list's items come from: DataTable, DisplayField, Filter and Sort of the definition.</summary>
    Friend Class RowSource
        Private ReadOnly table As String, field As String, filter As String, sort As String

        Friend Sub New(x As XElement)
            table = x.@DataTable
            field = x.@DisplayField
            filter = If(x.@Filter, "")
            sort = If(x.@Sort, "")
        End Sub

        Friend Function Rows() As List(Of DataRow)
            Return OO_00oOO.DataTables(table).Select(filter, sort)
        End Function

        Friend Function Texts() As Object()
            Return Rows().Select(Function(r) CObj(CStr(If(IsDBNull(r(field)), "", r(field))))).ToArray()
        End Function

        Friend Function Find(text As String) As DataRow
            Return Rows().FirstOrDefault(Function(r) Not IsDBNull(r(field)) AndAlso CStr(r(field)) = text)
        End Function
    End Class

    ''' <summary>
    ''' What ComboBox and ListBox share: items from ComboList ("a|b|c") or from a table's rows (strings
    ''' shown), and the selection by index or by an item's text.
    ''' </summary>
    Public MustInherit Class ListControlBase(Of TItems As IList)
        Inherits ControlBase
        Friend source As RowSource

        ''' <summary>The box's items (SWF.ComboBox.ObjectCollection, SWF.ListBox.ObjectCollection).</summary>
        Public MustOverride ReadOnly Property Items As TItems

        ''' <summary>The box's own Items.AddRange.</summary>
        Friend MustOverride Sub AddItems(texts As Object())

        ''' <summary>The box's own FindStringExact: the index of the item of that text, or -1.</summary>
        Friend MustOverride Function FindExact(text As String) As Integer

        ''' <summary>The box's own SelectedItem.</summary>
        Friend MustOverride ReadOnly Property BoxItem As Object

        Friend Overrides ReadOnly Property HasCaption As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>A change of selection: raises SelectedIndexChanged, then checks the value.</summary>
        Friend Sub SelectionChanged()
            Raise("SelectedIndexChanged")
            CheckValue()
        End Sub

        Friend Overrides Sub Setup()
            If Def.@DataTable IsNot Nothing Then
                source = New RowSource(Def)
                Fill()
            End If
            If Def.@ComboList IsNot Nothing Then ComboList = Def.@ComboList
        End Sub

        ''' <summary>Adds the texts of the source's rows to the items.</summary>
        Friend Overridable Sub Fill()
            AddItems(source.Texts())
        End Sub

        Public Property ComboList As String
            Get
                Return String.Join("|", Items.Cast(Of Object).Select(Function(o) CStr(o)))
            End Get
            Set(value As String)
                Items.Clear()
                ' An empty entry ("|a|b" as the code builds lists) makes no item.
                If Not String.IsNullOrEmpty(value) Then AddItems(value.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries))
            End Set
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return DirectCast(Base, SWF.ListControl).SelectedIndex
            End Get
            Set(value As Integer)
                Renew()
                DirectCast(Base, SWF.ListControl).SelectedIndex = value
            End Set
        End Property

        ''' <summary>A list over a table's rows shows them as they are now (rows added or renamed since it was made).</summary>
        Friend Sub Renew()
            If source IsNot Nothing AndAlso Not Items.Cast(Of Object).Select(Function(o) CStr(o)).SequenceEqual(source.Texts().Select(Function(o) CStr(o))) Then Items.Clear() : Fill()
        End Sub

        ''' <summary>The selected item's text, or Nothing.</summary>
        Public Property SelectedValue As Object
            Get
                Return BoxItem
            End Get
            Set(value As Object)
                Renew()
                DirectCast(Base, SWF.ListControl).SelectedIndex = FindExact(CStr(value))
            End Set
        End Property

        ''' <summary>Selects the item of the value's text (none for Nothing), then checks the value.</summary>
        Friend Sub SelectText(value As Object)
            Renew()
            DirectCast(Base, SWF.ListControl).SelectedIndex = If(value Is Nothing OrElse IsDBNull(value), -1, FindExact(CStr(value)))
            CheckValue()
        End Sub
    End Class

    ''' <summary>A combo box: its items come from ComboList or from a table's rows.</summary>
    Public Class ComboBox
        Inherits ListControlBase(Of SWF.ComboBox.ObjectCollection)

        Friend Overrides Function MakeBase() As SWF.Control
            Dim c As New SWF.ComboBox With {.Width = 160}
            If Def.@DropDownStyle = "DropDownList" Then c.DropDownStyle = SWF.ComboBoxStyle.DropDownList
            AddHandler c.SelectedIndexChanged, Sub() SelectionChanged()
            AddHandler c.DropDown, Sub()
                                       If source IsNot Nothing Then Fill()
                                       Raise("DropDownOpening")
                                   End Sub
            AddHandler c.DropDownClosed, Sub() Raise("DropDownClosed")
            Return c
        End Function

        ''' <summary>Fills the items anew from the rows, keeping the text.</summary>
        Friend Overrides Sub Fill()
            Dim t As String = Box.Text
            Box.Items.Clear()
            MyBase.Fill()
            Box.Text = t
        End Sub

        Private ReadOnly Property Box As SWF.ComboBox
            Get
                Return DirectCast(Base, SWF.ComboBox)
            End Get
        End Property

        Public Overrides ReadOnly Property Items As SWF.ComboBox.ObjectCollection
            Get
                Return Box.Items
            End Get
        End Property

        Friend Overrides Sub AddItems(texts As Object())
            Box.Items.AddRange(texts)
        End Sub

        Friend Overrides Function FindExact(text As String) As Integer
            Return Box.FindStringExact(text)
        End Function

        Friend Overrides ReadOnly Property BoxItem As Object
            Get
                Return Box.SelectedItem
            End Get
        End Property

        ''' <summary>For items from a table, the row shown (Nothing if none); otherwise the item.</summary>
        Public ReadOnly Property SelectedItem As Object
            Get
                If source IsNot Nothing Then Return source.Find(Box.Text)
                Return Box.SelectedItem
            End Get
        End Property

        Public Overrides Property Value As Object
            Get
                Return MyBase.Value
            End Get
            Set(value As Object)
                If Box.DropDownStyle = SWF.ComboBoxStyle.DropDownList Then
                    SelectText(value)
                Else
                    Renew()
                    MyBase.Value = value
                End If
            End Set
        End Property

        Public Sub OpenDropDown()
            Box.DroppedDown = True
        End Sub
    End Class

    ''' <summary>A list box: items from ComboList or a table's rows, like ComboBox.</summary>
    Public Class ListBox
        Inherits ListControlBase(Of SWF.ListBox.ObjectCollection)

        Friend Overrides Function MakeBase() As SWF.Control
            Dim c As New SWF.ListBox With {.Width = 160, .Height = 120, .IntegralHeight = False}
            AddHandler c.SelectedIndexChanged, Sub() SelectionChanged()
            Return c
        End Function

        Private ReadOnly Property Box As SWF.ListBox
            Get
                Return DirectCast(Base, SWF.ListBox)
            End Get
        End Property

        Public Overrides ReadOnly Property Items As SWF.ListBox.ObjectCollection
            Get
                Return Box.Items
            End Get
        End Property

        Friend Overrides Sub AddItems(texts As Object())
            Box.Items.AddRange(texts)
        End Sub

        Friend Overrides Function FindExact(text As String) As Integer
            Return Box.FindStringExact(text)
        End Function

        Friend Overrides ReadOnly Property BoxItem As Object
            Get
                Return Box.SelectedItem
            End Get
        End Property

        Public ReadOnly Property SelectedItem As Object
            Get
                If source IsNot Nothing AndAlso Box.SelectedItem IsNot Nothing Then Return source.Find(CStr(Box.SelectedItem))
                Return Box.SelectedItem
            End Get
        End Property

        ''' <summary>The selected item's text, or Nothing.</summary>
        Public Overrides Property Value As Object
            Get
                Return Box.SelectedItem
            End Get
            Set(value As Object)
                SelectText(value)
            End Set
        End Property
    End Class

    ''' <summary>A date box that can be empty (Value Nothing).</summary>
    Public Class DateTimePicker
        Inherits ControlBase
        Private blank As Boolean
        Private setting As Boolean

        Friend Overrides ReadOnly Property HasCaption As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Overrides Function MakeBase() As SWF.Control
            Dim c As New SWF.DateTimePicker With {.Width = 160, .Value = Date.Today}
            AddHandler c.ValueChanged, Sub()
                                           If setting Then Exit Sub
                                           SetBlank(False)
                                           CheckValue()
                                       End Sub
            ' A blank box holds today, which picking today would not change: its calendar dropped down fills it with today.
            AddHandler c.DropDown, Sub()
                                      If Not blank Then Exit Sub
                                      SetBlank(False)
                                      CheckValue()
                                  End Sub
            Return c
        End Function

        Friend Overrides Sub Setup()
            SetBlank(True)
        End Sub

        Private ReadOnly Property Box As SWF.DateTimePicker
            Get
                Return DirectCast(Base, SWF.DateTimePicker)
            End Get
        End Property

        Private Sub SetBlank(value As Boolean)
            blank = value
            If value Then
                Box.Format = SWF.DateTimePickerFormat.Custom
                Box.CustomFormat = " "
            ElseIf Def.@Format IsNot Nothing Then
                Box.CustomFormat = Def.@Format
            Else
                Box.Format = SWF.DateTimePickerFormat.Short
            End If
        End Sub

        Public Overrides Property Value As Object
            Get
                Return If(blank, Nothing, CObj(Box.Value))
            End Get
            Set(value As Object)
                If value Is Nothing OrElse IsDBNull(value) OrElse (TypeOf value Is String AndAlso CStr(value) = "") Then
                    SetBlank(True)
                Else
                    setting = True
                    Box.Value = CDate(value)
                    setting = False
                    SetBlank(False)
                End If
                CheckValue()
            End Set
        End Property
    End Class

    Public Class NumericComboBox
        Inherits ControlBase

        Friend Overrides ReadOnly Property HasCaption As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Overrides Function MakeBase() As SWF.Control
            Dim c As New SWF.NumericUpDown With {.Width = 120, .Minimum = -1000000000D, .Maximum = 1000000000D, .DecimalPlaces = CInt(If(Def.@DecimalPlaces, "2"))}
            AddHandler c.ValueChanged, Sub() CheckValue()
            Return c
        End Function

        Public Overrides Property Value As Object
            Get
                Return CDbl(DirectCast(Base, SWF.NumericUpDown).Value)
            End Get
            Set(value As Object)
                DirectCast(Base, SWF.NumericUpDown).Value = If(value Is Nothing OrElse IsDBNull(value) OrElse CStr(value) = "", 0D, CDec(value))
                CheckValue()
            End Set
        End Property
    End Class

    ''' <summary>A text box with a button that drops down the form named by DropForm.</summary>
    Public Class DropDownBox
        Inherits ControlBase
        Private box As SWF.TextBox

        Friend Overrides ReadOnly Property HasCaption As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Overrides ReadOnly Property EventSource As SWF.Control
            Get
                Return box
            End Get
        End Property

        Friend Overrides Function MakeBase() As SWF.Control
            Dim p As New SWF.FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Margin = New SWF.Padding(0)}
            box = New SWF.TextBox With {.Width = 160}
            Dim b As New SWF.Button With {.Text = "▼", .Width = 24, .Height = box.Height}
            AddHandler b.Click, Sub()
                                    If DroppedDown Then CloseDropdown(False) Else OpenDropDown()
                                End Sub
            p.Controls.Add(box)
            p.Controls.Add(b)
            Return p
        End Function

        Public Overrides Property Text As String
            Get
                Return box.Text
            End Get
            Set(value As String)
                box.Text = value
                CheckValue()
            End Set
        End Property

        Private ReadOnly Property DropForm As Form
            Get
                Return OO_00oOO.Forms(Def.@DropForm)
            End Get
        End Property

        Public ReadOnly Property DroppedDown As Boolean
            Get
                Return Def.@DropForm IsNot Nothing AndAlso DropForm.Opened AndAlso DropForm.DropDownBox Is Me AndAlso DropForm.BaseForm.Visible
            End Get
        End Property

        ''' <summary>Raises DropDownOpening, then shows the drop form below the box; its DropDownBox is this box while it is down.</summary>
        Public Sub OpenDropDown()
            If DroppedDown Then Exit Sub
            Raise("DropDownOpening")
            Dim f As Form = DropForm
            f.DropDownBox = Me
            If Base.IsHandleCreated Then
                Dim p As Point = Base.PointToScreen(New Point(0, Base.Height))
                f.Open(p.X, p.Y)
            Else
                f.Open()
            End If
        End Sub

        ''' <summary>Raises DropDownClosed (on the drop form and on the box) and hides the drop form: it stays open until the form that owns the box closes.</summary>
        Public Sub CloseDropdown(Optional selected As Boolean = True)
            If Not DroppedDown Then Exit Sub
            Dim f As Form = DropForm
            Fire(f.Definition.@DropDownClosed, f, Me, "Selected", selected)
            Fire(Def.@DropDownClosed, f, Me, "Selected", selected)
            f.BaseForm.Hide()
        End Sub
    End Class

    Public Class PictureBox
        Inherits ControlBase
        Friend Overrides Function MakeBase() As SWF.Control
            Return New SWF.PictureBox With {.Width = 120, .Height = 120, .SizeMode = SWF.PictureBoxSizeMode.Zoom}
        End Function
    End Class

    Public Class ProgressBar
        Inherits ControlBase
        Friend Overrides Function MakeBase() As SWF.Control
            Return New SWF.ProgressBar With {.Width = 300}
        End Function

        Public Overrides Property Value As Object
            Get
                Return DirectCast(Base, SWF.ProgressBar).Value
            End Get
            Set(value As Object)
                DirectCast(Base, SWF.ProgressBar).Value = CInt(value)
            End Set
        End Property
    End Class

    ''' <summary>A page of text; no browser engine runs here, so Print prints that text.</summary>
    Public Class WebBrowser
        Inherits ControlBase
        Friend Overrides Function MakeBase() As SWF.Control
            Return New SWF.RichTextBox With {.Width = 600, .Height = 400, .ReadOnly = True}
        End Function

        Public Sub Print()
            Dim doc As New PrintDoc
            doc.Text.Append(Text)
            doc.Print()
        End Sub
    End Class

    Public Class Panel
        Inherits ControlBase
        Friend Overrides Function MakeBase() As SWF.Control
            Return New SWF.FlowLayoutPanel With {.Width = 400, .Height = 200, .AutoScroll = True, .BorderStyle = SWF.BorderStyle.FixedSingle}
        End Function

        Friend Overrides Sub Setup()
            Owner.AddControls(Base, Def)
        End Sub
    End Class

    Public Class SplitContainer
        Inherits ControlBase
        Public ReadOnly Property Panel1 As SplitPanel
        Public ReadOnly Property Panel2 As SplitPanel

        Friend Overrides Function MakeBase() As SWF.Control
            Dim c As New SWF.SplitContainer With {.Width = 700, .Height = 400}
            _Panel1 = New SplitPanel(c, True)
            _Panel2 = New SplitPanel(c, False)
            Return c
        End Function

        Friend Overrides Sub Setup()
            Dim c As SWF.SplitContainer = DirectCast(Base, SWF.SplitContainer)
            For Each p As XElement In Def.Elements()
                If p.Name <> "Panel1" AndAlso p.Name <> "Panel2" Then Continue For
                Dim flow As New SWF.FlowLayoutPanel With {.Dock = SWF.DockStyle.Fill, .AutoScroll = True}
                If p.Name = "Panel1" Then c.Panel1.Controls.Add(flow) Else c.Panel2.Controls.Add(flow)
                Owner.AddControls(flow, p)
            Next
        End Sub
    End Class

    Public Class SplitPanel
        Private ReadOnly split As SWF.SplitContainer
        Private ReadOnly first As Boolean

        Friend Sub New(split As SWF.SplitContainer, first As Boolean)
            Me.split = split
            Me.first = first
        End Sub

        Public Property Collapsed As Boolean
            Get
                Return If(first, split.Panel1Collapsed, split.Panel2Collapsed)
            End Get
            Set(value As Boolean)
                If first Then split.Panel1Collapsed = value Else split.Panel2Collapsed = value
            End Set
        End Property
    End Class

    ''' <summary>Tab pages from the Page elements; SelectedIndexChanging can cancel a change of page.</summary>
    Public Class TabControl
        Inherits ControlBase

        Friend Overrides Function MakeBase() As SWF.Control
            Dim c As New SWF.TabControl With {.Width = 760, .Height = 420}
            AddHandler c.SelectedIndexChanged, Sub() Raise("SelectedIndexChanged")
            AddHandler c.Selecting, Sub(o, t)
                                        If CBool(If(GetArg(Raise("SelectedIndexChanging", "NewIndex", t.TabPageIndex), "Cancel"), False)) Then t.Cancel = True
                                    End Sub
            Return c
        End Function

        Friend Overrides Sub Setup()
            For Each p As XElement In Def.Elements("Page")
                Dim page As New C1.Win.C1Command.C1DockingTabPage With {.Name = p.@Name, .Text = If(p.@Text, p.@Name)}
                Dim flow As New SWF.FlowLayoutPanel With {.Dock = SWF.DockStyle.Fill, .AutoScroll = True}
                page.Controls.Add(flow)
                Tabs.TabPages.Add(page)
                Owner.AddControls(flow, p)
            Next
        End Sub

        Private ReadOnly Property Tabs As SWF.TabControl
            Get
                Return DirectCast(Base, SWF.TabControl)
            End Get
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return Tabs.SelectedIndex
            End Get
            Set(value As Integer)
                Tabs.SelectedIndex = value
            End Set
        End Property

        Public ReadOnly Property SelectedPage As C1.Win.C1Command.C1DockingTabPage
            Get
                Return DirectCast(Tabs.SelectedTab, C1.Win.C1Command.C1DockingTabPage)
            End Get
        End Property

        Public ReadOnly Property TabPages As SWF.TabControl.TabPageCollection
            Get
                Return Tabs.TabPages
            End Get
        End Property
    End Class

    ''' <summary>A grid table of the form: Tables(form name &amp; "_" &amp; control name), over DataTable (or a DataSource set later).</summary>
    Public Class Table
        Inherits ControlBase
        Public ReadOnly Property Table As Foxtable.Table
        ''' <summary>A main table's filter as the form found it; the form gives it back when it closes.</summary>
        Friend KeptFilter As String

        Friend Overrides Function MakeBase() As SWF.Control
            If Def.@MainTable IsNot Nothing Then
                ' A main table shown in the form: a second grid over its rows, filter and current row, whose cell clicks are the table's.
                _Table = OO_00oOO.Tables(Def.@MainTable)
                KeptFilter = _Table.Filter
                OO_00oOO.Tables.Aliases(Owner.Name & "_" & Def.@Name) = _Table
                ' With a Where and no button to refill it, it shows the rows Where picks as the form opens.
                If Def.@Where IsNot Nothing AndAlso Def.@Refill Is Nothing Then Refill()
                Dim g As New SWF.DataGridView With {.DataSource = _Table.Binding, .AllowUserToAddRows = False, .Width = 700, .Height = 260}
                AddHandler g.CellClick, Sub(s, e) If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then _Table.RaiseCell("Click", e.RowIndex, e.ColumnIndex)
                Return g
            End If
            Dim dt As Foxtable.DataTable = If(Def.@DataTable Is Nothing, Nothing, OO_00oOO.DataTables(Def.@DataTable))
            If Def.@Columns IsNot Nothing OrElse Def.@Query IsNot Nothing Then dt = LocalTable()
            _Table = New Foxtable.Table(Owner.Name & "_" & Def.@Name, dt)
            OO_00oOO.Tables.Add(_Table)
            ' {table.col} in the filter stands for that grid table's current value when the form is made.
            If Def.@Filter IsNot Nothing Then _Table.Filter = System.Text.RegularExpressions.Regex.Replace(Def.@Filter, "\{(\w+)\.(\w+)\}",
                Function(m)
                    Dim cur As Foxtable.Row = OO_00oOO.Tables(m.Groups(1).Value).Current
                    Return Quote(If(cur Is Nothing, Nothing, cur(m.Groups(2).Value)))
                End Function)
            _Table.Grid.Width = 700
            _Table.Grid.Height = 260
            Return _Table.Grid
        End Function

        ''' <summary>Makes the form's own table anew (a click on the control its Refill names does so).</summary>
        Friend Sub Refill()
            If Def.@MainTable IsNot Nothing Then
                ' A main table shown: the rows Where picks now, kept shown until the next refill even when edited.
                Dim ids As String() = _Table.DataTable.Base.Select(WhereNow()).Select(Function(r) CStr(r("_Identify"))).ToArray()
                _Table.Filter = If(ids.Length = 0, "_Identify Is Null", "_Identify In (" & String.Join(",", ids) & ")")
                Return
            End If
            Dim f As String = _Table.Filter
            ' Its columns stay shown as they were (SetColVisibleWidth); a column the grid had not is hidden.
            Dim shown = _Table.Grid.Columns.Cast(Of SWF.DataGridViewColumn)().Where(Function(c) c.Visible).OrderBy(Function(c) c.DisplayIndex).Select(Function(c) {c.Name, CStr(c.Width)}).ToList()
            _Table.DataSource = LocalTable()
            _Table.Filter = f
            If shown.Count > 0 Then _Table.SetColVisibleWidth(String.Join("|", shown.SelectMany(Function(c) c)))
        End Sub

        ''' <summary>
        ''' The form's own table (Columns="name:Type=default|name:Type=(expression)|name:Type=@Table.col[filter]|.."), made
        ''' anew at each opening: the rows of Query (a data table) that Where picks, {table.col} standing for a grid table's
        ''' current value, {control} for this form's control's value, {control.col} for its selected row's column; or Rows
        ''' empty rows. "@Table.col[filter]" takes col of Table's last row (by ID) that the filter picks, {col} standing for
        ''' the row's own value. Its data events go to the control's Part, with this form.
        ''' </summary>
        Private Function LocalTable() As Foxtable.DataTable
            Dim t As New SD.DataTable(Owner.Name & "_" & Def.@Name)
            If Def.@Query IsNot Nothing Then
                Dim source As SD.DataTable = OO_00oOO.DataTables(Def.@Query).Base
                t = source.Clone()
                t.TableName = Owner.Name & "_" & Def.@Name
                For Each r As SD.DataRow In source.Select("", If(Def.@Sort, ""))
                    t.ImportRow(r)
                Next
            End If
            For Each spec As String In If(Def.@Columns, "").Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim i As Integer = spec.IndexOf(":"c), j As Integer = spec.IndexOf("="c, i)
                Dim p() As String = If(j < 0, {spec.Substring(0, i), spec.Substring(i + 1)}, {spec.Substring(0, i), spec.Substring(i + 1, j - i - 1), spec.Substring(j + 1)})
                Dim c As SD.DataColumn = If(t.Columns.Contains(p(0)), t.Columns(p(0)), t.Columns.Add(p(0), Type.GetType("System." & p(1))))
                If p.Length > 2 AndAlso p(2).StartsWith("(") Then
                    c.Expression = p(2)
                ElseIf p.Length > 2 AndAlso p(2).StartsWith("@") Then
                    Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(p(2), "^@(\w+)\.(\w+)\[(.*)\]$")
                    For Each r As SD.DataRow In t.Rows
                        Dim row As SD.DataRow = r
                        Dim filter As String = System.Text.RegularExpressions.Regex.Replace(m.Groups(3).Value, "\{(\w+)\}", Function(x) Quote(row(x.Groups(1).Value)))
                        Dim found As DataRow = OO_00oOO.DataTables(m.Groups(1).Value).Find(filter, "ID DESC")
                        r(c) = If(found Is Nothing, DBNull.Value, found.Base(m.Groups(2).Value))
                    Next
                ElseIf p.Length > 2 Then
                    ' A default {table.col} is that grid table's current value.
                    c.DefaultValue = Convert.ChangeType(System.Text.RegularExpressions.Regex.Replace(p(2), "\{(\w+)\.(\w+)\}", Function(x) CStr(OO_00oOO.Tables(x.Groups(1).Value).Current(x.Groups(2).Value))), c.DataType)
                    For Each r As SD.DataRow In t.Rows
                        r(c) = c.DefaultValue
                    Next
                End If
            Next
            If Def.@Query IsNot Nothing Then
                Dim picks As SD.DataRow() = t.Select(WhereNow(), If(Def.@Sort, ""))
                t = t.Clone()
                For Each r As SD.DataRow In picks
                    t.ImportRow(r)
                Next
            End If
            For i As Integer = 1 To CInt(If(Def.@Rows, "0"))
                t.Rows.Add(t.NewRow())
            Next
            t.AcceptChanges()
            ' DataTables knows it by its name too (the one of an earlier opening gives way).
            Dim made As New Foxtable.DataTable(t, Nothing) With {.ServingPart = Def.@Part, .ServedForm = Owner}
            OO_00oOO.DataTables.list.RemoveAll(OO_00oOO.DataTables.Named(t.TableName))
            OO_00oOO.DataTables.Add(made)
            Return made
        End Function

        ''' <summary>Where with its {..} replaced by the values they stand for now ({tree}: its selected node's Name).</summary>
        Private Function WhereNow() As String
            Return System.Text.RegularExpressions.Regex.Replace(If(Def.@Where, ""), "\{(\w+)(?:\.(\w+))?\}",
                Function(m)
                    If Owner.Items.ContainsKey(m.Groups(1).Value) Then
                        Dim ctl As Object = Owner.Items(m.Groups(1).Value)
                        If TypeOf ctl Is TreeView Then Return Quote(ctl.SelectedNode?.Name)
                        If Not m.Groups(2).Success Then Return Quote(If(ctl.Value, ""))
                        Dim picked As DataRow = ctl.SelectedItem
                        Return Quote(If(picked Is Nothing, Nothing, picked(m.Groups(2).Value)))
                    End If
                    Dim cur As Foxtable.Row = OO_00oOO.Tables(m.Groups(1).Value).Current
                    Return Quote(If(cur Is Nothing, Nothing, cur(m.Groups(2).Value)))
                End Function)
        End Function

        Private Shared Function Quote(v As Object) As String
            Return If(v Is Nothing OrElse IsDBNull(v), "Null", "'" & CStr(v).Replace("'", "''") & "'")
        End Function
    End Class

End Namespace
