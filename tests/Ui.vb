' Runs each test on one UI thread from a fresh copy of project/, and answers the modal boxes it opens.
Friend Module Ui
    ''' <summary>
    ''' Run adds each test body here, and the UI thread takes them one at a time, in order.
    ''' </summary>
    Private ReadOnly Jobs As New Concurrent.BlockingCollection(Of Action)
    Private UiThread As Threading.Thread
    Friend ReadOnly Messages As New List(Of String)
    Friend Answer As DialogResult, SavePath, Dir As String, OnModal As Action(Of Form)

    Friend Sub Run(body As Action)
        If UiThread Is Nothing Then
            ' Made once and reused by every test, so all forms live on one thread; it is a
            ' background thread, and STA is the apartment Windows Forms dialogs need.
            UiThread = New Threading.Thread(Sub()
                                                ' A Windows Forms timer ticks only while this thread
                                                ' pumps messages, so Tick runs while a modal box
                                                ' blocks a test body, not between jobs.
                                                Dim t As New Timer With {.Interval = 50}
                                                AddHandler t.Tick, AddressOf Tick
                                                t.Start()
                                                For Each j In Jobs.GetConsumingEnumerable() : j() : Next
                                            End Sub) With {.IsBackground = True}
            UiThread.SetApartmentState(Threading.ApartmentState.STA)
            UiThread.Start()
        End If
        ' The exception is carried back and rethrown on the test's thread, and its text keeps the
        ' UI thread's stack.
        Dim err As Exception = Nothing, done As New Threading.ManualResetEventSlim
        Jobs.Add(Sub()
                     Try
                         body()
                     Catch ex As Exception
                         err = ex
                     End Try
                     done.Set()
                 End Sub)
        done.Wait()
        If err IsNot Nothing Then Throw New Exception(err.ToString())
    End Sub

    Private Function Field(o As Object, name As String) As Object
        Dim t = o.GetType()
        ' GetField does not return private fields declared on a base type, so the loop climbs
        ' until one declares the field.
        While t.GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance) Is Nothing : t = t.BaseType : End While
        Return t.GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(o)
    End Function

    Private Sub Tick(s As Object, e As EventArgs)
        For Each f In Application.OpenForms.Cast(Of Form).ToList()
            ' These are internal form types and fields of the Windows Forms implementation in use,
            ' matched by name.
            If f.GetType().Name = "MessageBoxForm" Then
                Messages.Add(CStr(Field(f, "msgbox_text")))
                ' Setting DialogResult ends the box with Answer, so one Answer serves every box
                ' until a test changes it.
                f.DialogResult = Answer
            ElseIf f.GetType().Name = "DialogForm" Then
                Dim dlg = Field(f, "owner")
                CType(Field(dlg, "fileNameComboBox"), ComboBox).Text = SavePath
                CType(Field(dlg, "openSaveButton"), Button).PerformClick()
            ElseIf f.Modal Then
                ' Deferred with BeginInvoke so the handler runs after this tick; OnModal serves
                ' one dialog and is then cleared, so later dialogs are simply closed.
                f.BeginInvoke(If(OnModal, Sub(x As Form) x.Close()), f)
                OnModal = Nothing
            End If
        Next
    End Sub

    ' Opens a fresh copy of project/ as the start does.
    Friend Function Fresh() As String
        Dir = Path.Combine(Path.GetTempPath(), "fox" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Dir)
        ' Copies only the files of project/ next to the output folder, not its subfolders.
        For Each f In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "project"))
            File.Copy(f, Path.Combine(Dir, Path.GetFileName(f)))
        Next
        Host.OpenProject(Dir)
        Messages.Clear()
        Answer = DialogResult.Yes
        ' Points the data source and the mail pickup at the copy.
        Environment.SetEnvironmentVariable("FOXTABLE_DATASOURCE", Path.Combine(Dir, "server.db"))
        Environment.SetEnvironmentVariable("FOXTABLE_MAIL_PICKUP", Path.Combine(Dir, "mail"))
        Return Dir
    End Function

    ' Fills and sends 用户注册 when the start shows it.
    Friend Sub Register(name As String, pwd As String, confirm As String)
        OnModal = Sub(f)
                      Dim values = {name, "zhang@example.com", "明理律所", pwd, confirm}
                      For i = 0 To 4 : Ctl("用户注册", "TextBox" & (i + 1)).Text = values(i) : Next
                      Click("用户注册", "Button1")
                      ' Button1 can leave the form showing, as with mismatched passwords, and then
                      ' it is closed.
                      If f.Visible Then f.Close()
                  End Sub
    End Sub

    ' A fresh project with a user registered on this computer, started into the main window.
    Friend Function Started(Optional seed As Action = Nothing) As Form
        Fresh()
        seed?.Invoke()
        ' Storing the user under this computer's key is what takes Start past registration to the
        ' main window.
        ProjectConfig.SaveConfigValue("reguser" & OO_00oOO.ComputerId, "张律师")
        Return Host.Start()
    End Function

    ' Adds a row as a user does in a grid: column, value, column, value...; then saves its table.
    Friend Function AddRow(table As String, ParamArray values() As Object) As Row
        Dim r = OO_00oOO.Tables(table).AddNew()
        For i = 0 To values.Length - 1 Step 2 : r(CStr(values(i))) = values(i + 1) : Next
        ' A relation name such as 顾问单位.工作记录 saves its last part, the data table.
        OO_00oOO.DataTables(table.Split("."c).Last()).Save()
        Return r
    End Function

    Friend Function Ctl(form As String, name As String) As Object
        Return OO_00oOO.Forms(form).Controls(name)
    End Function

    Friend Sub Click(form As String, name As String)
        CType(Ctl(form, name), Button).PerformClick()
    End Sub

    ' Reads one value from a database file, by default one of the project folder's.
    Friend Sub ClickNode(node As TreeNode)
        ' Raises NodeMouseClick through the protected OnNodeMouseClick, as a left click on the
        ' node would.
        Dim click = GetType(TreeView).GetMethod("OnNodeMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance)
        click.Invoke(node.TreeView, {New TreeNodeMouseClickEventArgs(node, MouseButtons.Left, 1, 0, 0)})
    End Sub

    Friend Function Query(db As String, sql As String) As Object
        ' Path.Combine keeps an absolute db as it is, so both project-file names and full paths
        ' work; ExecuteScalar gives the first column of the first row.
        Using c As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & Path.Combine(Dir, db)), k = c.CreateCommand()
            c.Open()
            k.CommandText = sql
            Return k.ExecuteScalar()
        End Using
    End Function
End Module
