Imports System.Data.SqlClient

''' <summary>
''' Connection builds a SqlConnection from a fixed connection string naming the server, catalog and
''' SQL login; the object stays local to that method.
''' </summary>
Public Class SystemDatasource
    Inherits System.Web.UI.Page

    Sub Connection()
        Dim aDBCon As New SqlConnection("Password=<password>;" & _
                                            "User ID=sa;" & _
                                            "Initial Catalog=requestXpress;" & _
                                            "Data Source=dbserver.example")
    End Sub


End Class
