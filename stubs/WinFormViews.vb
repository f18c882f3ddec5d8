' Stand-in for the host platform, written from the project's calls: the form controls that show
' structures (tree, list view, chart, topic bar, record grid), each over a real WinForms control.
Imports SWF = System.Windows.Forms

Namespace Foxtable.WinForm

    ''' <summary>A tree; static nodes come from <Node Name Text> elements (nested).</summary>
    Public Class TreeView
        Inherits ControlBase
        Public ReadOnly Property Nodes As TreeNodes

        Friend Overrides Function MakeBase() As SWF.Control
            Dim t As New SWF.TreeView With {.Width = 220, .Height = 360, .HideSelection = False}
            _Nodes = New TreeNodes(t.Nodes)
            AddHandler t.AfterSelect, Sub(o, e) Raise("AfterSelectNode", "Node", TreeNode.Wrap(e.Node))
            AddHandler t.NodeMouseClick, Sub(o, e) Raise("NodeMouseClick", "Node", TreeNode.Wrap(e.Node))
            AddHandler t.NodeMouseDoubleClick, Sub(o, e) Raise("NodeMouseDoubleClick", "Node", TreeNode.Wrap(e.Node))
            AddHandler t.MouseDown, Sub(o, e)
                                        Dim n As SWF.TreeNode = t.GetNodeAt(e.X, e.Y)
                                        If n IsNot Nothing Then t.SelectedNode = n
                                    End Sub
            AddHandler t.AfterLabelEdit, Sub(o, e)
                                             If e.Label Is Nothing Then Exit Sub
                                             If CBool(If(GetArg(Raise("AfterLabelEdit", "Node", TreeNode.Wrap(e.Node), "NewText", e.Label), "Cancel"), False)) Then e.CancelEdit = True
                                         End Sub
            Return t
        End Function

        Friend Overrides Sub Setup()
            AddNodes(Nodes, Def)
        End Sub

        Private Shared Sub AddNodes(nodes As TreeNodes, x As XElement)
            For Each n As XElement In x.Elements("Node")
                AddNodes(nodes.Add(n.@Name, If(n.@Text, n.@Name)).Nodes, n)
            Next
        End Sub

        Private ReadOnly Property Tree As SWF.TreeView
            Get
                Return DirectCast(Base, SWF.TreeView)
            End Get
        End Property

        Public Property SelectedNode As TreeNode
            Get
                Return TreeNode.Wrap(Tree.SelectedNode)
            End Get
            Set(value As TreeNode)
                Tree.SelectedNode = value?.Base
            End Set
        End Property

        Public Sub StopRedraw()
            Tree.BeginUpdate()
        End Sub

        Public Sub ResumeRedraw()
            Tree.EndUpdate()
        End Sub

        Public Sub ExpandAll()
            Tree.ExpandAll()
        End Sub

        ''' <summary>Starts editing the selected node's text.</summary>
        Public Sub BeginEdit()
            Tree.LabelEdit = True
            Tree.SelectedNode?.BeginEdit()
        End Sub
    End Class

    Public Class TreeNodes
        Implements IEnumerable(Of TreeNode)
        Private ReadOnly list As SWF.TreeNodeCollection

        Friend Sub New(list As SWF.TreeNodeCollection)
            Me.list = list
        End Sub

        ''' <summary>A new node: key is its Name (the code passes row IDs), image is kept as the image key.</summary>
        Public Function Add(key As Object, text As Object, Optional image As String = "") As TreeNode
            ' No image list is ever attached to this tree, so the image key given here draws no
            ' picture in this stub, because a WinForms TreeView shows node images only through its
            ' ImageList, whereas the host tree displays the node's image.
            Dim n As SWF.TreeNode = list.Add(CStr(key), CStr(text), image)
            Return TreeNode.Wrap(n)
        End Function

        Default Public ReadOnly Property Item(index As Integer) As TreeNode
            Get
                Return TreeNode.Wrap(list(index))
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        Public Sub Clear()
            list.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of TreeNode) Implements IEnumerable(Of TreeNode).GetEnumerator
            Return list.Cast(Of SWF.TreeNode).Select(Function(n) TreeNode.Wrap(n)).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class TreeNode
        Friend ReadOnly Base As SWF.TreeNode

        Private Sub New(node As SWF.TreeNode)
            Base = node
            node.Tag = Me
        End Sub

        ''' <summary>The wrapper of a WinForms node (made once, kept in its Tag).</summary>
        Friend Shared Function Wrap(node As SWF.TreeNode) As TreeNode
            If node Is Nothing Then Return Nothing
            Return If(TryCast(node.Tag, TreeNode), New TreeNode(node))
        End Function

        Public Property Name As String
            Get
                Return Base.Name
            End Get
            Set(value As String)
                Base.Name = value
            End Set
        End Property

        Public Property Text As String
            Get
                Return Base.Text
            End Get
            Set(value As String)
                Base.Text = value
            End Set
        End Property

        Public ReadOnly Property Nodes As TreeNodes
            Get
                Return New TreeNodes(Base.Nodes)
            End Get
        End Property

        Public ReadOnly Property Level As Integer
            Get
                Return Base.Level
            End Get
        End Property

        Public ReadOnly Property ParentNode As TreeNode
            Get
                Return Wrap(Base.Parent)
            End Get
        End Property

        Public Property Checked As Boolean
            Get
                Return Base.Checked
            End Get
            Set(value As Boolean)
                Base.Checked = value
            End Set
        End Property

        Public Sub Expand()
            Base.Expand()
        End Sub

        Public Sub ExpandAll()
            Base.ExpandAll()
        End Sub

        Public Sub Delete()
            Base.Remove()
        End Sub
    End Class

    ''' <summary>A list view of rows in groups; Current is the selected row.</summary>
    Public Class ListView
        Inherits ControlBase
        Public ReadOnly Property Groups As ListViewGroups
        Public ReadOnly Property Rows As ListViewRows
        Public ReadOnly Property Columns As ListViewColumns
        Public ReadOnly Property Images As ListViewImages

        Friend Overrides Function MakeBase() As SWF.Control
            Dim v As New SWF.ListView With {.Width = 760, .Height = 400, .MultiSelect = False, .FullRowSelect = True, .ShowItemToolTips = True,
                .LargeImageList = New SWF.ImageList With {.ImageSize = New Size(48, 48)}, .SmallImageList = New SWF.ImageList}
            _Groups = New ListViewGroups(v)
            _Rows = New ListViewRows(v)
            _Columns = New ListViewColumns(v)
            _Images = New ListViewImages(v)
            AddHandler v.SelectedIndexChanged, Sub() Raise("SelectedIndexChanged")
            Return v
        End Function

        Private ReadOnly Property List As SWF.ListView
            Get
                Return DirectCast(Base, SWF.ListView)
            End Get
        End Property

        Public ReadOnly Property Current As ListViewRow
            Get
                If List.SelectedItems.Count = 0 Then Return Nothing
                Return ListViewRow.Wrap(List.SelectedItems(0))
            End Get
        End Property

        Public Property View As SWF.View
            Get
                Return List.View
            End Get
            Set(value As SWF.View)
                List.View = value
            End Set
        End Property

        Public Property TitleSize As Size
            Get
                Return List.TileSize
            End Get
            Set(value As Size)
                List.TileSize = value
            End Set
        End Property

        Public Property GridLines As Boolean
            Get
                Return List.GridLines
            End Get
            Set(value As Boolean)
                List.GridLines = value
            End Set
        End Property

        Public Sub StopRedraw()
            List.BeginUpdate()
        End Sub

        Public Sub ResumeRedraw()
            List.EndUpdate()
        End Sub
    End Class

    Public Class ListViewGroups
        Private ReadOnly view As SWF.ListView

        Friend Sub New(view As SWF.ListView)
            Me.view = view
        End Sub

        Public Function Add() As ListViewGroup
            Dim g As New SWF.ListViewGroup
            view.Groups.Add(g)
            Return New ListViewGroup(g)
        End Function

        Default Public ReadOnly Property Item(index As Integer) As ListViewGroup
            Get
                Return New ListViewGroup(view.Groups(index))
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return view.Groups.Count
            End Get
        End Property

        Public Sub Clear()
            view.Groups.Clear()
        End Sub
    End Class

    Public Class ListViewGroup
        Friend ReadOnly Base As SWF.ListViewGroup

        Friend Sub New(g As SWF.ListViewGroup)
            Base = g
        End Sub

        Public Property Name As String
            Get
                Return Base.Name
            End Get
            Set(value As String)
                Base.Name = value
            End Set
        End Property

        Public Property Text As String
            Get
                Return Base.Header
            End Get
            Set(value As String)
                Base.Header = value
            End Set
        End Property
    End Class

    Public Class ListViewColumns
        Private ReadOnly view As SWF.ListView

        Friend Sub New(view As SWF.ListView)
            Me.view = view
        End Sub

        Public Function Add() As ListViewColumn
            Dim c As New SWF.ColumnHeader
            view.Columns.Add(c)
            Return New ListViewColumn(c)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return view.Columns.Count
            End Get
        End Property

        Public Sub Clear()
            view.Columns.Clear()
        End Sub
    End Class

    Public Class ListViewColumn
        Private ReadOnly c As SWF.ColumnHeader

        Friend Sub New(c As SWF.ColumnHeader)
            Me.c = c
        End Sub

        Public Property Name As String
            Get
                Return c.Name
            End Get
            Set(value As String)
                c.Name = value
            End Set
        End Property

        Public Property Text As String
            Get
                Return c.Text
            End Get
            Set(value As String)
                c.Text = value
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return c.Width
            End Get
            Set(value As Integer)
                c.Width = value
            End Set
        End Property
    End Class

    Public Class ListViewRows
        Implements IEnumerable(Of ListViewRow)
        Private ReadOnly view As SWF.ListView

        Friend Sub New(view As SWF.ListView)
            Me.view = view
        End Sub

        Public Function Add() As ListViewRow
            Dim it As New SWF.ListViewItem
            For i As Integer = 1 To view.Columns.Count - 1
                it.SubItems.Add("")
            Next
            view.Items.Add(it)
            Return ListViewRow.Wrap(it)
        End Function

        Default Public ReadOnly Property Item(index As Integer) As ListViewRow
            Get
                Return ListViewRow.Wrap(view.Items(index))
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return view.Items.Count
            End Get
        End Property

        Public Sub Clear()
            view.Items.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of ListViewRow) Implements IEnumerable(Of ListViewRow).GetEnumerator
            Return view.Items.Cast(Of SWF.ListViewItem).Select(Function(i) ListViewRow.Wrap(i)).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class ListViewRow
        Friend ReadOnly Base As SWF.ListViewItem
        Public Property Tag As Object

        Private Sub New(it As SWF.ListViewItem)
            Base = it
            it.Tag = Me
        End Sub

        Friend Shared Function Wrap(it As SWF.ListViewItem) As ListViewRow
            Return If(TryCast(it.Tag, ListViewRow), New ListViewRow(it))
        End Function

        Public Property Name As String
            Get
                Return Base.Name
            End Get
            Set(value As String)
                Base.Name = value
            End Set
        End Property

        Public Property Text As String
            Get
                Return Base.Text
            End Get
            Set(value As String)
                Base.Text = value
            End Set
        End Property

        Public Property ToolTipText As String
            Get
                Return Base.ToolTipText
            End Get
            Set(value As String)
                Base.ToolTipText = value
            End Set
        End Property

        Public Property ImageKey As String
            Get
                Return Base.ImageKey
            End Get
            Set(value As String)
                Base.ImageKey = value
            End Set
        End Property

        ''' <summary>The name of the group the row is in.</summary>
        Public Property Group As String
            Get
                Return Base.Group?.Name
            End Get
            Set(value As String)
                Base.Group = Base.ListView.Groups.Cast(Of SWF.ListViewGroup).FirstOrDefault(Function(g) g.Name = value)
            End Set
        End Property

        ''' <summary>The text in the column of that name.</summary>
        Default Public Property Item(column As String) As Object
            Get
                Return Base.SubItems(Base.ListView.Columns.IndexOfKey(column)).Text
            End Get
            Set(value As Object)
                Base.SubItems(Base.ListView.Columns.IndexOfKey(column)).Text = CStr(value)
            End Set
        End Property

        Public Sub Delete()
            Base.Remove()
        End Sub
    End Class

    Public Class ListViewImages
        Private ReadOnly view As SWF.ListView

        Friend Sub New(view As SWF.ListView)
            Me.view = view
        End Sub

        ''' <summary>Adds the large and small image under a key, once.</summary>
        Public Sub AddImage(key As String, largeFile As String, smallFile As String)
            If view.LargeImageList.Images.ContainsKey(key) Then Exit Sub
            view.LargeImageList.Images.Add(key, OO_00oOO.GetImage(largeFile))
            view.SmallImageList.Images.Add(key, OO_00oOO.GetImage(smallFile))
        End Sub
    End Class

    ''' <summary>A bar chart drawn on a panel from its series.</summary>
    Public Class Chart
        Inherits ControlBase
        Public ReadOnly Property SeriesList As New ChartSeriesList(Me)
        Public Property VisualEffect As Boolean
        Private headerTextValue As String = ""
        Private headerFontValue As Font

        ''' <summary>
        ''' The chart is a plain panel painted as bars: series are laid out by index only, the
        ''' stored X values and VisualEffect are never read, and any chart type is ignored, unlike a
        ''' real chart control, which places and labels points by their X values.
        ''' </summary>
        Friend Overrides Function MakeBase() As SWF.Control
            Dim p As New SWF.Panel With {.Width = 600, .Height = 320, .BackColor = Color.White}
            AddHandler p.Paint, AddressOf Draw
            Return p
        End Function

        Public Property HeaderText As String
            Get
                Return headerTextValue
            End Get
            Set(value As String)
                headerTextValue = value
                Base.Invalidate()
            End Set
        End Property

        Public Property HeaderFont As Font
            Get
                Return If(headerFontValue, Base.Font)
            End Get
            Set(value As Font)
                headerFontValue = value
                Base.Invalidate()
            End Set
        End Property

        Private Sub Draw(sender As Object, e As SWF.PaintEventArgs)
            e.Graphics.DrawString(HeaderText, HeaderFont, Brushes.Black, 4, 4)
            Dim top As Integer = 40, bottom As Integer = Base.Height - 20
            For Each s As ChartSeries In SeriesList
                Dim max As Double = Math.Max(1, s.Values.Select(Function(v) Val(v)).DefaultIfEmpty(0).Max())
                Dim w As Integer = Math.Max(1, (Base.Width - 8) \ Math.Max(1, s.Length))
                For i As Integer = 0 To s.Length - 1
                    Dim h As Integer = CInt((bottom - top) * Val(s.Y(i)) / max)
                    e.Graphics.FillRectangle(Brushes.SteelBlue, 4 + i * w, bottom - h, w - 2, h)
                    ' Any non-empty DataLabelText only switches labels on here, and the raw Y
                    ' value is printed in its place, so the text itself is never used as the
                    ' label.
                    If s.DataLabelText <> "" AndAlso Val(s.Y(i)) <> 0 Then e.Graphics.DrawString(CStr(s.Y(i)), Base.Font, Brushes.Black, 4 + i * w, bottom - h - 14)
                Next
            Next
        End Sub

        Friend Sub Changed()
            Base.Invalidate()
        End Sub
    End Class

    Public Class ChartSeriesList
        Implements IEnumerable(Of ChartSeries)
        Private ReadOnly chart As Chart
        Private ReadOnly list As New List(Of ChartSeries)

        Friend Sub New(chart As Chart)
            Me.chart = chart
        End Sub

        Public Function Add() As ChartSeries
            Dim s As New ChartSeries(chart)
            list.Add(s)
            Return s
        End Function

        Public Sub Clear()
            list.Clear()
            chart.Changed()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of ChartSeries) Implements IEnumerable(Of ChartSeries).GetEnumerator
            Return list.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class ChartSeries
        Private ReadOnly chart As Chart
        Private xs(-1) As Object
        Friend Values(-1) As Object
        Public Property DataLabelText As String = ""

        Friend Sub New(chart As Chart)
            Me.chart = chart
        End Sub

        Public Property Length As Integer
            Get
                Return Values.Length
            End Get
            Set(value As Integer)
                ReDim Preserve xs(value - 1)
                ReDim Preserve Values(value - 1)
                chart.Changed()
            End Set
        End Property

        Public Property X(index As Integer) As Object
            Get
                Return xs(index)
            End Get
            Set(value As Object)
                xs(index) = value
            End Set
        End Property

        Public Property Y(index As Integer) As Object
            Get
                Return Values(index)
            End Get
            Set(value As Object)
                Values(index) = If(IsDBNull(value), Nothing, value)
                chart.Changed()
            End Set
        End Property
    End Class

    ''' <summary>Pages of links, from <Page Name Text><Link Name Text ImageFile/></Page>; LinkClick gets the link.</summary>
    Public Class TopicBar
        Inherits ControlBase
        Public ReadOnly Property Pages As New TopicPages

        Friend Overrides Function MakeBase() As SWF.Control
            Return New SWF.FlowLayoutPanel With {.Width = 220, .Height = 400, .FlowDirection = SWF.FlowDirection.TopDown, .WrapContents = False, .AutoScroll = True}
        End Function

        Friend Overrides Sub Setup()
            For Each p As XElement In Def.Elements("Page")
                Dim page As New TopicPage(p.@Name)
                Base.Controls.Add(New SWF.Label With {.Text = If(p.@Text, p.@Name), .AutoSize = True, .Font = New Font(Base.Font, FontStyle.Bold)})
                For Each l As XElement In p.Elements("Link")
                    Dim link As New TopicLink(l.@Name, If(l.@Text, l.@Name))
                    If l.@ImageFile IsNot Nothing Then link.ImageFile = l.@ImageFile
                    AddHandler link.Base.LinkClicked, Sub() Raise("LinkClick", "Link", link)
                    Base.Controls.Add(link.Base)
                    page.Links.Add(link)
                Next
                Pages.Add(page)
            Next
        End Sub
    End Class

    Public Class TopicPages
        Inherits ObjectModel.KeyedCollection(Of String, TopicPage)
        Protected Overrides Function GetKeyForItem(item As TopicPage) As String
            Return item.Name
        End Function
    End Class

    Public Class TopicPage
        Public ReadOnly Property Name As String
        Public ReadOnly Property Links As New TopicLinks

        Friend Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class TopicLinks
        Inherits ObjectModel.KeyedCollection(Of String, TopicLink)
        Protected Overrides Function GetKeyForItem(item As TopicLink) As String
            Return item.Name
        End Function
    End Class

    Public Class TopicLink
        Friend ReadOnly Base As SWF.LinkLabel
        Public ReadOnly Property Name As String

        Friend Sub New(name As String, text As String)
            Me.Name = name
            Base = New SWF.LinkLabel With {.Text = text, .Name = name, .AutoSize = True, .ImageAlign = ContentAlignment.MiddleLeft, .Padding = New SWF.Padding(18, 0, 0, 0)}
        End Sub

        Public Property Text As String
            Get
                Return Base.Text
            End Get
            Set(value As String)
                Base.Text = value
            End Set
        End Property

        Public WriteOnly Property ImageFile As String
            Set(value As String)
                Base.Image = ControlBase.LoadImage(value)
            End Set
        End Property
    End Class

    ''' <summary>The current row of a table, one line per column: set Table and Columns ("a|b"), then Build.</summary>
    Public Class RecordGrid
        Inherits ControlBase
        Private tableValue As Foxtable.Table
        Public Property Columns As String = ""

        Friend Overrides Function MakeBase() As SWF.Control
            Dim g As New SWF.DataGridView With {.Width = 320, .Height = 400, .ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False}
            g.Columns.Add("Caption", "")
            g.Columns.Add("Value", "")
            Return g
        End Function

        Public Property Table As Foxtable.Table
            Get
                Return tableValue
            End Get
            Set(value As Foxtable.Table)
                If tableValue IsNot Nothing Then RemoveHandler tableValue.Binding.CurrentChanged, AddressOf CurrentChanged
                tableValue = value
                AddHandler tableValue.Binding.CurrentChanged, AddressOf CurrentChanged
            End Set
        End Property

        Private Sub CurrentChanged(sender As Object, e As EventArgs)
            If Base.IsDisposed Then RemoveHandler tableValue.Binding.CurrentChanged, AddressOf CurrentChanged Else Build()
        End Sub

        Public Sub Build()
            Dim g As SWF.DataGridView = DirectCast(Base, SWF.DataGridView)
            g.Rows.Clear()
            If tableValue Is Nothing OrElse tableValue.Current Is Nothing Then Exit Sub
            For Each c As String In Columns.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
                g.Rows.Add(tableValue.Cols(c).Caption, CStr(If(tableValue.Current(c), "")))
            Next
        End Sub
    End Class

End Namespace
