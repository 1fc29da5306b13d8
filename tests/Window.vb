Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports MySql.Data.MySqlClient
Imports Xunit

''' <summary>
''' Drives the running add-materials window over HTTP (as ./run.sh start serves it) and reads its database.
''' </summary>
Public Class Window
    ''' <summary>
    ''' A single HttpClient is shared by every Window instance.
    ''' </summary>
    Private Shared ReadOnly client As New HttpClient
    Public Url As String
    ''' <summary>
    ''' Html is replaced by every PostBack, so successive postbacks build on the latest page and its
    ''' fields.
    ''' </summary>
    Public Html As String

    Public Sub New(ByVal queryString As String)
        ' The query string is appended unencoded, so callers pass values that need no escaping.
        Url = "http://127.0.0.1:8080/AddMultiMaterials.aspx?" & queryString
        Html = Send(New HttpRequestMessage(HttpMethod.Get, Url))
    End Sub

    ''' <summary>Opens the window on a document of shop 1 as its opener form does.</summary>
    Public Shared Function Open(ByVal invenID As Integer, ByVal documentID As Integer, ByVal documentTypeID As Integer, Optional ByVal requestFormID As String = "AddReduceStock_New", Optional ByVal langID As Integer = 1, Optional ByVal extra As String = "") As Window
        ' The document shop is always 1. extra is appended as it stands, so it must begin with
        ' "&".
        Return New Window("InvenID=" & invenID & "&DocumentID=" & documentID & "&DocumentShopID=1&documentTypeID=" & documentTypeID & "&requestFormID=" & requestFormID &
            "&LangID=" & langID & "&StaffID=1&StaffRoleID=1&RequestDocumentTypeID=4&TranferDocumentTypeID=5" & extra)
    End Function

    Private Shared Function Send(ByVal request As HttpRequestMessage) As String
        Dim response = client.Send(request)
        Dim text = response.Content.ReadAsStringAsync().Result
        ' Any non-success status fails the test, with the response body as the message.
        Assert.True(response.IsSuccessStatusCode, text)
        Return text
    End Function

    ''' <summary>Posts the form back as the browser would, with the given fields changed.</summary>
    Public Function PostBack(ByVal eventTarget As String, ParamArray fields() As String) As String
        Dim form As New Dictionary(Of String, String)
        ' Collects every input and select the way a browser would. An input contributes its own
        ' value attribute; a select contributes the value of its selected option, or an empty
        ' string if none is marked. Values are HTML-decoded, and later fields with the same name
        ' overwrite earlier ones.
        For Each m As Match In Regex.Matches(Html, "<input[^>]*>|<select[\s\S]*?</select>")
            Dim tag = Regex.Match(m.Value, "<option[^>]*selected=""selected""[^>]*>|<input[^>]*>").Value
            form(Regex.Match(m.Value, "name=""([^""]*)""").Groups(1).Value) = WebUtility.HtmlDecode(Regex.Match(tag, "value=""([^""]*)""").Groups(1).Value)
        Next
        form("__EVENTTARGET") = eventTarget
        ' fields must come in name/value pairs; with an odd count, fields(i + 1) throws on the
        ' last name.
        For i As Integer = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Html = Send(New HttpRequestMessage(HttpMethod.Post, Url) With {.Content = New FormUrlEncodedContent(form)})
        Return Html
    End Function

    Public Shared Function Sql(ByVal text As String) As Object
        ' Each call opens its own connection and disposes it. ExecuteScalar returns the first
        ' column of the first row, or Nothing when there is no row.
        Using cnn As New MySqlConnection("Server=127.0.0.1;Database=inventory;User ID=inventory;Password=inventory")
            cnn.Open()
            Return New MySqlCommand(text, cnn).ExecuteScalar()
        End Using
    End Function

    ''' <summary>A new open document of shop 1 (type 1), with the given detail rows inserted as SQL values.</summary>
    Public Shared Function NewDocument(ParamArray details() As String) As Integer
        ' The next id is MAX + 1. On an empty document table this is NULL and the conversion to
        ' Integer throws, so at least one document must exist. Two tests running at once could get
        ' the same id.
        Dim id As Integer = Sql("SELECT MAX(DocumentID) + 1 FROM document")
        Sql("INSERT INTO document VALUES (" & id & ", 1, 1, 1, CURDATE())")
        For Each detail As String In details
            ' Each detail string supplies ProductID, UnitID and ProductAmount. For example, "2, 3,
            ' 2" adds product 2 in unit 3 with amount 2.
            Sql("INSERT INTO docdetail (DocumentID, ShopID, ProductID, UnitID, ProductAmount) VALUES (" & id & ", 1, " & detail & ")")
        Next
        Return id
    End Function
End Class
