''' <summary>
''' Drives the user forms end to end. Each test runs inside Run and starts from a project built by
''' Registered. It opens a form, types into its numbered text boxes and clicks its buttons. It then
''' checks the recorded Messages, whether forms are open, the stored password row or the mail files
''' written.
''' </summary>
Public Class UserTests
    Private Const Key As String = "<ENCRYPTION_KEY>"

    ' 张三 (pw1) registered through 用户注册, started.
    Private Shared Function Registered() As String
        Dim dir = Fresh()
        Register("张三", "pw1", "pw1")
        Host.Start()
        Host.OpenProject(dir)
        Host.Start()
        ' Clearing here means each Messages assertion counts only the prompts raised by the test
        ' itself, not those from registration.
        Messages.Clear()
        Return dir
    End Function

    ''' <summary>
    ''' Writes the values in order into TextBox1, TextBox2 and so on, then clicks Button1. With no
    ''' values, as in the first recovery call, only Button1 is clicked, so the form's empty-input
    ''' check fires.
    ''' </summary>
    Private Shared Sub Fill(form As String, ParamArray v() As String)
        OO_00oOO.Forms(form).Open(Integer.MaxValue, Integer.MaxValue)
        For i = 0 To v.Length - 1 : Ctl(form, "TextBox" & (i + 1)).Text = v(i) : Next
        Click(form, "Button1")
    End Sub

    <Fact> Public Sub UserInfoShowsNameAndCloses()
        Run(Sub()
                Registered()
                OO_00oOO.Forms("用户信息").Open(Integer.MaxValue, Integer.MaxValue)
                Assert.Equal("张三", Ctl("用户信息", "TextBox1").Text)
                Click("用户信息", "Button1")
                Assert.False(OO_00oOO.Forms("用户信息").Opened)
            End Sub)
    End Sub

    <Fact> Public Sub PasswordChangeChecksOldAndConfirmationAndStoresNew()
        Run(Sub()
                Dim dir = Registered()
                ' Wrong old password, then mismatched confirmation, then a valid change: only the
                ' third closes the form and yields the success message.
                Fill("修改密码", "bad", "pw2", "pw2")
                Fill("修改密码", "pw1", "pw2", "pw3")
                Fill("修改密码", "pw1", "pw2", "pw2")
                Assert.False(OO_00oOO.Forms("修改密码").Opened)
                ' The row is read back from lawyer.db and decrypted with Key as both arguments,
                ' proving pw2 was stored.
                Dim pwd = CStr(Query(Path.Combine(dir, "lawyer.db"), "select 密码 from 用户"))
                Assert.Equal("pw2", O0__0_O0.DecryptText(pwd, Key, Key))
                ' Changing again from pw2 shows the new password is now the one checked, giving
                ' the second success message.
                Fill("修改密码", "pw2", "pw3", "pw3")
                Assert.Equal({"原密码错误,请重新输入!", "两次输入的密码不一样,请重新输入!", "修改密码成功!", "修改密码成功!"}, Messages)
                OO_00oOO.Forms("修改密码").Open(Integer.MaxValue, Integer.MaxValue)
                Click("修改密码", "Button2")
                Assert.True(OO_00oOO.Forms("找回密码").Opened)
                Click("修改密码", "Button3")
                Assert.False(OO_00oOO.Forms("修改密码").Opened)
            End Sub)
    End Sub

    <Fact> Public Sub RecoveryChecksInputAndMailsPasswordOnlyOnMatch()
        Run(Sub()
                Dim dir = Registered(), mail = Path.Combine(dir, "mail")
                Directory.CreateDirectory(mail)
                ' Empty input, then email only, then the wrong firm each raise one prompt and must
                ' write nothing to the mail directory.
                Fill("找回密码")
                Fill("找回密码", "zhang@example.com")
                Fill("找回密码", "zhang@example.com", "别的律所")
                Assert.Empty(Directory.GetFiles(mail))
                Fill("找回密码", "zhang@example.com", "明理律所")
                Assert.Equal({"请输入注册邮箱!", "请输入注册律所!", "验证信息不正确,请重新输入!", "验证成功,找回密码邮件已经发送,请注意查收!"}, Messages)
                Dim eml = File.ReadAllText(Directory.GetFiles(mail).Single())
                Assert.Contains("To: zhang@example.com", eml)
                ' The body follows the first blank line and is Base64 of UTF-8 text, so it is
                ' decoded before searching for the password.
                Dim body = eml.Substring(eml.IndexOf(vbCrLf & vbCrLf)).Trim()
                Assert.Contains("您的密码是pw1,", Text.Encoding.UTF8.GetString(Convert.FromBase64String(body)))
            End Sub)
    End Sub

    <Fact> Public Sub SoftwareRegistrationShowsIdsAndRefusesWrongCode()
        Run(Sub()
                Registered()
                ' A code is stored under "Register1" plus the computer id so the form shows it,
                ' and a wrong code must leave it unchanged.
                ProjectConfig.SaveConfigValue("Register1" & OO_00oOO.ComputerId, "old")
                OO_00oOO.Forms("软件注册").Open(Integer.MaxValue, Integer.MaxValue)
                Assert.Equal(OO_00oOO.ComputerId, Ctl("软件注册", "TextBox1").Text)
                Assert.Equal("old", Ctl("软件注册", "TextBox2").Text)
                Fill("软件注册", OO_00oOO.ComputerId, "wrong")
                Assert.Equal({"注册码不正确,请重新输入!"}, Messages)
                Assert.Equal("old", ProjectConfig.GetConfigValue("Register1" & OO_00oOO.ComputerId, ""))
            End Sub)
    End Sub

    <Fact> Public Sub AboutWhileUnregisteredKeepsTitleAndOpensRegistration()
        Run(Sub()
                Registered()
                OO_00oOO.Forms("关于").Open(Integer.MaxValue, Integer.MaxValue)
                ' While unregistered the title stays plain and Button1 stays enabled.
                Assert.Equal("关于", OO_00oOO.Forms("关于").Text)
                Assert.True(Ctl("关于", "Button1").Enabled)
                Click("关于", "Button1")
                Assert.True(OO_00oOO.Forms("软件注册").Opened)
            End Sub)
    End Sub
End Class
