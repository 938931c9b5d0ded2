' Stand-in for the host's forms (not the real product): Windows Forms built from the project's
' definition file, their events bound to the parts' handlers.
Namespace WinForm
    Public Class Form
        Inherits Windows.Forms.Form
        Public DropDownBox As DropDownBox
        Friend ReadOnly Bindings As New List(Of Binding)
        Private ReadOnly Head As String()

        Friend Sub New(name As String)
            Dim def = FormDefs(name)
            Head = def(0) : Text = name : Me.Name = name
            Size = New Drawing.Size(660, 540)
            StartPosition = FormStartPosition.CenterScreen
            If Head(0) = "main" Then
                Dim tabs As New TabControl With {.Dock = DockStyle.Fill}
                For Each n In DataTableList.Keys.ToList()
                    Dim tp As New TabPage(n)
                    tp.Controls.Add(Grid(Tables(n)))
                    tp.Controls(0).Dock = DockStyle.Fill
                    tabs.TabPages.Add(tp)
                Next
                Dim menu As New MenuStrip
                menu.Items.Add("保存", Nothing, Sub() DataTables(tabs.SelectedTab.Text).Save())
                Dim list = CType(menu.Items.Add("窗口"), ToolStripMenuItem)
                For Each d In Defs.Where(Function(x) x(0) = "form")
                    list.DropDownItems.Add(d(1), Nothing, Sub() Forms(d(1)).Open(Integer.MaxValue, Integer.MaxValue))
                Next
                MyBase.Controls.Add(tabs)
                MyBase.Controls.Add(menu)
            Else
                Dim p As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True}
                MyBase.Controls.Add(p)
                For Each d In def.Skip(1) : AddControl(p, d) : Next
            End If
            AddHandler Load, Sub() Fire(Attr(Head, "Load"), New FormEventArgs With {.Form = Me})
            AddHandler FormClosed, Sub() Fire(Attr(Head, "AfterClose"), New FormEventArgs With {.Form = Me})
        End Sub

        Private Function Grid(t As Table) As DataGridView
            Dim g As New DataGridView With {.DataSource = t.BS, .Size = New Drawing.Size(620, 150), .AllowUserToAddRows = False}
            t.Grids.Add(g)
            AddHandler g.DataBindingComplete, Sub() t.Arrange()
            AddHandler g.Disposed, Sub() t.Grids.Remove(g)
            ' A double click below the rows adds a row, as the host lets its users do.
            AddHandler g.MouseDoubleClick, Sub(s, a)
                                               If g.HitTest(a.X, a.Y).Type = DataGridViewHitTestType.None Then t.AddNew()
                                           End Sub
            Dim att = Def("attach", t.DT?.T.TableName)
            If att IsNot Nothing Then
                AddHandler g.CellDoubleClick, Sub(s, a)
                                                  If a.RowIndex < 0 OrElse g.Columns(a.ColumnIndex).Name <> att(2) Then Return
                                                  Using dlg As New OpenFileDialog
                                                      If dlg.ShowDialog() = DialogResult.OK Then Attach(t.Current.R, att(2), dlg.FileName)
                                                  End Using
                                              End Sub
            End If
            Return g
        End Function

        ' A control line: name (its kind is the name without digits), caption, then key=value settings.
        Private Sub AddControl(p As FlowLayoutPanel, d() As String)
            If d(0) = "table" Then
                If Attr(d, "on") <> "" Then
                    TableList(d(1)) = New Table(DataTables(Attr(d, "on")))
                ElseIf Not d(1).Contains(".") AndAlso Not DataTableList.ContainsKey(d(1)) Then
                    TableList(d(1)) = New Table(Nothing)
                End If
                p.Controls.Add(Grid(Tables(d(1))))
                Return
            End If
            Dim caption = If(d.Length > 1 AndAlso Not d(1).Contains("="), d(1), "")
            Dim c As Control
            Select Case d(0).TrimEnd("0123456789".ToCharArray())
                Case "TextBox" : c = New TextBox
                Case "ComboBox" : c = New ComboBox With {.ComboList = Attr(d, "list")}
                Case "DropBox" : c = New DropDownBox With {.Drop = Attr(d, "drop")}
                Case "DateTimePicker" : c = New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy-MM-dd HH:mm"}
                Case "TreeView" : c = New TreeView With {.Size = New Drawing.Size(250, 300)}
                Case "Chart" : c = New Chart
                Case "Label" : c = New Label With {.AutoSize = True, .Text = caption} : caption = ""
                Case Else : c = New Button With {.Text = caption} : caption = ""
            End Select
            c.Name = d(0)
            If caption <> "" Then p.Controls.Add(New Label With {.Text = caption, .AutoSize = True})
            p.Controls.Add(c)
            If TypeOf c Is DropDownBox Then
                Dim b As New Button With {.Name = d(0) & "_Drop", .Text = "▼", .Width = 30}
                AddHandler b.Click, Sub() CType(c, DropDownBox).DropDown()
                p.Controls.Add(b)
            End If
            Dim from = Attr(d, "from").Split("."c)
            If from.Length = 2 Then
                CType(c, ComboBox).ComboList = String.Join("|", DataTables(from(0)).T.Rows.Cast(Of Data.DataRow).Select(Function(r) r(from(1))))
            End If
            If Attr(d, "bind") <> "" Then
                Dim b = c.DataBindings.Add(If(TypeOf c Is DateTimePicker, "Value", "Text"), Tables(Attr(Head, "source")).BS, Attr(d, "bind"), True, DataSourceUpdateMode.OnPropertyChanged)
                If TypeOf c Is DateTimePicker Then b.NullValue = Date.Now
                Bindings.Add(b)
            End If
            Dim e As New ControlEventArgs With {.Form = Me}
            If Attr(d, "Click") <> "" Then AddHandler c.Click, Sub() Fire(Attr(d, "Click"), e)
            If Attr(d, "ValueChanged") <> "" Then AddHandler CType(c, DateTimePicker).ValueChanged, Sub() Fire(Attr(d, "ValueChanged"), e)
            If Attr(d, "NodeClick") <> "" Then
                AddHandler CType(c, TreeView).NodeMouseClick, Sub(s, a) Fire(Attr(d, "NodeClick"), New TreeViewEventArgs With {.Form = Me, .Node = a.Node})
            End If
        End Sub

        ' Shadows the control collection: the handlers find a control by name, of any kind.
        Public Shadows Function Controls(name As String) As Object
            ' Searches nested containers too, so controls inside the FlowLayoutPanel or a tab page
            ' are found, and gives Nothing when none matches; the Windows Forms Controls(key)
            ' indexer looks only at direct children.
            Return MyBase.Controls.Find(name, True).FirstOrDefault()
        End Function

        Public ReadOnly Property Opened As Boolean
            Get
                Return Visible
            End Get
        End Property

        ' Integer.MaxValue centres the form; AfterLoad runs once it shows.
        Public Sub Open(x As Integer, y As Integer)
            If x <> Integer.MaxValue Then
                StartPosition = FormStartPosition.Manual
                Location = New Drawing.Point(x, y)
            End If
            Show()
            Fire(Attr(Head, "AfterLoad"), New FormEventArgs With {.Form = Me})
        End Sub
    End Class

    Friend Class TextBox
        Inherits Windows.Forms.TextBox

        Public Property Value As Object
            Get
                Return Text
            End Get
            Set(value As Object)
                Text = CStr(value)
            End Set
        End Property
    End Class

    Friend Class ComboBox
        Inherits Windows.Forms.ComboBox

        Public WriteOnly Property ComboList As String
            Set(value As String)
                Items.Clear()
                If value <> "" Then Items.AddRange(value.Split("|"c))
            End Set
        End Property
    End Class

    ' A text box whose button opens a drop-down form.
    Public Class DropDownBox
        Inherits Windows.Forms.TextBox
        Friend Drop As String, DropForm As Form

        Public WriteOnly Property Value As Object
            Set(value As Object)
                Text = CStr(value)
            End Set
        End Property

        Public Sub CloseDropdown()
            DropForm.Close()
        End Sub

        Friend Sub DropDown()
            DropForm = Forms(Drop)
            DropForm.DropDownBox = Me
            Dim p = PointToScreen(New Drawing.Point(0, Height))
            DropForm.Open(p.X, p.Y)
        End Sub
    End Class

    Public Class TreeView
        Inherits Windows.Forms.TreeView
        ''' <summary>
        ''' Hides the Windows Forms Nodes collection behind one that can only insert a plain
        ''' top-level node, so BuildTree itself has to go through MyBase.Nodes.
        ''' </summary>
        Public ReadOnly Shadows Nodes As New TreeNodeCollection(Me)

        ' One level of nodes per column of levels; a node holds the first row that made it.
        Public Sub BuildTree(table As String, levels As String, filter As String, sort As String)
            MyBase.Nodes.Clear()
            For Each r In DataTables(table).T.Select(filter, sort)
                Dim nodes = MyBase.Nodes
                For Each c In levels.Split("|"c)
                    Dim s = r(c).ToString()
                    If s = "" Then Exit For
                    Dim n = nodes.Cast(Of TreeNode).FirstOrDefault(Function(x) x.Text = s)
                    If n Is Nothing Then
                        n = New TreeNode With {.Text = s, .DataRow = New DataRow(r)}
                        nodes.Add(n)
                    End If
                    nodes = n.Nodes
                Next
            Next
        End Sub
    End Class

    Public Class TreeNodeCollection
        Private ReadOnly V As Windows.Forms.TreeView

        Friend Sub New(v As Windows.Forms.TreeView)
            Me.V = v
        End Sub

        Public Sub Insert(text As String, index As Integer)
            V.Nodes.Insert(index, New TreeNode With {.Text = text})
        End Sub
    End Class

    Public Class TreeNode
        Inherits Windows.Forms.TreeNode
        Public DataRow As DataRow
    End Class

    ' A chart renderer is not rebuilt: this control shows the header and each series' texts and values.
    Public Class Chart
        Inherits Label
        Public VisualEffect, LegendVisible As Boolean
        Public HeaderText, DataSource As String
        Public ChartType As ChartTypeEnum, LegendCompass As CompassEnum
        Public ReadOnly SeriesList As New SeriesList
        Private Shown As String

        Friend Sub New()
            Size = New Drawing.Size(300, 230)
            Dim idle As EventHandler = Sub()
                                           If Text = Shown Then Return
                                           Shown = Text
                                           Invalidate()
                                       End Sub
            AddHandler Application.Idle, idle
            AddHandler Disposed, Sub() RemoveHandler Application.Idle, idle
        End Sub

        ''' <summary>
        ''' The getter rebuilds the text from the series on every read and ignores whatever the
        ''' setter stored, unlike a Label, which returns the text it was given.
        ''' </summary>
        Public Overrides Property Text As String
            Get
                Dim s As New Text.StringBuilder(HeaderText & vbLf)
                For Each x In SeriesList
                    If x.X.DataField = "" Then
                        s.AppendLine($"{x.Text}: {String.Join(", ", x.Y.Values)} {x.DataLabelText}")
                        Continue For
                    End If
                    For Each r As Data.DataRow In DataTables(DataSource).T.Rows
                        s.AppendLine($"{r(x.X.DataField)}: {x.DataLabelText.Replace("{#YVAL}", r(x.Y.DataField).ToString())}")
                    Next
                Next
                Return s.ToString()
            End Get
            Set(value As String)
                MyBase.Text = value
            End Set
        End Property
    End Class

    Public Class SeriesList
        Inherits List(Of ChartSeries)

        Public Overloads Function Add() As ChartSeries
            Dim s As New ChartSeries
            MyBase.Add(s)
            Return s
        End Function
    End Class

    Public Class ChartSeries
        Public ReadOnly X As New ChartData, Y As New ChartData
        Public DataLabelText As String = "", Text As String

        Public WriteOnly Property Length As Integer
            Set(value As Integer)
                Y.Values = New Double(value - 1) {}
            End Set
        End Property
    End Class

    Public Class ChartData
        Public DataField As String = ""
        Friend Values As Double() = {}

        Default Public WriteOnly Property Item(index As Integer) As Double
            Set(value As Double)
                Values(index) = value
            End Set
        End Property
    End Class
End Namespace
