' Users, security and settings, run behind the expiry check.
Public Class UsersTests
    ' A new user of security level 2 with password "pw", logged on.
    Private Shared Function NewBrowser(ByRef name As String, ByRef id As Integer) As Browser
        ' The name and id go back through ByRef so each test can assert on them and act on the
        ' same user row.
        name = Db.Unique("us")
        id = Db.NewUser(name, "pw")
        Dim b As New Browser
        b.Logon(name, "pw")
        Return b
    End Function

    ''' <summary>
    ''' LockedOut is always posted as false, so no test here changes it through this helper; the
    ''' other values are sent as the strings the form would submit.
    ''' </summary>
    Private Shared Function SaveUser(b As Browser, id As Integer, name As String, action As String, level As String, client As String,
                                     contact As String, disabled As String, reset As String) As Reply
        Return b.Page("SaveUserFrm.aspx", "UserID", CStr(id), "UserName", name, "ActionType", action, "SecurityLevel", level,
                      "ClientID", client, "ClientCOntactID", contact, "Disabled", disabled, "LockedOut", "false", "ResetPassword", reset)
    End Function

    <Fact> Public Sub CheckLogonFailsOnceThePasswordChangesAndShellPagesRender()
        Dim name As String = Nothing, id As Integer
        Dim b = NewBrowser(name, id)
        ' The three 200 replies show the session works before the stored password changes.
        Assert.Equal(200, b.Page("MainFrm.aspx").Status)
        Assert.Equal(200, b.Page("Blank.aspx").Status)
        Assert.Equal(200, b.Page("SpliterBar.aspx").Status)
        ' Changing the stored hash directly, without logging out, is enough to send the next shell
        ' page request to /SystemLogon.aspx, so each request must compare the session's password
        ' with the row.
        Db.Exec("UPDATE dbo.users SET password = @p WHERE userid = @i", "p", Db.Md5("other"), "i", id)
        Assert.Equal("/SystemLogon.aspx", b.Page("MainFrm.aspx").Location)
    End Sub

    <Fact> Public Sub ChangePasswordAsDialogStoresTheNewPasswordAndCloses()
        Dim name As String = Nothing, id As Integer
        Dim b = NewBrowser(name, id)
        Dim r = b.Page("SystemChangePassword.aspx?isDialog=True")
        Assert.Contains("<span id=""UsernameLbl"">" & name & "</span>", r.Body)
        Assert.Contains("value='  Close  '", r.Body)
        ' A wrong old password must leave the stored hash as the Md5 of "pw", which the next
        ' assert checks.
        r = b.Page("SystemChangePassword.aspx?isDialog=True", "OldPasswordEdit", "bad", "NewPasswordEdit", "new", "VerifyPasswordEdit", "new")
        Assert.Contains("Old Passsword is invalid", r.Body)
        Assert.Equal(Db.Md5("pw"), Db.Scalar("SELECT password FROM dbo.users WHERE userid = @i", "i", id))
        r = b.Page("SystemChangePassword.aspx?isDialog=True", "OldPasswordEdit", "pw", "NewPasswordEdit", "new", "VerifyPasswordEdit", "new")
        ' In dialog mode a successful change replies with a script that closes the window, and the
        ' current session stays valid, unlike the direct update in the test above.
        Assert.Contains("<script>window.close();</script>", r.Body)
        Assert.Equal(200, b.Page("MainFrm.aspx").Status)
        ' A good logon redirects to /MainFrm.aspx, while a rejected one answers 200, so the old
        ' password "pw" now fails.
        Assert.Equal("/MainFrm.aspx", New Browser().Logon(name, "new").Location)
        Assert.Equal(200, New Browser().Logon(name, "pw").Status)
    End Sub

    <Fact> Public Sub RecordLockIsHeldByOneLiveSessionPerFormName()
        Dim name As String = Nothing, id As Integer
        Dim b = NewBrowser(name, id)
        Dim a = Browser.Admin()
        Dim form = Db.Unique("Frm")
        ' The first check by b takes the lock on (form, 7) and reports no holder, echoing the form
        ' name and the EXECUTED flag.
        Dim r = b.Page("SystemCheckRecordLock.aspx?IDName=" & form & "&IDValue=7")
        Assert.Equal("", r.Field("RecordLockedBy"))
        Assert.Equal(form, r.Field("FrmName"))
        Assert.Equal("EXECUTED", r.Field("Flag"))
        Assert.Equal(name, a.Page("SystemCheckRecordLock.aspx?IDName=" & form & "&IDValue=7").Field("RecordLockedBy"))
        ' Admin asking for 8 finds it free; b then asking for 9 must release b's hold on 7, which
        ' is why admin next finds 7 free.
        Assert.Equal("", a.Page("SystemCheckRecordLock.aspx?IDName=" & form & "&IDValue=8").Field("RecordLockedBy"))
        Assert.Equal("", b.Page("SystemCheckRecordLock.aspx?IDName=" & form & "&IDValue=9").Field("RecordLockedBy"))
        Assert.Equal("", a.Page("SystemCheckRecordLock.aspx?IDName=" & form & "&IDValue=7").Field("RecordLockedBy"))
        ' Admin's check of 7 took the lock, so b now sees "admin": each session holds at most one
        ' record per form name.
        Assert.Equal("admin", b.Page("SystemCheckRecordLock.aspx?IDName=" & form & "&IDValue=7").Field("RecordLockedBy"))
        ' pg_terminate_backend ends the PostgreSQL backend whose spid the lock row records.
        Db.Exec("SELECT pg_terminate_backend(spid) FROM dbo.recordlock WHERE idname = @f AND idvalue = 7", "f", form)
        ' The pause gives the server time to end that backend before the lock is checked again.
        Threading.Thread.Sleep(500)
        ' A fresh admin browser finds 7 free, so a lock only counts while its holder's database
        ' session is alive.
        Assert.Equal("", Browser.Admin().Page("SystemCheckRecordLock.aspx?IDName=" & form & "&IDValue=7").Field("RecordLockedBy"))
    End Sub

    <Fact> Public Sub GetNextIDGivesSuccessiveIDsPerName()
        Dim b = Browser.Admin()
        Dim n = Db.Unique("ID")
        Dim r = b.Page("GetNextID.aspx?IDName=" & n & "&ParentWin=Panel")
        ' A new IDName starts at 1 and increments per call, for example 1 then 2, and the
        ' ParentWin value is echoed back.
        Assert.Equal({n, "1", "Panel"}, {r.Field("IDNameRS"), r.Field("IDValueRS"), r.Field("ParentWinRS")})
        Assert.Equal("2", b.Page("GetNextID.aspx?IDName=" & n & "&ParentWin=Panel").Field("IDValueRS"))
        ' The UserID sequence must already be past every existing userid, or a new user could
        ' collide with a stored one.
        Dim u = CInt(b.Page("GetNextID.aspx?IDName=UserID&ParentWin=Panel").Field("IDValueRS"))
        Assert.True(u > CInt(Db.Scalar("SELECT max(userid) FROM dbo.users")))
    End Sub

    <Fact> Public Sub ApplicationSettingShowsAndStoresSmtp()
        Dim b = Browser.Admin()
        Dim server = Db.Unique("smtp")
        ' The update has no WHERE clause, so every smtpsetting row gets these values and Rows(0)
        ' below is correct whichever row comes first.
        Db.Exec("UPDATE dbo.smtpsetting SET smtpserver = @s, smtpemailaddress = 'a@b.c'", "s", server)
        Dim r = b.Page("DlgApplicationSetting.aspx")
        Assert.Matches("id=""SMTPServerEdit""[^>]*value=""" & server & """", r.Body)
        Assert.Matches("value=""a@b.c""", r.Body)
        r = b.Page("DlgApplicationSetting.aspx", "SMTPServerEdit", "mail." & server, "FromEmailAddressEdit", "x@y.z")
        ' Posting the two fields saves them and replies with a body that refocuses the opener and
        ' closes the dialog.
        Assert.Contains("<body OnLoad=""opener.focus();window.close();"">", r.Body)
        Dim row = Db.Rows("SELECT smtpserver, smtpemailaddress FROM dbo.smtpsetting").Rows(0)
        Assert.Equal({"mail." & server, "x@y.z"}, {CStr(row(0)), CStr(row(1))})
    End Sub

    <Fact> Public Sub UserFormListsOptionsAndAdminPanelBySecurityLevel()
        ' The contact id is offset from the client id so the two numbers can be told apart in the
        ' rendered list.
        Dim c = Db.NextId("ClientID"), k = c + 100000, cn = Db.Unique("Cl")
        Db.Exec("INSERT INTO dbo.client (clientid, clientname) VALUES (@c, @n)", "c", c, "n", cn)
        Db.Exec("INSERT INTO dbo.clientcontact (clientcontactid, clientid, firstname, lastname) VALUES (@k, @c, 'Jane', 'Doe')", "k", k, "c", c)
        Dim r = Browser.Admin().Page("FrmUser.aspx")
        Assert.Contains("<option value=1>Administrator", r.Body)
        Assert.Contains("<option value=" & c & ">" & cn, r.Body)
        ' Contacts are rendered as clientid|contactid|First Last, so the page can filter contacts
        ' by the chosen client.
        Assert.Contains(c & "|" & k & "|Jane Doe", r.Body)
        Assert.Contains("onclick=""Save();""", r.Body)
        ' Admin gets the Save handler and SecurityLevel 1.
        Assert.Contains("var SecurityLevel = 1;", r.Body)
        Dim name As String = Nothing, id As Integer
        r = NewBrowser(name, id).Page("FrmUser.aspx")
        Assert.Contains("name=""SaveBtn""", r.Body)
        ' A level 2 user still gets the button, but no onclick appears anywhere on the page.
        Assert.DoesNotContain("onclick", r.Body)
        Assert.Contains("var SecurityLevel = 2;", r.Body)
    End Sub

    <Fact> Public Sub ProcessUserWritesTheScriptThatFillsTheUserForm()
        Dim b = Browser.Admin()
        ' The quote and the less-than sign test escaping: the reply must turn ' into \' and < into
        ' \x3C inside the JavaScript string.
        Dim name = Db.Unique("O'N<")
        Dim id = Db.NewUser(name, "pw")
        Dim r = b.Page("processUser.aspx?UserID=" & id)
        Assert.Contains("Panel.UserFrm.RSPrimaryID.value = " & id & ";", r.Body)
        Assert.Contains("Panel.UserFrm.UserNameEdit.value = '" & name.Replace("'", "\'").Replace("<", "\x3C") & "';", r.Body)
        Assert.Contains("Panel.SetValue(Panel.UserFrm.SecurityLevelCmb, 2);", r.Body)
        ' A new user with no client or contact is shown as -2 and -1, the same sentinel values
        ' SaveUser posts for none.
        Assert.Contains("Panel.SetValue(Panel.UserFrm.ClientNameCmb, -2);", r.Body)
        Assert.Contains("Panel.SetValue(Panel.UserFrm.ClientContactCmb, -1);", r.Body)
        Assert.Contains("Panel.UserFrm.DisabledChkBox.checked = false;", r.Body)
        Assert.Contains("Panel.UserFrm.SessionTimeout.value = 20;", r.Body)
        ' Setting real client and contact ids and the locked-out flag checks that stored values
        ' replace the sentinels.
        Db.Exec("UPDATE dbo.users SET clientid = 5, clientcontactid = 6, lockedout = true WHERE userid = @i", "i", id)
        r = b.Page("processUser.aspx?UserID=" & id)
        Assert.Contains("Panel.SetValue(Panel.UserFrm.ClientNameCmb, 5);", r.Body)
        Assert.Contains("Panel.SetValue(Panel.UserFrm.ClientContactCmb, 6);", r.Body)
        Assert.Contains("Panel.UserFrm.LockedOutChkBox.checked = true;", r.Body)
    End Sub

    <Fact> Public Sub SaveUserInsertsAndUpdates()
        Dim b = Browser.Admin()
        Dim name = Db.Unique("nu")
        Dim id = Db.NextId("UserID")
        Dim r = SaveUser(b, id, name, "Insert", "2", "-2", "-1", "false", "false")
        Assert.Equal({"EXECUTED", "", "Insert"}, {r.Field("Flag"), r.Field("RecordLockedBy"), r.Field("ActionType")})
        ' An inserted user gets an empty password and a forced reset, so logging on with ""
        ' redirects to the change password page.
        Assert.Equal("/SystemChangePassword.aspx?isDialog=false", New Browser().Logon(name, "").Location)
        ' Inserting also creates 4 nodelevel rows for the user.
        Assert.Equal(4L, Db.Scalar("SELECT count(*) FROM dbo.nodelevel WHERE userid = @i", "i", id))
        ' The password and reset flag are set by hand so the next update can be shown to keep the
        ' hash untouched.
        Db.Exec("UPDATE dbo.users SET password = @p, resetpassword = false WHERE userid = @i", "p", Db.Md5("pw"), "i", id)
        SaveUser(b, id, name, "Update", "1", "5", "6", "true", "false")
        Dim row = Db.Rows("SELECT securitylevel, clientid, clientcontactid, disabled, password FROM dbo.users WHERE userid = @i", "i", id).Rows(0)
        ' Level 1, client 5, contact 6 and disabled True are stored, and the password is still the
        ' Md5 of "pw".
        Assert.Equal({"1", "5", "6", "True", Db.Md5("pw")}, row.ItemArray.Select(Function(v) CStr(v)).ToArray())
        SaveUser(b, id, name, "Update", "2", "-2", "-1", "false", "true")
        row = Db.Rows("SELECT clientid, resetpassword, password FROM dbo.users WHERE userid = @i", "i", id).Rows(0)
        ' Posting client -2 stores NULL, and a reset sets the password to the Md5 of "" with the
        ' reset flag true.
        Assert.Equal({DBNull.Value, True, Db.Md5("")}, row.ItemArray)
    End Sub

    <Fact> Public Sub SaveUserRefusesATakenNameAndARecordLockedByAnother()
        Dim name As String = Nothing, id As Integer
        Dim other = NewBrowser(name, id)
        Dim b = Browser.Admin()
        Dim newId = Db.NextId("UserID")
        ' The name is sent in upper case, so the taken-name check ignores case; the reply's
        ' ActionType is "Exist" and no row is written.
        Dim r = SaveUser(b, newId, name.ToUpper(), "Insert", "2", "-2", "-1", "false", "false")
        Assert.Equal({"EXECUTED", "Exist"}, {r.Field("Flag"), r.Field("ActionType")})
        Assert.Equal(0L, Db.Scalar("SELECT count(*) FROM dbo.users WHERE userid = @i", "i", newId))
        ' The other session takes the lock on UserFrm for this id, so the admin's update must be
        ' refused.
        other.Page("SystemCheckRecordLock.aspx?IDName=UserFrm&IDValue=" & id)
        r = SaveUser(b, id, name, "Update", "1", "-2", "-1", "true", "false")
        ' The refusal names the lock holder and leaves the security level at 2.
        Assert.Equal({"EXECUTED", name}, {r.Field("Flag"), r.Field("RecordLockedBy")})
        Assert.Equal(2, Db.Scalar("SELECT securitylevel FROM dbo.users WHERE userid = @i", "i", id))
    End Sub

    <Fact> Public Sub UserOptionsShowAndStoreTreeLevelsAndDateFormat()
        Dim name As String = Nothing, id As Integer
        Dim b = NewBrowser(name, id)
        ' Level is set to the node id, so the third and fifth fields of each record start out
        ' equal.
        Db.Exec("INSERT INTO dbo.nodelevel (userid, nodeid, visible, level) SELECT @i, nodeid, true, nodeid FROM dbo.node", "i", id)
        Dim ids = Db.Rows("SELECT nodelevelid FROM dbo.nodelevel WHERE userid = @i ORDER BY nodeid", "i", id).Rows.Cast(Of DataRow).Select(Function(x) CStr(x(0))).ToArray()
        Dim r = b.Page("FrmUserOption.aspx")
        ' Records are joined by "::" and fields by "|": nodelevelid, userid, node, visible, level
        ' and label.
        Dim rs = String.Format("{0}|{4}|2|True|2|Version::{1}|{4}|3|True|3|Area::{2}|{4}|4|True|4|Request Type::{3}|{4}|5|True|5|Status", ids(0), ids(1), ids(2), ids(3), id)
        Assert.Contains("'" & rs & "'", r.Body)
        Assert.Contains("SetValue(document.UserOptionFrm.DateTimeFormatCmb, 'en-US');", r.Body)
        rs = String.Format("{1}|{2}|3|True|2|Area::{0}|{2}|2|False|3|Version", ids(0), ids(1), id)
        ' Only two records are posted, with their levels swapped and Version hidden; the others
        ' must stay as they were.
        r = b.Page("SaveUserOptionFrm.aspx", "UserOptionRS", rs, "DateFormatValue", "en-AU")
        Assert.Equal("EXECUTED", r.Field("Flag"))
        ' Saving updates the session's date format as well as the stored one.
        Assert.Equal("en-AU", b.Session("DateFormat"))
        r = b.Page("FrmUserOption.aspx")
        ' The reload comes back ordered by the saved level, so Area, now level 2, is listed before
        ' Version.
        Assert.Contains("'" & String.Format("{0}|{4}|3|True|2|Area::{1}|{4}|2|False|3|Version::{2}|{4}|4|True|4|Request Type::{3}|{4}|5|True|5|Status", ids(1), ids(0), ids(2), ids(3), id) & "'", r.Body)
        Assert.Contains("DateTimeFormatCmb, 'en-AU');", r.Body)
    End Sub
End Class
