' Stand-in for the host's tables (not the real product): data tables kept in SQLite through System.Data,
' table views bound through BindingSource, and the table builders.
Public Class DataTable
    Friend ReadOnly T As Data.DataTable, Conn As String
    Public LoadFilter As String

    Friend Sub New(t As Data.DataTable, conn As String)
        Me.T = t : Me.Conn = conn
        t.ExtendedProperties("fox") = Me
    End Sub

    Public ReadOnly Property DataCols As Data.DataColumnCollection
        Get
            Return T.Columns
        End Get
    End Property

    Public ReadOnly Property DataRows As List(Of DataRow)
        Get
            Return [Select]("")
        End Get
    End Property

    Public Function [Select](filter As String) As List(Of DataRow)
        Return T.Select(filter).Select(Function(r) New DataRow(r)).ToList()
    End Function

    Public Function Compute(expr As String, Optional filter As String = "") As Object
        Dim v = T.Compute(expr, filter)
        Return If(TypeOf v Is DBNull, Nothing, v)
    End Function

    Public Function Find(filter As String, sort As String, index As Integer) As DataRow
        Dim rs = T.Select(filter, sort)
        Return If(index < rs.Length, New DataRow(rs(index)), Nothing)
    End Function

    Public Function AddNew(Optional count As Integer = 1) As DataRow
        Dim r As Data.DataRow = Nothing
        For i = 1 To count
            r = T.NewRow()
            T.Rows.Add(r)
        Next
        Return New DataRow(r)
    End Function

    ' Reloads the rows from the database, those that LoadFilter selects; new rows get the next free key.
    Public Sub Load(Optional all As Boolean = True, Optional x As Object = Nothing)
        Dim sql = "select * from [" & T.TableName & "]" & If(LoadFilter <> "", " where " & LoadFilter, "")
        Using c = Connect(Conn), a As New SqliteDataAdapter(sql, c), k = c.CreateCommand()
            T.Clear()
            a.Fill(T)
            k.CommandText = "select ifnull(max(_Identify), 0) + 1 from [" & T.TableName & "]"
            T.Columns("_Identify").AutoIncrement = True
            T.Columns("_Identify").AutoIncrementSeed = CLng(k.ExecuteScalar())
        End Using
    End Sub

    Public Sub Save()
        SaveRows(T.Rows.Cast(Of Data.DataRow).ToList())
    End Sub

    ' Writes added, changed and deleted rows to the database.
    Friend Sub SaveRows(rows As List(Of Data.DataRow))
        Dim cols = T.Columns.Cast(Of Data.DataColumn).Where(Function(x) x.ColumnName <> "_Identify").ToList()
        Using c = Connect(Conn)
            For Each r In rows
                If r.HasVersion(Data.DataRowVersion.Proposed) Then r.EndEdit()
                Dim k = c.CreateCommand()
                Select Case r.RowState
                    Case Data.DataRowState.Added
                        k.CommandText = $"insert into [{T.TableName}] ([_Identify]{String.Concat(cols.Select(Function(x) $", [{x}]"))}) values (@id{String.Concat(cols.Select(Function(x, i) ", @p" & i))})"
                    Case Data.DataRowState.Modified
                        k.CommandText = $"update [{T.TableName}] set {String.Join(", ", cols.Select(Function(x, i) $"[{x}] = @p{i}"))} where [_Identify] = @id"
                    Case Data.DataRowState.Deleted
                        k.CommandText = $"delete from [{T.TableName}] where [_Identify] = @id"
                    Case Else
                        Continue For
                End Select
                If r.RowState = Data.DataRowState.Deleted Then
                    k.Parameters.AddWithValue("@id", r("_Identify", Data.DataRowVersion.Original))
                Else
                    k.Parameters.AddWithValue("@id", r("_Identify"))
                    For i = 0 To cols.Count - 1 : k.Parameters.AddWithValue("@p" & i, r(cols(i))) : Next
                End If
                k.ExecuteNonQuery()
                r.AcceptChanges()
            Next
        End Using
    End Sub
