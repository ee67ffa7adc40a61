Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.SqlClient

Public Class SaveUserFrm
    Inherits ProjectTemplateFrm

    ''' <summary>
    ''' ActionType becomes "Exist" on a duplicate user name. RecordLockedBy carries the lock owner,
    ''' and Flag is set to "EXECUTED" on every postback.
    ''' </summary>
    Protected WithEvents RecordLockedBy As HtmlInputHidden
    Protected WithEvents UserName As HtmlInputHidden
    Protected WithEvents Flag As HtmlInputHidden
    Protected WithEvents ActionType As HtmlInputHidden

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
    ''' Runs only on postback, on the connection in Session("DBCon"), which must already be open. It
    ''' checks that the user name is unique, checks the lock for the posted user, then saves when no
    ''' lock is held.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Page.IsPostBack Then

            Dim strAction As String
            strAction = Request.Form("ActionType")

            Dim objCheckUser As SqlCommand
            Dim objUserID As SqlParameter
            Dim objUserName As SqlParameter
            Dim objNumberOfMatch As SqlParameter

            'Check For Unique User Name
            objCheckUser = New SqlCommand("Web_User_CheckUserIsUnique", Session("DBCon"))
            objCheckUser.CommandType = CommandType.StoredProcedure

            objUserID = New SqlParameter("@UserID", SqlDbType.BigInt)
            objUserID.Value = Request.Form("UserID")
            objCheckUser.Parameters.Add(objUserID)

            objUserName = New SqlParameter("@UserName", SqlDbType.VarChar, 30)
            objUserName.Value = Request.Form("UserName")
            objCheckUser.Parameters.Add(objUserName)

            objNumberOfMatch = New SqlParameter("@NumberOfMatch", SqlDbType.BigInt)
            objNumberOfMatch.Direction = ParameterDirection.Output
            objCheckUser.Parameters.Add(objNumberOfMatch)

            objCheckUser.ExecuteNonQuery()

            ' A duplicate name does not stop the save here. It only changes strAction to "Exist",
            ' which is still passed as @Action to Web_User_ProcessUserDetail below, whatever the
            ' posted action was.
            If objCheckUser.Parameters("@NumberOfMatch").Value > 0 Then
                strAction = "Exist"
                ActionType.Value = strAction
            End If

            objCheckUser.Parameters.Clear()

            '*********************************************
            'Check Lock POP
            '*********************************************

            Dim objLockCheck As SqlCommand
            Dim objName As SqlParameter
            Dim objValue As SqlParameter
            Dim objRecord As SqlParameter

            ' The lock is looked up by the posted UserID under the name "UserFrm".
            objLockCheck = New SqlCommand("Web_CheckLock", Session("DBCon"))
            objLockCheck.CommandType = CommandType.StoredProcedure
            objName = New SqlParameter("@IDName", SqlDbType.VarChar, 128)
            objName.Value = "UserFrm"
            objLockCheck.Parameters.Add(objName)
            objValue = New SqlParameter("@IDValue", SqlDbType.BigInt)
            objValue.Value = Request.Form("UserID")
            objLockCheck.Parameters.Add(objValue)
            objRecord = New SqlParameter("@RecordLockedBy", SqlDbType.VarChar, 30)
            objRecord.Direction = ParameterDirection.Output
            objLockCheck.Parameters.Add(objRecord)

            objLockCheck.ExecuteNonQuery()

            ' The save runs only when Web_CheckLock returns no lock owner.
            If objLockCheck.Parameters("@RecordLockedBy").Value = "" Then
                '*********************************************
                'Processing Here 
                '*********************************************

                Dim objProcessUser As SqlCommand
                Dim objActionType As SqlParameter
                Dim objUserNameActivity As SqlParameter
                Dim objUserIDActivity As SqlParameter
                Dim objSecurityLevel As SqlParameter
                Dim objClientID As SqlParameter
                Dim objClientContactID As SqlParameter
                Dim objDisabled As SqlParameter
                Dim objLockedOut As SqlParameter
                Dim objResetPassword As SqlParameter

                objProcessUser = New SqlCommand("Web_User_ProcessUserDetail", Session("DBCon"))
                objProcessUser.CommandType = CommandType.StoredProcedure

                objUserIDActivity = New SqlParameter("@UserID", SqlDbType.BigInt)
                objUserIDActivity.Value = Request.Form("UserID")
                objProcessUser.Parameters.Add(objUserIDActivity)

                objUserNameActivity = New SqlParameter("@UserName", SqlDbType.VarChar, 30)
                objUserNameActivity.Value = Request.Form("UserName")
                objProcessUser.Parameters.Add(objUserNameActivity)

                objSecurityLevel = New SqlParameter("@SecurityLevel", SqlDbType.BigInt)
                objSecurityLevel.Value = Request.Form("SecurityLevel")
                objProcessUser.Parameters.Add(objSecurityLevel)

                objClientID = New SqlParameter("@ClientID", SqlDbType.BigInt)
                objClientID.Value = Request.Form("ClientID")
                objProcessUser.Parameters.Add(objClientID)

                objClientContactID = New SqlParameter("@ClientContactID", SqlDbType.BigInt)
                objClientContactID.Value = Request.Form("ClientCOntactID")
                objProcessUser.Parameters.Add(objClientContactID)

                ' The three bit flags receive the raw posted text, which is converted to a bit
                ' only when the command executes.
                objDisabled = New SqlParameter("@Disabled", SqlDbType.Bit)
                objDisabled.Value = Request.Form("Disabled")
                objProcessUser.Parameters.Add(objDisabled)

                objLockedOut = New SqlParameter("@LockedOut", SqlDbType.Bit)
                objLockedOut.Value = Request.Form("LockedOut")
                objProcessUser.Parameters.Add(objLockedOut)

                objResetPassword = New SqlParameter("@ResetPassword", SqlDbType.Bit)
                objResetPassword.Value = Request.Form("ResetPassword")
                objProcessUser.Parameters.Add(objResetPassword)

                ' Carries the posted ActionType, or "Exist" when a duplicate name was found.
                objActionType = New SqlParameter("@Action", SqlDbType.VarChar, 20)
                objActionType.Value = strAction
                objProcessUser.Parameters.Add(objActionType)

                objProcessUser.ExecuteNonQuery()
                objProcessUser.Parameters.Clear()
            End If

            RecordLockedBy.Value = objLockCheck.Parameters("@RecordLockedBy").Value
            ' RecordLockedBy was set just above whether or not the save ran, so an empty value
            ' tells the page the save went through.
            objLockCheck.Parameters.Clear()

            ' Flag marks the postback as handled, including the duplicate-name and locked cases.
            Flag.Value = "EXECUTED"
        End If
    End Sub

End Class
