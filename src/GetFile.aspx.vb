Imports System.Data.SqlClient

Public Class GetFile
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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' With this in effect, a failing statement is skipped and execution continues, so failures
        ' surface only through the Err check at the end.
        On Error Resume Next

        ' The response is buffered and cleared before anything is written, so the client receives
        ' only the headers and bytes written below. Expires = 0 marks it as already expired.
        Response.Expires = 0
        Response.Buffer = True
        Response.Clear()
        Dim fileid As Integer
        ' A missing ID leaves fileid at 0 and a missing Filename leaves filename as Nothing; both
        ' are still sent to GetDocument.
        If Not IsNothing(Request.QueryString("ID")) Then
            fileid = CType(Request.QueryString("ID"), Integer)
        End If
        Dim filename As String
        If Not IsNothing(Request.QueryString("Filename")) Then
            filename = Request.QueryString("Filename")
        End If

        Dim cmdListRecord = New SqlClient.SqlCommand("GetDocument", Session("DBCon"))
        cmdListRecord.CommandType = CommandType.StoredProcedure

        Dim parmFileID As New SqlClient.SqlParameter("@FileID", SqlDbType.BigInt)
        parmFileID.Value = fileid
        cmdListRecord.Parameters.Add(parmFileID)
        Dim parmFileName As New SqlClient.SqlParameter("@FileName", SqlDbType.VarChar, 70)
        parmFileName.Value = filename
        cmdListRecord.Parameters.Add(parmFileName)

        Dim daListRecord = New SqlClient.SqlDataAdapter(cmdListRecord)
        Dim dsListRecord = New DataSet()
        daListRecord.Fill(dsListRecord, "File")
        Dim j As Integer
        ' Each returned row sets the content type and an inline Content-Disposition with the
        ' stored file name, then writes the Document column as raw bytes.
        For j = 0 To dsListRecord.Tables("File").Rows.Count - 1
            Response.ContentType = dsListRecord.Tables("File").Rows(j).Item("ContentType").ToString
            Response.AddHeader("Content-Disposition", "inline; filename=" & dsListRecord.Tables("File").Rows(j).Item("FileName").ToString)
            Response.BinaryWrite(CType(dsListRecord.Tables("File").Rows(j).Item("Document"), Byte()))
        Next
        ' A nonzero Err.Number from any step above appends a script that shows an alert in the
        ' browser.
        If Err.Number <> 0 Then Response.Write("<script>alert('Error. file does not exist.');</script>")
    End Sub

End Class
