Imports System.Data.SqlClient

Public Class GetNextID
    Inherits ProjectTemplateFrm

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    ''' <summary>
    ''' These hidden fields carry the generated ID, the caller's ParentWin value and the requested
    ''' ID name back to the browser.
    ''' </summary>
    Protected WithEvents IDValueRS As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents ParentWinRS As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents IDNameRS As System.Web.UI.HtmlControls.HtmlInputHidden

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim IDToGet As String
        ' IDName from the query string selects which ID sa_GetNextID produces, and the new value
        ' comes back in the @IDValue output parameter.
        IDToGet = Request.QueryString("IDName")
        Dim cmdNextID = New SqlClient.SqlCommand("sa_GetNextID", Session("DBCon"))
        cmdNextID.CommandType = CommandType.StoredProcedure

        Dim parmNextID As New SqlClient.SqlParameter("@IDName", SqlDbType.VarChar, 128)
        parmNextID.Value = IDToGet
        cmdNextID.Parameters.Add(parmNextID)

        Dim parmValue As New SqlClient.SqlParameter("@IDValue", SqlDbType.Int)
        parmValue.Direction = ParameterDirection.Output
        cmdNextID.Parameters.Add(parmValue)

        ' ExecuteNonQuery requires Session("DBCon") to be open already, because no Fill call opens
        ' it on this page.
        cmdNextID.ExecuteNonQuery()

        ' ParentWin and IDName are echoed back unchanged alongside the generated value.
        Dim ParentWin As String = Request.QueryString("ParentWin")
        ParentWinRS.Value = ParentWin
        IDNameRS.Value = IDToGet
        IDValueRS.Value = cmdNextID.Parameters("@IDValue").Value

    End Sub

End Class
