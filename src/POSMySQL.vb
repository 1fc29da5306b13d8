Imports System.Configuration
Imports MySql.Data.MySqlClient

Namespace POSMySQL

    Public Class CDBUtil

        Public Function EstablishConnection() As MySqlConnection
            ' The server and database come from the DBServer and DBName appSettings keys.
            Return EstablishConnection(ConfigurationManager.AppSettings("DBServer"), ConfigurationManager.AppSettings("DBName"))
        End Function

        ''' <summary>
        ''' Only server and database vary per call; user and password always come from appSettings.
        ''' The connection is returned already open and belongs to the caller, who must close it.
        ''' Open throws when the server cannot be reached.
        ''' </summary>
        Public Function EstablishConnection(ByVal server As String, ByVal databaseName As String) As MySqlConnection
            Dim builder As New MySqlConnectionStringBuilder
            builder.Server = server
            builder.Database = databaseName
            builder.UserID = ConfigurationManager.AppSettings("DBUser")
            builder.Password = ConfigurationManager.AppSettings("DBPassword")
            Dim cnn As New MySqlConnection(builder.ConnectionString)
            cnn.Open()
            Return cnn
        End Function

        Public Function List(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal ParamArray params() As MySqlParameter) As DataTable
            ' Parameters are bound by name, so each name used in the SQL text needs a matching
            ' entry in params.
            Dim cmd As New MySqlCommand(sql, cnn)
            cmd.Parameters.AddRange(params)
            Dim dt As New DataTable
            Dim adapter As New MySqlDataAdapter(cmd)
            ' Fill runs the query and loads every row into a new table. A DataAdapter opens a
            ' closed connection for the call and closes it again afterwards.
            adapter.Fill(dt)
            Return dt
        End Function

        ''' <summary>
        ''' Unlike List, ExecuteNonQuery needs an already open connection. The affected-row count is
        ''' discarded.
        ''' </summary>
        Public Sub sqlExecute(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal ParamArray params() As MySqlParameter)
            Dim cmd As New MySqlCommand(sql, cnn)
            cmd.Parameters.AddRange(params)
            cmd.ExecuteNonQuery()
        End Sub

    End Class

    Public Class FormatClass
        Public NumberFormat As String
        Public DateFormat As String
    End Class

    Public Class UtilityFunction

        ''' <summary>
        ''' The number format is fixed. Language 2 gets a day-first date format; every other langID
        ''' gets month first.
        ''' </summary>
        Public Sub FormatParam(ByVal formatObject As FormatClass, ByVal langID As Integer, ByVal cnn As MySqlConnection)
            formatObject.NumberFormat = "#,##0.00"
            If langID = 2 Then
                formatObject.DateFormat = "dd/MM/yyyy"
            Else
                formatObject.DateFormat = "MM/dd/yyyy"
            End If
        End Sub

    End Class

    Namespace POSControl

        Public Class Shop_Data
            Public ShopID As Integer
            Public ShopName As String
        End Class

        ''' <summary>
        ''' Holds a server and database name as read from the ipconnection table.
        ''' </summary>
        Public Class IPConnection_Data
            Public IPConnection As String
            Public DatabaseName As String
        End Class

    End Namespace

End Namespace
