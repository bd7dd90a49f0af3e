Imports System.Xml

Namespace pRoMiSeLanguage

    Public Class Language_Data
        Public Lang As String
    End Class

    Public Class pRoMiSeLanguage

        ' The texts of one page and section of a language file, in one language and in the file's order; id -1 gives all of them.
        Public Shared Function ListLangInfo(ByVal pageID As Integer, ByVal sectionID As Integer, ByVal id As Integer, ByVal langID As Integer, ByVal filePath As String) As List(Of Language_Data)
            Dim doc As New XmlDocument
            doc.Load(filePath)
            Dim result As New List(Of Language_Data)
            For Each text As XmlNode In doc.SelectNodes("/Language/Page[@ID='" & pageID & "']/Section[@ID='" & sectionID & "']/Text")
                If id = -1 OrElse text.Attributes("ID").Value = id Then
                    result.Add(New Language_Data With {.Lang = text.SelectSingleNode("Lang[@ID='" & langID & "']").InnerText})
                End If
            Next
            Return result
        End Function

    End Class

End Namespace
