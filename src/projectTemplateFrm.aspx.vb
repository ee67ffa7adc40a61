Imports System.Web


''' <summary>
''' Base page for the application's forms: its Load handler gates each derived page on a session
''' connection, a fixed expiry date and a logon check, and it offers two date helpers that shift by
''' the session's TimeOffSet minutes.
''' </summary>
Public Class ProjectTemplateFrm
    Inherits System.Web.UI.Page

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

    ''' <summary>
    ''' Being attached in the base constructor, this handler runs before a derived page's Load
    ''' handler, so a failed check ends the response before the derived page queries the database.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strTempMsg As String
        Dim DateExpiredBeta As Date

        If Session("DBCon").ToString = "" Then
            strTempMsg = "Database can not be established."
            Response.Redirect("SystemMsg.aspx?SystemMsg=" & strTempMsg)
            Response.End()
        Else
            Session.LCID = 1033

            DateExpiredBeta = #4/26/2004#

            ' Past the fixed expiry every request goes to the message page, whatever the logon
            ' state.
            If Date.Now > DateExpiredBeta Then
                strTempMsg = "This requestXpress beta demo has expired."
                Response.Redirect("SystemMsg.aspx?SystemMsg=" & strTempMsg)
                Response.End()
            End If

            If CheckLogon() Then
            Else
                Response.Redirect("SystemLogout.aspx")
                Response.End()
            End If
        End If

    End Sub

    Function CheckLogon() As Boolean

        Dim cmdCmd As SqlClient.SqlCommand
        Dim varResult As Object
        Dim prmErrorStr As SqlClient.SqlParameter
        Dim prmSuccess As SqlClient.SqlParameter
        Dim prmUsername As SqlClient.SqlParameter
        Dim prmPassword As SqlClient.SqlParameter
        Dim prmSecurityLevel As SqlClient.SqlParameter
        Dim prmUserID As SqlClient.SqlParameter

        varResult = False

        If Not IsNothing(Session("aUsername")) And Not IsNothing(Session("aPassword")) Then
            cmdCmd = New SqlClient.SqlCommand("Security_CheckLogin_ByUserName", Session("DBCon"))
            cmdCmd.CommandType = CommandType.StoredProcedure

            prmUsername = New SqlClient.SqlParameter("@UserName", SqlDbType.VarChar, 30)
            prmUsername.Value = Session("aUsername")
            cmdCmd.Parameters.Add(prmUsername)

            prmPassword = New SqlClient.SqlParameter("@Password", SqlDbType.VarChar, 50)
            prmPassword.Value = Session("aPassword")
            cmdCmd.Parameters.Add(prmPassword)

            prmUserID = New SqlClient.SqlParameter("@UserID", SqlDbType.Int)
            prmUserID.Direction = ParameterDirection.Output
            cmdCmd.Parameters.Add(prmUserID)

            prmSecurityLevel = New SqlClient.SqlParameter("@SecurityLevel", SqlDbType.Int)
            prmSecurityLevel.Direction = ParameterDirection.Output
            cmdCmd.Parameters.Add(prmSecurityLevel)

            prmSuccess = New SqlClient.SqlParameter("@Success", SqlDbType.TinyInt)
            prmSuccess.Direction = ParameterDirection.Output
            cmdCmd.Parameters.Add(prmSuccess)

            prmErrorStr = New SqlClient.SqlParameter("@ErrorStr", SqlDbType.VarChar, 200)
            prmErrorStr.Direction = ParameterDirection.Output
            cmdCmd.Parameters.Add(prmErrorStr)

            If Session.Count > 0 Then
                ' ExecuteNonQuery does not open the connection, so the session connection must
                ' already be open here.
                cmdCmd.ExecuteNonQuery()

                If cmdCmd.Parameters("@Success").Value = 1 Or _
                    cmdCmd.Parameters("@Success").Value = 2 Then
                    varResult = True
                End If

                cmdCmd.Parameters.Clear()

            End If


        End If

        Return varResult

    End Function

    ''' <summary>
    ''' Returns only the date part, as text in the given culture; an offset of 600 moves the UTC
    ''' value back ten hours before it is turned into server local time.
    ''' </summary>
    Public Function PharseDate(ByVal aDateTime As Date, ByVal aCultureName As String)

        Dim theCulture As System.Globalization.CultureInfo
        Dim theDateResult As String
        Dim theDateSplited() As String
        Dim theDate As Date

        theCulture = New System.Globalization.CultureInfo(aCultureName)

        theDate = aDateTime.ToUniversalTime.AddMinutes(-Int(Session("TimeOffSet")))
        theDate = theDate.ToLocalTime
        theDateResult = Convert.ToString(theDate, theCulture)

        ' Convert.ToString puts a space between date and time, so piece 0 is the short date.
        theDateSplited = Split(theDateResult, " ")

        Return theDateSplited(0)

    End Function

    Public Function InsertDateFormat(ByVal aDateTime As String, ByVal aFormat As String)

        Dim theDateSplited() As String
        Dim theResult As DateTime
        Dim theDate As DateTime

        theDateSplited = Split(aDateTime, "/")

        ' For parts a/b/c, en-AU builds year c, month b, day a, and any other format year c, month
        ' a, day b; fewer than three parts or non-numeric parts throw.
        If aFormat = "en-AU" Then
            theDate = New Date(theDateSplited(2), theDateSplited(1), theDateSplited(0))
            theResult = theDate
        Else
            theDate = New Date(theDateSplited(2), theDateSplited(0), theDateSplited(1))
            theResult = theDate
        End If

        theDate = theResult.ToUniversalTime
        ' Opposite shift to PharseDate: an offset of 600 adds ten hours; the result leaves as
        ' Object since no return type is declared.
        theResult = theDate.AddMinutes(Int(Session("TimeOffSet")))

        Return theResult

    End Function

End Class
