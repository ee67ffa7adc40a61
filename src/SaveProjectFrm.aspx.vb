''' <summary>
''' Handles the postback that saves a project and its related rows through SQL Server stored
''' procedures, using the connection held in Session("DBCon"). Page_Load first asks
''' Web_Project_CheckProjectIsUnique whether the submitted name clashes, then asks Web_CheckLock
''' whether the project record is locked. Only when both checks pass does it write the project
''' detail and the client, area, version, contact, user and document rows. Each table's rows arrive
''' as one delimited string in a posted form field and are split and sent one row per procedure
''' call. The outcome goes back to the browser through hidden inputs: ActionType becomes "Exist" on
''' a name clash, RecordLockedBy echoes the lock check, and Flag marks that the postback ran.
''' </summary>
Public Class SaveProjectFrm
    Inherits ProjectTemplateFrm
    Protected WithEvents RecordLockedBy As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents ActionType As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Its posted value is the project ID used by the name check, the lock check, the detail
    ''' procedure and every version and document row.
    ''' </summary>
    Protected WithEvents RSPrimaryID As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Set to "EXECUTED" at the end of every postback that runs to completion, whatever the outcome
    ''' was.
    ''' </summary>
    Protected WithEvents Flag As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Its posted value is checked for uniqueness and then saved by the detail procedure; both
    ''' procedures take it as VarChar(50).
    ''' </summary>
    Protected WithEvents ProjectName As System.Web.UI.HtmlControls.HtmlInputHidden

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Runs at Init, before Page_Load, and only forwards to the empty InitializeComponent.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Does all its work on postback; a first request leaves the hidden fields as rendered. The
    ''' stages are gated: a positive match count stops everything, a non-empty lock result stops the
    ''' writes, and otherwise each table is processed in a fixed order. The commands are given no
    ''' transaction, so each ExecuteNonQuery stands alone, and rows already sent stay as the
    ''' procedures left them if a later call throws. Session("DBCon") must already hold an open
    ''' SqlConnection, because nothing here opens it.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Page.IsPostBack Then

            Dim pActionType As String
            ' A single loop counter that each of the six record loops below reuses and restarts at
            ' 0.
            Dim i As Integer

            pActionType = Request.Form("ActionType")

            ' Name check: the procedure receives the project ID and name and reports through
            ' @NumberOfMatch, and any count above zero blocks the save.
            Dim checkCmd As New SqlClient.SqlCommand("Web_Project_CheckProjectIsUnique", CType(Session("DBCon"), SqlClient.SqlConnection))
            Dim checkProjectID As New SqlClient.SqlParameter
            Dim checkProjectName As New SqlClient.SqlParameter
            Dim numberOfMatch As New SqlClient.SqlParameter

            checkCmd.CommandType = CommandType.StoredProcedure
            checkProjectID = New SqlClient.SqlParameter("@ProjectID", SqlDbType.Int)
            ' Form text is assigned to an Int parameter and only converted when ExecuteNonQuery
            ' runs, so non-numeric text, including an empty field, makes that call throw.
            checkProjectID.Value = Request.Form("RSPrimaryID")
            checkCmd.Parameters.Add(checkProjectID)

            checkProjectName = New SqlClient.SqlParameter("@ProjectName", SqlDbType.VarChar, 50)
            checkProjectName.Value = Request.Form("ProjectName")
            checkCmd.Parameters.Add(checkProjectName)

            numberOfMatch = New SqlClient.SqlParameter("@NumberOfMatch", SqlDbType.Int)
            numberOfMatch.Direction = ParameterDirection.Output
            checkCmd.Parameters.Add(numberOfMatch)

            ' Executed only for its output parameter; the count is read back from the Parameters
            ' collection just below.
            checkCmd.ExecuteNonQuery()

            ' The Object value is compared late-bound. On a clash only ActionType changes: the
            ' lock check and every write are skipped, and RecordLockedBy is not touched in this
            ' request.
            If checkCmd.Parameters("@NumberOfMatch").Value > 0 Then
                Me.ActionType.Value = "Exist"
            Else
                ' Lock check keyed by the fixed name "ProjectFrm" and the project ID. The
                ' procedure returns text of up to 30 characters in @RecordLockedBy, and only an
                ' empty result lets the writes run.
                Dim cmdCheckLock As New SqlClient.SqlCommand("Web_CheckLock", CType(Session("DBCon"), SqlClient.SqlConnection))
                Dim iDName As New SqlClient.SqlParameter
                Dim iDValue As New SqlClient.SqlParameter
                Dim paramRecordLockedBy As New SqlClient.SqlParameter

                cmdCheckLock.CommandType = CommandType.StoredProcedure
                iDName = New SqlClient.SqlParameter("@IDName", SqlDbType.VarChar, 128)
                iDName.Value = "ProjectFrm"
                cmdCheckLock.Parameters.Add(iDName)

                iDValue = New SqlClient.SqlParameter("@IDValue", SqlDbType.Int)
                iDValue.Value = Request.Form("RSPrimaryID")
                cmdCheckLock.Parameters.Add(iDValue)

                paramRecordLockedBy = New SqlClient.SqlParameter("@RecordLockedBy", SqlDbType.VarChar, 30)
                paramRecordLockedBy.Direction = ParameterDirection.Output
                cmdCheckLock.Parameters.Add(paramRecordLockedBy)

                cmdCheckLock.ExecuteNonQuery()

                ' With any text other than the empty string, none of the table writes below run.
                ' The text is still copied to the RecordLockedBy field afterwards so the browser
                ' can see it.
                If cmdCheckLock.Parameters("@RecordLockedBy").Value = "" Then

                    ' The project row's parameters are bound here, but this command is not
                    ' executed until every client row has been sent.
                    Dim cmdProcessProjectDetail As New SqlClient.SqlCommand("Web_Project_ProcessProjectDetail", CType(Session("DBCon"), SqlClient.SqlConnection))
                    Dim projectID As New SqlClient.SqlParameter
                    Dim paramProjectName As New SqlClient.SqlParameter
                    Dim projectType As New SqlClient.SqlParameter
                    Dim description As New SqlClient.SqlParameter
                    Dim paramAction As New SqlClient.SqlParameter

                    'Project table Detail -------------------------------------------------------------->
                    cmdProcessProjectDetail.CommandType = CommandType.StoredProcedure
                    projectID = New SqlClient.SqlParameter("@ProjectID", SqlDbType.Int)
                    projectID.Value = Request.Form("RSPrimaryID")
                    cmdProcessProjectDetail.Parameters.Add(projectID)

                    paramProjectName = New SqlClient.SqlParameter("@ProjectName", SqlDbType.VarChar, 50)
                    paramProjectName.Value = Request.Form("ProjectName")
                    cmdProcessProjectDetail.Parameters.Add(paramProjectName)

                    projectType = New SqlClient.SqlParameter("@ProjectType", SqlDbType.Int)
                    projectType.Value = Request.Form("ProjectType")
                    cmdProcessProjectDetail.Parameters.Add(projectType)

                    ' Description and Action are typed Text, so no length limit is set on either
                    ' parameter.
                    description = New SqlClient.SqlParameter("@Description", SqlDbType.Text)
                    description.Value = Request.Form("Description")
                    cmdProcessProjectDetail.Parameters.Add(description)

                    paramAction = New SqlClient.SqlParameter("@Action", SqlDbType.Text)
                    ' The browser's ActionType is passed through as is, so the detail procedure
                    ' receives the same action the page posted.
                    paramAction.Value = Request.Form("ActionType")
                    cmdProcessProjectDetail.Parameters.Add(paramAction)

                    'ProjectClient  table
                    Dim cmdProjectClient As New SqlClient.SqlCommand("Web_Project_ProcessProjectCLient", CType(Session("DBCon"), SqlClient.SqlConnection))
                    Dim projectClientString As String
                    Dim projectClientArray() As String
                    Dim projectClientRecordArray() As String

                    Dim projectClientID As New SqlClient.SqlParameter
                    Dim projectClientProjectID As New SqlClient.SqlParameter
                    Dim projectClientClientID As New SqlClient.SqlParameter
                    Dim projectClientAction As New SqlClient.SqlParameter

                    cmdProjectClient.CommandType = CommandType.StoredProcedure
                    projectClientString = Request.Form("ClientRS")

                    ' The empty check matters because Split on an empty string returns one empty
                    ' element, and reading index 3 of it would throw. Every client record needs at
                    ' least four fields for the same reason.
                    If projectClientString <> "" Then
                        projectClientArray = Split(projectClientString, CStr("::"))
                        ' UBound gives the last index, so n "::" separators give n+1 records. A
                        ' trailing "::" leaves an empty last record, which throws at index 3.
                        For i = 0 To UBound(projectClientArray)
                            projectClientRecordArray = Split(projectClientArray(i), "|")

                            ' Rows whose action is "None" are skipped without a call; any other
                            ' action text goes to the procedure unchecked.
                            If projectClientRecordArray(3) <> "None" Then
                                projectClientID = New SqlClient.SqlParameter("@ProjectClientID", SqlDbType.Int)
                                ' Record fields are text placed in Int parameters, converted when
                                ' the call runs, so a non-numeric ID makes that row's call throw.
                                projectClientID.Value = projectClientRecordArray(0)
                                cmdProjectClient.Parameters.Add(projectClientID)

                                projectClientProjectID = New SqlClient.SqlParameter("@ProjectID", SqlDbType.Int)
                                projectClientProjectID.Value = projectClientRecordArray(1)
                                cmdProjectClient.Parameters.Add(projectClientProjectID)

                                projectClientClientID = New SqlClient.SqlParameter("@ClientID", SqlDbType.Int)
                                projectClientClientID.Value = projectClientRecordArray(2)
                                cmdProjectClient.Parameters.Add(projectClientClientID)

                                projectClientAction = New SqlClient.SqlParameter("@Action", SqlDbType.VarChar, 10)
                                projectClientAction.Value = projectClientRecordArray(3)
                                cmdProjectClient.Parameters.Add(projectClientAction)

                                cmdProjectClient.ExecuteNonQuery()
                                ' One command object serves every record, so its parameters are
                                ' cleared after each call. Without this, the next record would add
                                ' a second set with the same names.
                                cmdProjectClient.Parameters.Clear()
                            End If
                        Next
                    End If

                    'ProjectArea table
                    Dim cmdProjectArea As New SqlClient.SqlCommand("Web_Project_ProcessProjectArea", CType(Session("DBCon"), SqlClient.SqlConnection))
                    Dim projectAreaRS As String
                    Dim projectAreaString() As String
                    Dim projectAreaRecordArray() As String

                    Dim areaID As New SqlClient.SqlParameter
                    Dim areaProjectID As New SqlClient.SqlParameter
                    Dim area As New SqlClient.SqlParameter
                    Dim areaAction As New SqlClient.SqlParameter

                    ' The project detail row is written here, after every client row and before
                    ' the area, version, contact, user and document rows.
                    cmdProcessProjectDetail.ExecuteNonQuery()
                    cmdProcessProjectDetail.Parameters.Clear()

                    cmdProjectArea.CommandType = CommandType.StoredProcedure
                    projectAreaRS = Request.Form("AreaRS")

                    If projectAreaRS <> "" Then
                        projectAreaString = Split(projectAreaRS, CStr("::"))
                        ' Same split-and-loop pattern as for clients, with the same empty-string
                        ' guard and the same "None" skip on column 3.
                        For i = 0 To UBound(projectAreaString)
                            projectAreaRecordArray = Split(projectAreaString(i), "|")

                            If projectAreaRecordArray(3) <> "None" Then
                                areaID = New SqlClient.SqlParameter("@AreaID", SqlDbType.Int)
                                areaID.Value = projectAreaRecordArray(0)
                                cmdProjectArea.Parameters.Add(areaID)

                                areaProjectID = New SqlClient.SqlParameter("@ProjectID", SqlDbType.Int)
                                areaProjectID.Value = projectAreaRecordArray(1)
                                cmdProjectArea.Parameters.Add(areaProjectID)

                                area = New SqlClient.SqlParameter("@Area", SqlDbType.VarChar, 50)
                                area.Value = projectAreaRecordArray(2)
                                cmdProjectArea.Parameters.Add(area)

                                areaAction = New SqlClient.SqlParameter("@Action", SqlDbType.VarChar, 20)
                                areaAction.Value = projectAreaRecordArray(3)
                                cmdProjectArea.Parameters.Add(areaAction)

                                cmdProjectArea.ExecuteNonQuery()
                                cmdProjectArea.Parameters.Clear()
                            End If
                        Next
                    End If

                    'ProjectVersion table
                    Dim cmdProjectVersion As New SqlClient.SqlCommand("Web_Project_ProcessProjectVersion", CType(Session("DBCon"), SqlClient.SqlConnection))
                    Dim projectVersionString As String
                    Dim projectVersionArray() As String
                    Dim projectVersionRecordArray() As String

                    Dim projectVersionID As New SqlClient.SqlParameter
                    Dim projectVersionProjectID As New SqlClient.SqlParameter
                    Dim projectVersion As New SqlClient.SqlParameter
                    Dim projectVersionDate As New SqlClient.SqlParameter
                    Dim expectedCommencement As New SqlClient.SqlParameter
                    Dim dateCommenced As New SqlClient.SqlParameter
                    Dim expectedCompletion As New SqlClient.SqlParameter
                    Dim dateCompleted As New SqlClient.SqlParameter
                    Dim internalNotes As New SqlClient.SqlParameter
                    Dim versionDescription As New SqlClient.SqlParameter
                    Dim versionAction As New SqlClient.SqlParameter

                    cmdProjectVersion.CommandType = CommandType.StoredProcedure
                    projectVersionString = Request.Form("VersionRS")

                    If projectVersionString <> "" Then
                        projectVersionArray = Split(projectVersionString, CStr("::"))
                        For i = 0 To UBound(projectVersionArray)
                            projectVersionRecordArray = Split(projectVersionArray(i), "|")

                            If projectVersionRecordArray(9) <> "None" Then
                                projectVersionID = New SqlClient.SqlParameter("@VersionID", SqlDbType.Int)
                                projectVersionID.Value = projectVersionRecordArray(0)
                                cmdProjectVersion.Parameters.Add(projectVersionID)

                                projectVersionProjectID = New SqlClient.SqlParameter("@ProjectID", SqlDbType.Int)
                                projectVersionProjectID.Value = Request.Form("RSPrimaryID")
                                cmdProjectVersion.Parameters.Add(projectVersionProjectID)

                                projectVersion = New SqlClient.SqlParameter("@Version", SqlDbType.VarChar, 20)
                                projectVersion.Value = projectVersionRecordArray(1)
                                cmdProjectVersion.Parameters.Add(projectVersion)

                                projectVersionDate = New SqlClient.SqlParameter("@VersionDate", SqlDbType.SmallDateTime)
                                ' The version date is always the server's current time, not a
                                ' posted value, and SmallDateTime stores it only to the minute.
                                projectVersionDate.Value = Now
                                cmdProjectVersion.Parameters.Add(projectVersionDate)

                                expectedCommencement = New SqlClient.SqlParameter("@ExpectedCommencement", SqlDbType.DateTime)
                                ' Each of the four date columns, 3 to 6, is sent as NULL when
                                ' empty; otherwise it passes through InsertDateFormat with the
                                ' session's DateFormat. For a record "0|1.1|x|||||n|d|A" all four
                                ' dates are NULL, the notes are "n" and the description is "d".
                                If projectVersionRecordArray(3) <> "" Then
                                    expectedCommencement.Value = InsertDateFormat(projectVersionRecordArray(3), CStr(Session("DateFormat")))
                                Else
                                    expectedCommencement.Value = DBNull.Value
                                End If
                                cmdProjectVersion.Parameters.Add(expectedCommencement)

                                dateCommenced = New SqlClient.SqlParameter("@DateCommenced", SqlDbType.DateTime)
                                If projectVersionRecordArray(4) <> "" Then
                                    dateCommenced.Value = InsertDateFormat(projectVersionRecordArray(4), CStr(Session("DateFormat")))
                                Else
                                    dateCommenced.Value = DBNull.Value
                                End If
                                cmdProjectVersion.Parameters.Add(dateCommenced)

                                expectedCompletion = New SqlClient.SqlParameter("@ExpectedCompletion", SqlDbType.DateTime)
                                If projectVersionRecordArray(5) <> "" Then
                                    expectedCompletion.Value = InsertDateFormat(projectVersionRecordArray(5), CStr(Session("DateFormat")))
                                Else
                                    expectedCompletion.Value = DBNull.Value
                                End If
                                cmdProjectVersion.Parameters.Add(expectedCompletion)

                                dateCompleted = New SqlClient.SqlParameter("@DateCompleted", SqlDbType.DateTime)
                                If projectVersionRecordArray(6) <> "" Then
                                    dateCompleted.Value = InsertDateFormat(projectVersionRecordArray(6), CStr(Session("DateFormat")))
                                Else
                                    dateCompleted.Value = DBNull.Value
                                End If
                                cmdProjectVersion.Parameters.Add(dateCompleted)

                                internalNotes = New SqlClient.SqlParameter("@InternalNotes", SqlDbType.Text)
                                ' Unlike the dates, an empty notes or description field is sent as
                                ' an empty string, not as NULL.
                                internalNotes.Value = projectVersionRecordArray(7)
                                cmdProjectVersion.Parameters.Add(internalNotes)

                                versionDescription = New SqlClient.SqlParameter("@Description", SqlDbType.Text)
                                versionDescription.Value = projectVersionRecordArray(8)
                                cmdProjectVersion.Parameters.Add(versionDescription)

                                versionAction = New SqlClient.SqlParameter("@Action", SqlDbType.VarChar, 20)
                                versionAction.Value = projectVersionRecordArray(9)
                                cmdProjectVersion.Parameters.Add(versionAction)

                                ' One procedure call per version record, and the reused parameter
                                ' collection is cleared afterwards as in the other loops.
                                cmdProjectVersion.ExecuteNonQuery()
                                cmdProjectVersion.Parameters.Clear()
                            End If
                        Next
                    End If

                    'ProjectContact table
                    Dim cmdProjectContact As New SqlClient.SqlCommand("Web_Project_ProcessProjectContact", CType(Session("DBCon"), SqlClient.SqlConnection))
                    Dim contactString As String
                    Dim contactArray() As String
                    Dim contactRecordArray() As String

                    Dim projectContactID As New SqlClient.SqlParameter
                    Dim projectID_Contact As New SqlClient.SqlParameter
                    Dim clientID_Contact As New SqlClient.SqlParameter
                    Dim clientContactID As New SqlClient.SqlParameter
                    Dim role As New SqlClient.SqlParameter
                    Dim dateStarted_Contact As New SqlClient.SqlParameter
                    Dim dateFinished_Contact As New SqlClient.SqlParameter
                    Dim action_Contact As New SqlClient.SqlParameter

                    cmdProjectContact.CommandType = CommandType.StoredProcedure
                    contactString = Request.Form("ContactRS")

                    ' Skipped entirely when ContactRS is empty, for the same Split reason given
                    ' for ClientRS.
                    If contactString <> "" Then
                        contactArray = Split(contactString, CStr("::"))
                        For i = 0 To UBound(contactArray)
                            contactRecordArray = Split(contactArray(i), "|")

                            If contactRecordArray(7) <> "None" Then
                                projectContactID = New SqlClient.SqlParameter("@ProjectContactID", SqlDbType.Int)
                                projectContactID.Value = contactRecordArray(0)
                                cmdProjectContact.Parameters.Add(projectContactID)

                                projectID_Contact = New SqlClient.SqlParameter("@ProjectID", SqlDbType.Int)
                                projectID_Contact.Value = contactRecordArray(1)
                                cmdProjectContact.Parameters.Add(projectID_Contact)

                                clientID_Contact = New SqlClient.SqlParameter("@ClientID", SqlDbType.Int)
                                clientID_Contact.Value = contactRecordArray(2)
                                cmdProjectContact.Parameters.Add(clientID_Contact)

                                clientContactID = New SqlClient.SqlParameter("@ClientContactID", SqlDbType.Int)
                                clientContactID.Value = contactRecordArray(3)
                                cmdProjectContact.Parameters.Add(clientContactID)

                                role = New SqlClient.SqlParameter("@Role", SqlDbType.Int)
                                role.Value = contactRecordArray(4)
                                cmdProjectContact.Parameters.Add(role)

                                dateStarted_Contact = New SqlClient.SqlParameter("@DateStarted", SqlDbType.DateTime)
                                If contactRecordArray(5) <> "" Then
                                    dateStarted_Contact.Value = InsertDateFormat(contactRecordArray(5), CStr(Session("DateFormat")))
                                Else
                                    dateStarted_Contact.Value = DBNull.Value
                                End If
                                cmdProjectContact.Parameters.Add(dateStarted_Contact)

                                dateFinished_Contact = New SqlClient.SqlParameter("@DateFinished", SqlDbType.DateTime)
                                If contactRecordArray(6) <> "" Then
                                    dateFinished_Contact.Value = InsertDateFormat(contactRecordArray(6), CStr(Session("DateFormat")))
                                Else
                                    dateFinished_Contact.Value = DBNull.Value
                                End If
                                cmdProjectContact.Parameters.Add(dateFinished_Contact)

                                action_Contact = New SqlClient.SqlParameter("@Action", SqlDbType.VarChar, 10)
                                action_Contact.Value = contactRecordArray(7)
                                cmdProjectContact.Parameters.Add(action_Contact)

                                cmdProjectContact.ExecuteNonQuery()
                                cmdProjectContact.Parameters.Clear()
                            End If
                        Next
                    End If

                    'ProjectUser table
                    Dim cmdProjectUser As New SqlClient.SqlCommand("Web_Project_ProcessProjectUser", CType(Session("DBCon"), SqlClient.SqlConnection))
                    Dim userString As String
                    Dim userArray() As String
                    Dim userRecordArray() As String

                    Dim projectUserID As New SqlClient.SqlParameter
                    Dim projectID_User As New SqlClient.SqlParameter
                    Dim clientContactID_User As New SqlClient.SqlParameter
                    Dim vdateStarted_User As New SqlClient.SqlParameter
                    Dim vdateFinished_User As New SqlClient.SqlParameter
                    Dim visibleToClient As New SqlClient.SqlParameter
                    Dim pRole As New SqlClient.SqlParameter
                    Dim action_User As New SqlClient.SqlParameter
                    Dim visibleToClientBool As Boolean

                    cmdProjectUser.CommandType = CommandType.StoredProcedure
                    userString = Request.Form("UserRS")

                    ' The same empty-string guard and "None" skip apply, here on column 7.
                    If userString <> "" Then
                        userArray = Split(userString, CStr("::"))
                        For i = 0 To UBound(userArray)
                            userRecordArray = Split(userArray(i), "|")

                            If userRecordArray(7) <> "None" Then
                                projectUserID = New SqlClient.SqlParameter("@ProjectUserID", SqlDbType.Int)
                                projectUserID.Value = userRecordArray(0)
                                cmdProjectUser.Parameters.Add(projectUserID)

                                projectID_User = New SqlClient.SqlParameter("@ProjectID", SqlDbType.Int)
                                projectID_User.Value = userRecordArray(1)
                                cmdProjectUser.Parameters.Add(projectID_User)

                                clientContactID_User = New SqlClient.SqlParameter("@ClientContactID", SqlDbType.Int)
                                clientContactID_User.Value = userRecordArray(2)
                                cmdProjectUser.Parameters.Add(clientContactID_User)

                                vdateStarted_User = New SqlClient.SqlParameter("@DateStarted", SqlDbType.DateTime)
                                If userRecordArray(3) <> "" Then
                                    vdateStarted_User.Value = InsertDateFormat(userRecordArray(3), CStr(Session("DateFormat")))
                                Else
                                    vdateStarted_User.Value = DBNull.Value
                                End If
                                cmdProjectUser.Parameters.Add(vdateStarted_User)

                                vdateFinished_User = New SqlClient.SqlParameter("@DateFinished", SqlDbType.DateTime)
                                If userRecordArray(4) <> "" Then
                                    vdateFinished_User.Value = InsertDateFormat(userRecordArray(4), CStr(Session("DateFormat")))
                                Else
                                    vdateFinished_User.Value = DBNull.Value
                                End If
                                cmdProjectUser.Parameters.Add(vdateFinished_User)

                                ' Only text matching "true" sets the Bit to True; anything else,
                                ' such as "1" or an empty field, sends False.
                                If userRecordArray(5) = "true" Then
                                    visibleToClientBool = True
                                Else
                                    visibleToClientBool = False
                                End If

                                visibleToClient = New SqlClient.SqlParameter("@VisibleToClient", SqlDbType.Bit)
                                visibleToClient.Value = visibleToClientBool
                                cmdProjectUser.Parameters.Add(visibleToClient)

                                pRole = New SqlClient.SqlParameter("@Role", SqlDbType.Int)
                                pRole.Value = userRecordArray(6)
                                cmdProjectUser.Parameters.Add(pRole)

                                action_User = New SqlClient.SqlParameter("@Action", SqlDbType.VarChar, 10)
                                action_User.Value = userRecordArray(7)
                                cmdProjectUser.Parameters.Add(action_User)

                                cmdProjectUser.ExecuteNonQuery()
                                cmdProjectUser.Parameters.Clear()
                            End If
                        Next
                    End If

                    'ProjectDocument table
                    Dim cmdProjectDocument As New SqlClient.SqlCommand("Web_Project_ProcessProjectDocument", CType(Session("DBCon"), SqlClient.SqlConnection))
                    Dim documentString As String
                    Dim documentArray() As String
                    Dim documentRecordArray() As String

                    Dim paramProjectID As New SqlClient.SqlParameter
                    Dim paramDocumentID As New SqlClient.SqlParameter
                    Dim paramTempDocumentID As New SqlClient.SqlParameter
                    Dim paramVersionID As New SqlClient.SqlParameter
                    Dim paramChangeRequestID As New SqlClient.SqlParameter
                    Dim paramDocDescription As New SqlClient.SqlParameter
                    Dim paramAction_Document As New SqlClient.SqlParameter
                    Dim paramDocUserID As New SqlClient.SqlParameter

                    cmdProjectDocument.CommandType = CommandType.StoredProcedure
                    documentString = Request.Form("DocumentRS")

                    If documentString <> "" Then
                        documentArray = Split(documentString, CStr("::"))
                        For i = 0 To UBound(documentArray)
                            documentRecordArray = Split(documentArray(i), "|")

                            ' A record with fewer than nine fields throws here, before any of its
                            ' parameters are built.
                            If documentRecordArray(8) <> "None" Then
                                paramProjectID = New SqlClient.SqlParameter("@ProjectID", SqlDbType.Int)
                                paramProjectID.Value = Request.Form("RSPrimaryID")
                                cmdProjectDocument.Parameters.Add(paramProjectID)

                                paramDocumentID = New SqlClient.SqlParameter("@DocumentID", SqlDbType.Int)
                                paramDocumentID.Value = documentRecordArray(0)
                                cmdProjectDocument.Parameters.Add(paramDocumentID)

                                paramTempDocumentID = New SqlClient.SqlParameter("@TempDocumentID", SqlDbType.Int)
                                paramTempDocumentID.Value = documentRecordArray(1)
                                cmdProjectDocument.Parameters.Add(paramTempDocumentID)

                                paramVersionID = New SqlClient.SqlParameter("@VersionID", SqlDbType.Int)
                                paramVersionID.Value = documentRecordArray(2)
                                cmdProjectDocument.Parameters.Add(paramVersionID)

                                paramChangeRequestID = New SqlClient.SqlParameter("@ChangeRequestID", SqlDbType.Int)
                                paramChangeRequestID.Value = documentRecordArray(3)
                                cmdProjectDocument.Parameters.Add(paramChangeRequestID)

                                paramDocDescription = New SqlClient.SqlParameter("@Description", SqlDbType.Text)
                                paramDocDescription.Value = documentRecordArray(5)
                                cmdProjectDocument.Parameters.Add(paramDocDescription)

                                paramDocUserID = New SqlClient.SqlParameter("@UserID", SqlDbType.Int)
                                paramDocUserID.Value = Session("aUserID")
                                cmdProjectDocument.Parameters.Add(paramDocUserID)

                                paramAction_Document = New SqlClient.SqlParameter("@Action", SqlDbType.VarChar, 10)
                                paramAction_Document.Value = documentRecordArray(8)
                                cmdProjectDocument.Parameters.Add(paramAction_Document)

                                ' Each document row is sent with the same session user ID, and the
                                ' parameters are cleared before the next record.
                                cmdProjectDocument.ExecuteNonQuery()
                                cmdProjectDocument.Parameters.Clear()
                            End If
                        Next
                    End If

                End If

                ' Reached whenever the name was unique, whether or not the writes ran. After a
                ' save the browser sees an empty value; when the writes were skipped it sees the
                ' lock text.
                Me.RecordLockedBy.Value = CStr(cmdCheckLock.Parameters("@RecordLockedBy").Value)
                cmdCheckLock.Parameters.Clear()
            End If

            checkCmd.Parameters.Clear()
            ' Also set after a name clash or a lock, so Flag only tells the browser the postback
            ' was handled; ActionType and RecordLockedBy tell it which outcome occurred.
            Me.Flag.Value = "EXECUTED"
        End If
    End Sub
End Class
