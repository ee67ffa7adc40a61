''' <summary>
''' Saves an event together with its detail, outcome and notification rows, all posted as delimited
''' text in form fields. On postback, Page_Load first asks Web_Event_CheckEventIsUnique how many
''' events match the posted ID and name; if any do, it only sets ActionType to "Exist" and writes
''' nothing. Otherwise it saves the event header with Web_Process_Event, then walks the
''' RSEventDetail, RSEventOutcome and RSEventNotify payloads in that order, making one
''' stored-procedure call per record whose action field isn't "None". Every command uses the
''' connection held in Session("DBCon"), and Flag is set to "EXECUTED" once the postback is handled.
''' </summary>
Public Class SaveEventFrm
    Inherits ProjectTemplateFrm

    Protected WithEvents ActionType As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Set from the posted LUEventID only after every child payload is processed; on a duplicate
    ''' name it keeps whatever the form posted.
    ''' </summary>
    Protected WithEvents LUEventID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents EventEdit As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Set to "EXECUTED" at the end of every postback, in both the duplicate and the saved case, so
    ''' it marks that the request ran, not that data changed.
    ''' </summary>
    Protected WithEvents Flag As System.Web.UI.HtmlControls.HtmlInputHidden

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
    ''' Nothing happens on a first load. Every command reuses the connection from Session("DBCon")
    ''' without opening or closing it, so that connection must already be open. Nothing wraps the
    ''' calls in a transaction, so an exception in a later step stops the remaining calls while
    ''' earlier ones have already run.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strAction As String, sqlCmd As SqlClient.SqlCommand
        Dim sqlCmdB As SqlClient.SqlCommand, sqlCmdC As SqlClient.SqlCommand, sqlCmdD As SqlClient.SqlCommand, sqlCmdE As SqlClient.SqlCommand
        Dim sqlParamA As SqlClient.SqlParameter, sqlParamB As SqlClient.SqlParameter, sqlParamC As SqlClient.SqlParameter
        Dim sqlParamD As SqlClient.SqlParameter, sqlParamE As SqlClient.SqlParameter, sqlParamF As SqlClient.SqlParameter, sqlParamG As SqlClient.SqlParameter
        Dim sqlCheckParam As SqlClient.SqlParameter

        If Page.IsPostBack Then
            strAction = Request.Form("ActionType")

            ' Check Whether the Event name is duplicated
            sqlCmd = New SqlClient.SqlCommand("Web_Event_CheckEventIsUnique", CType(Session("DBCon"), SqlClient.SqlConnection))
            sqlCmd.CommandType = CommandType.StoredProcedure

            ' The form strings go in as they are; SqlClient converts them to the declared types
            ' when the command runs, so a non-numeric LUEventID makes ExecuteNonQuery throw.
            sqlParamA = New SqlClient.SqlParameter("@LUEventID", SqlDbType.Int)
            sqlParamA.Value = Request.Form("LUEventID")
            sqlCmd.Parameters.Add(sqlParamA)

            sqlParamB = New SqlClient.SqlParameter("@Event", SqlDbType.VarChar, 30)
            sqlParamB.Value = Request.Form("EventEdit")
            sqlCmd.Parameters.Add(sqlParamB)

            ' The procedure reports the match count through this output parameter, which is read
            ' back after ExecuteNonQuery.
            sqlCheckParam = New SqlClient.SqlParameter("@NumberOfMatch", SqlDbType.Int)
            sqlCheckParam.Direction = ParameterDirection.Output
            sqlCmd.Parameters.Add(sqlCheckParam)

            sqlCmd.ExecuteNonQuery()

            ' Any positive count blocks the save: with a count of 1, ActionType becomes "Exist"
            ' and the whole Else branch, header and all child records included, is skipped.
            If sqlCmd.Parameters("@NumberOfMatch").Value > 0 Then
                ActionType.Value = "Exist"
            Else
                ' Insert a new event or update event detail 
                sqlCmdB = New SqlClient.SqlCommand("Web_Process_Event", CType(Session("DBCon"), SqlClient.SqlConnection))
                sqlCmdB.CommandType = CommandType.StoredProcedure

                ' The parameters are built again rather than taken from the check command, because
                ' an SqlParameter can belong to only one command's parameter collection at a time.
                sqlParamA = New SqlClient.SqlParameter("@LUEventID", SqlDbType.Int)
                sqlParamA.Value = Request.Form("LUEventID")
                sqlCmdB.Parameters.Add(sqlParamA)

                sqlParamB = New SqlClient.SqlParameter("@Event", SqlDbType.VarChar, 30)
                sqlParamB.Value = Request.Form("EventEdit")
                sqlCmdB.Parameters.Add(sqlParamB)

                sqlParamC = New SqlClient.SqlParameter("@InitialStatusID", SqlDbType.Int)
                sqlParamC.Value = Request.Form("InitialStatusID")
                sqlCmdB.Parameters.Add(sqlParamC)

                sqlParamD = New SqlClient.SqlParameter("@InitialLUEventDetailID", SqlDbType.Int)
                sqlParamD.Value = Request.Form("InitialLUEventDetailID")
                sqlCmdB.Parameters.Add(sqlParamD)

                sqlParamE = New SqlClient.SqlParameter("@Action", SqlDbType.VarChar, 10)
                sqlParamE.Value = Request.Form("ActionType")
                sqlCmdB.Parameters.Add(sqlParamE)

                sqlCmdB.ExecuteNonQuery()
                sqlCmdB.Parameters.Clear()

                ' Stores the recordset sent by the datalist 
                Dim strRecordset As String
                Dim arrFields() As String
                Dim arrRecords() As String
                Dim intCounter As Integer

                ' Procees records for EventDetail 
                sqlCmdC = New SqlClient.SqlCommand("Web_Process_EventDetail", CType(Session("DBCon"), SqlClient.SqlConnection))
                sqlCmdC.CommandType = CommandType.StoredProcedure

                ' Detail records are separated by "::" and their fields by "|". A missing form
                ' field reads as Nothing, which VB compares equal to "", so both cases skip the
                ' loop.
                strRecordset = Request.Form("RSEventDetail")

                If strRecordset <> "" Then
                    arrRecords = Split(strRecordset, "::")
                    For intCounter = 0 To UBound(arrRecords)
                        ' Each record must carry at least nine fields, since index 8 is read for
                        ' every record; fewer makes arrFields(8) throw IndexOutOfRangeException.
                        arrFields = Split(arrRecords(intCounter), "|")

                        ' Add new, recently added or update EventDetail for this event
                        ' If not, skip it
                        If arrFields(8) <> "None" Then

                            ' Create a new SQL parameter object. Set its value and add it to reprsent the field
                            ' value in our SQL statement
                            sqlParamA = New SqlClient.SqlParameter("@LUEventDetailID", SqlDbType.Int)
                            ' Int turns the text into a number rounded down, so "3.7" gives 3;
                            ' non-numeric text throws here, before the procedure runs. Only this
                            ' loop converts numeric fields itself; the outcome and notification
                            ' loops pass strings.
                            sqlParamA.Value = Int(arrFields(0))
                            sqlCmdC.Parameters.Add(sqlParamA)

                            sqlParamB = New SqlClient.SqlParameter("@LUEventID", SqlDbType.Int)
                            sqlParamB.Value = Int(arrFields(1))
                            sqlCmdC.Parameters.Add(sqlParamB)

                            sqlParamC = New SqlClient.SqlParameter("@EventDetail", SqlDbType.VarChar, 100)
                            sqlParamC.Value = arrFields(2)
                            sqlCmdC.Parameters.Add(sqlParamC)

                            ' @TimeLimitDays is a TinyInt, so the value must lie between 0 and 255
                            ' or the call fails.
                            sqlParamF = New SqlClient.SqlParameter("@TimeLimitDays", SqlDbType.TinyInt)
                            sqlParamF.Value = Int(arrFields(3))
                            sqlCmdC.Parameters.Add(sqlParamF)

                            sqlParamD = New SqlClient.SqlParameter("@DefaultOutcomeID", SqlDbType.SmallInt)
                            sqlParamD.Value = Int(arrFields(4))
                            sqlCmdC.Parameters.Add(sqlParamD)

                            sqlParamG = New SqlClient.SqlParameter("@ResponseByID", SqlDbType.Int)
                            sqlParamG.Value = Int(arrFields(5))
                            sqlCmdC.Parameters.Add(sqlParamG)

                            Dim blnTmp1 As Boolean
                            sqlParamE = New SqlClient.SqlParameter("@DescriptionRequired", SqlDbType.Bit)
                            ' Only the text "true" sets the bit; "false", an empty string or any
                            ' other text stores False.
                            If (arrFields(6) = "true") Then blnTmp1 = True Else blnTmp1 = False
                            sqlParamE.Value = blnTmp1
                            sqlCmdC.Parameters.Add(sqlParamE)

                            Dim blnTmp As Boolean
                            sqlParamF = New SqlClient.SqlParameter("@MustProcess", SqlDbType.Bit)
                            If (arrFields(7) = "true") Then blnTmp = True Else blnTmp = False
                            sqlParamF.Value = blnTmp
                            sqlCmdC.Parameters.Add(sqlParamF)

                            sqlParamG = New SqlClient.SqlParameter("@Action", SqlDbType.VarChar, 10)
                            sqlParamG.Value = arrFields(8)
                            sqlCmdC.Parameters.Add(sqlParamG)

                            sqlCmdC.ExecuteNonQuery()
                            ' Clearing after each call lets the next record add fresh parameters
                            ' with the same names to this one reused command.
                            sqlCmdC.Parameters.Clear()
                        End If
                    Next
                End If

                ' Procees records for EventOutcome 
                sqlCmdD = New SqlClient.SqlCommand("Web_Process_EventOutcome", CType(Session("DBCon"), SqlClient.SqlConnection))
                sqlCmdD.CommandType = CommandType.StoredProcedure

                ' Outcome records use the same "::" and "|" layout with the action in field 5, so
                ' each record needs at least six fields.
                If Not (Request.Form("RSEventOutcome") = "") Then
                    arrRecords = Split(Request.Form("RSEventOutcome"), "::")

                    For intCounter = 0 To UBound(arrRecords)
                        arrFields = Split(arrRecords(intCounter), "|")

                        ' Add new, recently added or update EventOutcome for this event
                        ' If not, skip it
                        If arrFields(5) <> "None" Then

                            ' Create a new SQL parameter object. Set its value and add it to reprsent the field
                            ' value in our SQL statement
                            sqlParamA = New SqlClient.SqlParameter("@LUEventDetailOutcomeID", SqlDbType.Int)
                            ' These values stay strings and are converted to Int when the command
                            ' executes, so empty or non-numeric text makes that call throw.
                            sqlParamA.Value = arrFields(0)
                            sqlCmdD.Parameters.Add(sqlParamA)

                            sqlParamB = New SqlClient.SqlParameter("@LUEventDetailID", SqlDbType.Int)
                            sqlParamB.Value = arrFields(1)
                            sqlCmdD.Parameters.Add(sqlParamB)

                            sqlParamC = New SqlClient.SqlParameter("@Outcome", SqlDbType.VarChar, 30)
                            sqlParamC.Value = arrFields(2)
                            sqlCmdD.Parameters.Add(sqlParamC)

                            sqlParamD = New SqlClient.SqlParameter("@NextLUEventDetailID", SqlDbType.Int)
                            sqlParamD.Value = arrFields(3)
                            sqlCmdD.Parameters.Add(sqlParamD)

                            sqlParamE = New SqlClient.SqlParameter("@ResultStatusID", SqlDbType.Int)
                            sqlParamE.Value = arrFields(4)
                            sqlCmdD.Parameters.Add(sqlParamE)

                            sqlParamF = New SqlClient.SqlParameter("@Action", SqlDbType.VarChar, 10)
                            sqlParamF.Value = arrFields(5)
                            sqlCmdD.Parameters.Add(sqlParamF)

                            sqlCmdD.ExecuteNonQuery()
                            sqlCmdD.Parameters.Clear()
                        End If
                    Next
                End If

                '--------------------------------------------------------------------------------------------------------------

                ' Procees records for EventNotification
                sqlCmdE = New SqlClient.SqlCommand("Web_Process_EventNotification", CType(Session("DBCon"), SqlClient.SqlConnection))
                sqlCmdE.CommandType = CommandType.StoredProcedure

                ' Notification records follow the outcome layout: at least six fields, with the
                ' action in field 5.
                If Not (Request.Form("RSEventNotify") = "") Then
                    arrRecords = Split(Request.Form("RSEventNotify"), "::")

                    For intCounter = 0 To UBound(arrRecords)
                        arrFields = Split(arrRecords(intCounter), "|")

                        ' Add new, recently added or update EventNotification for this event
                        ' If not, skip it
                        If arrFields(5) <> "None" Then

                            ' Create a new SQL parameter object. Set its value and add it to reprsent the field
                            ' value in our SQL statement
                            sqlParamA = New SqlClient.SqlParameter("@EventOutcomeNotifyID", SqlDbType.Int)
                            sqlParamA.Value = arrFields(0)
                            sqlCmdE.Parameters.Add(sqlParamA)

                            sqlParamB = New SqlClient.SqlParameter("@EventOutcomeID", SqlDbType.Int)
                            sqlParamB.Value = arrFields(1)
                            sqlCmdE.Parameters.Add(sqlParamB)

                            ' @ContactUser is a TinyInt, so the text must be a whole number from 0
                            ' to 255.
                            sqlParamC = New SqlClient.SqlParameter("@ContactUser", SqlDbType.TinyInt)
                            sqlParamC.Value = arrFields(2)
                            sqlCmdE.Parameters.Add(sqlParamC)

                            sqlParamD = New SqlClient.SqlParameter("@RoleID", SqlDbType.Int)
                            sqlParamD.Value = arrFields(3)
                            sqlCmdE.Parameters.Add(sqlParamD)

                            sqlParamE = New SqlClient.SqlParameter("@EmailTemplateID", SqlDbType.Int)
                            sqlParamE.Value = arrFields(4)
                            sqlCmdE.Parameters.Add(sqlParamE)

                            sqlParamF = New SqlClient.SqlParameter("@Action", SqlDbType.VarChar, 10)
                            sqlParamF.Value = arrFields(5)
                            sqlCmdE.Parameters.Add(sqlParamF)

                            sqlCmdE.ExecuteNonQuery()
                            sqlCmdE.Parameters.Clear()
                        End If
                    Next
                End If

                '--------------------------------------------------------------------------------------------

                LUEventID.Value = Request.Form("LUEventID")

            End If

            sqlCmd.Parameters.Clear()
            Flag.Value = "EXECUTED"

        End If
    End Sub

End Class
