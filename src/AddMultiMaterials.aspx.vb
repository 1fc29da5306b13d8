Imports System.Data
Imports System.Globalization
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports POSMySQL
Imports POSMySQL.POSControl
Imports POSInventoryPOROModule
Imports ClsWebInventory
Imports pRoMiSeLanguage
Imports System.Text
Imports System.Web
Imports System.Web.UI

Partial Public Class Inventory_AddMultiMaterials
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Values sent in the Action query parameter. LoadOldDocument (1) makes Page_Load apply a
    ''' single posted quantity. LoadNewDocument (2) is written into the URLs that send the opener
    ''' back to the document form.
    ''' </summary>
    Public Enum ActionForm
        LoadOldDocument = 1
        LoadNewDocument = 2
    End Enum

    '' Object of connection to Database of Web Inventory 
    Dim objDB As New CDBUtil
    ''' <summary>
    ''' Local database connection. Page_Load opens it and Page_Unload closes it; each request gets a
    ''' new page instance and so a new connection.
    ''' </summary>
    Dim objCnn As New MySqlConnection
    Dim xUtilsFunc As New UtilityFunction
    Dim formatObject As New FormatClass
    ''' <summary>
    ''' Document shared by every list, update and stock call. Page fields do not survive between
    ''' requests, so each handler calls LoadNewDocument to fill it before using it.
    ''' </summary>
    Dim docData As Document_Data
    ''' <summary>
    ''' Inventory module bound to either the local or the HQ connection. When the HQ connection
    ''' cannot be made it is never created, which is why Page_Load and the dropdown handlers stop
    ''' early when checkConHQ is False.
    ''' </summary>
    Dim objInv As POSInventoryPOROModule.POSInventoryPOROModule
    ''' <summary>
    ''' Fixed en-US culture for formatting amounts and stock. The rendered values and the hidden
    ''' copies use '.' as the decimal mark whatever the server culture is.
    ''' </summary>
    Dim InvC As CultureInfo
    Dim ListLangData As New List(Of Language_Data)
    ''' <summary>
    ''' Starts at 1, may be replaced by InventoryID, and is then always overwritten from InvenID in
    ''' Page_Load.
    ''' </summary>
    Dim InvId As Integer = 1
    Dim langID As Integer = 2
    Dim staffID As Integer = 2
    Dim staffRoleID As Integer = 2
    Dim documentID As Integer = 0
    Dim documentShopID As Integer = 0
    ''' <summary>
    ''' Name of the calling page. It is the page name in every return URL, and the value
    ''' "AddReduceStock_New" changes both the number format and the stock check in
    ''' SaveMultiMaterial.
    ''' </summary>
    Dim requestFormID As String = "0"
    Dim documentTypeID As Integer = 0
    Dim RequestDocumentTypeID As Integer = 0
    Dim TranferDocumentTypeID As Integer = 3
    ''' <summary>
    ''' 0 when InvenID is 1; 1 for any other value. 1 makes Page_Load connect to the HQ database.
    ''' </summary>
    Dim headHQOrBranch As Integer = 0
    ''' <summary>
    ''' Shared query-string tail for the return and link URLs, built once in Page_Load after all IDs
    ''' are parsed.
    ''' </summary>
    Dim pms_url As String = ""

    ' HQ Online mode
    Dim objDBHQ As New CDBUtil
    ''' <summary>
    ''' Created up front so Page_Unload can call Close even in local mode, where it is never opened;
    ''' Close on an unopened ADO.NET connection does nothing.
    ''' </summary>
    Dim objCnnHQ As New MySqlConnection
    Dim IPServer As String = ""
    Dim DBName As String = ""
    ''' <summary>
    ''' True by default so local mode continues. Set to False when the HQ host cannot be used, which
    ''' stops Page_Load and both dropdown handlers before they touch objInv.
    ''' </summary>
    Dim checkConHQ As Boolean = True
    Dim msgSave As String = "", msgApprove As String = "", msgCancel As String = "", msgDelete As String = ""
    ''' <summary>
    ''' Text shown when HQ cannot be reached. SetLanguage fills it, and it runs before the HQ check
    ''' so the text is ready.
    ''' </summary>
    Dim msgCheckHQ As String = ""

    ''' <summary>
    ''' Four decimals for AddReduceStock_New, otherwise two. Used for amounts, stock and the hidden
    ''' copies that SaveMultiMaterial compares against. With "###0.00", 3.456 is shown as "3.46".
    ''' </summary>
    Dim materialFormat As String = ""
    ''' <summary>
    ''' Page_Load parses the query string, picks the local or the HQ database, and builds objInv on
    ''' that connection. On the first request it does one of two things: it applies one posted
    ''' quantity (Action=1), or it fills the group and dept lists and renders the table. Later
    ''' postbacks that carry a numeric ddlDisplay render the table again. Control events run after
    ''' Page_Load, so a ShowReport call from a handler replaces the table written here.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objCnn = objDB.EstablishConnection
        Dim shopData As List(Of Shop_Data)
        Dim errMsg As String = ""
        ' These three values go through CInt whenever they are present, so they must be numeric
        ' when supplied.
        If Request.QueryString("LangID") IsNot Nothing Then
            langID = CInt(Request.QueryString("LangID"))
        End If
        If Request.QueryString("StaffID") IsNot Nothing Then
            staffID = CInt(Request.QueryString("StaffID"))
        End If
        If Request.QueryString("StaffRoleID") IsNot Nothing Then
            staffRoleID = CInt(Request.QueryString("StaffRoleID"))
        End If
        If IsNumeric(Request.QueryString("InventoryID")) Then
            InvId = CInt(Request.QueryString("InventoryID"))
        End If

        shopData = New List(Of Shop_Data)
        Shops.InventoryDefault(objDB, objCnn, staffRoleID, shopData, errMsg)
        ' InvenID 1 keeps work on the local database; any other value routes it to HQ.
        If Request.QueryString("InvenID") = 1 Then  ''Head Quarter
            headHQOrBranch = 0
        Else
            headHQOrBranch = 1
        End If
        ' This replaces any InventoryID read above, so InvenID is the inventory handed to the
        ' module and to getCurrentStock.
        InvId = CInt(Request.QueryString("InvenID"))
        requestFormID = Request.QueryString("requestFormID")
        If IsNumeric(Request.QueryString("documentTypeID")) Then
            documentTypeID = CInt(Request.QueryString("documentTypeID"))
        End If
        If IsNumeric(Request.QueryString("RequestDocumentTypeID")) Then
            RequestDocumentTypeID = CInt(Request.QueryString("RequestDocumentTypeID"))
        End If
        If IsNumeric(Request.QueryString("TranferDocumentTypeID")) Then
            TranferDocumentTypeID = CInt(Request.QueryString("TranferDocumentTypeID"))
        End If
        If IsNumeric(Request.QueryString("DocumentShopID")) Then
            documentShopID = CInt(Request.QueryString("DocumentShopID"))
        End If
        If IsNumeric(Request.QueryString("DocumentID")) Then
            documentID = CInt(Request.QueryString("DocumentID"))
        End If
        requestFormID = Request.QueryString("requestFormID")
        ' Example: requestFormID "X" and langID 2 give
        ' "&requestFormID=X&LangID=2&StaffID=…&InvenID=…". DocumentID and DocumentShopID are added
        ' separately where a URL needs them.
        pms_url = "&requestFormID=" & HttpUtility.UrlEncode(requestFormID) & "&LangID=" & langID & "&StaffID=" & staffID & "&StaffRoleID=" & staffRoleID & "&headHQOrBranch=" & headHQOrBranch & "&documentTypeID=" & documentTypeID & "&RequestDocumentTypeID=" & RequestDocumentTypeID & "&TranferDocumentTypeID=" & TranferDocumentTypeID & "&InvenID=" & HttpUtility.UrlEncode(Request.QueryString("InvenID"))
        docData = New POSInventoryPOROModule.Document_Data

        Dim closewindowURL As String = ""
        ' Example result: "X.aspx?Action=2&requestFormID=X&…&DocumentID=5&DocumentShopID=1".
        ' Action=2 makes the opener reload the document after this window closes.
        closewindowURL = HttpUtility.UrlEncode(requestFormID) & ".aspx?Action=" & ActionForm.LoadNewDocument & pms_url & "&DocumentID=" & HttpUtility.UrlEncode(Request.QueryString("DocumentID")) & "&DocumentShopID=" & HttpUtility.UrlEncode(Request.QueryString("DocumentShopID"))
        ' Redirects the opener of the parent window to the return URL, then closes this window.
        ' JavaScriptStringEncode keeps quotes in the URL from ending the single-quoted literal.
        ' The close button uses this script, and so does the automatic close when HQ cannot be
        ' reached.
        Dim closewindowScript As String = "window.parent.opener.document.location.href='" & HttpUtility.JavaScriptStringEncode(closewindowURL) & "';window.close();"
        btnClosewindow.Attributes("onclick") = "javascript:" & closewindowScript

        If requestFormID = "AddReduceStock_New" Then
            materialFormat = "###0.0000"
        Else
            materialFormat = "###0.00"
        End If

        ' Runs before the HQ check so msgCheckHQ already holds its text if the connection fails.
        SetLanguage()
        xUtilsFunc.FormatParam(formatObject, langID, objCnn)
        InvC = New CultureInfo("en-US")

        If headHQOrBranch = 1 Then
            Dim listIP As New List(Of IPConnection_Data)
            Dim checkOnline As Integer
            checkOnline = 0
            ' GetIPConnection supplies the host and database for online mode. When
            ' CheckRequestOnlineMode returns 1, the first entry of listIP is used, so the list
            ' must then have at least one item; any other result falls back to the DBName and
            ' DBServer appSettings.
            listIP = Shops.GetIPConnection(objDB, objCnn, 1, errMsg) ''Get IPConnection
            checkOnline = Documents.CheckRequestOnlineMode(objDB, objCnn, 17) ''Get Request Server Online mode
            If checkOnline = 1 Then
                DBName = listIP(0).DatabaseName
                IPServer = listIP(0).IPConnection
            Else
                DBName = System.Configuration.ConfigurationSettings.AppSettings("DBName")
                IPServer = System.Configuration.ConfigurationSettings.AppSettings("DBServer")
            End If
            ' Both values must be non-empty. Here the message is shown and the form hidden, but no
            ' close script is registered, unlike the ping and exception paths.
            If DBName <> "" And IPServer <> "" Then
                Try
                    ' Pinging first avoids trying to open a connection to a host that does not
                    ' answer. A failed ping or any exception hides the form, shows msgCheckHQ and
                    ' registers the script that redirects the opener and closes the window.
                    If Shops.PingHost(IPServer) Then
                        objCnnHQ = objDBHQ.EstablishConnection(IPServer, DBName)
                        objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDBHQ, objCnnHQ, staffID, InvId, langID)
                        checkConHQ = True
                    Else
                        condition.Visible = False
                        checkConHQ = False
                        msgResponse.Text = msgCheckHQ
                        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", closewindowScript, True)
                    End If
                Catch ex As Exception
                    condition.Visible = False
                    checkConHQ = False
                    msgResponse.Text = msgCheckHQ
                    Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", closewindowScript, True)
                End Try
            Else
                condition.Visible = False
                checkConHQ = False
                msgResponse.Text = msgCheckHQ
            End If
        Else
            objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, staffID, InvId, langID)
        End If
        ' Without an HQ connection objInv does not exist, and every later step needs it.
        If checkConHQ = False Then
            Exit Sub
        End If
        Dim result As String = ""
        If Page.IsPostBack = False Then
            ' Fills docData before any material list is built, because every objInv list call
            ' filters by this document.
            LoadNewDocument(documentShopID, documentID, errMsg)
            If Request.QueryString("Action") IsNot Nothing Then
                ' Action=1 applies one quantity from the id, Qty, mDept and mGroup parameters. The
                ' text after the first underscore in id is the row index; for example "txt_3"
                ' targets the fourth material of that group and dept list. No table is rendered on
                ' this path.
                If CDbl(Request.QueryString("Action")) = ActionForm.LoadOldDocument Then
                    Dim materialID As String = ""
                    Dim amount As String = ""
                    Dim docMaterialIndex As Integer = 0
                    Dim materialIndex As Integer = 0
                    Dim stockDelta As Integer = 0
                    Dim materialAmount As Decimal = 0
                    Dim getMaterialID() As String
                    Dim materialDept As Integer = 0
                    Dim materialGroup As Integer = 0

                    materialID = Request.Params("id")
                    amount = Request.Params("Qty")
                    materialDept = CInt(Request.Params("mDept"))
                    getMaterialID = materialID.Split("_"c)
                    materialIndex = CInt(getMaterialID(1))
                    materialGroup = CInt(Request.Params("mGroup"))
                    ' An empty Qty clears the amount to 0. A non-numeric Qty also leaves 0,
                    ' because materialAmount starts at 0.
                    If amount = "" Then
                        materialAmount = 0
                    Else
                        If IsNumeric(amount) Then
                            materialAmount = CDec(amount)
                        End If
                    End If
                    Dim strResult As New List(Of MaterialWithDocDetail_Data)
                    Dim groupOfMaterialID As String = ""
                    ' Builds the comma-separated IDs of the group and dept, then rewrites the row
                    ' at materialIndex in that list.
                    groupOfMaterialID = GroupOfMaterialListForMultiAddMaterials(materialGroup, materialDept, errMsg)
                    UpdateMaterialWithDocDetailForTransferRequest(groupOfMaterialID, materialIndex, materialAmount, errMsg)
                End If
            Else
                Dim objResult As New List(Of MaterialWithDocDetail_Data)
                Dim resultText As String = ""
                ' First plain load fills the group list, then the depts of the selected group (the
                ' first item), then renders the table for that pair.
                LoadMaterialGroup(docData)
                LoadMaterialDept(docData, ddlMaterialGroup.SelectedValue)
                resultText = GroupOfMaterialListForMultiAddMaterials(ddlMaterialGroup.SelectedValue, ddlMaterialDept.SelectedValue, errMsg)
                objResult = ListSelectMaterialDetail(resultText, errMsg)
                ShowReport(objResult, docData)
            End If

        End If
        ' ddlDisplay exists in the form only after ShowReport has rendered its select. Changing
        ' the page submits the form, and this re-lists the current group and dept so ShowReport
        ' can show the chosen page.
        If Not Request.Form("ddlDisplay") Is Nothing Then
            If IsNumeric(Request.Form("ddlDisplay")) Then
                LoadNewDocument(documentShopID, documentID, errMsg)
                Dim objResult As New List(Of MaterialWithDocDetail_Data)
                Dim resultText As String = ""
                resultText = GroupOfMaterialListForMultiAddMaterials(ddlMaterialGroup.SelectedValue, ddlMaterialDept.SelectedValue, errMsg)
                objResult = ListSelectMaterialDetail(resultText, errMsg)
                ShowReport(objResult, docData)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads captions from Resources\Language02.xml through ListLangInfo and picks them by position
    ''' in each returned list. Any exception, for example a list shorter than the index read, ends
    ''' the method at that point, so the captions and msgCheckHQ after it keep their previous
    ''' values.
    ''' </summary>
    Public Sub SetLanguage()
        Try
            Dim xmlfileName As String = "Language02.xml"
            Dim langDirectory As String = Request.PhysicalApplicationPath
            langDirectory &= "\Resources\"
            langDirectory &= xmlfileName

            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10009, 1, -1, langID, langDirectory)
            btnClosewindow.InnerText = ListLangData(2).Lang
            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10009, 2, -1, langID, langDirectory)
            lb1.Text = ListLangData(0).Lang
            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10009, 3, -1, langID, langDirectory)
            lh1.Text = ListLangData(0).Lang
            lh2.Text = ListLangData(1).Lang
            lh3.Text = ListLangData(2).Lang
            lh4.Text = ListLangData(3).Lang
            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10005, 5, -1, langID, langDirectory)
            msgCheckHQ = ListLangData(4).Lang
            ' With langID 2, the save button and stock header get fixed text written here; for
            ' other languages the stock header is "Stock" and the button keeps its markup text.
            If langID = 2 Then
                btnDoload.InnerText = "บันทึกวัตถุดิบ"
            End If
            If langID = 2 Then
                lh5.Text = "สต๊อก"
            Else
                lh5.Text = "Stock"
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Shows the report.
    ''' </summary>
    ''' <param name="objData">The obj data.</param>
    ''' <param name="docData">The doc data.</param>
    ''' <remarks></remarks>
    Public Sub ShowReport(ByVal objData As List(Of MaterialWithDocDetail_Data), ByVal docData As Document_Data)
        ' Writes the whole table as an HTML string into responseText. Row j carries inputs txt_j,
        ' hdf_m_j and hdf_mid_j, plus hdf_st_j from getCurrentStock. SaveMultiMaterial reads these
        ' back by the same index, so row order must match the list it relists.
        Dim templateText As String
        Dim displayIndex As Integer
        Dim pageIndex As Integer = 0
        Dim pageSize As Integer
        Dim linkPage As String = ""
        Dim totalPage As Integer = 0
        Dim totalRecord As Integer = 0
        'Paging
        Dim startRecord As Integer = 0
        Dim endRecord As Integer = 0

        templateText = ""
        ' The page number comes from the posted ddlDisplay, falls back to the query string, and
        ' defaults to 1 when the field was not posted.
        If Request.Form("ddlDisplay") Is Nothing Then
            displayIndex = 1
        Else
            If IsNumeric(Request.Form("ddlDisplay")) Then
                displayIndex = CInt(Request.Form("ddlDisplay"))
            ElseIf IsNumeric(Request.QueryString("ddlDisplay")) Then
                displayIndex = CInt(Request.QueryString("ddlDisplay"))
            End If
        End If

        ' With 5000 rows per page most lists fit on one page. Example: 12001 records give
        ' totalPage 3; page 3 starts at index 10000 and ends at 12000.
        pageSize = 5000
        totalRecord = 0
        totalPage = 0
        startRecord = 0
        endRecord = 0
        linkPage = requestFormID & ".aspx?selMaterial=1&ModeEdit=1&Action=" & ActionForm.LoadNewDocument & pms_url

        Dim htmlText As New StringBuilder
        Dim viewDate As String = ""
        Dim trClass As Integer = 0

        htmlText.Append("<table class=" & Chr(34) & "adminlist" & Chr(34) & " cellspacing" & Chr(34) & "1" & Chr(34) & ">")
        htmlText.Append("<thead>")
        htmlText.Append("<tr style=" & Chr(34) & "height:30px;" & Chr(34) & ">")
        htmlText.Append("<th style=" & Chr(34) & "width:5%;" & Chr(34) & ">#</th>")
        htmlText.Append("<th nowrap=" & Chr(34) & "nowrap" & Chr(34) & " style=" & Chr(34) & "width:10%;" & Chr(34) & ">" & lh1.Text & "</th>")
        htmlText.Append(" <th nowrap=" & Chr(34) & "nowrap" & Chr(34) & ">" & lh2.Text & "</th>")
        htmlText.Append(" <th nowrap=" & Chr(34) & "nowrap" & Chr(34) & " style=" & Chr(34) & "width:10%;" & Chr(34) & ">" & lh5.Text & "</th>")
        htmlText.Append("<th nowrap=" & Chr(34) & "nowrap" & Chr(34) & " style=" & Chr(34) & "width:10%;" & Chr(34) & ">" & lh3.Text & "</th>")
        htmlText.Append("<th nowrap=" & Chr(34) & "nowrap" & Chr(34) & " style=" & Chr(34) & "width:10%;" & Chr(34) & ">" & lh4.Text & "</th>")
        htmlText.Append("</tr>")
        htmlText.Append("</thead>")
        htmlText.Append("<tbody>")
        If objData.Count > 0 Then
            totalRecord = objData.Count
            ' Stores the count of all records, not just the current page, because
            ' SaveMultiMaterial loops over every index up to it. It is only assigned when the list
            ' has rows.
            hdfTotalrecord.Value = objData.Count
            totalPage = CInt(Math.Ceiling(totalRecord / pageSize))
            'select page
            If displayIndex > totalPage Then
                displayIndex = totalPage
                pageIndex = (totalPage - 1) * pageSize
            Else
                pageIndex = (displayIndex - 1) * pageSize
            End If
            If displayIndex = totalPage Then
                endRecord = totalRecord - 1
            Else
                endRecord = pageIndex + (pageSize - 1)
            End If

            For j As Integer = pageIndex To endRecord
                ' Rows alternate classes row1 and row0, starting with row1.
                If trClass = 0 Then
                    htmlText.Append("<tr class=" & Chr(34) & "row1" & Chr(34) & " >")
                    trClass = 1
                Else
                    htmlText.Append("<tr class=" & Chr(34) & "row0" & Chr(34) & " >")
                    trClass = 0
                End If
                ' The number shown is the position in the whole list, not within the page.
                htmlText.Append("<td style=" & Chr(34) & "text-align:center;" & Chr(34) & ">" & j + 1 & ".</td>")
                htmlText.Append("<td>" & HttpUtility.HtmlEncode(objData(j).MaterialData.MaterialCode) & "</a></td>")
                htmlText.Append("<td>" & HttpUtility.HtmlEncode(objData(j).MaterialData.MaterialName) & "</td>")
                ' The stock cell also emits hidden hdf_st_j holding the stock in the row's unit,
                ' which SaveMultiMaterial compares entered amounts against.
                htmlText.Append("<td style=" & Chr(34) & "text-align:center;" & Chr(34) & ">" & getCurrentStock(docData, objData(j).MaterialData.MaterialID, objData(j).MaterialData.AddUnitLargeID, InvId, j) & "</td>")

                ' Only a nonzero amount fills the visible box, but hdf_m_j always holds the
                ' formatted amount. For example, a zero amount in two-decimal format stores
                ' "0.00"; typing 5 then differs from it, so the row is saved.
                If objData(j).Amount <> 0 Then
                    htmlText.Append("<td style=" & Chr(34) & "text-align:center;" & Chr(34) & "><input class=" & Chr(34) & "txtMV" & Chr(34) & " name=" & Chr(34) & "txt_" & j & Chr(34) & " type=" & Chr(34) & "text" & Chr(34) & " id=" & Chr(34) & "txt_" & j & Chr(34) & " style=" & Chr(34) & "width:100%;" & Chr(34) & " value=" & Chr(34) & objData(j).Amount.ToString(materialFormat, InvC) & Chr(34) & "><input name=" & Chr(34) & "hdf_m_" & j & Chr(34) & " type=" & Chr(34) & "hidden" & Chr(34) & " id=" & Chr(34) & "hdf_m_" & j & Chr(34) & " value=" & Chr(34) & objData(j).Amount.ToString(materialFormat, InvC) & Chr(34) & "> <input name=" & Chr(34) & "hdf_mid_" & j & Chr(34) & " type=" & Chr(34) & "hidden" & Chr(34) & " id=" & Chr(34) & "hdf_mid_" & j & Chr(34) & " value=" & Chr(34) & objData(j).MaterialData.MaterialID & Chr(34) & "></td>")
                Else
                    htmlText.Append("<td style=" & Chr(34) & "text-align:center;" & Chr(34) & "><input class=" & Chr(34) & "txtMV" & Chr(34) & " name=" & Chr(34) & "txt_" & j & Chr(34) & " type=" & Chr(34) & "text" & Chr(34) & " id=" & Chr(34) & "txt_" & j & Chr(34) & " style=" & Chr(34) & "width:100%;" & Chr(34) & " value=" & Chr(34) & Chr(34) & "><input name=" & Chr(34) & "hdf_m_" & j & Chr(34) & " type=" & Chr(34) & "hidden" & Chr(34) & " id=" & Chr(34) & "hdf_m_" & j & Chr(34) & " value=" & Chr(34) & objData(j).Amount.ToString(materialFormat, InvC) & Chr(34) & "> <input name=" & Chr(34) & "hdf_mid_" & j & Chr(34) & " type=" & Chr(34) & "hidden" & Chr(34) & " id=" & Chr(34) & "hdf_mid_" & j & Chr(34) & " value=" & Chr(34) & objData(j).MaterialData.MaterialID & Chr(34) & "> </td>")
                End If
                htmlText.Append("<td>" & HttpUtility.HtmlEncode(objData(j).UnitData.UnitLargeName) & "</td>")
                htmlText.Append("</tr>")
            Next
        End If
        htmlText.Append("</tbody>")
        htmlText.Append("<tfoot>")
        htmlText.Append("<tr>")
        htmlText.Append("<td colspan=" & Chr(34) & "6" & Chr(34) & ">")
        htmlText.Append("<div class=" & Chr(34) & "pagination" & Chr(34) & ">")
        ' Lists pages 1 to totalPage and submits the form on change; with no records it has no
        ' options.
        htmlText.Append("<select name=" & Chr(34) & "ddlDisplay" & Chr(34) & " id=" & Chr(34) & "ddlDisplay" & Chr(34) & " style=" & Chr(34) & "width:50px;" & Chr(34) & " onchange=" & Chr(34) & "submit()" & Chr(34) & ">")
        For j As Integer = 1 To totalPage
            If j = displayIndex Then
                htmlText.Append("<option value=" & Chr(34) & j & Chr(34) & " selected=" & Chr(34) & "selected" & Chr(34) & ">" & j & "</option>")
            Else
                htmlText.Append("<option value=" & Chr(34) & j & Chr(34) & ">" & j & "</option>")
            End If
        Next
        htmlText.Append("</select>")

        htmlText.Append("</div>")
        htmlText.Append("</td>")
        'Paging
        htmlText.Append("</tr>")
        htmlText.Append("</tfoot>")
        htmlText.Append("</table>")

        responseText.InnerHtml = htmlText.ToString
    End Sub

    ''' <summary>
    ''' Loads the document given by DocID and ShopID into docData through objInv. On success or
    ''' failure, the hidden fields get whatever IDs docData holds afterwards. The return value tells
    ''' whether loading succeeded; the callers in this class do not check it.
    ''' </summary>
    Public Function LoadNewDocument(ByVal ShopID As Integer, ByVal DocID As Integer, ByRef resultText As String) As Boolean
        If objInv.LoadDocumentDetail(DocID, ShopID, False, docData.DocumentID, docData.DocumentShopID, docData, resultText) Then
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            LoadNewDocument = True
        Else
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            LoadNewDocument = False
        End If

    End Function


    ''' <summary>
    ''' Closes both connections at the end of each request; objCnnHQ is only opened in HQ mode.
    ''' </summary>
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Unload
        objCnn.Close()
        objCnnHQ.Close()
    End Sub
    ''' <summary>
    ''' Lists the select material detail.
    ''' </summary>
    ''' <param name="groupOfMaterialID">The group of material ID.</param>
    ''' <param name="resultText">The result text.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ListSelectMaterialDetail(ByVal groupOfMaterialID As String, ByRef resultText As String) As List(Of MaterialWithDocDetail_Data)
        ' Returns the document-detail rows for the comma-separated material IDs, in the order the
        ' module returns them. Row indexes in ShowReport, SaveMultiMaterial and the update method
        ' all refer to this order.
        Dim data As New List(Of MaterialWithDocDetail_Data)
        objInv.MaterialWithDocDetail_ListSelectMaterialDetail(groupOfMaterialID, docData, data, resultText)
        ListSelectMaterialDetail = data
    End Function
    ''' <summary>
    ''' Groups the of materiallist for multi add materials.
    ''' </summary>
    ''' <param name="materialGroupID">The material group ID.</param>
    ''' <param name="materialDept">The material dept.</param>
    ''' <param name="resultText">The result text.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GroupOfMaterialListForMultiAddMaterials(ByVal materialGroupID As Integer, ByVal materialDept As Integer, ByRef resultText As String) As String
        ' Turns the group and dept material list into a comma-separated ID string; IDs 5, 9 and 12
        ' give "5,9,12". An empty list gives "", and a failed query gives "-1".
        Dim objMaterialListData As New List(Of ListMaterialDetail_Data)
        Dim strResult As String = ""
        If objInv.Material_ListMaterial(materialGroupID, materialDept, docData, objMaterialListData, resultText) Then
            If objMaterialListData.Count > 0 Then
                For i As Integer = 0 To objMaterialListData.Count - 1
                    If strResult = "" Then
                        strResult = objMaterialListData(i).MaterialID.ToString
                    Else
                        strResult = strResult & "," & objMaterialListData(i).MaterialID.ToString
                    End If
                Next
            End If
        Else
            strResult = "-1"
        End If

        GroupOfMaterialListForMultiAddMaterials = strResult
    End Function
    ''' <summary>
    ''' Loads the material group.
    ''' </summary>
    ''' <param name="docData">The doc data.</param>
    ''' <remarks></remarks>
    Public Sub LoadMaterialGroup(ByVal docData As Document_Data)
        Dim item As ListItem
        Dim resultText As String = ""
        Dim errMsg As String = ""
        Dim objresult As New List(Of ListMaterialGroup_Data)
        ' documentTypeID 12 lists groups through the prefinish variant; every other type uses the
        ' normal group list. An empty or failed result leaves a single "-- Select --" item with
        ' value -1.
        ddlMaterialGroup.Items.Clear()
        Select Case documentTypeID
            Case 12 ' Prefinish
                If objInv.Material_ListPrefinishMaterialGroup(docData, objresult, errMsg) Then
                    If objresult.Count > 0 Then
                        For i As Integer = 0 To objresult.Count - 1
                            item = New ListItem
                            item.Text = objresult(i).MaterialGroupName
                            item.Value = objresult(i).MaterialGroupID
                            ddlMaterialGroup.Items.Add(item)
                        Next
                    Else
                        ddlMaterialGroup.Items.Insert(0, "-- Select --")
                        ddlMaterialGroup.Items(0).Value = -1
                    End If
                Else
                    ddlMaterialGroup.Items.Insert(0, "-- Select --")
                    ddlMaterialGroup.Items(0).Value = -1
                End If
            Case Else
                If objInv.Material_ListMaterialGroup(docData, objresult, errMsg) Then
                    If objresult.Count > 0 Then
                        For i As Integer = 0 To objresult.Count - 1
                            item = New ListItem
                            item.Text = objresult(i).MaterialGroupName
                            item.Value = objresult(i).MaterialGroupID
                            ddlMaterialGroup.Items.Add(item)
                        Next
                    Else
                        ddlMaterialGroup.Items.Insert(0, "-- Select --")
                        ddlMaterialGroup.Items(0).Value = -1
                    End If
                Else
                    ddlMaterialGroup.Items.Insert(0, "-- Select --")
                    ddlMaterialGroup.Items(0).Value = -1
                End If
        End Select

    End Sub
    ''' <summary>
    ''' Loads the material dept.
    ''' </summary>
    ''' <param name="docData">The doc data.</param>
    ''' <param name="materialGroupID">The material group ID.</param>
    ''' <remarks></remarks>
    Public Sub LoadMaterialDept(ByVal docData As Document_Data, ByVal materialGroupID As Integer)
        Dim item As ListItem
        Dim resultText As String = ""
        Dim errMsg As String = ""
        Dim objresult As New List(Of ListMaterialDept_Data)
        ' Rebuilds the dept list for one group, with the same prefinish rule for documentTypeID 12
        ' and the same single "-- Select --" item (value -1) when nothing comes back.
        ddlMaterialDept.Items.Clear()
        Select Case documentTypeID
            Case 12 ' Prefinish
                If objInv.Material_ListPrefinishMaterialDept(materialGroupID, docData, objresult, errMsg) Then
                    If objresult.Count > 0 Then
                        For i As Integer = 0 To objresult.Count - 1
                            item = New ListItem
                            item.Text = objresult(i).MaterialDeptName
                            item.Value = objresult(i).MaterialDeptID
                            ddlMaterialDept.Items.Add(item)
                        Next
                    Else
                        ddlMaterialDept.Items.Insert(0, "-- Select --")
                        ddlMaterialDept.Items(0).Value = -1
                    End If
                Else
                    ddlMaterialDept.Items.Insert(0, "-- Select --")
                    ddlMaterialDept.Items(0).Value = -1
                End If
            Case Else
                If objInv.Material_ListMaterialDept(materialGroupID, docData, objresult, errMsg) Then
                    If objresult.Count > 0 Then
                        For i As Integer = 0 To objresult.Count - 1
                            item = New ListItem
                            item.Text = objresult(i).MaterialDeptName
                            item.Value = objresult(i).MaterialDeptID
                            ddlMaterialDept.Items.Add(item)
                        Next
                    Else
                        ddlMaterialDept.Items.Insert(0, "-- Select --")
                        ddlMaterialDept.Items(0).Value = -1
                    End If
                Else
                    ddlMaterialDept.Items.Insert(0, "-- Select --")
                    ddlMaterialDept.Items(0).Value = -1
                End If

        End Select

    End Sub

    ''' <summary>
    ''' After a group change the document is reloaded, and the dept list is rebuilt for the new
    ''' group before listing. The dept used is therefore the first one of that group. DocumentShopID
    ''' and DocumentID are read again from the query string with CInt here.
    ''' </summary>
    Protected Sub ddlMaterialGroup_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlMaterialGroup.SelectedIndexChanged
        If checkConHQ = False Then
            Exit Sub
        End If
        Dim errMsg As String = ""
        Dim resultText As String = ""
        LoadNewDocument(CInt(Request.QueryString("DocumentShopID")), CInt(Request.QueryString("DocumentID")), errMsg)
        LoadMaterialDept(docData, ddlMaterialGroup.SelectedValue)
        Dim objResult As New List(Of MaterialWithDocDetail_Data)
        resultText = GroupOfMaterialListForMultiAddMaterials(ddlMaterialGroup.SelectedValue, ddlMaterialDept.SelectedValue, errMsg)
        objResult = ListSelectMaterialDetail(resultText, errMsg)
        ShowReport(objResult, docData)
    End Sub

    ''' <summary>
    ''' A dept change keeps the current group, reloads the document, and re-renders the table for
    ''' the new dept.
    ''' </summary>
    Protected Sub ddlMaterialDept_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlMaterialDept.SelectedIndexChanged
        If checkConHQ = False Then
            Exit Sub
        End If
        Dim errMsg As String = ""
        LoadNewDocument(CInt(Request.QueryString("DocumentShopID")), CInt(Request.QueryString("DocumentID")), errMsg)
        Dim objResult As New List(Of MaterialWithDocDetail_Data)
        Dim resultText As String = ""
        Dim materialGroupID As String = ""
        resultText = GroupOfMaterialListForMultiAddMaterials(ddlMaterialGroup.SelectedValue, ddlMaterialDept.SelectedValue, errMsg)
        objResult = ListSelectMaterialDetail(resultText, errMsg)
        ShowReport(objResult, docData)
    End Sub
    ''' <summary>
    ''' Updates the material with doc detail for transfer request.
    ''' </summary>
    ''' <param name="groupOfMaterialID">The group of material ID.</param>
    ''' <param name="updateIndex">Index of the update.</param>
    ''' <param name="materialAmount">The material amount.</param>
    ''' <param name="resultText">The result text.</param>
    ''' <remarks></remarks>
    Public Sub UpdateMaterialWithDocDetailForTransferRequest(ByVal groupOfMaterialID As String, ByVal updateIndex As Integer, ByVal materialAmount As Decimal, ByRef resultText As String)
        ' Re-lists the detail rows for the given IDs and changes the row at updateIndex in memory.
        ' It then writes the whole list back to the database for docData. updateIndex must be
        ' below the list count, and nothing is written when the list is empty or the query fails.
        Dim strResult As New List(Of POSInventoryPOROModule.MaterialWithDocDetail_Data)
        Dim data As New POSInventoryPOROModule.MaterialWithDocDetail_Data
        If objInv.MaterialWithDocDetail_ListSelectMaterialDetail(groupOfMaterialID, docData, strResult, resultText) Then
            If strResult.Count > 0 Then
                objInv.MaterialWithDocDetail_UpdateMaterialWithDocDetailForTransferRequest(strResult(updateIndex), materialAmount)
                objInv.MaterialWithDocDetail_UpdateMaterialWithDocDetailToDatabase(strResult, docData, False, resultText)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Handles the ServerClick event of the btnDoload control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    ''' <remarks></remarks>
    Protected Sub btnDoload_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDoload.ServerClick
        SaveMultiMaterial()
    End Sub

    ''' <summary>
    ''' Saves every row whose entered amount differs from the amount shown when the table was
    ''' rendered. Each changed row relists the materials and writes the whole list through
    ''' UpdateMaterialWithDocDetailForTransferRequest. Afterwards the page stores current stock text
    ''' per material and re-renders the table.
    ''' </summary>
    Public Sub SaveMultiMaterial()
        Dim REQid As String = ""

        Dim materialID As Integer = 0
        Dim amount As String = ""
        Dim docMaterialIndex As Integer = 0
        Dim materialIndex As Integer = 0
        Dim stockDelta As Integer = 0
        Dim materialAmount As Decimal = 0
        Dim materialDept As Integer = 0
        Dim materialGroup As Integer = 0
        Dim currentStock As String
        Dim materialAmount_OLD As Decimal = 0
        Dim PQty As Decimal = 0
        Dim docDetailID As String = ""

        Dim errMsg As String = ""
        Dim groupOfMaterialID As String = ""
        REQid = Request.QueryString("requestFormID")
        Dim checkStock As Boolean = True
        ' viewFunction and the other unset locals declared here are not read later in this method.
        Dim viewFunction As String = REQid & ".aspx?Action=" & ActionForm.LoadNewDocument & pms_url
        Dim objData As New List(Of MaterialWithDocDetail_Data)

        ' The loop runs over every index up to the record count stored by ShowReport, reading that
        ' row's posted fields by the same index.
        If CDbl(hdfTotalrecord.Value) > 0 Then
            For i As Integer = 0 To CDbl(hdfTotalrecord.Value) - 1
                docMaterialIndex = i
                amount = Request.Form("txt_" & i)
                ' Row values come from the form fields ShowReport rendered: the entered text, the
                ' old amount, the material ID and the stock in the row's unit.
                materialAmount_OLD = Request.Form("hdf_m_" & i)
                materialID = CInt(Request.Form("hdf_mid_" & i))
                PQty = CDec(Request.Form("hdf_st_" & i))
                materialDept = CInt(ddlMaterialDept.SelectedValue)
                materialGroup = CInt(ddlMaterialGroup.SelectedValue)
                ' Rows with empty or non-numeric text are skipped, as are rows whose number equals
                ' the old amount.
                If IsNumeric(amount) Then
                    materialAmount = CDec(amount)
                    If materialAmount_OLD <> materialAmount Then
                        ' Only an amount above the shown stock gets the extra check. Example:
                        ' stock "5.00", typed 7. On AddReduceStock_New this looks up
                        ' MovementInStock for the document type: -1 holds the row back and later
                        ' shows the alert, while any other value saves it. Other forms save it
                        ' regardless of stock.
                        If materialAmount > PQty Then
                            If REQid = "AddReduceStock_New" Then
                                Dim dtMovementStock As New DataTable
                                Try
                                    dtMovementStock = objDB.List("SELECT DISTINCT MovementInStock FROM documenttype WHERE DocumentTypeID=" & CInt(Request.QueryString("DocumentTypeID")), objCnn)
                                    If dtMovementStock.Rows(0)("MovementInStock") = -1 Then
                                        checkStock = False
                                    Else
                                        checkStock = True
                                        groupOfMaterialID = GroupOfMaterialListForMultiAddMaterials(materialGroup, materialDept, errMsg)
                                        UpdateMaterialWithDocDetailForTransferRequest(groupOfMaterialID, docMaterialIndex, materialAmount, errMsg)
                                    End If
                                Catch ex As Exception
                                    checkStock = False
                                End Try
                            Else
                                groupOfMaterialID = GroupOfMaterialListForMultiAddMaterials(materialGroup, materialDept, errMsg)
                                UpdateMaterialWithDocDetailForTransferRequest(groupOfMaterialID, docMaterialIndex, materialAmount, errMsg)
                            End If
                        Else
                            groupOfMaterialID = GroupOfMaterialListForMultiAddMaterials(materialGroup, materialDept, errMsg)
                            UpdateMaterialWithDocDetailForTransferRequest(groupOfMaterialID, docMaterialIndex, materialAmount, errMsg)
                        End If
                    End If
                End If

            Next
        End If


        Dim strResult As String = ""
        ' After the updates, the document is reloaded and the dept list is rebuilt for the current
        ' group. The table is then listed again so the rendered amounts reflect what was saved.
        LoadNewDocument(CInt(Request.QueryString("DocumentShopID")), CInt(Request.QueryString("DocumentID")), errMsg)
        LoadMaterialDept(docData, ddlMaterialGroup.SelectedValue)
        groupOfMaterialID = GroupOfMaterialListForMultiAddMaterials(ddlMaterialGroup.SelectedValue, ddlMaterialDept.SelectedValue, errMsg)
        objData = ListSelectMaterialDetail(groupOfMaterialID, errMsg)
        Dim sqlInsertCurrentStock As New StringBuilder
        ' For each listed material, the stock string is computed and the matching docdetail row's
        ' ExtraText1 is set to it. The string is the HTML span plus hidden input returned by
        ' getCurrentStock, escaped with MySqlHelper.EscapeString.
        For index As Integer = 0 To objData.Count - 1
            currentStock = getCurrentStock(docData, objData(index).MaterialData.MaterialID, objData(index).MaterialData.AddUnitLargeID, InvId, index)
            sqlInsertCurrentStock.Append("update docdetail set ExtraText1='" & MySqlHelper.EscapeString(currentStock) & "' where productid=" & objData(index).MaterialData.MaterialID & " and documentid=" & docData.DocumentID & " and shopid=" & docData.DocumentShopID & ";")
        Next
        ' All updates are sent in one batch, and only when at least one material was listed.
        If sqlInsertCurrentStock.ToString <> "" Then
            objDB.sqlExecute(sqlInsertCurrentStock.ToString, objCnn)
        End If

        ShowReport(objData, docData)
        ' The alert appears once even if several rows were held back, because checkStock only
        ' records that one happened.
        If checkStock = False Then
            Page.ClientScript.RegisterStartupScript(Me.GetType, "StockAlert", "alert('! สต๊อกสินค้าไม่เพียงพอต่อการปรับสต๊อก กรุณาตรวจสอบสต๊อกสินค้าอีกครั้ง');", True)

        End If
    End Sub

    ''' <summary>
    ''' Returns HTML showing a material's stock in the chosen unit, plus hidden input hdf_st_mIndex
    ''' with the same number, or "" when no unit matches. The stock is built for
    ''' docData.DocumentShopID from the first day of the current month to today. The ShopID
    ''' argument, which callers pass as InvId, only goes to the unit lookup.
    ''' </summary>
    Function getCurrentStock(ByVal docData As Document_Data, ByVal materialID As Integer, ByVal selUnitID As Integer, ByVal ShopID As Integer, ByVal mIndex As Integer) As String
        Dim ListMaterialUnit As New List(Of MaterialUnitForDocDetail_Data)
        Dim strResult As String = ""
        Dim stock As String = ""
        Dim unitID As Integer = 0
        Dim defaultPrice As Decimal = 0
        Dim dtCurrentStock As New DataTable
        Dim startDate As DateTime
        startDate = New Date(DateTime.Now.Year, DateTime.Now.Month, 1)
        Dim endDate As DateTime
        endDate = New Date(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day)
        Try
            dtCurrentStock = ClsWebInventory.Documents.CreateDummyCurrentStockByMaterial(objDB, objCnn, startDate, endDate, docData.DocumentShopID, materialID)
        Catch ex As Exception
            dtCurrentStock.Columns.Add("productid")
        End Try

        Dim filter As String = ""
        Dim rows() As DataRow
        Dim currentStock As Decimal = 0
        Dim SStock As Decimal = 0
        Dim fstock As String = ""
        filter = "productid=" & materialID
        rows = dtCurrentStock.Select(filter)
        ' Only the first row matching the material is used; with no match the stock stays 0.
        If rows.GetUpperBound(0) >= 0 Then
            SStock = rows(0)("qty")
        End If

        ListMaterialUnit = objInv.GetMaterialUnitNameForAddUpdateDocDetail(docData, ActionForm.LoadOldDocument, materialID, False, ShopID)
        If ListMaterialUnit.Count > 0 Then
            For i As Integer = 0 To ListMaterialUnit.Count - 1
                ' A unit ID of -1 or less selects the unit flagged IsDefault; otherwise the unit
                ' whose UnitLargeID equals selUnitID. If several units match, the last one
                ' overwrites fstock.
                If selUnitID > -1 Then

                    If ListMaterialUnit(i).UnitLargeID = selUnitID Then
                        unitID = ListMaterialUnit(i).UnitLargeID
                        defaultPrice = ListMaterialUnit(i).DefaultPrice
                        ' Converts the base quantity to the selected unit. Example: qty 24 with
                        ' UnitLargeRatio 1 and UnitSmallRatio 12 gives 2, shown as "2.00" in
                        ' two-decimal format.
                        currentStock = ((SStock * ListMaterialUnit(i).UnitLargeRatio) / ListMaterialUnit(i).UnitSmallRatio)
                        fstock = "<span style=" & Chr(34) & "color:blue;" & Chr(34) & ">" & currentStock.ToString(materialFormat, InvC) & " " & HttpUtility.HtmlEncode(ListMaterialUnit(i).UnitLargeName) & "</span><input name=" & Chr(34) & "hdf_st_" & mIndex & Chr(34) & " type=" & Chr(34) & "hidden" & Chr(34) & " id=" & Chr(34) & "hdf_st_" & mIndex & Chr(34) & " value=" & Chr(34) & currentStock.ToString(materialFormat, InvC) & Chr(34) & ">"
                    End If
                Else
                    If ListMaterialUnit(i).IsDefault Then
                        unitID = ListMaterialUnit(i).UnitLargeID
                        defaultPrice = ListMaterialUnit(i).DefaultPrice
                        currentStock = ((SStock * ListMaterialUnit(i).UnitLargeRatio) / ListMaterialUnit(i).UnitSmallRatio)
                        fstock = "<span  style=" & Chr(34) & "color:blue;" & Chr(34) & ">" & currentStock.ToString(materialFormat, InvC) & " " & HttpUtility.HtmlEncode(ListMaterialUnit(i).UnitLargeName) & "</span><input name=" & Chr(34) & "hdf_st_" & mIndex & Chr(34) & " type=" & Chr(34) & "hidden" & Chr(34) & " id=" & Chr(34) & "hdf_st_" & mIndex & Chr(34) & " value=" & Chr(34) & currentStock.ToString(materialFormat, InvC) & Chr(34) & ">"
                    End If
                End If
            Next
        End If
        getCurrentStock = fstock
    End Function

End Class
