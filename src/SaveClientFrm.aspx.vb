' Saves a client posted back from a form in three guarded stages, using the database connection
' kept in session state. A stored procedure first counts clients matching the posted name. Any
' match stops the save and only marks ActionType as Exist. Otherwise a second procedure reports
' who holds the lock on this client, and only an empty lock holder lets the client details, then
' each address record, then each contact record be written. Hidden fields carry the lock holder,
' the client ID and an EXECUTED flag back in the response.
Imports System.Data.SqlClient

Public Class SaveClientFrm
    Inherits ProjectTemplateFrm

    ''' <summary>
    ''' These hidden fields go back to the browser with the outcome of the save, and Page_Load sets
    ''' them only on postback.
    ''' </summary>
    Protected WithEvents RSPrimaryID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents RecordLockedBy As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents ClientName As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' ActionType is also read from the posted form as the save action, and on a duplicate name it
    ''' is overwritten with Exist for the response.
    ''' </summary>
    Protected WithEvents ActionType As System.Web.UI.HtmlControls.HtmlInputHidden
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
    ''' Does all its work on postback. Every command runs on the session's DBCon without opening it,
    ''' so that connection must already be open. Each command commits on its own, so an exception in
    ''' a later stage leaves earlier writes in place.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        If Me.Page.IsPostBack Then

            ' ClientID arrives as text and is handed to Int parameters, so it must be numeric
            ' text. It feeds the uniqueness check, the lock check, the detail save and
            ' RSPrimaryID.
            Dim ClientID As String = Request.Form("ClientID")
            Dim ActionStr As String = Request.Form("ActionType")

            'Check for unique clientname
            Dim CheckClientNameCmd As SqlCommand = New SqlCommand("Web_Client_CheckClientIsUnique", Session("DBCon"))
            CheckClientNameCmd.CommandType = CommandType.StoredProcedure

            Dim selectPageParam As SqlParameter = New SqlParameter("@ClientID", SqlDbType.Int)
            selectPageParam.Value = ClientID
            CheckClientNameCmd.Parameters.Add(selectPageParam)

            Dim selectAppNameParam As SqlParameter = New SqlParameter("@ClientName", SqlDbType.VarChar, 50)
            selectAppNameParam.Value = Request.Form("ClientName")
            CheckClientNameCmd.Parameters.Add(selectAppNameParam)

            Dim NumberOfMatch As SqlParameter = New SqlParameter("@NumberOfMatch", SqlDbType.Int)
            NumberOfMatch.Direction = ParameterDirection.Output
            CheckClientNameCmd.Parameters.Add(NumberOfMatch)
            CheckClientNameCmd.ExecuteNonQuery()

            ' A count above zero, for example 1, sets ActionType to Exist and skips the lock check
            ' and all writes. RSPrimaryID and Flag are still set at the end.
            If CheckClientNameCmd.Parameters.Item("@NumberOfMatch").Value > 0 Then
                Me.ActionType.Value = "Exist"
            Else

                'Check the lock at first
                Dim IsLockedCmd As SqlCommand = New SqlCommand("Web_CheckLock", Session("DBCon"))
                IsLockedCmd.CommandType = CommandType.StoredProcedure

                Dim selectIDNameParam As SqlParameter = New SqlParameter("@IDName", SqlDbType.VarChar, 128)
                selectIDNameParam.Value = "ClientFrm"
                IsLockedCmd.Parameters.Add(selectIDNameParam)

                Dim selectIDValueParam As SqlParameter = New SqlParameter("@IDValue", SqlDbType.Int)
                selectIDValueParam.Value = ClientID
                IsLockedCmd.Parameters.Add(selectIDValueParam)

                Dim RecordLockedByParam As SqlParameter = New SqlParameter("@RecordLockedBy", SqlDbType.VarChar, 30)
                RecordLockedByParam.Direction = ParameterDirection.Output
                IsLockedCmd.Parameters.Add(RecordLockedByParam)
                IsLockedCmd.ExecuteNonQuery()

                ' Saving happens only when the lock holder is empty. When a name comes back,
                ' nothing is written and that name is copied to RecordLockedBy below.
                If IsLockedCmd.Parameters.Item("@RecordLockedBy").Value = "" Then
                    Dim SaveClientCmd As SqlCommand = New SqlCommand("Web_Client_ProcessClientDetail", Session("DBCon"))
                    SaveClientCmd.CommandType = CommandType.StoredProcedure

                    Dim selectClientIDParam As SqlParameter = New SqlParameter("@ClientID", SqlDbType.Int)
                    selectClientIDParam.Value = ClientID
                    SaveClientCmd.Parameters.Add(selectClientIDParam)

                    Dim selectClientNameParam As SqlParameter = New SqlParameter("@ClientName", SqlDbType.VarChar, 50)
                    selectClientNameParam.Value = Request.Form("ClientName")
                    SaveClientCmd.Parameters.Add(selectClientNameParam)

                    Dim selectPhoneNoParam As SqlParameter = New SqlParameter("@PhoneNo", SqlDbType.VarChar, 20)
                    selectPhoneNoParam.Value = Request.Form("PhoneNumber")
                    SaveClientCmd.Parameters.Add(selectPhoneNoParam)

                    Dim selectFaxNoParam As SqlParameter = New SqlParameter("@FaxNo", SqlDbType.VarChar, 20)
                    selectFaxNoParam.Value = Request.Form("FaxNumber")
                    SaveClientCmd.Parameters.Add(selectFaxNoParam)

                    Dim selectEmailParam As SqlParameter = New SqlParameter("@EmailAddress", SqlDbType.VarChar, 300)
                    selectEmailParam.Value = Request.Form("EmailAddress")
                    SaveClientCmd.Parameters.Add(selectEmailParam)

                    Dim selectWebAddressParam As SqlParameter = New SqlParameter("@WebAddress", SqlDbType.VarChar, 300)
                    selectWebAddressParam.Value = Request.Form("WebAddress")
                    SaveClientCmd.Parameters.Add(selectWebAddressParam)

                    ' MailingAddress and BillingAddress are sent as Int parameters, so the form
                    ' must post numeric values for them.
                    Dim selectMailAddParam As SqlParameter = New SqlParameter("@MailingAddress", SqlDbType.Int)
                    selectMailAddParam.Value = Request.Form("MailingAddress")
                    SaveClientCmd.Parameters.Add(selectMailAddParam)

                    Dim selectBillingAddressParam As SqlParameter = New SqlParameter("@BillingAddress", SqlDbType.Int)
                    selectBillingAddressParam.Value = Request.Form("BillingAddress")
                    SaveClientCmd.Parameters.Add(selectBillingAddressParam)

                    Dim selectActionParam As SqlParameter = New SqlParameter("@Action", SqlDbType.VarChar, 20)
                    ' ActionStr is the posted ActionType value, passed unchanged to the detail
                    ' procedure as @Action.
                    selectActionParam.Value = ActionStr
                    SaveClientCmd.Parameters.Add(selectActionParam)

                    SaveClientCmd.ExecuteNonQuery()
                    ' Clearing here leaves this command with no parameters after its single run.
                    SaveClientCmd.Parameters.Clear()

                    Dim SaveClientAddressCmd As SqlCommand = New SqlCommand("Web_Client_ProcessClientAddress", Session("DBCon"))
                    SaveClientAddressCmd.CommandType = CommandType.StoredProcedure

                    ' ClientAddressRS packs address records separated by :: with fields separated
                    ' by |. An empty string skips the address stage, but contacts are still
                    ' processed.
                    Dim ClientAddressRS As String = Request.Form("ClientAddressRS")
                    If ClientAddressRS <> "" Then
                        Dim ClientAddressRecord As String() = Split(ClientAddressRS, "::")
                        Dim ClientAddress As String()
                        Dim i As Integer
                        For i = 0 To UBound(ClientAddressRecord)
                            ' Each record needs at least nine fields, indexes 0 to 8, or the index
                            ' access throws. For example,
                            ' 0|5|Office|Line1|Town|ST|1234|Land|Insert gives address ID 0, client
                            ' 5 and action Insert.
                            ClientAddress = Split(ClientAddressRecord(i), "|")

                            ' Field 8 is the row's action, and rows marked None are skipped
                            ' without a database call.
                            If ClientAddress(8) <> "None" Then
                                Dim selectAction As SqlParameter = New SqlParameter("@ClientAddressID", SqlDbType.Int)
                                selectAction.Value = ClientAddress(0)
                                SaveClientAddressCmd.Parameters.Add(selectAction)

                                Dim selectClientID As SqlParameter = New SqlParameter("@ClientID", SqlDbType.Int)
                                ' The address takes its client ID from field 1 of the record
                                ' rather than from the posted ClientID.
                                selectClientID.Value = ClientAddress(1)
                                SaveClientAddressCmd.Parameters.Add(selectClientID)

                                Dim selectClientName As SqlParameter = New SqlParameter("@AddressName", SqlDbType.VarChar, 50)
                                selectClientName.Value = ClientAddress(2)
                                SaveClientAddressCmd.Parameters.Add(selectClientName)

                                Dim selectContactID As SqlParameter = New SqlParameter("@Address", SqlDbType.VarChar, 500)
                                selectContactID.Value = ClientAddress(3)
                                SaveClientAddressCmd.Parameters.Add(selectContactID)

                                Dim selectContact As SqlParameter = New SqlParameter("@Suburb", SqlDbType.VarChar, 50)
                                selectContact.Value = ClientAddress(4)
                                SaveClientAddressCmd.Parameters.Add(selectContact)

                                Dim selectPosition As SqlParameter = New SqlParameter("@State", SqlDbType.VarChar, 50)
                                selectPosition.Value = ClientAddress(5)
                                SaveClientAddressCmd.Parameters.Add(selectPosition)

                                Dim selectAddress As SqlParameter = New SqlParameter("@PostCode", SqlDbType.VarChar, 10)
                                selectAddress.Value = ClientAddress(6)
                                SaveClientAddressCmd.Parameters.Add(selectAddress)

                                Dim selectPhoneNo As SqlParameter = New SqlParameter("@Country", SqlDbType.VarChar, 50)
                                selectPhoneNo.Value = ClientAddress(7)
                                SaveClientAddressCmd.Parameters.Add(selectPhoneNo)

                                Dim selectFaxNo As SqlParameter = New SqlParameter("@Action", SqlDbType.VarChar, 20)
                                selectFaxNo.Value = ClientAddress(8)
                                SaveClientAddressCmd.Parameters.Add(selectFaxNo)

                                SaveClientAddressCmd.ExecuteNonQuery()
                                ' Clearing after each execution means the next record's call on
                                ' this reused command carries only its own nine parameters instead
                                ' of duplicates.
                                SaveClientAddressCmd.Parameters.Clear()
                            End If
                        Next i
                    End If

                    Dim SaveClientContactCmd As SqlCommand = New SqlCommand("Web_Client_ProcessClientContact", Session("DBCon"))
                    SaveClientContactCmd.CommandType = CommandType.StoredProcedure

                    ' Contact records use the same :: and | layout with thirteen fields, indexes 0
                    ' to 12. Field 2 is never sent.
                    Dim ClientContactRS As String = Request.Form("ClientContactRS")
                    If ClientContactRS <> "" Then
                        Dim ClientContactRecord As String() = Split(ClientContactRS, "::")
                        Dim ClientContact As String()
                        Dim i As Integer
                        For i = 0 To UBound(ClientContactRecord)
                            ClientContact = Split(ClientContactRecord(i), "|")
                            ' Field 12 is the contact's action, and rows marked None are skipped.
                            If ClientContact(12) <> "None" Then
                                Dim selectContactID As SqlParameter = New SqlParameter("@ClientContactID", SqlDbType.Int)
                                ' Int turns the numeric text into a number and drops any fraction,
                                ' so 7 stays 7 and 7.9 becomes 7. Non-numeric text, including an
                                ' empty field, throws.
                                selectContactID.Value = Int(ClientContact(0))
                                SaveClientContactCmd.Parameters.Add(selectContactID)

                                Dim selectClientID As SqlParameter = New SqlParameter("@ClientID", SqlDbType.Int)
                                selectClientID.Value = Int(ClientContact(1))
                                SaveClientContactCmd.Parameters.Add(selectClientID)

                                Dim selectTitle As SqlParameter = New SqlParameter("@Title", SqlDbType.Char, 5)
                                selectTitle.Value = ClientContact(3)
                                SaveClientContactCmd.Parameters.Add(selectTitle)

                                Dim selectFirstName As SqlParameter = New SqlParameter("@FirstName", SqlDbType.VarChar, 30)
                                selectFirstName.Value = ClientContact(4)
                                SaveClientContactCmd.Parameters.Add(selectFirstName)

                                Dim selectLastName As SqlParameter = New SqlParameter("@LastName", SqlDbType.VarChar, 30)
                                selectLastName.Value = ClientContact(5)
                                SaveClientContactCmd.Parameters.Add(selectLastName)

                                Dim selectPosition As SqlParameter = New SqlParameter("@Position", SqlDbType.Int)
                                ' Position and Address are also Int parameters, so fields 6 and 7
                                ' must hold numeric text.
                                selectPosition.Value = Int(ClientContact(6))
                                SaveClientContactCmd.Parameters.Add(selectPosition)

                                Dim selectAddress As SqlParameter = New SqlParameter("@Address", SqlDbType.Int)
                                selectAddress.Value = Int(ClientContact(7))
                                SaveClientContactCmd.Parameters.Add(selectAddress)

                                Dim selectPhoneNo As SqlParameter = New SqlParameter("@PhoneNo", SqlDbType.VarChar, 20)
                                selectPhoneNo.Value = ClientContact(8)
                                SaveClientContactCmd.Parameters.Add(selectPhoneNo)

                                Dim selectFaxNo As SqlParameter = New SqlParameter("@FaxNo", SqlDbType.VarChar, 20)
                                selectFaxNo.Value = ClientContact(9)
                                SaveClientContactCmd.Parameters.Add(selectFaxNo)

                                Dim selectMobileNo As SqlParameter = New SqlParameter("@MobileNo", SqlDbType.VarChar, 20)
                                selectMobileNo.Value = ClientContact(10)
                                SaveClientContactCmd.Parameters.Add(selectMobileNo)

                                Dim selectEmailAddress As SqlParameter = New SqlParameter("@EmailAddress", SqlDbType.VarChar, 50)
                                selectEmailAddress.Value = ClientContact(11)
                                SaveClientContactCmd.Parameters.Add(selectEmailAddress)

                                Dim selectAction As SqlParameter = New SqlParameter("@Action", SqlDbType.VarChar, 20)
                                selectAction.Value = ClientContact(12)
                                SaveClientContactCmd.Parameters.Add(selectAction)

                                SaveClientContactCmd.ExecuteNonQuery()
                                SaveClientContactCmd.Parameters.Clear()
                            End If

                        Next i
                    End If
                End If

                ' This runs whether or not the save happened, so RecordLockedBy carries the empty
                ' result after a save and the holder's name when the record is locked.
                Me.RecordLockedBy.Value = IsLockedCmd.Parameters.Item("@RecordLockedBy").Value
                IsLockedCmd.Parameters.Clear()
            End If
            CheckClientNameCmd.Parameters.Clear()

            ' Reached on every postback that gets this far, including the Exist case, so the
            ' response carries the posted client ID and the EXECUTED flag. An exception earlier
            ' ends the request before these are set.
            Me.RSPrimaryID.Value = ClientID
            Me.Flag.Value = "EXECUTED"
        End If
    End Sub
End Class
