' Search and documents, run behind the expiry check.
Public Class DocsTests
    ''' <summary>
    ''' Body that GetTempFile.aspx and GetFile.aspx send when the ID and file name do not match a
    ''' stored document; the tests compare whole bodies against it.
    ''' </summary>
    Private Const Missing = "<script>alert('Error. file does not exist.');</script>"

    ' Change requests 1999999001.. with the titles and creation times given; earlier ones of these tests go first.
    Private Shared Sub Requests(ParamArray rows() As Object)
        ' Rows from earlier runs are cleared first, so only the rows inserted here can match. Rows
        ' dated before 1990 are cleared too, because the date searches below look at March 1980.
        Db.Exec("DELETE FROM dbo.changerequest WHERE changerequestid > 1999999000 OR datecreated < '1990-01-01'")
        ' rows holds title, date pairs, and i \ 2 numbers each pair: i = 0 gets 1999999001 and i =
        ' 2 gets 1999999002. A trailing odd item is ignored.
        For i = 0 To rows.Length - 2 Step 2
            Db.Exec("INSERT INTO dbo.changerequest (changerequestid, title, datecreated) VALUES (@i, @t, @d)",
                    "i", 1999999001 + i \ 2, "t", rows(i), "d", rows(i + 1))
        Next
    End Sub

    ' The IDs FrmResult lists (of those made by Requests when mine), as "1 2 ..." (1 = 1999999001), or "none".
    Private Shared Function Search(b As Browser, field As Integer, condition As Integer, value As String,
                                   Optional value2 As String = "", Optional mine As Boolean = True) As String
        ' Field 1 is the title (string), 2 the ID (number) and 3 the creation date. Conditions 1
        ' to 4 mean different things for each field, as listed in the test below.
        Dim r = b.Page("FrmResult.aspx", "SearchField", field.ToString(), "SearchCondition", condition.ToString(),
                       "SearchValue", value, "SearchValue2", value2, "FormSelected", "")
        Assert.True(r.Status = 200, r.ToString())
        ' IDs are read from each row's SetSelection onclick, in page order.
        Dim ids = Regex.Matches(r.Body, "SetSelection\(this, (\d+)\)").Cast(Of Match).Select(Function(m) CLng(m.Groups(1).Value))
        ' An empty result must also be flagged to the page script as not loaded.
        If ids.Count = 0 Then
            Assert.Contains("var DataLoaded = false;", r.Body)
            Return "none"
        End If
        ' The script's FirstID must be the first row's ID.
        Assert.Contains("var DataLoaded = true;" & vbCrLf & "var FirstID = " & ids(0) & ";", r.Body)
        ' With mine False, no IDs are dropped, so any other matching row shows up as an extra
        ' (negative) number and fails the equality. For example, 1999999002 becomes "2".
        Return String.Join(" ", ids.Where(Function(i) Not mine OrElse i > 1999999000).Select(Function(i) i - 1999999000))
    End Function

    ''' <summary>
    ''' The content type sent here is the one GetTempFile and GetFile must hand back later.
    ''' </summary>
    Private Shared Function Upload(b As Browser, fileName As String, data As Byte()) As Reply
        Return b.Upload("DlgDocumentUpload.aspx", "UploadFile", fileName, "application/x-rx", data)
    End Function

    <Fact> Public Sub FrmResultListsTheMatchingRequestsUnderTheDefinitionsHeaders()
        Dim u = Db.Unique("Srch")
        ' The first title holds markup characters so the row check can prove the title is
        ' HTML-encoded.
        Requests(u & " <b>&", New Date(1980, 3, 2, 9, 0, 0), u & " two", New Date(1980, 3, 5, 15, 0, 0))
        Dim b = Browser.Admin()
        ' Without search fields, no data is loaded and no header row is drawn.
        Dim r = b.Page("FrmResult.aspx")
        Assert.Contains("var DataLoaded = false;", r.Body)
        Assert.DoesNotContain("<th", r.Body)
        ' Title (1) begins with (2) u matches both inserted rows.
        r = b.Page("FrmResult.aspx", "SearchField", "1", "SearchCondition", "2", "SearchValue", u, "FormSelected", "RequestFrm")
        For Each h In {"ID", "Title", "Date created"}
            Assert.Contains("<th align='left' height=22 width='60%'><b class='caption'>&nbsp;" & h & "</b></th>", r.Body)
        Next
        Assert.Contains("var DataLoaded = true;" & vbCrLf & "var FirstID = 1999999001;", r.Body)
        Assert.Contains("<tr id='FirstRow' bgcolor='white' style='CURSOR: pointer' onclick=""SetSelection(this, 1999999001);"">" & vbCrLf &
                        "<td width='60%'><b class='main'>1999999001</b></td>" & vbCrLf &
                        "<td width='60%'><b class='main'>" & u & " &lt;b&gt;&amp;</b></td>" & vbCrLf &
                        "<td width='60%'><b class='main'>3/2/1980 9:00:00 AM</b></td>", r.Body)
        Assert.Contains("onclick=""SetSelection(this, 1999999002);""", r.Body)
        ' The selected form comes back unchanged in its hidden field.
        Assert.Equal("RequestFrm", r.Field("FormSelected"))
    End Sub

    <Fact> Public Sub EachConditionNarrowsStringNumberAndDateSearches()
        Dim u = Db.Unique("Cond")
        ' Rows 1 and 3 share the ending "x". The dates are 2, 5 and 9 March 1980.
        Requests("A" & u & "x", New Date(1980, 3, 2, 9, 0, 0), "B" & u & "y", New Date(1980, 3, 5, 15, 0, 0),
                 "C" & u & "x", New Date(1980, 3, 9, 0, 30, 0))
        Dim b = Browser.Admin()
        ' The offset set at logon is replaced by 0 so that whole-day searches line up with the
        ' stored times.
        b.SetSession("TimeOffSet", "0")
        ' string: equals (any case), begins with, contains
        Assert.Equal("1", Search(b, 1, 1, "a" & u & "X", mine:=False))
        Assert.Equal("2", Search(b, 1, 2, "B" & u, mine:=False))
        Assert.Equal("1 3", Search(b, 1, 3, u & "x", mine:=False))
        ' u alone equals no full title.
        Assert.Equal("none", Search(b, 1, 1, u))
        ' number: equals, from, up to, between; an empty value searches with NULL
        Assert.Equal("2", Search(b, 2, 1, "1999999002", mine:=False))
        Assert.Equal("2 3", Search(b, 2, 2, "1999999002", mine:=False))
        ' mine stays True because other requests with lower IDs also fall at or below the bound.
        Assert.Equal("1 2", Search(b, 2, 3, "1999999002"))
        Assert.Equal("1 2", Search(b, 2, 4, "1999999001", "1999999002", mine:=False))
        ' An empty value compares with NULL, so nothing matches. The same holds for an empty
        ' second bound of between.
        Assert.Equal("none", Search(b, 2, 1, ""))
        Assert.Equal("none", Search(b, 2, 4, "1999999001", ""))
        ' date in the user's format: the whole day, from, up to, between
        Assert.Equal("2", Search(b, 3, 1, "03/05/1980", mine:=False))
        Assert.Equal("2 3", Search(b, 3, 2, "03/05/1980"))
        Assert.Equal("1 2", Search(b, 3, 3, "03/05/1980", mine:=False))
        Assert.Equal("1 2", Search(b, 3, 4, "03/02/1980", "03/05/1980", mine:=False))
        Assert.Equal("none", Search(b, 3, 1, ""))
        ' In en-AU the day comes first, so 09/03/1980 is 9 March: row 3, at 00:30.
        b.SetSession("DateFormat", "en-AU")
        Assert.Equal("3", Search(b, 3, 1, "09/03/1980", mine:=False))
        Assert.Equal("2 3", Search(b, 3, 4, "05/03/1980", "09/03/1980", mine:=False))
    End Sub

    <Fact> Public Sub UploadKeepsATempDocumentThatGetTempFileReturns()
        Dim b = Browser.Admin()
        ' 300 bytes run through every byte value and wrap at 256, which checks an exact binary
        ' round trip.
        Dim data = Enumerable.Range(0, 300).Select(Function(i) CByte(i Mod 256)).ToArray()
        ' The folder part of the path is dropped, so the name kept is "a b.bin".
        Dim r = Upload(b, "C:\My files\a b.bin", data)
        Assert.Equal("EXECUTED", r.Field("Flag"))
        Assert.Equal("a b.bin", r.Field("DocumentName"))
        Assert.Equal("1", r.Field("UserID"))
        Dim id = r.Field("TempDocumentID")
        ' In the query, "+" decodes to the space in the stored name.
        Dim g = b.Page("GetTempFile.aspx?ID=" & id & "&Filename=a+b.bin")
        Assert.Equal(data, g.Bytes)
        Assert.StartsWith("application/x-rx", g.ContentType)
        Assert.Equal("inline; filename=a b.bin", g.Header("Content-Disposition"))
        Assert.Equal(Missing, b.Page("GetTempFile.aspx?ID=" & id & "&Filename=other.bin").Body)
        ' id is a string, so + adds numerically before & joins. The ID becomes 1000 higher while
        ' the name stays correct.
        Assert.Equal(Missing, b.Page("GetTempFile.aspx?ID=" & id + 1000 & "&Filename=a+b.bin").Body)
    End Sub

    <Fact> Public Sub ClearTempDocumentRemovesTheListedTempDocuments()
        Dim b = Browser.Admin()
        Dim ids = {"x.txt", "y.txt", "z.txt"}.Select(Function(n) Upload(b, n, {1, 2, 3}).Field("TempDocumentID")).ToArray()
        ' The "|" list names only the first two uploads; the third must survive.
        Assert.Equal(200, b.Page("ClearTempDocument.aspx?TempDocumentList=" & ids(0) & "|" & ids(1)).Status)
        Assert.Equal(Missing, b.Page("GetTempFile.aspx?ID=" & ids(0) & "&Filename=x.txt").Body)
        Assert.Equal(Missing, b.Page("GetTempFile.aspx?ID=" & ids(1) & "&Filename=y.txt").Body)
        Assert.Equal({CByte(1), CByte(2), CByte(3)}, b.Page("GetTempFile.aspx?ID=" & ids(2) & "&Filename=z.txt").Bytes)
        Dim r = b.Page("ProcessDocumentUpload.aspx")
        Assert.Equal(200, r.Status)
        Assert.Contains("<body>", r.Body)
    End Sub

    <Fact> Public Sub GetFileReturnsADocumentAttachedThroughSaveProjectFrm()
        Dim b = Browser.Admin()
        Dim data = Text.Encoding.UTF8.GetBytes("project plan" & vbCrLf)
        Dim t = Upload(b, "plan.txt", data).Field("TempDocumentID")
        ' IDs are drawn from the same sequence the pages use, so the new project and document
        ' cannot clash with existing ones.
        Dim p = CStr(Db.NextId("ProjectID"))
        Dim d = CStr(Db.NextId("DocumentID"))
        ' Only ActionType and DocumentRS change between saves; the other project fields stay
        ' empty.
        Dim save = Function(action As String, doc As String) b.Page("SaveProjectFrm.aspx", "RSPrimaryID", p, "ProjectName", Db.Unique("Doc"),
            "ActionType", action, "ProjectType", "-1", "Description", "", "ClientRS", "", "AreaRS", "", "VersionRS", "", "ContactRS", "",
            "UserRS", "", "DocumentRS", doc)
        ' The record gives the document ID, the temp document ID, 0, 0, the file name, the
        ' description, two empty fields and the action.
        Dim r = save("Insert", d & "|" & t & "|0|0|plan.txt|The plan|||Insert")
        Assert.Equal("EXECUTED", r.Field("Flag"))
        Dim g = b.Page("GetFile.aspx?ID=" & d & "&Filename=plan.txt")
        Assert.Equal(data, g.Bytes)
        Assert.StartsWith("application/x-rx", g.ContentType)
        Assert.Equal("inline; filename=plan.txt", g.Header("Content-Disposition"))
        ' Saving moves the temp document into the project, so GetTempFile no longer finds it.
        Assert.Equal(Missing, b.Page("GetTempFile.aspx?ID=" & t & "&Filename=plan.txt").Body)
        ' After saving, the listing shows -1 in place of the temp ID, the user admin, a date and
        ' "None".
        Assert.Matches("var DocumentRS = '" & d & "\|-1\|0\|0\|plan.txt\|The plan\|admin\|\d+/\d+/\d{4}\|None';",
                       b.Page("ProcessProject.aspx?ProjectID=" & p).Body)
        ' Update keeps the file with the new description; Delete removes it
        save("Update", d & "|-1|0|0|plan.txt|Revised|||Update")
        Assert.Contains("|plan.txt|Revised|admin|", b.Page("ProcessProject.aspx?ProjectID=" & p).Body)
        Assert.Equal(data, b.Page("GetFile.aspx?ID=" & d & "&Filename=plan.txt").Bytes)
        ' The same record with the action Delete removes the stored file.
        save("Update", d & "|-1|0|0|plan.txt|Revised|||Delete")
        Assert.Equal(Missing, b.Page("GetFile.aspx?ID=" & d & "&Filename=plan.txt").Body)
    End Sub
End Class
