Imports System.Data.SqlClient

''' <summary>
''' On postback, saves the user's options from two posted form fields and then sets the hidden Flag
''' field to "EXECUTED". The "UserOptionRS" value is split on "::" into rows and each row on "|"
''' into fields, and every row calls Web_UserOption_ProcessNodeLevel once. For example,
''' "5|a|b|True|2::6|a|b|False|3" makes two calls: node 5 visible at level 2, and node 6 hidden at
''' level 3. The date format is then saved through Web_UserOption_SaveDateFormat and copied into
''' Session("DateFormat"). Both procedures run on Session("DBCon") for Session("aUserID"), which
''' SystemLogon fills in at logon.
''' </summary>
Public Class SaveUserOptionFrm
    Inherits ProjectTemplateFrm

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Flag As System.Web.UI.HtmlControls.HtmlInputHidden

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Page.IsPostBack Then
            Dim aSQLCmd0 As SqlCommand
            Dim aValue As String
            Dim aLanguageValueRows As Integer
            Dim aLanguageValueCols, aSplitColon As String()

            Dim aSqlCmd2 As New SqlCommand("Web_UserOption_ProcessNodeLevel", Session("DBCon"))
            Dim aSqlParam0, aSqlParam1, aSqlParam2, aSqlParam3 As SqlParameter
            Dim aVisible As Boolean

            aSqlCmd2.CommandType = Data.CommandType.StoredProcedure

            aValue = Request.Form("UserOptionRS")

            If aValue <> "" Then
                aSplitColon = Split(aValue, "::")
                For aLanguageValueRows = 0 To UBound(aSplitColon)
                    aLanguageValueCols = Split((aSplitColon(aLanguageValueRows)), "|")

                    aSqlParam0 = New SqlParameter("@NodeLevelID", SqlDbType.Int)
                    aSqlParam0.Value = aLanguageValueCols(0)
                    aSqlCmd2.Parameters.Add(aSqlParam0)

                    aSqlParam1 = New SqlParameter("@UserID", SqlDbType.Int)
                    aSqlParam1.Value = Session("aUserID")
                    aSqlCmd2.Parameters.Add(aSqlParam1)

                    If aLanguageValueCols(3) = "True" Then
                        aVisible = True
                    Else
                        aVisible = False
                    End If
                    aSqlParam2 = New SqlParameter("@Visible", SqlDbType.Bit)
                    aSqlParam2.Value = aVisible
                    aSqlCmd2.Parameters.Add(aSqlParam2)

                    aSqlParam3 = New SqlParameter("@Level", SqlDbType.Int)
                    aSqlParam3.Value = aLanguageValueCols(4)
                    aSqlCmd2.Parameters.Add(aSqlParam3)

                    aSqlCmd2.ExecuteNonQuery()
                    aSqlCmd2.Parameters.Clear()
                Next
            End If

            ' Create Instance of Command Object
            aSQLCmd0 = New SqlCommand("Web_UserOption_SaveDateFormat", Session("DBCon"))

            ' Mark the Command as a SPROC
            aSQLCmd0.CommandType = Data.CommandType.StoredProcedure

            Dim aSQLParam00, aSQLParam01 As SqlParameter

            ' Add Parameters to SPROC
            aSQLParam00 = New SqlParameter("@UserID", SqlDbType.Int)
            aSQLParam00.Value = Session("aUserID")
            aSQLCmd0.Parameters.Add(aSQLParam00)

            aSQLParam01 = New SqlParameter("@Value", SqlDbType.VarChar, 10)
            aSQLParam01.Value = Request.Form("DateFormatValue")
            aSQLCmd0.Parameters.Add(aSQLParam01)

            aSQLCmd0.ExecuteNonQuery()

            aSQLCmd0.Parameters.Clear()
            Session("DateFormat") = Request.Form("DateFormatValue")
            Flag.Value = "EXECUTED"

        End If

    End Sub

End Class
