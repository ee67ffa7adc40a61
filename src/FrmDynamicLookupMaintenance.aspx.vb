Imports System
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.Caching
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb

Public Class FrmDynamicLookupMaintenance
    Inherits ProjectTemplateFrm

    Protected LookUpList As String

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim sa_LookupMaintain As New SqlCommand("Web_LookupMaintenance_Maintainable", Session("DBCon"))
        Dim i As Integer
        sa_LookupMaintain.CommandType = CommandType.StoredProcedure
        Dim sa_DA As New SqlDataAdapter(sa_LookupMaintain)
        Dim sa_DS As New DataSet
        sa_DA.Fill(sa_DS, "sa_Lookup")
        For i = 0 To (sa_DS.Tables("sa_Lookup").Rows.Count - 1)
            LookUpList &= "<option value=" & sa_DS.Tables("sa_Lookup").Rows(i)("LookupID").ToString & ">" & sa_DS.Tables("sa_Lookup").Rows(i)("DisplayName").ToString & vbCrLf
        Next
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
