Imports System
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.Caching
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb

Public Class ClearTempDocument
    Inherits ProjectTemplateFrm

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' on page load, will clear all the temp document thats stored in the temp doc table

        If Request.QueryString("TempDocumentList") <> "" Then
            Dim sa_ClearTempDocument As New SqlCommand("Document_ClearTempDocument_ByTempDocumentID", Session("DBCon"))
            Dim TempDocumentList As String = Request.QueryString("TempDocumentList")
            sa_ClearTempDocument.CommandType = CommandType.StoredProcedure


            Dim TempDocumentArray() As String = Split(TempDocumentList, "|")
            Dim x As Integer
            For x = 0 To UBound(TempDocumentArray)
                Dim ParamDocID As New SqlParameter("@TempDocumentID", SqlDbType.Int)
                ParamDocID.Value = TempDocumentArray(x)
                sa_ClearTempDocument.Parameters.Add(ParamDocID)
                sa_ClearTempDocument.ExecuteNonQuery()
                sa_ClearTempDocument.Parameters.Clear()
            Next x

        End If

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
