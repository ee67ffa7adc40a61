Imports System.Data.SqlClient
Imports System.Math

Public Class FrmUser
    Inherits ProjectTemplateFrm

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
    ''' Holds option tags for the security levels, with the value taken from SecurityLevel and the
    ''' HTML-encoded text from SecurityLevelDescription.
    ''' </summary>
    Protected SecurityLevel As String
    ''' <summary>
    ''' Holds option tags for clients, with ClientID as the value and the HTML-encoded ClientName as
    ''' the text.
    ''' </summary>
    Protected ClientNameRS As String
    ''' <summary>
    ''' Holds client contacts as "ClientID|ClientContactID|ContactName" records joined by "::", so
    ''' two rows give "5|12|X::5|13|Y", for client-side parsing.
    ''' </summary>
    Protected ClientContactRS As String
    ''' <summary>
    ''' Markup for the New, Edit, Save and Cancel buttons; their click handlers are attached only
    ''' for security level 1.
    ''' </summary>
    Protected AdminPanel As String
    ''' <summary>
    ''' JavaScript declaration of the session's security level.
    ''' </summary>
    Protected aSecurityLevel As String
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim i As Integer
        ' One DataSet holds all three result tables, named Security, ClientName and ClientContact,
        ' each filled by its own procedure.
        Dim SqlDataSet As New DataSet

        ' Build SQL statement
        Dim cmdListDataset = New SqlClient.SqlCommand("Web_User_ListSecurityLevel_All", Session("DBCon"))
        cmdListDataset.CommandType = CommandType.StoredProcedure

        Dim daListDataSet = New SqlClient.SqlDataAdapter(cmdListDataset)
        daListDataSet.Fill(SqlDataSet, "Security")
        SecurityLevel = ""
        For i = 0 To SqlDataSet.Tables("Security").Rows.Count - 1
            SecurityLevel = SecurityLevel & "<option value=" & SqlDataSet.Tables("Security").Rows(i).Item("SecurityLevel").ToString & ">" & Server.HtmlEncode(SqlDataSet.Tables("Security").Rows(i).Item("SecurityLevelDescription").ToString) & vbCrLf
        Next
        Dim cmdListClient = New SqlClient.SqlCommand("Web_User_ListClientName_All", Session("DBCon"))
        cmdListClient.CommandType = CommandType.StoredProcedure

        Dim DaListClient = New SqlClient.SqlDataAdapter(cmdListClient)
        DaListClient.Fill(SqlDataSet, "ClientName")
        ClientNameRS = ""
        For i = 0 To SqlDataSet.Tables("ClientName").Rows.Count - 1
            ClientNameRS = ClientNameRS & "<option value=" & SqlDataSet.Tables("ClientName").Rows(i).Item("ClientID").ToString & ">" & Server.HtmlEncode(SqlDataSet.Tables("ClientName").Rows(i).Item("ClientName").ToString) & vbCrLf
        Next
        Dim cmdListClientcontact = New SqlClient.SqlCommand("Web_User_ListClientContact_All", Session("DBCon"))
        cmdListClientcontact.CommandType = CommandType.StoredProcedure

        Dim daListClientcontact = New SqlClient.SqlDataAdapter(cmdListClientcontact)
        daListClientcontact.Fill(SqlDataSet, "ClientContact")
        ClientContactRS = ""
        For i = 0 To SqlDataSet.Tables("ClientContact").Rows.Count - 1
            ' The "::" separator is added before every record except the first, so there is no
            ' leading or trailing separator, and with no rows the string stays empty.
            If Not ClientContactRS = "" Then ClientContactRS = ClientContactRS & "::"
            ClientContactRS = ClientContactRS & SqlDataSet.Tables("ClientContact").Rows(i).Item("ClientID").ToString & "|" & SqlDataSet.Tables("ClientContact").Rows(i).Item("ClientContactID").ToString & "|" & SqlDataSet.Tables("ClientContact").Rows(i).Item("ContactName").ToString
        Next
        AdminPanel = ""
        ' Only session security level 1 gets onclick handlers. Every other level gets the same
        ' buttons with no handlers, so they look alike but do nothing when clicked.
        If Session("aSecurityLevel") = 1 Then
            AdminPanel = "<INPUT name=""NewBtn"" class=""ActionBtn"" type=""button"" value=""New"" onclick=""New();"">&nbsp;<INPUT name=""EditBtn"" class=""ActionBtn"" type=""button"" value=""Edit"" onclick=""Edit();"">&nbsp;<INPUT name=""SaveBtn"" class=""ActionBtn"" type=""button"" value=""Save"" onclick=""Save();"">&nbsp;<INPUT name=""CancelBtn"" class=""ActionBtn"" type=""button"" value=""Cancel"" onclick=""Cancel();"">"
        Else
            AdminPanel = "<INPUT name=""NewBtn"" class=""ActionBtn"" type=""button"" value=""New"">&nbsp;<INPUT name=""EditBtn"" class=""ActionBtn"" type=""button"" value=""Edit"">&nbsp;<INPUT name=""SaveBtn"" class=""ActionBtn"" type=""button"" value=""Save"">&nbsp;<INPUT name=""CancelBtn"" class=""ActionBtn"" type=""button"" value=""Cancel"">"

        End If
        ' Session("aSecurityLevel") must be set, since ToString is called on it directly.
        aSecurityLevel = "var SecurityLevel = " & Session("aSecurityLevel").ToString & ";"
        Page.DataBind()
    End Sub

End Class
