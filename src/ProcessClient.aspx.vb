Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web
Imports System.Math
Imports System.Data.SqlClient

''' <summary>
''' Client page: Page_Load runs four stored procedures for the ClientID query value on the session
''' connection, filling tables Detail, Address, Contact and Project in one DataSet, and formats each
''' into a string the markup binds.
''' </summary>
Public Class ProcessClient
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
    ''' Hidden input elements for the client's fields; plain assignment means only the last Detail
    ''' row is kept, and with no rows the field stays Nothing.
    ''' </summary>
    Protected ClientDetailRS As String
    ''' <summary>
    ''' Address records joined by "::", nine "|" fields: ClientAddressID, ClientID, AddressName,
    ''' Address, Suburb, State, PostCode, Country and the constant None.
    ''' </summary>
    Protected AddressRS As String
    ''' <summary>
    ''' Contact records joined by "::", thirteen "|" fields from ClientContactID through
    ''' EmailAddress, ending with the constant None.
    ''' </summary>
    Protected ContactRS As String
    ''' <summary>
    ''' Project records joined by "::", three fields ProjectID|ProjectName|ProjectType with no
    ''' trailing constant field.
    ''' </summary>
    Protected ProjectRS As String

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Page Condition / Action
        Dim dsClient As New DataSet()
        ' All four commands share this DataSet and the session connection; each Fill adds its own
        ' named table.
        Dim cmdDetail As New SqlCommand("Web_Client_GetDetail_ByClientID", Session("DBCon"))
        Dim adpDetail As SqlDataAdapter
        Dim paramDetail As SqlParameter
        Dim cmdAddress As SqlCommand
        Dim adpAddress As SqlDataAdapter
        Dim paramAddress As SqlParameter
        Dim adpContact As SqlDataAdapter
        Dim cmdContact As SqlCommand
        Dim paramContact As SqlParameter

        cmdDetail.CommandType = CommandType.StoredProcedure
        paramDetail = New SqlParameter("@ClientID", SqlDbType.Int)
        ' The ClientID text is converted to the Int parameter when Fill runs; a non-integer value
        ' makes Fill throw.
        paramDetail.Value = Request.QueryString("ClientID")
        cmdDetail.Parameters.Add(paramDetail)
        adpDetail = New SqlDataAdapter(cmdDetail)
        adpDetail.Fill(dsClient, "Detail")

        'Format data
        Dim i As Integer
        For i = 0 To dsClient.Tables("Detail").Rows.Count - 1
            ' Text fields are HtmlEncoded and placed in single-quoted value attributes, while
            ' ClientID, MailingAddress and BillingAddress are written unquoted and unencoded.
            ClientDetailRS = "<input type='hidden' name='ClientID' value=" & dsClient.Tables("Detail").Rows(i).Item("ClientID").ToString & ">" & vbCrLf & _
                "<input type='hidden' name='ClientName' value='" & Server.HtmlEncode(dsClient.Tables("Detail").Rows(i).Item("ClientName").ToString) & "'>" & vbCrLf & _
                "<input type='hidden' name='PhoneNo' value='" & Server.HtmlEncode(dsClient.Tables("Detail").Rows(i).Item("PhoneNo").ToString) & "'>" & vbCrLf & _
                "<input type='hidden' name='FaxNo' value='" & Server.HtmlEncode(dsClient.Tables("Detail").Rows(i).Item("FaxNo").ToString) & "'>" & vbCrLf & _
                "<input type='hidden' name='EmailAddress' value='" & Server.HtmlEncode(dsClient.Tables("Detail").Rows(i).Item("EmailAddress").ToString) & "'>" & vbCrLf & _
                "<input type='hidden' name='WebAddress' value='" & Server.HtmlEncode(dsClient.Tables("Detail").Rows(i).Item("WebAddress").ToString) & "'>" & vbCrLf & _
                "<input type='hidden' name='MailingAddress' value=" & dsClient.Tables("Detail").Rows(i).Item("MailingAddress").ToString & ">" & vbCrLf & _
                "<input type='hidden' name='BillingAddress' value=" & dsClient.Tables("Detail").Rows(i).Item("BillingAddress").ToString & ">" & vbCrLf
        Next

        '***End of client Detail
        'Query address

        cmdAddress = New SqlCommand("Web_Client_GetAddress_ByClientID", Session("DBCon"))

        cmdAddress.CommandType = CommandType.StoredProcedure
        paramAddress = New SqlParameter("@ClientID", SqlDbType.Int)
        paramAddress.Value = Request.QueryString("ClientID")
        cmdAddress.Parameters.Add(paramAddress)

        adpAddress = New SqlDataAdapter(cmdAddress)

        ' Fill opens a closed connection for the call and closes it again, and leaves an open one
        ' open.
        adpAddress.Fill(dsClient, "Address")

        'Process the address

        AddressRS = ""
        ' Same record pattern as the other strings: "::" only between records, so one address
        ' gives no separator and none gives "".
        For i = 0 To dsClient.Tables("Address").Rows.Count - 1
            If AddressRS <> "" Then
                AddressRS = AddressRS & "::"
            End If

            ' Values are joined as stored; address 5 of client 3 starts "5|3|" and ends "|None"
            ' after its six text fields.
            AddressRS = AddressRS & dsClient.Tables("Address").Rows(i).Item("ClientAddressID").ToString & "|" & dsClient.Tables("Address").Rows(i).Item("ClientID").ToString & "|" & dsClient.Tables("Address").Rows(i).Item("AddressName").ToString & "|" & dsClient.Tables("Address").Rows(i).Item("Address").ToString & "|" & dsClient.Tables("Address").Rows(i).Item("Suburb").ToString & "|" & dsClient.Tables("Address").Rows(i).Item("State").ToString & "|" & dsClient.Tables("Address").Rows(i).Item("PostCode").ToString & "|" & dsClient.Tables("Address").Rows(i).Item("Country").ToString & "|None"
        Next
        '***End of address
        'Return Contact
        cmdContact = New SqlCommand("Web_Client_GetContact_ByClientID", Session("DBCon"))
        cmdContact.CommandType = CommandType.StoredProcedure
        paramContact = New SqlParameter("@ClientID", SqlDbType.Int)
        paramContact.Value = Request.QueryString("ClientID")
        cmdContact.Parameters.Add(paramContact)
        adpContact = New SqlDataAdapter(cmdContact)
        adpContact.Fill(dsClient, "Contact")
        ' Reset to "" so an empty result still binds as an empty string rather than Nothing.
        ContactRS = ""
        For i = 0 To dsClient.Tables("Contact").Rows.Count - 1
            If ContactRS <> "" Then
                ContactRS = ContactRS & "::"
            End If
            ' Changing or adding a field shifts every later position in the record, including the
            ' trailing None.
            ContactRS = ContactRS & dsClient.Tables("Contact").Rows(i).Item("ClientContactID").ToString & "|" & dsClient.Tables("Contact").Rows(i).Item("ClientID").ToString & "|" & dsClient.Tables("Contact").Rows(i).Item("FullName").ToString & "|" & dsClient.Tables("Contact").Rows(i).Item("Title").ToString & "|" & dsClient.Tables("Contact").Rows(i).Item("FirstName").ToString & "|" & dsClient.Tables("Contact").Rows(i).Item("LastName").ToString & "|" & dsClient.Tables("Contact").Rows(i).Item("Position").ToString & "|" & dsClient.Tables("Contact").Rows(i).Item("Address").ToString & "|" & dsClient.Tables("Contact").Rows(i).Item("PhoneNo").ToString & "|" & dsClient.Tables("Contact").Rows(i).Item("FaxNo").ToString & "|" & dsClient.Tables("Contact").Rows(i).Item("MobileNo").ToString & "|" & dsClient.Tables("Contact").Rows(i).Item("EmailAddress").ToString & "|None"
        Next
        '***End of contact

        'Return client project
        Dim cmdProject As New SqlCommand("Web_Client_ListProject_ByClientID", Session("DBCon"))
        Dim adpProject As SqlDataAdapter
        Dim paramProject As SqlParameter

        cmdProject.CommandType = CommandType.StoredProcedure
        paramProject = New SqlParameter("@ClientID", SqlDbType.Int)
        ' HttpRequest.QueryString looks keys up case-insensitively, so "CLientID" reads the same
        ' value as "ClientID".
        paramProject.Value = Request.QueryString("CLientID")
        cmdProject.Parameters.Add(paramProject)
        adpProject = New SqlDataAdapter(cmdProject)
        adpProject.Fill(dsClient, "Project")

        ProjectRS = ""
        For i = 0 To dsClient.Tables("Project").Rows.Count - 1
            If ProjectRS <> "" Then
                ProjectRS = ProjectRS & "::"
            End If
            ' Two projects give a string shaped like "1|Alpha|Fixed::2|Beta|Support".
            ProjectRS = ProjectRS & dsClient.Tables("Project").Rows(i).Item("ProjectID").ToString & "|" & dsClient.Tables("Project").Rows(i).Item("ProjectName").ToString & "|" & dsClient.Tables("Project").Rows(i).Item("ProjectType").ToString
        Next
        '***End of client Project

        Page.DataBind()
    End Sub

End Class