End Class

Public Class DataRow
    Friend ReadOnly R As Data.DataRow

    Friend Sub New(r As Data.DataRow)
        Me.R = r
    End Sub

    Friend Overridable Function Col(key As Object) As String
        Return If(TypeOf key Is String, CStr(key), R.Table.Columns(CInt(key)).ColumnName)
    End Function

    ' An empty value reads as "" in a text column and as Nothing in others.
    Default Public Property Item(key As Object) As Object
        Get
            Dim v = R(Col(key))
            If TypeOf v IsNot DBNull Then Return v
            Return If(R.Table.Columns(Col(key)).DataType Is GetType(String), "", Nothing)
        End Get
        Set(value As Object)
            R(Col(key)) = If(value, DBNull.Value)
        End Set
    End Property

    Public Sub Delete()
        R.Delete()
    End Sub

    Public Function GetParentRow(parent As String) As DataRow
        Return DataTables(parent).Find("[_Identify] = " & R(Rel(parent, R.Table.TableName)).ToString(), "", 0)
    End Function
End Class

Public Class Row
    Inherits DataRow
    Private ReadOnly T As Table

    Friend Sub New(t As Table, r As Data.DataRow)
        MyBase.New(r)
        Me.T = t
    End Sub

    Friend Overrides Function Col(key As Object) As String
        Return If(TypeOf key Is String, CStr(key), T.Cols(key).Caption)
    End Function

    Public Sub Save()
        CType(R.Table.ExtendedProperties("fox"), DataTable).SaveRows(New List(Of Data.DataRow) From {R})
    End Sub

    Public Sub Reject()
        If R.HasVersion(Data.DataRowVersion.Proposed) Then R.CancelEdit()
        R.RejectChanges()
    End Sub

    Public Function IsNull(col As String) As Boolean
        Return R.IsNull(col)
    End Function
End Class

