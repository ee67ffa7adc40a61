Imports System.Data.SqlClient

Public Class SystemCheckRecordLock
    Inherits ProjectTemplateFrm

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Flag As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents FrmName As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents RecordLockedBy As System.Web.UI.HtmlControls.HtmlInputHidden

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Check the record lock once
        If Flag.Value <> "EXECUTED" Then
            Dim aSQLParam1, aSQLParam2, aSQLParam3 As SqlParameter
            Dim aSQLCmd As SqlCommand
            aSQLCmd = New SqlCommand("Web_CheckLock", Session("DBCon"))

            ' Mark the Command as a SPROC
            aSQLCmd.CommandType = Data.CommandType.StoredProcedure

            ' Add Parameters to SPROC
            aSQLParam1 = New SqlParameter("@IDName", SqlDbType.VarChar, 128)
            aSQLParam1.Value = Request.QueryString("IDName")
            aSQLCmd.Parameters.Add(aSQLParam1)

            aSQLParam2 = New SqlParameter("@IDValue", SqlDbType.Int)
            aSQLParam2.Value = Request.QueryString("IDValue")
            aSQLCmd.Parameters.Add(aSQLParam2)

            aSQLParam3 = New SqlParameter("@RecordLockedBy", SqlDbType.VarChar, 30)
            aSQLParam3.Direction = Data.ParameterDirection.Output
            aSQLCmd.Parameters.Add(aSQLParam3)

            aSQLCmd.ExecuteNonQuery()
            RecordLockedBy.Value = aSQLCmd.Parameters("@RecordLockedBy").Value
            aSQLCmd.Parameters.Clear()
            FrmName.Value = Request.QueryString("IDName")


            Flag.Value = "EXECUTED"
        End If
    End Sub

End Class
