' Stand-in for the host platform, which is not to be had: it opens a project folder, keeps the tables
' in SQLite, loads the parts and runs their handlers on the forms of the project's definition file.

Friend Module Host
    Friend Folder As String
    Friend ReadOnly Defs As New List(Of String()), FormDefs As New Dictionary(Of String, List(Of String()))
    Friend ReadOnly Methods As New Dictionary(Of String, MethodInfo), ConnStrs As New Dictionary(Of String, String)
    Friend ReadOnly DataTableList As New Dictionary(Of String, DataTable), TableList As New Dictionary(Of String, Table)
    Friend ReadOnly FormList As New Dictionary(Of String, WinForm.Form)
    Friend Exited As Boolean

    Sub Main(args() As String)
        OpenProject(args(0))
        Dim main = Start()
        If main IsNot Nothing Then Application.Run(main)
    End Sub

    Friend Function Attr(d() As String, key As String) As String
        Dim t = d.FirstOrDefault(Function(x) x.StartsWith(key & "="))
        Return If(t Is Nothing, "", t.Substring(key.Length + 1))
    End Function

    Friend Function Def(ParamArray keys() As String) As String()
        Return Defs.FirstOrDefault(Function(d) keys.Select(Function(k, i) d(i) = k).All(Function(x) x))
    End Function

    Friend Sub OpenProject(dir As String)
        For Each f In Application.OpenForms.Cast(Of Windows.Forms.Form).ToList : f.Dispose() : Next
        Folder = Path.GetFullPath(dir) : Exited = False
        For Each c In New IDictionary() {FormDefs, Methods, ConnStrs, DataTableList, TableList, FormList} : c.Clear() : Next
        Defs.Clear()
        SqliteFunction.RegisterFunction(GetType(GetDate))
        Dim form As List(Of String()) = Nothing
        For Each line In File.ReadAllLines(Path.Combine(Folder, "project.def"))
            Dim d = line.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If d.Length = 0 OrElse d(0).StartsWith("#") Then Continue For
            If Char.IsWhiteSpace(line(0)) Then form.Add(d) : Continue For
            Defs.Add(d)
            If {"main", "form", "dropdown"}.Contains(d(0)) Then form = New List(Of String()) From {d} : FormDefs(d(1)) = form
        Next
        For Each d In Defs.Where(Function(x) x(0) = "connection")
            Dim db = Path.Combine(Folder, d(1) & ".db")
            If Not File.Exists(db) Then RunScript(db, Path.Combine(Folder, d(1) & ".sql"))
            If d.Contains("tables") Then
                For Each n In New Connection(d(1)).GetTableNames()
                    Dim t As New DataTable(New Data.DataTable(n), d(1))
                    t.Load()
                    Register(t)
                Next
            End If
        Next
        For Each p In Def("parts").Skip(1)
            For Each m In Assembly.Load(p).GetType("UserCode").GetMethods() : Methods(m.Name) = m : Next
        Next
    End Sub

    ' Shows the registration form first while no user is registered on this computer, then the main window.
    Friend Function Start() As WinForm.Form
        Dim main = Def("main")
        If ProjectConfig.GetConfigValue("reguser" & OO_00oOO.ComputerId, "") = "" Then
            Using f = OO_00oOO.Forms(Attr(main, "register")) : f.ShowDialog() : End Using
        End If
        If Exited Then Return Nothing
        Dim w = OO_00oOO.Forms(main(1))
        w.Open(Integer.MaxValue, Integer.MaxValue)
        Return If(Exited, Nothing, w)
    End Function

    Friend Sub ExitProject()
        If Exited Then Return
        Exited = True
        For Each f In Application.OpenForms.Cast(Of Windows.Forms.Form).ToList : f.Close() : Next
    End Sub

    Friend Function Run(method As String, arg As Object) As Object
        Try
            Return Methods(method).Invoke(Nothing, {arg})
        Catch ex As TargetInvocationException
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            Return Nothing
        End Try
    End Function

    Friend Sub Fire(method As String, e As Object)
        If method = "" OrElse Exited Then Return
        Run(method, e)
        For Each f In Application.OpenForms.OfType(Of WinForm.Form).ToList()
            For Each b In f.Bindings : b.ReadValue() : Next
        Next
    End Sub

    Friend Function Rel(parent As String, child As String) As String
        Return Def("relation", parent, child)(3)
    End Function

    Friend Sub Register(t As DataTable)
        DataTableList(t.T.TableName) = t
        TableList(t.T.TableName) = New Table(t)
    End Sub

    ' Attaches a file to a row's attachment column: the project event names the sub-folder.
    Friend Sub Attach(r As Data.DataRow, col As String, file As String)
        Dim e As New BeforeAttachFileEvents With {.DataRow = New DataRow(r)}
        Fire(Def("event", "BeforeAttachFile")(2), e)
        Dim dir = Path.Combine(Folder, "Attachments", e.SubFolder)
        Directory.CreateDirectory(dir)
        IO.File.Copy(file, Path.Combine(dir, Path.GetFileName(file)), True)
        r(col) = Path.Combine(e.SubFolder, Path.GetFileName(file))
    End Sub

    Friend Function Connect(name As String) As SqliteConnection
        Dim c As New SqliteConnection("Data Source=" & If(ConnStrs.ContainsKey(name), ServerDb(), Path.Combine(Folder, name & ".db")))
        c.Open()
        Return c
    End Function

    ' The setting FOXTABLE_DATASOURCE maps the database server of a connection string to a local SQLite file.
    Friend Function ServerDb() As String
        Dim db = Environment.GetEnvironmentVariable("FOXTABLE_DATASOURCE")
        If db <> "" AndAlso Not File.Exists(db) Then RunScript(db, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "reguser.sql"))
        Return db
    End Function

    Private Sub RunScript(db As String, script As String)
        Using c As New SqliteConnection("Data Source=" & db), k = c.CreateCommand()
            c.Open()
            k.CommandText = File.ReadAllText(script)
            k.ExecuteNonQuery()
        End Using
    End Sub

    <SqliteFunction(Name:="getdate", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Private Class GetDate
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Return Date.Now.ToString("yyyy-MM-dd HH:mm:ss")
        End Function
    End Class
End Module

Public Module OO_00oOO
    Public ReadOnly Functions As New FunctionList, Connections As New ConnectionList

    Public Function Tables(name As String) As Table
        If Not TableList.ContainsKey(name) AndAlso name.Contains(".") Then
            Dim p = name.Split("."c)
            TableList(name) = New Table(DataTables(p(1)), Tables(p(0)), Rel(p(0), p(1)))
        End If
        Return TableList(name)
    End Function

    Public Function DataTables(name As String) As DataTable
        Return DataTableList(name)
    End Function

    Public Function Forms(name As String) As WinForm.Form
        If Not FormList.ContainsKey(name) OrElse FormList(name).IsDisposed Then FormList(name) = New WinForm.Form(name)
        Return FormList(name)
    End Function

    Public ReadOnly Property ComputerId As String
        Get
            Dim h = MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(Environment.MachineName))
            Return BitConverter.ToString(h, 0, 8).Replace("-", "")
        End Get
    End Property

    Public Function Round2(value As Double, digits As Integer) As Double
        Return Math.Round(value, digits, MidpointRounding.AwayFromZero)
    End Function