' A view of a data table as a grid shows it; a Parent.Child table follows the parent's current row.
Public Class Table
    Friend DT As DataTable, V As Data.DataView
    Friend ReadOnly BS As New BindingSource, Grids As New List(Of DataGridView)
    Private ReadOnly Sticky As New List(Of Object)
    Private ReadOnly Parent As Table, Key As String
    Private F As String = ""
    Public ReadOnly Cols As New ColCollection

    Friend Sub New(dt As DataTable, Optional parent As Table = Nothing, Optional key As String = Nothing)
        Me.Parent = parent : Me.Key = key
        If dt IsNot Nothing Then DataSource = dt.T
        If parent Is Nothing Then Return
        AddHandler parent.BS.CurrentChanged, Sub() Apply()
        Apply()
    End Sub

    Public WriteOnly Property DataSource As Object
        Set(value As Object)
            Dim t As Data.DataTable = value
            DT = If(TryCast(t.ExtendedProperties("fox"), DataTable), New DataTable(t, Nothing))
            V = New Data.DataView(t)
            BS.DataSource = V
            For Each g In Grids ' Mono's grid keeps its old columns otherwise
                g.DataSource = Nothing
                g.DataSource = BS
            Next
            Cols.L.Clear()
            For Each c As Data.DataColumn In t.Columns : Cols.L.Add(New Col(Me, c.ColumnName)) : Next
        End Set
    End Property

    ' Rows added through this table stay in view under its filter until the filter is set again.
    Private Sub Apply()
        Dim s = F
        If s <> "" AndAlso Sticky.Count > 0 Then s = $"({s}) or [_Identify] in ({String.Join(",", Sticky)})"
        If Parent IsNot Nothing Then
            Dim p = If(Parent.Current Is Nothing, "False", $"[{Key}] = {Parent.Current("_Identify")}")
            s = If(s = "", p, $"{p} and ({s})")
        End If
        V.RowFilter = s
    End Sub

    Public WriteOnly Property Filter As String
        Set(value As String)
            F = If(value, "")
            Sticky.Clear()
            Apply()
        End Set
    End Property

    Public WriteOnly Property Sort As String
        Set(value As String)
            V.Sort = value
        End Set
    End Property

    Public ReadOnly Property Current As Row
        Get
            If BS.Position < 0 OrElse BS.Position >= BS.Count Then Return Nothing
            Return New Row(Me, CType(BS.Current, Data.DataRowView).Row)
        End Get
    End Property

    Public ReadOnly Property Rows As List(Of Row)
        Get
            Return V.Cast(Of Data.DataRowView).Select(Function(x) New Row(Me, x.Row)).ToList()
        End Get
    End Property

    Public Function AddNew() As Row
        Dim r = DT.T.NewRow()
        If Parent IsNot Nothing Then r(Key) = Parent.Current("_Identify")
        DT.T.Rows.Add(r)
        Sticky.Add(r("_Identify"))
        Apply()
        For i = 0 To V.Count - 1
            If V(i).Row Is r Then BS.Position = i
        Next
        Return New Row(Me, r)
    End Function

    Public Function Compute(expr As String, Optional filter As String = "") As Object
        Return DT.Compute(expr, String.Join(" and ", {V.RowFilter, filter}.Where(Function(x) x <> "").Select(Function(x) $"({x})")))
    End Function

    Public WriteOnly Property DefaultRowHeight As Integer
        Set(value As Integer)
            For Each g In Grids : g.RowTemplate.Height = value : Next
        End Set
    End Property

    Public Sub AutoSizeCols(x As Integer)
        For Each g In Grids : g.AutoResizeColumns() : Next
    End Sub

    ' Shows the columns in the grids in the order and visibility of Cols.
    Friend Sub Arrange()
        For Each g In Grids
            For Each c In Cols.L.Where(Function(x) g.Columns.Contains(x.Caption)).ToList()
                Dim col = g.Columns(c.Caption)
                If col.Index <> c.Index Then
                    g.Columns.Remove(col)
                    g.Columns.Insert(c.Index, col)
                End If
                col.Visible = c.Shown
            Next
        Next
    End Sub
End Class

Public Class ColCollection
    Friend ReadOnly L As New List(Of Col)

    Default Public ReadOnly Property Item(key As Object) As Col
        Get
            Return If(TypeOf key Is String, L.First(Function(c) c.Caption = CStr(key)), L(CInt(key)))
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return L.Count
        End Get
    End Property
End Class

Public Class Col
    Private ReadOnly T As Table
    Public ReadOnly Caption As String
    Friend Shown As Boolean = True

    Friend Sub New(t As Table, name As String)
        Me.T = t : Caption = name
    End Sub

    Public ReadOnly Property Index As Integer
        Get
            Return T.Cols.L.IndexOf(Me)
        End Get
    End Property

    Public WriteOnly Property Visible As Boolean
        Set(value As Boolean)
            Shown = value
            T.Arrange()
        End Set
    End Property

    Public Sub Move(index As Integer)
        T.Cols.L.Remove(Me)
        T.Cols.L.Insert(index, Me)
        T.Arrange()
    End Sub
End Class

Public Enum ChartTypeEnum
    Pie
End Enum

Public Enum CompassEnum
    East
End Enum

Public Enum JoinModeEnum
    Inner
End Enum

Public Enum DateGroupEnum
    Year
End Enum

Public Enum AggregateEnum
    Count
End Enum

Public Enum ADOXType
    varchar
    int
    money
    datetime
    text
End Enum

Public Class DataTableBuilder
    Private ReadOnly T As Data.DataTable

    Public Sub New(name As String)
        T = New Data.DataTable(name)
    End Sub

    ''' <summary>
    ''' The size argument is ignored in this stub, so text columns get no length limit, unlike the
    ''' host's builder, which takes it as the length of a text column.
    ''' </summary>
    Public Sub AddDef(name As String, type As Type, Optional size As Integer = 0)
        T.Columns.Add(name, type)
    End Sub

    Public Sub Build(Optional x As Boolean = True)
        Register(New DataTable(T, Nothing))
    End Sub
