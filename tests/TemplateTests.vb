''' <summary>
''' Tests workflow templates and the upgrade path. OldDatabase turns a fresh copy into the old
''' schema and sets the update flags, giving the start or the addtable function work to do. The
''' schema and flags are then read back from lawyer.db and update.db.
''' </summary>
Public Class TemplateTests
    <Fact> Public Sub TemplatesAreMadeEditedCancelledAndDeleted()
        Run(Sub()
                Started()
                OO_00oOO.Forms("流程模板").Open(Integer.MaxValue, Integer.MaxValue)
                Click("流程模板", "Button1")
                Ctl("模板编辑", "TextBox1").Text = "民事一审"
                For Each n In {"立案", "开庭", "多余"}
                    Click("模板编辑", "Button1")
                    OO_00oOO.Tables("工作流程模板.模板明细").Current("流程节点") = n
                Next
                ' Button2 removes the current detail, 多余, so Button3 saves two and closes the
                ' editor.
                Click("模板编辑", "Button2")
                Click("模板编辑", "Button3")
                Assert.False(OO_00oOO.Forms("模板编辑").Opened)
                Assert.Equal(2L, Query("lawyer.db", "select count(*) from 模板明细 d join 工作流程模板 t on d.模板ID=t._Identify where t.模板名称='民事一审'"))
                Click("流程模板", "Button2")
                Assert.Equal("民事一审", Ctl("模板编辑", "TextBox1").Text)
                OO_00oOO.Forms("模板编辑").Close()
                Click("流程模板", "Button1")
                ' Button4 must drop the new, unsaved template, leaving the saved one.
                Click("模板编辑", "Button4")
                Assert.Equal(1, OO_00oOO.Tables("工作流程模板").Rows.Count)
                Click("流程模板", "Button3")
                Assert.Empty(OO_00oOO.Tables("工作流程模板").Rows)
                Click("流程模板", "Button4")
                Assert.Equal({"模板功能只有注册用户才能使用!"}, Messages)
            End Sub)
    End Sub

    ' Makes lawyer.db as an older version had it: no cause and extension columns, no template or client tables.
    Private Shared Sub OldDatabase(updateFlag As String, addFlag As String)
        ' Fresh opens the copy first, so the schema changes below are made behind the open
        ' project, which is then reopened to pick them up.
        Fresh()
        For Each t In {"工作流程模板", "模板明细", "顾问单位", "工作记录"} : Query("lawyer.db", $"drop table {t}") : Next
        For Each c In {"案由分类", "案号", "扩展1", "扩展2", "扩展3"} : Query("lawyer.db", $"alter table 案件信息 drop column {c}") : Next
        ' Rows of type add get addFlag, and every other row gets updateFlag.
        Query("update.db", $"update [update] set updateflag=case type when 'add' then '{addFlag}' else '{updateFlag}' end")
        Host.OpenProject(Dir)
        ProjectConfig.SaveConfigValue("reguser" & OO_00oOO.ComputerId, "张律师")
    End Sub

    <Fact> Public Sub UpgradeAddsTheColumnsAndTablesOnceThenExits()
        Run(Sub()
                OldDatabase("1", "0")
                Assert.Null(Host.Start())
                Assert.Equal({"更新完成,请重启软件!"}, Messages)
                ' The update flag is cleared, so the upgrade runs once.
                Assert.Equal("0", Query("update.db", "select updateflag from [update] where type='update'"))
                ' count(column) counts non-null values, so 0 means the columns exist but are
                ' empty; a missing column would make the query fail.
                Assert.Equal(0L, Query("lawyer.db", "select count(案由分类) + count(案号) + count(扩展1) + count(扩展2) + count(扩展3) from 案件信息"))
                ' The four tables follow the first twelve table names, in this order.
                Assert.Equal({"工作流程模板", "模板明细", "顾问单位", "工作记录"}, New Connection("lawyer").GetTableNames().Skip(12))
                Assert.Equal(0L, Query("lawyer.db", "select count(_Identify) + count(单位ID) + count(工作内容) from 工作记录"))
                Host.OpenProject(Dir)
                Messages.Clear()
                ' With the flag cleared, the next start reaches the main window without messages.
                Assert.NotNull(Host.Start())
                Assert.Empty(Messages)
            End Sub)
    End Sub

    <Fact> Public Sub AddTableMakesOnlyTheTemplateTablesAndClearsOnlyItsFlag()
        Run(Sub()
                OldDatabase("1", "1")
                OO_00oOO.Functions.Execute("addtable")
                Assert.True(Host.Exited)
                Assert.Empty(Messages)
                Assert.Equal({"工作流程模板", "模板明细"}, New Connection("lawyer").GetTableNames().Skip(12))
                ' Only the add flag is cleared, and the update flag stays 1.
                Assert.Equal("1", Query("update.db", "select updateflag from [update] where type='update'"))
                Assert.Equal("0", Query("update.db", "select updateflag from [update] where type='add'"))
            End Sub)
    End Sub

    <Fact> Public Sub CheckregAnswersUnregisteredWithoutAValidCode()
        Run(Sub()
                Started()
                Assert.Equal("0", OO_00oOO.Functions.Execute("checkreg"))
                ' A code saved for other text still leaves checkreg at 0.
                ProjectConfig.SaveConfigValue("Register1" & OO_00oOO.ComputerId, O0__0_O0.EncryptText("其他电脑", "k", "k"))
                Assert.Equal("0", OO_00oOO.Functions.Execute("checkreg"))
            End Sub)
    End Sub
End Class
