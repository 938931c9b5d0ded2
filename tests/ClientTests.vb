''' <summary>
''' Drives the advisory-client forms of a started project through their buttons. Each result is
''' checked against grid rows, values read back from lawyer.db, and the message-box texts that Ui
''' records. Clients seeds clients and opens their form, and Rec adds work records under the current
''' client before the clicks. Del tests a confirmed delete by answering No and then Yes. Exports are
''' read back from SavePath with Xls, so SavePath must be set before an export button is clicked.
''' </summary>
Public Class ClientTests
    ''' <summary>
    ''' CW names the work-record table as a child of the current client, while its data table is W,
    ''' so saves go through DataTables(W).
    ''' </summary>
    Private Const C = "顾问单位", W = "工作记录", CW = C & "." & W, Rp = "顾问报表"

    Private Shared Sub B(form As String, n As Integer)
        Click(form, "Button" & n)
    End Sub

    Private Shared Function Q(sql As String) As Object
        ' Passes an absolute path, which Path.Combine in Ui.Query keeps as it is.
        Return Query(Path.Combine(Host.Folder, "lawyer.db"), sql)
    End Function

    ' Button k deletes the current row of t only after Yes; n rows stay.
    Private Shared Sub Del(k As Integer, t As String, n As Long)
        ' No comes first and must leave n + 1 rows, then Yes must remove one: Del(2, C, 2) on
        ' three clients expects 3 and then 2.
        For Each a In {DialogResult.No, DialogResult.Yes}
            Answer = a
            B(C, k)
            Assert.Equal(If(a = DialogResult.No, n + 1, n), Q("select count(*) from " & t))
        Next
    End Sub

    ' Enters clients in the grid, the last current; opens their form.
    Private Shared Sub Clients(ParamArray names() As String)
        Started()
        ' Each AddNew makes the new row current, so only the last name gets the 3000 fee.
        For Each n In names : Tables(C).AddNew()("单位名称") = n : Next
        Tables(C).Current("顾问费") = 3000
        DataTables(C).Save()
        Forms(C).Open(Integer.MaxValue, Integer.MaxValue)
    End Sub

    Private Shared Sub Rec(start As Date, minutes As Integer, kind As String)
        Dim r = Tables(CW).AddNew()
        ' Fee is 5 per minute, so 90 minutes give 450.
        r("开始时间") = start : r("工作时长") = minutes : r("收费金额") = minutes * 5
        r("事务类型") = kind : r("业务类型") = kind & "业务"
        DataTables(W).Save()
    End Sub

    Private Shared Function Xls(row As Integer, col As Integer) As String
        Using s = File.OpenRead(SavePath)
            Return New NPOI.SS.UserModel.DataFormatter().FormatCellValue(New NPOI.HSSF.UserModel.HSSFWorkbook(s).GetSheetAt(0).GetRow(row).GetCell(col))
        End Using
    End Function

    <Fact> Public Sub ClientFormSearchesDeletesOnlyAfterYesAndCancels()
        Run(Sub()
                ' The third name holds a single quote and must still match the search for 甲.
                Clients("甲公司", "乙公司", "甲'店")
                Ctl(C, "TextBox1").Text = "甲"
                B(C, 1)
                Assert.Equal({"甲公司", "甲'店"}, DataTables(C).DataRows.Select(Function(x) CStr(x("单位名称"))))
                Ctl(C, "TextBox1").Text = ""
                B(C, 1)
                Assert.Equal(3, DataTables(C).DataRows.Count)
                Del(2, C, 2)
                Assert.Equal({"确定要删除当前数据?", "确定要删除当前数据?"}, Messages)
                Dim r = Tables(C).Current, n = r("单位名称")
                r("单位名称") = "改"
                ' Button3 must put back the unsaved name and close the form.
                B(C, 3)
                Assert.Equal(n, r("单位名称"))
                Assert.False(Forms(C).Opened)
            End Sub)
    End Sub

    <Fact> Public Sub ContractsAndDocumentsFollowTheClient()
        Run(Sub()
                Clients("甲公司")
                B(C, 4)
                Tables(C & ".顾问合同").Current("合同名称") = "年度"
                B(C, 5)
                Assert.Equal({"保存成功!"}, Messages)
                Assert.Equal(1L, Q("select 单位ID from 顾问合同 where 合同名称='年度'"))
                Dim f = Path.Combine(Host.Folder, "a.txt"), a = Path.Combine(Host.Folder, "Attachments")
                File.WriteAllText(f, "")
                Dim d = Tables(C & ".工作文档").AddNew()
                ' The file is copied into a folder under Attachments named after the client, and
                ' the field keeps the relative path.
                Host.Attach(d.R, "附件", f)
                Assert.Equal(Path.Combine("甲公司", "a.txt"), d("附件"))
                Assert.True(File.Exists(Path.Combine(a, "甲公司", "a.txt")))
                ' With a client ID that matches no client, the copy lands directly in Attachments.
                d("单位ID") = 9
                Host.Attach(d.R, "附件", f)
                Assert.True(File.Exists(Path.Combine(a, "a.txt")))
            End Sub)
    End Sub

    <Fact> Public Sub WorkRecordFormChecksDeleteAndExport()
        Run(Sub()
                Clients("甲公司")
                Tables(CW).AddNew()
                Forms(W).Open(Integer.MaxValue, Integer.MaxValue)
                Dim r = Tables(CW).Current
                Assert.True((Date.Now - CDate(r("开始时间"))).TotalSeconds < 9)
                r("开始时间") = #2023-03-05 09:00#
                Ctl(W, "DateTimePicker2").Value = #2023-03-05 10:30#
                ' An end of 10:30 against a 09:00 start gives 90 minutes.
                Assert.Equal(90L, CLng(r("工作时长")))
                B(W, 1)
                Ctl(W, "ComboBox1").Text = "诉讼"
                B(W, 1)
                Ctl(W, "TextBox3").Text = "开庭"
                B(W, 1)
                ' Button1 checks the type first, then the content, and saves only when both are
                ' set.
                Assert.Equal({"请选择【事务类型】!", "请输入【工作内容】!", "保存成功!"}, Messages)
                ' SQLite's || joins the columns, and the trailing 1 is the client's 单位ID.
                Assert.Equal("90诉讼开庭1", Q("select 工作时长||事务类型||工作内容||单位ID from 工作记录"))
                Assert.False(Forms(W).Opened)
                Forms(W).Open(Integer.MaxValue, Integer.MaxValue)
                Ctl(W, "TextBox3").Text = "改"
                B(W, 2)
                Assert.Equal("开庭", r("工作内容"))
                SavePath = Path.Combine(Host.Folder, "r.xls")
                B(C, 7)
                Assert.Equal({"2023-03-05", "2023-03-05", "开庭"}, {Xls(1, 4), Xls(1, 5), Xls(1, 8)})
                Del(6, W, 0)
            End Sub)
    End Sub

    <Fact> Public Sub ReportComputesFiguresChartsAndCrossTables()
        Run(Sub()
                Clients("甲公司")
                Rec(#2023-01-10 09:00#, 90, "诉讼")
                Rec(#2023-02-10 09:00#, 30, "咨询")
                ' Dated 2022, so it falls outside the 2023 range the report is set to.
                Rec(#2022-02-10 09:00#, 600, "咨询")
                B(C, 8)
                Assert.Equal("顾问单位:  甲公司", Ctl(Rp, "Label1").Text)
                Assert.Equal(New Date(Date.Today.Year, 1, 1), Ctl(Rp, "DateTimePicker1").Value)
                Ctl(Rp, "DateTimePicker1").Value = #2023-01-01#
                Ctl(Rp, "DateTimePicker2").Value = #2023-12-31#
                B(Rp, 1)
                ' Only the two 2023 records count: 90 + 30 = 120 minutes is 2 hours; the 3000 fee
                ' plus 450 + 150 gives 3600; 3600 / 2 = 1800 per hour.
                Assert.Equal({"工作时长:2小时", "总费用:3600元", "工时费:1800元/小时"}, {4, 5, 6}.Select(Function(i) Ctl(Rp, "Label" & i).Text))
                ' Hours per month: January 1.5, February 0.5, March 0.
                Assert.Contains("1: 1.5" & vbLf & "2: 0.5" & vbLf & "3: 0", Ctl(Rp, "Chart1").Text)
                ' 90 of the 120 minutes is 75%.
                Assert.Contains("诉讼(1.5小时): 90 75%", Ctl(Rp, "Chart2").Text)
                Assert.Contains("咨询业务(0.5小时): 30 25%", Ctl(Rp, "Chart3").Text)
                B(Rp, 1)
                ' A second run must not add slices: each series line carries one '%', so the count
                ' must stay at two.
                Assert.Equal(2, Ctl(Rp, "Chart2").Text.Split("%"c).Length - 1)
                Assert.Equal(7, CType(Forms(Rp), Form).Controls(0).Controls.OfType(Of DataGridView)().First().Columns.Count)
                For Each n In {2, 3}
                    SavePath = Path.Combine(Host.Folder, n & ".xls")
                    B(Rp, n)
                    ' Both exports share one header layout, and row 3, column 6 holds the 2-hour
                    ' total.
                    Assert.Equal({"2023年_1月_数量", "1", "1.5", "合计_工作时长", "2"},
                                 {Xls(0, 1), Xls(1, 1), Xls(1, 2), Xls(0, 6), Xls(3, 6)})
                Next
            End Sub)
    End Sub
End Class
