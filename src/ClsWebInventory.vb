Imports System.Net.NetworkInformation
Imports MySql.Data.MySqlClient
Imports POSMySQL
Imports POSMySQL.POSControl

Namespace ClsWebInventory

    Public Class Shops

        ''' <summary>
        ''' Appends every shop, ordered by ShopID, to the caller's shopData list. The list is not
        ''' cleared first, so calling it twice on the same list duplicates the shops. errMsg is
        ''' never set here: a failing query surfaces as an exception from CDBUtil.List.
        ''' </summary>
        Public Shared Sub InventoryDefault(ByVal objDB As CDBUtil, ByVal cnn As MySqlConnection, ByVal staffRoleID As Integer, ByVal shopData As List(Of Shop_Data), ByRef errMsg As String)
            For Each row As DataRow In objDB.List("SELECT ShopID, ShopName FROM shops ORDER BY ShopID", cnn).Rows
                shopData.Add(New Shop_Data With {.ShopID = row("ShopID"), .ShopName = row("ShopName")})
            Next
        End Sub

        ''' <summary>
        ''' Returns one entry for each ipconnection row of the shop, in the order the database
        ''' returns them. The list is empty when the shop has no row. Each entry holds a server and
        ''' database name, the pair that CDBUtil.EstablishConnection(server, databaseName) takes.
        ''' </summary>
        Public Shared Function GetIPConnection(ByVal objDB As CDBUtil, ByVal cnn As MySqlConnection, ByVal shopID As Integer, ByRef errMsg As String) As List(Of IPConnection_Data)
            Dim result As New List(Of IPConnection_Data)
            For Each row As DataRow In objDB.List("SELECT IPConnection, DatabaseName FROM ipconnection WHERE ShopID=@ShopID", cnn, New MySqlParameter("@ShopID", shopID)).Rows
                result.Add(New IPConnection_Data With {.IPConnection = row("IPConnection"), .DatabaseName = row("DatabaseName")})
            Next
            Return result
        End Function

        Public Shared Function PingHost(ByVal host As String) As Boolean
            Try
                ' Waits at most 2000 ms for the reply. Any status other than Success gives False,
                ' such as a timeout or an unreachable host.
                Return New Ping().Send(host, 2000).Status = IPStatus.Success
            Catch ex As Exception
                Return False
            End Try
        End Function

    End Class

    Public Class Documents

        Public Shared Function CheckRequestOnlineMode(ByVal objDB As CDBUtil, ByVal cnn As MySqlConnection, ByVal propertyID As Integer) As Integer
            Dim dt As DataTable = objDB.List("SELECT PropertyValue FROM programproperty WHERE PropertyID=@PropertyID", cnn, New MySqlParameter("@PropertyID", propertyID))
            ' With no row for the property the method answers 0, the same as a stored 0.
            If dt.Rows.Count = 0 Then
                Return 0
            End If
            ' The stored value goes through VB's implicit conversion to Integer, so a non-numeric
            ' PropertyValue throws here.
            Return dt.Rows(0)("PropertyValue")
        End Function

        ''' <summary>
        ''' The stock of a material at a shop up to endDate, in its smallest unit (columns productid, qty).
        ''' </summary>
        Public Shared Function CreateDummyCurrentStockByMaterial(ByVal objDB As CDBUtil, ByVal cnn As MySqlConnection, ByVal startDate As DateTime, ByVal endDate As DateTime, ByVal shopID As Integer, ByVal materialID As Integer) As DataTable
            ' Each detail row is converted by UnitSmallRatio / UnitLargeRatio and signed by the
            ' document type's MovementInStock. For example, 2 of a unit with large ratio 1 and
            ' small ratio 1000, in a type whose MovementInStock is -1, adds -2000. Only documents
            ' with DocumentStatus 2, dated on or before endDate, count. With no matching rows the
            ' table is empty rather than holding a 0 row.
            Return objDB.List("SELECT d.ProductID AS productid, SUM(d.ProductAmount * u.UnitSmallRatio / u.UnitLargeRatio * t.MovementInStock) AS qty" &
                " FROM docdetail d INNER JOIN document h ON h.DocumentID=d.DocumentID AND h.ShopID=d.ShopID" &
                " INNER JOIN documenttype t ON t.DocumentTypeID=h.DocumentTypeID INNER JOIN materialunit u ON u.UnitLargeID=d.UnitID" &
                " WHERE h.DocumentStatus=2 AND h.ShopID=@ShopID AND d.ProductID=@MaterialID AND h.DocumentDate<=@EndDate GROUP BY d.ProductID",
                cnn, New MySqlParameter("@ShopID", shopID), New MySqlParameter("@MaterialID", materialID), New MySqlParameter("@EndDate", endDate))
        End Function

    End Class

End Namespace
