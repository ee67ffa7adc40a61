Imports System
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.Caching
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb

Public Class FrmLookupTable
    Inherits ProjectTemplateFrm

    ''' <summary>
    ''' LookupRS holds the records, LookupFieldID the name of the ID column, SetFunction a generated
    ''' client script block.
    ''' </summary>
    Protected LookupRS, LookupFieldID, SetFunction As String

    ''' <summary>
    ''' Works in two stages: a metadata procedure selected by LookupID names a list procedure and
    ''' its ID and description columns, then each named procedure is run and its rows appended to
    ''' LookupRS.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sa_LookupProc As New SqlCommand("Web_LookupMaintenace_LookupProc_ByLookupID", Session("DBCon"))
        Dim i, j As Integer
        Dim DescriptionFieldName As String
        sa_LookupProc.CommandType = CommandType.StoredProcedure

        Dim ParamLookupID As New SqlParameter("@LookupID", SqlDbType.Int)
        ' Taken from the LookupID query string value and sent as an Int parameter.
        ParamLookupID.Value = Request.QueryString("LookupID")
        sa_LookupProc.Parameters.Add(ParamLookupID)

        Dim sa_DA_LookupProc As New SqlDataAdapter(sa_LookupProc)
        Dim sa_DS_LookupProc As New DataSet
        sa_DA_LookupProc.Fill(sa_DS_LookupProc, "LookupProc")

        For i = 0 To (sa_DS_LookupProc.Tables("LookupProc").Rows.Count - 1)
            ' Overwritten on each metadata row, so after the loop it holds the last row's column
            ' name, which SetFunction uses; with no rows it stays Nothing and LookupRS stays
            ' empty.
            LookupFieldID = sa_DS_LookupProc.Tables("LookupProc").Rows(i)("PrimaryIDFieldName").ToString
            DescriptionFieldName = sa_DS_LookupProc.Tables("LookupProc").Rows(i)("DescriptionFieldName").ToString

            ' The procedure to run is read from the metadata row, so the data decides which
            ' command executes.
            Dim sa_Lookup As New SqlCommand(sa_DS_LookupProc.Tables("LookupProc").Rows(i)("ListActive_ProcedureName").ToString, Session("DBCon"))
            sa_Lookup.CommandType = CommandType.StoredProcedure

            Dim sa_Lookup_DA As New SqlDataAdapter(sa_Lookup)
            Dim sa_Lookup_DS As New DataSet
            sa_Lookup_DA.Fill(sa_Lookup_DS, "Lookup")

            For j = 0 To (sa_Lookup_DS.Tables("Lookup").Rows.Count - 1)
                ' Each record is "ID|Description::" with a trailing separator; two records give
                ' "1|Red::2|Blue::".
                LookupRS &= sa_Lookup_DS.Tables("Lookup").Rows(j)(LookupFieldID).ToString & "|" & sa_Lookup_DS.Tables("Lookup").Rows(j)(DescriptionFieldName).ToString & "::"
            Next
        Next

        ' Builds a JavaScript function named Set plus the ID column name, such as SetColourID(aID)
        ' for column "ColourID"; it adds an Insert record with an empty display name, appends and
        ' selects a matching LookupCmb option, bumps LookupRecordCount and calls DisplayRecord.
        SetFunction = "<script language=""Javascript"">" & vbCrLf & "function Set" & LookupFieldID & "(aID)" & vbCrLf & "{" & vbCrLf & "LookupRecord[LookupRecordCount] = new ObjLookup(aID, '', 'Insert');" & vbCrLf & "document.LookupTable.LookupCmb.options.length++;" & vbCrLf & "document.LookupTable.LookupCmb.options[LookupRecordCount].text = LookupRecord[LookupRecordCount].DisplayName;" & vbCrLf & "document.LookupTable.LookupCmb.options[LookupRecordCount].value = LookupRecord[LookupRecordCount].ID;" & vbCrLf & "document.LookupTable.LookupCmb.options[LookupRecordCount].selected = true;" & vbCrLf & "LookupRecordCount++;" & vbCrLf & "DisplayRecord();" & vbCrLf & "}" & vbCrLf & "</script>"


        ' Only the metadata command took a parameter, so only its collection is cleared.
        sa_LookupProc.Parameters.Clear()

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
