''' <summary>
''' Checks the law library, its entry editor and four list forms on a project started with a
''' registered user, where the library opens locked and says so. Rows are seeded with AddRow and the
''' category tree is driven with ClickNode. Subjects reads back what 案例法规库 currently shows, so each
''' assertion sees the filter applied by the preceding click or search.
''' </summary>
Public Class LibraryTests
    Private Shared Function Subjects() As String()
        Return OO_00oOO.Tables("案例法规库").Rows.Select(Function(r) CStr(r("主题"))).ToArray()
    End Function

    Private Shared Function Tree(form As String) As TreeView
        Return Ctl(form, "TreeView1")
    End Function

    <Fact> Public Sub LibraryStaysLockedAndFiltersByCategoryAndSearch()
        Run(Sub()
                Started()
                AddRow("法规库分类", "上级", "民法", "名称", "合同法")
                AddRow("案例法规库", "主题", "买卖合同", "分类", "合同法", "类型", "案例", "关键词1", "违约")
                AddRow("案例法规库", "主题", "盗窃", "分类", "刑法总则", "类型", "法规", "关键词2", "盗窃罪")
                OO_00oOO.Forms("法规库").Open(Integer.MaxValue, Integer.MaxValue)
                Assert.Equal({"此功能注册后才可使用!"}, Messages)
                ' Or evaluates all three, so the assert needs both buttons disabled and Button4
                ' hidden.
                Assert.False(Ctl("法规库", "Button1").Enabled Or Ctl("法规库", "Button2").Enabled Or Ctl("法规库", "Button4").Visible)
                Assert.Equal({"显示所有行", "民法"}, Tree("法规库").Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
                ' Nothing is shown until a tree node is clicked.
                Assert.Empty(Subjects())
                ' Nodes(1) is the 民法 parent, and its first child is 合同法.
                ClickNode(Tree("法规库").Nodes(1).Nodes(0))
                Assert.Equal({"买卖合同"}, Subjects())
                ClickNode(Tree("法规库").Nodes(0))
                Assert.Equal(2, Subjects().Length)
                ' Each case is keyword, type, and the expected subjects joined; 违约 belongs to a 案例
                ' entry, so with type 法规 nothing matches.
                For Each c In {({"盗窃", "", "盗窃"}), ({"", "案例", "买卖合同"}), ({"违约", "法规", ""})}
                    Ctl("法规库", "TextBox1").Text = c(0)
                    Ctl("法规库", "ComboBox1").Text = c(1)
                    Click("法规库", "Button3")
                    Assert.Equal(c(2), String.Concat(Subjects()))
                Next
                OO_00oOO.Forms("法规库").Close()
                AddRow("案件信息", "案件名称", "甲诉乙")
                OO_00oOO.Forms("案件编辑").Open(Integer.MaxValue, Integer.MaxValue)
                OO_00oOO.Forms("法规库").Open(Integer.MaxValue, Integer.MaxValue)
                ' Opened while 案件编辑 is open, the library shows Button4.
                Assert.True(Ctl("法规库", "Button4").Visible)
            End Sub)
    End Sub

    <Fact> Public Sub EntryEditorChecksPicksCategorySavesAndCancels()
        Run(Sub()
                Started()
                AddRow("法规库分类", "上级", "民法", "名称", "合同法")
                OO_00oOO.Tables("案例法规库").AddNew()
                OO_00oOO.Forms("法规编辑").Open(Integer.MaxValue, Integer.MaxValue)
                Click("法规编辑", "Button1")
                Ctl("法规编辑", "TextBox1").Text = "买卖合同"
                Click("法规编辑", "Button1")
                Ctl("法规编辑", "TextBox5").Text = "违约"
                Click("法规编辑", "Button1")
                ' Validation runs subject, then keyword, then category.
                Assert.Equal({"请输入--主题内容", "请至少输入一个关键词!", "请选择一个分类!"}, Messages)
                ' This is the ▼ button that AddControl puts beside a DropBox.
                Click("法规编辑", "DropBox1_Drop")
                ClickNode(Tree("法规分类").Nodes(0))
                ' A parent node keeps the picker open, while a leaf closes it and fills DropBox1.
                Assert.True(OO_00oOO.Forms("法规分类").Opened)
                ClickNode(Tree("法规分类").Nodes(0).Nodes(0))
                Assert.False(OO_00oOO.Forms("法规分类").Opened)
                Assert.Equal("合同法", Ctl("法规编辑", "DropBox1").Text)
                Click("法规编辑", "Button1")
                ' The keyword typed in TextBox5 is stored in 关键词3.
                Assert.Equal(1L, Query("lawyer.db", "select count(*) from 案例法规库 where 主题='买卖合同' and 分类='合同法' and 关键词3='违约'"))
                OO_00oOO.Tables("案例法规库").AddNew()
                OO_00oOO.Forms("法规编辑").Open(Integer.MaxValue, Integer.MaxValue)
                ' Button2 discards the unsaved new row, leaving the one saved entry.
                Click("法规编辑", "Button2")
                Assert.Equal({"买卖合同"}, Subjects())
            End Sub)
    End Sub

    <Fact> Public Sub ListsAddCheckSaveAndDelete()
        Run(Sub()
                Started()
                ' Each pair is a form named like its table, plus that table's name column.
                For Each f In {({"法规库分类", "名称"}), ({"业务类型", "业务名称"}), ({"事务类型", "类型名称"}), ({"受理机关", "名称"})}
                    Messages.Clear()
                    OO_00oOO.Forms(f(0)).Open(Integer.MaxValue, Integer.MaxValue)
                    Click(f(0), "Button1")
                    Click(f(0), "Button3")
                    OO_00oOO.Tables(f(0)).Current(f(1)) = "甲"
                    Click(f(0), "Button3")
                    Assert.Equal({"名称不允许为空!", "保存成功!"}, Messages)
                    Assert.Equal(1L, Query("lawyer.db", $"select count(*) from [{f(0)}] where [{f(1)}]='甲'"))
                    ' Answer is still Yes from Fresh, so any confirm box is accepted.
                    Click(f(0), "Button2")
                    Assert.Equal(0L, Query("lawyer.db", $"select count(*) from [{f(0)}]"))
                Next
            End Sub)
    End Sub
End Class
