' Loads the metadata for one lookup, chosen by the LookupID query value, then runs the list
' procedure named in that metadata and flattens its rows into a delimited string. Page_Load fills
' the protected fields LookupRS, LookupFieldID, LookupScript and SetFunction, then calls
' Page.DataBind so the page's binding expressions can read them. Both queries use the connection
' kept in Session("DBCon").
Imports System.Web.UI.WebControls
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports System.Security.Cryptography
Imports System.Security.Cryptography.DESCryptoServiceProvider
Imports System.Net.Mail
Imports System.Object
Public Class ProcessDynamicLookup
    Inherits ProjectTemplateFrm

    ''' <summary>
    ''' LookupRS holds records joined by "::", each shaped "id|description|None". It is never reset
    ''' before appending, so it starts as Nothing.
    ''' </summary>
    Protected LookupRS, LookupFieldID, SetFunction, LookupScript As String

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim intCurrentRow, intLookupRow As Integer
        Dim DescriptionFieldName As String

        Dim cmd As SqlCommand = New SqlCommand("Web_LookupMaintenace_LookupProc_ByLookupID", CType(Session("DBCon"), SqlConnection))
        cmd.CommandType = CommandType.StoredProcedure

        Dim prmLookupID As New SqlParameter("@LookupID", SqlDbType.Int)
        prmLookupID.Value = Request.QueryString("LookupID")
        cmd.Parameters.Add(prmLookupID)

        Dim dadLookupProc As SqlDataAdapter = New SqlDataAdapter(cmd)
        Dim dstLookupProc As DataSet = New DataSet
        dadLookupProc.Fill(dstLookupProc, "LookupProc")

        For intCurrentRow = 0 To dstLookupProc.Tables("LookupProc").Rows.Count - 1
            ' Each metadata row overwrites LookupFieldID, DescriptionFieldName and LookupScript,
            ' so with several rows only the last row's values survive. LookupRS, by contrast,
            ' collects the list rows produced for every metadata row.
            LookupFieldID = dstLookupProc.Tables("LookupProc").Rows(intCurrentRow)("PrimaryIDFieldName").ToString

            DescriptionFieldName = dstLookupProc.Tables("LookupProc").Rows(intCurrentRow)("DescriptionFieldName").ToString
            LookupScript = "Panel.document.forms[0].PrimaryIDName.value = '" + LookupFieldID + "';" + ControlChars.CrLf + _
            "var TableName = '" + dstLookupProc.Tables("LookupProc").Rows(intCurrentRow)("ActualTableName").ToString + "';" + ControlChars.CrLf

            ' The procedure name comes from the metadata row and runs without parameters. Its
            ' result must contain the columns named by PrimaryIDFieldName and
            ' DescriptionFieldName, or the row indexing below throws.
            Dim cmdLookups As SqlCommand = New SqlCommand(dstLookupProc.Tables("LookupProc").Rows(intCurrentRow)("ListActive_ProcedureName").ToString, CType(Session("DBCon"), SqlConnection))
            cmdLookups.CommandType = CommandType.StoredProcedure

            Dim dadLookups As SqlDataAdapter = New SqlDataAdapter(cmdLookups)
            Dim dstLookups As DataSet = New DataSet
            dadLookups.Fill(dstLookups, "Lookup")

            For intLookupRow = 0 To dstLookups.Tables("Lookup").Rows.Count - 1
                ' In VB, Nothing compares equal to "", so the first record gets no leading
                ' separator; for example, ids 4 and 9 give "4|Red|None::9|Blue|None".
                If LookupRS <> "" Then
                    LookupRS += "::"
                End If
                LookupRS += dstLookups.Tables("Lookup").Rows(intLookupRow)(LookupFieldID).ToString + "|" + dstLookups.Tables("Lookup").Rows(intLookupRow)(DescriptionFieldName).ToString + "|None"
            Next
        Next

        ' Built from the last LookupFieldID. With no metadata rows, the field is Nothing and this
        ' becomes var FieldName = '';.
        SetFunction = "var FieldName = '" + LookupFieldID + "';" + ControlChars.CrLf

        cmd.Parameters.Clear()


        Page.DataBind()
    End Sub

End Class
