''' <summary>
''' Loads one change request, named by the ChangeRequestID query string, and turns its data into
''' strings that the page hands to the browser. Page_Load first deletes any temporary documents
''' listed in the query string. It then runs stored procedures on the session's connection: details,
''' environment variables, current event steps and event history, then documents and lookups when a
''' project is known, and outcomes when a current step is known. Each result becomes either script
''' statements that act on a Panel frame or pipe-delimited records joined by "::". Page.DataBind
''' runs last, so every field is filled before binding reads it.
''' </summary>
Public Class ProcessRequest
    Inherits requestXpress.ProjectTemplateFrm
    ''' <summary>
    ''' Raw query string value, sent unchanged as the integer parameter of every per-request
    ''' procedure and written into the generated script.
    ''' </summary>
    Protected ChangeRequestID As String
    ''' <summary>
    ''' Script statements that fill the Panel's request form; only the last Detail row's values
    ''' survive, because the string is reassigned on each pass.
    ''' </summary>
    Protected ChangeRequestDetail As String
    ''' <summary>
    ''' History records of the form
    ''' EventDetailID|Description|InternalNotes|Caption|ParentID|ProcessBy|date|None, joined by
    ''' "::".
    ''' </summary>
    Protected EventHistoryRS As String
    ''' <summary>
    ''' Document records:
    ''' DocumentID|-1|ChangeRequestID|ProjectID|VersionID|FileName|Description|AttachedBy|date|None,
    ''' joined by "::".
    ''' </summary>
    Protected DocumentRS As String
    Protected EventDescription As String
    Protected EventInternalNote As String
    Protected EnvironmentRS As String
    ''' <summary>
    ''' Script that rebuilds the version, area and assigned-to combos; it is appended to, never
    ''' reset, within a request.
    ''' </summary>
    Protected LU_Process As String
    Protected EventProcessRS As String
    ''' <summary>
    ''' Script that rebuilds the outcome combo for the current event step; it stays unset when no
    ''' current step is found.
    ''' </summary>
    Protected OutcomeList As String

#Region " Web Form Designer Generated Code "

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
    ''' Runs every query in a fixed order. ProjectID comes from the Detail rows and EventDetailID
    ''' from the current-event rows, and both must be read before the later blocks that test them.
    ''' Each list is built by appending "::" before every record after the first, so the text has no
    ''' leading or trailing separator.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        If Request.QueryString("TempDocumentList") <> "" Then
            Dim DeleteTempDocumentDBCmd As SqlClient.SqlCommand
            Dim DeleteTempDocumentParam As SqlClient.SqlParameter

            Dim TempDocumentList As String
            Dim ListOfTempDocument() As String
            Dim j As Integer

            ' One command object is reused for every ID; clearing its parameters after each call
            ' keeps it to a single @TempDocumentID.
            DeleteTempDocumentDBCmd = New SqlClient.SqlCommand("Document_ClearTempDocument_ByTempDocumentID", Session("DBCon"))
            DeleteTempDocumentDBCmd.CommandType = CommandType.StoredProcedure

            TempDocumentList = Request.QueryString("TempDocumentList")

            ' Pipe-separated IDs, e.g. "12|15" runs the delete twice, first with 12 and then with
            ' 15.
            ListOfTempDocument = Split(TempDocumentList, "|")
            For j = 0 To UBound(ListOfTempDocument)
                DeleteTempDocumentParam = New SqlClient.SqlParameter("@TempDocumentID", SqlDbType.Int)
                ' The string piece is converted to an int when the command runs, so a non-numeric
                ' piece makes that call fail.
                DeleteTempDocumentParam.Value = ListOfTempDocument(j)
                DeleteTempDocumentDBCmd.Parameters.Add(DeleteTempDocumentParam)
                DeleteTempDocumentDBCmd.ExecuteNonQuery()
                DeleteTempDocumentDBCmd.Parameters.Clear()
            Next
        End If

        Dim RequestDBCmd As SqlClient.SqlCommand
        Dim RequestParam As SqlClient.SqlParameter
        Dim RequestDA As SqlClient.SqlDataAdapter

        Dim EnvironmentDBCmd As SqlClient.SqlCommand
        Dim EnvironmentParam As SqlClient.SqlParameter
        Dim EnvironmentDA As SqlClient.SqlDataAdapter

        Dim EventHistoryDBCmd As SqlClient.SqlCommand
        Dim EventHistoryParam As SqlClient.SqlParameter
        Dim EventHistoryDA As SqlClient.SqlDataAdapter

        Dim CurrentEventDBCmd As SqlClient.SqlCommand
        Dim CurrentEventParam As SqlClient.SqlParameter
        Dim CurrentEventDA As SqlClient.SqlDataAdapter

        Dim DocumentDBCmd As SqlClient.SqlCommand
        Dim DocumentParam As SqlClient.SqlParameter
        Dim DocumentDA As SqlClient.SqlDataAdapter

        Dim AreaDBCmd As SqlClient.SqlCommand
        Dim AreaParam As SqlClient.SqlParameter
        Dim AreaDA As SqlClient.SqlDataAdapter

        Dim AssignedToDBCmd As SqlClient.SqlCommand
        Dim AssignedToParam As SqlClient.SqlParameter
        Dim AssignedToDA As SqlClient.SqlDataAdapter
        Dim LookupRS As DataSet

        Dim OutcomeDBCmd As SqlClient.SqlCommand
        Dim OutcomeParam As SqlClient.SqlParameter
        Dim OutcomeDA As SqlClient.SqlDataAdapter
        Dim Outcome_ds As DataSet

        Dim DS As New DataSet
        Dim ProjectID As String
        Dim i As Integer
        Dim LUEvent_id As Integer
        Dim EventDetailID As String
        Dim DateOfEvent As String

        ChangeRequestID = Request.QueryString("ChangeRequestID")

        RequestDBCmd = New SqlClient.SqlCommand("Web_ChangeRequest_GetDetails_ByRequestID", Session("DBCon"))
        RequestDBCmd.CommandType = CommandType.StoredProcedure
        RequestParam = New SqlClient.SqlParameter("@ChangeRequestID", SqlDbType.Int)
        RequestParam.Value = ChangeRequestID
        RequestDBCmd.Parameters.Add(RequestParam)

        RequestDA = New SqlClient.SqlDataAdapter(RequestDBCmd)
        ' Detail, Environment and Document tables all share DS, each under its own table name.
        RequestDA.Fill(DS, "Detail")

        For i = 0 To DS.Tables("Detail").Rows.Count - 1
            ' ProjectID is left unset when no Detail row exists; Nothing then compares equal to ""
            ' below, which skips the document and lookup block.
            ProjectID = DS.Tables("Detail").Rows(i).Item("ProjectID").ToString
            ChangeRequestDetail = "Panel.document.RequestFrm.RSPrimaryID.value = " & ChangeRequestID & ";" & vbCrLf _
            & "Panel.document.RequestFrm.TitleEdit.value = '" & JsEncode(DS.Tables("Detail").Rows(i).Item("Title").ToString) & "';" & vbCrLf _
            & "Panel.SetValue(Panel.document.RequestFrm.TypeCmb, " & DS.Tables("Detail").Rows(i).Item("RequestTypeID").ToString & ");" & vbCrLf _
            & "Panel.SetValue(Panel.document.RequestFrm.ProjectNameCmb, " & DS.Tables("Detail").Rows(i).Item("ProjectID").ToString & ");" & vbCrLf _
            & "Panel.SetValue(Panel.document.RequestFrm.VersionCmb, " & DS.Tables("Detail").Rows(i).Item("VersionID").ToString & ");" & vbCrLf _
            & "Panel.SetValue(Panel.document.RequestFrm.PriorityCmb, " & DS.Tables("Detail").Rows(i).Item("PriorityID").ToString & ");" & vbCrLf _
            & "Panel.document.RequestFrm.CurrentEventID.value = " & DS.Tables("Detail").Rows(i).Item("EventID").ToString & ";" & vbCrLf _
            & "Panel.WriteText('RequestIDLbl', ""<b class='bold'>" & ChangeRequestID & "</b>"");" & vbCrLf _
            & "Panel.WriteText('SubmittedAtVersionLbl', ""<b class='bold'>" & JsEncode(Server.HtmlEncode(DS.Tables("Detail").Rows(i).Item("SubmittedAtVersion").ToString)) & "</b>"");" & vbCrLf _
            & "Panel.WriteText('RequestEventLbl', ""<b class='bold'>" & JsEncode(Server.HtmlEncode(DS.Tables("Detail").Rows(i).Item("Status").ToString)) & "</b>"");" & vbCrLf

            ' A database null gives an empty ToString, so the combo is left alone rather than
            ' emitting SetValue with no argument.
            If DS.Tables("Detail").Rows(i).Item("AreaID").ToString <> "" Then
                ChangeRequestDetail = ChangeRequestDetail & "Panel.SetValue(Panel.document.RequestFrm.AreaCmb, " & DS.Tables("Detail").Rows(i).Item("AreaID").ToString & ");" & vbCrLf
            End If
            If DS.Tables("Detail").Rows(i).Item("FrequencyID").ToString <> "" Then
                ChangeRequestDetail = ChangeRequestDetail & "Panel.SetValue(Panel.document.RequestFrm.FrequencyCmb, " & DS.Tables("Detail").Rows(i).Item("FrequencyID").ToString & ");" & vbCrLf
            End If
            If DS.Tables("Detail").Rows(i).Item("AssignedTo").ToString <> "" Then
                ChangeRequestDetail = ChangeRequestDetail & "Panel.SetValue(Panel.document.RequestFrm.AssignedToCmb, " & DS.Tables("Detail").Rows(i).Item("AssignedTo").ToString & ");" & vbCrLf
            End If
        Next

        EnvironmentDBCmd = New SqlClient.SqlCommand("Web_ChangeRequest_GetEnvironmentVar_ByChangeRequestID", Session("DBCon"))
        EnvironmentDBCmd.CommandType = CommandType.StoredProcedure
        EnvironmentParam = New SqlClient.SqlParameter("@ChangeRequestID", SqlDbType.Int)
        EnvironmentParam.Value = ChangeRequestID
        EnvironmentDBCmd.Parameters.Add(EnvironmentParam)

        EnvironmentDA = New SqlClient.SqlDataAdapter(EnvironmentDBCmd)
        EnvironmentDA.Fill(DS, "Environment")

        EnvironmentRS = ""
        For i = 0 To DS.Tables("Environment").Rows.Count - 1
            ' Separator first, then the record, e.g. two rows give
            ' "1|7|PATH|x|None::2|7|HOME|y|None".
            If EnvironmentRS <> "" Then EnvironmentRS = EnvironmentRS & "::"
            EnvironmentRS = EnvironmentRS _
            & DS.Tables("Environment").Rows(i).Item("EnvironmentVarID").ToString & "|" _
            & DS.Tables("Environment").Rows(i).Item("ChangeRequestID").ToString & "|" _
            & DS.Tables("Environment").Rows(i).Item("VariableName").ToString & "|" _
            & DS.Tables("Environment").Rows(i).Item("Value").ToString & "|None"
        Next

        CurrentEventDBCmd = New SqlClient.SqlCommand("Web_ChangeRequest_GetCurrentEvent_ByChangeRequestID", Session("DBCon"))
        CurrentEventDBCmd.CommandType = CommandType.StoredProcedure
        CurrentEventParam = New SqlClient.SqlParameter("@ChangeRequestID", SqlDbType.Int)
        CurrentEventParam.Value = ChangeRequestID
        CurrentEventDBCmd.Parameters.Add(CurrentEventParam)

        CurrentEventDA = New SqlClient.SqlDataAdapter(CurrentEventDBCmd)
        ' The current-event rows go into their own DataSet rather than DS.
        Dim CurrentEvent_ds As New DataSet
        CurrentEventDA.Fill(CurrentEvent_ds, "Event")

        EventProcessRS = ""

        For i = 0 To CurrentEvent_ds.Tables("Event").Rows.Count - 1
            If EventProcessRS <> "" Then EventProcessRS = EventProcessRS & "::"
            ' A null outcome ID becomes 0; a non-empty string is converted to the Integer by
            ' implicit conversion.
            If CurrentEvent_ds.Tables("Event").Rows(i).Item("LUEventDetailOutcomeID").ToString <> "" Then
                LUEvent_id = CurrentEvent_ds.Tables("Event").Rows(i).Item("LUEventDetailOutcomeID").ToString
            Else
                LUEvent_id = 0
            End If
            ' Field layout: EventDetailID|Caption|outcome ID|empty
            ' field|Description|InternalNotes|OutcomeByUserID|Process|-1|-1|DescriptionRequired|MustProcessEvent|None.
            ' The two flags are lower-cased, so True becomes true.
            EventProcessRS = EventProcessRS _
            & CurrentEvent_ds.Tables("Event").Rows(i).Item("EventDetailID").ToString & "|" _
            & CurrentEvent_ds.Tables("Event").Rows(i).Item("EventDetailCaption").ToString & "|" _
            & LUEvent_id.ToString & "||" _
            & CurrentEvent_ds.Tables("Event").Rows(i).Item("Description").ToString & "|" _
            & CurrentEvent_ds.Tables("Event").Rows(i).Item("InternalNotes").ToString & "|" _
            & CurrentEvent_ds.Tables("Event").Rows(i).Item("OutcomeByUserID").ToString & "|" _
            & CurrentEvent_ds.Tables("Event").Rows(i).Item("Process").ToString & "|" _
            & "-1|-1|" _
            & CurrentEvent_ds.Tables("Event").Rows(i).Item("DescriptionRequired").ToString.ToLower & "|" _
            & CurrentEvent_ds.Tables("Event").Rows(i).Item("MustProcessEvent").ToString.ToLower & "|None"

            ' Overwritten on each row, so the outcome lookup below uses the LUEventDetailID of the
            ' last current-event row; with no rows it stays unset and outcomes are skipped.
            EventDetailID = CurrentEvent_ds.Tables("Event").Rows(i).Item("LUEventDetailID").ToString

        Next

        EventHistoryDBCmd = New SqlClient.SqlCommand("ChangeRequest_ListEventHistory", Session("DBCon"))
        EventHistoryDBCmd.CommandType = CommandType.StoredProcedure
        EventHistoryParam = New SqlClient.SqlParameter("@ChangeRequestID", SqlDbType.Int)
        EventHistoryParam.Value = ChangeRequestID
        EventHistoryDBCmd.Parameters.Add(EventHistoryParam)

        EventHistoryDA = New SqlClient.SqlDataAdapter(EventHistoryDBCmd)
        Dim EventHistory_ds As New DataSet
        EventHistoryDA.Fill(EventHistory_ds, "EventHistory")

        For i = 0 To EventHistory_ds.Tables("EventHistory").Rows.Count - 1

            ' EventHistoryRS is never cleared before this loop, unlike the other record strings,
            ' so records are only ever appended to it.
            If EventHistoryRS <> "" Then EventHistoryRS = EventHistoryRS & "::"
            ' Reset per row, so a null date gives an empty date field instead of the previous
            ' row's date.
            DateOfEvent = ""
            If EventHistory_ds.Tables("EventHistory").Rows(i).Item("DateOfEvent").ToString <> "" Then
                ' Formatted with the session's DateFormat through PharseDate.
                DateOfEvent = PharseDate(CType(EventHistory_ds.Tables("EventHistory").Rows(i).Item("DateOfEvent"), Date), Session("DateFormat"))
            End If
            EventHistoryRS = EventHistoryRS _
            & EventHistory_ds.Tables("EventHistory").Rows(i).Item("EventDetailID").ToString & "|" _
            & EventHistory_ds.Tables("EventHistory").Rows(i).Item("Description").ToString & "|" _
            & EventHistory_ds.Tables("EventHistory").Rows(i).Item("InternalNotes").ToString & "|" _
            & EventHistory_ds.Tables("EventHistory").Rows(i).Item("Caption").ToString & "|" _
            & EventHistory_ds.Tables("EventHistory").Rows(i).Item("ParentID").ToString & "|" _
            & EventHistory_ds.Tables("EventHistory").Rows(i).Item("ProcessBy").ToString & "|" _
            & DateOfEvent & "|None"
        Next

        ' Documents and all three lookups are keyed to the request's project, so none of them load
        ' without a Detail row.
        If ProjectID <> "" Then

            DocumentDBCmd = New SqlClient.SqlCommand("Web_ChangeRequest_GetDocument_ByChangeRequestID", Session("DBCon"))
            DocumentDBCmd.CommandType = CommandType.StoredProcedure
            DocumentParam = New SqlClient.SqlParameter("@ChangeRequestID", SqlDbType.Int)
            DocumentParam.Value = ChangeRequestID
            DocumentDBCmd.Parameters.Add(DocumentParam)

            DocumentDA = New SqlClient.SqlDataAdapter(DocumentDBCmd)
            DocumentDA.Fill(DS, "Document")

            DocumentRS = ""
            For i = 0 To DS.Tables("Document").Rows.Count - 1
                If DocumentRS <> "" Then DocumentRS = DocumentRS & "::"

                DateOfEvent = ""
                If DS.Tables("Document").Rows(i).Item("DateAttached").ToString <> "" Then
                    ' DateOfEvent is reused here to hold the attachment date in the same session
                    ' format.
                    DateOfEvent = PharseDate(CType(DS.Tables("Document").Rows(i).Item("DateAttached"), Date), Session("DateFormat"))
                End If
                DocumentRS = DocumentRS _
                & DS.Tables("Document").Rows(i).Item("DocumentID").ToString & "|" _
                & "-1|" _
                & DS.Tables("Document").Rows(i).Item("ChangeRequestID").ToString & "|" _
                & DS.Tables("Document").Rows(i).Item("ProjectID").ToString & "|" _
                & DS.Tables("Document").Rows(i).Item("VersionID").ToString & "|" _
                & DS.Tables("Document").Rows(i).Item("FileName").ToString & "|" _
                & DS.Tables("Document").Rows(i).Item("Description").ToString & "|" _
                & DS.Tables("Document").Rows(i).Item("AttachedBy").ToString & "|" _
                & DateOfEvent & "|None"
            Next

            Dim LookupDBCmd As SqlClient.SqlCommand
            Dim LookupParam As SqlClient.SqlParameter
            Dim LookupDA As SqlClient.SqlDataAdapter

            ' Version, Area and AssignTo tables all land in this one DataSet under separate names.
            LookupRS = New DataSet

            LookupDBCmd = New SqlClient.SqlCommand("Web_ChangeRequest_GetVersion_ByProjectID", Session("DBCon"))
            LookupDBCmd.CommandType = CommandType.StoredProcedure
            LookupParam = New SqlClient.SqlParameter("@ProjectID", SqlDbType.Int)
            LookupParam.Value = ProjectID
            LookupDBCmd.Parameters.Add(LookupParam)

            LookupDA = New SqlClient.SqlDataAdapter(LookupDBCmd)
            LookupDA.Fill(LookupRS, "Version")

            ' Setting options.length to 1 drops every option after the first before the current
            ' ones are added.
            LU_Process = LU_Process & "Panel.RequestFrm.VersionCmb.options.length = 1;" & vbCrLf

            For i = 0 To LookupRS.Tables("Version").Rows.Count - 1
                ' Each entry becomes AddComboItem(combo, id, 'caption'), with only the caption
                ' script-encoded.
                LU_Process = LU_Process _
                & "Panel.AddComboItem(Panel.RequestFrm.VersionCmb, " & LookupRS.Tables("Version").Rows(i).Item("VersionID").ToString & ", '" & JsEncode(LookupRS.Tables("Version").Rows(i).Item("Version").ToString) & "');" & vbCrLf
            Next

            AreaDBCmd = New SqlClient.SqlCommand("Web_ChangeRequest_GetArea_ByProjectID", Session("DBCon"))
            AreaDBCmd.CommandType = CommandType.StoredProcedure
            AreaParam = New SqlClient.SqlParameter("@ProjectID", SqlDbType.Int)
            AreaParam.Value = ProjectID
            AreaDBCmd.Parameters.Add(AreaParam)

            AreaDA = New SqlClient.SqlDataAdapter(AreaDBCmd)
            AreaDA.Fill(LookupRS, "Area")

            LU_Process = LU_Process & "Panel.RequestFrm.AreaCmb.options.length = 1;" & vbCrLf

            For i = 0 To LookupRS.Tables("Area").Rows.Count - 1
                LU_Process = LU_Process _
                & "Panel.AddComboItem(Panel.RequestFrm.AreaCmb, " & LookupRS.Tables("Area").Rows(i).Item("AreaID").ToString & ", '" & JsEncode(LookupRS.Tables("Area").Rows(i).Item("Area").ToString) & "');" & vbCrLf
            Next

            AssignedToDBCmd = New SqlClient.SqlCommand("Web_ChangeRequest_GetAissgnTo_ByProjectID", Session("DBCon"))
            AssignedToDBCmd.CommandType = CommandType.StoredProcedure
            AssignedToParam = New SqlClient.SqlParameter("@ProjectID", SqlDbType.Int)
            AssignedToParam.Value = ProjectID
            AssignedToDBCmd.Parameters.Add(AssignedToParam)

            AssignedToDA = New SqlClient.SqlDataAdapter(AssignedToDBCmd)
            ' Assigned-to entries use ClientContactID as the value and ContactName as the caption.
            AssignedToDA.Fill(LookupRS, "AssignTo")

            LU_Process = LU_Process & "Panel.RequestFrm.AssignedToCmb.options.length = 1;" & vbCrLf
            For i = 0 To LookupRS.Tables("AssignTo").Rows.Count - 1
                LU_Process = LU_Process _
                & "Panel.AddComboItem(Panel.RequestFrm.AssignedToCmb, " & LookupRS.Tables("AssignTo").Rows(i).Item("ClientContactID").ToString & ", '" & JsEncode(LookupRS.Tables("AssignTo").Rows(i).Item("ContactName").ToString) & "');" & vbCrLf
            Next
        End If

        ' Only runs when a current event step supplied an LUEventDetailID.
        If EventDetailID <> "" Then
            OutcomeDBCmd = New SqlClient.SqlCommand("Web_ChangeRequest_ListOutcome_ByLUEventDetailID", Session("DBCon"))
            OutcomeDBCmd.CommandType = CommandType.StoredProcedure
            OutcomeParam = New SqlClient.SqlParameter("@LUEventDetailID", SqlDbType.Int)
            OutcomeParam.Value = EventDetailID
            OutcomeDBCmd.Parameters.Add(OutcomeParam)

            OutcomeDA = New SqlClient.SqlDataAdapter(OutcomeDBCmd)
            Outcome_ds = New DataSet
            OutcomeDA.Fill(Outcome_ds, "Outcome")

            ' Assigned rather than appended, so the list holds only this step's outcomes after the
            ' combo is cut back to its first option.
            OutcomeList = "Panel.RequestFrm.OutcomeCmb.options.length = 1;" & vbCrLf
            For i = 0 To Outcome_ds.Tables("Outcome").Rows.Count - 1
                OutcomeList = OutcomeList & "Panel.AddComboItem(Panel.RequestFrm.OutcomeCmb, " & Outcome_ds.Tables("Outcome").Rows(i).Item("LUEventDetailOutcomeID").ToString & ", '" & JsEncode(Outcome_ds.Tables("Outcome").Rows(i).Item("Outcome").ToString) & "');" & vbCrLf
            Next
        End If

        ' Runs after all fields are set, so binding expressions see the finished strings.
        Page.DataBind()
    End Sub

    Private Function JsEncode(ByVal Value As String) As String
        Dim sb As New System.Text.StringBuilder
        Dim c As Char
        Dim code As Integer
        ' A null value gives an empty string rather than an error.
        If Value Is Nothing Then Return ""
        For Each c In Value
            code = AscW(c)
            If code < 32 OrElse code = &H2028 OrElse code = &H2029 OrElse c = "\"c OrElse c = "'"c OrElse c = """"c OrElse c = "<"c OrElse c = ">"c OrElse c = "&"c Then
                sb.Append("\u")
                sb.Append(code.ToString("x4"))
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function

End Class
