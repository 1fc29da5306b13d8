Imports Xunit

Public Class SaveTests

    ''' <summary>
    ''' ExecuteScalar gives Nothing when no row matches, which the tests use through Assert.Null to
    ''' check that a row is absent.
    ''' </summary>
    Private Shared Function Amount(ByVal documentID As Integer, ByVal materialID As Integer) As Object
        Return Window.Sql("SELECT ProductAmount FROM docdetail WHERE DocumentID=" & documentID & " AND ProductID=" & materialID)
    End Function

    <Fact>
    Public Sub SaveAddsChangesAndRemovesRowsAndStoresTheStock()
        ' The document starts with product 2 in unit 3 at amount 2. Saving 1.5 and 0 inserts
        ' product 1 in unit 2 and deletes product 2. ExtraText1 of the new row keeps the stock
        ' text shown on the page.
        Dim documentID = Window.NewDocument("2, 3, 2")
        Dim page = Window.Open(1, documentID, 1)
        Assert.Matches("id=""txt_0""[^>]*value=""1\.5000""", page.PostBack("btnDoload", "txt_0", "1.5", "txt_1", "0"))
        Assert.Equal(1.5D, CDec(Amount(documentID, 1)))
        Assert.Equal(2, CInt(Window.Sql("SELECT UnitID FROM docdetail WHERE DocumentID=" & documentID & " AND ProductID=1")))
        Assert.Null(Amount(documentID, 2))
        Assert.Contains("10.0000 kg", Window.Sql("SELECT ExtraText1 FROM docdetail WHERE DocumentID=" & documentID & " AND ProductID=1").ToString)

        ' A second save on the same row changes its amount instead of adding a row.
        page.PostBack("btnDoload", "txt_0", "3")
        Assert.Equal(3D, CDec(Amount(documentID, 1)))
    End Sub

    <Fact>
    Public Sub ReducingStockBelowZeroIsRefusedOnlyForStockOutDocuments()
        Dim documentID = Window.NewDocument()
        ' Pork shows 10.0000 kg in stock, so taking 20 with type 2 is refused with an alert and
        ' nothing is stored. Type 1 stores the same 20.
        Dim html = Window.Open(1, documentID, 2).PostBack("btnDoload", "txt_0", "20")
        Assert.Null(Amount(documentID, 1))
        Assert.Contains("alert('! สต๊อกสินค้าไม่เพียงพอ", html)

        Window.Open(1, documentID, 1).PostBack("btnDoload", "txt_0", "20")
        Assert.Equal(20D, CDec(Amount(documentID, 1)))

        ' With requestFormID TransferRequest, the stock check is skipped and the box echoes the
        ' amount with two decimals.
        html = Window.Open(1, documentID, 2, "TransferRequest").PostBack("btnDoload", "txt_1", "20")
        Assert.Equal(20D, CDec(Amount(documentID, 2)))
        Assert.Matches("id=""txt_1""[^>]*value=""20\.00""", html)
    End Sub

    <Fact>
    Public Sub OneRowIsWrittenWhenItsAmountChanges()
        Dim documentID = Window.NewDocument()
        ' The page's script sends one box's change as Action=1 with id and Qty. The next request
        ' does the same by hand and must write only product 2, with amount 4.
        Assert.Contains("'&Action=1&id=' + t.id + '&Qty='", Window.Open(1, documentID, 1).Html)
        Window.Open(1, documentID, 1, extra:="&Action=1&id=txt_1&Qty=4&mGroup=1&mDept=1")
        Assert.Equal(4D, CDec(Amount(documentID, 2)))
    End Sub

    <Fact>
    Public Sub EmptyOrNonNumericAmountsAreSkipped()
        Dim documentID = Window.NewDocument("2, 3, 2")
        ' "abc" and an empty box are skipped: product 1 is never inserted, and product 2 keeps its
        ' 2.
        Window.Open(1, documentID, 1).PostBack("btnDoload", "txt_0", "abc", "txt_1", "")
        Assert.Null(Amount(documentID, 1))
        Assert.Equal(2D, CDec(Amount(documentID, 2)))
    End Sub

End Class
