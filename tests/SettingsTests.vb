Imports System.Text.RegularExpressions

' System settings, registration, e-mail and SMS: admin.aspx, agent.aspx, mail.aspx, msms.aspx, with the
' local SMTP server and the SMS platform stand-in (state in App_Data/sms-platforms.txt).
<Collection("site")>
Public Class SettingsTests
    ''' <summary>
    ''' The one fixture that every class in the "site" collection shares, so settings changed here
    ''' stay changed for later tests unless a test puts them back.
    ''' </summary>
    Private ReadOnly site As SiteFixture

    Public Sub New(site As SiteFixture)
        Me.site = site
    End Sub

    Private Function Setting(key As String) As String
        ' Reads the value from the database rather than from the page; Convert.ToString gives an
        ' empty string instead of failing when the keyword has no row.
        Return Convert.ToString(site.Sql("select val from setting where keyword = @p0", key))
    End Function

    ' What the form would post for a field (Nothing for an unchecked box).
    Private Shared Function Field(b As Browser, name As String) As String
        ' Takes the first field of that name; FormFields leaves out unchecked boxes and radios, so
        ' the result is Nothing for them, and also for a name the form lacks.
        Return b.FormFields().Where(Function(f) f.Key = name).Select(Function(f) f.Value).FirstOrDefault()
    End Function

    ' Back to a fresh site's SMS state: the rows are written, and a rename in editorg.aspx (which
    ' reloads the settings) brings them into the cache.
    Private Sub FreshSms(a As Browser)
        ' The iif writes 'False' to enSms and empties smsUserID and smsPwd in one statement; a
        ' direct write alone does not reach the site's cached settings, hence the rename that
        ' follows.
        site.Sql("update setting set val = iif(keyword = 'enSms', 'False', '') where keyword in ('enSms', 'smsUserID', 'smsPwd')")
        ' Renames admin to its own name, which changes nothing in the data but makes editorg.aspx
        ' reload the settings.
        a.GetPage("editorg.aspx?action=rename&IsUnit=false&itemid=" & site.Sql("select ID from users where name = 'admin'") & "&newname=admin")
    End Sub

    Private Function StateLines() As String()
        ' Each line of the state file is a record of tab-separated fields; Balance and the send
        ' test read those fields by position.
        Return File.ReadAllLines(Path.Combine(site.SiteDir, "App_Data/sms-platforms.txt"))
    End Function

    Private Function Balance(plat As String) As Long
        ' Takes the first "account" record whose second field is the platform and whose third is
        ' "test" plus the platform, and returns its fifth field. For example, the fields account,
        ' B, testB, x, 120 give 120.
        Return CLng(StateLines().Select(Function(l) l.Split(ControlChars.Tab)).First(Function(f) f(0) = "account" AndAlso f(1) = plat AndAlso f(2) = "test" & plat)(4))
    End Function

    Private Shared Sub SaveSms(b As Browser, plat As String, pass As String, ParamArray more() As String)
        ' Reloading the page gives PostBack the current form, and Uncheck then leaves only cbEnSms
        ' and the boxes named in more checked.
        b.GetPage("admin.aspx")
        Uncheck(b)
        ' The account name is always "test" plus the platform, which matches the records Balance
        ' reads. Extra pairs such as "cbFinish", "on" come after the fixed ones.
        b.PostBack("", "", New String() {"btnSmsSet", "x", "cbEnSms", "on", "dplSmsType", plat, "tbUserID", "test" & plat, "tbPass", pass}.Concat(more).ToArray())
    End Sub

    ' Only the flag is saved when SMS is switched off.
    Private Shared Sub SmsOff(b As Browser)
        b.GetPage("admin.aspx")
        Uncheck(b)
        ' With every box cleared and none posted, cbEnSms is absent, and only the enable flag
        ' changes to off.
        b.PostBack("", "", "btnSmsSet", "x")
    End Sub

    Private Sub SaveMail(b As Browser, from As String, ParamArray more() As String)
        b.GetPage("admin.aspx")
        ' There is no Uncheck here, so boxes already checked on the page stay checked. Port + 2 is
        ' where the SMTP server listens; the mails it receives are the ones site.Mails reads.
        b.PostBack("", "", New String() {"btnSaveMailSetting", "x", "tbFromEamil", from, "tbDisplayName", "办公室",
                                         "tbSmtpHost", "127.0.0.1", "tbSmtpPort", CStr(site.Port + 2)}.Concat(more).ToArray())
    End Sub

    <Fact>
    Public Sub GeneralSettingsAreSavedTogetherAndShownAgain()
        ' The Uniq suffix makes this run's values differ from anything already saved, so a stale
        ' setting cannot satisfy the asserts.
        Dim a As Browser = site.SignedIn("admin", "admin"), u As String = Uniq()
        a.GetPage("admin.aspx")
        ' Keeps every field except the "__" page-state ones as flat name/value pairs, so the
        ' Finally block can repost the original settings together with the new page's own state.
        Dim orig() As String = a.FormFields().Where(Function(f) Not f.Key.StartsWith("__")).SelectMany(Function(f) {f.Key, f.Value}).ToArray()
        Try
            ' Each PostBack posts the form of the page the last response showed, so earlier values
            ' carry over unless a pair replaces them.
            a.PostBack("", "", "btnSet", "x", "tbname", " ")
            Assert.Equal("必须输入公司简称!", Alerts(a))
            a.PostBack("", "", "btnSet", "x", "tbname", "简称" & u, "tbInitpass", "")
            Assert.Equal("初始密码不能为空!", Alerts(a))
            ' An empty task type rolls back the names written before it.
            a.PostBack("", "", "btnSet", "x", "tbInitpass", "pw" & u, "tbFullname", "全称" & u, "tbTaskType", " ; ")
            Assert.Equal("保存失败!原因是：\n必须至少填写一个任务类型！", Alerts(a))
            ' Reads the database to show that the full name posted with the failing task type was
            ' not saved.
            Assert.NotEqual("全称" & u, Setting("comFullName"))

            ' Clears the boxes so that cbSameGrade1, cbEnReMark and cbEnDelReply$0 are sent
            ' unchecked and read back as Nothing.
            Uncheck(a)
            ' The second link's URL "no url" is dropped. The third pair then moves into slot 2
            ' when shown, and the task types " 会议;出差'; " come back trimmed, without the quote and
            ' without the empty entry.
            a.PostBack("", "", "btnSet", "x", "tbname", "简称" & u, "tbFullname", "全称" & u, "tbSysName", "系统" & u, "tbInitpass", "pw" & u,
                       "dplAssignMode", "3", "dplBrowseMode", "1", "cbSameGrade2", "on", "dplLoginMode", "selectName", "cbEnDelReply$1", "2",
                       "tbTaskType", " 会议;出差'; ", "tbInfoType", "通知", "tbUrl1", "http://a.example/", "tbTxt1", "甲站",
                       "tbUrl2", "no url", "tbTxt2", "乙站", "tbUrl3", "http://c.example/x", "tbTxt3", "丙站")
            Assert.Equal("保存成功！", Alerts(a))
            ' Links are saved as url|text pairs joined by ';', and only the pairs with a usable
            ' URL are kept.
            Assert.Equal("http://a.example/|甲站;http://c.example/x|丙站", Setting("links"))
            a.GetPage("admin.aspx")
            Dim shown = {"tbname", "tbFullname", "tbSysName", "tbInitpass", "dplAssignMode", "cbSameGrade1", "dplBrowseMode", "cbSameGrade2",
                         "dplLoginMode", "cbEnReMark", "cbEnDelReply$0", "cbEnDelReply$1", "tbTaskType", "tbInfoType", "tbUrl2", "tbTxt2", "tbUrl3"}
            ' Compared in the order of shown. cbEnDelReply$1 reads back as "2" because that value
            ' was posted and is shown checked.
            Assert.Equal({"简称" & u, "全称" & u, "系统" & u, "pw" & u, "3", Nothing, "1", "on", "selectName", Nothing, Nothing, "2",
                          "会议;出差", "通知", "http://c.example/x", "丙站", ""}, shown.Select(Function(n) Field(a, n)).ToArray())
        Finally
            ' Restores the settings even when an assert failed: it loads a fresh form and clears
            ' the boxes so that orig, which holds only the boxes checked at the start, decides
            ' again which boxes are checked.
            a.GetPage("admin.aspx")
            Uncheck(a)
            a.PostBack("", "", orig.Concat({"btnSet", "x"}).ToArray())
        End Try
        ' Reached only when the body passed; it checks that the restore was accepted.
        Assert.Equal("保存成功！", Alerts(a))
    End Sub

    <Fact>
    Public Sub RegistrationPanelShowsTheMachineCodeAndRefusesAWrongCode()
        Dim a As Browser = site.SignedIn("admin", "admin")
        a.GetPage("admin.aspx")
        ' Five groups of four uppercase hexadecimal digits joined by hyphens, such as
        ' 0A1B-2C3D-4E5F-6071-8293.
        Assert.Matches("^[0-9A-F]{4}(-[0-9A-F]{4}){4}$", Field(a, "tbMcode"))
        Assert.DoesNotContain("本软件已注册。", a.Html)
        a.PostBack("", "", "btnReg", "x", "tbRegcode", Convert.ToBase64String(New Byte(127) {}))
        Assert.Equal("注册码不正确!\n注册方法详见：http://vendor.example", Alerts(a))
        Assert.Equal("", Setting("regCode"))
    End Sub

    <Fact>
    Public Sub MailSettingsAreCheckedSavedAndATestMailReachesTheSmtpServer()
        ' A unique sender address lets the X-RcptTo check match only the test mail from this run.
        Dim a As Browser = site.SignedIn("admin", "admin"), from As String = "oa" & Uniq() & "@example.com"
        ' An address without a dotted domain must be refused before anything is saved.
        SaveMail(a, "oa@example")
        Assert.Equal("设置错误：发件邮箱地址输入无效！", Alerts(a))
        ' The second tbSmtpPort pair replaces the one SaveMail set, because PostBack removes
        ' earlier fields of the same name before it adds each pair.
        SaveMail(a, from, "tbSmtpPort", "25x")
        Assert.Equal("设置错误：SMTP端口号输入无效！", Alerts(a))
        SaveMail(a, from, "cbNeedAuth", "on", "tbUserName", "")
        ' This refusal is written into the page rather than raised as an alert, so the HTML is
        ' searched.
        Assert.Contains("邮件发送信息设置无效！", a.Html)
        SaveMail(a, from, "mailFinishNotify", "on")
        Assert.Equal("邮件设置已保存！", Alerts(a))
        ' A fresh GET shows the stored values, not the values that were just posted.
        a.GetPage("admin.aspx")
        Assert.Equal({from, CStr(site.Port + 2), "on"}, {Field(a, "tbFromEamil"), Field(a, "tbSmtpPort"), Field(a, "mailFinishNotify")})
        a.PostBack("", "", "smtpTest", "x")
        Assert.Equal("邮件发送测试成功！", Alerts(a))
        ' The SMTP server records each recipient in an X-RcptTo header, so this shows that the
        ' test mail went to the sender address.
        Assert.Contains(site.Mails(), Function(m) m.Contains("X-RcptTo: " & from))
    End Sub

    <Fact>
    Public Sub MailPageSendsToTypedAndPickedAddresses()
        Dim a As Browser = site.SignedIn("admin", "admin"), u As String = Uniq()
        Dim mine As String = "a" & u & "@example.com", contact As String = "c" & u & "@example.com"
        SaveMail(a, "oa@example.com")
        ' The contact belongs to admin and is not public, so it should appear only among admin's
        ' own picked addresses.
        site.Sql("insert into contact (name, email, UserID, pub) values (@p0, @p1, (select ID from users where name = 'admin'), 0)", "联系人" & u, contact)
        ' Sets admin's own mail to mine, so mail.aspx offers it as an address to pick.
        a.Personal("", mine)
        Try
            a.GetPage("mail.aspx")
            Assert.Contains("value=""" & mine & """", a.Html)
            Assert.Contains("value=""" & contact & """", a.Html)
            ' Addresses are separated by a comma, a semicolon and a space. Three of them are valid
            ' and "bad" is the only one refused.
            a.PostBack("", "", "btnSend", "发送", "addrs", "t" & u & "@example.com, " & mine & ";" & contact & " bad", "content", "<p>正文</p>")
            Assert.Contains("邮件已成功发送给 3 个收件人！<br />以下地址无效，未发送：bad", a.Html)
            ' Finds the mail by the typed address and then checks that the other two recipients
            ' are in that same mail.
            Dim mail As String = site.Mails().First(Function(m) m.Contains("t" & u & "@example.com"))
            Assert.All({mine, contact}, Sub(addr) Assert.Contains(addr, mail))
        Finally
            ' Clears admin's own mail again so other tests see no stored address.
            a.Personal("", "")
        End Try
    End Sub

    <Fact>
    Public Sub AgentShowsEachPlatformsAccountFromTheStandIn()
        Dim a As Browser = site.SignedIn("admin", "admin")
        ' Platform A shows its balance in yuan, the stored number divided by 10000; for example,
        ' 123400 shows as 12.34. Platforms B and C show the stored count as it is.
        Assert.Contains("<li>账户余额：" & CStr(Balance("A") / 10000.0R) & "元</li>", a.GetPage("agent.aspx?plat=A&uid=testA&pwd=passA"))
        Assert.Contains("<li>剩余短信条数：" & Balance("B") & "</li>", a.GetPage("agent.aspx?plat=B&uid=testB&pwd=passB"))
        Assert.Contains("<li>短信余额：" & Balance("C") & "条</li>", a.GetPage("agent.aspx?plat=C&uid=testC&pwd=passC"))
        Assert.Contains("查询账户信息失败：用户名或密码错误", a.GetPage("agent.aspx?plat=A&uid=testA&pwd=passB"))
        Assert.Contains("账户状态：用户名或密码错误", a.GetPage("agent.aspx?plat=B&uid=testB&pwd=passA"))
        ' For platform C the refusal is the whole response body.
        Assert.Equal("用户名或密码错误！", a.GetPage("agent.aspx?plat=C&uid=testC&pwd=passA"))
        Assert.Contains("请使用短信服务商提供的客户端软件查询账户信息！", a.GetPage("agent.aspx?plat=Z"))
        ' An unknown platform gets an error as the whole body, while Z gets a page telling the
        ' user to query the account elsewhere.
        Assert.Equal("错误：无效的短信平台！", a.GetPage("agent.aspx?plat=X"))
    End Sub

    <Fact>
    Public Sub SmsPageSaysWhyItCannotSendAndSmsSettingsAreSaved()
        Dim a As Browser = site.SignedIn("admin", "admin")
        ' Starts from SMS switched off with no account, whatever earlier tests saved.
        FreshSms(a)
        Try
            Assert.Contains("管理员禁止了短信功能！", a.GetPage("msms.aspx"))
            Assert.DoesNotContain("name=""btnSend""", a.Html)
            SaveSms(a, "C", "")
            Assert.Equal("必须输入账户名和密码！", Alerts(a))
            ' After the refused save no account is stored, so msms.aspx gives this reason instead
            ' of "disabled".
            Assert.Contains("由于未设置短信账号，暂不能发送短信！", a.GetPage("msms.aspx"))
            SaveSms(a, "C", "passC", "cbFinish", "on")
            Assert.Equal("短信设置已保存！", Alerts(a))
            a.GetPage("admin.aspx")
            Dim shown = {"cbEnSms", "dplSmsType", "tbUserID", "tbPass", "cbTaskNotify", "cbFinish", "cbEdit"}
            Assert.Equal({"on", "C", "testC", "passC", Nothing, "on", Nothing}, shown.Select(Function(n) Field(a, n)).ToArray())
            Assert.Contains("name=""btnSend""", a.GetPage("msms.aspx"))
            site.Sql("update users set allowSendSms = 0 where name = 'admin'")
            ' A new sign-in is used to check that msms.aspx now reports the missing send
            ' permission.
            Assert.Contains("您没有发送短信的权限！", site.SignedIn("admin", "admin").GetPage("msms.aspx"))
        Finally
            site.Sql("update users set allowSendSms = 1 where name = 'admin'")
            ' SmsOff saves only the flag, so the account name stays testC, as checked below.
            SmsOff(a)
        End Try
        Assert.Equal({"False", "testC"}, {Setting("enSms"), Setting("smsUserID")})
    End Sub

    <Fact>
    Public Sub MsmsSendsThroughEachPlatformAndTheBalanceDrops()
        Dim a As Browser = site.SignedIn("admin", "admin"), u As String = Uniq()
        ' A random 11-digit number starting with 136, so each run's message record carries its own
        ' number.
        Dim mine As String = "136" & (New Random).Next(10000000, 99999999)
        site.Sql("insert into contact (name, tel, UserID, pub) values (@p0, '13700000001', (select ID from users where name = 'admin'), 0)", "联系人" & u)
        a.Personal(mine, "")
        Try
            For Each p As String In {"A", "B", "C"}
                ' Saving the settings switches the active platform before each send.
                SaveSms(a, p, "pass" & p)
                Dim before As Long = Balance(p)
                a.GetPage("msms.aspx")
                Assert.Contains("value=""" & mine & """", a.Html)
                Assert.Contains("value=""13700000001""", a.Html)
                ' "123" is the only number refused; the other two are submitted together.
                a.PostBack("", "", "btnSend", "发送", "nums", "13700000001," & mine & " 123", "smsBody", "短信" & p & u)
                Assert.Contains("短信已成功提交，共 2 个号码！<br />以下号码无效，未发送：123", a.Html)
                ' The last record of the state file must be this message, tagged with the platform
                ' and its account.
                Assert.Equal(String.Join(vbTab, {"message", p, "test" & p}), String.Join(vbTab, StateLines().Last().Split(ControlChars.Tab).Take(3)))
                Assert.EndsWith(vbTab & "13700000001," & mine & vbTab & "短信" & p & u, StateLines().Last())
                ' Two numbers are charged. A charges 1000 stored units per number, which is 0.1
                ' yuan at its 10000 per yuan, and B and C charge 1, so the balance falls by 2000
                ' for A and by 2 for the others.
                Assert.Equal(before - 2 * If(p = "A", 1000, 1), Balance(p))
            Next
            ' The log is written in code page 936, so it must be read with that encoding for the
            ' Chinese text to match.
            Dim log As String = File.ReadAllText(Path.Combine(site.SiteDir, "App_Data/smslog.csv"), Text.Encoding.GetEncoding(936))
            ' A log row is quoted CSV holding the platform, the numbers separated by spaces, the
            ' body and the result.
            Assert.Contains("""C"",""13700000001 " & mine & """,""短信C" & u & """,""成功""", log)
            ' A wrong password gets the platform's refusal.
            SaveSms(a, "A", "passB")
            a.GetPage("msms.aspx")
            a.PostBack("", "", "btnSend", "发送", "nums", "13700000001", "smsBody", "短信")
            Assert.Contains("短信发送失败：用户名或密码错误", a.Html)
        Finally
            SmsOff(a)
            a.Personal("", "")
        End Try
    End Sub

    <Fact>
    Public Sub SmsLogIsDownloadedAndDeleted()
        Dim a As Browser = site.SignedIn("admin", "admin"), u As String = Uniq()
        Try
            SaveSms(a, "B", "passB")
            a.GetPage("msms.aspx")
            a.PostBack("", "", "btnSend", "发送", "nums", "13700000002", "smsBody", "log" & u)
        Finally
            ' Switching SMS off leaves the log in place, which the download below relies on.
            SmsOff(a)
        End Try
        a.PostBack("", "", "btnDownloadLog", "x")
        ' The download comes back as the response body, so the CSV row is found in Html.
        Assert.Contains("""13700000002"",""log" & u & """", a.Html)
        a.GetPage("admin.aspx")
        a.PostBack("", "", "btnDelLog", "x")
        Assert.DoesNotContain("btnDownloadLog", a.Html)
        a.GetPage("admin.aspx")
        ' PostBack adds btnDownloadLog even though the page no longer shows it, so the server's
        ' branch for an empty log runs.
        a.PostBack("", "", "btnDownloadLog", "x")
        Assert.Equal("暂时没有短信发送日志！", Alerts(a))
    End Sub

End Class
