Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web
Imports System.Math
Imports System.Data.SqlClient

''' <summary>
''' Lookup page for one project: Page_Load runs four stored procedures on the session connection,
''' all keyed by the ProjectID query value, and turns the rows into strings that the page markup
''' picks up through DataBind.
''' </summary>
Public Class LU_Project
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
    ''' Environment records joined by "::", fields by "|": EnvironmentVarID, ChangeRequestID,
    ''' VariableName, an empty field, Insert; rows 7 "Path" and 9 "Db" with ChangeRequestID 12 give
    ''' "7|12|Path||Insert::9|12|Db||Insert".
    ''' </summary>
    Protected EnvironmentRS As String
    ''' <summary>
    ''' Script text that empties and refills the VersionCmb, AreaCmb and AssignedToCmb lists in
    ''' Panel.RequestFrm.
    ''' </summary>
    Protected LU_Process As String


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        LU_Process = ""
        Dim dsLU As New DataSet()

        Dim cmdEnvironment As New SqlCommand("Web_ChangeRequest_GetEnvironmentVar_ByProjectID", Session("DBCon"))
        Dim adpEnvironment As SqlDataAdapter
        Dim paramEnvironment As SqlParameter

        cmdEnvironment.CommandType = CommandType.StoredProcedure
        paramEnvironment = New SqlParameter("@ProjectID", SqlDbType.Int)
        ' The query text is sent as an Int parameter; text that is not an integer makes Fill
        ' throw.
        paramEnvironment.Value = Request.QueryString("ProjectID")
        cmdEnvironment.Parameters.Add(paramEnvironment)
        adpEnvironment = New SqlDataAdapter(cmdEnvironment)
        ' Fill opens the connection itself if it is closed and leaves it as it found it; each
        ' result goes to its own named table in dsLU.
        adpEnvironment.Fill(dsLU, "Environment")

        EnvironmentRS = ""
        Dim i As Integer
        For i = 0 To dsLU.Tables("Environment").Rows.Count - 1
            ' The separator is added only before the second and later records, so there is never a
            ' leading or trailing "::".
            If EnvironmentRS <> "" Then
                EnvironmentRS = EnvironmentRS & "::"
            End If
            ' The ChangeRequestID query value is copied unchanged into every record.
            EnvironmentRS = EnvironmentRS & dsLU.Tables("Environment").Rows(i).Item("EnvironmentVarID").ToString & "|" & Request.QueryString("ChangeRequestID") & "|" & dsLU.Tables("Environment").Rows(i).Item("VariableName").ToString & "||Insert"
        Next


        'Get version
        Dim cmdVersion As New SqlCommand("Web_ChangeRequest_GetVersion_ByProjectID", Session("DBCon"))
        Dim adpVersion As SqlDataAdapter
        Dim paramVersion As SqlParameter

        cmdVersion.CommandType = CommandType.StoredProcedure
        paramVersion = New SqlParameter("@ProjectID", SqlDbType.Int)
        paramVersion.Value = Request.QueryString("ProjectID")
        cmdVersion.Parameters.Add(paramVersion)
        adpVersion = New SqlDataAdapter(cmdVersion)
        adpVersion.Fill(dsLU, "Version")

        'Return LU
        LU_Process = LU_Process & "Panel.RequestFrm.VersionCmb.options.length = 1;" & vbCrLf
        For i = 0 To dsLU.Tables("Version").Rows.Count - 1
            ' IDs are written as bare numbers and names pass through JavaScriptStringEncode so
            ' quotes or backslashes cannot end the single-quoted literal; row 4 "Beta" gives
            ' Panel.AddComboItem(Panel.RequestFrm.VersionCmb, 4, 'Beta');.
            LU_Process = LU_Process & "Panel.AddComboItem(Panel.RequestFrm.VersionCmb, " & dsLU.Tables("Version").Rows(i).Item("VersionID").ToString & ", '" & HttpUtility.JavaScriptStringEncode(dsLU.Tables("Version").Rows(i).Item("Version").ToString) & "');" & vbCrLf
        Next
        '***End of version

        'Get Area
        Dim cmdArea As New SqlCommand("Web_ChangeRequest_GetArea_ByProjectID", Session("DBCon"))
        Dim adpArea As SqlDataAdapter
        Dim paramArea As SqlParameter

        cmdArea.CommandType = CommandType.StoredProcedure
        paramArea = New SqlParameter("@ProjectID", SqlDbType.Int)
        paramArea.Value = Request.QueryString("ProjectID")
        cmdArea.Parameters.Add(paramArea)
        adpArea = New SqlDataAdapter(cmdArea)
        adpArea.Fill(dsLU, "Area")

        'Return LU
        LU_Process = LU_Process & "Panel.RequestFrm.AreaCmb.options.length = 1;" & vbCrLf
        For i = 0 To dsLU.Tables("Area").Rows.Count - 1
            LU_Process = LU_Process & "Panel.AddComboItem(Panel.RequestFrm.AreaCmb, " & dsLU.Tables("Area").Rows(i).Item("AreaID").ToString & ", '" & HttpUtility.JavaScriptStringEncode(dsLU.Tables("Area").Rows(i).Item("Area").ToString) & "');" & vbCrLf
        Next
        '***End of area

        'Assine to
        Dim cmdAssignTo As New SqlCommand("Web_ChangeRequest_GetAissgnTo_ByProjectID", Session("DBCon"))
        Dim adpAssignTo As SqlDataAdapter
        Dim paramAssignTo As SqlParameter

        cmdAssignTo.CommandType = CommandType.StoredProcedure
        paramAssignTo = New SqlParameter("@ProjectID", SqlDbType.Int)
        paramAssignTo.Value = Request.QueryString("ProjectID")
        cmdAssignTo.Parameters.Add(paramAssignTo)
        adpAssignTo = New SqlDataAdapter(cmdAssignTo)
        adpAssignTo.Fill(dsLU, "AssignTo")

        'Return LU
        LU_Process = LU_Process & "Panel.RequestFrm.AssignedToCmb.options.length = 1;" & vbCrLf
        For i = 0 To dsLU.Tables("AssignTo").Rows.Count - 1
            ' The assign-to list takes its value from ClientContactID and its text from
            ' ContactName.
            LU_Process = LU_Process & "Panel.AddComboItem(Panel.RequestFrm.AssignedToCmb, " & dsLU.Tables("AssignTo").Rows(i).Item("ClientContactID").ToString & ", '" & HttpUtility.JavaScriptStringEncode(dsLU.Tables("AssignTo").Rows(i).Item("ContactName").ToString) & "');" & vbCrLf
        Next

        '***End of Assigr to
        Page.DataBind()


    End Sub

End Class
