' Clients, projects, project types and lookups, run behind the expiry check.
Public Class ClientsTests
    ' A logged on user of security level 2, other than admin.
    Private Shared Function OtherUser() As Browser
        Dim name = Db.Unique("cl")
        Db.NewUser(name, "pw")
        ' A new Browser is used instead of the admin one, so the lock tests see two separate
        ' sessions; the password must match the one the user was created with.
        Dim b As New Browser
        b.Logon(name, "pw")
        Return b
    End Function

    Private Shared Function SaveClient(b As Browser, id As String, name As String, action As String, addresses As String,
                                       contacts As String) As Reply
        ' Address and contact lists travel as rows joined by '::' with fields joined by '|', the
        ' last field being the row action (Insert, Update, Delete or None); the phone and other
        ' contact fields are fixed here, which is why ProcessClient is later expected to show
        ' PhoneNo '02 1', and both address ids go as 0.
        Return b.Page("SaveClientFrm.aspx", "ClientID", id, "ClientName", name, "ActionType", action, "PhoneNumber", "02 1",
                      "FaxNumber", "02 2", "EmailAddress", "a@b.c", "WebAddress", "www.b.c", "MailingAddress", "0",
                      "BillingAddress", "0", "ClientAddressRS", addresses, "ClientContactRS", contacts)
    End Function

    Private Shared Function SaveProject(b As Browser, id As String, name As String, action As String, ParamArray rs() As String) As Reply
        ' The fixed fields come first and rs appends further name/value pairs such as ClientRS or
        ' VersionRS, so each call passes only the row lists it tests; the description is always
        ' 'About ' plus the name, as checked after the insert.
        Return b.Page("SaveProjectFrm.aspx", {"RSPrimaryID", id, "ProjectName", name, "ActionType", action, "ProjectType", "-1",
                      "Description", "About " & name}.Concat(rs).ToArray())
    End Function

    <Fact> Public Sub ClientFormListsOptionsAndAdminPanelBySecurityLevel()
        ' The position's name is built from its id, so the option asserted below can be predicted
        ' exactly; the country carries an apostrophe to test HTML encoding.
        Dim pos = Db.NextId("Position")
        Db.Exec("INSERT INTO dbo.lu_position VALUES (@i, @n)", "i", CInt(pos), "n", "Pos" & pos)
        Db.Exec("INSERT INTO dbo.lu_country (country) VALUES ('Cote d''Ivoire')")
        Dim r = Browser.Admin().Page("FrmClient.aspx")
        ' Country options use the quoted name as value, position options the bare numeric id, and
        ' the apostrophe comes out as &#39; in both value and text.
        Assert.Contains("<option value='Australia'>Australia", r.Body)
        Assert.Contains("<option value='Cote d&#39;Ivoire'>Cote d&#39;Ivoire", r.Body)
        Assert.Contains("<option value=" & pos & ">Pos" & pos, r.Body)
        ' Security level 1 gets the Save handler; the level-2 user below gets a SaveBtn and no
        ' onclick anywhere on the page.
        Assert.Contains("onclick=""Save();""", r.Body)
        Assert.Contains("var SecurityLevel = 1;", r.Body)
        r = OtherUser().Page("FrmClient.aspx")
        Assert.Contains("name=""SaveBtn""", r.Body)
        Assert.DoesNotContain("onclick", r.Body)
        Assert.Contains("var SecurityLevel = 2;", r.Body)
    End Sub

    <Fact> Public Sub ProcessClientListsDetailAddressesContactsProjects()
        Dim c = Db.NextId("ClientID"), a = Db.NextId("ClientAddressID"), k = Db.NextId("ClientContactID"), p = Db.NextId("ProjectID")
        Dim t = Db.NextId("ProjectType"), pc = Db.NextId("ProjectClientID"), name = Db.Unique("Client")
        ' The O' prefix tests escaping, and the one address id serves as both mailing and billing
        ' address so MailingAddress can be checked as that bare id.
        Db.Exec("INSERT INTO dbo.client VALUES (@c, @n, '1', '2', 'e@f.g', 'w.g', @a, @a)", "c", CInt(c), "n", "O'" & name, "a", CInt(a))
        Db.Exec("INSERT INTO dbo.clientaddress VALUES (@a, @c, 'Office', '1 Main St', 'Town', 'NSW', '2000', 'Australia')", "a", CInt(a), "c", CInt(c))
        Db.Exec("INSERT INTO dbo.clientcontact VALUES (@k, @c, 'Ms', 'Jane', 'Doe', 2, @a, 'p', 'f', 'm', 'j@d.e')", "k", CInt(k), "c", CInt(c), "a", CInt(a))
        Db.Exec("INSERT INTO dbo.projecttype VALUES (@t, 'Web')", "t", CInt(t))
        Db.Exec("INSERT INTO dbo.project VALUES (@p, @n, @t, '')", "p", CInt(p), "n", "P'" & name, "t", CInt(t))
        Db.Exec("INSERT INTO dbo.projectclient VALUES (@i, @p, @c)", "i", CInt(pc), "p", CInt(p), "c", CInt(c))
        Dim b = Browser.Admin()
        Dim r = b.Page("ProcessClient.aspx?ClientID=" & c)
        Assert.Contains("<input type='hidden' name='ClientID' value=" & c & ">", r.Body)
        Assert.Contains("<input type='hidden' name='ClientName' value='O&#39;" & name & "'>", r.Body)
        Assert.Contains("<input type='hidden' name='MailingAddress' value=" & a & ">", r.Body)
        ' Loaded rows end with action None; the contact row gets a third field made of first and
        ' last name joined by a space, which the insert never supplied.
        Assert.Contains("'" & a & "|" & c & "|Office|1 Main St|Town|NSW|2000|Australia|None'", r.Body)
        Assert.Contains("'" & k & "|" & c & "|Jane Doe|Ms|Jane|Doe|2|" & a & "|p|f|m|j@d.e|None'", r.Body)
        Assert.Contains("'" & p & "|P\u0027" & name & "|Web'", r.Body)
        r = b.Page("LU_ClientContact.aspx?ClientID=" & c)
        ' The contact lookup lists each contact of the client as id and full name.
        Assert.Contains("'" & k & "|Jane Doe'", r.Body)
    End Sub

    <Fact> Public Sub SaveClientStoresChangesAndRefusesTakenNamesAndLocks()
        Dim b = Browser.Admin()
        ' Both address ids and the contact id are taken before saving, since each row carries its
        ' own id; the contact's full-name field is sent empty.
        Dim c = Db.NextId("ClientID"), a1 = Db.NextId("ClientAddressID"), a2 = Db.NextId("ClientAddressID"), k = Db.NextId("ClientContactID")
        Dim name = Db.Unique("Client")
        Dim r = SaveClient(b, c, name, "Insert",
            a1 & "|" & c & "|Office|1 Main St|Town|NSW|2000|Australia|Insert::" & a2 & "|" & c & "|Home|2 Side St|City|VIC|3000|Japan|Insert",
            k & "|" & c & "||Mr|John|Smith|1|" & a1 & "|p|f|m|j@s.t|Insert")
        ' Flag EXECUTED, the client id echoed as RSPrimaryID and an empty RecordLockedBy together
        ' mark a save that took effect.
        Assert.Equal("EXECUTED", r.Field("Flag"))
        Assert.Equal(c, r.Field("RSPrimaryID"))
        Assert.Equal("", r.Field("RecordLockedBy"))
        r = b.Page("ProcessClient.aspx?ClientID=" & c)
        Assert.Contains("name='PhoneNo' value='02 1'", r.Body)
        ' On reload both addresses keep their order with actions reset to None, and the empty full
        ' name is filled from first and last name.
        Assert.Contains("var AddressRS = '" & a1 & "|" & c & "|Office|1 Main St|Town|NSW|2000|Australia|None::" & a2 & "|" & c & "|Home|2 Side St|City|VIC|3000|Japan|None';", r.Body)
        Assert.Contains("var ContactRS = '" & k & "|" & c & "|John Smith|Mr|John|Smith|1|" & a1 & "|p|f|m|j@s.t|None';", r.Body)

        ' Update and Delete rows change and remove; a None row is left alone
        SaveClient(b, c, name & "x", "Update", a1 & "|" & c & "|Office|9 New St|Town|NSW|2000|Australia|Update::" & a2 & "|" & c & "|Home|2 Side St|City|VIC|3000|Japan|Delete",
                   k & "|" & c & "||Mr|Jim|Smith|1|" & a1 & "|p|f|m|j@s.t|None")
        r = b.Page("ProcessClient.aspx?ClientID=" & c)
        ' The Update renamed the client, changed the first address's street and deleted the
        ' second, leaving one address row.
        Assert.Contains("name='ClientName' value='" & name & "x'", r.Body)
        Assert.Contains("var AddressRS = '" & a1 & "|" & c & "|Office|9 New St|Town|NSW|2000|Australia|None';", r.Body)
        ' The contact was sent with a new first name but on a None row, so the stored first name
        ' must be unchanged.
        Assert.Contains("|John|Smith|", r.Body)

        ' a name another client has (in any case): Exist, nothing saved
        Dim c2 = Db.NextId("ClientID")
        ' The new name is the stored one upper-cased, so it clashes only under case-insensitive
        ' comparison; ActionType turns to Exist while Flag still reads EXECUTED, so Flag alone
        ' does not prove a save.
        r = SaveClient(b, c2, (name & "X").ToUpper(), "Insert", "", "")
        Assert.Equal("Exist", r.Field("ActionType"))
        Assert.Equal("EXECUTED", r.Field("Flag"))
        Assert.Equal(0, CInt(Db.Scalar("SELECT count(*) FROM dbo.client WHERE clientid = @c", "c", CInt(c2))))

        ' admin's session holds the lock: another user saves nothing and learns who holds it
        Dim other = OtherUser()
        ' The refused update also carries a contact Delete row; the checks below show neither the
        ' name nor the contact changed, so the lock covers child rows too.
        r = SaveClient(other, c, name & "y", "Update", "", k & "|" & c & "||Mr|Jo|Smith|1|0|p|f|m|j@s.t|Delete")
        Assert.Equal("admin", r.Field("RecordLockedBy"))
        Assert.Equal(name & "x", CStr(Db.Scalar("SELECT clientname FROM dbo.client WHERE clientid = @c", "c", CInt(c))))
        Assert.Equal(1, CInt(Db.Scalar("SELECT count(*) FROM dbo.clientcontact WHERE clientcontactid = @k", "k", CInt(k))))

        ' Delete removes the client with its addresses and contacts
        SaveClient(b, c, name & "x", "Delete", "", "")
        ' The delete was sent with empty address and contact lists, yet the client's addresses are
        ' still removed.
        Assert.Equal(0, CInt(Db.Scalar("SELECT count(*) FROM dbo.clientaddress WHERE clientid = @c", "c", CInt(c))))
        Assert.Equal(0, CInt(Db.Scalar("SELECT count(*) FROM dbo.client WHERE clientid = @c", "c", CInt(c))))
    End Sub

    <Fact> Public Sub ProcessProjectWritesTheFormScriptAndLists()
        Dim p = Db.NextId("ProjectID"), c = Db.NextId("ClientID"), pc = Db.NextId("ProjectClientID"), ar = Db.NextId("AreaID")
        Dim v = Db.NextId("VersionID"), k = Db.NextId("ClientContactID"), pk = Db.NextId("ProjectContactID"), pu = Db.NextId("ProjectUserID")
        Dim d = Db.NextId("DocumentID"), cr = Db.NextId("ChangeRequestID")
        ' The name holds an apostrophe and angle brackets, the description an HTML tag, and the
        ' project type is NULL, to test each kind of escaping and the missing type.
        Db.Exec("INSERT INTO dbo.project VALUES (@p, @n, NULL, 'Line <b>')", "p", CInt(p), "n", "O'Neil <" & p & ">")
        Db.Exec("INSERT INTO dbo.projectclient VALUES (@i, @p, @c)", "i", CInt(pc), "p", CInt(p), "c", CInt(c))
        Db.Exec("INSERT INTO dbo.projectarea VALUES (@i, @p, 'UI')", "i", CInt(ar), "p", CInt(p))
        Db.Exec("INSERT INTO dbo.projectversion VALUES (@i, @p, '1.0', NULL, '2024-03-05 00:00', NULL, NULL, '2024-12-24 00:00', 'n', 'd')", "i", CInt(v), "p", CInt(p))
        Db.Exec("INSERT INTO dbo.clientcontact (clientcontactid, clientid, firstname, lastname) VALUES (@k, @c, 'Ann', 'Lee')", "k", CInt(k), "c", CInt(c))
        Db.Exec("INSERT INTO dbo.projectcontact VALUES (@i, @p, @c, @k, 4, '2024-03-05 00:00', NULL)", "i", CInt(pk), "p", CInt(p), "c", CInt(c), "k", CInt(k))
        Db.Exec("INSERT INTO dbo.projectuser VALUES (@i, @p, @k, NULL, NULL, true, 1)", "i", CInt(pu), "p", CInt(p), "k", CInt(k))
        Db.Exec("INSERT INTO dbo.document (documentid, projectid, versionid, filename, description, attachedby, dateattached) VALUES (@d, @p, @v, 'a.txt', 'spec', 1, '2024-03-05 00:00')",
                "d", CInt(d), "p", CInt(p), "v", CInt(v))
        Db.Exec("INSERT INTO dbo.changerequest (changerequestid, title, projectid, versionid) VALUES (@r, 'Fix it', @p, @v)", "r", CInt(cr), "p", CInt(p), "v", CInt(v))
        ' Two temporary documents are made so the page can be given their ids joined by '|'; the
        ' count check after the page shows both are removed.
        Dim t1 = CStr(Db.Scalar("SELECT id FROM dbo.Web_AddTempDocument('x', 'text/plain', 't1.txt', 1, '\x41')"))
        Dim t2 = CStr(Db.Scalar("SELECT id FROM dbo.Web_AddTempDocument('x', 'text/plain', 't2.txt', 1, '\x41')"))

        Dim r = Browser.Admin().Page("ProcessProject.aspx?ProjectID=" & p & "&TempDocumentList=" & t1 & "|" & t2)
        Assert.Equal(0, CInt(Db.Scalar("SELECT count(*) FROM dbo.tempdocument WHERE tempdocumentid IN (@a, @b)", "a", CInt(t1), "b", CInt(t2))))
        Assert.Contains("Panel.ProjectFrm.RSPrimaryID.value = " & p & ";", r.Body)
        ' In script strings the apostrophe becomes \' and the angle brackets \x3C and \x3E, while
        ' the textarea below uses HTML entities.
        Assert.Contains("Panel.ProjectFrm.ProjectNameEdit.value = 'O\'Neil \x3C" & p & "\x3E';", r.Body)
        ' A NULL project type is written as -1; setting type 7 at the end shows that a stored
        ' value passes through unchanged.
        Assert.Contains("Panel.SetValue(Panel.ProjectFrm.ProjectTypeCmb, -1);", r.Body)
        Assert.Contains("<textarea name=""ProjectDescription"">Line &lt;b&gt;</textarea>", r.Body)
        Assert.Contains("var ClientRS = '" & pc & "|" & p & "|" & c & "|None';", r.Body)
        Assert.Contains("var AreaRS = '" & ar & "|" & p & "|UI|None';", r.Body)
        ' Stored date-times show as month/day/year without leading zeros or time, so 03/05 reads
        ' 3/5, NULL dates as empty fields, and the true flag as True.
        Assert.Contains("var VersionRS = '" & v & "|1.0||3/5/2024|||12/24/2024|n|d|None';", r.Body)
        Assert.Contains("var ProjectContactRS = '" & pk & "|" & p & "|" & c & "|" & k & "|4|3/5/2024||None|Ann Lee';", r.Body)
        Assert.Contains("var ProjectUserRS = '" & pu & "|" & p & "|" & k & "|||True|1|None';", r.Body)
        ' Attached-by user 1 is shown by the login name admin; change request rows carry no action
        ' field.
        Assert.Contains("var DocumentRS = '" & d & "|-1|" & v & "||a.txt|spec|admin|3/5/2024|None';", r.Body)
        Assert.Contains("var ChangeRequestRS = '" & cr & "|" & v & "|Fix it';", r.Body)

        Db.Exec("UPDATE dbo.project SET projecttype = 7 WHERE projectid = @p", "p", CInt(p))
        Assert.Contains("Panel.SetValue(Panel.ProjectFrm.ProjectTypeCmb, 7);", Browser.Admin().Page("ProcessProject.aspx?ProjectID=" & p).Body)
    End Sub

    <Fact> Public Sub SaveProjectStoresRowsInTheUsersDateFormatAndRefusesTakenNamesAndLocks()
        Dim b = Browser.Admin()
        Dim p = Db.NextId("ProjectID"), c = Db.NextId("ClientID"), pc = Db.NextId("ProjectClientID"), ar = Db.NextId("AreaID")
        Dim v = Db.NextId("VersionID"), k = Db.NextId("ClientContactID"), pk = Db.NextId("ProjectContactID"), pu = Db.NextId("ProjectUserID")
        Dim name = Db.Unique("Proj")
        ' With no DateFormat set, dates are sent month first with leading zeros and read back
        ' without them.
        Dim r = SaveProject(b, p, name, "Insert", "ClientRS", pc & "|" & p & "|" & c & "|Insert", "AreaRS", ar & "|" & p & "|UI|Insert",
                            "VersionRS", v & "|1.0||03/05/2024|||12/24/2024|notes|desc|Insert",
                            "ContactRS", pk & "|" & p & "|" & c & "|" & k & "|4|03/05/2024||Insert",
                            "UserRS", pu & "|" & p & "|" & k & "|03/06/2024||true|1|Insert")
        Assert.Equal("EXECUTED", r.Field("Flag"))
        Assert.Equal("", r.Field("RecordLockedBy"))
        r = b.Page("ProcessProject.aspx?ProjectID=" & p)
        Assert.Contains("ProjectNameEdit.value = '" & name & "';", r.Body)
        Assert.Contains(">About " & name & "</textarea>", r.Body)
        Assert.Contains("var ClientRS = '" & pc & "|" & p & "|" & c & "|None';", r.Body)
        Assert.Contains("var AreaRS = '" & ar & "|" & p & "|UI|None';", r.Body)
        ' The version field sent empty comes back filled, so the regex accepts any value there.
        Assert.Matches("var VersionRS = '" & v & "\|1\.0\|[^|]+\|3/5/2024\|\|\|12/24/2024\|notes\|desc\|None';", r.Body)
        Assert.Contains("var ProjectContactRS = '" & pk & "|" & p & "|" & c & "|" & k & "|4|3/5/2024||None|", r.Body)
        ' The user row's 'true' is stored and shown as True, and 03/06 as 3/6.
        Assert.Contains("var ProjectUserRS = '" & pu & "|" & p & "|" & k & "|3/6/2024||True|1|None';", r.Body)

        ' en-AU reads and writes day first; rows update and delete one by one
        b.SetSession("DateFormat", "en-AU")
        Dim v2 = Db.NextId("VersionID")
        ' The client and contact rows are deleted, the area and user updated, and a second version
        ' inserted whose 07/08 is read day first: day 7 of month 8.
        SaveProject(b, p, name, "Update", "ClientRS", pc & "|" & p & "|" & c & "|Delete", "AreaRS", ar & "|" & p & "|Core|Update",
                    "VersionRS", v2 & "|2.0||07/08/2024||||||Insert", "UserRS", pu & "|" & p & "|" & k & "|||false|2|Update",
                    "ContactRS", pk & "|" & p & "|" & c & "|" & k & "|4|||Delete")
        r = b.Page("ProcessProject.aspx?ProjectID=" & p)
        Assert.Contains("var ClientRS = '';", r.Body)
        Assert.Contains("var AreaRS = '" & ar & "|" & p & "|Core|None';", r.Body)
        Assert.Contains("|1.0|", r.Body)
        ' Under en-AU the first version's dates are written day first with the month zero-padded,
        ' so day 5 of month 3 reads 5/03, and the new version follows after '::'.
        Assert.Contains("|5/03/2024|||24/12/2024|notes|desc|None::" & v2 & "|2.0|", r.Body)
        Assert.Contains("|7/08/2024||||||None';", r.Body)
        Assert.Contains("var ProjectContactRS = '';", r.Body)
        Assert.Contains("var ProjectUserRS = '" & pu & "|" & p & "|" & k & "|||False|2|None';", r.Body)

        ' a browser west of UTC reads back the day it wrote
        b.SetSession("TimeOffSet", "300")
        ' en-AU is still set, so 09/10 is day 9 of month 10 and must come back as 9/10 despite the
        ' 300 offset.
        Dim v3 = Db.NextId("VersionID")
        SaveProject(b, p, name, "Update", "VersionRS", v3 & "|3.0||09/10/2024||||||Insert")
        Assert.Matches(v3 & "\|3\.0\|[^|]+\|9/10/2024\|", b.Page("ProcessProject.aspx?ProjectID=" & p).Body)

        ' a name another project has: Exist, nothing saved
        Dim p2 = Db.NextId("ProjectID")
        ' The lower-cased name clashes with the saved project, so the AreaRS Insert row for the
        ' new project must not be stored either.
        r = SaveProject(b, p2, name.ToLower(), "Insert", "AreaRS", Db.NextId("AreaID") & "|" & p2 & "|X|Insert")
        Assert.Equal("Exist", r.Field("ActionType"))
        Assert.Equal(0, CInt(Db.Scalar("SELECT count(*) FROM dbo.projectarea WHERE projectid = @p", "p", CInt(p2))))

        ' locked by admin's session: another user saves nothing
        r = SaveProject(OtherUser(), p, name & "z", "Update", "AreaRS", ar & "|" & p & "|Gone|Delete")
        ' Another user's rename and area Delete are both refused while the project is locked; the
        ' stored name and its one area row stay.
        Assert.Equal("admin", r.Field("RecordLockedBy"))
        Assert.Equal(name, CStr(Db.Scalar("SELECT projectname FROM dbo.project WHERE projectid = @p", "p", CInt(p))))
        Assert.Equal(1, CInt(Db.Scalar("SELECT count(*) FROM dbo.projectarea WHERE projectid = @p", "p", CInt(p))))

        ' Delete removes the project and its rows
        SaveProject(b, p, name, "Delete")
        ' The project delete, sent without row lists, still removes its versions.
        Assert.Equal(0, CInt(Db.Scalar("SELECT count(*) FROM dbo.projectversion WHERE projectid = @p", "p", CInt(p))))
        Assert.Equal(0, CInt(Db.Scalar("SELECT count(*) FROM dbo.project WHERE projectid = @p", "p", CInt(p))))
    End Sub

    <Fact> Public Sub ProjectTypesLinkEnvironmentVariablesListedByLUProject()
        Dim b = Browser.Admin()
        Dim t = Db.NextId("ProjectType"), p = Db.NextId("ProjectID"), v = Db.NextId("VersionID"), ar = Db.NextId("AreaID")
        Dim k = Db.NextId("ClientContactID"), pu = Db.NextId("ProjectUserID"), pk = Db.NextId("ProjectContactID"), k2 = Db.NextId("ClientContactID")
        ' ProjectTypeRS rows are type|description|action; EnvironmentRS rows are type|old
        ' variable|new variable|action, where old 0 with Insert links the new variable and the
        ' NONE row for variable 5 is not saved.
        Dim r = b.Page("SaveProjectEnvVarFrm.aspx", "ProjectTypeRS", t & "|Web|Insert::",
                       "EnvironmentRS", t & "|0|1|Insert::" & t & "|0|2|Insert::" & t & "|0|5|NONE::")
        Assert.Equal("EXECUTED", r.Field("Flag"))
        Db.Exec("INSERT INTO dbo.project VALUES (@p, @n, @t, '')", "p", CInt(p), "n", Db.Unique("Proj"), "t", CInt(t))
        Db.Exec("INSERT INTO dbo.projectversion (versionid, projectid, version) VALUES (@v, @p, '1.0 ""beta""')", "v", CInt(v), "p", CInt(p))
        Db.Exec("INSERT INTO dbo.projectarea VALUES (@a, @p, 'Bob''s UI')", "a", CInt(ar), "p", CInt(p))
        Db.Exec("INSERT INTO dbo.clientcontact (clientcontactid, firstname, lastname) VALUES (@k, 'Ann', 'Lee'), (@k2, 'Bo', 'O''Neil')", "k", CInt(k), "k2", CInt(k2))
        Db.Exec("INSERT INTO dbo.projectuser (projectuserid, projectid, clientcontactid) VALUES (@u, @p, @k)", "u", CInt(pu), "p", CInt(p), "k", CInt(k))
        Db.Exec("INSERT INTO dbo.projectcontact (projectcontactid, projectid, clientcontactid) VALUES (@u, @p, @k)", "u", CInt(pk), "p", CInt(p), "k", CInt(k2))
        r = b.Page("LU_Project.aspx?ProjectID=" & p & "&ChangeRequestID=9")
        ' Each linked variable is listed with the ChangeRequestID from the query string and its
        ' name; variable 5 is absent because its row was NONE.
        Assert.Contains("var EnvironmentRS = '1|9|Operating System||Insert::2|9|Browser||Insert';", r.Body)
        Assert.Contains("Panel.AddComboItem(Panel.RequestFrm.VersionCmb, " & v & ", '1.0 \""beta\""');", r.Body)
        Assert.Contains("Panel.AddComboItem(Panel.RequestFrm.AreaCmb, " & ar & ", 'Bob\u0027s UI');", r.Body)
        Assert.Contains("Panel.AddComboItem(Panel.RequestFrm.AssignedToCmb, " & k & ", 'Ann Lee');", r.Body)
        Assert.Contains("Panel.AddComboItem(Panel.RequestFrm.AssignedToCmb, " & k2 & ", 'Bo O\u0027Neil');", r.Body)

        ' relink 2 to 3, unlink 1, rename the type
        b.Page("SaveProjectEnvVarFrm.aspx", "ProjectTypeRS", t & "|Intranet|Update::",
               "EnvironmentRS", t & "|2|3|Update::" & t & "|1|1|Delete::")
        ' Update 2|3 moved the link from variable 2 to 3 and Delete 1|1 dropped variable 1, so
        ' only 3 remains.
        Assert.Contains("var EnvironmentRS = '3|9|Database||Insert';", b.Page("LU_Project.aspx?ProjectID=" & p & "&ChangeRequestID=9").Body)
        Assert.Equal("Intranet", CStr(Db.Scalar("SELECT description FROM dbo.projecttype WHERE projecttype = @t", "t", CInt(t))))

        ' deleting the type drops its links
        b.Page("SaveProjectEnvVarFrm.aspx", "ProjectTypeRS", t & "|Intranet|Delete::", "EnvironmentRS", "")
        ' The type was deleted with an empty EnvironmentRS, yet its links are gone too.
        Assert.Contains("var EnvironmentRS = '';", b.Page("LU_Project.aspx?ProjectID=" & p & "&ChangeRequestID=9").Body)
    End Sub

    <Fact> Public Sub LookupsListAndSaveCountriesAndPositions()
        Dim b = Browser.Admin()
        ' Both lookup pages list lookup 1 as Country and 2 as Position, the ids the saves below
        ' use.
        For Each page In {"FrmDynamicLookup.aspx", "FrmDynamicLookupMaintenance.aspx"}
            Dim body = b.Page(page).Body
            Assert.Contains("<option value=1>Country", body)
            Assert.Contains("<option value=2>Position", body)
        Next
        Dim country = Db.Unique("Land"), pos = Db.NextId("Position")
        ' An Insert row with id 0 leaves the id to be assigned on save, so it is read back by name
        ' before the Update.
        Dim r = b.Page("SaveDynamicLookup.aspx", "LookupID", "1", "LookupRS", "0|" & country & "|Insert::")
        Assert.Equal("EXECUTED", r.Field("Flag"))
        Dim id = CStr(Db.Scalar("SELECT countryid FROM dbo.lu_country WHERE country = @c", "c", country))
        b.Page("SaveDynamicLookup.aspx", "LookupID", "1", "LookupRS", id & "|" & country & "x|Update::")
        ' The None row for id 1 travels with the new position and must leave that row untouched.
        b.Page("SaveDynamicLookup.aspx", "LookupID", "2", "LookupRS", pos & "|Clerk" & pos & "|Insert::1|Director|None::")

        r = b.Page("FrmLookupTable.aspx?LookupID=1")
        ' The table page lists rows as id|name joined by '::' with no action field.
        Assert.Contains(id & "|" & country & "x::", r.Body)
        Assert.Contains("function SetCountryID(aID)", r.Body)
        r = b.Page("ProcessDynamicLookup.aspx?LookupID=2")
        ' Here rows carry action None, and the script names the field and table of lookup 2.
        Assert.Contains(pos & "|Clerk" & pos & "|None", r.Body)
        Assert.Contains("var FieldName = 'Position';", r.Body)
        Assert.Contains("Panel.document.forms[0].PrimaryIDName.value = 'Position';", r.Body)
        Assert.Contains("var TableName = 'LU_Position';", r.Body)
    End Sub
End Class
