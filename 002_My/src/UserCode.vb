' Runs one-time schema upgrades on the "lawyer" database and checks this computer's registration.
' Each upgrade routine first reads updateflag from the {update} table on the "update" connection
' and does nothing unless it is "1". If it is, the routine opens the "lawyer" database, adds only
' the columns or tables that are missing, and closes it. It then sets the flag to '0' so later
' runs skip the work, and exits the project. Option Compare Text makes every String comparison in
' this module case-insensitive.
Option Compare Text

Imports System.Windows.Forms
Imports Foxtable

Public Module UserCode

    ''' <summary>
    ''' The same constant is passed as both key arguments to DecryptText.
    ''' </summary>
    Private Const DecryptKey As String = "YOUR_DECRYPT_KEY"

    ''' <summary>
    ''' Full upgrade. It adds five columns to 案件信息, creates 工作流程模板 with 模板明细, and creates 顾问单位 with
    ''' 工作记录.
    ''' </summary>
    Public Function AAyhBUwq4WQS0E333(ByVal Args() As Object)
        Dim sql As New SQLCommand()
        sql.ConnectionName = "update"
        sql.CommandText = "select updateflag from {update}"
        Dim updateflag As String = sql.ExecuteScalar
        ' Only a flag of "1" starts the upgrade. Any other value leaves the database untouched.
        If updateflag = "1" Then
            Dim db As New ADOXBuilder("lawyer")
            db.Open()
            Dim caseTable As ADOXTable = db.Tables("案件信息")
            ' The check reads the loaded table's columns, not the database. All five columns are
            ' added together, keyed only on 案由分类 being absent.
            If Not DataTables("案件信息").DataCols.Contains("案由分类") Then
                caseTable.AddColumn("案由分类", ADOXType.varchar, 50)
                caseTable.AddColumn("案号", ADOXType.varchar, 50)
                caseTable.AddColumn("扩展1", ADOXType.varchar, 20)
                caseTable.AddColumn("扩展2", ADOXType.varchar, 20)
                caseTable.AddColumn("扩展3", ADOXType.varchar, 20)
            End If

            caseTable = Nothing

            ' The table names are read once, before anything is created. Both existence checks
            ' below use this list.
            Dim list As List(Of String) = Connections("lawyer").GetTableNames
            Dim t As ADOXTable
            ' Each pair of tables depends only on the first table's absence. If 工作流程模板 exists,
            ' 模板明细 is not created even when it is missing.
            If Not list.Contains("工作流程模板") Then
                t = db.NewTable("工作流程模板")
                With t
                    .AddColumn("模板名称", ADOXType.varchar, 30)
                    .AddColumn("说明", ADOXType.varchar, 200)
                End With
                db.AddTable(t, True, True)

                t = db.NewTable("模板明细")
                With t
                    .AddColumn("模板ID", ADOXType.int, 16)
                    .AddColumn("流程节点", ADOXType.varchar, 30)
                    .AddColumn("顺序", ADOXType.varchar, 16)
                End With
                db.AddTable(t, True, True)
            End If

            If Not list.Contains("顾问单位") Then
                t = db.NewTable("顾问单位")
                With t
                    .AddColumn("单位名称", ADOXType.varchar, 40)
                    .AddColumn("负责人", ADOXType.varchar, 20)
                    .AddColumn("职务", ADOXType.varchar, 20)
                    .AddColumn("单位性质", ADOXType.varchar, 20)
                    .AddColumn("单位人数", ADOXType.varchar, 20)
                    .AddColumn("经营范围", ADOXType.varchar, 200)
                    .AddColumn("顾问费", ADOXType.money, 16)
                    .AddColumn("联系人", ADOXType.varchar, 20)
                    .AddColumn("联系电话", ADOXType.varchar, 30)
                    .AddColumn("QQ", ADOXType.varchar, 20)
                    .AddColumn("电子邮件", ADOXType.varchar, 30)
                    .AddColumn("地址", ADOXType.varchar, 50)
                    .AddColumn("备注", ADOXType.varchar, 200)
                End With
                db.AddTable(t, True, True)

                t = db.NewTable("工作记录")
                With t
                    .AddColumn("单位ID", ADOXType.int, 16)
                    .AddColumn("参与人员", ADOXType.varchar, 40)
                    .AddColumn("事务类型", ADOXType.varchar, 16)
                    .AddColumn("开始时间", ADOXType.datetime, 16)
                    .AddColumn("结束时间", ADOXType.datetime, 16)
                    .AddColumn("收费金额", ADOXType.money, 16)
                    .AddColumn("工作时长", ADOXType.int, 16)
                    .AddColumn("工作内容", ADOXType.text, 16)
                End With
                db.AddTable(t, True, True)
            End If

            ' The flag is reset only after every step above has run. If an exception is thrown
            ' earlier, the flag stays "1" and the upgrade runs again next time.
            db.Close()
            sql.CommandText = "update {update} set updateflag='0'"
            sql.ExecuteNonQuery()
            MessageBox.Show("更新完成,请重启软件!")
            Syscmd.Project.Exit()
        End If
    End Function

    ''' <summary>
    ''' Returns "1" only when this computer's stored registration value decrypts to its ComputerId.
    ''' Otherwise it returns "0".
    ''' </summary>
    Public Function AZRuC6BlewOvTk4dk(ByVal Args() As Object)

        ' The config key ends with the ComputerId, so each computer reads its own entry. A missing
        ' entry returns the default "".
        Dim reg As String = ProjectConfig.GetConfigValue("Register1" + OO_00oOO.ComputerId, "")
        If reg = "" Then
            Return "0"
        Else
            ' The comparison is case-insensitive under Option Compare Text.
            If O0__0_O0.DecryptText(reg, DecryptKey, DecryptKey) = OO_00oOO.ComputerId Then
                Return "1"
            Else
                Return "0"
            End If
        End If

    End Function

    ''' <summary>
    ''' A narrower upgrade. It reads and resets only the row where type='add', creates just the
    ''' template tables, and exits without showing a message.
    ''' </summary>
    Public Function Ax18wlXTSEV8osezA(ByVal Args() As Object)
        Dim sql As New SQLCommand()
        sql.ConnectionName = "update"
        sql.CommandText = "select updateflag from {update} where type='add'"
        Dim updateflag As String = sql.ExecuteScalar
        If updateflag = "1" Then
            Dim db As New ADOXBuilder("lawyer")
            db.Open()
            Dim list As List(Of String) = Connections("lawyer").GetTableNames
            If Not list.Contains("工作流程模板") Then
                Dim t As ADOXTable = db.NewTable("工作流程模板")
                With t
                    .AddColumn("模板名称", ADOXType.varchar, 30)
                    .AddColumn("说明", ADOXType.varchar, 200)
                End With
                db.AddTable(t, True, True)

                t = db.NewTable("模板明细")
                With t
                    .AddColumn("模板ID", ADOXType.int, 16)
                    .AddColumn("流程节点", ADOXType.varchar, 30)
                    .AddColumn("顺序", ADOXType.varchar, 16)
                End With
                db.AddTable(t, True, True)
            End If

            db.Close()
            sql.CommandText = "update {update} set updateflag='0' where type='add'"
            sql.ExecuteNonQuery()

            Syscmd.Project.Exit() '更新完成后,直接退出软件
        End If

    End Function

End Module
