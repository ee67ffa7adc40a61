''' <summary>
''' Saves project types and their environment-variable links, each posted as a delimited string in a
''' form field. On postback, Page_Load sends every ProjectTypeRS record whose action isn't "NONE" to
''' Web_Process_ProjectType, then does the same for EnvironmentRS records through
''' Web_Process_ProjectEnvVar, both on the connection in Session("DBCon"), and finally sets Flag to
''' "EXECUTED".
''' </summary>
Public Class SaveProjectEnvVarFrm
    Inherits ProjectTemplateFrm

    ''' <summary>
    ''' Set to "EXECUTED" only after both loops finish; an exception in either leaves it at its
    ''' posted value.
    ''' </summary>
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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Page.IsPostBack Then

            ' Delete or Update or Add new Project Type component
            Dim sqlCmdA As New SqlClient.SqlCommand("Web_Process_ProjectType", CType(Session("DBCon"), SqlClient.SqlConnection))
            sqlCmdA.CommandType = CommandType.StoredProcedure

            ' Both fields must be posted, since a missing field gives Nothing and the Split call
            ' then throws.
            Dim strRecordsetA As String = Request.Form("ProjectTypeRS")
            ' Splitting on a single colon turns "1|A|ADD::2|B|NONE::" into record, empty, record,
            ' empty, empty; stepping two entries per pass up to UBound - 1 (here 3) visits only
            ' indices 0 and 2. An empty string gives UBound 0, so the loop doesn't run.
            Dim arrRecords() As String = strRecordsetA.Split(":"c)
            Dim arrFields() As String
            Dim sqlParamA, sqlParamB, sqlParamC As SqlClient.SqlParameter
            Dim i As Integer

            For i = 0 To UBound(arrRecords) - 1
                arrFields = arrRecords(i).Split("|"c)

                ' Add new, update or delete this project type
                ' If not, skip it
                If arrFields(2) <> "NONE" Then
                    sqlParamA = New SqlClient.SqlParameter("@ProjectType", SqlDbType.Int)
                    sqlParamA.Value = arrFields(0)
                    sqlCmdA.Parameters.Add(sqlParamA)

                    sqlParamB = New SqlClient.SqlParameter("@Description", SqlDbType.VarChar, 20)
                    sqlParamB.Value = arrFields(1)
                    sqlCmdA.Parameters.Add(sqlParamB)

                    sqlParamC = New SqlClient.SqlParameter("@Action", SqlDbType.VarChar, 10)
                    sqlParamC.Value = arrFields(2)
                    sqlCmdA.Parameters.Add(sqlParamC)

                    sqlCmdA.ExecuteNonQuery()
                    sqlCmdA.Parameters.Clear()
                End If
                ' Together with Next this advances two entries, stepping over the empty entry the
                ' colon split leaves between records.
                i = i + 1
            Next
            ' //////////////////////////////////////////////////////////////////////////////////////////////


            ' Delete or Update or Add new Project Environment Var  
            Dim sqlCmdB As New SqlClient.SqlCommand("Web_Process_ProjectEnvVar", CType(Session("DBCon"), SqlClient.SqlConnection))
            sqlCmdB.CommandType = CommandType.StoredProcedure

            Dim strRecordsetB As String = Request.Form("EnvironmentRS")
            arrRecords = strRecordsetB.Split(":"c)
            Dim sqlParamD, sqlParamE, sqlParamF, sqlParamG As SqlClient.SqlParameter

            For i = 0 To UBound(arrRecords) - 1
                arrFields = arrRecords(i).Split("|"c)

                ' Add new, update or delete this environment variable of the project type
                ' If not, skip it
                If arrFields(3) <> "NONE" Then
                    sqlParamD = New SqlClient.SqlParameter("@ProjectType", SqlDbType.Int)
                    sqlParamD.Value = arrFields(0)
                    sqlCmdB.Parameters.Add(sqlParamD)

                    sqlParamE = New SqlClient.SqlParameter("@OldEnvironmentID", SqlDbType.Int)
                    sqlParamE.Value = arrFields(1)
                    sqlCmdB.Parameters.Add(sqlParamE)

                    sqlParamG = New SqlClient.SqlParameter("@EnvironmentVarID", SqlDbType.Int)
                    sqlParamG.Value = arrFields(2)
                    sqlCmdB.Parameters.Add(sqlParamG)

                    sqlParamF = New SqlClient.SqlParameter("@Action", SqlDbType.VarChar, 10)
                    sqlParamF.Value = arrFields(3)
                    sqlCmdB.Parameters.Add(sqlParamF)

                    sqlCmdB.ExecuteNonQuery()
                    sqlCmdB.Parameters.Clear()
                End If
                ' Same two-entry step as the project-type loop, relying on the same record layout.
                i = i + 1
            Next


            Flag.Value = "EXECUTED"
        End If

    End Sub

End Class
