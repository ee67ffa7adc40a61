Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports System.Text

Public Class SystemLogon
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    ''' <summary>
    ''' Must equal the value the database reports through sa_DatabaseVersion exactly; a higher or
    ''' lower value blocks logon.
    ''' </summary>
    Private Const DatabaseVersion As Double = 0.5

    Protected WithEvents LogonLbl As System.Web.UI.WebControls.Label
    Protected WithEvents TimeOffSet As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents UsernameEdit As System.Web.UI.WebControls.TextBox
    Protected WithEvents LogonBtn As System.Web.UI.WebControls.Button
    Protected WithEvents PasswordEdit As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Client-side script text bound into the page to choose which field gets focus.
    ''' </summary>
    Protected Initialise As String
#End Region

    ''' <summary>
    ''' Load fires before the button's Click handler, so the version check also guards every logon
    ''' attempt.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Check whether the Database is correct
        Dim aCheckResult As String = CheckDatabaseVersion()

        ' if no error, display form
        If aCheckResult = "" Then
            Initialise = "document.LoginFrm.UsernameEdit.focus();"
            Me.Page.DataBind()
            'otherwise display error message and end
        Else
            Response.Redirect("SystemMsg.aspx?" & "SystemMsg=" & aCheckResult)
            Response.End()
        End If
    End Sub

    Public Sub LogonBtn_Click(ByVal Sender As System.Object, _
                            ByVal E As System.EventArgs) Handles LogonBtn.Click

        Dim aSQLCmd, aSQLCmd2 As SqlCommand
        Dim aSQLParam0, aSQLParam1, aSQLParam2, aSQLParam4, aSQLParam5, aSQLParam6 As SqlParameter
        Dim aSQLCmd1 As SqlCommand
        Dim aSQLParam00, aSQLParam01 As SqlParameter
        Dim aErrMsg As String
        ' A logon is attempted only when the session connection's string form is non-empty;
        ' otherwise the user is sent to the message page.
        If Session("DBCon").ToString <> "" Then

            Dim aMD5Obj As New MD5CryptoServiceProvider
            Dim aByteHash As Byte()
            Dim aByteTmp As Byte
            Dim aUTF As New UTF8Encoding
            Dim aHashVal1, aHashVal As String

            ' The hash must match the stored format exactly: MD5 over UTF-8 bytes, written as
            ' zero-padded uppercase hex.
            aByteHash = aMD5Obj.ComputeHash(aUTF.GetBytes(PasswordEdit.Text))

            'Build the final string by converting each byte
            'into hex and appending it to the result string
            aHashVal = ""
            For Each aByteTmp In aByteHash
                aHashVal1 = Hex(aByteTmp)
                If aHashVal1.Length < 2 Then
                    aHashVal1 = "0" & aHashVal1
                End If
                aHashVal = aHashVal & aHashVal1
            Next

            ' Create Instance of Command Object
            aSQLCmd = New SqlCommand("Security_CheckLogin_ByUserName", Session("DBCon"))

            ' Mark the Command as a SPROC
            aSQLCmd.CommandType = Data.CommandType.StoredProcedure

            ' Add Parameters to SPROC
            aSQLParam1 = New SqlParameter("@UserName", SqlDbType.VarChar, 30)
            aSQLParam1.Value = UsernameEdit.Text
            aSQLCmd.Parameters.Add(aSQLParam1)

            aSQLParam2 = New SqlParameter("@Password", SqlDbType.VarChar, 50)
            aSQLParam2.Value = aHashVal
            aSQLCmd.Parameters.Add(aSQLParam2)

            aSQLParam4 = New SqlParameter("@UserID", SqlDbType.Int)
            aSQLParam4.Direction = Data.ParameterDirection.Output
            aSQLCmd.Parameters.Add(aSQLParam4)

            aSQLParam5 = New SqlParameter("@SecurityLevel", SqlDbType.Int)
            aSQLParam5.Direction = Data.ParameterDirection.Output
            aSQLCmd.Parameters.Add(aSQLParam5)

            aSQLParam6 = New SqlParameter("@Success", SqlDbType.TinyInt)
            aSQLParam6.Direction = Data.ParameterDirection.Output
            aSQLCmd.Parameters.Add(aSQLParam6)

            aSQLParam0 = New SqlParameter("@ErrorStr", SqlDbType.VarChar, 200)
            aSQLParam0.Direction = Data.ParameterDirection.Output
            aSQLCmd.Parameters.Add(aSQLParam0)

            aSQLCmd.ExecuteNonQuery()

            ' Store the session details if success
            If aSQLCmd.Parameters("@Success").Value = 1 Or aSQLCmd.Parameters("@Success").Value = 2 Then
                Session("aUserID") = aSQLCmd.Parameters("@UserID").Value
                Session("aSecurityLevel") = aSQLCmd.Parameters("@SecurityLevel").Value
                Session("aUsername") = UsernameEdit.Text
                ' SystemChangePassword compares its hashed old-password entry against this value.
                Session("aPassword") = aHashVal
                Session("TimeOffSet") = TimeOffSet.Value

                ' Get Date Format
                aSQLCmd1 = New SqlCommand("Web_UserOption_GetDateFormat", Session("DBCon"))

                ' Mark the Command as a SPROC
                aSQLCmd1.CommandType = Data.CommandType.StoredProcedure

                aSQLParam00 = New SqlParameter("@UserID", SqlDbType.Int)
                ' The date format is fetched with the UserID just returned as an output parameter.
                aSQLParam00.Value = aSQLCmd.Parameters("@UserID").Value
                aSQLCmd1.Parameters.Add(aSQLParam00)

                aSQLParam01 = New SqlParameter("@Value", SqlDbType.VarChar, 10)
                aSQLParam01.Direction = Data.ParameterDirection.Output
                aSQLCmd1.Parameters.Add(aSQLParam01)

                aSQLCmd1.ExecuteNonQuery()
                ' SaveUserOptionFrm later overwrites this key when the user saves a new format.
                Session("DateFormat") = aSQLCmd1.Parameters("@Value").Value
                aSQLCmd1.Parameters.Clear()

                ' This Command Object records the
                ' user's session in the database
                aSQLCmd2 = New SqlCommand("Session_Insert_ByUserID", Session("DBCon"))

                ' Mark the Command as a SPROC
                aSQLCmd2.CommandType = Data.CommandType.StoredProcedure

                ' The variable is reused for a new parameter on a different command; the original
                ' @Success parameter remains on aSQLCmd and is still found by name below.
                aSQLParam6 = New SqlParameter("@UserID", SqlDbType.Int)
                aSQLParam6.Value = Session("aUserID")
                aSQLCmd2.Parameters.Add(aSQLParam6)

                aSQLCmd2.ExecuteNonQuery()
                ' Response.Redirect ends the response, so on success the DataBind and Clear calls
                ' after this block are not reached.
                If aSQLCmd.Parameters("@Success").Value = 1 Then
                    Response.Redirect("MainFrm.aspx")
                Else
                    Response.Redirect("SystemChangePassword.aspx?isDialog=false")
                End If
            Else
                ' On failure the password field gets focus and the procedure's error text is
                ' shown.
                Initialise = "document.LoginFrm.PasswordEdit.focus();"
                LogonLbl.Text = aSQLCmd.Parameters("@ErrorStr").Value
            End If

            ' Rebinding is needed so the changed Initialise script reaches the page.
            Me.Page.DataBind()
            aSQLCmd.Parameters.Clear()

        Else
            aErrMsg = "Database can not be established."
            Response.Redirect("SystemMsg.aspx?" & "SystemMsg=" & aErrMsg)
            Response.End()
        End If
    End Sub

    ''' <summary>
    ''' Returns an empty string when versions match, or an HTML-encoded message otherwise. For
    ''' example, a database version of 0.6 against 0.5 asks to update the client, while 0.4 asks to
    ''' update the database.
    ''' </summary>
    Function CheckDatabaseVersion() As String

        ' Create Instance of Command Object
        Dim aSQLCmd As New SqlCommand("sa_DatabaseVersion", Session("DBCon"))
        Dim aSQLParam0 As SqlParameter
        Dim aDatabaseVersion As String = ""

        ' Mark the Command as a SPROC
        aSQLCmd.CommandType = Data.CommandType.StoredProcedure

        aSQLParam0 = New SqlParameter("@DatabaseVersion", SqlDbType.Float)
        aSQLParam0.Direction = Data.ParameterDirection.Output
        aSQLCmd.Parameters.Add(aSQLParam0)

        ' Execute the command
        aSQLCmd.ExecuteNonQuery()

        ' Get DatabaseVersion and compare
        If aSQLCmd.Parameters("@DatabaseVersion").Value > DatabaseVersion Then
            aDatabaseVersion = Server.HtmlEncode("Incorrect Database Version (" & _
                  aSQLCmd.Parameters("@DatabaseVersion").Value & _
                  ") for this Client Version (" & _
                  DatabaseVersion.ToString & _
                  ") Please update your client.")


        ElseIf aSQLCmd.Parameters("@DatabaseVersion").Value < DatabaseVersion Then
            aDatabaseVersion = Server.HtmlEncode("Incorrect Database Version (" & _
                    aSQLCmd.Parameters("@DatabaseVersion").Value & _
                    ") for this Client Version (" & _
                    DatabaseVersion.ToString & _
                    ") Please update your database.")
        Else
            aDatabaseVersion = ""
        End If
        Return aDatabaseVersion


    End Function

End Class