End Class

Public Class BuilderDefs
    Friend ReadOnly L As New List(Of Object()), Exps As New Dictionary(Of String, String)

    Public Sub AddDef(name As String, ParamArray args() As Object)
        L.Add(New Object() {name}.Concat(args).ToArray())
    End Sub

    Public Sub AddExp(name As String, expr As String, ParamArray args() As Object)
        L.Add({name})
        Exps(name) = expr
    End Sub
End Class

' Groups the rows that Filter selects and sums the totals of each group.
Public Class GroupTableBuilder
    Private ReadOnly Name As String, Src As DataTable
    Public ReadOnly Groups As New BuilderDefs, Totals As New BuilderDefs
    Public Filter As String

    Public Sub New(name As String, src As DataTable)
        Me.Name = name : Me.Src = src
    End Sub

    Public Sub Build()
        Dim t As New Data.DataTable(Name)
        Dim gs = Groups.L.Select(Function(d) CStr(d(0))).ToList(), ts = Totals.L.Select(Function(d) CStr(d(0))).ToList()
        For Each g In gs : t.Columns.Add(g, Src.T.Columns(g).DataType) : Next
        For Each c In ts : t.Columns.Add(c, GetType(Double)) : Next
        For Each grp In Src.T.Select(Filter).GroupBy(Function(r) String.Join(vbTab, gs.Select(Function(g) r(g))))
            Dim nr = t.Rows.Add()
            For Each g In gs : nr(g) = grp.First()(g) : Next
            For Each c In ts : nr(c) = grp.Sum(Function(r) If(r.IsNull(c), 0, CDbl(r(c)))) : Next
        Next
        Register(New DataTable(t, Nothing))
    End Sub
End Class

