Public Class CaseTests
    Private Shared Function Names(table As String, Optional col As String = "案件名称") As String()
        Return OO_00oOO.Tables(table).Rows.Select(Function(r) CStr(r(col))).ToArray()
    End Function

    <Fact> Public Sub CaseListShowsNewestFirstWithTheCurrentCasesProgress()
        Run(Sub()
                Started()
                AddRow("案件信息", "案件名称", "旧案", "受理日期", #2024-03-01#)
                Dim b = AddRow("案件信息", "案件名称", "新案", "受理日期", #2026-05-01#)
                AddRow("案件进展", "案件ID", b("_Identify"), "案件进展", "立案")
                AddRow("案件进展", "案件ID", 1, "案件进展", "旧进展")
                OO_00oOO.Forms("案件信息").Open(Integer.MaxValue, Integer.MaxValue)
                Assert.Equal({"新案", "旧案"}, Names("案件信息"))
                Dim current = CStr(OO_00oOO.Tables("案件信息").Current("案件名称"))
                Assert.Equal({If(current = "新案", "立案", "旧进展")}, Names("案件信息_Table2", "案件进展"))
                Dim t2 = OO_00oOO.Tables("案件信息_Table2")
                Assert.Equal({"计划开始时间", "计划完成时间"}, {t2.Cols(1).Caption, t2.Cols(2).Caption})
                Assert.Equal(11, Ctl("案件信息", "ComboBox1").Items.Count)
                Assert.Equal(CStr(Date.Today.Year), Ctl("案件信息", "ComboBox1").Items(0))
                Assert.False(Ctl("案件信息", "Button4").Enabled)
            End Sub)
    End Sub

    <Fact> Public Sub SearchDeleteAndExportCases()
        Run(Sub()
                Started()
                AddRow("案件信息", "案件名称", "买卖合同纠纷", "案号", "(2026)京01", "受理日期", #2026-02-01#, "案由分类", "合同纠纷", "扩展1", "x1")
                AddRow("案件信息", "案件名称", "离婚纠纷", "案号", "(2025)京02", "受理日期", #2025-06-01#, "案由分类", "婚姻家庭", "扩展1", "y")
                OO_00oOO.Forms("案件信息").Open(Integer.MaxValue, Integer.MaxValue)
                Dim search = Function(values As String()) As String()
                                 Dim boxes = {"TextBox11", "TextBox14", "ComboBox1", "DropBox1", "ComboBox2"}
                                 For i = 0 To 4 : Ctl("案件信息", boxes(i)).Text = values(i) : Next
                                 Click("案件信息", "Button1")
                                 Return Names("案件信息")
                             End Function
                Assert.Equal({"买卖合同纠纷"}, search({"买卖", "", "", "", ""}))
                Assert.Equal({"离婚纠纷"}, search({"", "2025", "", "", ""}))
                Assert.Equal({"离婚纠纷"}, search({"", "", "2025", "", ""}))
                Assert.Equal({"离婚纠纷"}, search({"", "", "", "婚姻", ""}))
                Assert.Equal({"买卖合同纠纷"}, search({"", "", "", "", "x1"}))
                Assert.Equal({"买卖合同纠纷"}, search({"纠纷", "", "2026", "", ""}))
                Assert.Equal(2, search({"", "", "", "", ""}).Length)
                SavePath = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xls")
                Click("案件信息", "Button3")
                Dim sheet = New NPOI.HSSF.UserModel.HSSFWorkbook(File.OpenRead(SavePath)).GetSheetAt(0)
                Assert.Equal("案件名称", sheet.GetRow(0).GetCell(1).StringCellValue)
                Assert.Equal(2, sheet.LastRowNum)
                Click("案件信息", "Button2")
                Assert.Equal({"案件已删除!"}, Messages)
                Assert.Equal(1L, Query("lawyer.db", "select count(*) from 案件信息"))
            End Sub)
    End Sub
End Class
