Imports System
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.Caching
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Mail
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb

''' <summary>
''' Dialog page that shows the SMTP server and sender address on first load and, on postback, saves
''' the submitted pair and closes itself.
''' </summary>
Public Class DlgApplicationSetting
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
    ''' Stays empty on first load; after a postback save it holds an OnLoad attribute string that
    ''' focuses the opener window and closes this dialog once the page renders.
    ''' </summary>
    Protected Initialise As String
    Protected WithEvents SMTPServerEdit As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents FromEmailAddressEdit As System.Web.UI.HtmlControls.HtmlInputText

    ''' <summary>
    ''' Both branches run their procedure on the connection object held in Session("DBCon") without
    ''' opening it, so that connection has to be open before this page loads.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Page.IsPostBack Then
            Dim sa_Setting As New SqlCommand("Web_SMTP_GetSetting", Session("DBCon"))
            sa_Setting.CommandType = CommandType.StoredProcedure

            ' A VarChar output parameter needs a size; 255 caps the length of each value the
            ' procedure can hand back.
            Dim ParamSMTPServer As New SqlParameter("@SMTPServer", SqlDbType.VarChar, 255)
            ParamSMTPServer.Direction = ParameterDirection.Output
            sa_Setting.Parameters.Add(ParamSMTPServer)

            Dim ParamSMTPEmailAddress As New SqlParameter("@SMTPEmailAddress", SqlDbType.VarChar, 255)
            ParamSMTPEmailAddress.Direction = ParameterDirection.Output
            sa_Setting.Parameters.Add(ParamSMTPEmailAddress)

            sa_Setting.ExecuteNonQuery()

            ' ToString turns a DBNull output into an empty string, so a missing setting shows as
            ' an empty box rather than failing.
            SMTPServerEdit.Value = sa_Setting.Parameters("@SMTPServer").Value.ToString
            FromEmailAddressEdit.Value = sa_Setting.Parameters("@SMTPEmailAddress").Value.ToString

            sa_Setting.Parameters.Clear()
        Else
            'Page is postback
            Dim sa_Setting As New SqlCommand("Web_SMTP_ProcessSetting", Session("DBCon"))
            sa_Setting.CommandType = CommandType.StoredProcedure

            Dim ParamSMTPServer As New SqlParameter("@SMTPServer", SqlDbType.VarChar, 255)
            ' The values are read by field name from the raw form post, not from the server
            ' controls, so the posted input names must stay SMTPServerEdit and
            ' FromEmailAddressEdit.
            ParamSMTPServer.Value = Request.Form("SMTPServerEdit")
            sa_Setting.Parameters.Add(ParamSMTPServer)

            Dim ParamSMTPEmailAddress As New SqlParameter("@SMTPEmailAddress", SqlDbType.VarChar, 255)
            ParamSMTPEmailAddress.Value = Request.Form("FromEmailAddressEdit")
            sa_Setting.Parameters.Add(ParamSMTPEmailAddress)

            sa_Setting.ExecuteNonQuery()
            sa_Setting.Parameters.Clear()

            ' Set only after ExecuteNonQuery returns; if the save throws, the close script is
            ' never emitted.
            Initialise = "OnLoad=""opener.focus();window.close();"""
            ' DataBind evaluates the page's binding expressions and runs only in this branch.
            Page.DataBind()
        End If
    End Sub

End Class