' A cross table from SQL: a row per horizontal group, per vertical group a column for each total,
' a date column grouped by year or by month; row and column totals; "/" divides as real numbers, as in Access.
Public Class SQLCrossTableBuilder
    Private ReadOnly Name, Src As String, Joins As New List(Of String)
    Public ConnectionName, Filter As String
    Public HorizontalTotal, VerticalTotal As Boolean
    Public ReadOnly HGroups As New BuilderDefs, VGroups As New BuilderDefs, Totals As New BuilderDefs

    Public Sub New(name As String, src As String)
        Me.Name = name : Me.Src = src
    End Sub

    Public Sub AddTable(t1 As String, c1 As String, t2 As String, c2 As String, mode As JoinModeEnum)
        Joins.Add($" {mode} join [{t2}] on [{t1}].[{c1}] = [{t2}].[{c2}]")
    End Sub

    Private Function ColKey(r As Data.DataRow) As String
        Return String.Join("_", VGroups.L.Select(Function(d)
                                                      Dim v = r(CStr(d(0)))
                                                      If TypeOf v Is Date Then v = If(d.Length > 2 AndAlso d(1).Equals(DateGroupEnum.Year), CDate(v).Year, CDate(v).Month)
                                                      Return String.Format(CStr(d(d.Length - 1)), v)
                                                  End Function))
    End Function

    Public Function BuildDataSource() As Data.DataTable
        Dim src As New Data.DataTable()
        Using c = Connect(ConnectionName), k = c.CreateCommand()
            Dim exps = Totals.L.Select(Function(d, i) If(Totals.Exps.ContainsKey(CStr(d(0))), $", {Totals.Exps(CStr(d(0))).Replace("/", "*1.0/")} as [__{i}]", ""))
            k.CommandText = $"select [{Me.Src}].*{String.Concat(exps)} from [{Me.Src}]{String.Concat(Joins)}"
            src.Load(k.ExecuteReader())
        End Using
        Dim rows = src.Select(Filter, $"[{VGroups.L(0)(0)}]")
        Dim hs = HGroups.L.Select(Function(d) CStr(d(0))).ToList()
        Dim keys = rows.Select(AddressOf ColKey).Distinct().ToList()
        If HorizontalTotal Then keys.Add("合计")
        Dim caption = Function(d As Object()) If(d.Length > 2, CStr(d(2)), CStr(d(0)))
        Dim t As New Data.DataTable(Name)
        For Each h In hs : t.Columns.Add(h) : Next
        For Each key In keys
            For Each d In Totals.L : t.Columns.Add(key & "_" & caption(d), GetType(Double)) : Next
        Next
        For Each g In rows.GroupBy(Function(r) String.Join(vbTab, hs.Select(Function(h) r(h))))
            Dim nr = t.Rows.Add()
            For Each h In hs : nr(h) = g.First()(h) : Next
            For Each key In keys
                Dim cell = g.Where(Function(r) key = "合计" OrElse ColKey(r) = key).ToList()
                For i = 0 To Totals.L.Count - 1
                    Dim d = Totals.L(i), ex = "__" & i
                    nr(key & "_" & caption(d)) = If(Totals.Exps.ContainsKey(CStr(d(0))),
                        cell.Sum(Function(r) If(r.IsNull(ex), 0, CDbl(r(ex)))),
                        If(d.Length > 1 AndAlso d(1).Equals(AggregateEnum.Count), cell.Where(Function(r) Not r.IsNull(CStr(d(0)))).Count(),
                        cell.Sum(Function(r) If(r.IsNull(CStr(d(0))), 0, CDbl(r(CStr(d(0))))))))
                Next
            Next
        Next
        If VerticalTotal AndAlso hs.Count > 0 Then
            Dim tr = t.NewRow()
            tr(hs(0)) = "合计"
            For Each c In t.Columns.Cast(Of Data.DataColumn).Skip(hs.Count)
                tr(c) = t.Rows.Cast(Of Data.DataRow).Sum(Function(r) CDbl(r(c)))
            Next
            t.Rows.Add(tr)
        End If
        Return t
    End Function
End Class

' Schema changes on a SQLite database; every table gets an integer key _Identify.
Public Class ADOXBuilder
    Friend ReadOnly Conn As String
    Friend C As SqliteConnection

    Public Sub New(conn As String)
        Me.Conn = conn
    End Sub

    Public Sub Open()
        C = Connect(Conn)
    End Sub

    Public Sub Close()
        C.Dispose()
    End Sub

    Friend Sub Exec(sql As String)
        Using k = C.CreateCommand()
            k.CommandText = sql
            k.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Tables(name As String) As ADOXTable
        Return New ADOXTable(Me, name, True)
    End Function

    Public Function NewTable(name As String) As ADOXTable
        Return New ADOXTable(Me, name, False)
    End Function

    Public Sub AddTable(t As ADOXTable, x As Boolean, y As Boolean)
        Exec($"create table [{t.Name}] ([_Identify] INTEGER PRIMARY KEY{String.Concat(t.Cols.Select(Function(c) ", " & c))})")
    End Sub
End Class

Public Class ADOXTable
    Private ReadOnly Db As ADOXBuilder, Exists As Boolean
    Friend ReadOnly Name As String, Cols As New List(Of String)

    Friend Sub New(db As ADOXBuilder, name As String, exists As Boolean)
        Me.Db = db : Me.Name = name : Me.Exists = exists
    End Sub

    Public Sub AddColumn(name As String, type As ADOXType, size As Integer)
        Dim c = $"[{name}] {If(type = ADOXType.varchar, $"VARCHAR({size})", {"", "INTEGER", "MONEY", "DATETIME", "TEXT"}(type))}"
        If Exists Then Db.Exec($"alter table [{Me.Name}] add column {c}") Else Cols.Add(c)
    End Sub
End Class
