Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web
Imports System.Math
Imports System.Data.SqlClient

Public Class LU_ClientContact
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

    Protected ContactClientContactRS As String

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Page Condition / Action
        Dim cmdContact As SqlCommand
        Dim adpContact As SqlDataAdapter
        Dim paramContact As SqlParameter
        Dim dsContact As DataSet

        cmdContact = New SqlCommand("Web_Project_ListContactClientContact_ByClientID", Session("DBCon"))
        cmdContact.CommandType = CommandType.StoredProcedure
        paramContact = New SqlParameter("@ClientID", SqlDbType.Int)
        paramContact.Value = Request.QueryString("ClientID")
        cmdContact.Parameters.Add(paramContact)
        adpContact = New SqlDataAdapter(cmdContact)
        dsContact = New DataSet()
        adpContact.Fill(dsContact, "Contact")
        ContactClientContactRS = ""
        Dim i As Integer
        For i = 0 To dsContact.Tables("Contact").Rows.Count - 1
            If ContactClientContactRS <> "" Then
                ContactClientContactRS = ContactClientContactRS & "::"
            End If
            ContactClientContactRS = ContactClientContactRS & dsContact.Tables("Contact").Rows(i).Item("ClientContactID").ToString & "|" & dsContact.Tables("Contact").Rows(i).Item("ContactName").ToString
        Next
        Page.DataBind()

    End Sub

End Class
