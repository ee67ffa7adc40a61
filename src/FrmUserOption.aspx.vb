Imports System.Data.SqlClient
Imports System.Math

Public Class FrmUserOption
    Inherits ProjectTemplateFrm
    ''' <summary>
    ''' Holds node settings as "NodeLevelID|UserID|NodeID|Visible|Level|Node" records joined by
    ''' "::"; it is empty when the procedure returns no rows.
    ''' </summary>
    Protected NodeLevelRS As String
    ''' <summary>
    ''' A JavaScript statement that selects the user's saved date format in the DateTimeFormatCmb
    ''' field of UserOptionFrm.
    ''' </summary>
    Protected DateFormat As String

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


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim i As Integer
        Dim SqlDataSet As New DataSet
        Dim SqlCmd As SqlCommand

        ' Build SQL statement

        SqlCmd = New SqlClient.SqlCommand("Web_UserOption_GetNodeList", Session("DBCon"))
        SqlCmd.CommandType = CommandType.StoredProcedure

        ' Both procedures are scoped by the user ID held in Session("aUserID").
        Dim parmNodeLevel As New SqlClient.SqlParameter("@UserID", SqlDbType.Int)
        parmNodeLevel.Value = Session("aUserID")
        SqlCmd.Parameters.Add(parmNodeLevel)

        Dim daListNodeLevel = New SqlClient.SqlDataAdapter(SqlCmd)
        daListNodeLevel.Fill(SqlDataSet, "NodeLevel")
        NodeLevelRS = ""
        For i = 0 To SqlDataSet.Tables("NodeLevel").Rows.Count - 1
            If NodeLevelRS <> "" Then NodeLevelRS = NodeLevelRS & "::"
            NodeLevelRS = NodeLevelRS & SqlDataSet.Tables("NodeLevel").Rows(i).Item("NodeLevelID").ToString & "|" & SqlDataSet.Tables("NodeLevel").Rows(i).Item("UserID").ToString & "|" & SqlDataSet.Tables("NodeLevel").Rows(i).Item("NodeID").ToString & "|" & SqlDataSet.Tables("NodeLevel").Rows(i).Item("Visible").ToString & "|" & SqlDataSet.Tables("NodeLevel").Rows(i).Item("Level").ToString & "|" & SqlDataSet.Tables("NodeLevel").Rows(i).Item("Node").ToString
        Next

        ' SqlCmd is reused for a second procedure that returns its result through the @Value
        ' output parameter, up to 10 characters, rather than as rows.
        SqlCmd = New SqlClient.SqlCommand("Web_UserOption_GetDateFormat", Session("DBCon"))
        SqlCmd.CommandType = CommandType.StoredProcedure

        Dim parmDateFormat As New SqlClient.SqlParameter("@UserID", SqlDbType.Int)
        parmDateFormat.Value = Session("aUserID")
        SqlCmd.Parameters.Add(parmDateFormat)

        Dim parmValue As New SqlClient.SqlParameter("@Value", SqlDbType.VarChar, 10)
        parmValue.Direction = ParameterDirection.Output
        SqlCmd.Parameters.Add(parmValue)

        ' Fill opens a closed connection by itself, but ExecuteNonQuery does not, so
        ' Session("DBCon") must already be open here.
        SqlCmd.ExecuteNonQuery()
        ' The format is placed inside single quotes in the script, so a value of en-AU yields
        ' SetValue(document.UserOptionFrm.DateTimeFormatCmb, 'en-AU');.
        DateFormat = "SetValue(document.UserOptionFrm.DateTimeFormatCmb, '" + SqlCmd.Parameters("@Value").Value + "');"

        SqlCmd.Parameters.Clear()

        Page.DataBind()
    End Sub

End Class
