Imports System
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.Caching
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb

Public Class FrmEventMaintenance
    Inherits ProjectTemplateFrm


    ''' <summary>
    ''' Option markup for the status, response-by and email-template dropdowns, plus RoleRS, a
    ''' delimited role string for client script.
    ''' </summary>
    Protected InitialStatusCmb, ResultingStatusCmb, ResponseByCmb, RoleRS, EmailTemplateRS As String

    ''' <summary>
    ''' Four independent lookups, each with its own command, adapter and DataSet, each appending its
    ''' rows to one of the string fields.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim Counter As Integer
        Dim sa_Status As New SqlCommand("Web_Event_ListStatus_All", Session("DBCon"))
        sa_Status.CommandType = CommandType.StoredProcedure
        Dim sa_DA_Status As New SqlDataAdapter(sa_Status)
        Dim sa_DS_Status As New DataSet
        sa_DA_Status.Fill(sa_DS_Status, "Status")
        ' Each status becomes an option with StatusID as the value and Status as the text.
        For Counter = 0 To (sa_DS_Status.Tables("Status").Rows.Count - 1)
            InitialStatusCmb &= "<option value=" & sa_DS_Status.Tables("Status").Rows(Counter)("StatusID").ToString & ">" & sa_DS_Status.Tables("Status").Rows(Counter)("Status").ToString & vbCrLf
        Next

        Dim sa_ResponseBy As New SqlCommand("Web_Event_ListResponseBy_All", Session("DBCon"))
        sa_ResponseBy.CommandType = CommandType.StoredProcedure
        Dim sa_DA_ResponseBy As New SqlDataAdapter(sa_ResponseBy)
        Dim sa_DS_ResponseBy As New DataSet
        sa_DA_ResponseBy.Fill(sa_DS_ResponseBy, "ResponseBy")
        ' "ResponseBY" finds the "ResponseBy" table because DataTableCollection falls back to a
        ' case-insensitive match when only one table fits the name.
        For Counter = 0 To (sa_DS_ResponseBy.Tables("ResponseBY").Rows.Count - 1)
            ResponseByCmb &= "<option value=" & sa_DS_ResponseBy.Tables("ResponseBy").Rows(Counter)("ResponseByID").ToString & ">" & sa_DS_ResponseBy.Tables("ResponseBy").Rows(Counter)("ResponseBy").ToString & vbCrLf
        Next

        ' Copied after the status loop has finished, so both dropdowns get the same complete
        ' status list.
        ResultingStatusCmb = InitialStatusCmb

        Dim sa_Role As New SqlCommand("EventAdmin_ListRole_All", Session("DBCon"))
        sa_Role.CommandType = CommandType.StoredProcedure
        Dim sa_DA_Role As New SqlDataAdapter(sa_Role)
        Dim sa_DS_Role As New DataSet
        sa_DA_Role.Fill(sa_DS_Role, "Role")
        For Counter = 0 To (sa_DS_Role.Tables("Role").Rows.Count - 1)
            ' RoleRS starts as Nothing, which VB compares equal to "", so no separator precedes
            ' the first record.
            If RoleRS <> "" Then
                RoleRS &= "::"
            End If
            ' Records are joined by "::" and fields by "|" in Type, Role, RoleID order; two roles
            ' give "T1|R1|1::T2|R2|2" with no trailing separator.
            RoleRS &= sa_DS_Role.Tables("Role").Rows(Counter)("Type").ToString & "|" & sa_DS_Role.Tables("Role").Rows(Counter)("Role").ToString & "|" & sa_DS_Role.Tables("Role").Rows(Counter)("RoleID").ToString
        Next

        Dim sa_EmailTemplate As New SqlCommand("LU_EmailTemplate_All", Session("DBCon"))
        sa_EmailTemplate.CommandType = CommandType.StoredProcedure
        Dim sa_DA_EmailTemplate As New SqlDataAdapter(sa_EmailTemplate)
        Dim sa_DS_EmailTemplate As New DataSet
        sa_DA_EmailTemplate.Fill(sa_DS_EmailTemplate, "EmailTemplate")
        For Counter = 0 To (sa_DS_EmailTemplate.Tables("EmailTemplate").Rows.Count - 1)
            ' Each template becomes an option with EmailTemplateID as the value and Name as the
            ' text.
            EmailTemplateRS &= "<option value=" & sa_DS_EmailTemplate.Tables("EmailTemplate").Rows(Counter)("EmailTemplateID").ToString & ">" & sa_DS_EmailTemplate.Tables("EmailTemplate").Rows(Counter)("Name").ToString & vbCrLf
        Next

        ' Pushes all four strings into the page's binding expressions in one pass.
        Page.DataBind()

    End Sub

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

End Class
