Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.SqlClient

Public Class SaveRequestFrm
    Inherits ProjectTemplateFrm

    ''' <summary>
    ''' RecordLockedBy gets the lock owner that Web_CheckLock returns, and Flag is set to "EXECUTED"
    ''' once a postback has been handled. Both are read by the page after the round trip.
    ''' </summary>
    Protected WithEvents RecordLockedBy As HtmlInputHidden
    ''' <summary>
    ''' Declared as a hidden input, but the save reads the title straight from Request.Form("Title")
    ''' and never writes this control.
    ''' </summary>
    Protected WithEvents Title As HtmlInputHidden
    Protected WithEvents Flag As HtmlInputHidden

#Region "Web Form Designer Generated Code"

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' ActionType is rewritten to "Exist" when an insert hits a duplicate title. RSPrimaryID gets
    ''' the posted change request key after a save that was not blocked by a lock.
    ''' </summary>
    Protected WithEvents RSPrimaryID As HtmlInputHidden
    Protected WithEvents ActionType As HtmlInputHidden
    
    ''' <summary>
    ''' Does work only on postback. It runs a fixed chain of stored procedures on the connection
    ''' held in Session("DBCon"), which must already be open because nothing here opens it: title
    ''' check, lock check, event rows, main record, environment variables, event history, then
    ''' documents. No transaction is opened here, so an exception partway does not undo calls that
    ''' already ran.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Page.IsPostBack Then
            Dim objCheckTitle As SqlCommand
            Dim objTitle As SqlParameter
            Dim objCRID As SqlParameter
            Dim objMatch As SqlParameter

            ' The procedure gets the request's ID and the posted title, and returns a count in the
            ' @NumberOfMatch output parameter.
            objCheckTitle = New SqlCommand("Web_ChangeRequest_CheckTitleIsUnique", Session("DBCon"))
            objCheckTitle.CommandType = CommandType.StoredProcedure

            objCRID = New SqlParameter("@ChangeRequestID", SqlDbType.BigInt)
            objCRID.Value = Request.Form("RSPrimaryID")
            objCheckTitle.Parameters.Add(objCRID)

            objTitle = New SqlParameter("@Title", SqlDbType.VarChar, 100)
            objTitle.Value = Request.Form("Title")
            objCheckTitle.Parameters.Add(objTitle)

            objMatch = New SqlParameter("@NumberOfMatch", SqlDbType.BigInt)
            objMatch.Direction = ParameterDirection.Output
            objCheckTitle.Parameters.Add(objMatch)

            objCheckTitle.ExecuteNonQuery()

            ' A duplicate title blocks only inserts. For an insert with a count above 0, the page
            ' gets ActionType "Exist" and nothing else runs. An update goes ahead whatever the
            ' count. Both comparisons are always evaluated because And does not short-circuit.
            If CBool(objCheckTitle.Parameters("@NumberOfMatch").Value > 0 And Request.Form("ActionType") = "Insert") Then
                ActionType.Value = "Exist"
            Else
                Dim objLockCheck As SqlCommand
                Dim objName As SqlParameter
                Dim objValue As SqlParameter
                Dim objRecord As SqlParameter

                ' Asks Web_CheckLock who holds the "RequestFrm" lock. The ID value passed is the
                ' session's aUserID, not the posted request ID. The owner comes back in
                ' @RecordLockedBy, up to 30 characters.
                objLockCheck = New SqlCommand("Web_CheckLock", Session("DBCon"))
                objLockCheck.CommandType = CommandType.StoredProcedure
                objName = New SqlParameter("@IDName", SqlDbType.VarChar, 128)
                objName.Value = "RequestFrm"
                objLockCheck.Parameters.Add(objName)
                objValue = New SqlParameter("@IDValue", SqlDbType.BigInt)
                objValue.Value = Session("aUserID")
                objLockCheck.Parameters.Add(objValue)
                objRecord = New SqlParameter("@RecordLockedBy", SqlDbType.VarChar, 30)
                objRecord.Direction = ParameterDirection.Output
                objLockCheck.Parameters.Add(objRecord)

                objLockCheck.ExecuteNonQuery()

                ' The save block runs only when no lock owner is returned. Otherwise it is skipped
                ' and the owner is still reported to the page below.
                If objLockCheck.Parameters("@RecordLockedBy").Value = "" Then
                    '*****************************************************
                    'Insert / Update the main record
                    '*****************************************************
                    Dim objProcess As SqlCommand
                    Dim objActionType As SqlParameter
                    Dim objCRPrimaryID As SqlParameter
                    Dim objTitleRequest As SqlParameter
                    Dim objRequestTypeID As SqlParameter
                    Dim objProjectID As SqlParameter
                    Dim objVersionID As SqlParameter
                    Dim objAreaID As SqlParameter
                    Dim objPriorityID As SqlParameter
                    Dim objFrequencyID As SqlParameter
                    Dim objAssignedTo As SqlParameter
                    Dim objEventID As SqlParameter
                    Dim objSubmittedAtVersion As SqlParameter

                    Dim objEvent As SqlCommand
                    Dim objEnvironmentVar As SqlCommand
                    Dim objEventDetail As SqlCommand

                    ' Each RS* form field holds a grid of changed rows: rows are separated by "::"
                    ' and columns by "|". For example, "1|a::2|b" gives two rows of two columns
                    ' each. The loops read fixed column positions, so a row with fewer columns
                    ' than the highest index used throws IndexOutOfRangeException.
                    Dim strDocument As String
                    Dim strEvent As String
                    Dim RowEvent() As String
                    Dim strEnvironmentVar As String
                    Dim strEventDetail As String

                    Dim Row() As String
                    Dim col() As String

                    '*****************************************************
                    'Insert / Update Event Processes
                    '*****************************************************

                    objEvent = New SqlCommand("Web_ChangeRequest_Process_Event", Session("DBCon"))
                    ' One command object serves every event row. Its parameters are built fresh
                    ' for each row and cleared after execution, so no parameter from one row
                    ' carries into the next.
                    objEvent.CommandType = CommandType.StoredProcedure

                    ' A missing form field gives Nothing, which VB compares as equal to "", so
                    ' absent and empty values both skip the loop. Without this check, Split would
                    ' return a single empty row and col(12) would throw.
                    strEvent = Request.Form("RSEventProcess")
                    ' Ends up holding the @EventID output of the last event row processed. It
                    ' stays Nothing when no row is processed.
                    Dim _objEventID As String

                    If strEvent <> "" Then

                        RowEvent = Split(strEvent, "::")

                        Dim intRow As Integer
                        For intRow = 0 To UBound(RowEvent)
                            col = Split(RowEvent(intRow), "|")
                            ' Column 12 is the row's action. "None" marks an unchanged row that is
                            ' skipped, and any other text is passed as @Action (at most 10
                            ' characters). Every event row therefore needs at least 13 columns,
                            ' indexes 0 to 12.
                            If col(12) <> "None" Then
                                'Define Parameter
                                Dim objEventPrimaryID As SqlParameter
                                Dim objEventDetailID As SqlParameter
                                Dim objEventDetailCaption As SqlParameter
                                Dim objLUEventDetailOutcomeID As SqlParameter
                                Dim objOutcomeCaption As SqlParameter
                                Dim objDescription As SqlParameter
                                Dim objInternalNotes As SqlParameter
                                Dim objOutcomeByUserID As SqlParameter
                                Dim objProcessFlag As SqlParameter
                                Dim objLUEventID As SqlParameter
                                Dim objInitialStatusID As SqlParameter
                                Dim objAction As SqlParameter

                                Dim blnProcess As Boolean

                                ' @EventID is output-only: the procedure fills it, and the value
                                ' is read back right after execution.
                                objEventPrimaryID = New SqlParameter("@EventID", SqlDbType.BigInt)
                                objEventPrimaryID.Direction = ParameterDirection.Output
                                objEvent.Parameters.Add(objEventPrimaryID)
                                objEventDetailID = New SqlParameter("@EventDetailID", SqlDbType.BigInt)
                                ' Columns 0 to 5 map in order to detail ID, detail caption,
                                ' outcome ID, outcome caption, description and internal notes. The
                                ' outcome user comes from the session, not from the row.
                                objEventDetailID.Value = col(0)
                                objEvent.Parameters.Add(objEventDetailID)
                                objEventDetailCaption = New SqlParameter("@EventDetailCaption", SqlDbType.VarChar, 100)
                                objEventDetailCaption.Value = col(1)
                                objEvent.Parameters.Add(objEventDetailCaption)
                                objLUEventDetailOutcomeID = New SqlParameter("@LUEventDetailOutcomeID", SqlDbType.BigInt)
                                objLUEventDetailOutcomeID.Value = col(2)
                                objEvent.Parameters.Add(objLUEventDetailOutcomeID)
                                objOutcomeCaption = New SqlParameter("@OutcomeCaption", SqlDbType.VarChar, 30)
                                objOutcomeCaption.Value = col(3)
                                objEvent.Parameters.Add(objOutcomeCaption)
                                objDescription = New SqlParameter("@Description", SqlDbType.Text)
                                objDescription.Value = col(4)
                                objEvent.Parameters.Add(objDescription)
                                objInternalNotes = New SqlParameter("@InternalNotes", SqlDbType.Text)
                                objInternalNotes.Value = col(5)
                                objEvent.Parameters.Add(objInternalNotes)
                                objOutcomeByUserID = New SqlParameter("@OutcomeByUserID", SqlDbType.BigInt)
                                objOutcomeByUserID.Value = Session("aUserID")
                                objEvent.Parameters.Add(objOutcomeByUserID)

                                ' Only a column 7 equal to "True" sets @Process. Any other text
                                ' leaves it False.
                                blnProcess = False
                                If col(7) = "True" Then blnProcess = True

                                objProcessFlag = New SqlParameter("@Process", SqlDbType.Bit)
                                objProcessFlag.Value = blnProcess
                                objEvent.Parameters.Add(objProcessFlag)
                                objLUEventID = New SqlParameter("@LUEventID", SqlDbType.BigInt)
                                ' Columns 8 and 9 supply the event type ID and the initial status
                                ' ID.
                                objLUEventID.Value = col(8)
                                objEvent.Parameters.Add(objLUEventID)
                                objInitialStatusID = New SqlParameter("@InitialStatusID", SqlDbType.BigInt)
                                objInitialStatusID.Value = col(9)
                                objEvent.Parameters.Add(objInitialStatusID)
                                objAction = New SqlParameter("@Action", SqlDbType.VarChar, 10)
                                objAction.Value = col(12)
                                objEvent.Parameters.Add(objAction)

                                'Process Event
                                objEvent.ExecuteNonQuery()
                                ' Overwritten on each processed row, so with several changed rows
                                ' only the last event's ID reaches the main record.
                                _objEventID = objEvent.Parameters("@EventID").Value.ToString()
                                objEvent.Parameters.Clear()
                            End If
                        Next
                    End If

                    ' For any action other than "Insert", the posted CurrentEventID replaces the
                    ' ID from the loop. The main record then gets the page's current event ID even
                    ' when event rows were processed above.
                    If Request.Form("ActionType") <> "Insert" Then
                        _objEventID = Request.Form("CurrentEventID")
                    End If

                    '*****************************************************
                    'Insert / Update main record
                    '*****************************************************

                    objProcess = New SqlCommand("Web_ChangeRequest_Process_Detail", Session("DBCon"))
                    ' @Action carries the posted ActionType unchanged, and @EventID gets the value
                    ' chosen above.
                    objProcess.CommandType = CommandType.StoredProcedure

                    objCRPrimaryID = New SqlParameter("@ChangeRequestID", SqlDbType.BigInt)
                    objCRPrimaryID.Value = Request.Form("RSPrimaryID")
                    objProcess.Parameters.Add(objCRPrimaryID)

                    objTitleRequest = New SqlParameter("@Title", SqlDbType.VarChar, 100)
                    objTitleRequest.Value = Request.Form("Title")
                    objProcess.Parameters.Add(objTitleRequest)

                    ' The lookup IDs are passed as posted text. An empty or non-numeric value
                    ' fails conversion to BigInt when the command executes.
                    objRequestTypeID = New SqlParameter("@RequestTypeID", SqlDbType.BigInt)
                    objRequestTypeID.Value = Request.Form("RequestTypeID")
                    objProcess.Parameters.Add(objRequestTypeID)

                    objProjectID = New SqlParameter("@ProjectID", SqlDbType.BigInt)
                    objProjectID.Value = Request.Form("ProjectID")
                    objProcess.Parameters.Add(objProjectID)

                    objVersionID = New SqlParameter("@VersionID", SqlDbType.BigInt)
                    objVersionID.Value = Request.Form("VersionID")
                    objProcess.Parameters.Add(objVersionID)

                    objAreaID = New SqlParameter("@AreaID", SqlDbType.BigInt)
                    objAreaID.Value = Request.Form("AreaID")
                    objProcess.Parameters.Add(objAreaID)

                    objPriorityID = New SqlParameter("@PriorityID", SqlDbType.BigInt)
                    objPriorityID.Value = Request.Form("PriorityID")
                    objProcess.Parameters.Add(objPriorityID)

                    objFrequencyID = New SqlParameter("@FrequencyID", SqlDbType.BigInt)
                    objFrequencyID.Value = Request.Form("FrequencyID")
                    objProcess.Parameters.Add(objFrequencyID)

                    objAssignedTo = New SqlParameter("@AssignedTo", SqlDbType.BigInt)
                    objAssignedTo.Value = Request.Form("AssignedTo")
                    objProcess.Parameters.Add(objAssignedTo)

                    objEventID = New SqlParameter("@EventID", SqlDbType.BigInt)
                    objEventID.Value = _objEventID
                    objProcess.Parameters.Add(objEventID)

                    objSubmittedAtVersion = New SqlParameter("@SubmittedAtVersionID", SqlDbType.BigInt)
                    ' VersionID is sent twice: as the current version and as the version the
                    ' request was submitted at.
                    objSubmittedAtVersion.Value = Request.Form("VersionID")
                    objProcess.Parameters.Add(objSubmittedAtVersion)

                    objActionType = New SqlParameter("@Action", SqlDbType.VarChar, 10)
                    objActionType.Value = Request.Form("ActionType")
                    objProcess.Parameters.Add(objActionType)

                    objProcess.ExecuteNonQuery()
                    objProcess.Parameters.Clear()

                    '*****************************************************
                    'Insert / Update Environment Variable
                    '*****************************************************

                    objEnvironmentVar = New SqlCommand("Web_ChangeRequest_Process_EnvironmentVar", Session("DBCon"))
                    ' Same reuse pattern as the event loop. Column 4 is the action, and "None"
                    ' skips the row. Columns 0, 1 and 3 give the variable ID, change request ID
                    ' and value, so each row needs at least 5 columns. The change request ID comes
                    ' from the row, not from RSPrimaryID.
                    objEnvironmentVar.CommandType = CommandType.StoredProcedure

                    strEnvironmentVar = Request.Form("RSEnvironment")
                    If strEnvironmentVar <> "" Then

                        Row = Split(strEnvironmentVar, "::")

                        Dim intCount As Integer

                        For intCount = 0 To UBound(Row)
                            col = Split(Row(intCount), "|")

                            If col(4) <> "None" Then

                                'Define Parameter
                                Dim objEnvironmentVarID As SqlParameter
                                Dim objChangeRequestID As SqlParameter
                                Dim objVarValue As SqlParameter
                                Dim objAction As SqlParameter
                                'Set Parameter Value  
                                objEnvironmentVarID = New SqlParameter("@EnvironmentVarID", SqlDbType.BigInt)
                                objEnvironmentVarID.Value = col(0)
                                objEnvironmentVar.Parameters.Add(objEnvironmentVarID)
                                objChangeRequestID = New SqlParameter("@ChangeRequestID", SqlDbType.BigInt)
                                objChangeRequestID.Value = col(1)
                                objEnvironmentVar.Parameters.Add(objChangeRequestID)
                                objVarValue = New SqlParameter("@Value", SqlDbType.VarChar, 100)
                                objVarValue.Value = col(3)
                                objEnvironmentVar.Parameters.Add(objVarValue)
                                objAction = New SqlParameter("@Action", SqlDbType.VarChar, 10)
                                objAction.Value = col(4)
                                objEnvironmentVar.Parameters.Add(objAction)
                                'Process Environment Variable
                                objEnvironmentVar.ExecuteNonQuery()
                                objEnvironmentVar.Parameters.Clear()
                            End If
                        Next
                    End If

                    '*****************************************************
                    'Insert / Update Event History
                    '*****************************************************

                    objEventDetail = New SqlCommand("Web_ChangeRequest_Process_EventHistory", Session("DBCon"))
                    ' Event history rows use column 6 as the action, and "None" skips the row.
                    ' Columns 0 to 3 give the detail ID, description, internal notes and caption,
                    ' so each row needs at least 7 columns.
                    objEventDetail.CommandType = CommandType.StoredProcedure

                    strEventDetail = Request.Form("RSEventDetail")

                    If strEventDetail <> "" Then

                        Row = Split(strEventDetail, "::")

                        Dim intCount As Integer

                        For intCount = 0 To UBound(Row)
                            col = Split(Row(intCount), "|")
                            If col(6) <> "None" Then
                                'Define Parameter
                                Dim objEventDetailID As SqlParameter
                                Dim objEventDetailCaption As SqlParameter
                                Dim objDescription As SqlParameter
                                Dim objInternalNotes As SqlParameter
                                Dim objAction As SqlParameter

                                'Set Parameter Value  
                                objEventDetailID = New SqlParameter("@EventDetailID", SqlDbType.BigInt)
                                objEventDetailID.Value = col(0)
                                objEventDetail.Parameters.Add(objEventDetailID)
                                objDescription = New SqlParameter("@Description", SqlDbType.Text)
                                objDescription.Value = col(1)
                                objEventDetail.Parameters.Add(objDescription)
                                objInternalNotes = New SqlParameter("@InternalNotes", SqlDbType.Text)
                                objInternalNotes.Value = col(2)
                                objEventDetail.Parameters.Add(objInternalNotes)
                                objEventDetailCaption = New SqlParameter("@Caption", SqlDbType.VarChar, 30)
                                objEventDetailCaption.Value = col(3)
                                objEventDetail.Parameters.Add(objEventDetailCaption)
                                objAction = New SqlParameter("@Action", SqlDbType.VarChar, 10)
                                objAction.Value = col(6)
                                objEventDetail.Parameters.Add(objAction)

                                'Process Event Detail
                                objEventDetail.ExecuteNonQuery()
                                objEventDetail.Parameters.Clear()
                            End If
                        Next
                    End If

                    '*****************************************************
                    'Insert / Update Attached Documents
                    '*****************************************************

                    Dim objDocument As SqlCommand

                    ' Document rows need at least 10 columns. Column 9 is the action, and columns
                    ' 0 to 4 give the document ID, temporary document ID, change request ID,
                    ' project ID and version ID. Column 6 is the description, and the acting user
                    ' comes from the session.
                    objDocument = New SqlCommand("Web_ChangeRequest_Process_Document", Session("DBCon"))
                    objDocument.CommandType = CommandType.StoredProcedure

                    'get all changes for Document
                    strDocument = Request.Form("RSDocument")

                    If strDocument <> "" Then

                        Row = Split(strDocument, "::")

                        Dim intCount As Integer

                        For intCount = 0 To UBound(Row)
                            col = Split(Row(intCount), "|")

                            If col(9) <> "None" Then

                                Dim objChangeID As SqlParameter
                                Dim objDocumentID As SqlParameter
                                Dim objTempDocumentID As SqlParameter
                                Dim objDocProjectID As SqlParameter
                                Dim objDocVersionID As SqlParameter
                                Dim objDocumentDesc As SqlParameter
                                Dim objUserID As SqlParameter
                                Dim objAction As SqlParameter

                                objChangeID = New SqlParameter("@ChangeRequestID", SqlDbType.BigInt)
                                objChangeID.Value = col(2)
                                objDocument.Parameters.Add(objChangeID)

                                objDocumentID = New SqlParameter("@DocumentID", SqlDbType.BigInt)
                                objDocumentID.Value = col(0)
                                objDocument.Parameters.Add(objDocumentID)

                                objTempDocumentID = New SqlParameter("@TempDocumentID", SqlDbType.BigInt)
                                objTempDocumentID.Value = col(1)
                                objDocument.Parameters.Add(objTempDocumentID)

                                objDocProjectID = New SqlParameter("@ProjectID", SqlDbType.BigInt)
                                objDocProjectID.Value = col(3)
                                objDocument.Parameters.Add(objDocProjectID)

                                objDocVersionID = New SqlParameter("@VersionID", SqlDbType.BigInt)
                                objDocVersionID.Value = col(4)
                                objDocument.Parameters.Add(objDocVersionID)

                                objDocumentDesc = New SqlParameter("@Description", SqlDbType.Text)
                                objDocumentDesc.Value = col(6)
                                objDocument.Parameters.Add(objDocumentDesc)

                                objUserID = New SqlParameter("@UserID", SqlDbType.BigInt)
                                objUserID.Value = Session("aUserID")
                                objDocument.Parameters.Add(objUserID)

                                objAction = New SqlParameter("@Action", SqlDbType.VarChar, 10)
                                objAction.Value = col(9)
                                objDocument.Parameters.Add(objAction)

                                objDocument.ExecuteNonQuery()
                                objDocument.Parameters.Clear()

                            End If
                        Next
                    End If

                    '*****************************************************
                    'For the Insert to Update, need to save the primary key at the end.
                    '******************************************************

                    RSPrimaryID.Value = Request.Form("RSPrimaryID")

                End If

                'Checked if it is Updated by other User
                RecordLockedBy.Value = objLockCheck.Parameters("@RecordLockedBy").Value

                ' At this point RSPrimaryID holds the posted key unchanged; no new key is read
                ' back from Web_ChangeRequest_Process_Detail. RecordLockedBy has been set whether
                ' or not the save ran, so an empty value tells the page the save went through.
                objLockCheck.Parameters.Clear()
            End If

            ' Reached on every postback, including the "Exist" case. Flag therefore means the
            ' request was handled, not that anything was saved.
            objCheckTitle.Parameters.Clear()
            Flag.Value = "EXECUTED"
        End If
    End Sub

End Class
