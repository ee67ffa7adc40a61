''' <summary>
''' Answers a tree-expansion request with JavaScript that adds child nodes under the client tree's
''' selected node. Page_Load first asks ProjectTree_GetNextNode which level follows the current node
''' for the session user, then runs the one list procedure for that level with the filter IDs from
''' the query string, appending one AddChild block per returned row to strResult. Captions pass
''' through Server.HtmlEncode and then JsString, and every ID placed in a NodeObj passes through
''' JsNumber. The inherited load check runs before this handler, and DataBind at the end hands the
''' finished script to the page.
''' </summary>
Public Class ProcessTree
    Inherits ProjectTemplateFrm

    ''' <summary>
    ''' Reset to empty on each load, so an empty result means no child nodes were produced.
    ''' </summary>
    Protected strResult As String

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'PUT USER CODE TO INITIALIZE THE PAGE HERE

        Dim cmdCmd As SqlClient.SqlCommand
        Dim prmNextNode As SqlClient.SqlParameter
        Dim prmCurrentNode As SqlClient.SqlParameter
        Dim prmUserID As SqlClient.SqlParameter
        Dim dtsData As DataSet
        Dim I As Integer

        Dim cmdVersion As SqlClient.SqlCommand
        Dim prmVersionProjectID As SqlClient.SqlParameter
        Dim prmVersionAreaID As SqlClient.SqlParameter
        Dim prmVersionRequestTypeID As SqlClient.SqlParameter
        Dim prmVersionStatusID As SqlClient.SqlParameter
        Dim prmVersionUserID As SqlClient.SqlParameter
        Dim adpVersion As SqlClient.SqlDataAdapter

        Dim cmdArea As SqlClient.SqlCommand
        Dim prmAreaProjectID As SqlClient.SqlParameter
        Dim prmAreaVersionID As SqlClient.SqlParameter
        Dim prmAreaRequestTypeID As SqlClient.SqlParameter
        Dim prmAreaStatusID As SqlClient.SqlParameter
        Dim prmAreaUserID As SqlClient.SqlParameter
        Dim adpArea As SqlClient.SqlDataAdapter

        Dim cmdType As SqlClient.SqlCommand
        Dim prmTypeProjectID As SqlClient.SqlParameter
        Dim prmTypeVersionID As SqlClient.SqlParameter
        Dim prmTypeAreaID As SqlClient.SqlParameter
        Dim prmTypeStatusID As SqlClient.SqlParameter
        Dim prmTypeUserID As SqlClient.SqlParameter
        Dim adpType As SqlClient.SqlDataAdapter

        Dim cmdStatus As SqlClient.SqlCommand
        Dim prmStatusProjectID As SqlClient.SqlParameter
        Dim prmStatusVersionID As SqlClient.SqlParameter
        Dim prmStatusAreaID As SqlClient.SqlParameter
        Dim prmStatusRequestTypeID As SqlClient.SqlParameter
        Dim prmStatusUserID As SqlClient.SqlParameter
        Dim adpStatus As SqlClient.SqlDataAdapter

        Dim cmdRequest As SqlClient.SqlCommand
        Dim prmRequestProjectID As SqlClient.SqlParameter
        Dim prmRequestVersionID As SqlClient.SqlParameter
        Dim prmRequestAreaID As SqlClient.SqlParameter
        Dim prmRequestRequestTypeID As SqlClient.SqlParameter
        Dim prmRequestStatusID As SqlClient.SqlParameter
        Dim prmRequestUserID As SqlClient.SqlParameter
        Dim adpRequest As SqlClient.SqlDataAdapter
        Dim strSummary As String

        ' The next-node procedure decides the level; its output alone chooses which of the five
        ' list branches below runs.
        cmdCmd = New SqlClient.SqlCommand("ProjectTree_GetNextNode", Session("DBCon"))
        cmdCmd.CommandType = CommandType.StoredProcedure

        prmCurrentNode = New SqlClient.SqlParameter("@CurrentNode", SqlDbType.TinyInt)
        ' CurrentNodeID is sent as a TinyInt, so it must be whole-number text from 0 to 255 or the
        ' command fails when it runs.
        prmCurrentNode.Value = Request.QueryString("CurrentNodeID")
        cmdCmd.Parameters.Add(prmCurrentNode)

        prmUserID = New SqlClient.SqlParameter("@UserID", SqlDbType.Int)
        ' The session user ID goes to this procedure and to every list procedure below.
        prmUserID.Value = Session("aUserID")
        cmdCmd.Parameters.Add(prmUserID)

        prmNextNode = New SqlClient.SqlParameter("@NextNode", SqlDbType.TinyInt)
        prmNextNode.Direction = ParameterDirection.Output
        cmdCmd.Parameters.Add(prmNextNode)

        ' ExecuteNonQuery needs the session connection already open; the Fill calls in each branch
        ' open and close it themselves only when it is closed.
        cmdCmd.ExecuteNonQuery()

        strResult = ""

        ' Only outputs 2 to 6 match a case; any other value builds no nodes and leaves strResult
        ' empty.
        Select Case cmdCmd.Parameters("@NextNode").Value
            Case 2

                ' Every branch follows the same order: build the list command from the
                ' query-string filters and session user, fill a fresh DataSet, emit a node for
                ' each row with a non-empty ID, then clear the command's parameters.
                cmdVersion = New SqlClient.SqlCommand("ProjectTree_ListVersion", Session("DBCon"))
                cmdVersion.CommandType = CommandType.StoredProcedure

                prmVersionProjectID = New SqlClient.SqlParameter("@ProjectID", SqlDbType.Int)
                ' Query-string text is converted to Int by SqlClient when the command runs, so a
                ' non-numeric filter makes Fill throw.
                prmVersionProjectID.Value = Request.QueryString("ProjectID")
                cmdVersion.Parameters.Add(prmVersionProjectID)

                prmVersionAreaID = New SqlClient.SqlParameter("@AreaID", SqlDbType.Int)
                ' The version list is filtered by area, request type and status; the only filter
                ' not sent is VersionID, the ID this level supplies.
                prmVersionAreaID.Value = Request.QueryString("AreaID")
                cmdVersion.Parameters.Add(prmVersionAreaID)

                prmVersionRequestTypeID = New SqlClient.SqlParameter("@RequestTypeID", SqlDbType.Int)
                prmVersionRequestTypeID.Value = Request.QueryString("RequestTypeID")
                cmdVersion.Parameters.Add(prmVersionRequestTypeID)

                prmVersionStatusID = New SqlClient.SqlParameter("@StatusID", SqlDbType.Int)
                prmVersionStatusID.Value = Request.QueryString("StatusID")
                cmdVersion.Parameters.Add(prmVersionStatusID)

                prmVersionUserID = New SqlClient.SqlParameter("@UserID", SqlDbType.Int)
                prmVersionUserID.Value = Session("aUserID")
                cmdVersion.Parameters.Add(prmVersionUserID)

                adpVersion = New SqlClient.SqlDataAdapter(cmdVersion)
                dtsData = New DataSet()

                ' Fill stores the rows in a table named Version, the name the loop reads back; any
                ' other name here would leave Tables("Version") as Nothing.
                adpVersion.Fill(dtsData, "Version")

                ' A table with no rows runs the loop zero times, so no node and no expansion
                ' statement are emitted.
                For I = 0 To dtsData.Tables("Version").Rows.Count - 1

                    ' A null VersionID converts to an empty string and the row is skipped.
                    If dtsData.Tables("Version").Rows(I).Item("VersionID").ToString <> "" Then

                        ' The caption is HTML-encoded and then escaped for the double-quoted
                        ' script string: a version named R&D becomes R&amp;D, then R\x26amp;D,
                        ' which the script reads back as R&amp;D inside the caption markup.
                        ' NodeObj gets the level and then project, version, area, request-type,
                        ' status and request IDs; this branch puts the row's VersionID in the
                        ' version slot, copies the rest from the query string, and runs each
                        ' through JsNumber so a missing RequestID becomes null.
                        strResult = strResult & _
                         "LNode = Panel.Tree.AddChild(Panel.Tree.SelectedNode, " & Chr(34) & "<b class='caption'>&nbsp;" & JsString(Server.HtmlEncode(CStr(dtsData.Tables("Version").Rows(I).Item("Version").ToString))) & "</b>" & Chr(34) & ", true);" & vbCrLf & _
                         "LNode.NodeData = new Panel.NodeObj(2, " & _
                         JsNumber(Request.QueryString("ProjectID")) & ", " & _
                         JsNumber(CStr(dtsData.Tables("Version").Rows(I).Item("VersionID").ToString)) & ", " & _
                         JsNumber(Request.QueryString("AreaID")) & ", " & _
                         JsNumber(Request.QueryString("RequestTypeID")) & ", " & _
                         JsNumber(Request.QueryString("StatusID")) & ", " & _
                         JsNumber(Request.QueryString("RequestID")) & ");" & vbCrLf & _
                         "LNode.Icon = 'images/IconVersion.gif';" & vbCrLf

                    End If

                Next I

                ' Clearing detaches the parameters from the command after the fill; each branch
                ' does the same with its own command.
                cmdVersion.Parameters.Clear()

            ' Area level: the version filter from the query string now applies, and the row's
            ' AreaID goes into the area slot.
            Case 3

                ' ProjectTree_ListArea takes every filter except AreaID, the ID this level
                ' supplies.
                cmdArea = New SqlClient.SqlCommand("ProjectTree_ListArea", Session("DBCon"))
                cmdArea.CommandType = CommandType.StoredProcedure

                prmAreaProjectID = New SqlClient.SqlParameter("@ProjectID", SqlDbType.Int)
                prmAreaProjectID.Value = Request.QueryString("ProjectID")
                cmdArea.Parameters.Add(prmAreaProjectID)

                prmAreaVersionID = New SqlClient.SqlParameter("@VersionID", SqlDbType.Int)
                prmAreaVersionID.Value = Request.QueryString("VersionID")
                cmdArea.Parameters.Add(prmAreaVersionID)

                prmAreaRequestTypeID = New SqlClient.SqlParameter("@RequestTypeID", SqlDbType.Int)
                prmAreaRequestTypeID.Value = Request.QueryString("RequestTypeID")
                cmdArea.Parameters.Add(prmAreaRequestTypeID)

                prmAreaStatusID = New SqlClient.SqlParameter("@StatusID", SqlDbType.Int)
                prmAreaStatusID.Value = Request.QueryString("StatusID")
                cmdArea.Parameters.Add(prmAreaStatusID)

                prmAreaUserID = New SqlClient.SqlParameter("@UserID", SqlDbType.Int)
                prmAreaUserID.Value = Session("aUserID")
                cmdArea.Parameters.Add(prmAreaUserID)

                adpArea = New SqlClient.SqlDataAdapter(cmdArea)
                dtsData = New DataSet()

                adpArea.Fill(dtsData, "Area")

                For I = 0 To dtsData.Tables("Area").Rows.Count - 1

                    ' Rows with a null AreaID are skipped, as in the version branch.
                    If dtsData.Tables("Area").Rows(I).Item("AreaID").ToString <> "" Then

                        ' Same caption encoding; besides the level number 3 and the area icon,
                        ' only the area slot differs from the incoming query string.
                        strResult = strResult & _
                         "LNode = Panel.Tree.AddChild(Panel.Tree.SelectedNode, " & Chr(34) & "<b class='caption'>&nbsp;" & JsString(Server.HtmlEncode(CStr(dtsData.Tables("Area").Rows(I).Item("Area").ToString))) & "</b>" & Chr(34) & ", true);" & vbCrLf & _
                         "LNode.NodeData = new Panel.NodeObj(3, " & _
                         JsNumber(Request.QueryString("ProjectID")) & ", " & _
                         JsNumber(Request.QueryString("VersionID")) & ", " & _
                         JsNumber(CStr(dtsData.Tables("Area").Rows(I).Item("AreaID").ToString)) & ", " & _
                         JsNumber(Request.QueryString("RequestTypeID")) & ", " & _
                         JsNumber(Request.QueryString("StatusID")) & ", " & _
                         JsNumber(Request.QueryString("RequestID")) & ");" & vbCrLf & _
                         "LNode.Icon = 'images/IconArea.gif';" & vbCrLf

                    End If

                Next I

                cmdArea.Parameters.Clear()

            ' Request-type level: the row's RequestTypeID fills the request-type slot and the
            ' remaining IDs come from the query string.
            Case 4

                ' Filtered by project, version, area and status, leaving out RequestTypeID.
                cmdType = New SqlClient.SqlCommand("ProjectTree_ListRequestType", Session("DBCon"))
                cmdType.CommandType = CommandType.StoredProcedure

                prmTypeProjectID = New SqlClient.SqlParameter("@ProjectID", SqlDbType.Int)
                prmTypeProjectID.Value = Request.QueryString("ProjectID")
                cmdType.Parameters.Add(prmTypeProjectID)

                prmTypeVersionID = New SqlClient.SqlParameter("@VersionID", SqlDbType.Int)
                prmTypeVersionID.Value = Request.QueryString("VersionID")
                cmdType.Parameters.Add(prmTypeVersionID)

                prmTypeAreaID = New SqlClient.SqlParameter("@AreaID", SqlDbType.Int)
                prmTypeAreaID.Value = Request.QueryString("AreaID")
                cmdType.Parameters.Add(prmTypeAreaID)

                prmTypeStatusID = New SqlClient.SqlParameter("@StatusID", SqlDbType.Int)
                prmTypeStatusID.Value = Request.QueryString("StatusID")
                cmdType.Parameters.Add(prmTypeStatusID)

                prmTypeUserID = New SqlClient.SqlParameter("@UserID", SqlDbType.Int)
                prmTypeUserID.Value = Session("aUserID")
                cmdType.Parameters.Add(prmTypeUserID)

                adpType = New SqlClient.SqlDataAdapter(cmdType)
                dtsData = New DataSet()

                ' The table name Type given here must match the one the loop reads.
                adpType.Fill(dtsData, "Type")

                For I = 0 To dtsData.Tables("Type").Rows.Count - 1

                    ' A null RequestTypeID skips the row.
                    If dtsData.Tables("Type").Rows(I).Item("RequestTypeID").ToString <> "" Then

                        strResult = strResult & _
                        "LNode = Panel.Tree.AddChild(Panel.Tree.SelectedNode, " & Chr(34) & "<b class='caption'>&nbsp;" & JsString(Server.HtmlEncode(CStr(dtsData.Tables("Type").Rows(I).Item("RequestType").ToString))) & "</b>" & Chr(34) & ", true);" & vbCrLf & _
                        "LNode.NodeData = new Panel.NodeObj(4, " & _
                        JsNumber(Request.QueryString("ProjectID")) & ", " & _
                        JsNumber(Request.QueryString("VersionID")) & ", " & _
                        JsNumber(Request.QueryString("AreaID")) & ", " & _
                        JsNumber(CStr(dtsData.Tables("Type").Rows(I).Item("RequestTypeID").ToString)) & ", " & _
                        JsNumber(Request.QueryString("StatusID")) & ", " & _
                        JsNumber(Request.QueryString("RequestID")) & ");" & vbCrLf & _
                        "LNode.Icon = 'images/IconType.gif';" & vbCrLf

                    End If

                Next I

                cmdType.Parameters.Clear()

            ' Status level: the list is filtered by the other four IDs and the row's StatusID
            ' fills the status slot.
            Case 5

                cmdStatus = New SqlClient.SqlCommand("ProjectTree_ListStatus", Session("DBCon"))
                cmdStatus.CommandType = CommandType.StoredProcedure

                prmStatusProjectID = New SqlClient.SqlParameter("@ProjectID", SqlDbType.Int)
                prmStatusProjectID.Value = Request.QueryString("ProjectID")
                cmdStatus.Parameters.Add(prmStatusProjectID)

                prmStatusVersionID = New SqlClient.SqlParameter("@VersionID", SqlDbType.Int)
                prmStatusVersionID.Value = Request.QueryString("VersionID")
                cmdStatus.Parameters.Add(prmStatusVersionID)

                prmStatusAreaID = New SqlClient.SqlParameter("@AreaID", SqlDbType.Int)
                prmStatusAreaID.Value = Request.QueryString("AreaID")
                cmdStatus.Parameters.Add(prmStatusAreaID)

                prmStatusRequestTypeID = New SqlClient.SqlParameter("@RequestTypeID", SqlDbType.Int)
                prmStatusRequestTypeID.Value = Request.QueryString("RequestTypeID")
                cmdStatus.Parameters.Add(prmStatusRequestTypeID)

                prmStatusUserID = New SqlClient.SqlParameter("@UserID", SqlDbType.Int)
                prmStatusUserID.Value = Session("aUserID")
                cmdStatus.Parameters.Add(prmStatusUserID)

                adpStatus = New SqlClient.SqlDataAdapter(cmdStatus)
                dtsData = New DataSet()

                adpStatus.Fill(dtsData, "Status")

                For I = 0 To dtsData.Tables("Status").Rows.Count - 1

                    ' A null StatusID skips the row.
                    If dtsData.Tables("Status").Rows(I).Item("StatusID").ToString <> "" Then

                        strResult = strResult & _
                        "LNode = Panel.Tree.AddChild(Panel.Tree.SelectedNode, " & Chr(34) & "<b class='caption'>&nbsp;" & JsString(Server.HtmlEncode(CStr(dtsData.Tables("Status").Rows(I).Item("Status").ToString))) & "</b>" & Chr(34) & ", true);" & vbCrLf & _
                        "LNode.NodeData = new Panel.NodeObj(5, " & _
                        JsNumber(Request.QueryString("ProjectID")) & ", " & _
                        JsNumber(Request.QueryString("VersionID")) & ", " & _
                        JsNumber(Request.QueryString("AreaID")) & ", " & _
                        JsNumber(Request.QueryString("RequestTypeID")) & ", " & _
                        JsNumber(CStr(dtsData.Tables("Status").Rows(I).Item("StatusID").ToString)) & ", " & _
                        JsNumber(Request.QueryString("RequestID")) & ");" & vbCrLf & _
                        "LNode.Icon = 'images/IconStatus.gif';" & vbCrLf

                    End If

                Next I

                cmdStatus.Parameters.Clear()

            ' Change-request level: unlike levels 2 to 5, every filter including StatusID is sent,
            ' AddChild gets false instead of true, and each node also gets a PageLink to
            ' GetChangeRequest.
            Case 6

                cmdRequest = New SqlClient.SqlCommand("ProjectTree_ListChangeRequest", Session("DBCon"))
                cmdRequest.CommandType = CommandType.StoredProcedure

                prmRequestProjectID = New SqlClient.SqlParameter("@ProjectID", SqlDbType.Int)
                prmRequestProjectID.Value = Request.QueryString("ProjectID")
                cmdRequest.Parameters.Add(prmRequestProjectID)

                prmRequestVersionID = New SqlClient.SqlParameter("@VersionID", SqlDbType.Int)
                prmRequestVersionID.Value = Request.QueryString("VersionID")
                cmdRequest.Parameters.Add(prmRequestVersionID)

                prmRequestAreaID = New SqlClient.SqlParameter("@AreaID", SqlDbType.Int)
                prmRequestAreaID.Value = Request.QueryString("AreaID")
                cmdRequest.Parameters.Add(prmRequestAreaID)

                prmRequestRequestTypeID = New SqlClient.SqlParameter("@RequestTypeID", SqlDbType.Int)
                prmRequestRequestTypeID.Value = Request.QueryString("RequestTypeID")
                cmdRequest.Parameters.Add(prmRequestRequestTypeID)

                prmRequestStatusID = New SqlClient.SqlParameter("@StatusID", SqlDbType.Int)
                prmRequestStatusID.Value = Request.QueryString("StatusID")
                cmdRequest.Parameters.Add(prmRequestStatusID)

                prmRequestUserID = New SqlClient.SqlParameter("@UserID", SqlDbType.Int)
                prmRequestUserID.Value = Session("aUserID")
                cmdRequest.Parameters.Add(prmRequestUserID)

                adpRequest = New SqlClient.SqlDataAdapter(cmdRequest)
                dtsData = New DataSet()

                ' The rows land in a table named ChangeRequest, the name the loop below reads.
                adpRequest.Fill(dtsData, "ChangeRequest")

                For I = 0 To dtsData.Tables("ChangeRequest").Rows.Count - 1

                    ' A null ChangeRequestID skips the row; the caption comes from the Title
                    ' column.
                    If dtsData.Tables("ChangeRequest").Rows(I).Item("ChangeRequestID").ToString <> "" Then

                        strSummary = dtsData.Tables("ChangeRequest").Rows(I).Item("Title").ToString

                        ' The row's ChangeRequestID fills the last NodeObj slot, which in the
                        ' other branches is copied from the RequestID query value.
                        strResult = strResult & _
                        "LNode = Panel.Tree.AddChild(Panel.Tree.SelectedNode, " & Chr(34) & "<b class='caption'>&nbsp;" & JsString(Server.HtmlEncode(CStr(dtsData.Tables("ChangeRequest").Rows(I).Item("Title").ToString))) & "</b>" & Chr(34) & ", false);" & vbCrLf & _
                        "LNode.NodeData = new Panel.NodeObj(6, " & _
                        JsNumber(Request.QueryString("ProjectID")) & ", " & _
                        JsNumber(Request.QueryString("VersionID")) & ", " & _
                        JsNumber(Request.QueryString("AreaID")) & ", " & _
                        JsNumber(Request.QueryString("RequestTypeID")) & ", " & _
                        JsNumber(Request.QueryString("StatusID")) & ", " & _
                        JsNumber(CStr(dtsData.Tables("ChangeRequest").Rows(I).Item("ChangeRequestID").ToString)) & ");" & vbCrLf & _
                        "LNode.Icon = 'images/IconRequest.gif';" & vbCrLf & _
                        "LNode.PageLink = 'javascript:GetChangeRequest()';" & vbCrLf

                    End If

                Next I

                cmdRequest.Parameters.Clear()

        End Select

        ' The expansion call is added only when at least one child node was emitted, so an empty
        ' result stays an empty string.
        If strResult <> "" Then
            strResult = strResult & "Panel.Tree.ExpandNode(Panel.Tree.SelectedNode);" & vbCrLf
        End If

        ' Runs last so the page's binding expressions read the complete script.
        Me.DataBind()

    End Sub

    ''' <summary>
    ''' Lets only an optional minus sign followed by digits through: 42 and -7 come back unchanged,
    ''' while 4a, 1.5, an empty string or Nothing become the script literal null.
    ''' </summary>
    Private Function JsNumber(ByVal aValue As String) As String
        If Not aValue Is Nothing AndAlso System.Text.RegularExpressions.Regex.IsMatch(aValue, "^-?[0-9]+$") Then
            Return aValue
        End If
        Return "null"
    End Function

    Private Function JsString(ByVal aValue As String) As String
        Dim sb As New System.Text.StringBuilder
        Dim c As Char
        If aValue Is Nothing Then Return ""
        For Each c In aValue
            Select Case c
                Case "\"c
                    sb.Append("\\")
                Case "'"c
                    sb.Append("\'")
                Case """"c
                    sb.Append("\""")
                ' Angle brackets and the ampersand become \x3C, \x3E and \x26, so no tag or entity
                ' text appears literally in the page while the script still reads the same
                ' characters.
                Case "<"c
                    sb.Append("\x3C")
                Case ">"c
                    sb.Append("\x3E")
                Case "&"c
                    sb.Append("\x26")
                Case Else
                    If AscW(c) < 32 Or AscW(c) = &H2028 Or AscW(c) = &H2029 Then
                        sb.Append("\u" & AscW(c).ToString("X4"))
                    Else
                        sb.Append(c)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function

End Class
