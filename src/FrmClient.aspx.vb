Imports System
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.Caching
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb

''' <summary>
''' Client form page that builds lookup option lists and a security-dependent button bar as strings
''' for the page markup.
''' </summary>
Public Class FrmClient
    Inherits ProjectTemplateFrm

    ''' <summary>
    ''' Each is filled in Page_Load and only reaches the output through Page.DataBind at its end.
    ''' </summary>
    Protected CountryList, PositionList, AdminPanel, SecurityLevel As String

    ''' <summary>
    ''' Runs on every request, postbacks included, so both lookups are queried again each time.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim sa_CountryDA As SqlDataAdapter
        Dim sa_PositionDA As SqlDataAdapter

        ' One DataSet holds both results; each Fill adds its rows under its own table name,
        ' "Country" or "Position".
        Dim sa_CountryDS As DataSet = New DataSet

        Dim c As Integer

        Dim sa_Country As New SqlCommand("LU_Country_All", Session("DBCon"))
        sa_Country.CommandType = CommandType.StoredProcedure

        sa_CountryDA = New SqlDataAdapter(sa_Country)
        sa_CountryDA.Fill(sa_CountryDS, "Country")

        CountryList = ""
        ' Country options use the country name as both value and text, HTML-encoded in both
        ' places; an empty result leaves the list as "".
        For c = 0 To sa_CountryDS.Tables("Country").Rows.Count - 1
            CountryList &= "<option value='" & Server.HtmlEncode(sa_CountryDS.Tables("Country").Rows(c)("Country").ToString) & "'>" & Server.HtmlEncode(sa_CountryDS.Tables("Country").Rows(c)("Country").ToString) & vbCrLf
        Next c


        Dim sa_Position As New SqlCommand("LU_Position_All", Session("DBCon"))
        sa_Position.CommandType = CommandType.StoredProcedure

        sa_PositionDA = New SqlDataAdapter(sa_Position)
        sa_PositionDA.Fill(sa_CountryDS, "Position")

        PositionList = ""
        For c = 0 To sa_CountryDS.Tables("Position").Rows.Count - 1
            ' Position options take the Position column as the value and PositionName as the text.
            PositionList &= "<option value=" & sa_CountryDS.Tables("Position").Rows(c)("Position").ToString & ">" & sa_CountryDS.Tables("Position").Rows(c)("PositionName").ToString & vbCrLf
        Next c

        AdminPanel = ""
        ' Only security level 1 gets the four buttons wired to New(), Edit(), Save() and Cancel();
        ' any other level gets the same four buttons without onclick attributes.
        If Session("aSecurityLevel") = 1 Then
            AdminPanel = "<INPUT name=""NewBtn"" class=""ActionBtn"" type=""button"" value=""New"" onclick=""New();"">&nbsp;<INPUT name=""EditBtn"" class=""ActionBtn"" type=""button"" value=""Edit"" onclick=""Edit();"">&nbsp;<INPUT name=""SaveBtn"" class=""ActionBtn"" type=""button"" value=""Save"" onclick=""Save();"">&nbsp;<INPUT name=""CancelBtn"" class=""ActionBtn"" type=""button"" value=""Cancel"" onclick=""Cancel();"">"
        Else
            AdminPanel = "<INPUT name=""NewBtn"" class=""ActionBtn"" type=""button"" value=""New"">&nbsp;<INPUT name=""EditBtn"" class=""ActionBtn"" type=""button"" value=""Edit"">&nbsp;<INPUT name=""SaveBtn"" class=""ActionBtn"" type=""button"" value=""Save"">&nbsp;<INPUT name=""CancelBtn"" class=""ActionBtn"" type=""button"" value=""Cancel"">"
        End If

        ' Emitted as a script statement, e.g. level 2 yields "var SecurityLevel = 2;".
        SecurityLevel = "var SecurityLevel = " & Session("aSecurityLevel").ToString & ";"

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
