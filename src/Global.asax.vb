Imports System
Imports System.ComponentModel
Imports System.IO
Imports System.Web
Imports System.Web.SessionState
Imports System.Security.Cryptography
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' Application class: Session_Start gives each session its own opened SqlConnection under the key
''' "DBCon", which the pages pass to their SqlCommand objects, and Session_End closes it.
''' </summary>
Public Class [Global]
    Inherits System.Web.HttpApplication
    ''' <summary>
    ''' Eight-byte DES key and, below, eight-byte IV; InitKey sets both from one SHA-1 hash and
    ''' DescryptString reads them right after, so the two must be set together.
    ''' </summary>
    Private m_Key() As Byte
    ''' <summary>
    ''' Taken from bytes 8 to 15 of the same 20-byte hash; bytes 16 to 19 are not used.
    ''' </summary>
    Private m_IV() As Byte


#Region " Component Designer Generated Code "

    Public Sub New()
        MyBase.new()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.

    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

#End Region

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application is started
        Dim strProjectName As Object

        strProjectName = "requestXpress"
    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session is started
        Session("DBCon") = DBCon()

    End Sub

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires at the beginning of each request
    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires upon attempting to authenticate the use
    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when an error occurs
    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session ends
        CloseDBCon(Session("DBCon"))
    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application ends

    End Sub
    ''' <summary>
    ''' Builds the connection string from requestXpress.udl in the application root: lines up to the
    ''' first blank one are joined and everything after "Provider=SQLOLEDB.1;" is used, so
    ''' "...Provider=SQLOLEDB.1;Data Source=S;Initial Catalog=C" yields "Data Source=S;Initial
    ''' Catalog=C".
    ''' </summary>
    Function DBCon() As SqlConnection
        Dim strConnection As String
        Dim file As System.IO.File
        Dim Stream As StreamReader
        Dim strReader As String
        Dim intReader As Integer
        Dim strInput As String
        Dim objCon As SqlConnection

        strConnection = ""
        If System.IO.File.Exists(Server.MapPath("requestXpress.udl")) Then
            Dim fs As Stream = System.IO.File.Open(Server.MapPath("requestXpress.udl"), FileMode.Open, FileAccess.Read)
            Stream = New StreamReader(fs)
            strInput = ""
            strReader = Stream.ReadLine
            ' In VB a Nothing string equals "", so the loop stops at end of file and also at the
            ' first empty line; lines are joined with no separator.
            Do While strReader <> ""
                strInput = strInput & strReader
                strReader = Stream.ReadLine
            Loop
            Stream.Close()

            ' CompareMethod.Text makes the search case-insensitive; InStr returns the 1-based
            ' start of the marker, or 0.
            intReader = InStr(strInput, "Provider=SQLOLEDB.1;", CompareMethod.Text)

            If intReader <> 0 Then
                ' Adding the 20-character marker length to its 1-based start points Mid at the
                ' first character after the marker, and Mid takes the rest of the text.
                strConnection = Mid(strInput, intReader + Len("Provider=SQLOLEDB.1;"))
            End If
            ' Only the literal "Error", the value DescryptString returns on failure, skips
            ' opening.
            If strConnection <> "Error" Then
                objCon = New SqlConnection(strConnection)
                objCon.Open()
            Else
                objCon = Nothing
            End If
        Else
            objCon = Nothing
        End If

        Return objCon

    End Function
    Public Function CloseDBCon(ByVal m_DBCon As SqlConnection) As Boolean
        m_DBCon.Close()
    End Function
    ''' <summary>
    ''' Hashes the ASCII bytes of aKey with SHA-1 and splits the hash into m_Key and m_IV; an
    ''' exception, such as aKey being Nothing, returns False before either field is changed.
    ''' </summary>
    Function InitKey(ByVal aKey As String) As Boolean
        Dim _
           temp(),
           result() As Byte
        Dim _
           pos As Integer
        Try
            Dim myAsciiEncoder As New System.Text.ASCIIEncoding()
            temp = myAsciiEncoder.GetBytes(aKey)
            Dim mySHA1 As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider
            result = mySHA1.ComputeHash(temp)
            Dim _
               localKey(7),
               localIV(7) As Byte
            For pos = 0 To 7
                localKey(pos) = result(pos)
            Next
            m_Key = localKey
            For pos = 8 To 15
                localIV(pos - 8) = result(pos)
            Next
            m_IV = localIV
            Return True
        Catch
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Decrypts Base64 text with DES using the key and IV from InitKey(aKey); the plaintext holds a
    ''' five-digit decimal length followed by the payload, and only that many payload characters are
    ''' returned, or "Error" on failure.
    ''' </summary>
    Function DescryptString(ByVal aString As String, ByVal aKey As String)

        Dim _
           inputByteArray() As Byte
        Dim _
           mStream As System.IO.MemoryStream
        Dim _
           cStream As CryptoStream
        Dim strDecrypt As String

        If InitKey(aKey) = False Then
            strDecrypt = "Error"
            DescryptString = strDecrypt
            Exit Function
        End If

        Dim _
           DES As New DESCryptoServiceProvider()
        Dim _
           desDEcrypt As ICryptoTransform = DES.CreateDecryptor(m_Key, m_IV)
        mStream = New System.IO.MemoryStream()
        cStream = New CryptoStream(mStream, desDEcrypt, CryptoStreamMode.Write)

        Dim intvalue As Long

        inputByteArray = New Byte(aString.Length) {}

        Try
            inputByteArray = Convert.FromBase64CharArray(aString.ToCharArray(), 0, aString.Length)
        Catch
            strDecrypt = "Error"
        End Try
        intvalue = 0

        Try
            ' Each pass writes the whole decoded array and adds the memory stream's current length
            ' to intvalue; passes continue while intvalue is at most aString.Length.
            Do While aString.Length >= intvalue And inputByteArray.Length > 0
                cStream.Write(inputByteArray, 0, Int(inputByteArray.Length))
                intvalue = intvalue + mStream.Length
            Loop

            Dim _
               ascii As New System.Text.ASCIIEncoding()
            Dim _
               intByteLen As Integer
            Dim _
               strLength As String

            ' GetBuffer can be longer than the data written, so the read is limited to
            ' mStream.Length.
            strDecrypt = ascii.GetString(mStream.GetBuffer(), 0, Int(mStream.Length))

            strLength = strDecrypt.Substring(0, 5)
            intByteLen = Convert.ToInt32(strLength)
            ' For decrypted text "00003abcXYZ" the prefix "00003" gives 3 and the result is "abc";
            ' a short or non-numeric prefix throws and becomes "Error" below.
            strDecrypt = strDecrypt.Substring(5, intByteLen)
            intByteLen = Int(mStream.Length)
            DescryptString = strDecrypt
        Catch e As Exception
            strDecrypt = "Error"
            DescryptString = strDecrypt
        End Try

        Return DescryptString

    End Function
End Class
