Imports MySql.Data.MySqlClient
Imports POSMySQL

Namespace POSInventoryPOROModule

    ''' <summary>
    ''' Identifies a document by its id together with its shop. The docdetail reads and writes below
    ''' always filter on both values.
    ''' </summary>
    Public Class Document_Data
        Public DocumentID As Integer
        Public DocumentShopID As Integer
    End Class

    Public Class ListMaterialGroup_Data
        Public MaterialGroupID As Integer
        Public MaterialGroupName As String
    End Class

    Public Class ListMaterialDept_Data
        Public MaterialDeptID As Integer
        Public MaterialDeptName As String
    End Class

    Public Class ListMaterialDetail_Data
        Public MaterialID As Integer
    End Class

    Public Class Material_Data
        Public MaterialID As Integer
        Public MaterialCode As String
        Public MaterialName As String
        ''' <summary>
        ''' Holds the UnitID of the material's existing docdetail row, or -1 when the document has
        ''' no row for it.
        ''' </summary>
        Public AddUnitLargeID As Integer
    End Class

    Public Class MaterialUnitForDocDetail_Data
        Public UnitLargeID As Integer
        Public UnitLargeName As String
        Public UnitLargeRatio As Decimal
        Public UnitSmallRatio As Decimal
        Public DefaultPrice As Decimal
        Public IsDefault As Boolean
    End Class

    ''' <summary>
    ''' One line of the selection. It pairs the material with the unit it is shown in and the amount
    ''' that MaterialWithDocDetail_UpdateMaterialWithDocDetailToDatabase later writes back.
    ''' </summary>
    Public Class MaterialWithDocDetail_Data
        Public MaterialData As New Material_Data
        Public UnitData As New MaterialUnitForDocDetail_Data
        Public Amount As Decimal
    End Class

    Public Class POSInventoryPOROModule

        Private objDB As CDBUtil
        Private objCnn As MySqlConnection

        ''' <summary>
        ''' Only the helper and connection are kept. Every query and write of this instance runs on
        ''' that one connection.
        ''' </summary>
        Public Sub New(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer, ByVal inventoryID As Integer, ByVal langID As Integer)
            Me.objDB = objDB
            Me.objCnn = objCnn
        End Sub

        Public Function LoadDocumentDetail(ByVal documentID As Integer, ByVal shopID As Integer, ByVal lockDocument As Boolean, ByRef loadDocumentID As Integer, ByRef loadDocumentShopID As Integer, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
            ' The document must match both id and shop; the same id under another shop is not
            ' found.
            Dim dt As DataTable = objDB.List("SELECT DocumentID, ShopID FROM document WHERE DocumentID=@DocumentID AND ShopID=@ShopID", objCnn,
                New MySqlParameter("@DocumentID", documentID), New MySqlParameter("@ShopID", shopID))
            If dt.Rows.Count = 0 Then
                ' On failure the ByRef outputs keep whatever the caller passed in.
                resultText = "Document not found"
                Return False
            End If
            ' On success only the two keys are copied out, and resultText is left untouched.
            loadDocumentID = dt.Rows(0)("DocumentID")
            loadDocumentShopID = dt.Rows(0)("ShopID")
            Return True
        End Function

        ''' <summary>
        ''' Hands each row of a query to addRow; False with errMsg when the query fails.
        ''' </summary>
        Private Function ListRows(ByVal sql As String, ByVal addRow As Action(Of DataRow), ByRef errMsg As String, ByVal ParamArray params() As MySqlParameter) As Boolean
            Try
                ' An exception can come from the query itself or from addRow, for example when it
                ' converts a DBNull. If addRow fails, the rows it added before the failure stay in
                ' the caller's list. errMsg is written only on failure.
                For Each row As DataRow In objDB.List(sql, objCnn, params).Rows
                    addRow(row)
                Next
                Return True
            Catch ex As Exception
                errMsg = ex.Message
                Return False
            End Try
        End Function

        Public Function Material_ListMaterialGroup(ByVal docData As Document_Data, ByVal list As List(Of ListMaterialGroup_Data), ByRef errMsg As String) As Boolean
            ' An empty filter lists every group; the prefinish variant below passes " WHERE
            ' IsPrefinish=1" instead.
            Return ListMaterialGroup("", list, errMsg)
        End Function

        Public Function Material_ListPrefinishMaterialGroup(ByVal docData As Document_Data, ByVal list As List(Of ListMaterialGroup_Data), ByRef errMsg As String) As Boolean
            Return ListMaterialGroup(" WHERE IsPrefinish=1", list, errMsg)
        End Function

        Private Function ListMaterialGroup(ByVal where As String, ByVal list As List(Of ListMaterialGroup_Data), ByRef errMsg As String) As Boolean
            ' The where fragment is concatenated into the SQL text, so it needs its own leading
            ' space. Both callers pass constant strings.
            Return ListRows("SELECT MaterialGroupID, MaterialGroupName FROM materialgroup" & where & " ORDER BY MaterialGroupID",
                Sub(row) list.Add(New ListMaterialGroup_Data With {.MaterialGroupID = row("MaterialGroupID"), .MaterialGroupName = row("MaterialGroupName")}), errMsg)
        End Function

        Public Function Material_ListMaterialDept(ByVal groupID As Integer, ByVal docData As Document_Data, ByVal list As List(Of ListMaterialDept_Data), ByRef errMsg As String) As Boolean
            Return ListMaterialDept(groupID, "", list, errMsg)
        End Function

        Public Function Material_ListPrefinishMaterialDept(ByVal groupID As Integer, ByVal docData As Document_Data, ByVal list As List(Of ListMaterialDept_Data), ByRef errMsg As String) As Boolean
            ' This fragment is appended after the group condition. Asking for a group that is not
            ' prefinish therefore yields no departments at all.
            Return ListMaterialDept(groupID, " AND g.IsPrefinish=1", list, errMsg)
        End Function

        Private Function ListMaterialDept(ByVal groupID As Integer, ByVal where As String, ByVal list As List(Of ListMaterialDept_Data), ByRef errMsg As String) As Boolean
            Return ListRows("SELECT d.MaterialDeptID, d.MaterialDeptName FROM materialdept d INNER JOIN materialgroup g ON g.MaterialGroupID=d.MaterialGroupID" &
                " WHERE d.MaterialGroupID=@MaterialGroupID" & where & " ORDER BY d.MaterialDeptID",
                Sub(row) list.Add(New ListMaterialDept_Data With {.MaterialDeptID = row("MaterialDeptID"), .MaterialDeptName = row("MaterialDeptName")}),
                errMsg, New MySqlParameter("@MaterialGroupID", groupID))
        End Function

        Public Function Material_ListMaterial(ByVal groupID As Integer, ByVal deptID As Integer, ByVal docData As Document_Data, ByVal list As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
            ' Both ids must agree: a department that belongs to a different group than groupID
            ' returns no materials.
            Return ListRows("SELECT m.MaterialID FROM materials m INNER JOIN materialdept d ON d.MaterialDeptID=m.MaterialDeptID" &
                " WHERE d.MaterialGroupID=@MaterialGroupID AND m.MaterialDeptID=@MaterialDeptID ORDER BY m.MaterialID",
                Sub(row) list.Add(New ListMaterialDetail_Data With {.MaterialID = row("MaterialID")}),
                resultText, New MySqlParameter("@MaterialGroupID", groupID), New MySqlParameter("@MaterialDeptID", deptID))
        End Function

        ''' <summary>
        ''' For each id of the comma list, in its order: the material with its unit and amount in the document (else the default unit and 0).
        ''' </summary>
        Public Function MaterialWithDocDetail_ListSelectMaterialDetail(ByVal materialIDs As String, ByVal docData As Document_Data, ByVal list As List(Of MaterialWithDocDetail_Data), ByRef resultText As String) As Boolean
            ' An empty list or "-1" means nothing was selected: the method returns True without
            ' querying and leaves the list untouched.
            If materialIDs = "" Or materialIDs = "-1" Then
                Return True
            End If
            ' FIND_IN_SET compares whole text items between commas. The id list must therefore
            ' contain no spaces: "1, 3" would miss material 3, because its item is " 3". ORDER BY
            ' the item's position returns rows in list order, so "3,1" gives material 3, then
            ' material 1. Ids with no material are simply absent. The unit join picks the
            ' document's unit when a detail row exists. A material that matches no unit leaves
            ' UnitLargeID NULL, the assignment below throws, and ListRows returns False. A
            ' material with several matching units yields one row per unit.
            Return ListRows("SELECT m.MaterialID, m.MaterialCode, m.MaterialName, IFNULL(d.UnitID, -1) AS AddUnitLargeID, IFNULL(d.ProductAmount, 0) AS Amount," &
                " u.UnitLargeID, u.UnitLargeName FROM materials m" &
                " LEFT JOIN docdetail d ON d.ProductID=m.MaterialID AND d.DocumentID=@DocumentID AND d.ShopID=@ShopID" &
                " LEFT JOIN materialunit u ON u.MaterialID=m.MaterialID AND (u.UnitLargeID=d.UnitID OR (d.UnitID IS NULL AND u.IsDefault=1))" &
                " WHERE FIND_IN_SET(m.MaterialID, @MaterialIDs) ORDER BY FIND_IN_SET(m.MaterialID, @MaterialIDs)",
                Sub(row)
                    Dim item As New MaterialWithDocDetail_Data
                    item.MaterialData.MaterialID = row("MaterialID")
                    item.MaterialData.MaterialCode = row("MaterialCode")
                    item.MaterialData.MaterialName = row("MaterialName")
                    ' This can be -1 while UnitData below holds the default unit. The save method
                    ' writes UnitData.UnitLargeID, not this field.
                    item.MaterialData.AddUnitLargeID = row("AddUnitLargeID")
                    item.UnitData.UnitLargeID = row("UnitLargeID")
                    item.UnitData.UnitLargeName = row("UnitLargeName")
                    item.Amount = row("Amount")
                    list.Add(item)
                End Sub,
                resultText, New MySqlParameter("@DocumentID", docData.DocumentID), New MySqlParameter("@ShopID", docData.DocumentShopID), New MySqlParameter("@MaterialIDs", materialIDs))
        End Function

        ''' <summary>
        ''' Changes only the object in memory; nothing reaches the database until
        ''' MaterialWithDocDetail_UpdateMaterialWithDocDetailToDatabase runs.
        ''' </summary>
        Public Sub MaterialWithDocDetail_UpdateMaterialWithDocDetailForTransferRequest(ByVal item As MaterialWithDocDetail_Data, ByVal amount As Decimal)
            item.Amount = amount
        End Sub

        ''' <summary>
        ''' Writes the amounts of the list into the document: adds or changes its rows, removes the rows set to 0.
        ''' </summary>
        Public Function MaterialWithDocDetail_UpdateMaterialWithDocDetailToDatabase(ByVal list As List(Of MaterialWithDocDetail_Data), ByVal docData As Document_Data, ByVal approveDocument As Boolean, ByRef resultText As String) As Boolean
            Try
                For Each item As MaterialWithDocDetail_Data In list
                    ' ON DUPLICATE KEY UPDATE only replaces a row when a unique or primary key of
                    ' docdetail collides. In that case it changes only ProductAmount, and the row
                    ' keeps the unit it was first stored with.
                    Dim sql As String = "INSERT INTO docdetail (DocumentID, ShopID, ProductID, UnitID, ProductAmount) VALUES (@DocumentID, @ShopID, @ProductID, @UnitID, @Amount)" &
                        " ON DUPLICATE KEY UPDATE ProductAmount=@Amount"
                    ' Only an amount of exactly 0 deletes the row; negative amounts are upserted
                    ' like any other value.
                    If item.Amount = 0 Then
                        sql = "DELETE FROM docdetail WHERE DocumentID=@DocumentID AND ShopID=@ShopID AND ProductID=@ProductID"
                    End If
                    ' Each item runs as its own statement and the loop opens no transaction. The
                    ' first failing statement stops the loop and its message is returned in
                    ' resultText.
                    objDB.sqlExecute(sql, objCnn, New MySqlParameter("@DocumentID", docData.DocumentID), New MySqlParameter("@ShopID", docData.DocumentShopID),
                        New MySqlParameter("@ProductID", item.MaterialData.MaterialID), New MySqlParameter("@UnitID", item.UnitData.UnitLargeID), New MySqlParameter("@Amount", item.Amount))
                Next
                Return True
            Catch ex As Exception
                resultText = ex.Message
                Return False
            End Try
        End Function

        Public Function GetMaterialUnitNameForAddUpdateDocDetail(ByVal docData As Document_Data, ByVal action As Integer, ByVal materialID As Integer, ByVal isTransfer As Boolean, ByVal shopID As Integer) As List(Of MaterialUnitForDocDetail_Data)
            Dim result As New List(Of MaterialUnitForDocDetail_Data)
            ' Lists every unit of the material ordered by UnitLargeID, with its ratios, default
            ' price and default flag. The list is empty when the material has no unit. Only
            ' materialID filters the query.
            For Each row As DataRow In objDB.List("SELECT UnitLargeID, UnitLargeName, UnitLargeRatio, UnitSmallRatio, DefaultPrice, IsDefault FROM materialunit" &
                    " WHERE MaterialID=@MaterialID ORDER BY UnitLargeID", objCnn, New MySqlParameter("@MaterialID", materialID)).Rows
                result.Add(New MaterialUnitForDocDetail_Data With {.UnitLargeID = row("UnitLargeID"), .UnitLargeName = row("UnitLargeName"), .UnitLargeRatio = row("UnitLargeRatio"),
                    .UnitSmallRatio = row("UnitSmallRatio"), .DefaultPrice = row("DefaultPrice"), .IsDefault = row("IsDefault")})
            Next
            Return result
        End Function

    End Class

End Namespace
