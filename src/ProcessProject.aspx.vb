''' <summary>
''' Loads one project, chosen by the ProjectID query-string value, and turns its details and related
''' lists into strings that the page markup reads during Page.DataBind. Page_Load first runs a
''' cleanup stored procedure once for each id in TempDocumentList. It then fills one DataSet table
''' per stored procedure (detail, clients, areas, versions, contacts, users, documents, change
''' requests) and flattens each table into a record string, with "|" between fields and "::" between
''' rows. The project detail becomes JavaScript statements instead, and the project name is escaped
''' by JsStringEncode on the way. Every command runs on the connection held in Session("DBCon"), and
''' all date columns except VersionDate are formatted by PharseDate using Session("DateFormat").
''' </summary>
Public Class ProcessProject
    Inherits ProjectTemplateFrm
    ''' <summary>
    ''' JavaScript statements that fill the project form's id, name, type and description fields.
    ''' The detail loop reassigns this on every row, so only the last row's values remain, and it
    ''' stays Nothing when the detail query returns no rows.
    ''' </summary>
    Protected ProjectDetail As String
    ''' <summary>
    ''' Raw description text of the project. The generated script does not embed it; at runtime it
    ''' copies the text from the ProjectDescription field of the ProcessProject form.
    ''' </summary>
    Protected ProjectDescription As String
    ''' <summary>
    ''' This and the record strings below share one layout: fields joined by "|", rows joined by
    ''' "::", no separator before the first row, and nothing at all when the query returns no rows.
    ''' </summary>
    Protected AreaRS As String
    Protected VersionRS As String
    Protected ProjectContactRS As String
    Protected ProjectUserRS As String
    Protected DocumentRS As String
    Protected ChangeRequestRS As String
    ''' <summary>
    ''' Page_Load only ever sets this to an empty string and writes no rows into it.
    ''' </summary>
    Protected ContactClientContactRS As String
	''' <summary>
	''' One record per client linked to the project, in the order
	''' ProjectClientID|ProjectID|ClientID|None.
	''' </summary>
	Protected ClientRS As String
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    ''' <summary>
    ''' Runs on Init, before Page_Load, and only calls the empty designer stub InitializeComponent.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' Queries run in a fixed sequence, each adding a named table to ProjectDetailDS, and each
    ''' table is flattened straight after its Fill. Page.DataBind comes last so the markup sees the
    ''' finished strings.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ClientCmd, AreaCmd, VersionCmd, ProjectContactCmd, ProjectUserCmd, DocumentCmd, ChangeRequestCmd, ContactCmd As SqlClient.SqlCommand
        Dim ProjectDetailCmd As Object
        Dim ClientParams, AreaParams, VersionParams, ProjectDetailParams, ProjectContactParams, ProjectUserParams, DocumentParams, ChangeRequestParams, ContactParams As SqlClient.SqlParameter
        Dim ProjectDetailDataAdapter, ClientDataAdapter, AreaDataAdapter, VersionDataAdapter As SqlClient.SqlDataAdapter
        Dim VersionDateStr, ExpectedCommencementStr, DateCommencedStr, ExpectedCompletionStr, DateCompletedStr, ProjectContactStartDate, ProjectContactFinishDate, DocumentDateAttached As String
        Dim ProjectDetailDS As DataSet
        Dim ContactDS As DataSet
        Dim ProjectContactDataAdapter, ProjectUserDataAdapter, DocumentDataAdapter, ChangeRequestDataAdapter, ContactDataAdapter As SqlClient.SqlDataAdapter
        Dim lngClientI As Integer
        Dim i As Integer
        Dim arrTempDocument As String()
        Dim strTempList As String
        Dim lngTempDocument As Integer
        Dim ClearTempDocumentCmd As SqlClient.SqlCommand
        Dim ClearTempDocumentParams As SqlClient.SqlParameter

        'Check if there Is a temp document, to be deleted.
        If CType(Request.QueryString("TempDocumentList"), String) <> "" Then
            ' Session("DBCon") must hold an open SqlConnection here, because ExecuteNonQuery does
            ' not open a closed connection the way SqlDataAdapter.Fill does.
            ClearTempDocumentCmd = New SqlClient.SqlCommand("Document_ClearTempDocument_ByTempDocumentID", Session("DBCon"))
            ClearTempDocumentCmd.CommandType = CommandType.StoredProcedure

            'More than one document should be passed at the same time.
            strTempList = CType(Request.QueryString("TempDocumentList"), String)
            ' A list such as "3|7" splits into two elements, and the stored procedure then runs
            ' twice, first with 3 and then with 7.
            arrTempDocument = Split(strTempList, "|")

            For lngTempDocument = 0 To UBound(arrTempDocument)
                ClearTempDocumentParams = New SqlClient.SqlParameter("@TempDocumentID", SqlDbType.Int)
                ' The element is still a string; it is converted to Int when the command executes,
                ' so an element that is not a whole number, including one that is empty, makes the
                ' call throw.
                ClearTempDocumentParams.Value = arrTempDocument(lngTempDocument)
                ClearTempDocumentCmd.Parameters.Add(ClearTempDocumentParams)
                ClearTempDocumentCmd.ExecuteNonQuery()
                ' Without clearing, the next pass would add a second @TempDocumentID to the same
                ' command.
                ClearTempDocumentCmd.Parameters.Clear()
            Next
        End If

        ProjectDetailDS = New DataSet
        ProjectDetailCmd = New SqlClient.SqlCommand("Web_Project_GetDetail_ByProjectID", Session("DBCon"))
		ProjectDetailCmd.CommandType = CommandType.StoredProcedure
		ProjectDetailParams = New SqlClient.SqlParameter("@ProjectID", SqlDbType.Int)
		' The query-string text is passed as is; every later query reuses the same ProjectID
		' value.
		ProjectDetailParams.Value = Request.QueryString("ProjectID")
		ProjectDetailCmd.Parameters.Add(ProjectDetailParams)
		ProjectDetailDataAdapter = New SqlClient.SqlDataAdapter(ProjectDetailCmd)
		' All project queries fill this one DataSet under different table names, and later loops
		' look the tables up by those names.
		ProjectDetailDataAdapter.Fill(ProjectDetailDS, "Detail")
		For i = 0 To ProjectDetailDS.Tables("Detail").Rows.Count - 1
            ' For ProjectID 12 named "O'Neil" this yields "Panel.ProjectFrm.RSPrimaryID.value =
            ' 12;" and "Panel.ProjectFrm.ProjectNameEdit.value = 'O\'Neil';" on separate lines.
            ProjectDetail = "Panel.ProjectFrm.RSPrimaryID.value = " & ProjectDetailDS.Tables("Detail").Rows(i)("ProjectID").ToString & ";" & vbNewLine & "Panel.ProjectFrm.ProjectNameEdit.value = '" & JsStringEncode(ProjectDetailDS.Tables("Detail").Rows(i)("ProjectName").ToString) & "';" & vbNewLine
            If ProjectDetailDS.Tables("Detail").Rows(i)("ProjectType").ToString <> "" Then
                ProjectDetail &= "Panel.SetValue(Panel.ProjectFrm.ProjectTypeCmb, " & ProjectDetailDS.Tables("Detail").Rows(i)("ProjectType").ToString & ");" & vbNewLine
            Else
                ' An empty ProjectType, which includes a database null because DBNull.ToString
                ' gives "", selects -1 in the type combo.
                ProjectDetail &= "Panel.SetValue(Panel.ProjectFrm.ProjectTypeCmb, -1);" & vbNewLine
            End If

			' The description is read from a form field at runtime rather than written into the
			' script, so its text never passes through JsStringEncode.
			ProjectDetail &= "Panel.ProjectFrm.ProjectDescriptionEdit.value = document.ProcessProject.ProjectDescription.value;" & vbNewLine
			ProjectDescription = ProjectDetailDS.Tables("Detail").Rows(i)("Description").ToString
        Next

		'Lookup for Client 1st...
		ClientCmd = New SqlClient.SqlCommand("Web_Project_GetClient_ByProjectID", Session("DBCon"))
		ClientCmd.CommandType = CommandType.StoredProcedure
		ClientParams = New SqlClient.SqlParameter("@ProjectID", SqlDbType.Int)
		ClientParams.Value = Request.QueryString("ProjectID")
		ClientCmd.Parameters.Add(ClientParams)
		ClientDataAdapter = New SqlClient.SqlDataAdapter(ClientCmd)
		ClientDataAdapter.Fill(ProjectDetailDS, "Client")

		ClientRS = ""

		For i = 0 To ProjectDetailDS.Tables("Client").Rows.Count - 1
			If ClientRS <> "" Then
				ClientRS &= "::"
			End If

			' Two client rows give, for example, "1|12|40|None::2|12|41|None".
			ClientRS &= ProjectDetailDS.Tables("Client").Rows(i)("ProjectClientID").ToString & "|" & ProjectDetailDS.Tables("Client").Rows(i)("ProjectID").ToString & "|" & ProjectDetailDS.Tables("Client").Rows(i)("ClientID").ToString & "|None"
		Next

		AreaCmd = New SqlClient.SqlCommand("Web_Project_GetArea_ByProjectID", Session("DBCon"))
		AreaCmd.CommandType = CommandType.StoredProcedure
		AreaParams = New SqlClient.SqlParameter("@ProjectID", SqlDbType.Int)
		AreaParams.Value = Request.QueryString("ProjectID")
		AreaCmd.Parameters.Add(AreaParams)
		AreaDataAdapter = New SqlClient.SqlDataAdapter(AreaCmd)
		AreaDataAdapter.Fill(ProjectDetailDS, "Area")

		AreaRS = ""

		For i = 0 To ProjectDetailDS.Tables("Area").Rows.Count - 1
			If AreaRS <> "" Then
				AreaRS &= "::"
			End If

			' Areas "North" and "South" with ids 5 and 6 on project 12 give
			' "5|12|North|None::6|12|South|None".
			AreaRS &= ProjectDetailDS.Tables("Area").Rows(i)("AreaID").ToString & "|" & ProjectDetailDS.Tables("Area").Rows(i)("ProjectID").ToString & "|" & ProjectDetailDS.Tables("Area").Rows(i)("Area").ToString & "|None"
		Next

		VersionCmd = New SqlClient.SqlCommand("Web_Project_GetVersion_ByProjectID", Session("DBCon"))
		VersionCmd.CommandType = CommandType.StoredProcedure
		VersionParams = New SqlClient.SqlParameter("@ProjectID", SqlDbType.Int)
		VersionParams.Value = Request.QueryString("ProjectID")
		VersionCmd.Parameters.Add(VersionParams)
		VersionDataAdapter = New SqlClient.SqlDataAdapter(VersionCmd)
		VersionDataAdapter.Fill(ProjectDetailDS, "Version")

		VersionRS = ""

		For i = 0 To ProjectDetailDS.Tables("Version").Rows.Count - 1
			If VersionRS <> "" Then
				VersionRS &= "::"
			End If

			'ExpectedCommencement
			'DateCommenced
			'ExpectedCompletion
			'DateCompleted

			ExpectedCommencementStr = ""
			' A null date column turns into "" through ToString, so the empty field is kept rather
			' than passing a DBNull to PharseDate.
			If ProjectDetailDS.Tables("Version").Rows(i)("ExpectedCommencement").ToString <> "" Then
				ExpectedCommencementStr = PharseDate(ProjectDetailDS.Tables("Version").Rows(i)("ExpectedCommencement"), Session("DateFormat"))
			End If

			DateCommencedStr = ""
			If ProjectDetailDS.Tables("Version").Rows(i)("DateCommenced").ToString <> "" Then
				DateCommencedStr = PharseDate(ProjectDetailDS.Tables("Version").Rows(i)("DateCommenced"), Session("DateFormat"))
			End If

			ExpectedCompletionStr = ""
			If ProjectDetailDS.Tables("Version").Rows(i)("ExpectedCompletion").ToString <> "" Then
				ExpectedCompletionStr = PharseDate(ProjectDetailDS.Tables("Version").Rows(i)("ExpectedCompletion"), Session("DateFormat"))
			End If

			DateCompletedStr = ""
			If ProjectDetailDS.Tables("Version").Rows(i)("DateCompleted").ToString <> "" Then
				DateCompletedStr = PharseDate(ProjectDetailDS.Tables("Version").Rows(i)("DateCompleted"), Session("DateFormat"))
			End If

			' Ten fields per record: VersionID, Version, the unformatted VersionDate, the four
			' formatted dates, InternalNotes, Description and the literal None.
			VersionRS &= ProjectDetailDS.Tables("Version").Rows(i)("VersionID").ToString & "|" & ProjectDetailDS.Tables("Version").Rows(i)("Version").ToString & "|" & ProjectDetailDS.Tables("Version").Rows(i)("VersionDate").ToString & "|" & ExpectedCommencementStr & "|" & DateCommencedStr & "|" & ExpectedCompletionStr & "|" & DateCompletedStr & "|" & ProjectDetailDS.Tables("Version").Rows(i)("InternalNotes").ToString & "|" & ProjectDetailDS.Tables("Version").Rows(i)("Description").ToString & "|None"
		Next

		ProjectContactCmd = New SqlClient.SqlCommand("Web_Project_GetProjectContact_ByProjectID", Session("DBCon"))
		ProjectContactCmd.CommandType = CommandType.StoredProcedure
		ProjectContactParams = New SqlClient.SqlParameter("@ProjectID", SqlDbType.Int)
		ProjectContactParams.Value = Request.QueryString("ProjectID")
		ProjectContactCmd.Parameters.Add(ProjectContactParams)
		ProjectContactDataAdapter = New SqlClient.SqlDataAdapter(ProjectContactCmd)
		ProjectContactDataAdapter.Fill(ProjectDetailDS, "ProjectContact")

		' ProjectContactRS is not reset before this loop, so it starts from whatever the field
		' already holds.
		For i = 0 To ProjectDetailDS.Tables("ProjectContact").Rows.Count - 1
			If ProjectContactRS <> "" Then
				ProjectContactRS &= "::"
			End If

            'DateStarted
            'DateFinished

            ProjectContactStartDate = ""
            If Not ProjectDetailDS.Tables("ProjectContact").Rows(i)("DateStarted").ToString = "" Then
                ProjectContactStartDate = PharseDate(ProjectDetailDS.Tables("ProjectContact").Rows(i)("DateStarted"), Session("DateFormat"))
            End If

            ProjectContactFinishDate = ""
            If Not ProjectDetailDS.Tables("ProjectContact").Rows(i)("DateFinished").ToString = "" Then
                ' Unlike DateStarted, this value is first turned into text and converted back with
                ' CDate before formatting.
                ProjectContactFinishDate = PharseDate(CDate(ProjectDetailDS.Tables("ProjectContact").Rows(i)("DateFinished").ToString), Session("DateFormat"))
            End If

			' In this record None is the eighth field and ContactName follows it as the ninth,
			' unlike the other record strings, where None comes last.
			ProjectContactRS &= ProjectDetailDS.Tables("ProjectContact").Rows(i)("ProjectContactID").ToString & "|" & ProjectDetailDS.Tables("ProjectContact").Rows(i)("ProjectID").ToString & "|" & ProjectDetailDS.Tables("ProjectContact").Rows(i)("ClientID").ToString & "|" & ProjectDetailDS.Tables("ProjectContact").Rows(i)("ClientContactID").ToString & "|" & ProjectDetailDS.Tables("ProjectContact").Rows(i)("Role").ToString & "|" & ProjectContactStartDate & "|" & ProjectContactFinishDate & "|None|" & ProjectDetailDS.Tables("ProjectContact").Rows(i)("ContactName").ToString
		Next

		ProjectUserCmd = New SqlClient.SqlCommand("Web_Project_GetProjectUser_ByProjectID", Session("DBCon"))
		ProjectUserCmd.CommandType = CommandType.StoredProcedure
		ProjectUserParams = New SqlClient.SqlParameter("@ProjectID", SqlDbType.Int)
		ProjectUserParams.Value = Request.QueryString("ProjectID")
		ProjectUserCmd.Parameters.Add(ProjectUserParams)
		ProjectUserDataAdapter = New SqlClient.SqlDataAdapter(ProjectUserCmd)
		ProjectUserDataAdapter.Fill(ProjectDetailDS, "ProjectUser")

		For i = 0 To ProjectDetailDS.Tables("ProjectUser").Rows.Count - 1
			If ProjectUserRS <> "" Then
				ProjectUserRS &= "::"
			End If

            'DateStarted
            'DateFinished

            ProjectContactStartDate = ""
            ' The date variables from the contact loop are reused here and reset to "" on each
            ' row, so a user row never keeps a previous row's dates.
            If Not ProjectDetailDS.Tables("ProjectUser").Rows(i)("DateStarted").ToString = "" Then
                ProjectContactStartDate = PharseDate(ProjectDetailDS.Tables("ProjectUser").Rows(i)("DateStarted"), Session("DateFormat"))
            End If

            ProjectContactFinishDate = ""
            If Not ProjectDetailDS.Tables("ProjectUser").Rows(i)("DateFinished").ToString = "" Then
                ProjectContactFinishDate = PharseDate(ProjectDetailDS.Tables("ProjectUser").Rows(i)("DateFinished"), Session("DateFormat"))
            End If

            ' Field order is ProjectUserID, ProjectID, ClientContactID, start date, finish date,
            ' VisibleToClient, Role and None.
            ProjectUserRS &= ProjectDetailDS.Tables("ProjectUser").Rows(i)("ProjectUserID").ToString & "|" & ProjectDetailDS.Tables("ProjectUser").Rows(i)("ProjectID").ToString & "|" & ProjectDetailDS.Tables("ProjectUser").Rows(i)("ClientContactID").ToString & "|" & ProjectContactStartDate & "|" & ProjectContactFinishDate & "|" & ProjectDetailDS.Tables("ProjectUser").Rows(i)("VisibleToClient").ToString & "|" & ProjectDetailDS.Tables("ProjectUser").Rows(i)("Role").ToString & "|None"
		Next

		DocumentCmd = New SqlClient.SqlCommand("Web_Project_GetDocument_ByProjectID", Session("DBCon"))
		DocumentCmd.CommandType = CommandType.StoredProcedure
		DocumentParams = New SqlClient.SqlParameter("@ProjectID", SqlDbType.Int)
		DocumentParams.Value = Request.QueryString("ProjectID")
		DocumentCmd.Parameters.Add(DocumentParams)
		DocumentDataAdapter = New SqlClient.SqlDataAdapter(DocumentCmd)
		DocumentDataAdapter.Fill(ProjectDetailDS, "Document")

		DocumentRS = ""

		For i = 0 To ProjectDetailDS.Tables("Document").Rows.Count - 1
			If DocumentRS <> "" Then
				DocumentRS &= "::"
			End If

			'DocumentDateAttached

			DocumentDateAttached = ""
			If ProjectDetailDS.Tables("Document").Rows(i)("DateAttached").ToString <> "" Then
				DocumentDateAttached = PharseDate(ProjectDetailDS.Tables("Document").Rows(i)("DateAttached"), Session("DateFormat"))
			End If
			' The second field is always the literal -1, followed by VersionID, ChangeRequestID,
			' FileName, Description, AttachedBy, the formatted DateAttached and None.
			DocumentRS &= ProjectDetailDS.Tables("Document").Rows(i)("DocumentID").ToString & "|-1|" & ProjectDetailDS.Tables("Document").Rows(i)("VersionID").ToString & "|" & ProjectDetailDS.Tables("Document").Rows(i)("ChangeRequestID").ToString & "|" & ProjectDetailDS.Tables("Document").Rows(i)("FileName").ToString & "|" & ProjectDetailDS.Tables("Document").Rows(i)("Description").ToString & "|" & ProjectDetailDS.Tables("Document").Rows(i)("AttachedBy").ToString & "|" & DocumentDateAttached & "|None"
		Next

		ChangeRequestCmd = New SqlClient.SqlCommand("Web_Project_ListChangeRequest_ByProjectID", Session("DBCon"))
		ChangeRequestCmd.CommandType = CommandType.StoredProcedure
		ChangeRequestParams = New SqlClient.SqlParameter("@ProjectID", SqlDbType.Int)
		ChangeRequestParams.Value = Request.QueryString("ProjectID")
		ChangeRequestCmd.Parameters.Add(ChangeRequestParams)
		ChangeRequestDataAdapter = New SqlClient.SqlDataAdapter(ChangeRequestCmd)
		ChangeRequestDataAdapter.Fill(ProjectDetailDS, "ChangeRequest")

		ChangeRequestRS = ""

		For i = 0 To ProjectDetailDS.Tables("ChangeRequest").Rows.Count - 1
			If ChangeRequestRS <> "" Then
				ChangeRequestRS &= "::"
			End If

			' Change request records have three fields, ChangeRequestID|VersionID|Title, and no
			' trailing None.
			ChangeRequestRS &= ProjectDetailDS.Tables("ChangeRequest").Rows(i)("ChangeRequestID").ToString & "|" & ProjectDetailDS.Tables("ChangeRequest").Rows(i)("VersionID").ToString & "|" & ProjectDetailDS.Tables("ChangeRequest").Rows(i)("Title").ToString
		Next

		ContactCmd = New SqlClient.SqlCommand("Web_Project_ListContactClientContact_ByClientID", Session("DBCon"))
		ContactCmd.CommandType = CommandType.StoredProcedure
		ContactParams = New SqlClient.SqlParameter("@ClientID", SqlDbType.Int)
		ContactParams.Value = lngClientI
		ContactCmd.Parameters.Add(ContactParams)
		ContactDataAdapter = New SqlClient.SqlDataAdapter(ContactCmd)
		ContactDS = New DataSet
		' These contact rows go into a separate DataSet named Contact, not into ProjectDetailDS.
		ContactDataAdapter.Fill(ContactDS, "Contact")

		ContactClientContactRS = ""

        ' Evaluates the page's data-binding expressions, which is why every string above must
        ' already be set.
        Page.DataBind()
	End Sub

    ''' <summary>
    ''' Escapes text so it can sit inside a single- or double-quoted JavaScript string literal in an
    ''' inline script. The value must not be Nothing; the callers here pass ToString results.
    ''' </summary>
    Private Function JsStringEncode(ByVal value As String) As String
        ' Backslashes are doubled first so the backslashes added by later replacements are not
        ' doubled again; "a\b'c" becomes "a\\b\'c". Angle brackets become \x3C and \x3E so the
        ' text cannot form a closing script tag, and U+2028 and U+2029 are escaped because older
        ' JavaScript engines treat them as line breaks inside string literals.
        Return value.Replace("\", "\\").Replace("'", "\'").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace("<", "\x3C").Replace(">", "\x3E").Replace(ChrW(&H2028), "\u2028").Replace(ChrW(&H2029), "\u2029")
    End Function

End Class
