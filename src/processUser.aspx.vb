Imports System.Data.SqlClient

''' <summary>
''' Page that turns one user's stored details into client script for the user edit form; the
''' inherited load check runs first.
''' </summary>
Public Class ProcessUser
    Inherits ProjectTemplateFrm

    ''' <summary>
    ''' Holds the generated script; stays Nothing when the procedure returns no rows.
    ''' </summary>
    Protected UserDetailRS As String

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'PUT USER CODE TO INITIALIZE THE PAGE HERE

        Dim cmdCmd As SqlClient.SqlCommand
        Dim dtsData As New DataSet
        Dim adpCmd As SqlClient.SqlDataAdapter
        Dim I As Integer
        Dim prmUserID As SqlParameter


        cmdCmd = New SqlClient.SqlCommand("Web_User_GetDetail_ByUserID", Session("DBCon"))
        cmdCmd.CommandType = CommandType.StoredProcedure

        prmUserID = New SqlParameter("@UserID", SqlDbType.Int)
        ' The query-string text goes into an Int parameter, so non-numeric text fails when Fill
        ' runs the command.
        prmUserID.Value = Request.QueryString("UserID")
        cmdCmd.Parameters.Add(prmUserID)

        adpCmd = New SqlClient.SqlDataAdapter(cmdCmd)
        adpCmd.Fill(dtsData, "UserDetail")

        ' Each pass assigns rather than appends at its first statement, so with several rows only
        ' the last row's script remains.
        For I = 0 To dtsData.Tables("UserDetail").Rows.Count - 1

            UserDetailRS = "Panel.UserFrm.RSPrimaryID.value = " & dtsData.Tables("UserDetail").Rows(I).Item("UserID").ToString() & ";" & vbCrLf & _
            "Panel.UserFrm.UserNameEdit.value = '" & JsString(dtsData.Tables("UserDetail").Rows(I).Item("UserName").ToString()) & "';" & vbCrLf & _
            "Panel.SetValue(Panel.UserFrm.SecurityLevelCmb, " & dtsData.Tables("UserDetail").Rows(I).Item("SecurityLevel").ToString() & ");" & vbCrLf

            ' A database null gives an empty string from ToString and takes the fallback; a
            ' ClientID of 12 emits Panel.SetValue(Panel.UserFrm.ClientNameCmb, 12);.
            If dtsData.Tables("UserDetail").Rows(I).Item("ClientID").ToString <> "" Then

                UserDetailRS = UserDetailRS & "Panel.SetValue(Panel.UserFrm.ClientNameCmb, " & dtsData.Tables("UserDetail").Rows(I).Item("ClientID").ToString & ");" & vbCrLf

            Else

                UserDetailRS = UserDetailRS & "Panel.SetValue(Panel.UserFrm.ClientNameCmb, -2);" & vbCrLf

            End If

            ' Emitted between the client and contact assignments, so the change handler acts on
            ' the form before the contact combo is set.
            UserDetailRS = UserDetailRS & "Panel.ClientNameCmb_OnChange();" & vbCrLf

            If dtsData.Tables("UserDetail").Rows(I).Item("ClientContactID").ToString <> "" Then

                UserDetailRS = UserDetailRS & "Panel.SetValue(Panel.UserFrm.ClientContactCmb, " & dtsData.Tables("UserDetail").Rows(I).Item("ClientContactID").ToString & ");" & vbCrLf

            Else

                UserDetailRS = UserDetailRS & "Panel.SetValue(Panel.UserFrm.ClientContactCmb, -1);" & vbCrLf

            End If

            ' LCase turns the Boolean text True or False into the script literals true and false.
            UserDetailRS = UserDetailRS & _
            "Panel.UserFrm.DisabledChkBox.checked = " & LCase(dtsData.Tables("UserDetail").Rows(I).Item("Disabled").ToString()) & ";" & vbCrLf & _
            "Panel.UserFrm.LockedOutChkBox.checked = " & LCase(dtsData.Tables("UserDetail").Rows(I).Item("LockedOut").ToString()) & ";" & vbCrLf & _
            "Panel.UserFrm.SessionTimeout.value = " & dtsData.Tables("UserDetail").Rows(I).Item("SessionTimeout").ToString() & ";" & vbCrLf

        Next I

        ' Runs after the loop so the page's binding expressions read the finished script.
        Me.DataBind()

    End Sub

    Private Function JsString(ByVal aValue As String) As String
        Dim sb As New System.Text.StringBuilder
        Dim c As Char
        If aValue Is Nothing Then Return ""
        For Each c In aValue
            Select Case c
                Case "\"c
                    sb.Append("\\")
                Case "'"c
                    sb.Append("\'")
                Case """"c
                    sb.Append("\""")
                ' Angle brackets and ampersand become hex escapes, so a closing script tag in the
                ' data never appears literally in the page, yet the script still reads the same
                ' characters.
                Case "<"c
                    sb.Append("\x3C")
                Case ">"c
                    sb.Append("\x3E")
                Case "&"c
                    sb.Append("\x26")
                Case Else
                    If AscW(c) < 32 Or AscW(c) = &H2028 Or AscW(c) = &H2029 Then
                        sb.Append("\u" & AscW(c).ToString("X4"))
                    Else
                        sb.Append(c)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function

End Class
