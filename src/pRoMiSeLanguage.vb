Imports System.Xml.Linq

Namespace pRoMiSeLanguage

    Public Class Language_Data
        Public Lang As String
    End Class

    Public Class pRoMiSeLanguage

        ''' <summary>
        ''' Lists the texts of one form and group in one language, in item order (itemID -1 = all items).
        ''' </summary>
        Public Shared Function ListLangInfo(ByVal formID As Integer, ByVal groupID As Integer, ByVal itemID As Integer, ByVal langID As Integer, ByVal fileName As String) As List(Of Language_Data)
            Dim result As New List(Of Language_Data)
            ' The file is loaded and parsed on every call, and a missing file throws. Items are
            ' ordered by their numeric ID. An item without a Lang element for langID contributes
            ' nothing, so the result can be shorter than the item count. A non-numeric ID
            ' attribute makes CInt throw. Duplicate Form or Group ids contribute the items of
            ' every copy.
            Dim items = From item In XDocument.Load(fileName).Root.Elements("Form") _
                        Where CInt(item.@ID) = formID _
                        From g In item.Elements("Group") Where CInt(g.@ID) = groupID _
                        From i In g.Elements("Item") Where itemID = -1 Or CInt(i.@ID) = itemID _
                        Order By CInt(i.@ID) _
                        From l In i.Elements("Lang") Where CInt(l.@ID) = langID _
                        Select l.Value
            For Each text As String In items
                result.Add(New Language_Data With {.Lang = text})
            Next
            Return result
        End Function

    End Class

End Namespace
