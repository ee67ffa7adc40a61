' Change requests, workflow events and the project tree, run behind the expiry check.
Public Class RequestsTests
    ' The decoded value of a script variable a page writes: var Name = '...';
    Private Shared Function Var(r As Reply, name As String) As String
        Return Regex.Unescape(Regex.Match(r.Body, "var " & name & " = '([^']*)';").Groups(1).Value)
    End Function

    ' A new user (with the default tree levels) logged on in its own session; the request form's lock is per user.
    Private Shared Function NewBrowser(ByRef id As Integer, Optional dateFormat As String = "en-US") As Browser
        Dim name = Db.Unique("rq")
        id = Db.NewUser(name, "pw")
        Db.Exec("UPDATE dbo.users SET dateformat = @f WHERE userid = @i", "f", dateFormat, "i", id)
        ' Gives the user one visible tree level for every node, with level equal to the node id,
        ' so the project tree starts with every level shown.
        Db.Exec("INSERT INTO dbo.nodelevel (userid, nodeid, visible, level) SELECT @i, nodeid, true, nodeid FROM dbo.node", "i", id)
        Dim b As New Browser
        ' Fails early if the new user does not reach MainFrm, so each test starts from a working
        ' logon.
        Assert.EndsWith("MainFrm.aspx", b.Logon(name, "pw").Location)
        Return b
    End Function

    ' A request type whose workflow starts New at Review: Go leads to Fix (In Progress), Fix's Done ends it (Resolved).
    ' Returns {type, event, review, fix, go, done}.
    Private Shared Function Workflow() As Integer()
        ' All ids come from Db.NextId, so the rows inserted below can point at each other before
        ' any of them exists.
        Dim e = Db.NextId("LUEventID"), s1 = Db.NextId("LUEventDetailID"), s2 = Db.NextId("LUEventDetailID")
        Dim o1 = Db.NextId("LUEventDetailOutcomeID"), o2 = Db.NextId("LUEventDetailOutcomeID")
        ' The event's last value is its first step, Review.
        Db.Exec("INSERT INTO dbo.luevent VALUES (@e, @n, 1, @s)", "e", e, "n", "Ev" & e, "s", s1)
        Db.Exec("INSERT INTO dbo.lueventdetail VALUES (@a, @e, 'Review', 2, @x, 1, true, false), (@b, @e, 'Fix', 3, @y, 2, false, true)",
                "a", s1, "b", s2, "e", e, "x", o1, "y", o2)
        ' In each outcome row the fourth value is the next step and the fifth the resulting
        ' status: Go moves to Fix with status 3, and Done has next step 0 and status 4, which the
        ' workflow test shows as ending the workflow at Resolved.
        Db.Exec("INSERT INTO dbo.lueventdetailoutcome VALUES (@x, @a, 'Go', @b, 3), (@y, @b, 'Done', 0, 4)", "x", o1, "y", o2, "a", s1, "b", s2)
        ' The new type takes the current maximum id plus one, and RETURNING hands that id back.
        Dim t = CInt(Db.Scalar("INSERT INTO dbo.requesttype SELECT max(requesttypeid) + 1, @n, @e FROM dbo.requesttype RETURNING requesttypeid",
                               "n", "Type" & e, "e", e))
        ' Callers use w(4) as Go and w(5) as Done when they pick an outcome.
        Return {t, e, s1, s2, o1, o2}
    End Function

    ' A project with a version, an area, an assignee and an environment variable: {project, version, area, contact, variable}.
    Private Shared Function Project() As Integer()
        Dim p = Db.NextId("ProjectID"), v = Db.NextId("VersionID"), a = Db.NextId("AreaID"), k = Db.NextId("ClientContactID")
        Db.Exec("INSERT INTO dbo.project VALUES (@p, @n, NULL, '')", "p", p, "n", "Prj" & p)
        Db.Exec("INSERT INTO dbo.projectversion (versionid, projectid, version) VALUES (@v, @p, '1.0')", "v", v, "p", p)
        Db.Exec("INSERT INTO dbo.projectarea VALUES (@a, @p, 'Core')", "a", a, "p", p)
        Db.Exec("INSERT INTO dbo.clientcontact (clientcontactid, firstname, lastname) VALUES (@k, 'Jane', 'Doe')", "k", k)
        ' Links the contact to the project, which makes Jane Doe an assignee choice.
        Db.Exec("INSERT INTO dbo.projectuser VALUES (@u, @p, @k, NULL, NULL, true, 1)", "u", Db.NextId("ProjectUserID"), "p", p, "k", k)
        Dim ev = CInt(Db.Scalar("INSERT INTO dbo.environmentvar SELECT max(environmentvarid) + 1, 'OS' FROM dbo.environmentvar RETURNING environmentvarid"))
        Return {p, v, a, k, ev}
    End Function

    Private Shared Function SaveRequest(b As Browser, cr As Integer, title As String, action As String, w As Integer(), p As Integer(),
                                        eventRS As String, ParamArray more() As String) As Reply
        ' The flat array alternates field names and values; priority 2 and frequency 3 are fixed,
        ' and the request-form tests expect them in ProcessRequest's output.
        Dim f = {"RSPrimaryID", CStr(cr), "Title", title, "ActionType", action, "RequestTypeID", CStr(w(0)), "ProjectID", CStr(p(0)),
            "VersionID", CStr(p(1)), "AreaID", CStr(p(2)), "PriorityID", "2", "FrequencyID", "3", "AssignedTo", CStr(p(3)),
            "RSEventProcess", eventRS, "CurrentEventID", "", "RSEnvironment", "", "RSEventDetail", "", "RSDocument", ""}
        ' Extra arguments are name/value pairs that overwrite the value after the matching name,
        ' e.g. {"CurrentEventID", "17"} finds the name at index 22 and sets index 23 to 17; a
        ' trailing unpaired item is ignored.
        For i = 0 To more.Length - 2 Step 2
            f(Array.IndexOf(f, more(i)) + 1) = more(i + 1)
        Next
        Return b.Page("SaveRequestFrm.aspx", f)
    End Function

    ' A new request saved through the page, starting its workflow as LU_RequestType sets it up.
    Private Shared Function NewRequest(b As Browser, w As Integer(), p As Integer(), ParamArray more() As String) As Integer
        Dim cr = Db.NextId("ChangeRequestID")
        ' LU_RequestType supplies the initial step record with action Insert, which is posted
        ' unchanged as RSEventProcess.
        SaveRequest(b, cr, "Req" & cr, "Insert", w, p, Var(b.Page("LU_RequestType.aspx?RequestTypeID=" & w(0)), "EventProcessRS"), more)
        Return cr
    End Function

    ' The open step's record with an outcome chosen, as the request form posts it back.
    Private Shared Function Processed(openRS As String, outcome As Integer, process As String, description As String) As String
        Dim c = openRS.Split("|"c)
        ' Fields are outcome (2), description (4), the literal inside (5), processed flag (7) and
        ' row action (12); on the 13-field record ProcessRequest writes, the rest stay as read.
        c(2) = CStr(outcome) : c(4) = description : c(5) = "inside" : c(7) = process : c(12) = "Update"
        Return String.Join("|", c)
    End Function

    <Fact> Public Sub EventMaintenanceListsOptionsAndRoles()
        ' Adds a status and a role with fresh ids so the page must list rows that did not exist
        ' before.
        Dim s = CInt(Db.Scalar("INSERT INTO dbo.status SELECT max(statusid) + 1, 'Parked' FROM dbo.status RETURNING statusid"))
        Dim ro = CInt(Db.Scalar("INSERT INTO dbo.role SELECT max(roleid) + 1, 'Auditor', 'User' FROM dbo.role RETURNING roleid"))
        Dim r = Browser.Admin().Page("FrmEventMaintenance.aspx")
        Assert.Contains("<select name=""InitialStatusCmb""><option value=1>New", r.Body)
        Assert.Contains("<option value=" & s & ">Parked", r.Body)
        Assert.Contains("<select name=""ResultingStatusCmb""><option value=1>New", r.Body)
        Assert.Contains("<option value=1>Assigned Contact", r.Body)
        Assert.Contains("<option value=2>Action Required", r.Body)
        ' RoleRS is a ::-joined list of three-field |-records; the new role must appear as
        ' User|Auditor|id, after any number of other records and possibly before more.
        Assert.Matches("var RoleRS = '([^|:']+\|[^|:']+\|\d+::)*User\|Auditor\|" & ro & "(::[^']*)?';", r.Body)
        ' an unknown event gives empty lists
        r = Browser.Admin().Page("ProcessEvent.aspx?LUEventID=-5")
        Assert.Contains("var EventStr = '';", r.Body)
        Assert.Contains("var EventDetailRS = '';", r.Body)
    End Sub

    <Fact> Public Sub SaveEventStoresTheWorkflowAndProcessEventReadsItBack()
        Dim b = Browser.Admin()
        Dim e = Db.NextId("LUEventID"), s1 = Db.NextId("LUEventDetailID"), s2 = Db.NextId("LUEventDetailID")
        Dim o1 = Db.NextId("LUEventDetailOutcomeID"), o2 = Db.NextId("LUEventDetailOutcomeID"), n = Db.NextId("EventOutcomeNotifyID")
        ' The apostrophe in the name checks that the name survives saving and the script escaping
        ' on the way back.
        Dim name = Db.Unique("Manager's ")
        Dim save = Function(id As Integer, nm As String, action As String, steps As String, outcomes As String, notes As String)
                       Return b.Page("SaveEventFrm.aspx", "LUEventID", CStr(id), "EventEdit", nm, "ActionType", action, "InitialStatusID", "2",
                                     "InitialLUEventDetailID", CStr(s1), "RSEventDetail", steps, "RSEventOutcome", outcomes, "RSEventNotify", notes)
                   End Function
        ' Step records are id|event|caption|value|outcome|order|flag|flag|action and are joined
        ' with ::, as are outcomes and notifications; each row here carries Insert.
        Dim r = save(e, name, "Insert", s1 & "|" & e & "|Review|2|" & o1 & "|1|true|false|Insert::" & s2 & "|" & e & "|Fix|3|" & o2 & "|2|false|true|Insert",
                     o1 & "|" & s1 & "|Go|" & s2 & "|3|Insert::" & o2 & "|" & s2 & "|Done|0|4|Insert", n & "|" & o1 & "|1|2|1|Insert")
        Assert.Equal("EXECUTED", r.Field("Flag"))
        Assert.Equal(CStr(e), r.Field("LUEventID"))
        r = b.Page("ProcessEvent.aspx?LUEventID=" & e)
        Assert.Equal(name, Var(r, "EventStr"))
        Assert.Contains("var InitialStatusID = '2';", r.Body)
        Assert.Contains("var InitialLUEventDetailID = '" & s1 & "';", r.Body)
        ' Read back, every row's action becomes None, so the same strings can be posted again
        ' without change.
        Assert.Equal(s1 & "|" & e & "|Review|2|" & o1 & "|1|true|false|None::" & s2 & "|" & e & "|Fix|3|" & o2 & "|2|false|true|None", Var(r, "EventDetailRS"))
        Assert.Equal(o1 & "|" & s1 & "|Go|" & s2 & "|3|None::" & o2 & "|" & s2 & "|Done|0|4|None", Var(r, "EventOutcomeRS"))
        Assert.Equal(n & "|" & o1 & "|1|2|1|None", Var(r, "EventNotificationRS"))

        ' Update and Delete act per row, None rows are left as they are
        save(e, name & "b", "Update", s1 & "|" & e & "|Changed|9|" & o1 & "|1|true|false|None::" & s2 & "|" & e & "|Fix it|4|" & o2 & "|3|true|false|Update",
             o2 & "|" & s2 & "|Done|0|4|Delete", n & "|" & o1 & "|0|3|2|Update")
        r = b.Page("ProcessEvent.aspx?LUEventID=" & e)
        Assert.Equal(name & "b", Var(r, "EventStr"))
        Assert.Equal(s1 & "|" & e & "|Review|2|" & o1 & "|1|true|false|None::" & s2 & "|" & e & "|Fix it|4|" & o2 & "|3|true|false|None", Var(r, "EventDetailRS"))
        Assert.Equal(o1 & "|" & s1 & "|Go|" & s2 & "|3|None", Var(r, "EventOutcomeRS"))
        Assert.Equal(n & "|" & o1 & "|0|3|2|None", Var(r, "EventNotificationRS"))

        ' a name another event has (in any case): Exist, nothing saved
        Dim e2 = Db.NextId("LUEventID"), s3 = Db.NextId("LUEventDetailID")
        ' The upper-cased name equals the just-saved name ending in b apart from case, so the save
        ' is refused as Exist while Flag still says EXECUTED.
        r = save(e2, (name & "B").ToUpper(), "Insert", s3 & "|" & e2 & "|Other|1|0|1|false|false|Insert", "", "")
        Assert.Equal("Exist", r.Field("ActionType"))
        Assert.Equal("EXECUTED", r.Field("Flag"))
        Assert.Equal(0, CInt(Db.Scalar("SELECT count(*) FROM dbo.luevent WHERE lueventid = @e", "e", e2)))
        Assert.Equal(0, CInt(Db.Scalar("SELECT count(*) FROM dbo.lueventdetail WHERE lueventdetailid = @s", "s", s3)))
    End Sub

    <Fact> Public Sub RequestTypeGivesTheInitialEventRecordStatusAndOutcomes()
        Dim w = Workflow()
        ' The doubled quotes in the SQL literal store the status as On "hold", to check HTML
        ' quoting in the label.
        Dim st = CInt(Db.Scalar("INSERT INTO dbo.status SELECT max(statusid) + 1, 'On ""hold""' FROM dbo.status RETURNING statusid"))
        Db.Exec("UPDATE dbo.luevent SET event = @n, initialstatusid = @s WHERE lueventid = @e", "n", "Ev" & w(1) & "'s", "s", st, "e", w(1))
        Db.Exec("UPDATE dbo.lueventdetailoutcome SET outcome = 'Don''t go' WHERE lueventdetailoutcomeid = @o", "o", w(4))
        Dim b = Browser.Admin()
        Dim r = b.Page("LU_RequestType.aspx?RequestTypeID=" & w(0))
        ' The record starts with -1 because the step is not saved yet, and ends with Insert so
        ' that saving a request inserts it.
        Assert.Equal("-1|Review|" & w(4) & "|Ev" & w(1) & "'s|||1|0|" & w(1) & "|" & st & "|true|false|Insert", Var(r, "EventProcessRS"))
        Assert.Contains("Panel.RequestFrm.EventEdit.value = 'Ev" & w(1) & "\u0027s';" & vbCrLf & "Panel.RequestFrm.StatusID.value = " & st & ";" & vbCrLf &
                        "Panel.WriteText('RequestEventLbl', ""<b class='bold'>On &quot;hold&quot;</b>"");", r.Body)
        Assert.Contains("Panel.RequestFrm.OutcomeCmb.options.length = 1;" & vbCrLf & "Panel.AddComboItem(Panel.RequestFrm.OutcomeCmb, " & w(4) & ", 'Don\u0027t go');", r.Body)
        ' Only the first step's outcomes are offered, so Fix's Done must not appear.
        Assert.DoesNotContain("'Done'", r.Body)
        ' a type without a workflow gives nothing
        r = b.Page("LU_RequestType.aspx?RequestTypeID=-3")
        Assert.Equal("", Var(r, "EventProcessRS"))
        Assert.DoesNotContain("AddComboItem", r.Body)
    End Sub

    <Fact> Public Sub SaveRequestStoresANewRequestThatProcessRequestReadsBack()
        Dim uid As Integer
        Dim b = NewBrowser(uid)
        Dim w = Workflow(), p = Project()
        Dim cr = Db.NextId("ChangeRequestID"), d = Db.NextId("DocumentID")
        ' Web_AddTempDocument returns the temporary upload's id, which the document record below
        ' refers to.
        Dim t = CInt(Db.Scalar("SELECT id FROM dbo.Web_AddTempDocument('x', 'text/plain', 'spec.txt', 1, '\x41')"))
        Dim r = SaveRequest(b, cr, "Req" & cr, "Insert", w, p, Var(b.Page("LU_RequestType.aspx?RequestTypeID=" & w(0)), "EventProcessRS"),
                            "RSEnvironment", p(4) & "|" & cr & "|OS|Linux|Insert",
                            "RSDocument", d & "|" & t & "|" & cr & "|" & p(0) & "|" & p(1) & "|spec.txt|Spec||" & "|Insert")
        Assert.Equal("EXECUTED", r.Field("Flag"))
        Assert.Equal(CStr(cr), r.Field("RSPrimaryID"))
        Assert.Equal("", r.Field("RecordLockedBy"))
        Dim row = Db.Rows("SELECT * FROM dbo.changerequest WHERE changerequestid = @c", "c", cr).Rows(0)
        ' Status 1 is New, the label checked below, and createdby is the user logged on in this
        ' browser.
        Assert.Equal(1, row("statusid"))
        Assert.Equal(uid, row("createdby"))
        Assert.Equal(p(1), row("submittedatversionid"))

        r = b.Page("ProcessRequest.aspx?ChangeRequestID=" & cr)
        Assert.Contains("Panel.document.RequestFrm.RSPrimaryID.value = " & cr & ";" & vbCrLf & "Panel.document.RequestFrm.TitleEdit.value = 'Req" & cr & "';" & vbCrLf &
                        "Panel.SetValue(Panel.document.RequestFrm.TypeCmb, " & w(0) & ");" & vbCrLf & "Panel.SetValue(Panel.document.RequestFrm.ProjectNameCmb, " & p(0) & ");" & vbCrLf &
                        "Panel.SetValue(Panel.document.RequestFrm.VersionCmb, " & p(1) & ");" & vbCrLf & "Panel.SetValue(Panel.document.RequestFrm.PriorityCmb, 2);" & vbCrLf &
                        "Panel.document.RequestFrm.CurrentEventID.value = " & row("eventid").ToString() & ";", r.Body)
        Assert.Contains("Panel.WriteText('SubmittedAtVersionLbl', ""<b class='bold'>1.0</b>"");" & vbCrLf & "Panel.WriteText('RequestEventLbl', ""<b class='bold'>New</b>"");" & vbCrLf &
                        "Panel.SetValue(Panel.document.RequestFrm.AreaCmb, " & p(2) & ");" & vbCrLf & "Panel.SetValue(Panel.document.RequestFrm.FrequencyCmb, 3);" & vbCrLf &
                        "Panel.SetValue(Panel.document.RequestFrm.AssignedToCmb, " & p(3) & ");", r.Body)
        Assert.Equal(p(4) & "|" & cr & "|OS|Linux|None", Var(r, "EnvironmentRS"))
        ' Read back, the open step has a real id in place of -1, Go as its outcome, processed
        ' False and None as its action.
        Assert.Matches("^\d+\|Review\|" & w(4) & "\|\|\|\|\|False\|-1\|-1\|true\|false\|None$", Var(r, "EventProcessRS"))
        Assert.StartsWith(d & "|-1|" & cr & "|" & p(0) & "|" & p(1) & "|spec.txt|Spec|", Var(r, "DocumentRS"))
        Assert.Equal(0, CInt(Db.Scalar("SELECT count(*) FROM dbo.tempdocument WHERE tempdocumentid = @t", "t", t)))
        ' A request whose first step is still open has no history.
        Assert.Equal("", Var(r, "EventHistoryRS"))
    End Sub

    <Fact> Public Sub ProcessingTheOpenStepMovesTheRequestAlongItsWorkflow()
        Dim uid As Integer
        Dim b = NewBrowser(uid)
        Dim w = Workflow(), p = Project()
        Dim cr = NewRequest(b, w, p)
        ' The request's event id is posted as CurrentEventID on every update below.
        Dim ev = CStr(Db.Scalar("SELECT eventid FROM dbo.changerequest WHERE changerequestid = @c", "c", cr))
        Dim read = Function() b.Page("ProcessRequest.aspx?ChangeRequestID=" & cr)
        Dim open = Var(read(), "EventProcessRS")
        Dim step1 = open.Split("|"c)(0)
        Dim said = "User can't log in" & vbCrLf & "first look"

        ' not processed, or with an outcome of another step: the step stays open (its notes kept), the status stays
        SaveRequest(b, cr, "Req" & cr, "Update", w, p, Processed(open, w(4), "False", said), "CurrentEventID", ev)
        SaveRequest(b, cr, "Req" & cr, "Update", w, p, Processed(open, w(5), "True", said), "CurrentEventID", ev)
        Dim r = read()
        ' The description, including its CR LF, was kept from those saves even though the step did
        ' not move on.
        Assert.Equal(step1 & "|Review|" & w(4) & "||" & said & "|inside||False|-1|-1|true|false|None", Var(r, "EventProcessRS"))
        Assert.Contains("<b class='bold'>New</b>", r.Body)

        ' Go: In Progress, Fix opens with its own outcomes, Review goes to the history with the user and date
        r = SaveRequest(b, cr, "Req" & cr, "Update", w, p, Processed(open, w(4), "True", "it's fine"), "CurrentEventID", ev)
        Assert.Equal("EXECUTED", r.Field("Flag"))
        r = read()
        Assert.Contains("Panel.WriteText('RequestEventLbl', ""<b class='bold'>In Progress</b>"");", r.Body)
        Assert.Matches("^\d+\|Fix\|" & w(5) & "\|", Var(r, "EventProcessRS"))
        Assert.Contains("Panel.AddComboItem(Panel.RequestFrm.OutcomeCmb, " & w(5) & ", 'Done');", r.Body)
        Dim who = CStr(Db.Scalar("SELECT username FROM dbo.users WHERE userid = @u", "u", uid))
        ' The history record ends with the date in the default en-US order and None; it starts
        ' with the step id, description, caption, event id and the user's name.
        Assert.Matches("\|\d+/\d+/\d{4}\|None$", Var(r, "EventHistoryRS"))
        Assert.StartsWith(step1 & "|it's fine|inside|Review|" & ev & "|" & who & "|", Var(r, "EventHistoryRS"))

        ' Done ends the workflow: Resolved, no open step, two steps in the history
        SaveRequest(b, cr, "Req" & cr, "Update", w, p, Processed(Var(r, "EventProcessRS"), w(5), "True", "fixed"), "CurrentEventID", ev)
        r = read()
        Assert.Contains("<b class='bold'>Resolved</b>", r.Body)
        Assert.Equal("", Var(r, "EventProcessRS"))
        Assert.Matches("\|Review\|.*::\d+\|fixed\|inside\|Fix\|", Var(r, "EventHistoryRS"))
    End Sub

    <Fact> Public Sub SaveRequestRefusesATakenTitleAndALockedForm()
        Dim uid As Integer
        Dim b = NewBrowser(uid)
        Dim w = Workflow(), p = Project()
        Dim cr = NewRequest(b, w, p)
        ' Counting events first lets the refused saves prove they added no workflow rows.
        Dim events = Db.Scalar("SELECT count(*) FROM dbo.event")
        ' a title another request has (in any case), on Insert: Exist, nothing saved
        Dim cr2 = Db.NextId("ChangeRequestID")
        ' The upper-cased copy of an existing title on Insert is refused as Exist, and neither the
        ' request nor an event is written.
        Dim r = SaveRequest(b, cr2, ("Req" & cr).ToUpper(), "Insert", w, p, "-1|Review|" & w(4) & "|x|||1|0|" & w(1) & "|1|true|false|Insert")
        Assert.Equal("Exist", r.Field("ActionType"))
        Assert.Equal("EXECUTED", r.Field("Flag"))
        Assert.Equal(0, CInt(Db.Scalar("SELECT count(*) FROM dbo.changerequest WHERE changerequestid = @c", "c", cr2)))
        Assert.Equal(events, Db.Scalar("SELECT count(*) FROM dbo.event"))

        ' the same user's other session holds the form's lock: nothing saved, the holder named
        Dim other As New Browser
        ' A second session of the same user tries to save while the first session holds the form's
        ' lock, so the reply names the holder and nothing is stored.
        other.Logon(CStr(Db.Scalar("SELECT username FROM dbo.users WHERE userid = @u", "u", uid)), "pw")
        r = SaveRequest(other, cr2, "New" & cr2, "Insert", w, p, "-1|Review|" & w(4) & "|x|||1|0|" & w(1) & "|1|true|false|Insert")
        Assert.Equal(Db.Scalar("SELECT username FROM dbo.users WHERE userid = @u", "u", uid), r.Field("RecordLockedBy"))
        Assert.Equal(0, CInt(Db.Scalar("SELECT count(*) FROM dbo.changerequest WHERE changerequestid = @c", "c", cr2)))
        Assert.Equal(events, Db.Scalar("SELECT count(*) FROM dbo.event"))
    End Sub

    <Fact> Public Sub ProcessRequestWritesListsEncodedTextAndDatesInTheUsersFormat()
        Dim uid As Integer
        ' The en-AU date format makes the history date come out day first.
        Dim b = NewBrowser(uid, "en-AU")
        Dim w = Workflow(), p = Project()
        Dim cr = NewRequest(b, w, p)
        Dim open = Var(b.Page("ProcessRequest.aspx?ChangeRequestID=" & cr), "EventProcessRS")
        SaveRequest(b, cr, "Req" & cr, "Update", w, p, Processed(open, w(4), "True", "ok"),
                    "CurrentEventID", CStr(Db.Scalar("SELECT eventid FROM dbo.changerequest WHERE changerequestid = @c", "c", cr)))
        ' Pins the Review step's date so the day-first order can be checked in the history.
        Db.Exec("UPDATE dbo.eventdetail SET dateofevent = '2024-03-25 12:00' WHERE eventdetailid = @e", "e", CInt(open.Split("|"c)(0)))
        Db.Exec("UPDATE dbo.changerequest SET title = @t WHERE changerequestid = @c", "t", "It's <b>", "c", cr)
        ' An extra step row on the same event shows up as a second open step, after Fix, in
        ' EventProcessRS.
        Db.Exec("INSERT INTO dbo.eventdetail (eventid, caption) SELECT eventid, 'Extra' FROM dbo.changerequest WHERE changerequestid = @c", "c", cr)
        Dim t = CStr(Db.Scalar("SELECT id FROM dbo.Web_AddTempDocument('x', 'text/plain', 't.txt', 1, '\x41')"))
        ' Passing a temporary document id in TempDocumentList makes the page delete that temporary
        ' row.
        Dim r = b.Page("ProcessRequest.aspx?ChangeRequestID=" & cr & "&TempDocumentList=" & t)
        Assert.Matches("^\d+\|Fix\|" & w(5) & "\|.*::\d+\|Extra\|0\|", Var(r, "EventProcessRS"))
        Assert.Equal(0, CInt(Db.Scalar("SELECT count(*) FROM dbo.tempdocument WHERE tempdocumentid = @t", "t", CInt(t))))
        Assert.Contains("TitleEdit.value = 'It\u0027s \u003cb\u003e';", r.Body)
        Assert.Contains("|Review|", Var(r, "EventHistoryRS"))
        Assert.Contains("|25/03/2024|None", Var(r, "EventHistoryRS"))
        ' Each combo is cut to its first option before the project's version, area and assignee
        ' are added; the assignee is the contact's first and last name.
        Assert.Contains("Panel.RequestFrm.VersionCmb.options.length = 1;" & vbCrLf & "Panel.AddComboItem(Panel.RequestFrm.VersionCmb, " & p(1) & ", '1.0');" & vbCrLf &
                        "Panel.RequestFrm.AreaCmb.options.length = 1;" & vbCrLf & "Panel.AddComboItem(Panel.RequestFrm.AreaCmb, " & p(2) & ", 'Core');" & vbCrLf &
                        "Panel.RequestFrm.AssignedToCmb.options.length = 1;" & vbCrLf & "Panel.AddComboItem(Panel.RequestFrm.AssignedToCmb, " & p(3) & ", 'Jane Doe');", r.Body)
    End Sub

    <Fact> Public Sub ProjectTreeFollowsTheUsersVisibleLevels()
        Dim uid As Integer
        Dim b = NewBrowser(uid)
        Dim w = Workflow(), p = Project()
        Dim v2 = Db.NextId("VersionID"), a2 = Db.NextId("AreaID"), r1 = Db.NextId("ChangeRequestID"), r2 = Db.NextId("ChangeRequestID")
        ' A second version and area with one request each, r2 in status 3, so the tree can be
        ' checked to separate them.
        Db.Exec("INSERT INTO dbo.projectversion (versionid, projectid, version) VALUES (@v, @p, '2.0')", "v", v2, "p", p(0))
        Db.Exec("INSERT INTO dbo.projectarea VALUES (@a, @p, 'Web')", "a", a2, "p", p(0))
        Db.Exec("INSERT INTO dbo.changerequest (changerequestid, title, requesttypeid, projectid, versionid, areaid, statusid) VALUES " &
                "(@r1, 'One <1>', @t, @p, @v, @a, 1), (@r2, 'Two', @t, @p, @v2, @a2, 3)",
                "r1", r1, "r2", r2, "t", w(0), "p", p(0), "v", p(1), "a", p(2), "v2", v2, "a2", a2)
        Dim tree = Function(q As String) b.Page("projectTreeWinF.aspx?ProjectID=" & p(0) & "&" & q).Body
        ' NodeObj takes the level, then project, version, area, type, status and request ids, with
        ' null for any level not reached yet.
        Dim pv = p(0) & ", " & p(1) & ", "

        ' Level 1 lists the project's versions; both 1.0 and 2.0 appear, and the selected node is
        ' expanded.
        Dim s = tree("CurrentNodeID=1")
        Assert.Contains("LNode = Panel.Tree.AddChild(Panel.Tree.SelectedNode, ""<b class='caption'>&nbsp;1.0</b>"", true);" & vbCrLf &
                        "LNode.NodeData = new Panel.NodeObj(2, " & pv & "null, null, null, null);" & vbCrLf & "LNode.Icon = 'images/IconVersion.gif';", s)
        Assert.Contains("new Panel.NodeObj(2, " & p(0) & ", " & v2 & ", null, null, null, null);", s)
        Assert.Contains("Panel.Tree.ExpandNode(Panel.Tree.SelectedNode);", s)
        s = tree("CurrentNodeID=2&VersionID=" & p(1))
        Assert.Contains("new Panel.NodeObj(3, " & pv & p(2) & ", null, null, null);", s)
        ' Under version 1.0 only Core shows, since the Web area is used only by the request at
        ' 2.0.
        Assert.DoesNotContain("Web", s)
        s = tree("CurrentNodeID=3&VersionID=" & p(1) & "&AreaID=" & p(2))
        Assert.Contains("new Panel.NodeObj(4, " & pv & p(2) & ", " & w(0) & ", null, null);", s)
        s = tree("CurrentNodeID=4&VersionID=" & p(1) & "&AreaID=" & p(2) & "&RequestTypeID=" & w(0))
        Assert.Contains("&nbsp;New</b>", s)
        Assert.Contains("new Panel.NodeObj(5, " & pv & p(2) & ", " & w(0) & ", 1, null);", s)
        s = tree("CurrentNodeID=5&VersionID=" & p(1) & "&AreaID=" & p(2) & "&RequestTypeID=" & w(0) & "&StatusID=1")
        ' The page writes &, < and > as \x escapes; the test decodes them to find the title, which
        ' is HTML-escaped and added as a leaf.
        Assert.Contains("&nbsp;One &lt;1&gt;</b>"", false);", s.Replace("\x26", "&").Replace("\x3C", "<").Replace("\x3E", ">"))
        Assert.Contains("new Panel.NodeObj(6, " & pv & p(2) & ", " & w(0) & ", 1, " & r1 & ");" & vbCrLf & "LNode.Icon = 'images/IconRequest.gif';" & vbCrLf &
                        "LNode.PageLink = 'javascript:GetChangeRequest()';", s)
        ' r2 has status 3, so it is left out under status 1.
        Assert.DoesNotContain(", " & r2 & ");", s)

        ' hidden levels are skipped: version, then request type, then the requests
        Db.Exec("UPDATE dbo.nodelevel SET visible = false WHERE userid = @u AND nodeid IN (3, 5)", "u", uid)
        s = tree("CurrentNodeID=2&VersionID=" & v2)
        ' From a version the next visible level is 4, the request type, with the area slot null.
        Assert.Contains("new Panel.NodeObj(4, " & p(0) & ", " & v2 & ", null, " & w(0) & ", null, null);", s)
        s = tree("CurrentNodeID=4&VersionID=" & v2 & "&RequestTypeID=" & w(0))
        ' With status hidden too, requests hang directly under the type.
        Assert.Contains("new Panel.NodeObj(6, " & p(0) & ", " & v2 & ", null, " & w(0) & ", null, " & r2 & ");", s)
        ' a project without requests gives no nodes
        Assert.DoesNotContain("AddChild", b.Page("projectTreeWinF.aspx?ProjectID=-9&CurrentNodeID=1").Body)
    End Sub
End Class