End Module

Public Module O0__0_O0
    Private Function Cipher(key As String, iv As String) As SymmetricAlgorithm
        Dim a = Aes.Create()
        a.Key = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(key))
        a.IV = MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(iv))
        Return a
    End Function

    Public Function EncryptText(text As String, key As String, iv As String) As String
        Dim b = Encoding.UTF8.GetBytes(text)
        Return Convert.ToBase64String(Cipher(key, iv).CreateEncryptor().TransformFinalBlock(b, 0, b.Length))
    End Function

    ' Text that is no cipher of this key gives "".
    Public Function DecryptText(text As String, key As String, iv As String) As String
        Try
            Dim b = Convert.FromBase64String(text)
            Return Encoding.UTF8.GetString(Cipher(key, iv).CreateDecryptor().TransformFinalBlock(b, 0, b.Length))
        Catch
            Return ""
        End Try
    End Function
End Module

Public Module ProjectConfig
    Private Function ConfigFile() As String
        Return Path.Combine(Folder, "config.txt")
    End Function

    Public Function GetConfigValue(key As String, defaultValue As String) As String
        If Not File.Exists(ConfigFile) Then Return defaultValue
        Dim l = File.ReadAllLines(ConfigFile).FirstOrDefault(Function(x) x.StartsWith(key & "="))
        Return If(l Is Nothing, defaultValue, l.Substring(key.Length + 1))
    End Function

    Public Sub SaveConfigValue(key As String, value As String)
        Dim l = If(File.Exists(ConfigFile), File.ReadAllLines(ConfigFile).ToList, New List(Of String))
        l.RemoveAll(Function(x) x.StartsWith(key & "="))
        l.Add(key & "=" & value)
        File.WriteAllLines(ConfigFile, l)
    End Sub
