Imports System.Net
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' These tests share one database and rewrite its rows, which is why the assembly attribute above
''' turns off parallel test runs.
''' </summary>
Public Class OpenWindowTests

    <Fact>
    Public Sub OpensAtHqWithGroupsDepartmentsAndMaterials()
        ' Opens document 2 at HQ. The first group and first department come preselected. M001 has
        ' no detail row, so its box is empty, while M002 shows its stored 2.0000. The two quantity
        ' spans differ in spacing (two spaces before style, then one), and the patterns match that
        ' markup exactly.
        Dim html = Window.Open(1, 2, 2).Html
        Assert.Matches("<option selected=""selected"" value=""1"">Raw materials</option>\s*<option value=""2"">Prefinish</option>", html)
        Assert.Matches("<option selected=""selected"" value=""1"">Meat</option>\s*<option value=""2"">Vegetables</option>", html)
        Assert.Matches("<td>M001</a></td><td>Pork</td><td[^>]*><span  style=""color:blue;"">10\.0000 kg</span>.*?id=""txt_0""[^>]*value="""">.*?<td>kg</td>", html)
        Assert.Matches("<td>M002</a></td><td>Chicken</td><td[^>]*><span style=""color:blue;"">5\.0000 kg</span>.*?id=""txt_1""[^>]*value=""2\.0000"">.*?<td>kg</td>", html)
    End Sub

    <Fact>
    Public Sub ChoosingGroupOrDepartmentReloadsTheTable()
        ' Choosing group 2 reloads the departments, ending with Sauces, and replaces the table
        ' with prefinish materials only.
        Dim html = Window.Open(1, 2, 2).PostBack("ddlMaterialGroup", "ddlMaterialGroup", "2")
        Assert.Matches("<option selected=""selected"" value=""3"">Sauces</option>\s*</select>", html)
        Assert.Matches("<td>P001</a></td><td>Curry paste</td><td[^>]*><span  style=""color:blue;"">3\.0000 pack</span>", html)
        Assert.DoesNotContain("Pork", html)

        html = Window.Open(1, 2, 2).PostBack("ddlMaterialDept", "ddlMaterialDept", "2")
        Assert.Contains("<td>M003</a></td><td>Cabbage</td>", html)
        Assert.DoesNotContain("Pork", html)

        ' A code and name holding markup characters must come out HTML-encoded. The Finally block
        ' restores the row so that later tests see M003 and Cabbage again.
        Window.Sql("UPDATE materials SET MaterialCode='M<3>', MaterialName='Salt & Pepper' WHERE MaterialID=3")
        Try
            html = Window.Open(1, 2, 2).PostBack("ddlMaterialDept", "ddlMaterialDept", "2")
            Assert.Contains("<td>M&lt;3&gt;</a></td><td>Salt &amp; Pepper</td>", html)
        Finally
            Window.Sql("UPDATE materials SET MaterialCode='M003', MaterialName='Cabbage' WHERE MaterialID=3")
        End Try
    End Sub

    <Fact>
    Public Sub PrefinishDocumentListsOnlyPrefinishGroups()
        ' Document type 12 restricts the group list to the single prefinish group.
        Dim html = Window.Open(1, 2, 12).Html
        Assert.Matches("<select name=""ddlMaterialGroup""[^>]*>\s*<option selected=""selected"" value=""2"">Prefinish</option>\s*</select>", html)
        Assert.Contains(">Sauces</option>", html)
        Assert.Contains("<td>Curry paste</td>", html)
    End Sub

    <Fact>
    Public Sub ShowsTheTextsOfTheLanguage()
        ' The same labels must follow LangID: English texts for 1, the language-2 texts for 2.
        Dim html = Window.Open(1, 2, 2, langID:=1).Html
        Assert.Contains("<span id=""lb1"">Material group</span>", html)
        Assert.Contains(">Code</th>", html)
        Assert.Contains(">Close window</button>", html)
        html = Window.Open(1, 2, 2, langID:=2).Html
        Assert.Contains("<span id=""lb1"">กลุ่มวัตถุดิบ</span>", html)
        Assert.Contains(">รหัส</th>", html)
        Assert.Contains(">ปิดหน้าต่าง</button>", html)
    End Sub

    <Fact>
    Public Sub CloseButtonSendsTheOpenerBackWithTheDocumentTypes()
        ' HtmlDecode turns &amp; inside the onclick back into &, so the pattern can match the
        ' opener's plain query string.
        Dim html = WebUtility.HtmlDecode(Window.Open(1, 2, 2).Html)
        Assert.Matches("id=""btnClosewindow""[^>]*onclick=""javascript:window\.parent\.opener\.document\.location\.href='AddReduceStock_New\.aspx\?Action=2&[^']*" &
            "&documentTypeID=2&RequestDocumentTypeID=4&TranferDocumentTypeID=5&InvenID=1&DocumentID=2&DocumentShopID=1';window\.close\(\);""", html)
    End Sub

    <Fact>
    Public Sub PageListPostsBackAndShowsTheTableAgain()
        Dim documentID = Window.NewDocument()
        Dim page = Window.Open(1, documentID, 1)
        ' The row is inserted after the page was loaded. The value 7 can only appear if the
        ' ddlDisplay postback re-reads the database.
        Window.Sql("INSERT INTO docdetail (DocumentID, ShopID, ProductID, UnitID, ProductAmount) VALUES (" & documentID & ", 1, 1, 2, 7)")
        Assert.Matches("id=""txt_0""[^>]*value=""7\.0000""", page.PostBack("", "ddlDisplay", "1"))
    End Sub

    <Fact>
    Public Sub GroupWithoutDepartmentShowsAnEmptyTableAndSavesNothing()
        ' Group 9 gets no department, so the department list falls back to the "-- Select --"
        ' option with value -1. The table stays empty, and saving writes no docdetail row.
        Window.Sql("INSERT INTO materialgroup VALUES (9, 'Empty group', 0)")
        Try
            Dim documentID = Window.NewDocument()
            Dim page = Window.Open(1, documentID, 1)
            Dim html = page.PostBack("ddlMaterialGroup", "ddlMaterialGroup", "9")
            Assert.Matches("<option selected=""selected"" value=""-1"">-- Select --</option>", html)
            Assert.Contains("<tbody></tbody>", html)
            Assert.Contains("<tbody></tbody>", page.PostBack("btnDoload"))
            Assert.Equal(0L, Window.Sql("SELECT COUNT(*) FROM docdetail WHERE DocumentID=" & documentID))
        Finally
            Window.Sql("DELETE FROM materialgroup WHERE MaterialGroupID=9")
        End Try
    End Sub

End Class
