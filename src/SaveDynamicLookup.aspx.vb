' Applies posted edits to lookup tables whose names are read from the database. A stored procedure
' returns rows for the posted LookupID, each naming a table, its primary ID column and its
' description column. For each such row, every posted LookupRS item marked Insert or Update is
' written to that table. The SQL is built from those names, with the values passed as parameters.
Imports System.Data.SqlClient

Public Class SaveDynamicLookup
    Inherits ProjectTemplateFrm

    Protected WithEvents Flag As System.Web.UI.HtmlControls.HtmlInputHidden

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
    ''' Runs only on postback and expects the session's DBCon to be open already, since the insert
    ''' and update commands execute without opening it.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        If Me.Page.IsPostBack Then
            Dim DBCon1 As SqlConnection = Session("DBCon")
            Dim GetLookupPorcCmd As SqlCommand = New SqlCommand("Web_LookupMaintenace_LookupProc_ByLookupID", DBCon1)
            GetLookupPorcCmd.CommandType = CommandType.StoredProcedure

            Dim LookupID As SqlParameter = New SqlParameter("@LookupID", SqlDbType.Int)
            LookupID.Value = Request.Form("LookupID")
            GetLookupPorcCmd.Parameters.Add(LookupID)

            Dim sqlda As New SqlDataAdapter(GetLookupPorcCmd)
            Dim ds As New DataSet()

            sqlda.Fill(ds, "LookupProc")

            Dim i As Integer
            Dim j As Integer
            ' Each row of LookupProc names one target table, and the items below are applied to it
            ' in turn.
            For i = 0 To (ds.Tables("LookupProc").Rows.Count - 1)
                Dim TableName As String = ds.Tables("LookupProc").Rows(i)("ActualTableName").ToString()
                Dim PrimaryIDColName As String = ds.Tables("LookupProc").Rows(i)("PrimaryIDFieldName").ToString()
                Dim DescriptionColName As String = ds.Tables("LookupProc").Rows(i)("DescriptionFieldName").ToString()

                ' LookupRS is read and split again for every table row, so each table receives the
                ' same items. A missing LookupRS field leaves LookupItemStr as Nothing, and the
                ' Split call then throws.
                Dim LookupItemStr As String = Request.Form("LookupRS")
                Dim LookupItemArr() As String = LookupItemStr.Split(":")
                Dim LookupItem() As String
                ' Splitting on a single colon turns each :: separator into an empty element, so
                ' stepping by 2 reads the records. With 1|Red|Insert::2|Blue|Update:: the array
                ' holds five elements, UBound is 4, and j takes 0 and 2.
                For j = 0 To (UBound(LookupItemArr) - 1) Step 2
                    Dim LookupItemStrB As String = LookupItemArr(j)
                    LookupItem = LookupItemStrB.Split("|")

                    ' Each item has the form ID|Value|Action. Field 0 is the @PrimaryID value,
                    ' field 1 is @Description, and field 2 selects the statement, so actions other
                    ' than Insert or Update change nothing.
                    Dim LookupItemID As String = LookupItem(0)
                    Dim LookupItemValue As String = LookupItem(1)
                    Dim LookupItemAction As String = LookupItem(2)

                    If LookupItem(2) = "Insert" Then
                        Dim SetLookupCat As SqlCommand
                        ' When the description column is named Country, the insert leaves out the
                        ' primary ID column and supplies only the description.
                        If DescriptionColName = "Country" Then
                            SetLookupCat = New SqlCommand("Insert into dbo." + TableName + "(" + DescriptionColName + ")" + Chr(13) + Chr(10) + _
                                "values(@Description)", Session("DBCon"))
                            SetLookupCat.Parameters.Add(New SqlParameter("@Description", LookupItem(1)))
                        Else
                            SetLookupCat = New SqlCommand("Insert into dbo." + TableName + "(" + PrimaryIDColName + "," + DescriptionColName + ")" + Chr(13) + Chr(10) + _
                                "values(@PrimaryID,@Description)", Session("DBCon"))
                            SetLookupCat.Parameters.Add(New SqlParameter("@PrimaryID", LookupItem(0)))
                            SetLookupCat.Parameters.Add(New SqlParameter("@Description", LookupItem(1)))
                        End If
                        SetLookupCat.CommandType = CommandType.Text
                        SetLookupCat.ExecuteNonQuery()
                    ElseIf LookupItem(2) = "Update" Then
                        Dim SetLookupCat As SqlCommand
                        ' Both branches build the same statement, which sets the description on
                        ' the row whose ID column matches field 0.
                        If DescriptionColName = "Country" Then
                            SetLookupCat = New SqlCommand("Update dbo." + TableName + Chr(13) + Chr(10) + _
                                "Set " + DescriptionColName + " = @Description" + Chr(13) + Chr(10) + _
                                "Where " + PrimaryIDColName + " = @PrimaryID", Session("DBCon"))
                            SetLookupCat.Parameters.Add(New SqlParameter("@Description", LookupItem(1)))
                            SetLookupCat.Parameters.Add(New SqlParameter("@PrimaryID", LookupItem(0)))
                        Else
                            SetLookupCat = New SqlCommand("Update dbo." + TableName + Chr(13) + Chr(10) + _
                                "Set " + DescriptionColName + " = @Description" + Chr(13) + Chr(10) + _
                                "Where " + PrimaryIDColName + " = @PrimaryID", Session("DBCon"))
                            SetLookupCat.Parameters.Add(New SqlParameter("@Description", LookupItem(1)))
                            SetLookupCat.Parameters.Add(New SqlParameter("@PrimaryID", LookupItem(0)))
                        End If
                        SetLookupCat.CommandType = CommandType.Text
                        SetLookupCat.ExecuteNonQuery()
                    End If
                Next j
                ' Flag is set once per table row, so when the procedure returns no rows it stays
                ' unset.
                Me.Flag.Value = "EXECUTED"
            Next i
        End If
    End Sub

End Class
