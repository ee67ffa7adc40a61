' Logon, logout, the database version and the expiry check.
Public Class LogonTests
    <Fact> Public Sub GoodLogonStoresTheSessionAndGoesToMainFrm()
        Dim name = Db.Unique("lg")
        Dim id = Db.NewUser(name, "pw")
        Db.Exec("UPDATE dbo.users SET dateformat = 'en-AU' WHERE userid = @i", "i", id)
        Dim b As New Browser
        ' The name goes in upper-cased and the offset as "-570" rather than the default, so the
        ' asserts show that the name matches regardless of case and that the offset reaches the
        ' session unchanged.
        Dim r = b.Logon(name.ToUpper(), "pw", "-570")
        Assert.Equal(302, r.Status)
        Assert.Equal("/MainFrm.aspx", r.Location)
        ' Assert.Equal compares boxed values, so aUserID must come back as an Integer equal to id;
        ' level 2 is NewUser's default.
        Assert.Equal(id, b.Session("aUserID"))
        Assert.Equal(2, b.Session("aSecurityLevel"))
        Assert.Equal("en-AU", b.Session("DateFormat"))
        Assert.Equal("-570", b.Session("TimeOffSet"))
        ' 1L because the count comes back as a 64-bit integer; the one-minute window leaves out
        ' older session rows.
        Assert.Equal(1L, Db.Scalar("SELECT count(*) FROM dbo.session WHERE userid = @i AND logintime > now() - interval '1 minute'", "i", id))
    End Sub

    <Fact> Public Sub UserFlaggedForResetChangesThePasswordFirst()
        Dim name = Db.Unique("rs")
        Dim id = Db.NewUser(name, "old")
        Db.Exec("UPDATE dbo.users SET resetpassword = true WHERE userid = @i", "i", id)
        Dim b As New Browser
        ' A user flagged resetpassword is sent to the change page instead of MainFrm.
        Assert.Equal("/SystemChangePassword.aspx?isDialog=false", b.Logon(name, "old").Location)
        ' A wrong old password must keep the page, showing both the error and the reason the
        ' change is asked for.
        Dim r = b.Page("SystemChangePassword.aspx?isDialog=false", "OldPasswordEdit", "bad", "NewPasswordEdit", "new", "VerifyPasswordEdit", "new")
        Assert.Contains("Old Passsword is invalid", r.Body)
        Assert.Contains("You need to change your password", r.Body)
        r = b.Page("SystemChangePassword.aspx?isDialog=false", "OldPasswordEdit", "old", "NewPasswordEdit", "new", "VerifyPasswordEdit", "new")
        Assert.Equal("/MainFrm.aspx", r.Location)
        ' The stored hash must now be the MD5 of the new password, and the flag must be cleared.
        Dim row = Db.Rows("SELECT password, resetpassword FROM dbo.users WHERE userid = @i", "i", id).Rows(0)
        Assert.Equal(Db.Md5("new"), row("password"))
        Assert.False(CBool(row("resetpassword")))
        ' A fresh Browser shows that the new password works in a new session.
        Assert.Equal("/MainFrm.aspx", New Browser().Logon(name, "new").Location)
    End Sub

    <Fact> Public Sub RefusedLogonsStayOnThePageWithTheReason()
        Dim off = Db.Unique("ds"), locked = Db.Unique("lo")
        Db.Exec("UPDATE dbo.users SET disabled = true WHERE userid = @i", "i", Db.NewUser(off, "pw"))
        Db.Exec("UPDATE dbo.users SET lockedout = true WHERE userid = @i", "i", Db.NewUser(locked, "pw"))
        ' Each case is {user name, password, expected label text}; "nobody" & off matches no user,
        ' and it gets the same message as a wrong password.
        For Each c In {({"admin", "wrong", "Invalid user name or password."}), ({"nobody" & off, "pw", "Invalid user name or password."}),
                       ({off, "pw", "This user account has been disabled."}), ({locked, "pw", "This user account has been locked out."})}
            Dim b As New Browser
            Dim r = b.Logon(c(0), c(1))
            Assert.Equal(200, r.Status)
            ' The reason must sit in the LogonLbl span; the user name leads the message so a
            ' failing case can be told apart.
            Assert.True(r.Body.Contains("<span id=""LogonLbl"">" & c(2) & "</span>"), c(0) & r.Body)
            Assert.Contains("document.LoginFrm.PasswordEdit.focus();", r.Body)
            ' A refused logon leaves aUserID unset.
            Assert.Null(b.Session("aUserID"))
        Next
    End Sub

    <Fact> Public Sub OtherDatabaseVersionSendsTheLogonToSystemMsg()
        ' The function is replaced so it reports the version put in for {0}.
        Const fn = "CREATE OR REPLACE FUNCTION dbo.sa_DatabaseVersion(OUT DatabaseVersion double precision) LANGUAGE sql AS 'SELECT {0}::double precision'"
        Try
            For Each v In {"0.4", "0.6"}
                Db.Exec(String.Format(fn, v))
                Dim r = New Browser().Pipeline("SystemLogon.aspx")
                Assert.Equal(302, r.Status)
                ' 0.4 is below the client's 0.5 and asks for a database update; 0.6 is above it
                ' and asks for a client update.
                Assert.StartsWith("/SystemMsg.aspx?SystemMsg=Incorrect Database Version (" & v & ") for this Client Version (0.5) Please update your " &
                                  If(v = "0.4", "database.", "client."), r.Location)
            Next
        Finally
            ' Restored in Finally so a failing assert does not leave a mismatched version for
            ' later tests.
            Db.Exec(String.Format(fn, "0.5"))
        End Try
        Assert.Equal(200, New Browser().Pipeline("SystemLogon.aspx").Status)
    End Sub

    <Fact> Public Sub MainFrmAfterLogonAnswersTheExpiredMessage()
        Dim b = Browser.Admin()
        ' Pipeline runs ProjectTemplateFrm's expiry check, so even a logged-on admin is
        ' redirected.
        Dim r = b.Pipeline("MainFrm.aspx")
        Assert.Equal(302, r.Status)
        Assert.Equal("/SystemMsg.aspx?SystemMsg=This requestXpress beta demo has expired.", r.Location)
        Assert.Contains("<p>This requestXpress beta demo has expired.</p>", b.Pipeline(r.Location).Body)
    End Sub

    <Fact> Public Sub CheckLogonLetsOnlyAValidLogonThrough()
        Dim name = Db.Unique("ck")
        Dim id = Db.NewUser(name, "pw")
        Dim b As New Browser
        b.Logon(name, "pw")
        ' Page takes off ProjectTemplateFrm.Page_Load, so only MainFrm's own logon check decides.
        Dim r = b.Page("MainFrm.aspx")
        Assert.True(200 = r.Status, r.ToString())
        Assert.Contains("src=""projectTreeWinF.aspx""", r.Body)
        Db.Exec("UPDATE dbo.users SET disabled = true WHERE userid = @i", "i", id)
        ' Disabling the user after logon sends the same session back to logon on its next page.
        Assert.Equal("/SystemLogon.aspx", b.Page("MainFrm.aspx").Location)
        Dim anon As New Browser
        anon.Pipeline("SystemLogon.aspx")
        ' anon has a session from the logon page's GET but never logged on.
        Assert.Equal("/SystemLogon.aspx", anon.Page("MainFrm.aspx").Location)
    End Sub

    <Fact> Public Sub LogoutAbandonsTheSessionAndReturnsToLogon()
        Dim name = Db.Unique("lt")
        Dim id = Db.NewUser(name, "pw")
        Dim c As New Browser, b As New Browser
        b.Logon(name, "pw")
        Assert.Equal(id, b.Session("aUserID"))
        Dim spid = CStr(Db.Scalar("SELECT spid FROM dbo.session WHERE userid = @i", "i", id))
        Dim r = b.Pipeline("SystemLogout.aspx")
        Assert.Equal("/SystemLogon.aspx", r.Location)
        Assert.Null(b.Session("aUserID"))
        Assert.Null(b.Session("DBCon"))
        ' the ended session closed its connection, so the next session takes it from the pool
        c.Logon(name, "pw")
        ' string_agg must equal the single spid: after logout and c's logon the user has exactly
        ' one session row, and it is on the same backend.
        Assert.Equal(spid, CStr(Db.Scalar("SELECT string_agg(spid::text, ',') FROM dbo.session WHERE userid = @i", "i", id)))
    End Sub
End Class
