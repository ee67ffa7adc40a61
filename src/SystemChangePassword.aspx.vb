Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports System.Text

''' <summary>
''' Lets the logged-on user replace their password, either in a popup dialog or as a forced step
''' after logon. On postback, ChangePassword hashes the old and new passwords with MD5 and renders
''' each hash as zero-padded uppercase hex. This is the same format SystemLogon stores in
''' Session("aPassword"). The old hash must equal that session value before
''' Security_UpdateWebPassword runs; the session is then updated so later checks use the new hash.
''' Page_Load then picks the caption and the Close or Cancel button markup from the "isDialog" query
''' value and data-binds the page. SystemLogon sends "isDialog=false" when the login result requires
''' a password change.
''' </summary>
Public Class SystemChangePassword
    Inherits ProjectTemplateFrm

#Region " Web Form Designer Generated Code "

    Protected WithEvents OldPasswordEdit As System.Web.UI.WebControls.TextBox
    Protected WithEvents NewPasswordEdit As System.Web.UI.WebControls.TextBox
    Protected WithEvents UsernameLbl As System.Web.UI.WebControls.Label
    Protected WithEvents ErrorLbl As System.Web.UI.WebControls.Label
    Protected WithEvents VerifyPasswordEdit As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Msgs and ActionBtn hold raw HTML set in Page_Load, and lScript holds a script block set by
    ''' ChangePassword; all three are meant to be rendered through the DataBind call at the end of
    ''' Page_Load.
    ''' </summary>
    Protected Msgs, ActionBtn As String

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    Protected lScript As String

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim strIsDialog As Boolean = True ' means true
        UsernameLbl.Text = Session("aUsername")
        ' ChangePassword runs before the button markup is chosen. When it calls Response.Redirect
        ' the response ends there, so the rest of this method does not run.
        If Page.IsPostBack Then
            ChangePassword()
        End If

        ' The query value is compared with the Boolean True, so the "isDialog=false" link from
        ' SystemLogon takes the Else branch.
        If Request.QueryString("isDialog") = strIsDialog Then
            Msgs = ""
            ActionBtn = "<input type='button' value='  Close  ' name='Submit' " & _
                        "onclick=""opener.window.focus();window.close();"" " & _
                        "class='ActionBtn' onmouseover=""this.style.background='#F1F5FF';" & _
                        "this.style.borderColor='#666666';"" " & _
                        "onmouseout=""this.style.background='#FFFFFF';" & _
                        "this.style.borderColor='#9D9DA1';"">"
        Else
            ' Non-dialog mode is the forced change after logon, so Cancel sends the user back to
            ' SystemLogon.aspx rather than closing a window.
            Msgs = "<tr><td><b class='caption'>You need to change your password before " & _
                     "you can logon.</b></td></tr>"
            ActionBtn = "<input type='button' value='  Cancel  ' name='Submit' " & _
                        "onclick=""location.href='SystemLogon.aspx'"" " & _
                        "class='ActionBtn' onmouseover=""this.style.background='#F1F5FF';" & _
                        "this.style.borderColor='#666666';"" " & _
                        "onmouseout=""this.style.background='#FFFFFF';" & _
                        "this.style.borderColor='#9D9DA1';"">"
        End If

        ' Binding happens last so that binding expressions see the Msgs, ActionBtn and lScript
        ' values set above.
        Me.Page.DataBind()

    End Sub

    ''' <summary>
    ''' The old password is checked only against the hash cached in the session, never against the
    ''' database, so a session without a logon cannot match.
    ''' </summary>
    Public Sub ChangePassword()
        Dim aSQLCmd As SqlCommand
        Dim aSQLParam1, aSQLParam0 As SqlParameter
        Dim aMD5Obj As New MD5CryptoServiceProvider
        Dim aByteHash As Byte()
        Dim aByteTmp As Byte
        Dim aUTF As New UTF8Encoding
        Dim aHashVal1, aHashVal2, aHashVal As String
        Dim strIsDialog As Boolean = True ' means true

        aByteHash = aMD5Obj.ComputeHash(aUTF.GetBytes(NewPasswordEdit.Text))

        ' Build the final string by converting each byte into hex
        ' and appending it to the result string
        aHashVal = ""
        ' Hex drops leading zeros, so a byte of 10 gives "A", which is padded to "0A"; 16 bytes
        ' always yield 32 characters.
        For Each aByteTmp In aByteHash
            aHashVal1 = Hex(aByteTmp)
            If aHashVal1.Length < 2 Then
                aHashVal1 = "0" & aHashVal1
            End If
            aHashVal = aHashVal & aHashVal1
        Next
        ' aHashVal1 now holds the new password's hash, because aHashVal is reused for the old
        ' password below.
        aHashVal1 = aHashVal

        '**************************************
        ' Compute the MD5 hash for old password
        '**************************************
        aByteHash = aMD5Obj.ComputeHash(aUTF.GetBytes(OldPasswordEdit.Text))

        aHashVal = ""
        For Each aByteTmp In aByteHash
            aHashVal2 = Hex(aByteTmp)
            If aHashVal2.Length < 2 Then
                aHashVal2 = "0" & aHashVal2
            End If
            aHashVal = aHashVal & aHashVal2
        Next

        aHashVal2 = aHashVal

        ' Both sides are uppercase hex strings of the same length, so the comparison succeeds only
        ' when the old password matches exactly.
        If aHashVal2 = Session("aPassword") Then

            aSQLCmd = New SqlCommand("Security_UpdateWebPassword", _
                                            Session("DBCon"))

            ' Mark the Command as a SPROC
            aSQLCmd.CommandType = Data.CommandType.StoredProcedure

            ' Add Parameters to SPROC
            aSQLParam1 = New SqlParameter("@UserName", SqlDbType.VarChar, 30)
            aSQLParam1.Value = Session("aUsername")
            aSQLCmd.Parameters.Add(aSQLParam1)

            aSQLParam0 = New SqlParameter("@Password", SqlDbType.VarChar, 50)
            aSQLParam0.Value = aHashVal1
            aSQLCmd.Parameters.Add(aSQLParam0)

            aSQLCmd.ExecuteNonQuery()

            ' Updating the cached hash lets a second change in the same session verify against the
            ' new password.
            Session("aPassword") = aHashVal1
            If Request.QueryString("isDialog") = strIsDialog Then
                ' In dialog mode the popup closes itself through the bound script instead of
                ' redirecting.
                lScript = "<script>window.close();</script>"
            Else
                Response.Redirect("MainFrm.aspx")
            End If
        Else
            ErrorLbl.Text = "<b class='caption'><font color='red'>!!! Old Passsword is invalid. !!!</font></b>"

        End If

    End Sub

End Class
