Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web
Imports System.Math
Imports System.Data.SqlClient

''' <summary>
''' Loads the initial event for the RequestTypeID query value, builds the record string, hidden
''' event value and status script that the markup binds, then builds the outcome list for that
''' event.
''' </summary>
Public Class LU_RequestType
    Inherits ProjectTemplateFrm

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' One record per row, 13 "|" fields in order: -1, EventDetail, default outcome, Event, two
    ''' empty fields, session user ID, 0, LUEventID, InitialStatusID, DescriptionRequired,
    ''' MustProcessEvent, Insert.
    ''' </summary>
    Protected EventProcessRS As String
    Protected PStrLUEvent As String
    Protected PStrScript As String
    ''' <summary>
    ''' Holds the last row's InitialLUEventDetailID until the outcome query runs, then is replaced
    ''' by the script that fills OutcomeCmb.
    ''' </summary>
    Protected OutcomeList As String

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim aOutcomeLUEventDetailID As Integer
        Dim dsLU As New DataSet()


        'Coding for Event Process default ***********************************************************************************
        Dim cmdEvent As New SqlCommand("Web_ChangeRequest_GetInitialEvent_ByRequestTypeID", Session("DBCon"))
        Dim adpEvent As SqlDataAdapter
        Dim paramEvent As SqlParameter

        cmdEvent.CommandType = CommandType.StoredProcedure
        paramEvent = New SqlParameter("@RequestTypeID", SqlDbType.Int)
        paramEvent.Value = Request.QueryString("RequestTypeID")
        cmdEvent.Parameters.Add(paramEvent)
        adpEvent = New SqlDataAdapter(cmdEvent)
        adpEvent.Fill(dsLU, "Request")

        EventProcessRS = ""
        Dim i As Integer
        For i = 0 To dsLU.Tables("Request").Rows.Count - 1
            If EventProcessRS <> "" Then
                EventProcessRS = EventProcessRS & "::"
            End If
            ' A DBNull value gives "" from ToString, so a missing default outcome is sent as -1.
            If dsLU.Tables("Request").Rows(i).Item("DefaultOutcomeID").ToString <> "" Then
                aOutcomeLUEventDetailID = dsLU.Tables("Request").Rows(i).Item("DefaultOutcomeID").ToString
            Else
                aOutcomeLUEventDetailID = -1
            End If

            '@ProcessID , @LUEventDetailID ,@OutcomeID ,@ActualHours ,@EventDescr  ,@Name ,@RequestType ,@RequestTypeID ,@UserID ,@Waiting4UserID ,@PEventID ,@LUEventID  ,@StatusID  ,@NoDesc ,@MustProcessEvent  ,@RecordState 
            'Default outcome,EventDetail,EventDetailID

            EventProcessRS = EventProcessRS & "-1|" & dsLU.Tables("Request").Rows(i).Item("EventDetail").ToString & "|" & aOutcomeLUEventDetailID.ToString & "|" & dsLU.Tables("Request").Rows(i).Item("Event").ToString & "|||" & Session("aUserID").ToString & "|0|" & dsLU.Tables("Request").Rows(i).Item("LUEventID").ToString & "|" & dsLU.Tables("Request").Rows(i).Item("InitialStatusID").ToString & "|" & dsLU.Tables("Request").Rows(i).Item("DescriptionRequired").ToString.ToLower & "|" & dsLU.Tables("Request").Rows(i).Item("MustProcessEvent").ToString.ToLower & "|Insert"

            'Fill the hidden
            PStrLUEvent = dsLU.Tables("Request").Rows(i).Item("LUEventID").ToString

            'Script to change the Status id and txt
            PStrScript = "Panel.RequestFrm.EventEdit.value = '" & HttpUtility.JavaScriptStringEncode(dsLU.Tables("Request").Rows(i).Item("Event").ToString) & "';" & vbCrLf
            PStrScript = PStrScript & "Panel.RequestFrm.StatusID.value = " & dsLU.Tables("Request").Rows(i).Item("InitialStatusID").ToString & ";" & vbCrLf
            ' Status goes through HtmlEncode first because WriteText receives markup, then through
            ' JavaScriptStringEncode because it sits inside a double-quoted JavaScript string.
            PStrScript = PStrScript & "Panel.WriteText('RequestEventLbl', ""<b class='bold'>" & HttpUtility.JavaScriptStringEncode(Server.HtmlEncode(dsLU.Tables("Request").Rows(i).Item("Status").ToString)) & "</b>"");" & vbCrLf

            'Populate outcome
            OutcomeList = dsLU.Tables("Request").Rows(i).Item("InitialLUEventDetailID").ToString

        Next
        'Retrieve outcome.
        If OutcomeList <> "" Then

            Dim cmdOutcome As New SqlCommand("Web_ChangeRequest_ListOutcome_ByLUEventDetailID", Session("DBCon"))
            Dim adpOutcome As SqlDataAdapter
            Dim paramOutcome As SqlParameter

            cmdOutcome.CommandType = CommandType.StoredProcedure
            paramOutcome = New SqlParameter("@LUEventDetailID", SqlDbType.Int)
            ' The ID string is converted to the Int parameter when Fill runs; a non-integer value
            ' makes Fill throw.
            paramOutcome.Value = OutcomeList
            cmdOutcome.Parameters.Add(paramOutcome)

            adpOutcome = New SqlDataAdapter(cmdOutcome)

            adpOutcome.Fill(dsLU, "Outcome")

            'Return LU

            OutcomeList = "Panel.RequestFrm.OutcomeCmb.options.length = 1;" & vbCrLf
            For i = 0 To dsLU.Tables("Outcome").Rows.Count - 1

                ' The option value is LUEventDetailOutcomeID and its text the encoded Outcome
                ' name.
                OutcomeList = OutcomeList & "Panel.AddComboItem(Panel.RequestFrm.OutcomeCmb, " & dsLU.Tables("Outcome").Rows(i).Item("LUEventDetailOutcomeID").ToString & ", '" & HttpUtility.JavaScriptStringEncode(dsLU.Tables("Outcome").Rows(i).Item("Outcome").ToString) & "');" & vbCrLf

            Next
        End If
        '***End of Outcome

        Page.DataBind()


    End Sub

End Class
