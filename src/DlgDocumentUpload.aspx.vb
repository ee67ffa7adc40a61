Imports System
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Web
Imports System.Web.Caching
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb

''' <summary>
''' Upload dialog that stores a posted file as a temporary document and returns the new record's ID,
''' file name and user ID in hidden fields.
''' </summary>
Public Class DlgDocumentUpload
    Inherits ProjectTemplateFrm

    Protected WithEvents Submit As System.Web.UI.WebControls.Button
    Protected WithEvents UploadFile As System.Web.UI.HtmlControls.HtmlInputFile
    ''' <summary>
    ''' Set to "EXECUTED" only at the end of a completed postback upload; on first load the page
    ''' leaves it as rendered.
    ''' </summary>
    Protected WithEvents Flag As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents UserID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents TempDocumentID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents DocumentName As System.Web.UI.HtmlControls.HtmlInputHidden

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
    ''' First load does nothing here; on postback the whole file is read into memory and sent to the
    ''' database in one call.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Page.IsPostBack Then
            'Upload a document
            Dim DocFileName As String
            DocFileName = Request.Files("UploadFile").FileName
            ' Browsers may post a full client path; LastIndexOf gives -1 when there is no
            ' backslash, so Substring(0) keeps the whole name. Example: "C:\docs\a.pdf" gives
            ' index 7 and leaves "a.pdf".
            Dim t2 As Integer = DocFileName.LastIndexOf("\")
            DocFileName = DocFileName.Substring(t2 + 1)
            Dim FileLen As Integer = Request.Files("UploadFile").ContentLength
            ' VB array bounds are inclusive, so an upper bound of FileLen - 1 gives exactly
            ' FileLen bytes; a zero-length post gives bound -1, which is an empty array.
            Dim Document(FileLen - 1) As Byte
            Dim inStream As System.IO.Stream
            inStream = Request.Files("UploadFile").InputStream
            inStream.Read(Document, 0, FileLen)

            Dim sa_EventDocument As New SqlCommand("Web_AddTempDocument", Session("DBCon"))
            sa_EventDocument.CommandType = CommandType.StoredProcedure

            Dim ParamIPAddress As New SqlParameter("@IPAddress", SqlDbType.VarChar, 50)
            ParamIPAddress.Value = "1.0.0.1"
            sa_EventDocument.Parameters.Add(ParamIPAddress)

            Dim ParamContentType As New SqlParameter("@ContentType", SqlDbType.VarChar, 70)
            ParamContentType.Value = Request.Files("UploadFile").ContentType
            sa_EventDocument.Parameters.Add(ParamContentType)


            Dim ParamFileName As New SqlParameter("@FileName", SqlDbType.VarChar, 70)
            ' The stripped name, not the client path, is what gets stored and later echoed to
            ' DocumentName.
            ParamFileName.Value = DocFileName
            sa_EventDocument.Parameters.Add(ParamFileName)


            Dim ParamFileSize As New SqlParameter("@FileSize", SqlDbType.Int)
            ' Sends the posted ContentLength, the same value used to size the byte array.
            ParamFileSize.Value = Request.Files("UploadFIle").ContentLength
            sa_EventDocument.Parameters.Add(ParamFileSize)


            ' SqlDbType.Image carries the byte array as the document's binary content.
            Dim ParamDocument As New SqlParameter("@Document", SqlDbType.Image)
            ParamDocument.Value = Document
            sa_EventDocument.Parameters.Add(ParamDocument)

            ' Filled by the procedure and read back after ExecuteNonQuery completes.
            Dim ParamID As New SqlParameter("@ID", SqlDbType.Int)
            ParamID.Direction = ParameterDirection.Output
            sa_EventDocument.Parameters.Add(ParamID)

            sa_EventDocument.ExecuteNonQuery()

            ' The output ID, the stripped file name and the session's user ID are written into
            ' hidden fields so they travel back to the browser with the rendered page.
            TempDocumentID.Value = sa_EventDocument.Parameters("@ID").Value
            DocumentName.Value = DocFileName
            UserID.Value = Session("aUserID")
            sa_EventDocument.Parameters.Clear()

            ' Reached only if the insert did not throw.
            Flag.Value = "EXECUTED"
        End If
    End Sub
End Class
