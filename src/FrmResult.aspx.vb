Imports System.Data.SqlClient
Imports System.Web.Mail

Public Class FrmResult
    Inherits ProjectTemplateFrm

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents FormSelected As System.Web.UI.HtmlControls.HtmlInputHidden

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' HTML for the results grid, built on postback as one string: a header row, then a scrolling
    ''' inner table with one row per record.
    ''' </summary>
    Protected ResultPanel As String
    ''' <summary>
    ''' JavaScript declarations written to the page. It stays "var DataLoaded = false;" unless at
    ''' least one record comes back, in which case it also declares FirstID.
    ''' </summary>
    Protected DataLoaded As String

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ColumnHeader(), ColumnName() As String
        Dim ColumnCount, ColumnWidth, Results As Integer
        Dim i, j, k As Integer
        Dim SQLp As String
        Dim TextValue As String

        ' Session LCID 3081 is English (Australia) and 1033 is English (United States). Any value
        ' other than "en-AU", including none, selects the US locale for culture-sensitive
        ' conversions in this session.
        If Session("DateFormat") = "en-AU" Then
            Session.LCID = 3081
        Else
            Session.LCID = 1033
        End If

        DataLoaded = "var DataLoaded = false;"

        ' The search runs only on postback, so a first request leaves ResultPanel empty and
        ' DataLoaded false.
        If Me.Page.IsPostBack Then
            ' Looks up the search definition for the posted SearchField ID: the column layout
            ' text, the procedure that lists records, and the field type.
            Dim cmdSearchField = New SqlClient.SqlCommand("sa_GetSearchField_BySearchID", Session("DBCon"))
            cmdSearchField.CommandType = CommandType.StoredProcedure

            Dim parmSearchID As New SqlClient.SqlParameter("@SearchID", SqlDbType.Int)
            parmSearchID.Value = Request.Form("SearchField")
            cmdSearchField.Parameters.Add(parmSearchID)

            'create object dataset to store data from Stored Procedure
            Dim daSearchField = New SqlClient.SqlDataAdapter(cmdSearchField)
            Dim dsSearchField = New DataSet()
            daSearchField.Fill(dsSearchField, "SearchField")
            Dim SearchField() As String
            Dim ProcName, ColumnLabel, FieldType As String
            ' Each row overwrites the three values, so when several rows come back the last one's
            ' values are used.
            For i = 0 To dsSearchField.Tables("SearchField").Rows.Count - 1
                ColumnLabel = dsSearchField.Tables("SearchField").Rows(i).Item("SelectedString").ToString
                ProcName = dsSearchField.Tables("SearchField").Rows(i).Item("Procname").ToString
                FieldType = dsSearchField.Tables("SearchField").Rows(i).Item("FieldType").ToString
            Next

            ' The layout text holds one column per CRLF-separated line, with tab-separated fields:
            ' field 0 is the data column name and field 2 the header caption. Lines with fewer
            ' than four fields are skipped, so blank lines add no column.
            SearchField = Split(ColumnLabel, vbCrLf)
            For i = 0 To UBound(SearchField)
                Dim Field() As String
                Field = Split(SearchField(i), Chr(9))
                If Field.Length >= 4 Then
                    ColumnCount = ColumnCount + 1
                    ' The arrays are resized to ColumnCount + 1 slots while only index ColumnCount
                    ' - 1 is filled. For example, the first valid line makes ColumnCount 1, makes
                    ' the arrays two long and writes index 0.
                    ReDim Preserve ColumnName(ColumnCount), ColumnHeader(ColumnCount)
                    ColumnName(ColumnCount - 1) = Field(0)
                    ColumnHeader(ColumnCount - 1) = Field(2)
                End If
            Next


            ResultPanel = ""
            ResultPanel = "<table border='0' cellpadding='0' cellspacing='1' width='100%' height='100%' bgColor='#C6C3C6'>" & vbCrLf & _
            "<tr bgcolor='#F3F5FB' style='CURSOR: default'>"
            Results = 0
            For i = 0 To ColumnCount - 1
                ResultPanel = ResultPanel & _
                "<th align='left' height=22 width='60%'><b class='caption'>&nbsp;" & ColumnHeader(i) & "</b></th>" & vbCrLf
                Results = Results + 1
            Next
            ' Results ends equal to ColumnCount, so the 17-pixel spacer header cell is added only
            ' when there are two or more columns.
            If (Results > 1) Then
                ResultPanel = ResultPanel & "<th width=17><img src='images/1x1.gif' border=0 height=1 width=17></th>" & vbCrLf
            End If

            ' The inner table sits in a single cell spanning ColumnCount + 1 columns; for example,
            ' three columns give colspan=4, which also covers the spacer cell.
            ColumnWidth = ColumnCount + 1
            ResultPanel = ResultPanel & "</tr>" & vbCrLf & _
            "<tr><td bgcolor='white' colspan=" & ColumnWidth.ToString & "><div class='overflow' style='overflow:scroll; height:100%; width:100%;BORDER: 0px solid #9D9DA1'><table border='0' cellpadding='2' cellspacing='1' width='100%' bgColor='#C6C3C6'>" & vbCrLf

            ' Copies the posted FormSelected value back into the hidden field so it survives this
            ' round trip.
            FormSelected.Value = Request.Form("FormSelected")


            ' ProcName comes from the search definition, so the procedure that runs depends on
            ' which search was posted.
            Dim cmdListRecord = New SqlClient.SqlCommand(ProcName, Session("DBCon"))
            cmdListRecord.CommandType = CommandType.StoredProcedure

            Dim parmSearchCondition As New SqlClient.SqlParameter("@SearchCondition", SqlDbType.TinyInt)
            parmSearchCondition.Value = Request.Form("SearchCondition")
            cmdListRecord.Parameters.Add(parmSearchCondition)

            ' The parameter set depends on the field type. The string, lookup and bit types send
            ' one VarChar(100) value, number and datetime each send two values, and any other type
            ' sends only @SearchCondition.
            Select Case FieldType

                Case "string", "lookup", "bit"
                    Dim parmSearchValue As New SqlClient.SqlParameter("@SearchValue", SqlDbType.VarChar, 100)
                    parmSearchValue.Value = Request.Form("SearchValue")
                    cmdListRecord.Parameters.Add(parmSearchValue)
                Case "number"
                    Dim parmSearchValue As New SqlClient.SqlParameter("@SearchValue", SqlDbType.Int)

                    ' A blank box is sent as SQL NULL rather than an empty string, which could not
                    ' be converted to Int.
                    If Request.Form("SearchValue") <> "" Then
                        parmSearchValue.Value = Request.Form("SearchValue")
                    Else
                        parmSearchValue.Value = DBNull.Value
                    End If
                    cmdListRecord.Parameters.Add(parmSearchValue)

                    Dim parmSearchValue2 As New SqlClient.SqlParameter("@SearchValue2", SqlDbType.Int)
                    If Request.Form("SearchValue2") <> "" Then
                        parmSearchValue2.Value = Request.Form("SearchValue2")
                    Else
                        parmSearchValue2.Value = DBNull.Value
                    End If
                    cmdListRecord.Parameters.Add(parmSearchValue2)

                Case "datetime"

                    TextValue = Request.Form("SearchValue")
                    Dim TextValue2 As String = Request.Form("SearchValue2")

                    Dim parmSearchValue As New SqlClient.SqlParameter("@SearchValue", SqlDbType.DateTime)
                    If TextValue <> "" Then
                        ' A non-blank date is passed through InsertDateFormat together with the
                        ' session's DateFormat before it is stored in the DateTime parameter.
                        parmSearchValue.Value = InsertDateFormat(TextValue, Session("DateFormat"))
                    Else
                        parmSearchValue.Value = DBNull.Value
                    End If
                    cmdListRecord.Parameters.Add(parmSearchValue)

                    Dim parmSearchValue2 As New SqlClient.SqlParameter("@SearchValue2", SqlDbType.DateTime)
                    If TextValue2 <> "" Then
                        parmSearchValue2.Value = InsertDateFormat(TextValue2, Session("DateFormat"))
                    Else
                        parmSearchValue2.Value = DBNull.Value
                    End If
                    cmdListRecord.Parameters.Add(parmSearchValue2)

            End Select

            Dim daListRecord = New SqlClient.SqlDataAdapter(cmdListRecord)
            Dim dsListRecord = New DataSet()
            daListRecord.Fill(dsListRecord, "Dataset")

            ' Column 0 of each result row is taken as the record ID and passed to the client-side
            ' SetSelection handler on click.
            For j = 0 To dsListRecord.Tables("Dataset").Rows.Count - 1

                ' Only the first row gets id='FirstRow' and switches DataLoaded to true with
                ' FirstID set to its ID. With zero rows neither happens.
                If j = 0 Then
                    DataLoaded = "var DataLoaded = true;" & vbCrLf & _
                        "var FirstID = " & dsListRecord.Tables("Dataset").Rows(j).Item(0).ToString & ";" & vbCrLf

                    ResultPanel = ResultPanel & "<tr id='FirstRow' bgcolor='white' style='CURSOR: pointer' onclick=""SetSelection(this, " & dsListRecord.Tables("Dataset").Rows(j).Item(0).ToString & ");"">" & vbCrLf

                Else
                    ResultPanel = ResultPanel & "<tr bgcolor='white' style='CURSOR: pointer' onclick=""SetSelection(this, " & dsListRecord.Tables("Dataset").Rows(j).Item(0).ToString & ");"">" & vbCrLf

                End If
                For k = 0 To ColumnCount - 1

                    ' Columns with an empty name get no cell. Each value is read from the result
                    ' by column name and HTML-encoded, so every named column must exist in the
                    ' procedure's result.
                    If Not ColumnName(k) = "" Then
                        ResultPanel = ResultPanel & "<td width='60%'><b class='main'>" & Server.HtmlEncode(dsListRecord.Tables("Dataset").Rows(j).Item(ColumnName(k)).ToString) & "</b></td>" & vbCrLf
                    End If
                Next
                ResultPanel = ResultPanel & "</tr>" & vbCrLf


                SQLp = SQLp & "<br>"

            Next
        End If
        ' DataBind evaluates the page's data-binding expressions, so it must run after ResultPanel
        ' and DataLoaded are filled. On a first request it runs with their defaults.
        Page.DataBind()
    End Sub

End Class
