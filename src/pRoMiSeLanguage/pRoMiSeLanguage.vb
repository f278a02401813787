Namespace pRoMiSeLanguage
    Public Class Language_Data
        Public Lang As String
    End Class

    Public Class pRoMiSeLanguage
        ' Returns, in the file's order, the texts of one page of a language file for one language.
        ' An itemID of -1 returns every item of the page.
        Public Shared Function ListLangInfo(ByVal pageID As Integer, ByVal moduleID As Integer, ByVal itemID As Integer, ByVal langID As Integer, ByVal fileName As String) As List(Of Language_Data)
            Dim result As New List(Of Language_Data)
            For Each text As XElement In XDocument.Load(fileName).Root.Elements("Text")
                If text.@PageID = pageID And text.@ModuleID = moduleID And (itemID = -1 Or text.@ItemID = itemID) And text.@LangID = langID Then
                    result.Add(New Language_Data With {.Lang = text.Value})
                End If
            Next
            Return result
        End Function
    End Class
End Namespace