End Module

Public Module Syscmd
    Public Class Project
        Public Shared Sub [Exit]()
            ExitProject()
        End Sub
    End Class
End Module

Public Class FunctionList
    Public Function Execute(name As String, ParamArray args() As Object) As Object
        Return Run(Def("function", name)(2), args)
    End Function
End Class

Public Class ConnectionList
    Default Public ReadOnly Property Item(name As String) As Connection
        Get
            Return New Connection(name)
        End Get
    End Property

    Public Function Contains(name As String) As Boolean
        Return ConnStrs.ContainsKey(name)
    End Function

    Public Sub Add(name As String, connStr As String)
        ConnStrs(name) = connStr
    End Sub

    ' False where no setting maps the server to this machine.
    Public Function TryConnect(connStr As String) As Boolean
        Dim db = ServerDb()
        If db = "" Then Return False
        Try
            Using c As New SqliteConnection("Data Source=" & db) : c.Open() : End Using
            Return True
        Catch
            Return False
        End Try
    End Function
End Class

Public Class Connection
    Private ReadOnly Name As String

    Friend Sub New(name As String)
        Me.Name = name
    End Sub

    Public Function GetTableNames() As List(Of String)
        Dim l As New List(Of String)
        Using c = Connect(Name), k = c.CreateCommand()
            k.CommandText = "select name from sqlite_master where type='table' order by rowid"
            Using r = k.ExecuteReader()
                While r.Read() : l.Add(r.GetString(0)) : End While
            End Using
        End Using
        Return l
    End Function
End Class

Public Class SQLCommand
    Public ConnectionName, CommandText As String

    Private Function Run(Of T)(f As Func(Of SqliteCommand, T)) As T
        Using c = Connect(ConnectionName), k = c.CreateCommand()
            k.CommandText = RegularExpressions.Regex.Replace(CommandText, "\{(.+?)\}", "[$1]")
            Return f(k)
        End Using
    End Function

    Public Function ExecuteScalar() As Object
        Return Run(Function(k)
                       Dim v = k.ExecuteScalar()
                       Return If(TypeOf v Is DBNull, Nothing, v)
                   End Function)
    End Function

    Public Function ExecuteNonQuery() As Integer
        Return Run(Function(k) k.ExecuteNonQuery())
    End Function

    Public Function ExecuteReader(Optional x As Boolean = False) As DataTable
        Return Run(Function(k)
                       Dim t As New Data.DataTable()
                       t.Load(k.ExecuteReader())
                       Return New DataTable(t, ConnectionName)
                   End Function)
    End Function
End Class

Public Class FormEventArgs
    Public Form As WinForm.Form
End Class

Public Class ControlEventArgs
    Inherits FormEventArgs
End Class

Public Class TreeViewEventArgs
    Inherits FormEventArgs
    Public Node As WinForm.TreeNode
End Class

Public Class BeforeAttachFileEvents
    Public DataRow As DataRow
    Public SubFolder As String = ""
End Class
