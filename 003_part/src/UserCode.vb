Option Compare Text

Imports Foxtable
Imports System.Windows.Forms

''' <summary>
''' Holds the event handlers for a law-practice management project built on Foxtable: case records
''' and their progress steps, a library of cases and rules, consultancy clients with their work logs
''' and contracts, workflow templates, lookup lists, reminders, registration and passwords. Most
''' handlers act on the current row of a named table or view, then save, reject or close the form.
''' Several share state: the `用户` table's first row holds the local user name and encrypted
''' password, and per-computer config values keyed by `OO_00oOO.ComputerId` record registration.
''' `checkreg` results gate template and library features. The consultancy report fills the
''' `顾问报表_Table1`/`_Table2` tables that the Excel exports read.
''' </summary>
Public Module UserCode

    Public Sub Ags6w8iuc2WbS1gaf(ByVal e As Foxtable.ControlEventArgs)
        ' Rejecting the current row discards its unsaved edits before closing, so cancelling the
        ' template editor leaves no half-edited template behind.
        OO_00oOO.Tables("工作流程模板").Current.Reject()
        e.Form.Close()
    End Sub

    Public Sub A39E1YebbBFyOO8i9(ByVal e As Foxtable.ControlEventArgs)
        Dim typeBuilder As GroupTableBuilder
        Dim typeCrossBuilder As SQLCrossTableBuilder
        Dim businessBuilder As GroupTableBuilder
        Dim businessCrossBuilder As SQLCrossTableBuilder
        Dim chart As WinForm.Chart
        ' The start and end of the reporting range come from the two date pickers, which the
        ' form-load handler at 956 sets by default to January 1st of this year and to today.
        Dim startDate As Date = e.Form.Controls("DateTimePicker1").value
        Dim endDate As Date = e.Form.Controls("DateTimePicker2").value
        ' The end bound moves to midnight of the following day. The filters compare with `<=`, so
        ' records that start at any time on the picked end day still count. For example, picking
        ' the 31st with a record starting at 17:00 that day gives a bound of 00:00 on the 1st, and
        ' the record is included.
        endDate = endDate.AddDays(1)
        Dim dtb As DataTableBuilder
        Dim hourlyFee, retainerFee As Double
        Dim totalMinutes As Integer
        Dim totalHours As Double
        Dim monthNo As Integer
        Dim series As WinForm.ChartSeries
        Dim charges As Double
        Dim typeTotal, businessTotal As Integer
        Dim typeTable, businessTable As Table
        Dim yearNo As Integer
        Dim dr As DataRow
        Dim monthStart, monthEnd As Date
        Dim typeRow, businessRow As Row

        ' `工作时长` is stored in minutes. The sum covers only the current client's work records in
        ' the child view, within the picked range.
        totalMinutes = OO_00oOO.Tables("顾问单位.工作记录").Compute("Sum(工作时长)", "开始时间>='" & startDate & "' and 开始时间<='" & endDate & "'")
        ' Minutes become hours here. For example, 135 minutes gives 135 / 60 = 2.25 hours, which
        ' is passed to `Round2` with one digit.
        totalHours = OO_00oOO.Round2(totalMinutes / 60, 1)
        e.Form.Controls("Label4").text = "工作时长:" & totalHours & "小时"
        retainerFee = OO_00oOO.Tables("顾问单位").Current("顾问费")
        charges = OO_00oOO.Tables("顾问单位.工作记录").Compute("Sum(收费金额)", "开始时间>='" & startDate & "' and 开始时间<='" & endDate & "'")
        ' Total cost is the client's fixed `顾问费` plus the summed per-record `收费金额` in the range.
        e.Form.Controls("Label5").text = "总费用:" & (retainerFee + charges) & "元"
        ' The hourly rate is only computed when there are hours, which avoids dividing by zero;
        ' otherwise `hourlyFee` keeps its default of 0. For example, 10000 + 2000 over 40 hours
        ' gives 300 per hour.
        If totalHours > 0 Then hourlyFee = OO_00oOO.Round2((retainerFee + charges) / totalHours, 1)
        e.Form.Controls("Label6").text = "工时费:" & hourlyFee & "元/小时"

        ' A scratch table `统计` with one row per month serves as the data source of the bar chart
        ' below.
        dtb = New DataTableBuilder("统计")
        dtb.AddDef("月份", GetType(Integer), 32)
        dtb.AddDef("工作时长", GetType(Double))
        dtb.Build(False)
        ' Only the start date's year is used. The monthly bars always show all twelve months of
        ' that year, whatever the picked end date is.
        yearNo = startDate.Year
        For monthNo = 1 To 12
            monthStart = New Date(yearNo, monthNo, 1)
            ' The month's last day plus one day gives midnight on the first of the next month. For
            ' example, February in a non-leap year has 28 days, so the bound becomes March 1st.
            monthEnd = New Date(yearNo, monthNo, Date.DaysInMonth(yearNo, monthNo))
            monthEnd = monthEnd.AddDays(1)
            dr = OO_00oOO.DataTables("统计").AddNew(1)
            dr("月份") = monthNo
            ' These monthly sums are not limited by the date-picker range, only by the month
            ' bounds and the current client's child view.
            dr("工作时长") = OO_00oOO.Tables("顾问单位.工作记录").Compute("Sum(工作时长)", "开始时间>='" & monthStart & "' and 开始时间<='" & monthEnd & "'")
            dr("工作时长") = OO_00oOO.Round2(dr("工作时长") / 60, 1)
        Next
        chart = e.Form.Controls("Chart1")
        chart.VisualEffect = True
        chart.HeaderText = "每月工作时长(小时)"
        chart.DataSource = "统计"
        ' Series are cleared before one is added, so recomputing the report does not stack
        ' duplicate series on the chart.
        chart.SeriesList.Clear()
        series = chart.SeriesList.Add()
        series.X.DataField = "月份"
        series.Y.DataField = "工作时长"
        series.DataLabelText = "{#YVAL}"

        ' Groups the client's work records by `事务类型` into table `统计表1`, summing minutes. The
        ' filter ties rows to the current client through its `_Identify` and applies the same date
        ' range as above.
        typeBuilder = New GroupTableBuilder("统计表1", OO_00oOO.DataTables("工作记录"))
        typeBuilder.Groups.AddDef("事务类型")
        typeBuilder.Totals.AddDef("工作时长", False)
        typeBuilder.Filter = "单位ID=" & OO_00oOO.Tables("顾问单位").Current("_Identify") & " and 开始时间>='" & startDate & "' and 开始时间<='" & endDate & "'"
        typeBuilder.Build()
        typeTable = OO_00oOO.Tables("统计表1")
        ' The grand total in minutes is the denominator for each slice's percentage label.
        typeTotal = typeTable.Compute("Sum(工作时长)")
        chart = e.Form.Controls("Chart2")
        chart.VisualEffect = True
        chart.ChartType = ChartTypeEnum.Pie
        chart.SeriesList.Clear()
        ' Each group row becomes its own series with a single point, which is how each category
        ' becomes one pie slice. The legend text shows hours, and the label shows the share. For
        ' example, 90 of 360 minutes gives 25%.
        For Each typeRow In typeTable.Rows
            series = chart.SeriesList.Add()
            series.Length = 1
            series.Text = typeRow("事务类型") & "(" & OO_00oOO.Round2(typeRow("工作时长") / 60, 1) & "小时)"
            series.Y(0) = typeRow("工作时长")
            series.DataLabelText = Math.Round(typeRow("工作时长") * 100 / typeTotal, 2) & "%"
        Next
        chart.LegendVisible = True
        chart.LegendCompass = CompassEnum.East

        ' Same procedure as the `事务类型` pie, grouped by `业务类型` into `统计表3` and drawn on `Chart3`.
        businessBuilder = New GroupTableBuilder("统计表3", OO_00oOO.DataTables("工作记录"))
        businessBuilder.Groups.AddDef("业务类型")
        businessBuilder.Totals.AddDef("工作时长", False)
        businessBuilder.Filter = "单位ID=" & OO_00oOO.Tables("顾问单位").Current("_Identify") & " and 开始时间>='" & startDate & "' and 开始时间<='" & endDate & "'"
        businessBuilder.Build()
        businessTable = OO_00oOO.Tables("统计表3")
        businessTotal = businessTable.Compute("Sum(工作时长)")
        chart = e.Form.Controls("Chart3")
        chart.VisualEffect = True
        chart.ChartType = ChartTypeEnum.Pie
        chart.SeriesList.Clear()
        For Each businessRow In businessTable.Rows
            series = chart.SeriesList.Add()
            series.Length = 1
            series.Text = businessRow("业务类型") & "(" & OO_00oOO.Round2(businessRow("工作时长") / 60, 1) & "小时)"
            series.Y(0) = businessRow("工作时长")
            series.DataLabelText = Math.Round(businessRow("工作时长") * 100 / businessTotal, 2) & "%"
        Next
        chart.LegendVisible = True
        chart.LegendCompass = CompassEnum.East

        ' Builds a cross table on the `lawyer` connection: one row per `事务类型`, columns by year and
        ' then month of `开始时间`, with a count and an hours expression per cell and totals in both
        ' directions. This query's filter delimits dates with `#`, unlike the quoted dates in the
        ' in-memory filters above.
        typeCrossBuilder = New SQLCrossTableBuilder("统计表2", "工作记录")
        typeCrossBuilder.ConnectionName = "lawyer"
        typeCrossBuilder.AddTable("工作记录", "单位ID", "顾问单位", "_Identify", JoinModeEnum.Inner)
        typeCrossBuilder.HGroups.AddDef("事务类型")
        typeCrossBuilder.VGroups.AddDef("开始时间", DateGroupEnum.Year, "{0}年")
        typeCrossBuilder.VGroups.AddDef("开始时间", "{0}月")
        typeCrossBuilder.Totals.AddDef("单位ID", AggregateEnum.Count, "数量", False)
        typeCrossBuilder.Totals.AddExp("工作时长", "Round([工作时长]/60,1)", False)
        typeCrossBuilder.HorizontalTotal = True
        typeCrossBuilder.VerticalTotal = True
        typeCrossBuilder.Filter = "单位ID=" & OO_00oOO.Tables("顾问单位").Current("_Identify") & " and 开始时间>=#" & startDate & "# and 开始时间<=#" & endDate & "#"
        ' The result becomes the data source of `顾问报表_Table1`, which the export handler at 847
        ' writes to Excel.
        OO_00oOO.Tables("顾问报表_Table1").DataSource = typeCrossBuilder.BuildDataSource()

        ' Same cross table as above, keyed by `业务类型`. It feeds `顾问报表_Table2`, which the handler at
        ' 1019 exports.
        businessCrossBuilder = New SQLCrossTableBuilder("统计表4", "工作记录")
        businessCrossBuilder.ConnectionName = "lawyer"
        businessCrossBuilder.AddTable("工作记录", "单位ID", "顾问单位", "_Identify", JoinModeEnum.Inner)
        businessCrossBuilder.HGroups.AddDef("业务类型")
        businessCrossBuilder.VGroups.AddDef("开始时间", DateGroupEnum.Year, "{0}年")
        businessCrossBuilder.VGroups.AddDef("开始时间", "{0}月")
        businessCrossBuilder.Totals.AddDef("单位ID", AggregateEnum.Count, "数量", False)
        businessCrossBuilder.Totals.AddExp("工作时长", "Round([工作时长]/60,1)", False)
        businessCrossBuilder.HorizontalTotal = True
        businessCrossBuilder.VerticalTotal = True
        businessCrossBuilder.Filter = "单位ID=" & OO_00oOO.Tables("顾问单位").Current("_Identify") & " and 开始时间>=#" & startDate & "# and 开始时间<=#" & endDate & "#"
        OO_00oOO.Tables("顾问报表_Table2").DataSource = businessCrossBuilder.BuildDataSource()
    End Sub

    Public Sub Ae6U5RdZrv68WriRZ(ByVal e As Foxtable.ControlEventArgs)
        OO_00oOO.Forms("软件注册").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub

    Public Sub AIeqbhvq3g4wVwh5S(ByVal e As Foxtable.ControlEventArgs)
        OO_00oOO.Tables("案件信息.案件进展").AddNew()
    End Sub

    Public Sub AqnBaiFSy2Xm25y2n(ByVal e As Foxtable.ControlEventArgs)
        Dim connStr, lawFirm, email As String
        Dim userName As String = e.Form.Controls("TextBox1").text
        Dim pwd As String = e.Form.Controls("TextBox4").text
        Dim pwdConfirm As String = e.Form.Controls("TextBox5").text
        email = e.Form.Controls("TextBox2").text
        lawFirm = e.Form.Controls("TextBox3").text
        ' Checks run in a fixed order, and only the first failing one is reported. The e-mail
        ' check only requires that an `@` is present.
        If userName = "" Then
            MessageBox.Show("请填写律师姓名!")
        ElseIf pwd = "" Then
            MessageBox.Show("密码不允许为空!")
        ElseIf pwdConfirm = "" Then
            MessageBox.Show("请填写确认密码!")
        ElseIf email = "" Then
            MessageBox.Show("请填写邮箱!")
        ElseIf lawFirm = "" Then
            MessageBox.Show("请填写律所!")
        ElseIf pwd <> pwdConfirm Then
            MessageBox.Show("两次输入的密码不一样,请修改!")
        ElseIf Not email.Contains("@") Then
            MessageBox.Show("邮箱地址格式不正确!")
        Else
            ' The password is encrypted before it leaves this method. The same `EncryptText` call
            ' in the password-change handler produces the value compared against what is stored.
            Dim encryptedPwd As String = O0__0_O0.EncryptText(pwd, "<ENCRYPTION_KEY>", "<ENCRYPTION_KEY>")
            connStr = "Provider=SQLOLEDB.1;Password=<DB_PASSWORD>;Persist Security Info=True;User ID=sa;Initial Catalog=lawyer;Data Source=203.0.113.10"
            ' The server is probed before anything is added or written, so an unreachable server
            ' only produces a message.
            If Not OO_00oOO.Connections.TryConnect(connStr) Then
                MessageBox.Show("注册服务器无法连通!请检查网络,或稍后再试!")
            Else
                ' The named connection `sqldb` is registered at most once per session; the
                ' password-recovery handler reuses it.
                If Not OO_00oOO.Connections.Contains("sqldb") Then
                    OO_00oOO.Connections.Add("sqldb", connStr)
                End If
                Dim cmd As New SQLCommand()
                cmd.ConnectionName = "sqldb"
                Dim userRow As Row
                ' Single quotes in each value are doubled so that they stay inside their SQL
                ' string literals. The server stamps the registration time with `getdate()`.
                cmd.CommandText = "insert into reguser(username,pwd,email,lvsuo,regtime,type) values('" & Replace(userName, "'", "''") & "','" & Replace(encryptedPwd, "'", "''") & "','" & Replace(email, "'", "''") & "','" & Replace(lawFirm, "'", "''") & "',getdate(),'2')"
                ' Only a single inserted row counts as success. Any other count leaves the local
                ' data untouched and shows nothing.
                If cmd.ExecuteNonQuery() = 1 Then
                    userRow = OO_00oOO.Tables("用户").Rows(0)
                    userRow("用户名") = userName
                    userRow("密码") = encryptedPwd
                    ' The config value keyed by `reguser` plus the computer id is what the startup
                    ' check at 725 looks for. Without it, the project exits on launch.
                    ProjectConfig.SaveConfigValue("reguser" & OO_00oOO.ComputerId, userName)
                    userRow.Save()
                    MessageBox.Show("用户注册成功!请重新运行程序!")
                    ' The project exits after registering, so the user must restart it for the new
                    ' registration to take effect.
                    Syscmd.Project.Exit()
                End If
            End If
        End If
    End Sub

    Public Sub AzeXd4WUKsUFL1Swp(ByVal e As Foxtable.ControlEventArgs)
        With OO_00oOO.Tables("业务类型")
            ' There is no confirmation step. The row is deleted and the change is written straight
            ' to the database.
            If Not .Current Is Nothing Then
                .Current.Delete()
                OO_00oOO.DataTables("业务类型").Save()
            End If
        End With
    End Sub

    Public Sub AUmaMbdzjwXJDAQZl(ByVal e As Foxtable.ControlEventArgs)
        OO_00oOO.Tables("法规库分类").AddNew()
    End Sub

    Public Sub AbfNlTVFXYYuWyVr1(ByVal e As Foxtable.ControlEventArgs)
        ' A new library row whose subject is still blank is discarded when the form closes. A row
        ' with a subject keeps any unsaved edits.
        If OO_00oOO.Tables("案件信息.案例法规库").Current("主题") = "" Then
            OO_00oOO.Tables("案件信息.案例法规库").Current.Reject()
        End If


        e.Form.Close()
    End Sub

    Public Sub A1Pg9QFuNcszAFqs0(ByVal e As Foxtable.ControlEventArgs)
        OO_00oOO.DataTables("顾问合同").Save()
        MessageBox.Show("保存成功!")
    End Sub

    Public Sub And7TFBnojOHJFYfA(ByVal e As Foxtable.ControlEventArgs)
        Dim category, keyword1, keyword2, keyword3 As String
        Dim subject As String = e.Form.Controls("TextBox1").text
        keyword1 = e.Form.Controls("TextBox3").text
        keyword2 = e.Form.Controls("TextBox4").text
        keyword3 = e.Form.Controls("TextBox5").text
        category = e.Form.Controls("DropBox1").text
        ' The subject is required, then at least one of the three keywords, then a category. Only
        ' the current row of the case-linked library view is saved.
        If subject = "" Then
            MessageBox.Show("请输入--主题内容")
        ElseIf keyword1 = "" And keyword2 = "" And keyword3 = "" Then
            MessageBox.Show("请至少输入一个关键词!")
        ElseIf category = "" Then
            MessageBox.Show("请选择一个分类!")
        Else
            OO_00oOO.Tables("案件信息.案例法规库").Current.Save()
            MessageBox.Show("保存成功")
            e.Form.Close()
        End If
    End Sub

    Public Sub Ayn99jwcjSYE5Mv9N(ByVal e As Foxtable.FormEventArgs)
        Dim caseTable As DataTable
        Dim r As DataRow
        Dim reminderTable As Table
        Dim progressTable As DataTable
        caseTable = OO_00oOO.DataTables("案件信息")
        progressTable = OO_00oOO.DataTables("案件进展")
        reminderTable = OO_00oOO.Tables("提醒")
        ' Cases whose hearing time equals midnight two days from today produce a "hearing the day
        ' after tomorrow" reminder. Each reminder row relies on `AddNew` making the new row
        ' current.
        Dim rs As List(Of DataRow) = caseTable.Select("[开庭时间] ='" & System.DateTime.Today.AddDays(2) & "'")
        For Each r In rs
            reminderTable.AddNew()
            reminderTable.Current("案件名称") = r("案件名称")
            reminderTable.Current("提醒事项") = "于后天" & r("开庭时间") & "开庭,请提前准备!"


        Next
        rs = caseTable.Select("[开庭时间] ='" & System.DateTime.Today.AddDays(1) & "'")
        For Each r In rs
            reminderTable.AddNew()
            reminderTable.Current("案件名称") = r("案件名称")
            reminderTable.Current("提醒事项") = "于明天" & r("开庭时间") & "开庭,请提前准备!"


        Next
        ' Civil and administrative judgments have a 15-day appeal window. Days left is the window
        ' minus the days elapsed since service. For example, a judgment served 3 days ago gives 15
        ' - 3 = 12. Only a lower bound is applied, so rows served within the window are selected.
        rs = caseTable.Select("([案件类型]='民事' Or [案件类型]='行政诉讼') and [判决送达时间]>='" & System.DateTime.Today.AddDays(-15) & "'")
        Dim ts As TimeSpan
        Dim daysLeft As Integer
        For Each r In rs
            reminderTable.AddNew()
            reminderTable.Current("案件名称") = r("案件名称")
            ts = System.DateTime.Today - CDate(r("判决送达时间"))
            daysLeft = 15 - ts.Days
            reminderTable.Current("提醒事项")="判决送达日:" & r("判决送达时间") & ",距离上诉截止还有" & daysLeft & "天!"
        Next
        ' The civil/administrative ruling window is 10 days, computed the same way from `裁定送达时间`.
        rs = caseTable.Select("([案件类型]='民事' Or [案件类型]='行政诉讼') and [裁定送达时间]>='" & System.DateTime.Today.AddDays(-10) & "'")
        For Each r In rs
            reminderTable.AddNew()
            reminderTable.Current("案件名称") = r("案件名称")
            ts = System.DateTime.Today - CDate(r("裁定送达时间"))
            daysLeft = 10 - ts.Days
            reminderTable.Current("提醒事项")="判决送达日:" & r("裁定送达时间") & ",距离上诉截止还有" & daysLeft & "天!"
        Next
        ' Criminal judgments use a 10-day window.
        rs = caseTable.Select("[案件类型]='刑事' and [判决送达时间]>='" & System.DateTime.Today.AddDays(-10) & "'")
        For Each r In rs
            reminderTable.AddNew()
            reminderTable.Current("案件名称") = r("案件名称")
            ts = System.DateTime.Today - CDate(r("判决送达时间"))
            daysLeft = 10 - ts.Days
            reminderTable.Current("提醒事项")="判决送达日:" & r("判决送达时间") & ",距离上诉截止还有" & daysLeft & "天!"
        Next
        ' Criminal rulings use a 5-day window. For example, a ruling served 2 days ago gives 5 - 2
        ' = 3 days left.
        rs = caseTable.Select("[案件类型]='刑事' and [裁定送达时间]>='" & System.DateTime.Today.AddDays(-5) & "'")
        For Each r In rs
            reminderTable.AddNew()
            reminderTable.Current("案件名称") = r("案件名称")
            ts = System.DateTime.Today - CDate(r("裁定送达时间"))
            daysLeft = 5 - ts.Days
            reminderTable.Current("提醒事项")="判决送达日:" & r("裁定送达时间") & ",距离上诉截止还有" & daysLeft & "天!"
        Next
        ' Progress steps carry no case name, so it is read from the parent `案件信息` row through the
        ' relation.
        rs = progressTable.Select("[计划开始时间]='" & System.DateTime.Today.AddDays(1) & "'")
        For Each r In rs
            reminderTable.AddNew()
            reminderTable.Current("案件名称") = r.GetParentRow("案件信息")("案件名称")
            reminderTable.Current("提醒事项")= r("案件进展") & "计划于明天" & r("计划开始时间") & "开始,请提前准备!"

        Next
        rs = progressTable.Select("[计划完成时间]='" & System.DateTime.Today.AddDays(2) & "'")
        For Each r In rs
            reminderTable.AddNew()
            reminderTable.Current("案件名称") = r.GetParentRow("案件信息")("案件名称")
            reminderTable.Current("提醒事项")= r("案件进展") & "计划于后天" & r("计划完成时间") & "结束,请尽快完成工作!"

        Next
    End Sub

    Public Sub Ag1ayGqGRjSd9c5KA(ByVal e As Foxtable.FormEventArgs)
        ' Clears every reminder row, which the builder above fills again. `ToArray` copies the
        ' rows first, so deleting does not alter the collection being iterated.
        For Each r As DataRow In OO_00oOO.DataTables("提醒").DataRows.ToArray()
            r.Delete()
        Next

    End Sub

    Public Sub AwwBAentBuyHELKJp(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Row = OO_00oOO.Tables("工作流程模板.模板明细").Current
        If Not r Is Nothing Then
            r.Delete()
        End If
    End Sub

    Public Sub AqFoEpyBTYwNVqetC(ByVal e As Foxtable.ControlEventArgs)
        OO_00oOO.Tables("工作流程模板.模板明细").AddNew()

    End Sub

    Public Sub A5EQuZpg42CMkU0HD(ByVal e As Foxtable.ControlEventArgs)
        ' A single row with a blank name blocks the whole save. `Return` exits before `Save` runs.
        For Each r As DataRow In OO_00oOO.DataTables("法规库分类").DataRows
            If r("名称") = "" Then
                MessageBox.Show("名称不允许为空!")
                Return
            End If
        Next
        OO_00oOO.DataTables("法规库分类").Save()
        MessageBox.Show("保存成功!")
    End Sub

    Public Sub AsASIvPfjkV9B0PME(ByVal e As Foxtable.FormEventArgs)
        Dim i As Integer
        Dim itemList As String
        Dim NowYear As Integer = System.DateTime.Today.Year
        itemList = NowYear
        Dim j As Integer
        ' Builds a pipe-separated list of the current year followed by the ten previous years. For
        ' example, with year Y the list is "Y|Y-1|…|Y-10", which is 11 choices.
        For i = 1 To 10
            j = NowYear - i
            itemList = itemList & "|" & j
        Next
        e.Form.Controls("ComboBox1").ComboList = itemList
    End Sub

    Public Sub AyUa4tJ8KvcUhkAcV(ByVal e As Foxtable.ControlEventArgs)
        Dim dlg As New SaveFileDialog()
        dlg.Filter = "Excel文件|*.xls"
        If dlg.ShowDialog() = DialogResult.OK Then
            Dim book As XLS.Book
            Dim t As Table = OO_00oOO.Tables("顾问单位.工作记录")
            book = New XLS.Book()
            Dim sheet As XLS.Sheet = book.Sheets(0)
            Dim dateStyle As XLS.Style = book.NewStyle()
            Dim i, j, k As Integer
            ' Row 0 of the sheet holds the column captions, and data starts at sheet row 1. The
            ' column index matches the table's, so the date style below lands on the right
            ' columns.
            For i = 0 To t.Cols.Count - 1
                sheet(0, i).Value = t.Cols(i).Caption
            Next
            For j = 0 To t.Rows.Count - 1
                For k = 0 To t.Cols.Count - 1
                    sheet(j + 1, k).Value = t.Rows(j)(k)
                Next
            Next
            dateStyle.Format = "yyyy-MM-dd"
            ' The style is applied per sheet column, looked up by the table column's index, so
            ' both time columns display as dates.
            sheet.Cols(t.Cols("开始时间").Index).Style = dateStyle
            sheet.Cols(t.Cols("结束时间").Index).Style = dateStyle
            book.Save(dlg.FileName)
        End If
    End Sub

    Public Sub A5bC9Z5BDAbMurVhb(ByVal e As Foxtable.FormEventArgs)
        OO_00oOO.Functions.Execute("updatetable")
    End Sub

    Public Sub AkSxf7NFdG0nP7uIK(ByVal e As Foxtable.ControlEventArgs)
        Dim companyName As String = e.Form.Controls("TextBox1").text
        Dim filterStr As String
        ' When the box is empty, `filterStr` stays unset and no name condition is used. Quotes are
        ' doubled so a name containing `'` stays inside the `like` literal.
        If companyName <> "" Then
            filterStr = "单位名称 like '%" & Replace(companyName, "'", "''") & "%'"
        End If
        OO_00oOO.DataTables("顾问单位").LoadFilter = filterStr
        ' Reloads the client table from the database under the new load filter, rather than
        ' filtering rows already in memory.
        OO_00oOO.DataTables("顾问单位").Load(True, Nothing)

    End Sub

    Public Sub A8IXjcSJfeogyEgwp(ByVal e As Foxtable.ControlEventArgs)

        OO_00oOO.Tables("顾问单位.顾问合同").AddNew()

    End Sub

    Public Sub Ah2IPkN11nB1tiLEv(ByVal e As Foxtable.FormEventArgs)
        OO_00oOO.Tables("案件信息.案例法规库").Current("类型") = "法规"
    End Sub

    Public Sub AvsiiGMUrg90KOlMP(ByVal e As Foxtable.FormEventArgs)
        ' Taller rows are set before the columns are auto-sized, so sizing works on the new
        ' layout.
        OO_00oOO.Tables("顾问单位.工作文档").DefaultRowHeight = 40
        OO_00oOO.Tables("顾问单位.工作文档").AutoSizeCols(2)
        OO_00oOO.Tables("顾问单位.顾问合同").AutoSizeCols(2)

    End Sub

    Public Sub AOL2YN9GMOhJvhB1T(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Row = OO_00oOO.Tables("工作流程模板").Current
        If Not r Is Nothing Then
            r.Delete()
        End If
    End Sub

    Public Sub A6gOkpP9u5BTRO3LE(ByVal e As Foxtable.TreeViewEventArgs)
        ' Tree levels are zero-based against the `一级|二级|三级|四级` path built at 733/871. Level 1
        ' takes `二级`, level 2 `三级`, level 3 `四级`. A level-0 click changes nothing and leaves the
        ' drop-down open.
        If e.Node.Level = 1 Then
            Dim dr As DataRow
            Dim r As Row = OO_00oOO.Tables("案件信息").Current
            dr = e.Node.DataRow
            r("案由分类") = dr("二级")
            e.Form.DropDownBox.Value = r("案由分类")
            e.Form.DropDownBox.CloseDropdown()
        End If
        If e.Node.Level = 2 Then
            Dim dr As DataRow
            Dim r As Row = OO_00oOO.Tables("案件信息").Current
            dr = e.Node.DataRow
            r("案由分类") = dr("三级")
            e.Form.DropDownBox.Value = r("案由分类")
            e.Form.DropDownBox.CloseDropdown()
        End If
        If e.Node.Level = 3 Then
            Dim dr As DataRow
            Dim r As Row = OO_00oOO.Tables("案件信息").Current
            dr = e.Node.DataRow
            r("案由分类") = dr("四级")
            e.Form.DropDownBox.Value = r("案由分类")
            e.Form.DropDownBox.CloseDropdown()
        End If
    End Sub

    Public Sub AGXaBkX1jnzGcbU4L(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Row = OO_00oOO.Tables("顾问单位").Current
        r.Reject()
        e.Form.Close()
    End Sub

    Public Sub AK9y9MRNtEKCchFZn(ByVal e As Foxtable.ControlEventArgs)
        ' Quotes in the keyword are doubled before it goes into the `like` patterns.
        Dim keyword As String = Replace(e.Form.Controls("TextBox1").text, "'", "''")
        Dim typeText As String = e.Form.Controls("ComboBox1").text
        Dim filterStr As String = ""
        If keyword <> "" Then
            ' A keyword is matched against the subject and all three keyword fields.
            filterStr = "[主题] like '%" & keyword & "%' or [关键词1] Like '%" & keyword & "%' or [关键词2] like '%" & keyword & "%' or [关键词3] like '%" & keyword & "%'"

        End If
        ' The keyword clauses are wrapped in parentheses because `and` binds tighter than `or`;
        ' without them, the type test would apply only to the last keyword clause. With neither
        ' input, `filterStr` stays empty and the filter is cleared.
        If Not typeText = "" And Not keyword = "" Then
            filterStr = "(" & filterStr & ") and [类型] = '" & typeText & "'"
        ElseIf keyword = "" And Not typeText = "" Then
            filterStr = "[类型] = '" & typeText & "'"
        End If
        OO_00oOO.Tables("案例法规库").Filter = filterStr
    End Sub

    Public Sub AHwj3JBYR2djxTYDd(ByVal e As Foxtable.ControlEventArgs)
        With OO_00oOO.Tables("法规库分类")
            If Not .Current Is Nothing Then
                .Current.Delete()
                OO_00oOO.DataTables("法规库分类").Save()
            End If
        End With
    End Sub

    Public Sub AlazfB0puyS0UdnII(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    Public Sub AWmVCO0B1w7CJrMyr(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Row = OO_00oOO.Tables("顾问单位.工作记录").Current
        r.Reject()
        e.Form.Close()
    End Sub

    Public Sub ATVRLpV10vcBICza3(ByVal e As Foxtable.FormEventArgs)
        ' `Button4` is shown only while the `案件编辑` form is open when this event runs.
        If OO_00oOO.Forms("案件编辑").Opened Then
            e.Form.Controls("Button4").Visible = True
        Else
            e.Form.Controls("Button4").Visible = False
        End If
    End Sub

    Public Sub AcHkYls1QcEfGZNek(ByVal e As Foxtable.ControlEventArgs)
        OO_00oOO.Forms("找回密码").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub

    Public Sub As9lS9dnfOly3zj8R(ByVal e As Foxtable.FormEventArgs)
        ' Newest accepted cases are listed first, and the two plan columns are moved to positions
        ' 1 and 2 of the progress grid.
        OO_00oOO.Tables("案件信息").Sort = "受理日期 DESC"
        Dim progressTable As Table = OO_00oOO.Tables("案件信息_Table2")
        progressTable.Cols("计划开始时间").Move(1)
        progressTable.Cols("计划完成时间").Move(2)
        With OO_00oOO.Tables("案件信息")
            ' With no current case, the filter "False" makes the progress grid show no rows.
            ' Otherwise it shows only that case's steps through `案件ID`.
            If .Current Is Nothing Then
                progressTable.Filter = "False"
            Else
                progressTable.Filter = "案件ID = " & .Current("_Identify")
            End If
        End With
        ' A `checkreg` result of "0" disables `Button4` on this form.
        If OO_00oOO.Functions.Execute("checkreg") = "0" Then

            e.Form.Controls("Button4").Enabled = False
        End If
        Dim NowYear As Integer
        Dim itemList As String
        Dim i, j As Integer

        NowYear = System.DateTime.Today.Year
        itemList = NowYear
        For i = 1 To 10
            j = NowYear - i

            itemList = itemList & "|" & j
        Next
        e.Form.Controls("ComboBox1").ComboList = itemList
        OO_00oOO.Tables("案件信息").Cols("扩展2").Visible = False
        OO_00oOO.Tables("案件信息").Cols("扩展3").Visible = False
    End Sub

    Public Sub AezvCQgltMm8ZszaK(ByVal e As Foxtable.FormEventArgs)
        ' A case with no type gets `民事` as its default.
        If OO_00oOO.Tables("案件信息").Current("案件类型") = "" Then

            OO_00oOO.Tables("案件信息").Current("案件类型") = "民事"
        End If
    End Sub

    Public Sub AYKIhkQaESTyDQJJB(ByVal e As Foxtable.FormEventArgs)
        ' A case still lacking a name is rejected, which drops a blank row added but never filled
        ' in.
        If OO_00oOO.Tables("案件信息").Current("案件名称") = "" Then
            OO_00oOO.Tables("案件信息").Current.Reject()
        End If
    End Sub

    Public Sub A56AmgcnU4wYJBI0j(ByVal e As Foxtable.ControlEventArgs)
        ' The new row becomes current, and the editor form opened next works on that current row.
        OO_00oOO.Tables("案例法规库").AddNew()
        OO_00oOO.Forms("法规编辑").Open(Integer.MaxValue, Integer.MaxValue)

    End Sub

    Public Sub ALOdacVsrswUeen7E(ByVal e As Foxtable.TreeViewEventArgs)
        ' Any node, at any level, sets the drop-down text to the node's own text.
        e.Form.DropDownBox.Value = e.Node.Text
        e.Form.DropDownBox.CloseDropdown()
    End Sub

    Public Sub A20iixrKAANGZmDrc(ByVal e As Foxtable.ControlEventArgs)
        Dim caseName As String = OO_00oOO.Tables("案件信息").Current("案件名称")
        Dim party As String = OO_00oOO.Tables("案件信息").Current("当事人")
        ' The case name is checked first and then the party. Only the current case row is saved.
        If caseName = "" Then
            MessageBox.Show("请输入案件名称!")
        ElseIf party = "" Then
            MessageBox.Show("请输入当事人!")
        Else
            OO_00oOO.Tables("案件信息").Current.Save()
            MessageBox.Show("保存成功!")
        End If
    End Sub

    Public Sub A90W3svGIxUtFD2dh(ByVal e As Foxtable.ControlEventArgs)
        Dim connStr, lawFirm, email, regUser, pwd As String
        Dim userRow As Row = OO_00oOO.Tables("用户").Rows(0)
        email = e.Form.Controls("TextBox1").text
        lawFirm = e.Form.Controls("TextBox2").text
        ' The user name is not typed in. It comes from the config value stored at registration for
        ' this computer.
        regUser = ProjectConfig.GetConfigValue("reguser" & OO_00oOO.ComputerId, "")
        If email = "" Then
            MessageBox.Show("请输入注册邮箱!")
        ElseIf lawFirm = "" Then
            MessageBox.Show("请输入注册律所!")
        Else
            pwd = userRow("密码")
            ' The locally stored encrypted password is decrypted with the same keys `EncryptText`
            ' used, so the mail can contain the readable password.
            pwd = O0__0_O0.DecryptText(pwd, "<ENCRYPTION_KEY>", "<ENCRYPTION_KEY>")
            connStr = "Provider=SQLOLEDB.1;Password=<DB_PASSWORD>;Persist Security Info=True;User ID=sa;Initial Catalog=lawyer;Data Source=203.0.113.10"
            If Not OO_00oOO.Connections.Contains("sqldb") Then
                OO_00oOO.Connections.Add("sqldb", connStr)
            End If
            Dim cmd As New SQLCommand()
            cmd.ConnectionName = "sqldb"
            Dim mail As MailSender
            ' Recovery goes ahead only when a server row matches the registered user name, e-mail
            ' and law firm all at once. Quotes are doubled in each value.
            cmd.CommandText = "select count(*) from reguser where username ='" & Replace(regUser, "'", "''") & "' and email='" & Replace(email, "'", "''") & "' and lvsuo='" & Replace(lawFirm, "'", "''") & "'"
            If cmd.ExecuteScalar() > 0 Then
                mail = New MailSender()
                mail.Host = "smtp.163.com"
                mail.Account = "<MAIL_ACCOUNT>"
                mail.Password = "<MAIL_PASSWORD>"
                mail.From = "noreply@mail.example"
                mail.To = email
                mail.Title = "律之星找回密码邮件"
                mail.Content = "您的密码是" & pwd & ",请进入系统后尽快修改!"
                ' The mail is sent asynchronously, so the success message appears without waiting
                ' for the send to finish.
                mail.SendAsync()
                MessageBox.Show("验证成功,找回密码邮件已经发送,请注意查收!")
            Else
                MessageBox.Show("验证信息不正确,请重新输入!")
            End If
        End If
    End Sub

    Public Sub A0Km2okefO5pHxN1d(ByVal e As Foxtable.ControlEventArgs)
        Dim caseCount As Integer
        Dim claimAmount, netFee As Double
        Dim startDate, endDate As Date
        Dim dt As DataTable = OO_00oOO.DataTables("案件信息")
        Dim agentFee, taxFee As Double
        Dim yearText As String = e.Form.Controls("ComboBox1").text
        ' The year is required because `CInt` on an empty string would fail when building the
        ' range.
        If yearText = "" Then
            MessageBox.Show("请选择年度!")
            Return
        End If
        startDate = New Date(CInt(yearText), 1, 1)
        endDate = New Date(CInt(yearText), 12, 31)
        ' The range is January 1st through December 31st inclusive of the selected year, delimited
        ' with `#` in each `Compute` filter.
        caseCount = dt.Compute("Count(案件名称)", "受理日期>=#" & startDate & "# and 受理日期<=#" & endDate & "#")
        e.Form.Controls("Label7").text = caseCount & "件"
        claimAmount = dt.Compute("Sum(标的额)", "受理日期>=#" & startDate & "# and 受理日期<=#" & endDate & "#")
        e.Form.Controls("Label8").text = claimAmount & "元"
        agentFee = dt.Compute("Sum(代理费)", "受理日期>=#" & startDate & "# and 受理日期<=#" & endDate & "#")
        e.Form.Controls("Label9").text = agentFee & "元"
        taxFee = dt.Compute("Sum(扣除税费)", "受理日期>=#" & startDate & "# and 受理日期<=#" & endDate & "#")
        e.Form.Controls("Label10").text = taxFee & "元"
        ' Net fee is the agent fee minus deducted tax. For example, 50000 - 3000 gives 47000.
        netFee = agentFee - taxFee
        e.Form.Controls("Label11").text = netFee & "元"
    End Sub

    Public Sub AtpsQNVZt8QOZxC0w(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("TextBox1").Value = OO_00oOO.ComputerId
        ' Shows the registration code saved under `Register1` plus this computer's id, which is
        ' the value stored by the handler at 704.
        e.Form.Controls("TextBox2").Value = ProjectConfig.GetConfigValue("Register1" & OO_00oOO.ComputerId, "")
    End Sub

    Public Sub Ad091RdpqTNw2mtSf(ByVal e As Foxtable.ControlEventArgs)
        OO_00oOO.Tables("事务类型").AddNew()
    End Sub

    Public Sub AX90gOdNrubrYdCTv(ByVal e As Foxtable.ControlEventArgs)
        Dim cmd As SQLCommand
        Dim dt As DataTable
        Dim templateId As Integer
        Dim dr As DataRow
        ' Template import requires a `checkreg` result other than "0".
        If OO_00oOO.Functions.Execute("checkreg") = "0" Then
            MessageBox.Show("模板功能只有注册用户才能使用!")
        Else
            With OO_00oOO.Tables("工作流程模板")
                If Not .Current Is Nothing Then
                    ' With no current template, `templateId` stays 0 and the query asks for
                    ' details with `模板ID` 0.
                    templateId = .Current("_Identify")
                End If
            End With
            cmd = New SQLCommand()
            cmd.ConnectionName = "lawyer"
            ' Details are read from the database on the `lawyer` connection, ordered by
            ' `_Identify` so steps come back in the order they were created.
            cmd.CommandText = "select * from {模板明细} where 模板ID=" & templateId & " order by [_Identify]"
            dt = cmd.ExecuteReader(False)
            If dt.DataRows.Count > 0 Then
                ' Each template node becomes a new progress step under the current case. Nothing
                ' is saved here; the user edits and saves afterwards.
                For Each dr In dt.DataRows
                    OO_00oOO.Tables("案件信息.案件进展").AddNew()
                    OO_00oOO.Tables("案件信息.案件进展").Current("案件进展") = dr("流程节点")
                Next
                MessageBox.Show("导入成功,可以进行编辑,保存!")
                e.Form.Close()
            Else
                MessageBox.Show("该模板没有流程节点,无法导入!")
            End If
        End If
    End Sub

    Public Sub Aw1oXRZCNjrRaPJhM(ByVal e As Foxtable.FormEventArgs)
        Dim tree As WinForm.TreeView
        tree = e.Form.Controls("TreeView1")
        tree.BuildTree("法规库分类", "上级|名称", "", "")
        ' A "显示所有行" node is placed first. The click handler at 995 treats it as clearing the
        ' filter.
        tree.Nodes.Insert("显示所有行", 0)
        ' An `_Identify` is never null, so the list starts empty until a category node is chosen.
        OO_00oOO.Tables("案例法规库").Filter = "[_Identify] is null"
        If OO_00oOO.Functions.Execute("checkreg") = "0" Then
            MessageBox.Show("此功能注册后才可使用!")
            e.Form.Controls("Button1").Enabled = False
            e.Form.Controls("Button2").Enabled = False
        End If


    End Sub

    Public Sub AkQ1Txoq1m3CbCkqR(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Row = OO_00oOO.Tables("案例法规库").Current
        r.Reject()
        e.Form.Close()
    End Sub

    Public Sub AQleGjWYprJ7pmFCr(ByVal e As Foxtable.ControlEventArgs)
        With OO_00oOO.Tables("案件信息.案件进展")
            If Not .Current Is Nothing Then
                .Current.Delete()
                ' The deletion is saved at once through the `案件进展` data table, the same one behind
                ' the view.
                OO_00oOO.DataTables("案件进展").Save()
                MessageBox.Show("案件进展已删除!")
            End If
        End With
    End Sub

    Public Sub Au8oB4cjAR1MwKTGw(ByVal e As Foxtable.ControlEventArgs)
        ' A code is valid only if decrypting it yields this computer's id. The encrypted code as
        ' entered is what gets stored, under `Register1` plus the computer id.
        If O0__0_O0.DecryptText(e.Form.Controls("TextBox2").text, "<ENCRYPTION_KEY>", "<ENCRYPTION_KEY>") = OO_00oOO.ComputerId Then
            ProjectConfig.SaveConfigValue("Register1" & OO_00oOO.ComputerId, e.Form.Controls("TextBox2").Value)
            MessageBox.Show("注册成功!")
            e.Form.Close()
        Else
            MessageBox.Show("注册码不正确,请重新输入!")
        End If
    End Sub

    Public Sub AgCVyTPd9ynQ7hU3A(ByVal e As Foxtable.ControlEventArgs)
        For Each r As DataRow In OO_00oOO.DataTables("业务类型").DataRows
            If r("业务名称") = "" Then
                MessageBox.Show("名称不允许为空!")
                Return
            End If
        Next
        OO_00oOO.DataTables("业务类型").Save()
        MessageBox.Show("保存成功!")
    End Sub

    Public Sub AmfrtjOr59192FlsR(ByVal e As Foxtable.FormEventArgs)
        ' Without the per-computer `reguser` value written by the registration handler, the
        ' project exits immediately.
        If ProjectConfig.GetConfigValue("reguser" & OO_00oOO.ComputerId, "") = "" Then
            Syscmd.Project.Exit()
        End If
    End Sub

    Public Sub AVfvtwT6qaxpQCO0f(ByVal e As Foxtable.FormEventArgs)
        Dim tree As WinForm.TreeView = e.Form.Controls("TreeView1")
        tree.BuildTree("案由分类", "一级|二级|三级|四级", "", "")
    End Sub

    Public Sub ArazoCQH6A9lCCGDO(ByVal e As Foxtable.ControlEventArgs)
        Dim category, keyword1, keyword2, keyword3 As String
        Dim subject As String = e.Form.Controls("TextBox1").text
        keyword1 = e.Form.Controls("TextBox3").text
        keyword2 = e.Form.Controls("TextBox4").text
        keyword3 = e.Form.Controls("TextBox5").text
        category = e.Form.Controls("DropBox1").text
        ' Same checks as the case-linked library editor, but this saves the current row of the
        ' standalone `案例法规库` table.
        If subject = "" Then
            MessageBox.Show("请输入--主题内容")
        ElseIf keyword1 = "" And keyword2 = "" And keyword3 = "" Then
            MessageBox.Show("请至少输入一个关键词!")
        ElseIf category = "" Then
            MessageBox.Show("请选择一个分类!")
        Else
            OO_00oOO.Tables("案例法规库").Current.Save()
            MessageBox.Show("保存成功")
            e.Form.Close()
        End If
    End Sub

    Public Sub AwZOfGOzwDOnjzvK1(ByVal e As Foxtable.ControlEventArgs)
        OO_00oOO.Tables("受理机关").AddNew()
    End Sub

    Public Sub A3YSK0r2Q0xCXYsP4(ByVal e As Foxtable.ControlEventArgs)
        With OO_00oOO.Tables("事务类型")
            If Not .Current Is Nothing Then
                .Current.Delete()
                OO_00oOO.DataTables("事务类型").Save()
            End If
        End With
    End Sub

    Public Sub AlybA4lIm91akjFio(ByVal e As Foxtable.ControlEventArgs)
        Dim dlg As New SaveFileDialog()
        dlg.Filter = "Excel文件|*.xls"
        If dlg.ShowDialog() = DialogResult.OK Then
            ' Exports the `案件信息` table through the Foxtable `Exporter` in Excel format to the
            ' chosen path.
            Dim ex As New Exporter()
            ex.Format = "Excel"
            ex.SourceTableName = "案件信息"
            ex.FilePath = dlg.FileName
            ex.Export()
        End If
    End Sub

    Public Sub AAufOWGzWlhzHpOKx(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    Public Sub ApP0DoGBD1nG3k4DP(ByVal e As Foxtable.FormEventArgs)
        Dim userName As String
        Dim userRow As Row = OO_00oOO.Tables("用户").Rows(0)
        ' The user name comes from the first row of `用户`, which the registration handler filled.
        userName = userRow("用户名")
        e.Form.Controls("TextBox1").text = userName
    End Sub

    Public Sub A5zIv8soko3e9E9Ly(ByVal e As Foxtable.ControlEventArgs)
        Dim oldPwd As String = e.Form.Controls("TextBox1").text
        Dim newPwd As String = e.Form.Controls("TextBox2").text
        Dim confirmPwd As String = e.Form.Controls("TextBox3").text
        Dim userRow As Row = OO_00oOO.Tables("用户").Rows(0)
        ' The typed old password is encrypted and compared with the stored encrypted value. This
        ' works because the same input and keys give the same output.
        oldPwd = O0__0_O0.EncryptText(oldPwd, "<ENCRYPTION_KEY>", "<ENCRYPTION_KEY>")
        If oldPwd = userRow("密码") Then
            ' Only the two new entries are compared. The new password updates just the local `用户`
            ' row.
            If newPwd <> confirmPwd Then
                MessageBox.Show("两次输入的密码不一样,请重新输入!")
            Else
                newPwd = O0__0_O0.EncryptText(newPwd, "<ENCRYPTION_KEY>", "<ENCRYPTION_KEY>")
                userRow("密码") = newPwd
                userRow.Save()
                MessageBox.Show("修改密码成功!")
                e.Form.Close()
            End If
        Else
            MessageBox.Show("原密码错误,请重新输入!")
        End If
    End Sub

    Public Sub AnOoj5KDOBZ70Uoru(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    Public Sub AHR4TOxSBNZgRztlQ(ByVal e As Foxtable.ControlEventArgs)
        ' Blocks the save when any row has a blank name, showing a message and returning before
        ' `Save`.
        For Each r As DataRow In OO_00oOO.DataTables("受理机关").DataRows
            If r("名称") = "" Then
                MessageBox.Show("名称不允许为空!")
                Return
            End If
        Next
        OO_00oOO.DataTables("受理机关").Save()
        MessageBox.Show("保存成功!")
    End Sub

    Public Sub Ag2GCLj6AwIVjXPTU(ByVal e As Foxtable.ControlEventArgs)
        OO_00oOO.Tables("业务类型").AddNew()
    End Sub

    Public Sub AK5mlfhJq3KxjysUO(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Table

        t = OO_00oOO.Tables("案例法规库")
        If Not t.Current Is Nothing Then
            t.Current.Delete()
            OO_00oOO.DataTables("案例法规库").Save()
            MessageBox.Show("案例法规已删除!")
        End If
    End Sub

    Public Sub AOUT6l3ZwwTZlmGQZ(ByVal e As Foxtable.ControlEventArgs)
        OO_00oOO.Forms("流程模板").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub

    Public Sub AWTrWPJ2AIcw3Rgw7(ByVal e As Foxtable.ControlEventArgs)
        Dim dlg As New SaveFileDialog()
        dlg.Filter = "Excel文件|*.xls"
        If dlg.ShowDialog() = DialogResult.OK Then
            Dim book As XLS.Book
            Dim t As Table = OO_00oOO.Tables("顾问报表_Table1")
            book = New XLS.Book()
            Dim sheet As XLS.Sheet = book.Sheets(0)
            Dim cellStyle As XLS.Style = book.NewStyle()
            Dim i, j, k As Integer
            ' Same two-pass sheet fill as the work-record export: captions on row 0, data from row
            ' 1, with no date styling.
            For i = 0 To t.Cols.Count - 1
                sheet(0, i).Value = t.Cols(i).Caption
            Next
            For j = 0 To t.Rows.Count - 1
                For k = 0 To t.Cols.Count - 1
                    sheet(j + 1, k).Value = t.Rows(j)(k)
                Next
            Next
            book.Save(dlg.FileName)
        End If
    End Sub

    Public Sub A51ViZs0SqzwhW0Kz(ByVal e As Foxtable.FormEventArgs)
        Dim tree As WinForm.TreeView = e.Form.Controls("TreeView1")
        tree.BuildTree("案由分类", "一级|二级|三级|四级", "", "")
    End Sub

    Public Sub Ad8gWtgS2D2pLtvrh(ByVal e As Foxtable.TreeViewEventArgs)
        ' Only level-1 nodes, the names under a parent in the `上级|名称` tree, set the category.
        ' Top-level nodes are ignored.
        If e.Node.Level = 1 Then
            Dim dr As DataRow
            Dim r As Row = OO_00oOO.Tables("案例法规库").Current
            dr = e.Node.DataRow
            r("分类") = dr("名称")
            e.Form.DropDownBox.Value = r("分类")
            e.Form.DropDownBox.CloseDropdown()
        End If
    End Sub

    Public Sub AoOR8nDOTm4CiJb6t(ByVal e As Foxtable.ControlEventArgs)
        For Each r As DataRow In OO_00oOO.DataTables("事务类型").DataRows
            If r("类型名称") = "" Then
                MessageBox.Show("名称不允许为空!")
                Return
            End If
        Next
        OO_00oOO.DataTables("事务类型").Save()
        MessageBox.Show("保存成功!")
    End Sub

    Public Sub AkRBDPTQw3mCOM42p(ByVal e As Foxtable.ControlEventArgs)
        Dim content As String
        Dim affairType As String = e.Form.Controls("ComboBox1").text
        content = e.Form.Controls("TextBox3").text
        If affairType = "" Then
            MessageBox.Show("请选择【事务类型】!")
        ElseIf content = "" Then
            MessageBox.Show("请输入【工作内容】!")
        Else
            OO_00oOO.Tables("顾问单位.工作记录").Current.Save()
            MessageBox.Show("保存成功!")
            e.Form.Close()
        End If
    End Sub

    Public Sub A5r5QrfcX1ag7fWRT(ByVal e As Foxtable.ControlEventArgs)
        With OO_00oOO.Tables("案件信息.案例法规库")
            If Not .Current Is Nothing Then
                .Current.Delete()
                OO_00oOO.DataTables("案例法规库").Save()
                MessageBox.Show("案例法规已删除!")
            End If
        End With
    End Sub

    Public Sub Az2S5pPy4htbMfh7G(ByVal e As Foxtable.ControlEventArgs)
        ' The template header row is saved before its details, then all pending detail rows are
        ' saved together.
        OO_00oOO.Tables("工作流程模板").Current.Save()

        OO_00oOO.DataTables("模板明细").Save()
        e.Form.Close()
    End Sub

    Public Sub AdegQmKWEsRiQICua(ByVal e As Foxtable.ControlEventArgs)
        Dim startDate As DateTime = OO_00oOO.Tables("顾问单位.工作记录").Current("开始时间")
        Dim endDate As DateTime = OO_00oOO.Tables("顾问单位.工作记录").Current("结束时间")
        ' The duration is stored in whole-interval minutes only when an end time exists. For
        ' example, 09:00 to 10:30 gives 90.
        If Not OO_00oOO.Tables("顾问单位.工作记录").Current.IsNull("结束时间") Then
            OO_00oOO.Tables("顾问单位.工作记录").Current("工作时长") = (endDate - startDate).TotalMinutes
        End If

    End Sub

    Public Sub ADD9o9yb8nsNWu6H6(ByVal e As Foxtable.ControlEventArgs)
        OO_00oOO.Forms("顾问报表").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub

    Public Sub AY5bAq8zGdw3AEqdT(ByVal e As Foxtable.FormEventArgs)
        ' A newly opened work record starts at the moment the form loads.
        OO_00oOO.Tables("顾问单位.工作记录").Current("开始时间") = System.DateTime.Now

    End Sub

    Public Sub A3Fuo99spEAuee1ss(ByVal e As Foxtable.ControlEventArgs)
        OO_00oOO.Tables("工作流程模板").AddNew()
        OO_00oOO.Forms("模板编辑").Open(Integer.MaxValue, Integer.MaxValue)

    End Sub

    Public Sub AatM50EngJ80wKE7J(ByVal e As Foxtable.FormEventArgs)
        OO_00oOO.Forms("提醒").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub

    Public Sub ABqryqWnZyqw8mrgy(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("Label1").text = "顾问单位:  " & OO_00oOO.Tables("顾问单位").Current("单位名称")
        ' These defaults give the report handler at 14 a range from the start of this year to
        ' today.
        e.Form.Controls("DateTimePicker1").value = New Date(System.DateTime.Today.Year, 1, 1)
        e.Form.Controls("DateTimePicker2").value = System.DateTime.Today
    End Sub

    Public Sub AIAghwIKCTxyvAsLM(ByVal e As Foxtable.FormEventArgs)
        Dim tree As WinForm.TreeView = e.Form.Controls("TreeView1")
        tree.BuildTree("法规库分类", "上级|名称", "", "")
    End Sub

    Public Sub AS1yPvkM8V0QFlT7q(ByVal e As Foxtable.ControlEventArgs)
        For Each r As DataRow In OO_00oOO.DataTables("案件进展").DataRows
            If r("案件进展") = "" Then
                MessageBox.Show("案件进展不允许为空!")
                Return
            End If
        Next
        OO_00oOO.DataTables("案件进展").Save()
        MessageBox.Show("保存成功!")
    End Sub

    Public Sub Ajna4NphI2HWGKydK(ByVal e As Foxtable.ControlEventArgs)
        With OO_00oOO.Tables("受理机关")
            If Not .Current Is Nothing Then
                .Current.Delete()
                OO_00oOO.DataTables("受理机关").Save()
            End If
        End With
    End Sub

    Public Sub AyBXLWOzbpPzOFVSO(ByVal e As Foxtable.FormEventArgs)
        Dim regState As String = OO_00oOO.Functions.Execute("checkreg")
        ' A `checkreg` result of "1" marks the About form as registered and disables `Button1` on
        ' it.
        If regState = "1" Then
            OO_00oOO.Forms("关于").Text = "关于(软件已注册)"
            e.Form.Controls("Button1").Enabled = False
        End If
    End Sub

    Public Sub A4znr90720H5Hu2Jp(ByVal e As Foxtable.TreeViewEventArgs)
        Dim filterStr As String
        Dim r As DataRow = e.Node.DataRow
        ' Level-0 nodes and the "显示所有行" node both leave `filterStr` unset. Only a level-1 node
        ' filters by its `名称`.
        If e.Node.Text <> "显示所有行" Then
            Select Case e.Node.Level
                Case 0
                Case 1

                    filterStr = "[分类] = '" & r("名称") & "'"
            End Select
        End If
        OO_00oOO.Tables("案例法规库").Filter = filterStr
    End Sub

    Public Sub A1HWTZ2PmuKIMO9Kx(ByVal e As Foxtable.ControlEventArgs)
        With OO_00oOO.Tables("案件信息")
            If Not .Current Is Nothing Then
                .Current.Delete()
                OO_00oOO.DataTables("案件信息").Save()
                MessageBox.Show("案件已删除!")
            End If
        End With
    End Sub

    Public Sub AypqH5lQEmGWZSOAy(ByVal e As Foxtable.ControlEventArgs)
        Dim dlg As New SaveFileDialog()
        dlg.Filter = "Excel文件|*.xls"
        If dlg.ShowDialog() = DialogResult.OK Then
            Dim book As XLS.Book
            Dim t As Table = OO_00oOO.Tables("顾问报表_Table2")
            book = New XLS.Book()
            Dim sheet As XLS.Sheet = book.Sheets(0)
            Dim cellStyle As XLS.Style = book.NewStyle()
            Dim i, j, k As Integer
            For i = 0 To t.Cols.Count - 1
                ' Writes captions on row 0 and the cross-table data from row 1 onward.
                sheet(0, i).Value = t.Cols(i).Caption
            Next
            For j = 0 To t.Rows.Count - 1
                For k = 0 To t.Cols.Count - 1
                    sheet(j + 1, k).Value = t.Rows(j)(k)
                Next
            Next
            book.Save(dlg.FileName)
        End If
    End Sub

    Public Sub A2VYfL7y7Gn37QURA(ByVal e As Foxtable.ControlEventArgs)
        ' Deletion runs only after the user confirms Yes, and is saved at once through the `工作记录`
        ' data table.
        Dim result As DialogResult = MessageBox.Show("确定要删除当前数据?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result = DialogResult.Yes Then
            With OO_00oOO.Tables("顾问单位.工作记录")
                If Not .Current Is Nothing Then
                    .Current.Delete()
                    OO_00oOO.DataTables("工作记录").Save()
                End If
            End With
        End If
    End Sub

    Public Sub AEvuitJV7ScxfFAP1(ByVal e As Foxtable.ControlEventArgs)
        Dim caseNo, causeCategory As String
        Dim caseName As String = Replace(e.Form.Controls("TextBox11").text, "'", "''")
        caseNo = Replace(e.Form.Controls("TextBox14").text, "'", "''")
        Dim filterStr As String
        Dim yearText As String = e.Form.Controls("ComboBox1").text
        causeCategory = Replace(e.Form.Controls("DropBox1").text, "'", "''")
        Dim ext1 As String = Replace(e.Form.Controls("ComboBox2").text, "'", "''")
        ' Each condition is added with a leading "and " so the clauses can be chained without
        ' tracking which one comes first. Text inputs have their quotes doubled.
        If caseName <> "" Then
            filterStr = filterStr & "and [案件名称] Like '%" & caseName & "%' "
        End If
        If caseNo <> "" Then
            filterStr = filterStr & "and [案号] Like '%" & caseNo & "%' "
        End If
        If yearText <> "" Then
            ' A chosen year becomes a January 1st to December 31st range on `受理日期`.
            Dim startDate As New Date(CInt(yearText), 1, 1)
            Dim endDate As New Date(CInt(yearText), 12, 31)
            filterStr = filterStr & "and 受理日期 >= #" & startDate & "# And 受理日期 <= #" & endDate & "# "
        End If
        If causeCategory <> "" Then
            filterStr = filterStr & "and [案由分类] Like '%" & causeCategory & "%' "
        End If
        If ext1 <> "" Then
            filterStr = filterStr & "and [扩展1] Like '%" & ext1 & "%' "
        End If
        If filterStr <> "" Then
            ' `Substring(3)` strips the first "and" and keeps the space after it. For example,
            ' "and [案号] Like '%X%' " becomes " [案号] Like '%X%' ". With no inputs, the filter is
            ' cleared.
            OO_00oOO.Tables("案件信息").Filter = filterStr.Substring(3, filterStr.Length - 3)
        Else
            OO_00oOO.Tables("案件信息").Filter = ""
        End If
    End Sub

    Public Sub AgeYBjfFzSNU1PaM6(ByVal e As Foxtable.ControlEventArgs)
        OO_00oOO.Forms("模板编辑").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub

    Public Sub AXNT3grEwnbS10NAF(ByVal e As Foxtable.ControlEventArgs)
        ' Adds a library row under the current case, then opens the editor that works on this new
        ' current row.
        OO_00oOO.Tables("案件信息.案例法规库").AddNew()
        OO_00oOO.Forms("案件法规").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub

    Public Sub A9gJG6sX1R0QvY2t8(ByVal e As Foxtable.ControlEventArgs)
        ' Deleting a client asks for confirmation first, then saves the `顾问单位` data table at once.
        Dim result As DialogResult = MessageBox.Show("确定要删除当前数据?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result = DialogResult.Yes Then
            With OO_00oOO.Tables("顾问单位")
                If Not .Current Is Nothing Then
                    .Current.Delete()
                    OO_00oOO.DataTables("顾问单位").Save()
                End If
            End With
        End If
    End Sub

End Module
