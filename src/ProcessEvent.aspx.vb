' Gathers what the client needs about one event type, chosen by the LUEventID query value, from
' four stored procedures run on the Session("DBCon") connection. The first query sets single
' scalar fields. Each of the other three becomes a flat string of records joined by "::", with
' fields joined by "|" and each record ending in "None". Outcome records carry an LUEventDetailID
' and notification records an EventOutcomeID, the same ids that begin detail and outcome records,
' so the strings can be matched to each other once split. Page.DataBind at the end lets the page's
' binding expressions read all the protected fields.
Imports System.Web.UI.WebControls
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports System.Security.Cryptography
Imports System.Security.Cryptography.DESCryptoServiceProvider
Imports System.Net.Mail
Imports System.Object
Public Class ProcessEvent
    Inherits ProjectTemplateFrm

    ''' <summary>
    ''' These fields are protected so the page's binding expressions can read them. All of them are
    ''' Strings, so ids and flags are carried as text.
    ''' </summary>
    Protected EventDetailRS, LUEventID, EventStr, InitialStatusID, InitialLUEventDetailID, EventOutcomeRS, EventNotificationRS As String

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim cmdEvent As SqlCommand = New SqlCommand("Web_Event_GetEvent_ByLUEventID", CType(Session("DBCon"), SqlConnection))
        cmdEvent.CommandType = CommandType.StoredProcedure

        Dim prmEvent As New SqlParameter("@LUEventID", SqlDbType.Int)
        ' The query value is sent as an Int parameter, so a value that is not an integer fails
        ' when the adapter runs the command.
        prmEvent.Value = Request.QueryString("LUEventID")
        cmdEvent.Parameters.Add(prmEvent)

        Dim dadEvent As SqlDataAdapter = New SqlDataAdapter(cmdEvent)
        Dim dstEvent As DataSet = New DataSet
        ' Fill opens the connection if it is closed and restores its prior state afterward, so the
        ' same session connection serves each of the four queries in turn.
        dadEvent.Fill(dstEvent, "Event")

        Dim intCurrentRow As Integer
        ' Each row overwrites the four fields, so if more than one row comes back only the last is
        ' kept. With no rows, the fields stay Nothing.
        For intCurrentRow = 0 To dstEvent.Tables("Event").Rows.Count - 1
            LUEventID = dstEvent.Tables("Event").Rows(intCurrentRow)("LUEventID").ToString
            EventStr = dstEvent.Tables("Event").Rows(intCurrentRow)("Event").ToString
            InitialStatusID = dstEvent.Tables("Event").Rows(intCurrentRow)("InitialStatusID").ToString
            InitialLUEventDetailID = dstEvent.Tables("Event").Rows(intCurrentRow)("InitialLuEventDetailID").ToString
        Next


        Dim cmdEventDetail As SqlCommand = New SqlCommand("Web_Event_GetLUEventDetail_ByLUEventID", CType(Session("DBCon"), SqlConnection))
        cmdEventDetail.CommandType = CommandType.StoredProcedure

        Dim prmEventDetail As New SqlParameter("@LUEventID", SqlDbType.Int)
        prmEventDetail.Value = Request.QueryString("LUEventID")
        cmdEventDetail.Parameters.Add(prmEventDetail)

        Dim dadEventDetail As SqlDataAdapter = New SqlDataAdapter(cmdEventDetail)
        Dim dstEventDetail As DataSet = New DataSet
        dadEventDetail.Fill(dstEventDetail, "EventDetail")

        ' Reset to "" so the separator test below sees an empty string and the first record gets
        ' no leading "::".
        EventDetailRS = ""
        For intCurrentRow = 0 To dstEventDetail.Tables("EventDetail").Rows.Count - 1
            If EventDetailRS <> "" Then
                EventDetailRS += "::"
            End If
            ' Field order is fixed, so position identifies each field. For example, detail 5 of
            ' event 2 with text Review, 3 days, outcome 7, responder 1 and flags True and False
            ' gives "5|2|Review|3|7|1|true|false|None". A DBNull value becomes an empty field,
            ' which keeps the positions intact.
            EventDetailRS += dstEventDetail.Tables("EventDetail").Rows(intCurrentRow)("LUEventDetailID").ToString + "|" + _
            dstEventDetail.Tables("EventDetail").Rows(intCurrentRow)("LUEventID").ToString + "|" + _
            dstEventDetail.Tables("EventDetail").Rows(intCurrentRow)("EventDetail").ToString + "|" + _
            dstEventDetail.Tables("EventDetail").Rows(intCurrentRow)("TimeLimitDays").ToString + "|" + _
            dstEventDetail.Tables("EventDetail").Rows(intCurrentRow)("DefaultOutcomeID").ToString + "|" + _
            dstEventDetail.Tables("EventDetail").Rows(intCurrentRow)("ResponseByID").ToString + "|" + _
            dstEventDetail.Tables("EventDetail").Rows(intCurrentRow)("DescriptionRequired").ToString.ToLower + "|" + _
            dstEventDetail.Tables("EventDetail").Rows(intCurrentRow)("MustProcessEvent").ToString.ToLower + "|None"
        Next

        Dim cmdEventOutcome As SqlCommand = New SqlCommand("Web_Event_GetLUEventOutcome_ByLUEventID", CType(Session("DBCon"), SqlConnection))
        cmdEventOutcome.CommandType = CommandType.StoredProcedure

        Dim prmEventOutcome As New SqlParameter("@LUEventID", SqlDbType.Int)
        prmEventOutcome.Value = Request.QueryString("LUEventID")
        cmdEventOutcome.Parameters.Add(prmEventOutcome)

        Dim dadEventOutcome As SqlDataAdapter = New SqlDataAdapter(cmdEventOutcome)
        Dim dstEventOutcome As DataSet = New DataSet
        dadEventOutcome.Fill(dstEventOutcome, "EventOutcome")

        EventOutcomeRS = ""
        For intCurrentRow = 0 To dstEventOutcome.Tables("EventOutcome").Rows.Count - 1
            If EventOutcomeRS <> "" Then
                EventOutcomeRS += "::"
            End If
            ' Each outcome record holds the outcome id, LUEventDetailID, Outcome text,
            ' NextLUEventDetailID and ResultStatusID, e.g. "12|5|Approved|6|3|None". An empty next
            ' id comes from a DBNull column.
            EventOutcomeRS += dstEventOutcome.Tables("EventOutcome").Rows(intCurrentRow)("LUEventDetailOutcomeID").ToString + "|" + _
            dstEventOutcome.Tables("EventOutcome").Rows(intCurrentRow)("LUEventDetailID").ToString + "|" + _
            dstEventOutcome.Tables("EventOutcome").Rows(intCurrentRow)("Outcome").ToString + "|" + _
            dstEventOutcome.Tables("EventOutcome").Rows(intCurrentRow)("NextLUEventDetailID").ToString + "|" + _
            dstEventOutcome.Tables("EventOutcome").Rows(intCurrentRow)("ResultStatusID").ToString + "|None"
        Next

        Dim cmdEventNotify As SqlCommand = New SqlCommand("Web_Event_GetLUEventNotify_ByLUEventID", CType(Session("DBCon"), SqlConnection))
        cmdEventNotify.CommandType = CommandType.StoredProcedure

        Dim prmEventNotify As New SqlParameter("@LUEventID", SqlDbType.Int)
        prmEventNotify.Value = Request.QueryString("LUEventID")
        cmdEventNotify.Parameters.Add(prmEventNotify)

        Dim dadEventNotification As SqlDataAdapter = New SqlDataAdapter(cmdEventNotify)
        Dim dstEventNotification As DataSet = New DataSet
        dadEventNotification.Fill(dstEventNotification, "EventNotification")

        EventNotificationRS = ""
        For intCurrentRow = 0 To dstEventNotification.Tables("EventNotification").Rows.Count - 1
            If EventNotificationRS <> "" Then
                EventNotificationRS += "::"
            End If
            ' Notification records use the same layout: notify id, EventOutcomeID, ContactUser,
            ' RoleID and EmailTemplateID. With no rows, the string stays empty.
            EventNotificationRS += dstEventNotification.Tables("EventNotification").Rows(intCurrentRow)("EventOutcomeNotifyID").ToString + "|" + _
            dstEventNotification.Tables("EventNotification").Rows(intCurrentRow)("EventOutcomeID").ToString + "|" + _
            dstEventNotification.Tables("EventNotification").Rows(intCurrentRow)("ContactUser").ToString + "|" + _
            dstEventNotification.Tables("EventNotification").Rows(intCurrentRow)("RoleID").ToString + "|" + _
            dstEventNotification.Tables("EventNotification").Rows(intCurrentRow)("EmailTemplateID").ToString + "|None"
        Next


        ' DataBind runs only after all four strings are built, because binding expressions
        ' evaluated earlier would see empty values.
        Page.DataBind()
    End Sub

End Class
