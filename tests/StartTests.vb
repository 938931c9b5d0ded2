''' <summary>
''' Covers the start sequence on fresh project copies. Without a registered user, Start shows the
''' registration dialog and returns Nothing. Register fills that dialog through OnModal, and the
''' tests check server.db, lawyer.db and the project config.
''' </summary>
Public Class StartTests
    Private Const Key As String = "<ENCRYPTION_KEY>"

    <Fact> Public Sub UnregisteredStartOpensRegistrationAndClosingItExits()
        Run(Sub()
                Fresh()
                ' Closes the registration dialog unfilled, which must end the program.
                OnModal = Sub(f) f.Close()
                Assert.Null(Host.Start())
                Assert.True(Host.Exited)
            End Sub)
    End Sub

    <Fact> Public Sub RegistrationStoresUserAndNextStartReachesMainWindow()
        Run(Sub()
                Dim dir = Fresh()
                Register("张三", "pw1", "pw1")
                Assert.Null(Host.Start())
                Assert.Contains("用户注册成功!请重新运行程序!", Messages)
                Assert.Equal(1L, Query(Path.Combine(dir, "server.db"), "select count(*) from reguser where username='张三' and lvsuo='明理律所' and type='2' and regtime is not null"))
                Dim pwd = CStr(Query(Path.Combine(dir, "lawyer.db"), "select 密码 from 用户 where 用户名='张三'"))
                ' The stored password decrypts back with Key.
                Assert.Equal("pw1", O0__0_O0.DecryptText(pwd, Key, Key))
                Host.OpenProject(dir)
                Dim main = Host.Start()
                Assert.Equal("律师事务管理", main.Text)
                Assert.True(OO_00oOO.Forms("提醒").Opened)
            End Sub)
    End Sub

    <Fact> Public Sub RegistrationRefusesMismatchedPasswordsAndAnUnreachableServer()
        Run(Sub()
                Dim dir = Fresh()
                Register("张三", "pw1", "pw2")
                Assert.Null(Host.Start())
                Assert.Equal({"两次输入的密码不一样,请修改!"}, Messages)
                Assert.False(File.Exists(Path.Combine(dir, "server.db")))
                Fresh()
                ' With no data source, the registration server cannot be reached.
                Environment.SetEnvironmentVariable("FOXTABLE_DATASOURCE", Nothing)
                Register("张三", "pw1", "pw1")
                Assert.Null(Host.Start())
                Assert.Equal({"注册服务器无法连通!请检查网络,或稍后再试!"}, Messages)
                ' A failed registration stores no user for this computer.
                Assert.Equal("", ProjectConfig.GetConfigValue("reguser" & OO_00oOO.ComputerId, ""))
            End Sub)
    End Sub
End Class
